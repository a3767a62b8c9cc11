Public Class InventoryPrintService
    Private ReadOnly _db As IDbProvider
    Private ReadOnly _profiles As WorkshopProfileRepository

    Public Sub New(provider As IDbProvider)
        _db = provider
        _profiles = New WorkshopProfileRepository(provider)
    End Sub

    Public Function BuildIssueSlipModel(stockIssueId As Long) As IssueSlipModel
        ' The inner join on tblJobCards means an issue without a matching job card row returns
        ' nothing and is reported as not found. The technician join is a left join, so a missing
        ' technician only leaves TechName empty.
        Dim rowsHead As DataTable = _db.ExecuteQuery(
            "SELECT si.IssueNumber AS IssueNumber, si.IssueDate AS IssueDate, " &
            "si.IssuedToName AS IssuedToName, si.IssuedToTechnicianId AS IssuedToTechnicianId, " &
            "j.JobCardNumber AS JobCardNumber, t.FullName AS TechName " &
            "FROM tblStockIssues si " &
            "INNER JOIN tblJobCards j ON j.JobCardId = si.JobCardId " &
            "LEFT JOIN tblTechnicians t ON t.TechnicianId = si.IssuedToTechnicianId " &
            "WHERE si.StockIssueId = @a", stockIssueId)
        If rowsHead.Rows.Count = 0 Then Throw New InvalidOperationException("Stock issue not found.")
        Dim h As DataRow = rowsHead.Rows(0)

        Dim profile As WorkshopProfile = _profiles.GetProfile()
        Dim issuedTo As String = RowMap.GetString(h, "IssuedToName")
        ' A typed IssuedToName wins, and the linked technician's name is the fallback.
        If String.IsNullOrEmpty(issuedTo) Then issuedTo = RowMap.GetString(h, "TechName")

        ' With no profile, or a blank workshop name, the slip shows "WorkshopLedger Pro", and the
        ' phone is blank without a profile. PrintedAt uses local time.
        Dim model As New IssueSlipModel With {
            .WorkshopName = If(profile Is Nothing OrElse String.IsNullOrEmpty(profile.WorkshopName), "WorkshopLedger Pro", profile.WorkshopName),
            .WorkshopPhone = If(profile IsNot Nothing, profile.Phone1, ""),
            .IssueNumber = RowMap.GetString(h, "IssueNumber"),
            .IssueDate = ShortDate(RowMap.GetString(h, "IssueDate")),
            .JobCardNumber = RowMap.GetString(h, "JobCardNumber"),
            .IssuedTo = issuedTo,
            .PrintedAt = DateTime.Now.ToString("yyyy-MM-dd HH:mm")}

        ' Lines come out in StockIssueLineId order, which follows the order IssueToJob inserted
        ' them.
        Dim lines As DataTable = _db.ExecuteQuery(
            "SELECT it.ItemName AS ItemName, it.SupplierPartNumber AS SupplierPartNumber, " &
            "l.Quantity AS Quantity, it.UnitOfMeasure AS UnitOfMeasure " &
            "FROM tblStockIssueLines l " &
            "INNER JOIN tblInventoryItems it ON it.InventoryItemId = l.InventoryItemId " &
            "WHERE l.StockIssueId = @a ORDER BY l.StockIssueLineId", stockIssueId)
        For Each r As DataRow In lines.Rows
            Dim partNo As String = RowMap.GetString(r, "SupplierPartNumber")
            ' A supplier part number is appended in brackets when present. Quantity uses "0.##",
            ' so 2.50 prints as "2.5" and 3 as "3".
            model.Lines.Add(New IssueSlipLine With {
                .ItemName = RowMap.GetString(r, "ItemName") & If(String.IsNullOrEmpty(partNo), "", "  [" & partNo & "]"),
                .QuantityText = RowMap.GetDecimal(r, "Quantity").ToString("0.##"),
                .UnitOfMeasure = RowMap.GetString(r, "UnitOfMeasure")})
        Next
        Return model
    End Function

    Public Sub GenerateIssueSlip(stockIssueId As Long, outputPath As String)
        ' The model is built first, so an unknown issue throws before anything is written to
        ' outputPath.
        QuestPDF.Fluent.GenerateExtensions.GeneratePdf(New IssueSlipDocument(BuildIssueSlipModel(stockIssueId)), outputPath)
    End Sub

    Private Shared Function ShortDate(iso As String) As String
        Return UiTheme.FriendlyDateOnly(iso)
    End Function
End Class
