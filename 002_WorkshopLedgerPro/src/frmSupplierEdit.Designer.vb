Partial Class frmSupplierEdit
    Inherits ThemedForm

    Private _txtName, _txtContact, _txtPhone, _txtMarket, _txtAddress As TextBox
    Private _lblInfo As Label
End Class
