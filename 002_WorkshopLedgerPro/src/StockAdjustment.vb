''' <summary>A stock count correction for one item; one row of tblStockAdjustments, written by InventoryService.Adjust.</summary>
Public Class StockAdjustment
    Public Property InventoryItemId As Long
    Public Property AdjustmentType As String
    Public Property QuantityBefore As Decimal
    Public Property QuantityChange As Decimal
    Public Property QuantityAfter As Decimal
    Public Property Reason As String
    Public Property AdjustedByUserId As Long?
    Public Property AdjustedByActorName As String
    Public Property AdjustmentDate As String
    Public Property CreatedAt As String
End Class
