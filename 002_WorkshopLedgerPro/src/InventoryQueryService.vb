''' <summary>Approximate, advisory inventory figures (FR11). See
''' InventoryItemRepository / StockRepository for the definitions.</summary>
Public Class InventoryQueryService
    Private ReadOnly _items As InventoryItemRepository
    Private ReadOnly _stock As StockRepository

    Public Sub New(provider As IDbProvider)
        _items = New InventoryItemRepository(provider)
        _stock = New StockRepository(provider)
    End Sub

    Public Function LowStock() As List(Of InventoryItem)
        Return _items.LowStock()
    End Function

    Public Function ValuationAtCost() As Decimal
        Return _items.ValuationAtCost()
    End Function

    ''' <summary>Parts profit on the parts issued to a job = sold - cost.</summary>
    Public Function PartsProfitByJob(jobCardId As Long) As Decimal
        ' Sold and cost are each net of returns. For example, 500 issued at price with 100
        ' returned, against 300 issued at cost with 60 returned, gives 400 − 240 = 160.
        Dim sold As Decimal = _stock.IssuedPriceByJob(jobCardId) - _stock.ReturnedPriceByJob(jobCardId)
        Dim cost As Decimal = _stock.IssuedCostByJob(jobCardId) - _stock.ReturnedCostByJob(jobCardId)
        Return sold - cost
    End Function
End Class
