''' <summary>An invoice header; one row of tblInvoices, read and written by InvoiceRepository.</summary>
Public Class Invoice
    Public Property InvoiceId As Long
    Public Property InvoiceNumber As String
    ''' <summary>
    ''' Nothing for a counter sale that belongs to no job; stored as NULL.
    ''' </summary>
    Public Property JobCardId As Long?
    Public Property CustomerId As Long
    Public Property InvoiceDate As String
    Public Property Subtotal As Decimal
    Public Property DiscountAmount As Decimal
    Public Property VatAmount As Decimal
    Public Property TotalAmount As Decimal
    ''' <summary>
    ''' Kept up to date by the payment flow through InvoiceRepository.UpdatePaidStatus.
    ''' </summary>
    Public Property AmountPaid As Decimal
    ''' <summary>
    ''' One of the InvoiceService.Status constants.
    ''' </summary>
    Public Property InvoiceStatus As String
    Public Property CreatedAt As String
    Public Property UpdatedAt As String
End Class
