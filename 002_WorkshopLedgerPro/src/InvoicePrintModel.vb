''' <summary>
''' Data carrier for the A4 invoice PDF. All money, dates and quantities are
''' pre-formatted as text so the document renderer does not depend on the
''' business modules.
''' </summary>
Public Class InvoicePrintModel
    Public Property WorkshopName As String
    Public Property WorkshopAddress As String
    Public Property WorkshopPhone As String

    Public Property InvoiceNumber As String
    Public Property InvoiceDate As String
    Public Property Status As String

    Public Property CustomerName As String
    Public Property CustomerPhone As String
    Public Property VehicleDesc As String
    Public Property JobReference As String

    ''' <summary>
    ''' Both lists start empty rather than Nothing, so callers can Add rows straight away, and
    ''' an invoice with no lines or payments still carries empty collections.
    ''' </summary>
    Public Property Lines As New List(Of InvoicePrintLine)
    Public Property Payments As New List(Of InvoicePrintPayment)

    ''' <summary>
    ''' These totals are plain text, and nothing in these types checks that they match the line
    ''' totals or that the balance equals the total minus the amount paid. The caller must
    ''' therefore work them out consistently before filling them in.
    ''' </summary>
    Public Property SubtotalText As String
    Public Property DiscountText As String
    Public Property VatText As String
    Public Property TotalText As String
    Public Property PaidText As String
    Public Property BalanceText As String

    Public Property PrintedAt As String
    ' Optional watermark stamp (e.g. "VOID"). Nothing = no stamp.
    Public Property VoidStamp As String = Nothing
End Class

''' <summary>
''' Each instance is one invoice row, with quantity, unit price and line total already formatted
''' as text.
''' </summary>
Public Class InvoicePrintLine
    Public Property Description As String
    Public Property QuantityText As String
    Public Property UnitPriceText As String
    Public Property LineTotalText As String
End Class

''' <summary>
''' Each instance is one payment made against the invoice, carrying the same date, method,
''' reference and amount details that ReceiptPrintModel holds for a single receipt.
''' </summary>
Public Class InvoicePrintPayment
    Public Property DateText As String
    Public Property Method As String
    Public Property Reference As String
    Public Property AmountText As String
End Class
