''' <summary>A goods-received header with its lines; written to tblStockReceipts by StockRepository through InventoryService.Receive.</summary>
Public Class StockReceipt
    Public Property StockReceiptId As Long
    Public Property ReceiptNumber As String
    Public Property SupplierId As Long?
    Public Property ReceiptDate As String
    Public Property ReferenceNumber As String
    Public Property ReceivedByUserId As Long?
    Public Property ReceivedByActorName As String
    Public Property TotalCost As Decimal
    Public Property Notes As String
    Public Property CreatedAt As String
    ''' <summary>
    ''' Starts as an empty list, so a caller can Add lines to a new receipt straight away.
    ''' </summary>
    Public Property Lines As List(Of StockReceiptLine) = New List(Of StockReceiptLine)
End Class
