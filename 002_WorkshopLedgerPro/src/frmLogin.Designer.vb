Partial Class frmLogin
    Inherits ThemedForm

    Private _txtUsername As TextBox
    Private _txtPassword As TextBox
    Private _lblMessage As Label
    Private _btnLogin As Button

End Class
