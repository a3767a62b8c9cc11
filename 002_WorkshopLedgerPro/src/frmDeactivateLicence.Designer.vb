Partial Class frmDeactivateLicence
    Inherits ThemedForm

    Private _txt As TextBox
    Private _btnDeactivate As Button
    Private _btnClose As Button
End Class
