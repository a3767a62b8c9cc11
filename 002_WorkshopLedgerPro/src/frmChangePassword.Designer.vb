Partial Class frmChangePassword
    Inherits ThemedForm

    Private _txtCurrent As TextBox
    Private _txtNew As TextBox
    Private _txtConfirm As TextBox
    Private _lblError As Label

End Class
