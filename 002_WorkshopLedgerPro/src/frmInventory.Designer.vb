Partial Class frmInventory
    Inherits ThemedForm

    Private _grid As DataGridView
    Private _lblVal As Label
    Private _txtSearch As TextBox
End Class
