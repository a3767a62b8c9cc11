Imports QuestPDF.Fluent
Imports QuestPDF.Infrastructure

''' <summary>
''' Builds report data (and, for the service-history case, a QuestPDF
''' document) from the persistence layer + query services. No form
''' touches SQL. Each report returns a <see cref="ReportData"/> shape,
''' so a report is laid out the same way wherever it is shown.
''' </summary>
Public Class ReportService

    ''' <summary>
    ''' The one provider every query below runs on. Ad-hoc report SQL goes straight through it,
    ''' and the helper services below wrap the same provider.
    ''' </summary>
    Private ReadOnly _db As IDbProvider
    Private ReadOnly _profiles As WorkshopProfileRepository
    Private ReadOnly _billing As BillingQueryService
    Private ReadOnly _inventory As InventoryQueryService
    Private ReadOnly _cost As JobCostService
    Private ReadOnly _stock As StockRepository

    ''' <summary>
    ''' All five helpers are built over the provider passed in, so every report reads the same
    ''' database. InventoryItemRepository and CashBookService are instead created fresh inside
    ''' the reports that use them.
    ''' </summary>
    Public Sub New(provider As IDbProvider)
        _db = provider
        _profiles = New WorkshopProfileRepository(provider)
        _billing = New BillingQueryService(provider)
        _inventory = New InventoryQueryService(provider)
        _cost = New JobCostService(provider)
        _stock = New StockRepository(provider)
    End Sub

    ' ════════════════ Daily Cash ════════════════

    ''' <summary>Every payment received on the local day, in receipt
    ''' order, footed with the day's total.</summary>
    Public Function DailySales(dayYmd As String) As ReportData
        ' Head stamps the workshop name and generation time. The column order set next must
        ' match the order of values in each AddRow call and in Totals.
        Dim r = Head("Daily Sales", "Payments received " & dayYmd)
        r.AddColumn("Receipt", False)
        r.AddColumn("Customer", False)
        r.AddColumn("Method", False)
        r.AddColumn("Amount", True)

        ' The running sum is kept in Decimal alongside the rows, so the footer equals the sum
        ' of the displayed amounts without a second query.
        Dim total As Decimal = 0
        ' Voided payments are excluded. The day runs from DayLo to DayHi, compared half-open
        ' (>= @a, < @b), with the two bounds filling @a and @b in the order given. The INNER
        ' JOIN drops any payment whose customer row is absent.
        For Each dr As DataRow In _db.ExecuteQuery(
            "SELECT p.ReceiptNumber AS ReceiptNumber, c.FullName AS Customer, " &
            "p.PaymentMethod AS PaymentMethod, p.Amount AS Amount " &
            "FROM tblPayments p INNER JOIN tblCustomers c ON c.CustomerId = p.CustomerId " &
            "WHERE p.IsVoided = 0 AND p.PaymentDate >= @a AND p.PaymentDate < @b " &
            "ORDER BY p.PaymentId", DayLo(dayYmd), DayHi(dayYmd)).Rows
            Dim amt = RowMap.GetDecimal(dr, "Amount")
            total += amt
            r.AddRow(RowMap.GetString(dr, "ReceiptNumber"),
                     RowMap.GetString(dr, "Customer"),
                     RowMap.GetString(dr, "PaymentMethod"),
                     Money.Naira(amt))
        Next
        r.TotalsLabel = "TOTAL"
        ' Totals holds one string per column, with the label in the first cell and blanks
        ' under the text columns.
        r.Totals = New String() {"TOTAL", "", "", Money.Naira(total)}
        Return r
    End Function

    ''' <summary>Cashier closing: per payment-method, confirmed
    ''' vs pending (transfer reference still "PENDING").</summary>
    Public Function CashierClosing(dayYmd As String) As ReportData
        Dim r = Head("Cashier Closing", "Confirmed vs pending transfers " & dayYmd)
        r.AddColumn("Method", False)
        r.AddColumn("Confirmed", True)
        r.AddColumn("Pending", True)

        Dim totalConfirmed As Decimal = 0
        Dim totalPending As Decimal = 0
        ' Each payment lands in exactly one of the two CASE sums, chosen by its
        ' ReferenceNumber. Per method, Confirmed plus Pending therefore equals that method's
        ' non-voided total for the day. For example, transfers of 50,000 confirmed and 20,000
        ' marked PENDING give 50,000 and 20,000.
        For Each dr As DataRow In _db.ExecuteQuery(
            "SELECT PaymentMethod, " &
            "SUM(CASE WHEN ReferenceNumber = 'PENDING' THEN 0 ELSE Amount END) AS Confirmed, " &
            "SUM(CASE WHEN ReferenceNumber = 'PENDING' THEN Amount ELSE 0 END) AS Pending " &
            "FROM tblPayments WHERE IsVoided = 0 AND PaymentDate >= @a AND PaymentDate < @b " &
            "GROUP BY PaymentMethod ORDER BY PaymentMethod", DayLo(dayYmd), DayHi(dayYmd)).Rows
            Dim c As Decimal = RowMap.GetDecimal(dr, "Confirmed")
            Dim p As Decimal = RowMap.GetDecimal(dr, "Pending")
            totalConfirmed += c
            totalPending += p
            r.AddRow(RowMap.GetString(dr, "PaymentMethod"),
                     Money.Naira(c), Money.Naira(p))
        Next
        r.TotalsLabel = "TOTAL"
        ' The footer sums the two columns independently from the per-method rows.
        r.Totals = New String() {"TOTAL", Money.Naira(totalConfirmed), Money.Naira(totalPending)}
        Return r
    End Function

    ''' <summary>Count and value per payment-method over a range.</summary>
    Public Function PaymentMethodSummary(fromYmd As String, toYmd As String) As ReportData
        Dim r = Head("Payment-Method Summary", fromYmd & " to " & toYmd)
        r.AddColumn("Method", False)
        r.AddColumn("Count", True)
        r.AddColumn("Total", True)
        Dim total As Decimal = 0
        ' The range spans from the start bound of fromYmd to the end bound of toYmd, so both
        ' end days are included. The query returns one row per method with its payment count
        ' and value.
        For Each dr As DataRow In _db.ExecuteQuery(
            "SELECT PaymentMethod, COUNT(*) AS Cnt, SUM(Amount) AS Total " &
            "FROM tblPayments WHERE IsVoided = 0 " &
            "AND PaymentDate >= @a AND PaymentDate < @b " &
            "GROUP BY PaymentMethod ORDER BY PaymentMethod", DayLo(fromYmd), DayHi(toYmd)).Rows
            Dim t = RowMap.GetDecimal(dr, "Total")
            total += t
            ' COUNT(*) is read through GetInt. The count column gets no footer value.
            r.AddRow(RowMap.GetString(dr, "PaymentMethod"),
                     RowMap.GetInt(dr, "Cnt").ToString(),
                     Money.Naira(t))
        Next
        r.TotalsLabel = "TOTAL"
        r.Totals = New String() {"TOTAL", "", Money.Naira(total)}
        Return r
    End Function

    ''' <summary>All customers with an outstanding balance today,
    ''' via BillingQueryService.Debtors.</summary>
    Public Function Debtors() As ReportData
        Dim r = Head("Debtors", "Outstanding balances")
        r.AddColumn("Customer", False)
        r.AddColumn("Phone", False)
        r.AddColumn("Invoices", True)
        r.AddColumn("Oldest", False)
        r.AddColumn("Outstanding", True)
        Dim total As Decimal = 0
        ' Each debtor record arrives already aggregated per customer; only the Outstanding
        ' values are summed here.
        For Each d In _billing.Debtors()
            total += d.Outstanding
            ' The oldest invoice date goes through ShortDate for display, and the five cells
            ' line up with the five columns above.
            r.AddRow(d.CustomerName, d.PhoneNumber, d.InvoiceCount.ToString(),
                     ShortDate(d.OldestInvoiceDate), Money.Naira(d.Outstanding))
        Next
        r.TotalsLabel = "TOTAL"
        r.Totals = New String() {"TOTAL", "", "", "", Money.Naira(total)}
        Return r
    End Function

    ' ════════════════ Job / Technician ════════════════

    ''' <summary>Not-yet-Closed/Cancelled jobs with customer, vehicle,
    ''' status, and the date the job opened.</summary>
    Public Function OpenJobs() As ReportData
        Dim r = Head("Open Jobs", "Jobs not yet Closed/Cancelled")
        r.AddColumn("Job", False)
        r.AddColumn("Customer", False)
        r.AddColumn("Vehicle", False)
        r.AddColumn("Status", False)
        r.AddColumn("Opened", False)
        ' Anything whose status is not exactly Closed or Cancelled counts as open. Newest job
        ' cards come first by id, and a job missing its customer or vehicle row is dropped by
        ' the INNER JOINs.
        For Each dr As DataRow In _db.ExecuteQuery(
            "SELECT j.JobCardNumber AS JobCardNumber, c.FullName AS Customer, " &
            "v.PlateNumber AS Plate, j.CurrentStatus AS Status, " &
            "j.DateOpened AS DateOpened " &
            "FROM tblJobCards j " &
            "INNER JOIN tblCustomers c ON c.CustomerId = j.CustomerId " &
            "INNER JOIN tblVehicles v ON v.VehicleId = j.VehicleId " &
            "WHERE j.CurrentStatus NOT IN ('Closed', 'Cancelled') " &
            "ORDER BY j.JobCardId DESC").Rows
            r.AddRow(RowMap.GetString(dr, "JobCardNumber"),
                     RowMap.GetString(dr, "Customer"),
                     RowMap.GetString(dr, "Plate"),
                     RowMap.GetString(dr, "Status"),
                     ShortDate(RowMap.GetString(dr, "DateOpened")))
        Next
        Return r
    End Function

    ''' <summary>Jobs CLOSED in a range (closure date).</summary>
    Public Function CompletedJobs(fromYmd As String, toYmd As String) As ReportData
        Dim r = Head("Completed Jobs", fromYmd & " to " & toYmd)
        r.AddColumn("Job", False)
        r.AddColumn("Customer", False)
        r.AddColumn("Closed", False)
        ' A job must both carry status Closed now and have a DateClosed inside the range. A
        ' job closed in range whose status has since changed is left out.
        For Each dr As DataRow In _db.ExecuteQuery(
            "SELECT j.JobCardNumber AS JobCardNumber, c.FullName AS Customer, " &
            "j.DateClosed AS DateClosed " &
            "FROM tblJobCards j " &
            "INNER JOIN tblCustomers c ON c.CustomerId = j.CustomerId " &
            "WHERE j.CurrentStatus = 'Closed' " &
            "AND j.DateClosed >= @a AND j.DateClosed < @b " &
            "ORDER BY j.DateClosed DESC", DayLo(fromYmd), DayHi(toYmd)).Rows
            r.AddRow(RowMap.GetString(dr, "JobCardNumber"),
                     RowMap.GetString(dr, "Customer"),
                     ShortDate(RowMap.GetString(dr, "DateClosed")))
        Next
        Return r
    End Function

    ''' <summary>Job counts grouped by CurrentStatus.</summary>
    Public Function JobStatusBoard() As ReportData
        Dim r = Head("Job Status Board", "Jobs by status")
        r.AddColumn("Status", False)
        r.AddColumn("Jobs", True)
        ' Counts every job card with no date filter, one row per distinct status string.
        For Each dr As DataRow In _db.ExecuteQuery(
            "SELECT CurrentStatus, COUNT(*) AS Cnt " &
            "FROM tblJobCards GROUP BY CurrentStatus " &
            "ORDER BY CurrentStatus").Rows
            r.AddRow(RowMap.GetString(dr, "CurrentStatus"),
                     RowMap.GetInt(dr, "Cnt").ToString())
        Next
        Return r
    End Function

    ' ════════════════ Inventory ════════════════

    ''' <summary>Every active item's on-hand balance valued at average
    ''' cost; footed with the grand total.</summary>
    Public Function InventoryValuation() As ReportData
        Dim r = Head("Inventory Valuation", "Stock at average cost")
        r.AddColumn("Item", False)
        r.AddColumn("QoH", True)
        r.AddColumn("Avg cost", True)
        r.AddColumn("Value", True)
        Dim total As Decimal = 0
        ' The repository is built per call. Each active item's value is on-hand quantity times
        ' average cost, e.g. 12.5 × 800 = 10,000, and the footer sums those values.
        For Each i In New InventoryItemRepository(_db).GetActive()
            Dim value As Decimal = i.QuantityOnHand * i.AverageCost
            total += value
            ' "0.##" shows up to two decimals and drops trailing zeros, so 12.50 prints as
            ' 12.5 and 3 as 3.
            r.AddRow(i.ItemName, i.QuantityOnHand.ToString("0.##"),
                     Money.Naira(i.AverageCost), Money.Naira(value))
        Next
        r.TotalsLabel = "TOTAL"
        r.Totals = New String() {"TOTAL", "", "", Money.Naira(total)}
        Return r
    End Function

    ''' <summary>Active items at or below their reorder level.</summary>
    Public Function LowStock() As ReportData
        Dim r = Head("Low Stock", "At or below reorder level")
        r.AddColumn("Item", False)
        r.AddColumn("QoH", True)
        r.AddColumn("Reorder", True)
        ' InventoryQueryService decides which items qualify against their reorder level; this
        ' method only formats the quantities.
        For Each i In _inventory.LowStock()
            r.AddRow(i.ItemName, i.QuantityOnHand.ToString("0.##"),
                     i.ReorderLevel.ToString("0.##"))
        Next
        Return r
    End Function

    ''' <summary>Every part issued to a job in range (operational: qty
    ''' + cost, no sell price).</summary>
    Public Function PartsIssued(fromYmd As String, toYmd As String) As ReportData
        Dim r = Head("Parts Issued", fromYmd & " to " & toYmd)
        r.AddColumn("Job", False)
        r.AddColumn("Item", False)
        r.AddColumn("Qty", True)
        r.AddColumn("Cost", True)
        ' Line cost multiplies quantity by UnitCostAtIssue, the cost captured when the part
        ' left stock, so later average-cost changes do not move it. Filtering uses the issue
        ' header's IssueDate, with the newest issue first.
        For Each dr As DataRow In _db.ExecuteQuery(
            "SELECT j.JobCardNumber AS JobCardNumber, it.ItemName AS ItemName, " &
            "l.Quantity AS Quantity, (l.UnitCostAtIssue * l.Quantity) AS LineCost " &
            "FROM tblStockIssueLines l " &
            "INNER JOIN tblStockIssues s ON s.StockIssueId = l.StockIssueId " &
            "INNER JOIN tblJobCards j ON j.JobCardId = s.JobCardId " &
            "INNER JOIN tblInventoryItems it ON it.InventoryItemId = l.InventoryItemId " &
            "WHERE s.IssueDate >= @a AND s.IssueDate < @b " &
            "ORDER BY s.StockIssueId DESC", DayLo(fromYmd), DayHi(toYmd)).Rows
            r.AddRow(RowMap.GetString(dr, "JobCardNumber"),
                     RowMap.GetString(dr, "ItemName"),
                     RowMap.GetDecimal(dr, "Quantity").ToString("0.##"),
                     Money.Naira(RowMap.GetDecimal(dr, "LineCost")))
        Next
        Return r
    End Function

    ''' <summary>FINANCIAL: parts revenue − parts cost per job, footed.</summary>
    Public Function PartsProfit(fromYmd As String, toYmd As String) As ReportData
        Dim r = Head("Parts Profit", fromYmd & " to " & toYmd & "  (financial)")
        r.AddColumn("Job", False)
        r.AddColumn("Parts revenue", True)
        r.AddColumn("Parts cost", True)
        r.AddColumn("Profit", True)
        Dim rev As Decimal = 0
        Dim cost As Decimal = 0
        ' Revenue and cost are each summed per job from the price and cost captured at issue
        ' time. The profit cell is revenue minus cost, e.g. 15,000 − 9,000 = 6,000.
        For Each dr As DataRow In _db.ExecuteQuery(
            "SELECT s.JobCardId AS JobCardId, j.JobCardNumber AS JobCardNumber, " &
            "SUM(l.UnitPriceAtIssue * l.Quantity) AS Revenue, " &
            "SUM(l.UnitCostAtIssue * l.Quantity) AS Cost " &
            "FROM tblStockIssueLines l " &
            "INNER JOIN tblStockIssues s ON s.StockIssueId = l.StockIssueId " &
            "INNER JOIN tblJobCards j ON j.JobCardId = s.JobCardId " &
            "WHERE s.IssueDate >= @a AND s.IssueDate < @b " &
            "GROUP BY s.JobCardId, j.JobCardNumber " &
            "ORDER BY j.JobCardNumber", DayLo(fromYmd), DayHi(toYmd)).Rows
            Dim rv = RowMap.GetDecimal(dr, "Revenue")
            Dim c = RowMap.GetDecimal(dr, "Cost")
            rev += rv
            cost += c
            r.AddRow(RowMap.GetString(dr, "JobCardNumber"),
                     Money.Naira(rv), Money.Naira(c), Money.Naira(rv - c))
        Next
        r.TotalsLabel = "TOTAL"
        ' The footer profit is taken from the summed revenue and cost, which equals the sum of
        ' the per-job profits.
        r.Totals = New String() {"TOTAL", Money.Naira(rev), Money.Naira(cost),
                                 Money.Naira(rev - cost)}
        Return r
    End Function

    ''' <summary>Per technician: distinct jobs touched through segments
    ''' completed in the range, segments with status Completed among
    ''' them, and labour billed on jobs closed in the range.</summary>
    Public Function TechnicianPerformance(fromYmd As String, toYmd As String) As ReportData
        Dim r = Head("Technician Performance", fromYmd & " to " & toYmd)
        r.AddColumn("Technician", False)
        r.AddColumn("Jobs touched", True)
        r.AddColumn("Segments completed", True)
        r.AddColumn("Labour billed (₦)", True)

        ' toLo and toHi are the start bound of the first day and the end bound of the last;
        ' both queries below reuse them.
        Dim toLo As String = DayLo(fromYmd)
        Dim toHi As String = DayHi(toYmd)

        ' Completed-segment counts and the set of touched job ids
        ' (segment-derived). A segment's DateCompleted must fall in
        ' the range. Job ids are gathered in a HashSet(Of Long) for a
        ' distinct count per tech.
        Dim segCount As New Dictionary(Of String, Integer)(
            StringComparer.Ordinal)
        ' Both dictionaries key on the technician's FullName with ordinal comparison. Names
        ' differing only in case are separate rows, and identical names share one.
        Dim jobsTouched As New Dictionary(Of String, HashSet(Of Long))(
            StringComparer.Ordinal)
        ' Every segment whose DateCompleted falls in range is read, whatever its status.
        ' Segments without a matching technician row are dropped by the INNER JOIN.
        For Each dr As DataRow In _db.ExecuteQuery(
            "SELECT t.FullName AS Tech, s.JobCardId AS JobCardId, " &
            "s.SegmentStatus AS SegmentStatus " &
            "FROM tblJobSegments s " &
            "INNER JOIN tblTechnicians t ON t.TechnicianId = s.AssignedTechnicianId " &
            "WHERE s.DateCompleted >= @a AND s.DateCompleted < @b",
            toLo, toHi).Rows
            Dim tech As String = RowMap.GetString(dr, "Tech")
            ' jobsTouched and segCount are always seeded together here, so checking one key
            ' guards both.
            If Not jobsTouched.ContainsKey(tech) Then
                jobsTouched(tech) = New HashSet(Of Long)()
                segCount(tech) = 0
            End If
            ' The HashSet ignores repeats, so three segments on one job count as one job
            ' touched.
            jobsTouched(tech).Add(RowMap.GetLong(dr, "JobCardId"))
            ' Only a status of exactly Completed (ordinal, case-sensitive) adds to the segment
            ' count. Other statuses still mark the job as touched.
            If String.Equals(RowMap.GetString(dr, "SegmentStatus"),
                             "Completed", StringComparison.Ordinal) Then
                segCount(tech) += 1
            End If
        Next

        ' Labour billed. A labour line is credited to the technician
        ' of its segment, or else to the job's assigned technician.
        ' Join invoice lines to the segment (LEFT JOIN - may be null
        ' for non-segment labour) and the job-level
        ' AssignedTechnicianId, then fold per technician.
        Dim labourBy As New Dictionary(Of String, Decimal)(
            StringComparer.Ordinal)
        ' COALESCE picks the segment's technician when the line is tied to a segment with one
        ' assigned, and otherwise the job's technician. The range applies to the job's
        ' DateClosed, not to the invoice date.
        For Each dr As DataRow In _db.ExecuteQuery(
            "SELECT COALESCE(st.FullName, jt.FullName) AS Tech, " &
            "il.LineTotal AS LineTotal " &
            "FROM tblInvoiceLines il " &
            "INNER JOIN tblInvoices inv ON inv.InvoiceId = il.InvoiceId " &
            "INNER JOIN tblJobCards j ON j.JobCardId = inv.JobCardId " &
            "LEFT JOIN tblJobSegments seg ON seg.JobSegmentId = il.JobSegmentId " &
            "LEFT JOIN tblTechnicians st ON st.TechnicianId = seg.AssignedTechnicianId " &
            "LEFT JOIN tblTechnicians jt ON jt.TechnicianId = j.AssignedTechnicianId " &
            "WHERE il.LineType = 'Labour' AND inv.InvoiceStatus <> 'Void' " &
            "AND j.DateClosed >= @a AND j.DateClosed < @b",
            toLo, toHi).Rows
            Dim tech As String = RowMap.GetString(dr, "Tech")
            ' A labour line with no technician on either side has no one to credit, so it is
            ' left out.
            If String.IsNullOrEmpty(tech) Then Continue For
            Dim total As Decimal = Nothing
            ' TryGetValue leaves total at 0 for a technician's first line, so each sum starts
            ' from zero.
            labourBy.TryGetValue(tech, total)
            labourBy(tech) = total + RowMap.GetDecimal(dr, "LineTotal")
        Next

        ' Taking the union of both sources, in ordinal sort order, means a technician with
        ' labour but no segments in range still appears, with zero counts, and the reverse
        ' also holds.
        Dim allTechs As New SortedSet(Of String)(StringComparer.Ordinal)
        For Each k In jobsTouched.Keys
            allTechs.Add(k)
        Next
        For Each k In labourBy.Keys
            allTechs.Add(k)
        Next

        For Each tech In allTechs
            Dim jobs As Integer = If(jobsTouched.ContainsKey(tech),
                jobsTouched(tech).Count, 0)
            Dim segs As Integer = If(segCount.ContainsKey(tech),
                segCount(tech), 0)
            Dim lab As Decimal = Nothing
            labourBy.TryGetValue(tech, lab)
            ' Labour is formatted with "N2" rather than Money.Naira; the currency sign sits in
            ' the column header.
            r.AddRow(tech, jobs.ToString(), segs.ToString(), lab.ToString("N2"))
        Next
        Return r
    End Function

    ' ════════════════ Customer ════════════════

    ''' <summary>One customer's jobs across all their vehicles, newest
    ''' first.</summary>
    Public Function ServiceHistory(customerId As Long) As ReportData
        Dim r = Head("Customer Service History", "Customer #" & customerId)
        r.AddColumn("Job", False)
        r.AddColumn("Vehicle", False)
        r.AddColumn("Opened", False)
        r.AddColumn("Status", False)
        ' customerId fills @a, and the newest job card comes first. A job whose vehicle row is
        ' absent is dropped by the INNER JOIN.
        For Each dr As DataRow In _db.ExecuteQuery(
            "SELECT j.JobCardNumber AS JobCardNumber, v.PlateNumber AS Plate, " &
            "j.DateOpened AS DateOpened, j.CurrentStatus AS Status " &
            "FROM tblJobCards j " &
            "INNER JOIN tblVehicles v ON v.VehicleId = j.VehicleId " &
            "WHERE j.CustomerId = @a " &
            "ORDER BY j.JobCardId DESC", customerId).Rows
            r.AddRow(RowMap.GetString(dr, "JobCardNumber"),
                     RowMap.GetString(dr, "Plate"),
                     ShortDate(RowMap.GetString(dr, "DateOpened")),
                     RowMap.GetString(dr, "Status"))
        Next
        Return r
    End Function

    ''' <summary>Every job for ONE vehicle (plate) across its whole
    ''' history — the vehicle-keyed twin of <see cref="ServiceHistory"/>
    ''' (customer-keyed), and the data behind the styled PDF
    ''' (GenerateServiceHistoryPdf), so screen and PDF show the same
    ''' rows.</summary>
    Public Function VehicleServiceHistory(vehicleId As Long) As ReportData
        ' Convert.ToString turns both a missing row (Nothing) and a NULL plate into an empty
        ' string, which the subtitle then replaces with the vehicle id.
        Dim plate As String = Convert.ToString(
            _db.ExecuteScalar(
                "SELECT PlateNumber FROM tblVehicles WHERE VehicleId = @a",
                vehicleId))
        Dim r = Head("Vehicle Service History",
            If(String.IsNullOrEmpty(plate), "Vehicle #" & vehicleId, plate))
        r.AddColumn("Job", False)
        r.AddColumn("Opened", False)
        r.AddColumn("Status", False)
        r.AddColumn("Priority", False)
        r.AddColumn("Complaint", False)
        ' Only VehicleId filters, so jobs booked under different customers for the same
        ' vehicle all appear.
        For Each dr As DataRow In _db.ExecuteQuery(
            "SELECT j.JobCardNumber AS JobCardNumber, " &
            "j.DateOpened AS DateOpened, j.CurrentStatus AS Status, " &
            "j.Priority AS Priority, " &
            "j.CustomerComplaint AS Complaint " &
            "FROM tblJobCards j " &
            "WHERE j.VehicleId = @a " &
            "ORDER BY j.JobCardId DESC", vehicleId).Rows
            r.AddRow(RowMap.GetString(dr, "JobCardNumber"),
                     ShortDate(RowMap.GetString(dr, "DateOpened")),
                     RowMap.GetString(dr, "Status"),
                     RowMap.GetString(dr, "Priority"),
                     RowMap.GetString(dr, "Complaint"))
        Next
        Return r
    End Function

    ''' <summary>The styled, print-ready vehicle-keyed service history,
    ''' rendered to the supplied PDF path. This service never
    ''' prompts.</summary>
    Public Sub GenerateServiceHistoryPdf(vehicleId As Long,
                                         outputPath As String)
        ' Building from VehicleServiceHistory keeps the PDF rows identical to the on-screen
        ' report.
        Dim history = VehicleServiceHistory(vehicleId)

        ' Styling/layout/branding is owned by TabularReportDocument.
        Dim doc As IDocument = New TabularReportDocument(history)
        ' QuestPDF renders the document and writes it to outputPath.
        doc.GeneratePdf(outputPath)
    End Sub

    ' ════════════════ Finance ════════════════

    ''' <summary>Invoice totals for one year-month, split by line
    ''' type; footed with the month grand total.</summary>
    Public Function MonthlyRevenue(yyyyMM As String) As ReportData
        ' MonthLo and MonthHi give the start of the month's first local day and the end of its
        ' last. Void invoices are excluded, and revenue is summed per LineType.
        Dim r = Head("Monthly Revenue", "Labour vs parts, " & yyyyMM)
        r.AddColumn("Line type", False)
        r.AddColumn("Revenue", True)
        Dim total As Decimal = 0
        For Each dr As DataRow In _db.ExecuteQuery(
            "SELECT l.LineType AS LineType, SUM(l.LineTotal) AS Revenue " &
            "FROM tblInvoiceLines l " &
            "INNER JOIN tblInvoices i ON i.InvoiceId = l.InvoiceId " &
            "WHERE i.InvoiceStatus <> 'Void' " &
            "AND i.InvoiceDate >= @a AND i.InvoiceDate < @b " &
            "GROUP BY l.LineType ORDER BY l.LineType",
            MonthLo(yyyyMM), MonthHi(yyyyMM)).Rows
            Dim t = RowMap.GetDecimal(dr, "Revenue")
            total += t
            r.AddRow(RowMap.GetString(dr, "LineType"), Money.Naira(t))
        Next
        r.TotalsLabel = "TOTAL"
        r.Totals = New String() {"TOTAL", Money.Naira(total)}
        Return r
    End Function

    ''' <summary>Audit trail rows in a date range, newest first.</summary>
    Public Function AuditLogExtract(fromYmd As String, toYmd As String) As ReportData
        Dim r = Head("Audit Log Extract", fromYmd & " to " & toYmd)
        r.AddColumn("At", False)
        r.AddColumn("Actor", False)
        r.AddColumn("Event", False)
        r.AddColumn("Entity", False)
        r.AddColumn("Summary", False)
        ' Columns come back under their own names. The range applies to EventAt, with the
        ' newest entry by id first.
        For Each dr As DataRow In _db.ExecuteQuery(
            "SELECT EventAt, ActorName, EventType, EntityName, Summary " &
            "FROM tblAuditLog " &
            "WHERE EventAt >= @a AND EventAt < @b " &
            "ORDER BY AuditLogId DESC", DayLo(fromYmd), DayHi(toYmd)).Rows
            ' ShortStamp reformats parsable timestamps and leaves others as stored.
            r.AddRow(ShortStamp(RowMap.GetString(dr, "EventAt")),
                     RowMap.GetString(dr, "ActorName"),
                     RowMap.GetString(dr, "EventType"),
                     RowMap.GetString(dr, "EntityName"),
                     RowMap.GetString(dr, "Summary"))
        Next
        Return r
    End Function

    ''' <summary>Every movement that touched the cash position in a
    ''' range, as built by CashBookService, with money in, money out
    ''' and the running balance; footed.</summary>
    Public Function CashBook(fromYmd As String, toYmd As String) As ReportData
        Dim r = Head("Cash Book", fromYmd & " to " & toYmd)
        r.AddColumn("Date", False)
        r.AddColumn("Type", False)
        r.AddColumn("Ref", False)
        r.AddColumn("Method", False)
        r.AddColumn("In", True)
        r.AddColumn("Out", True)
        r.AddColumn("Balance", True)

        ' CashBookService builds the entries, running balances and totals for the bounds; this
        ' method only formats them.
        Dim v As CashBookView = New CashBookService(_db).Build(DayLo(fromYmd), DayHi(toYmd))
        For Each e In v.Entries
            ' A zero in or out amount shows as blank so each entry reads as one-sided, and a
            ' Nothing reference prints empty.
            r.AddRow(ShortDate(e.EntryDate), e.Kind, If(e.Reference, ""), e.Method,
                     If(e.AmountIn = 0, "", Money.Naira(e.AmountIn)),
                     If(e.AmountOut = 0, "", Money.Naira(e.AmountOut)),
                     Money.Naira(e.RunningBalance))
        Next
        r.TotalsLabel = "TOTAL"
        ' The footer's balance cell is the range's net movement, TotalIn − TotalOut, computed
        ' here.
        r.Totals = New String() {"TOTAL", "", "", "",
                                 Money.Naira(v.TotalIn), Money.Naira(v.TotalOut),
                                 Money.Naira(v.TotalIn - v.TotalOut)}
        Return r
    End Function

    ''' <summary>The owner's one-page daily book. NEVER stored; always
    ''' fresh.</summary>
    Public Function OwnerDailyClosing(dayYmd As String) As ReportData
        Dim r = Head("Owner's Daily Closing", dayYmd)
        r.AddColumn("Metric", False)
        r.AddColumn("Value", True)

        ' Scalar turns the NULL that SUM returns over no rows into 0, so a quiet day shows
        ' zero. Cash in here counts every payment method.
        Dim cashIn As Decimal = Scalar(
            "SELECT SUM(Amount) FROM tblPayments WHERE IsVoided = 0 " &
            "AND PaymentDate >= @a AND PaymentDate < @b", DayLo(dayYmd), DayHi(dayYmd))
        Dim cashOut As Decimal = Scalar(
            "SELECT SUM(Amount) FROM tblExpenses WHERE IsVoided = 0 " &
            "AND ExpenseDate >= @a AND ExpenseDate < @b", DayLo(dayYmd), DayHi(dayYmd))
        ' The count comes back through Scalar as Decimal and is narrowed with CInt.
        Dim opened As Integer = CInt(Scalar(
            "SELECT COUNT(*) FROM tblJobCards WHERE DateOpened >= @a AND DateOpened < @b",
            DayLo(dayYmd), DayHi(dayYmd)))
        Dim closed As Integer = CInt(Scalar(
            "SELECT COUNT(*) FROM tblJobCards WHERE DateClosed >= @a AND DateClosed < @b",
            DayLo(dayYmd), DayHi(dayYmd)))
        ' GetTotalWip takes no date, so this figure does not depend on dayYmd.
        Dim wip As Decimal = _cost.GetTotalWip()
        ' The previous day only labels the last row. No comparison is computed; the row points
        ' to the WIP Summary instead.
        Dim prev As String = PrevDay(dayYmd)

        r.AddRow("Cash in (payments)", Money.Naira(cashIn))
        r.AddRow("Cash out (expenses)", Money.Naira(cashOut))
        ' Drawer cash nets cash-method payments against cash-method expenses only; see
        ' DrawerCash.
        r.AddRow("Expected in drawer (cash method, net)", Money.Naira(DrawerCash(dayYmd)))
        r.AddRow("Jobs opened", opened.ToString())
        r.AddRow("Jobs closed", closed.ToString())
        r.AddRow("Total WIP on the floor", Money.Naira(wip))
        r.AddRow("WIP change vs " & prev & " (info)", "see WIP Summary")
        Return r
    End Function

    ''' <summary>Every non-closed job's remaining WIP, footed.</summary>
    Public Function WipSummary() As ReportData
        Dim r = Head("WIP Summary", "Work-in-progress on the floor")
        r.AddColumn("Job", False)
        r.AddColumn("Customer", False)
        r.AddColumn("WIP balance", True)
        Dim total As Decimal = 0
        ' The correlated subquery sums each open job's cost-ledger movements, where open means
        ' the status is neither Closed nor Cancelled. Jobs are listed in id order.
        For Each dr As DataRow In _db.ExecuteQuery(
            "SELECT j.JobCardNumber AS JobCardNumber, c.FullName AS Customer, " &
            "(SELECT SUM(Amount) FROM tblJobCostLedger g WHERE g.JobCardId = j.JobCardId) AS Wip " &
            "FROM tblJobCards j " &
            "INNER JOIN tblCustomers c ON c.CustomerId = j.CustomerId " &
            "WHERE j.CurrentStatus NOT IN ('Closed', 'Cancelled') " &
            "ORDER BY j.JobCardId").Rows
            Dim wip As Decimal = RowMap.GetDecimal(dr, "Wip")
            ' Jobs whose balance reads as zero are left out of both the rows and the total.
            If wip <> 0 Then
                total += wip
                r.AddRow(RowMap.GetString(dr, "JobCardNumber"),
                         RowMap.GetString(dr, "Customer"), Money.Naira(wip))
            End If
        Next
        r.TotalsLabel = "TOTAL WIP"
        r.Totals = New String() {"TOTAL WIP", "", Money.Naira(total)}
        Return r
    End Function

    ''' <summary>Current on-floor WIP aged by how long the job has
    ''' been open, grouped into visible bands. A single query sums
    ''' every job's WIP once; the loop walks the bands so an empty
    ''' band still prints with zeros instead of being silently
    ''' omitted. Jobs with zero WIP are skipped.</summary>
    Public Function WipAging() As ReportData
        Dim r = Head("WIP Aging", "Work-in-progress by age since the job opened")

        ' The first pass folds every ledger movement of open jobs into one balance per job,
        ' with TryGetValue starting each job at 0.
        Dim wipBy As New Dictionary(Of Long, Decimal)()
        For Each dr As DataRow In _db.ExecuteQuery(
            "SELECT g.JobCardId AS JobCardId, g.Amount AS Amount " &
            "FROM tblJobCostLedger g " &
            "INNER JOIN tblJobCards j ON j.JobCardId = g.JobCardId " &
            "WHERE j.CurrentStatus NOT IN ('Closed', 'Cancelled')").Rows
            Dim jid As Long = RowMap.GetLong(dr, "JobCardId")
            Dim amt As Decimal = RowMap.GetDecimal(dr, "Amount")
            Dim prev As Decimal = Nothing
            wipBy.TryGetValue(jid, prev)
            wipBy(jid) = prev + amt
        Next

        ' Every band is seeded with zero before any job is placed, so the indexers below never
        ' miss and an empty band still prints.
        Dim bands = AgingBandOrder()
        Dim countBy As New Dictionary(Of String, Integer)()
        Dim valueBy As New Dictionary(Of String, Decimal)()
        For Each b In bands
            countBy(b) = 0
            valueBy(b) = 0D
        Next
        Dim totalWip As Decimal = 0D

        Dim detail As New List(Of String())()
        ' The second pass walks open jobs oldest first and looks up each balance in wipBy. A
        ' job with no ledger rows, or a net zero balance, is skipped.
        For Each dr As DataRow In _db.ExecuteQuery(
            "SELECT JobCardId, JobCardNumber, DateOpened " &
            "FROM tblJobCards " &
            "WHERE CurrentStatus NOT IN ('Closed', 'Cancelled') " &
            "ORDER BY DateOpened").Rows
            Dim jobId As Long = RowMap.GetLong(dr, "JobCardId")
            Dim wip As Decimal = Nothing
            wipBy.TryGetValue(jobId, wip)
            If wip = 0 Then Continue For

            ' Age is whole days from DateOpened to now; 45 days, for example, falls in 31-60.
            Dim days As Integer = DaysSince(RowMap.GetString(dr, "DateOpened"))
            Dim band As String = AgingBand(days)
            countBy(band) += 1
            valueBy(band) += wip
            totalWip += wip
            detail.Add(New String() {band, RowMap.GetString(dr, "JobCardNumber"),
                                     days.ToString(), Money.Naira(wip)})
        Next

        ' Columns are added only after both data passes, but still before any row, so columns
        ' and row cells stay aligned.
        r.AddColumn("Band", False)
        r.AddColumn("Jobs", True)
        r.AddColumn("WIP Value", True)
        r.AddColumn("% of total", True)
        ' Band rows follow AgingBandOrder, not data order. A band worth 250,000 out of a total
        ' of 1,000,000 shows 25.0%.
        For Each b In bands
            r.AddRow(b, countBy(b).ToString(), Money.Naira(valueBy(b)),
                     Percent(valueBy(b), totalWip))
        Next
        Dim totalJobs As Integer = 0
        For Each b In bands
            totalJobs += countBy(b)
        Next
        r.TotalsLabel = "TOTAL"
        ' The total percent is 100.0% whenever any WIP exists and 0.0% when none does.
        r.Totals = New String() {"TOTAL", totalJobs.ToString(), Money.Naira(totalWip),
                                 Percent(totalWip, totalWip)}

        r.DetailTitle = "Jobs by band (detail)"
        r.AddDetailColumn("Band", False)
        r.AddDetailColumn("Job", False)
        r.AddDetailColumn("Age (days)", True)
        r.AddDetailColumn("WIP", True)
        ' Details sort by band position in AgingBandOrder, then by age within a band, parsing
        ' the age string back to a number. This replaces the earlier ORDER BY DateOpened.
        detail.Sort(Function(a, b)
                        Dim bc As Integer = Array.IndexOf(bands, a(0)).CompareTo(Array.IndexOf(bands, b(0)))
                        If bc <> 0 Then Return bc
                        ' Comparing b to a reverses the order, so the oldest job in each band
                        ' comes first.
                        Return Convert.ToInt32(b(2)).CompareTo(Convert.ToInt32(a(2)))
                    End Function)
        For Each d In detail
            r.AddDetailRow(d)
        Next
        Return r
    End Function

    ' One-decimal share for the band rows and totals; the "0.0%" guard
    ' keeps a zero-WIP board from dividing by zero.
    Private Shared Function Percent(part As Decimal, whole As Decimal) As String
        If whole = 0 Then Return "0.0%"
        ' The share is rounded to one place before formatting; 1 part of 3 gives 33.3%.
        Return Math.Round(part / whole * 100D, 1).ToString("0.0") & "%"
    End Function

    ''' <summary>Invoiced vs total cost (expenses + parts issued − parts
    ''' returned) per closed job, margin + margin%. The query holds
    ''' only literals; no user input reaches the SQL string.</summary>
    Public Function JobProfitability() As ReportData
        Dim r = Head("Job Profitability", "Invoiced vs cost  (financial + WIP)")
        r.AddColumn("Job", False)
        r.AddColumn("Invoiced", True)
        r.AddColumn("Cost", True)
        r.AddColumn("Margin", True)
        r.AddColumn("Margin %", True)
        ' Each revenue and cost source is summed per job in its own derived table before
        ' joining, so several invoices and several issue lines on one job never multiply each
        ' other. COALESCE turns a missing source into 0, and returns are valued at the
        ' original issue line's UnitCostAtIssue. For example, expenses of 30,000 plus 90,000
        ' issued minus 10,000 returned give a cost of 110,000.
        Dim sql As String =
            "SELECT j.JobCardNumber AS JobCardNumber, " &
            "  COALESCE(inv.Invoiced, 0) AS Invoiced, " &
            "  COALESCE(exp.ExpCost, 0) + COALESCE(iss.IssCost, 0) - COALESCE(ret.RetCost, 0) AS Cost " &
            "FROM tblJobCards j " &
            "LEFT JOIN (SELECT JobCardId, SUM(TotalAmount) AS Invoiced " &
            "FROM tblInvoices WHERE InvoiceStatus <> 'Void' GROUP BY JobCardId) inv " &
            "ON inv.JobCardId = j.JobCardId " &
            "LEFT JOIN (SELECT JobCardId, SUM(Amount) AS ExpCost " &
            "FROM tblExpenses WHERE IsVoided = 0 AND JobCardId IS NOT NULL GROUP BY JobCardId) exp " &
            "ON exp.JobCardId = j.JobCardId " &
            "LEFT JOIN (SELECT i.JobCardId AS JobCardId, SUM(l.UnitCostAtIssue * l.Quantity) AS IssCost " &
            "FROM tblStockIssueLines l INNER JOIN tblStockIssues i ON i.StockIssueId = l.StockIssueId " &
            "GROUP BY i.JobCardId) iss " &
            "ON iss.JobCardId = j.JobCardId " &
            "LEFT JOIN (SELECT i.JobCardId AS JobCardId, SUM(pr.Quantity * l.UnitCostAtIssue) AS RetCost " &
            "FROM tblPartReturns pr INNER JOIN tblStockIssueLines l ON l.StockIssueLineId = pr.StockIssueLineId " &
            "INNER JOIN tblStockIssues i ON i.StockIssueId = l.StockIssueId " &
            "GROUP BY i.JobCardId) ret " &
            "ON ret.JobCardId = j.JobCardId " &
            "WHERE j.CurrentStatus = 'Closed' " &
            "ORDER BY j.JobCardId DESC"
        ' Only closed jobs appear, newest first. Margin is invoiced minus cost, so 200,000
        ' invoiced against 110,000 cost gives 90,000.
        For Each dr As DataRow In _db.ExecuteQuery(sql).Rows
            Dim inv = RowMap.GetDecimal(dr, "Invoiced")
            Dim cost = RowMap.GetDecimal(dr, "Cost")
            r.AddRow(RowMap.GetString(dr, "JobCardNumber"),
                     Money.Naira(inv), Money.Naira(cost),
                     Money.Naira(inv - cost), MarginPercent(inv, cost))
        Next
        Return r
    End Function

    ''' <summary>
    ''' Margin is taken as a share of the invoiced amount, to one decimal. 200,000 invoiced
    ''' against 110,000 cost gives 45.0%, and a cost above the invoice gives a negative share.
    ''' Zero invoiced returns a dash instead of dividing by zero.
    ''' </summary>
    Friend Shared Function MarginPercent(invoiced As Decimal, cost As Decimal) As String
        If invoiced = 0 Then Return "—"
        Return ((invoiced - cost) / invoiced * 100).ToString("0.0") & "%"
    End Function

    ''' <summary>Every WriteOff movement in range, shown with the stored
    ''' amount negated, footed.</summary>
    Public Function WriteOffReport(fromYmd As String, toYmd As String) As ReportData
        Dim r = Head("Write-off Report", "WIP write-offs " & fromYmd & " to " & toYmd)
        r.AddColumn("Job", False)
        r.AddColumn("At", False)
        r.AddColumn("Actor", False)
        r.AddColumn("Reason", False)
        r.AddColumn("Amount", True)
        Dim total As Decimal = 0
        ' Only ledger rows with MovementType WriteOff inside the range are read, newest
        ' movement first.
        For Each dr As DataRow In _db.ExecuteQuery(
            "SELECT j.JobCardNumber AS JobCardNumber, g.MovementAt AS MovementAt, " &
            "g.ActorName AS ActorName, g.Reason AS Reason, g.Amount AS Amount " &
            "FROM tblJobCostLedger g " &
            "INNER JOIN tblJobCards j ON j.JobCardId = g.JobCardId " &
            "WHERE g.MovementType = 'WriteOff' " &
            "AND g.MovementAt >= @a AND g.MovementAt < @b " &
            "ORDER BY g.JobCostLedgerId DESC",
            DayLo(fromYmd), DayHi(toYmd)).Rows
            ' Negation turns the stored movement into the shown figure; a stored −5,000
            ' displays as 5,000. The footer sums the displayed values.
            Dim amt As Decimal = -RowMap.GetDecimal(dr, "Amount")
            total += amt
            r.AddRow(RowMap.GetString(dr, "JobCardNumber"),
                     ShortStamp(RowMap.GetString(dr, "MovementAt")),
                     RowMap.GetString(dr, "ActorName"),
                     RowMap.GetString(dr, "Reason"),
                     Money.Naira(amt))
        Next
        r.TotalsLabel = "TOTAL"
        r.Totals = New String() {"TOTAL", "", "", "", Money.Naira(total)}
        Return r
    End Function

    ' ════════════════ Shared helpers ════════════════

    Private Function Head(title As String, subtitle As String) As ReportData
        ' The workshop profile is read for every report. A missing profile or blank name falls
        ' back to the fixed default name, and GeneratedAt uses this machine's local time.
        Dim p As WorkshopProfile = _profiles.GetProfile()
        Return New ReportData() With {
            .Title = title,
            .Subtitle = subtitle,
            .WorkshopName = If(p IsNot Nothing AndAlso Not String.IsNullOrEmpty(p.WorkshopName),
                               p.WorkshopName, "WorkshopLedger Pro"),
            .GeneratedAt = DateTime.Now.ToString("yyyy-MM-dd HH:mm")}
    End Function

    ''' <summary>
    ''' The daily-closing aggregates go through here. Nothing or DBNull becomes 0, so callers
    ''' never receive a NULL SUM.
    ''' </summary>
    Private Function Scalar(sql As String, ParamArray params() As Object) As Decimal
        Dim v = _db.ExecuteScalar(sql, params)
        If v Is Nothing OrElse Convert.IsDBNull(v) Then Return 0
        Return Convert.ToDecimal(v)
    End Function

    ''' <summary>Net of cash into and out of the till that day, cash
    ''' method only.</summary>
    Private Function DrawerCash(dayYmd As String) As Decimal
        ' Both sides filter on PaymentMethod exactly 'Cash'. 120,000 in and 45,000 out gives
        ' 75,000 expected in the drawer, and a negative result is returned as is.
        Dim inCash As Decimal = Scalar(
            "SELECT SUM(Amount) FROM tblPayments WHERE IsVoided = 0 " &
            "AND PaymentMethod = 'Cash' AND PaymentDate >= @a AND PaymentDate < @b",
            DayLo(dayYmd), DayHi(dayYmd))
        Dim outCash As Decimal = Scalar(
            "SELECT SUM(Amount) FROM tblExpenses WHERE IsVoided = 0 " &
            "AND PaymentMethod = 'Cash' AND ExpenseDate >= @a AND ExpenseDate < @b",
            DayLo(dayYmd), DayHi(dayYmd))
        Return inCash - outCash
    End Function

    ' Display-only helpers for the stored ISO date columns.
    Private Shared Function ShortDate(iso As String) As String
        ' Handling of empty or unusual values is left to UiTheme.FriendlyDateOnly.
        Return UiTheme.FriendlyDateOnly(iso)
    End Function

    Private Shared Function ShortStamp(iso As String) As String
        Dim dt As DateTime
        ' An empty or unparsable stamp comes back unchanged, so unusual stored values still
        ' show.
        If Not String.IsNullOrEmpty(iso) AndAlso DateTime.TryParse(iso, dt) Then
            Return dt.ToString("yyyy-MM-dd HH:mm")
        End If
        Return iso
    End Function

    ' Whole days opened to now, clamped at 0 against clock skew
    ' between the stored timestamp and this machine's clock.
    Private Shared Function DaysSince(iso As String) As Integer
        Dim stamp As DateTime
        If String.IsNullOrEmpty(iso) OrElse Not DateTime.TryParse(iso, stamp) Then Return 0
        ' CInt rounds TotalDays to the nearest whole rather than truncating, so 30.6 days
        ' counts as 31 and lands in 31-60. A parsed stamp without a zone is treated as local
        ' time before converting.
        Return CInt(Math.Max(0, (DateTime.UtcNow - stamp.ToUniversalTime()).TotalDays))
    End Function

    ''' <summary>
    ''' Each band's upper bound is inclusive: 30 is 0-30, 31 is 31-60, 180 is 61-180 and 181 is
    ''' 180+.
    ''' </summary>
    Friend Shared Function AgingBand(days As Integer) As String
        If days <= 30 Then Return "0-30"
        If days <= 60 Then Return "31-60"
        If days <= 180 Then Return "61-180"
        Return "180+"
    End Function

    ''' <summary>
    ''' This order is used to seed and print the bands and to sort the details, so each string
    ''' must match what AgingBand returns exactly.
    ''' </summary>
    Friend Shared Function AgingBandOrder() As String()
        Return New String() {"0-30", "31-60", "61-180", "180+"}
    End Function

    Private Shared Function PrevDay(dayYmd As String) As String
        Dim d As DateTime
        ' An unparsable day comes back unchanged, so the row label still shows something
        ' readable.
        If DateTime.TryParse(dayYmd, d) Then Return d.AddDays(-1).ToString("yyyy-MM-dd")
        Return dayYmd
    End Function

    ' Local-day and year-month bounds resolve through DateRangeHelper.
    Private Shared Function DayLo(dayYmd As String) As String
        Dim lo As String = Nothing
        Dim hi As String = Nothing
        ' Both bounds come from one DateRangeHelper call for the local day; DayLo and DayHi
        ' each make the call and keep one half.
        DateRangeHelper.UtcBoundsForLocalDay(dayYmd, lo, hi, Nothing)
        Return lo
    End Function

    Private Shared Function DayHi(dayYmd As String) As String
        Dim lo As String = Nothing
        Dim hi As String = Nothing
        DateRangeHelper.UtcBoundsForLocalDay(dayYmd, lo, hi, Nothing)
        Return hi
    End Function

    Private Shared Function MonthLo(yyyyMM As String) As String
        ' The month starts at the start bound of its first local day.
        Return DayLo(FirstOfMonth(yyyyMM).ToString("yyyy-MM-dd"))
    End Function

    Private Shared Function MonthHi(yyyyMM As String) As String
        ' Adding a month and then stepping back a day lands on the month's last day whatever
        ' its length, and DayHi of that day closes the month.
        Dim first As DateTime = FirstOfMonth(yyyyMM)
        first = first.AddMonths(1)
        first = first.AddDays(-1)
        Return DayHi(first.ToString("yyyy-MM-dd"))
    End Function

    Private Shared Function FirstOfMonth(yyyyMM As String) As DateTime
        Dim d As DateTime
        ' Appending -01 makes a full date. An unparsable month falls back to the first of the
        ' current month.
        If DateTime.TryParse(yyyyMM & "-01", d) Then Return d.Date
        Return New DateTime(DateTime.Today.Year, DateTime.Today.Month, 1)
    End Function

End Class
