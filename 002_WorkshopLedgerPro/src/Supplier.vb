''' <summary>A parts supplier; one row of tblSuppliers, read and written by SupplierRepository.</summary>
Public Class Supplier
    Public Property SupplierId As Long
    Public Property SupplierCode As String
    Public Property SupplierName As String
    Public Property ContactPerson As String
    Public Property PhoneNumber As String
    Public Property WhatsAppNumber As String
    Public Property EmailAddress As String
    Public Property Address As String
    Public Property Market As String
    Public Property Notes As String
    ''' <summary>
    ''' Defaults to True, so a new supplier is listed as active unless the caller says otherwise.
    ''' </summary>
    Public Property IsActive As Boolean = True
    Public Property CreatedAt As String
    Public Property UpdatedAt As String
End Class
