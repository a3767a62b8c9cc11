Partial Class frmSuppliers
    Inherits ThemedForm

    Private _grid As DataGridView
End Class
