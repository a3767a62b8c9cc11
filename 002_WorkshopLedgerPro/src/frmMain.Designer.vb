Partial Class frmMain
    Inherits ThemedForm

    ' Central pane (the area opened modules are hosted in).
    Private _content As Panel

    ' Rail holding the five glyph navigation buttons and the actions.
    Private _rail As FlowLayoutPanel

    ' The heading label above the welcome tiles.
    Private _lblContent As Label

    ' The "welcome" quick-action tile rows shown when nothing is open.
    Private _homeTiles As FlowLayoutPanel

    ' Footer / status readout.
    Private _status As StatusStrip

    ' The search entry in the top strip, added in BuildUi.
    Private _txtSearch As TextBox
End Class
