Partial Class frmCashCategories

    Private _cboType As ComboBox
    Private _grid As DataGridView
    Private _txtNew As TextBox
    Private _btnAdd As Button
    Private _btnRename As Button
    Private _btnToggle As Button
    Private _lblInfo As Label

End Class
