Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.Data

''' <summary>
''' Builds the pre-filled, editable invoice for a finished job.
''' <para>Pure data assembly -- it writes nothing. Every figure comes
''' from an existing ledger so the seed can never drift from the
''' books:
''' <list type="bullet">
''' <item>Parts -- <c>tblStockLedger</c> <c>BillableIssuedLinesByJob</c>
'''   (net issues minus returns, at the unit price captured at issue).</item>
''' <item>Labour -- the job's APPROVED estimate labour lines. An
'''   unapproved estimate is a quote, not yet an agreed charge.</item>
''' <item>Job expenses -- the expenses recorded against the job,
'''   pre-ticked-OFF and described with their expense number, so a job
'''   expense is never silently billed.</item>
''' </list></para>
''' <para>Returned parts net to a negative quantity and are passed
''' straight through, so the seeded draft mirrors the true net bill
''' without any undocumented special case.</para>
''' </summary>
Public Class JobInvoiceSeedService
    ''' <summary>
    ''' _db serves the labour and expense queries written in this class, while part lines come
    ''' through _stock; both are built from the one provider given to the constructor, so all
    ''' three sources read the same database.
    ''' </summary>
    Private ReadOnly _db As IDbProvider
    Private ReadOnly _stock As StockRepository

    Public Sub New(provider As IDbProvider)
        _db = provider
        _stock = New StockRepository(provider)
    End Sub

    ''' <summary>Gathers every billable line for the job, in the order
    ''' parts, labour, job expenses.</summary>
    Public Function Build(jobCardId As Long) As List(Of SeededInvoiceLine)
        ' A fresh list is built on each call and the three sources are appended without
        ' merging or de-duplication; a job with no parts, approved labour or live expenses
        ' yields an empty list.
        Dim lines As New List(Of SeededInvoiceLine)
        lines.AddRange(PartLines(jobCardId))
        lines.AddRange(LabourLines(jobCardId))
        lines.AddRange(ExpenseLines(jobCardId))
        Return lines
    End Function

    Private Function PartLines(jobCardId As Long) As List(Of SeededInvoiceLine)
        Dim result As New List(Of SeededInvoiceLine)
        ' Each stock row becomes one line with no re-pricing: a NetQty of -2 at a
        ' UnitPriceAtIssue of 15.00 seeds a line worth -30.00.
        Dim table As DataTable = _stock.BillableIssuedLinesByJob(jobCardId)
        For Each row As DataRow In table.Rows
            result.Add(New SeededInvoiceLine With {
                .LineType = "Part",
                .Description = RowMap.GetString(row, "ItemName"),
                .Quantity = RowMap.GetDecimal(row, "NetQty"),
                .UnitPrice = RowMap.GetDecimal(row, "UnitPriceAtIssue"),
                .InventoryItemId = RowMap.GetLong(row, "InventoryItemId"),
                .JobSegmentId = NullableLong(row, "JobSegmentId"),
                .Source = "Parts (net of returns)",
                .IncludeByDefault = True})
        Next
        Return result
    End Function

    Private Function LabourLines(jobCardId As Long) As List(Of SeededInvoiceLine)
        Dim result As New List(Of SeededInvoiceLine)
        Const sql As String =
            "SELECT l.Description AS Description, l.Quantity AS Quantity, " &
            "l.UnitPrice AS UnitPrice, l.JobSegmentId AS JobSegmentId " &
            "FROM tblEstimateLines l " &
            "INNER JOIN tblEstimates e ON e.EstimateId = l.EstimateId " &
            "WHERE e.JobCardId = @a AND e.ApprovalStatus = @b " &
            "AND l.LineType = 'Labour' ORDER BY l.EstimateLineId"
        ' The approval status is passed as a parameter, not written into the SQL. Lines from
        ' every approved estimate on the job are included and sorted by EstimateLineId, so
        ' lines from two approved estimates follow id order rather than being grouped by
        ' estimate.
        Dim table As DataTable = _db.ExecuteQuery(sql, New Object() {jobCardId, "Approved"})
        For Each row As DataRow In table.Rows
            result.Add(New SeededInvoiceLine With {
                .LineType = "Labour",
                .Description = RowMap.GetString(row, "Description"),
                .Quantity = RowMap.GetDecimal(row, "Quantity"),
                .UnitPrice = RowMap.GetDecimal(row, "UnitPrice"),
                .JobSegmentId = NullableLong(row, "JobSegmentId"),
                .Source = "Labour (estimate)",
                .IncludeByDefault = True})
        Next
        Return result
    End Function

    ''' <summary>
    ''' Voided expenses are filtered out in SQL (IsVoided = 0), and each remaining expense
    ''' arrives as a single-quantity line of type Other.
    ''' </summary>
    Private Function ExpenseLines(jobCardId As Long) As List(Of SeededInvoiceLine)
        Dim result As New List(Of SeededInvoiceLine)
        Const sql As String =
            "SELECT ExpenseNumber, Category, Description, Amount " &
            "FROM tblExpenses WHERE JobCardId = @a AND IsVoided = 0 " &
            "ORDER BY ExpenseId"
        Dim table As DataTable = _db.ExecuteQuery(sql, New Object() {jobCardId})
        For Each row As DataRow In table.Rows
            ' A blank description falls back to the category, and the expense number is then
            ' appended after two spaces: an empty description, category Towing and expense
            ' number N give "Towing  [N]".
            Dim heading As String = RowMap.GetString(row, "Description")
            If String.IsNullOrWhiteSpace(heading) Then
                heading = RowMap.GetString(row, "Category")
            End If
            ' A quantity of 1 makes UnitPrice equal the recorded Amount, so the line total is
            ' the expense itself; neither InventoryItemId nor JobSegmentId is assigned for
            ' these lines.
            result.Add(New SeededInvoiceLine With {
                .LineType = "Other",
                .Description = heading & "  [" & RowMap.GetString(row, "ExpenseNumber") & "]",
                .Quantity = 1D,
                .UnitPrice = RowMap.GetDecimal(row, "Amount"),
                .Source = "Job expense",
                .IncludeByDefault = False})
        Next
        Return result
    End Function

    ''' <summary>
    ''' Segment ids can be NULL in both the stock and estimate rows; DBNull maps to an empty
    ''' Long? instead of failing the conversion, and any other value goes through
    ''' Convert.ToInt64.
    ''' </summary>
    Private Shared Function NullableLong(row As DataRow, column As String) As Long?
        If Convert.IsDBNull(row(column)) Then
            Return Nothing
        End If
        Return Convert.ToInt64(row(column))
    End Function
End Class
