Partial Class frmServiceCatalogue
    Inherits ThemedForm

    Private _grid As DataGridView
    Private _btnToggle As Button
    Private _lblInfo As Label

End Class
