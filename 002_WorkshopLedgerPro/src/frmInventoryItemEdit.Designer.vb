Partial Class frmInventoryItemEdit
    Inherits ThemedForm

    Private _txtName, _txtCode As TextBox
    Private _cboCondition As ComboBox
    Private _txtSource, _txtSupplierPart As TextBox
    Private _txtUnit As TextBox
    Private _txtReorder, _txtPrice As TextBox
    Private _cboSupplier As ComboBox
    Private _txtWarranty As TextBox
    Private _lblInfo As Label
End Class
