''' <summary>One item of a goods-received note; one row of tblStockReceiptLines.</summary>
Public Class StockReceiptLine
    Public Property StockReceiptId As Long
    Public Property InventoryItemId As Long
    Public Property Quantity As Decimal
    Public Property UnitCost As Decimal
    Public Property LineTotal As Decimal
    Public Property CreatedAt As String
End Class
