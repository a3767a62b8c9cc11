''' <summary>
''' Renders the post-seed/validate report (ARCH §4.3) as plain text and as a
''' <see cref="ReportData"/> grid (the grid also feeds the PDF/DOCX/XLSX/CSV
''' exporters). Read-only against a connected provider; the seed lifecycle is
''' never touched.
''' </summary>
Public NotInheritable Class UatSeedReport
    ''' <summary>
    ''' Filled only by Compose with the full plain-text report, including the row-count,
    ''' distribution, marker and invariant sections.
    ''' </summary>
    Public Property Text As String
    Public Property Data As ReportData
    ''' <summary>
    ''' Computed once, before any output is built, so the subtitle banner, the closing RESULT line
    ''' and the grid's totals row always agree.
    ''' </summary>
    Public Property AllInvariantsPass As Boolean

    ''' <summary>
    ''' Private so that every instance comes from Compose, which sets all three properties before
    ''' returning it.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>Build the report from a connected DB + the in-memory outcome +
    ''' the invariant results.</summary>
    Public Shared Function Compose(db As IDbProvider, profile As UatProfile, seedN As Integer, outcome As UatSeedOutcome, invariants As List(Of InvariantResult), durationMs As Long) As UatSeedReport
        Dim r As New UatSeedReport
        ' This has to come before the ReportData is built, because the subtitle reads it.
        r.AllInvariantsPass = UatInvariants.AllPass(invariants)

        ' Duration uses integer division, so 2999 ms shows as 2 s. GeneratedAt carries the rng
        ' seed rather than a clock time.
        Dim rd As ReportData = New ReportData With {
            .Title = "UAT Seed Report — " & profile.Name,
            .Subtitle = "rng " & seedN & "  ·  " & db.ProviderName & "  ·  " & (durationMs \ 1000) & " s  ·  " & If(r.AllInvariantsPass, "ALL INVARIANTS PASSED", "INVARIANT FAILURE"),
            .WorkshopName = "WorkshopLedger Pro — UAT SEED - NOT REAL DATA (do not use)",
            .GeneratedAt = "rng " & seedN}
        ' Every row added later must supply exactly four strings in this column order. Only the
        ' Value column is passed True.
        rd.AddColumn("Section", False)
        rd.AddColumn("Item", False)
        rd.AddColumn("Value", True)
        rd.AddColumn("Status", False)

        Dim sb As New System.Text.StringBuilder
        sb.AppendLine("WorkshopLedger Pro — UAT SEED REPORT")
        sb.AppendLine("profile=" & profile.Name & "  rng=" & seedN & "  provider=" & db.ProviderName & "  duration=" & (durationMs \ 1000) & "s  lanes: bulk=" & outcome.BulkLaneJobs & " service=" & outcome.ServiceLaneJobs)
        sb.AppendLine(New String("="c, 78))

        ' ---- row counts ----
        Dim tables As String() = {"tblCustomers", "tblVehicles", "tblJobCards", "tblJobStatusHistory",
            "tblEstimates", "tblEstimateLines", "tblInvoices", "tblInvoiceLines",
            "tblPayments", "tblExpenses", "tblInventoryItems", "tblStockReceipts",
            "tblStockReceiptLines", "tblStockIssues", "tblStockIssueLines",
            "tblPartReturns", "tblStockAdjustments", "tblJobCostLedger", "tblSuppliers",
            "tblTechnicians", "tblAuditLog"}
        sb.AppendLine("ROW COUNTS")
        Dim total As Long = 0
        For Each t In tables
            ' The table name is joined straight into the SQL from the fixed array above.
            ' Convert.ToInt64 accepts whatever numeric type the provider returns for COUNT(*).
            Dim c As Long = Convert.ToInt64(db.ExecuteScalar("SELECT COUNT(*) FROM " & t))
            total += c
            ' The text uses raw digits right-aligned in 10 characters. The grid uses N0, which
            ' adds culture group separators, so 12345 becomes "12,345" under an English culture.
            sb.AppendLine("  " & t.PadRight(26) & c.ToString.PadLeft(10))
            rd.AddRow({"rows", t, c.ToString("N0"), ""})
        Next
        sb.AppendLine("  " & "TOTAL".PadRight(26) & total.ToString.PadLeft(10))
        rd.AddRow({"rows", "TOTAL", total.ToString("N0"), ""})
        sb.AppendLine("")

        ' ---- distributions vs targets (informational: tolerance is applied
        ' by the invariant suite as +/-2%; surfaced here so a human can eyeball) ----
        sb.AppendLine("DISTRIBUTIONS (achieved% vs target%)")
        ' Each category total is the sum of its own counts map and becomes the denominator for
        ' that section's percentages.
        Dim jobTotal As Integer = SumValues(outcome.StatusCounts)
        AppendDist(sb, rd, "job status", outcome.StatusCounts, jobTotal, JobStatusTargets())
        Dim invTotal As Integer = SumValues(outcome.InvoiceStatusCounts)
        AppendDist(sb, rd, "invoice status", outcome.InvoiceStatusCounts, invTotal, InvoiceTargets())
        Dim payTotal As Integer = SumValues(outcome.PaymentMethodCounts)
        AppendDist(sb, rd, "payment method", outcome.PaymentMethodCounts, payTotal, PaymentTargets())
        sb.AppendLine("")

        ' ---- actual-mess marker counts (no distribution target — just counts
        ' per kind, no tolerance claim) ----
        sb.AppendLine("MESS MARKERS")
        ' Marker counts come from the in-memory outcome, not from the database, and carry no
        ' target or status.
        AppendMarker(sb, rd, "split-payment invoices", outcome.SplitPaymentInvoices)
        AppendMarker(sb, rd, "voided payments", outcome.VoidedPayments)
        AppendMarker(sb, rd, "voided expenses", outcome.VoidedExpenses)
        AppendMarker(sb, rd, "WIP write-offs", outcome.WriteOffs)
        AppendMarker(sb, rd, "part returns", outcome.PartReturns)
        AppendMarker(sb, rd, "defective returns", outcome.DefectiveReturns)
        AppendMarker(sb, rd, "stock adjustments", outcome.StockAdjustments)
        AppendMarker(sb, rd, "superseded estimates", outcome.SupersededEstimates)
        sb.AppendLine("")

        ' ---- invariants ----
        sb.AppendLine("INVARIANTS")
        ' Each invariant gives two text lines (verdict plus indented detail) and one grid row,
        ' with the detail in Value and PASS or FAIL in Status.
        For Each ir In invariants
            sb.AppendLine("  " & If(ir.Ok, "PASS", "FAIL") & "  " & ir.Name)
            sb.AppendLine("        " & ir.Detail)
            rd.AddRow({"invariant", ir.Name, ir.Detail, If(ir.Ok, "PASS", "FAIL")})
        Next
        sb.AppendLine("")
        sb.AppendLine("RESULT: " & If(r.AllInvariantsPass, "ALL INVARIANTS PASSED", "INVARIANT FAILURE"))
        rd.TotalsLabel = "RESULT"
        ' Four entries to match the four columns. Only Status is filled.
        rd.Totals = {"", "", "", If(r.AllInvariantsPass, "PASS", "FAIL")}

        r.Text = sb.ToString()
        r.Data = rd
        Return r
    End Function

    ''' <summary>
    ''' The loop runs over the achieved counts, not the targets. A target key with no count never
    ''' appears, and a count key missing from the targets prints "target 0%". For example, 300
    ''' Closed out of 500 jobs gives 60.0% against target 60%.
    ''' </summary>
    Private Shared Sub AppendDist(sb As System.Text.StringBuilder, rd As ReportData, label As String, counts As Dictionary(Of String, Integer), total As Integer, targets As Dictionary(Of String, Integer))
        For Each kvp In counts
            ' The guard keeps an empty category from dividing 0.0 by zero, which would print NaN.
            Dim pct As Double = If(total > 0, (100.0 * kvp.Value / total), 0)
            Dim tgt As Integer = 0
            ' The TryGetValue result is ignored. On a miss, tgt stays 0.
            targets.TryGetValue(kvp.Key, tgt)
            Dim line As String = label & "  " & kvp.Key.PadRight(20) & kvp.Value.ToString.PadLeft(8) & "  " & pct.ToString("F1") & "%  (target " & tgt & "%)"
            sb.AppendLine("  " & line)
            rd.AddRow({label, kvp.Key, kvp.Value.ToString("N0") & "  " & pct.ToString("F1") & "%", "target " & tgt & "%"})
        Next
    End Sub

    Private Shared Sub AppendMarker(sb As System.Text.StringBuilder, rd As ReportData, label As String, n As Integer)
        sb.AppendLine("  " & label.PadRight(26) & n.ToString.PadLeft(8))
        rd.AddRow({"mess", label, n.ToString("N0"), ""})
    End Sub

    ''' <summary>
    ''' Integer sum. An empty map returns 0, which makes every percentage in that section 0.
    ''' </summary>
    Private Shared Function SumValues(map As Dictionary(Of String, Integer)) As Integer
        Dim s As Integer = 0
        For Each v In map.Values
            s += v
        Next
        Return s
    End Function

    ''' <summary>
    ''' The targets add up to 100. Keys must match the outcome's status keys exactly, because the
    ''' dictionary uses the default case-sensitive string comparer.
    ''' </summary>
    Private Shared Function JobStatusTargets() As Dictionary(Of String, Integer)
        Return New Dictionary(Of String, Integer) From {
            {"Closed", 60}, {"Delivered", 8}, {"WorkInProgress", 8}, {"AwaitingParts", 7},
            {"AwaitingApproval", 7}, {"Cancelled", 5}, {"Opened", 1}, {"AwaitingInspection", 1},
            {"InspectionInProgress", 1}, {"QualityCheck", 1}, {"ReadyForDelivery", 1}}
    End Function

    ''' <summary>
    ''' Invoice targets add up to 100: 65 + 20 + 12 + 3.
    ''' </summary>
    Private Shared Function InvoiceTargets() As Dictionary(Of String, Integer)
        Return New Dictionary(Of String, Integer) From {
            {"Paid", 65}, {"PartPaid", 20}, {"Unpaid", 12}, {"Void", 3}}
    End Function

    ''' <summary>
    ''' Payment-method targets add up to 100: 45 + 35 + 15 + 5.
    ''' </summary>
    Private Shared Function PaymentTargets() As Dictionary(Of String, Integer)
        Return New Dictionary(Of String, Integer) From {
            {"Cash", 45}, {"BankTransfer", 35}, {"POS", 15}, {"Cheque", 5}}
    End Function
End Class
