Partial Class frmPartReturn

    Private _txtQty As TextBox
    Private _cboType As ComboBox
    Private _chkRestock As CheckBox
    Private _txtReason As TextBox
    Private _lblInfo As Label
    Private _btnReturn As Button

End Class
