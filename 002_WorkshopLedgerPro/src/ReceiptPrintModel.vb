''' <summary>
''' Data carrier for the narrow receipt PDF (thermal-friendly).
''' All money and dates are pre-formatted text.
''' </summary>
Public Class ReceiptPrintModel
    ''' <summary>
    ''' The default is 80, and ReceiptDocument also treats zero or negative values as 80, so
    ''' only a positive value changes the page width.
    ''' </summary>
    Public Property WidthMm As Integer = 80
    Public Property WorkshopName As String
    Public Property WorkshopAddress As String
    Public Property WorkshopPhone As String
    Public Property ReceiptNumber As String
    Public Property PaymentDate As String
    Public Property CustomerName As String
    Public Property InvoiceNumber As String
    Public Property PaymentMethod As String
    ''' <summary>
    ''' This field is optional and is shown in parentheses after the payment method only when it
    ''' is non-empty.
    ''' </summary>
    Public Property Reference As String
    Public Property AmountText As String
    Public Property InvoiceTotalText As String
    Public Property PaidToDateText As String
    Public Property BalanceText As String
    Public Property ServedBy As String
    Public Property PrintedAt As String
    ''' <summary>
    ''' Nothing or empty prints no stamp. Any other text is printed large and red near the top
    ''' of the receipt.
    ''' </summary>
    Public Property VoidStamp As String = Nothing
End Class
