''' <summary>One line of an invoice; one row of tblInvoiceLines, read and written by InvoiceRepository.</summary>
Public Class InvoiceLine
    Public Property InvoiceLineId As Long
    Public Property InvoiceId As Long
    Public Property LineType As String
    Public Property Description As String
    Public Property Quantity As Decimal
    Public Property UnitPrice As Decimal
    Public Property LineTotal As Decimal
    Public Property JobSegmentId As Long?
    Public Property InventoryItemId As Long?
    Public Property IsCustomerSupplied As Boolean
    Public Property CreatedAt As String
    Public Property UpdatedAt As String
End Class
