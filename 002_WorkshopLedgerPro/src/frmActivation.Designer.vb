Partial Class frmActivation
    Inherits ThemedForm

    Private _lblReason As Label
    Private _txtDetail As TextBox
    Private _txtLicenceNumber As TextBox
    Private _txtActivationCode As TextBox
    Private _btnOnline As Button
    Private _btnImport As Button
    Private _btnExit As Button
End Class
