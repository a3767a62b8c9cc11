Partial Class frmStockAdjust

    Private _cboType As ComboBox
    Private _txtChange As TextBox
    Private _txtReason As TextBox
    Private _lblInfo As Label
    Private _btnPickItem As Button
    Private _lblPickedItem As Label
    Private _btnApply As Button

End Class
