Partial Class frmEmailSettings
    Inherits ThemedForm

    Private _txtHost As TextBox
    Private _txtPort As TextBox
    Private _chkSsl As CheckBox
    Private _txtFrom As TextBox
    Private _txtUser As TextBox
    Private _txtPassword As TextBox
    Private _txtTestTo As TextBox
    Private _btnTest As Button
    Private _btnSave As Button
    Private _lblInfo As Label

End Class
