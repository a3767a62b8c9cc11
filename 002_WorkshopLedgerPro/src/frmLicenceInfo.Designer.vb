Partial Class frmLicenceInfo
    Inherits ThemedForm

    Private _txt As TextBox
    Private _btnDeactivate As Button
    Private _btnApply As Button
End Class
