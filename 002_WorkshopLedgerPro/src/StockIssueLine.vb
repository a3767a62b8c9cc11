''' <summary>One item issued to a job, with cost and price frozen at issue; one row of tblStockIssueLines.</summary>
Public Class StockIssueLine
    Public Property StockIssueLineId As Long
    Public Property StockIssueId As Long
    Public Property InventoryItemId As Long
    Public Property Quantity As Decimal
    Public Property UnitCostAtIssue As Decimal
    Public Property UnitPriceAtIssue As Decimal
    Public Property IsCustomerSupplied As Boolean
    ''' <summary>
    ''' StockRepository stores Nothing as "None".
    ''' </summary>
    Public Property ReturnStatus As String
    Public Property CreatedAt As String
End Class
