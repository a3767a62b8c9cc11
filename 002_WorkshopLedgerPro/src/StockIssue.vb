''' <summary>An issue of stock to a job, with its lines; written to tblStockIssues by StockRepository through InventoryService.IssueToJob.</summary>
Public Class StockIssue
    Public Property StockIssueId As Long
    Public Property IssueNumber As String
    Public Property JobCardId As Long
    Public Property JobSegmentId As Long?
    Public Property IssuedToTechnicianId As Long?
    Public Property IssuedToName As String
    Public Property IssuedByUserId As Long?
    Public Property IssuedByActorName As String
    Public Property IssueDate As String
    Public Property Notes As String
    Public Property CreatedAt As String
    ''' <summary>
    ''' Starts as an empty list, so a caller can Add lines to a new issue straight away.
    ''' </summary>
    Public Property Lines As List(Of StockIssueLine) = New List(Of StockIssueLine)
End Class
