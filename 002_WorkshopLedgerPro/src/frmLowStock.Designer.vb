Partial Class frmLowStock

    Private _grid As DataGridView
    Private _lblVal As Label

End Class
