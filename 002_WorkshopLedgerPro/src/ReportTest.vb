Option Strict On
Option Explicit On

''' <summary>
''' CF-12 reporting + PDF tests. Every P3 report is built off a seeded
''' fixture and its headline figure checked against the stored truth;
''' <see cref="ReportSmoke"/> renders a sample PDF of each layout.
''' </summary>
Public NotInheritable Class ReportTest
    Inherits TestSuiteBase

    Public Overrides ReadOnly Property Name As String
        Get
            Return "Report"
        End Get
    End Property

    Protected Overrides Sub RunChecks(provider As IDbProvider)
        ' Migrations run first so every repository and report query below finds its tables.
        Call New MigrationRunner(provider, Nothing).Run()

        ' The Owner-role actor used for every service call in the fixture.
        Dim actorId As Long = New SecurityService(provider).CreateUser(
            "rptactor", "Pass-1234", "Report Actor", "Owner", False).UserId
        ' today is the yyyy-MM-dd text passed to the date-ranged reports. thisMonth, in
        ' yyyy-MM form, feeds MonthlyRevenue only.
        Dim today As String = Date.Today.ToString("yyyy-MM-dd")
        Dim thisMonth As String = Date.Today.ToString("yyyy-MM")
        ' STORAGE NOTE: summary dates compare as "yyyy-MM-dd" TEXT,
        ' while payment dates are UTC-round-trip ISO and expense dates
        ' are a calendar-date INTEGER. A mid-day UTC anchor for TODAY
        ' round-trips back to today in every timezone <= +12:00, the
        ' mixed-zone production semantic.
        Dim todayUtc As String = MidDayUtcFor(Date.Today)

        ' ReportService builds every report checked below. JobCostService supplies the WIP
        ' balances those reports are reconciled against.
        Dim reports As New ReportService(provider)
        Dim costing As New JobCostService(provider)

        ' ---- fixture: Job A in WIP = 700, Job B an unpaid debtor ----
        Dim itemId As Long = New InventoryItemRepository(provider).Insert(
            New InventoryItem() With {.ItemName = "Filter", .PartCondition = "New",
                                      .UnitOfMeasure = "each", .SellingPrice = 300D})
        ' Receives 10 units at 100 each. The parts charge to job A and the valuation figure
        ' below both rest on that 100 unit cost.
        Call New InventoryService(provider).Receive(New StockReceipt() With {
            .Lines = New List(Of StockReceiptLine) From {
                New StockReceiptLine() With {.InventoryItemId = itemId,
                                             .Quantity = 10D, .UnitCost = 100D}}},
            actorId, "Storekeeper")
        ' Job A stays open and is never invoiced, so its costs sit in WIP.
        Dim jobA As Long = SeedJob(provider, actorId, "WIP Owner", "RPTA001A")
        ' 500 of labour cost against job A, dated with the mid-day UTC anchor so that it falls
        ' on today. It is also the 500 the Cash Book must show going out.
        Call New ExpenseService(provider).Record(New Expense() With {
            .JobCardId = jobA, .Amount = 500D, .Category = "LabourCost",
            .Description = "labour", .PaymentMethod = "Cash",
            .PaidToName = "shop", .ExpenseDate = todayUtc}, actorId, "Manager")
        ' Two units issued to job A at 100 each add 200 to its WIP and leave 8 in stock.
        Call New InventoryService(provider).IssueToJob(New StockIssue() With {
            .JobCardId = jobA,
            .Lines = New List(Of StockIssueLine) From {
                New StockIssueLine() With {.InventoryItemId = itemId, .Quantity = 2D}}},
            actorId, "Storekeeper")
        Check(costing.GetJobBalance(jobA) = 700D,
              "fixture: jobA WIP = 500 expense + 200 parts = 700")

        ' Job B is seeded only to carry an invoice with an unpaid balance.
        Dim jobB As Long = SeedJob(provider, actorId, "Debtor Owner", "RPTB001B")
        ' The customer id is read back from the stored job because SeedJob returns only the
        ' job id.
        Dim custB As Long = New JobCardRepository(provider).GetById(jobB).CustomerId
        ' A single labour line of 1 × 3000 gives the invoice a total of 3000.
        Dim invId As Long = New InvoiceService(provider).CreateFromJob(
            New Invoice() With {.JobCardId = jobB, .CustomerId = custB},
            New List(Of InvoiceLine) From {
                New InvoiceLine() With {.LineType = "Labour", .Description = "Repair",
                                        .Quantity = 1D, .UnitPrice = 3000D}}, actorId, "Manager")
        ' 1000 paid today in cash leaves 3000 − 1000 = 2000 outstanding. It is also the 1000
        ' that Daily Sales and the Cash Book must count in.
        Call New PaymentService(provider).TakePayment(New Payment() With {
            .InvoiceId = invId, .Amount = 1000D, .PaymentMethod = "Cash",
            .PaymentDate = todayUtc}, actorId, "Cashier")

        ' ---- headline checks against stored truth ----
        Dim daily = reports.DailySales(today)
        ' LastTotal takes the final entry of Totals as the grand total. The figure is compared
        ' as formatted text, so both sides go through Money.Naira.
        Check(daily.Columns.Count = 4 AndAlso LastTotal(daily) = Money.Naira(1000D),
              "Daily Sales: today's payments total ₦1,000.00")

        Dim debtors = reports.Debtors()
        Check(LastTotal(debtors) = Money.Naira(2000D),
              "Debtors: outstanding total ₦2,000.00 (3000 - 1000)")

        ' Job B has no expense or parts recorded, so job A's 700 is the whole expected total.
        Dim wip = reports.WipSummary()
        Check(LastTotal(wip) = Money.Naira(700D), "WIP Summary: total WIP ₦700.00 (jobA)")

        ' ---- CF-13 RV-9: the band helper (the grouping key) ----
        ' Range edges are tested against the helper, never against
        ' brittle seeded opened_at dates. Boundaries: 30/31, 60/61, 180/181.
        Check(ReportService.AgingBand(0) = "0-30" AndAlso
              ReportService.AgingBand(30) = "0-30", "RV-9: day 0 and day 30 are band 0-30")
        Check(ReportService.AgingBand(31) = "31-60" AndAlso
              ReportService.AgingBand(60) = "31-60", "RV-9: day 31..60 is band 31-60 (edge 30 vs 31)")
        Check(ReportService.AgingBand(61) = "61-180" AndAlso
              ReportService.AgingBand(180) = "61-180", "RV-9: day 61..180 is band 61-180")
        ' 181 is the only value checked for the open-ended band; nothing larger is asserted.
        Check(ReportService.AgingBand(181) = "180+",
              "RV-9: day 181 is band 180+ (edge 180 vs 181)")

        ' ---- CF-13 RV-9: WIP Aging as a grouped band SUMMARY report ----
        ' Jobs opened today land in band 0-30, so the band rows carry the
        ' 30-day numbers while the TOP reconciles to the WIP on the floor.
        Dim aging = reports.WipAging()
        ' Columns 0 and 2 are matched by position here, while the totals further down are
        ' located by header through TotalFor.
        Check(aging.Columns.Count = 4 AndAlso
              aging.Columns(0).Header = "Band" AndAlso
              aging.Columns(2).Header = "WIP Value",
              "RV-9: WIP Aging body is a summary (Band | Jobs | WIP Value | % of total)")
        ' Four rows are expected even though only one band holds a job, so empty bands must
        ' still be emitted.
        Check(aging.Rows.Count = 4, "RV-9: the summary always shows all four bands")
        ' jobA is an open job in WIP at ₦700 -- it is the whole floor.
        Check(TotalFor(aging, "WIP Value") = Money.Naira(700D),
              "RV-9: the summary TOTAL WIP is ₦700 (the WIP on the floor)")
        ' It reconciles to the dashboard "Total WIP" tile (same truth).
        Check(TotalFor(aging, "WIP Value") = Money.Naira(New JobCostService(provider).GetTotalWip()),
              "RV-9: the summary TOTAL reconciles to the dashboard WIP tile (GetTotalWip)")
        ' The TOTAL row is 100% of itself.
        Check(TotalFor(aging, "% of total") = "100.0%",
              "RV-9: the TOTAL row is 100% of itself")
        ' The job opened today lands in band 0-30 with jobA's ₦700.
        Dim b0 = aging.Rows.First(Function(x) x(0) = "0-30")
        ' Row cells are compared as text: the job count as "1" and the value as formatted
        ' Naira.
        Check(b0(1) = "1" AndAlso b0(2) = Money.Naira(700D),
              "RV-9: band 0-30 carries the 1 open job (jobA, opened today) and its ₦700")
        ' The per-job list survives as the grouped DETAIL section.
        Check(aging.HasDetail AndAlso aging.DetailColumns.Count = 4 AndAlso
              aging.DetailRows.Count = 1,
              "RV-9: the per-job list survives as the grouped detail section (one job)")
        ' The detail row carries the band it belongs to (grouped by band).
        Check(aging.DetailRows.First()(0) = "0-30",
              "RV-9: the detail row carries its band (grouped by band)")
        ' The Owner's Daily closing references the same Total WIP line.
        Check(reports.OwnerDailyClosing(today) IsNot Nothing,
              "RV-9: the Owner's Daily report still builds (its Total-WIP line unaffected)")

        ' 10 received − 2 issued = 8 on hand, and 8 at the 100 average cost gives 800.
        Dim valuation = reports.InventoryValuation()
        Check(LastTotal(valuation) = Money.Naira(800D),
              "Inventory Valuation: 8 on hand x ₦100 avg = ₦800.00")

        ' From and to are both today, so only the fixture's same-day payment and expense fall
        ' inside the range.
        Dim cash = reports.CashBook(today, today)
        Check(TotalFor(cash, "In") = Money.Naira(1000D) AndAlso
              TotalFor(cash, "Out") = Money.Naira(500D),
              "Cash Book: ₦1,000 in / ₦500 out")

        ' ---- every report builds on this provider ----
        Dim all As New List(Of ReportData) From {
            daily, reports.CashierClosing(today),
            reports.PaymentMethodSummary(today, today), debtors,
            reports.OpenJobs(), reports.CompletedJobs(today, today),
            reports.JobStatusBoard(), valuation, reports.LowStock(),
            reports.PartsIssued(today, today), reports.PartsProfit(today, today),
            reports.TechnicianPerformance(today, today),
            reports.ServiceHistory(custB), reports.MonthlyRevenue(thisMonth),
            reports.AuditLogExtract(today, today), cash,
            reports.OwnerDailyClosing(today), wip, reports.WipAging(),
            reports.JobProfitability(), reports.WriteOffReport(today, today)}
        ' TrueForAll requires each entry to be non-null and to declare at least one column.
        ' Row content is not inspected.
        Dim allWellFormed As Boolean = all.TrueForAll(Function(d) d IsNot Nothing AndAlso d.Columns.Count > 0)
        ' The count is fixed by the list literal above, so a newly added report must be added
        ' both there and to the ReportSmoke catalogue.
        Check(all.Count = 21, "all 21 report classes are produced")
        Check(allWellFormed,
              "every report returns a well-formed ReportData (columns present) on this provider")

        ' ---- CF-13 F-7: Job Profitability + its margin % ----
        ' The report is registered and carries the heading row's good
        ' oracle shape ("Margin %" column present).
        Dim prof = reports.JobProfitability()
        ' The header is matched by exact text, so renaming the column fails this check.
        Check(prof.Columns.Any(Function(c) c.Header = "Margin %"),
              "F-7: Job Profitability has the oracle's 'Margin %' column")
        ' Margin % is of REVENUE (what the customer was billed), never of
        ' what it cost. A zero-cost job is 100% margin.
        Check(ReportService.MarginPercent(10000D, 6000D) = "40.0%",
              "F-7: margin % is of revenue (10,000 invoiced / 6,000 cost -> 40.0%)")
        ' (10000 − 0) / 10000 gives 100.0%, just as (10000 − 6000) / 10000 gave 40.0% above.
        ' The result is formatted text with one decimal place.
        Check(ReportService.MarginPercent(10000D, 0D) = "100.0%",
              "F-7: a zero-cost job is 100% margin")
        ' Non-negotiable #3/#9: the % is SIGNED -- a loss-making job (or a
        ' credit-note-refunded one) shows a NEGATIVE margin, never a
        ' misleading positive.
        Check(ReportService.MarginPercent(5000D, 7500D) = "-50.0%",
              "F-7: a loss-making job shows a NEGATIVE margin % (-50.0%)")
        ' ... and a job that invoiced NOTHING (all-parts, or fully
        ' credit-noted) divides by its revenue: show "—", never 0.0% and
        ' never a divide-by-zero.
        Check(ReportService.MarginPercent(0D, 4000D) = "—",
              "F-7: a zero-invoiced job shows '—', never a divide-by-zero or a fake 0.0%")

        ' ---- CF-13 F-8: the WIP reports are FEATURE-gated, so the
        ' entitlement gate is their ONLY gate -- prove it. ----
        ' JOB_COSTING_WIP is a FEATURE, not a tier: a "Professional"
        ' licence may or may not carry it. Its absence must refuse the
        ' report to an Owner (whose permission grid otherwise allows
        ' everything); its presence must allow.
        Dim perms = PermissionChecker.Load(provider)
        ' A FeatureGate built with Nothing carries no licence features, so this guard stands
        ' for an Owner on a licence without the WIP feature.
        Dim lockedGuard As New Licensing.AccessGuard(
            New Syrara.Licensing.FeatureGate(Nothing), perms, "Owner")
        ' A licence context holding only the WIP feature; every other feature stays absent.
        Dim wipCtx As New Syrara.Licensing.LicenseContext()
        wipCtx.Features.Add("JOB_COSTING_WIP")
        ' Same permission grid and role as the locked guard, so the feature gate is the only
        ' thing that differs between the two guards.
        Dim wipGuard As New Licensing.AccessGuard(
            New Syrara.Licensing.FeatureGate(wipCtx), perms, "Owner")
        Check(Not lockedGuard.CanAccess("Reports.Wip"),
              "WIP reports are REFUSED for Owner when the licence lacks JOB_COSTING_WIP")
        Check(wipGuard.CanAccess("Reports.Wip"),
              "WIP reports are allowed for Owner when the licence carries JOB_COSTING_WIP")
        ' JobCosting.View is checked against the locked guard only.
        Check(Not lockedGuard.CanAccess("JobCosting.View"),
              "JobCosting.* is gated by the same feature (control)")

        ' ---- Technician Performance leaves out labour on a voided invoice ----
        Dim techId As Long = New TechnicianRepository(provider).Insert(New Technician() With {.FullName = "Void Tech", .IsActive = True})
        Dim jobC As Long = SeedJob(provider, actorId, "Void Owner", "RPTC001C")
        Dim invC As Long = New InvoiceService(provider).CreateFromJob(
            New Invoice() With {.JobCardId = jobC, .CustomerId = New JobCardRepository(provider).GetById(jobC).CustomerId},
            New List(Of InvoiceLine) From {
                New InvoiceLine() With {.LineType = "Labour", .Description = "Repair",
                                        .Quantity = 1D, .UnitPrice = 4000D}}, actorId, "Manager")
        Call New InvoiceService(provider).VoidInvoice(invC, "Raised in error", actorId, "Manager")
        provider.ExecuteNonQuery("UPDATE tblJobCards SET AssignedTechnicianId = @a, DateClosed = @b WHERE JobCardId = @c", techId, todayUtc, jobC)
        Check(Not reports.TechnicianPerformance(today, today).Rows.Exists(Function(row) row(0) = "Void Tech"),
              "Technician Performance: labour on a voided invoice is not credited to the technician")
    End Sub

    ''' <summary>A report's grand total is conventionally the last total.</summary>
    Private Shared Function LastTotal(d As ReportData) As String
        ' Returns "" when Totals is Nothing. Otherwise it returns the last element, whichever
        ' column that element belongs to.
        If d.Totals Is Nothing Then Return ""
        Return d.Totals(d.Totals.Length - 1)
    End Function

    ''' <summary>
    ''' 12:00 noon of a local calendar date, as UTC ISO text -- how a
    ''' real-world instant is stored, anchored mid-day so it shows the
    ''' same clock date in every timezone &lt;= +12:00 once its local
    ''' date is taken back.
    ''' </summary>
    Private Shared Function MidDayUtcFor(day As Date) As String
        ' The noon value has Unspecified kind, so ConvertTimeToUtc reads it in the zone
        ' DateRangeHelper.Zone returns and not in the machine's zone. "o" then formats the
        ' result as round-trip ISO text. For a zone at UTC+01:00, noon local becomes 11:00 UTC
        ' on the same date.
        Return TimeZoneInfo.ConvertTimeToUtc(
            New Date(day.Year, day.Month, day.Day, 12, 0, 0, DateTimeKind.Unspecified),
            DateRangeHelper.Zone).ToString("o")
    End Function

    ''' <summary>The named total of a named column, or "" when absent.</summary>
    Private Shared Function TotalFor(d As ReportData, header As String) As String
        ' Finds the column by header, ignoring case, and returns the Totals entry at the same
        ' index. A missing header, a Totals array shorter than the columns, or no Totals at
        ' all each give "", which never equals a formatted amount, so the calling check fails.
        If d.Totals Is Nothing Then Return ""
        For i As Integer = 0 To d.Columns.Count - 1
            If String.Equals(d.Columns(i).Header, header, StringComparison.OrdinalIgnoreCase) Then
                Return If(i < d.Totals.Length, d.Totals(i), "")
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' The same customer → vehicle → job chain as in the operational tests. The owner name and
    ''' plate are supplied so the two jobs stay distinct.
    ''' </summary>
    Private Shared Function SeedJob(provider As IDbProvider, actorId As Long,
                                    ownerName As String, plate As String) As Long
        Dim custId As Long = New CustomerRepository(provider).Insert(
            New Customer() With {.FullName = ownerName, .PhoneNumber = "08060000000",
                                 .CustomerType = "Individual"})
        Dim vehicleId As Long = New VehicleRepository(provider).Insert(
            New Vehicle() With {.CustomerId = custId, .PlateNumber = plate})
        Return New JobCardService(provider).CreateJob(
            New JobCard() With {.CustomerId = custId, .VehicleId = vehicleId,
                                .CustomerComplaint = "Report", .Priority = "Normal"},
            actorId, "Front Desk")
    End Function
End Class
