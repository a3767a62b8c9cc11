Imports Syrara.Licensing
Imports WorkshopLedgerPro.Licensing

''' <summary>
''' [D-68]. Expenses and other income, driven through the forms:
''' expenses recorded, listed and voided (EXP-001/002/003), the cash book
''' that unites payments in, expenses out and manual income (EXP-006),
''' and WIP Aging rendered through the reports form (WIP-003).
''' </summary>
Public NotInheritable Class WorkflowUiTest_Expenses
    Inherits TestSuiteBase

    Public Overrides ReadOnly Property Name As String
        Get
            Return "WorkflowUiExpenses"
        End Get
    End Property

    ''' <summary>
    ''' Runs every scenario against one database in a fixed order: the schema is migrated first,
    ''' one Owner user and guard are created and shared by all the forms, and the expense checks
    ''' run before the cash book and aging checks. The later WIP total therefore includes
    ''' whatever the expense job still carries.
    ''' </summary>
    Protected Overrides Sub RunChecks(provider As IDbProvider)
        ' Migrations must run before anything else, because the user, the guard's permission
        ' load and every form read tables that this call creates.
        Call New MigrationRunner(provider, Nothing).Run()
        Dim sec As New SecurityService(provider)
        Dim owner = sec.CreateUser("wfexpowner", "Pass-1234", "WF Exp Owner", "Owner", False)
        ' Kept nullable because the forms take a Long? actor, while SeedJob needs the plain
        ' value through .Value.
        Dim ownerId As Long? = owner.UserId
        Dim ownerName As String = owner.FullName
        ' The guard is built after the user exists and after migration, because GuardFor loads
        ' permissions from the same database.
        Dim ownerG = GuardFor(provider, "Owner")

        ' ---- EXP-001 -- a general expense recorded through the FORM, then
        '      visible in the reachable Expenses list.
        Dim expJob = SeedJob(provider, ownerId.Value, "WF Exp Customer", "WFEXP01A")
        Dim costs As New JobCostService(provider)
        ' Every expense in this suite uses the first category, so it depends on
        ' ExpenseCategories.All() returning at least one entry.
        Dim cat As String = ExpenseCategories.All()(0)

        ' The last argument is the job link; Nothing records a general expense that touches no
        ' job's WIP.
        Dim editForm As New frmExpenseEdit(provider, ownerG, ownerId, ownerName, Nothing)
        ShowHidden(editForm)
        Try
            editForm.TestRecord(cat, 2000D, "office supplies", "corner shop")
            ' TestSavedId above zero is the only sign the form accepted the input, since no
            ' error text is checked here.
            Check(editForm.TestSavedId > 0, "EXP-001: a general expense is recorded through the form")
        Finally
            editForm.Dispose()
        End Try
        ' Built with 0 rather than a job id, and the check below asks only for at least one
        ' row, so it still holds when other expenses already exist.
        Dim listForm As New frmExpenses(provider, ownerG, ownerId, ownerName, 0)
        ShowHidden(listForm)
        Try
            Check(listForm.TestRecordCount >= 1,
                  "EXP-001: the recorded expense appears in the reachable Expenses list")
        Finally
            listForm.Dispose()
        End Try

        ' ---- EXP-002 -- a job-linked expense via the form adds to the job's WIP.
        Dim wipBefore = costs.GetJobBalance(expJob)
        ' Declared outside the Try so the id is still available after the form is disposed,
        ' when the expense is voided from a different form.
        Dim linkedId As Long
        ' Passing the job id as Long? links the new expense to expJob, unlike the general
        ' expense above.
        Dim linkedForm As New frmExpenseEdit(provider, ownerG, ownerId, ownerName, CType(expJob, Long?))
        ShowHidden(linkedForm)
        Try
            linkedForm.TestRecord(cat, 6000D, "outsourced machining", "external vendor")
            Check(linkedForm.TestSavedId > 0, "EXP-002: a job-linked expense is recorded through the form")
            linkedId = linkedForm.TestSavedId
        Finally
            linkedForm.Dispose()
        End Try
        ' The comparison is exact: wipBefore was read before the linked expense. The general
        ' expense has no job link, so only the 6000 should move the balance.
        Check(costs.GetJobBalance(expJob) = wipBefore + 6000D,
              "EXP-002: the job-linked expense adds to the job's WIP (+6000)")

        ' ---- EXP-003 -- the job's expense list shows its recorded expense;
        '      voiding the job-linked expense reverses the WIP.
        Dim jobList As New frmExpenses(provider, ownerG, ownerId, ownerName, expJob)
        ShowHidden(jobList)
        Try
            ' This list is initialised explicitly before its count is read.
            jobList.TestInit()
            ' The count must be exactly one, because only the 6000 expense was linked to
            ' expJob; the 2000 general expense was recorded without a job.
            Check(jobList.TestRecordCount = 1,
                  "EXP-003 (item 5): the job's expense panel lists its recorded non-void expense")
        Finally
            jobList.Dispose()
        End Try

        ' The void goes through a list built with 0 and targets the expense by the id captured
        ' at save time, not by its position in the list.
        Dim voidList As New frmExpenses(provider, ownerG, ownerId, ownerName, 0)
        ShowHidden(voidList)
        Try
            voidList.TestVoid(linkedId, "double-booked")
        Finally
            voidList.Dispose()
        End Try
        ' After the void, the balance must return to wipBefore, meaning the 6000 is fully
        ' removed rather than offset by a new negative cost.
        Check(costs.GetJobBalance(expJob) = wipBefore,
              "EXP-003: voiding the job-linked expense reverses the WIP")

        ' The cash book scenario builds its own customer, invoice and fixed day, so it does
        ' not share rows with the expense job above.
        Exp006_CashBook(provider, ownerG, ownerId, ownerName)

        ' ---- WIP-003 -- WIP Aging renders through the form.
        Wip003_AgingRender(provider, ownerG, ownerId, ownerName)
    End Sub

    ' ==================================================================
    ' [D-68]. WIP-003 -- WIP Aging through the form. The report renders
    ' as a band summary (WIP value + share per band), the total reconciles
    ' to the WIP figure, and the per-job list sits beneath as the detail
    ' section.
    ' ==================================================================
    Private Sub Wip003_AgingRender(provider As IDbProvider, guard As AccessGuard, actorId As Long?, actorName As String)
        ' A separate job keeps the aging case apart from expJob; its WIP comes only from the
        ' 5000 expense recorded below.
        Dim agedJob = SeedJob(provider, actorId.Value, "WIP Aging Cust", "WFAGE01A")
        Dim expenses As New ExpenseService(provider)
        Dim ex As New Expense
        ' The expense is dated now. Only the job's DateOpened is pushed back afterwards, so
        ' the band depends on the job's age, not the expense's age.
        ex.ExpenseDate = DateTime.UtcNow.ToString("o")
        ex.JobCardId = agedJob
        ex.Amount = 5000D
        ex.Category = ExpenseCategories.All()(0)
        ex.Description = "Aged WIP"
        ex.PaymentMethod = "Cash"
        ex.PaidToName = "Workshop"
        ' Recorded through the service rather than a form, because this scenario is testing
        ' the report render, not expense entry.
        expenses.Record(ex, actorId, actorName)
        ' Age the job 150 days -> the 61-180 band.
        provider.ExecuteNonQuery("UPDATE tblJobCards SET DateOpened = @a WHERE JobCardId = @b",
            New Object() {DateTime.UtcNow.AddDays(-150).ToString("o"), agedJob})

        Dim f As New frmReports(provider, guard)
        ShowHidden(f)
        Try
            Dim data = f.TestRenderReport("WIP Aging")
            ' Checks the shape before reading values: exactly four columns, with the WIP
            ' figure in the third column (index 2).
            Check(data IsNot Nothing AndAlso data.Columns.Count = 4 AndAlso data.Columns(2).Header = "WIP Value",
                  "WIP-003: WIP Aging renders through the form as a band summary (Band | Jobs | WIP Value | % of total)")
            ' The WIP column is found by its header, so the totals comparison still points at
            ' the right column even if the order changes.
            Dim wipCol = data.Columns.FindIndex(Function(c) c.Header = "WIP Value")
            ' Both sides are formatted strings: the report's total cell is compared with
            ' Money.Naira of the service's total WIP across all jobs.
            Check(data.Totals(wipCol) = Money.Naira(New JobCostService(provider).GetTotalWip()),
                  "WIP-003: the summary TOTAL reconciles to the dashboard WIP tile (through the form)")
            ' Find returns Nothing when no summary row has the band label in its first cell,
            ' and the check below guards against that.
            Dim row = data.Rows.Find(Function(x) x(0) = "61-180")
            Check(row IsNot Nothing AndAlso Convert.ToInt32(row(1)) >= 1,
                  "WIP-003: the 150-day open job lands in band 61-180")
            ' Detail rows carry the band label in their first cell, so at least one of them
            ' must sit under the 61-180 band.
            Check(data.HasDetail AndAlso data.DetailRows.Exists(Function(d) d(0) = "61-180"),
                  "WIP-003: the per-job list survives as the grouped detail section beneath the summary")
        Finally
            f.Dispose()
        End Try
    End Sub

    ' ==================================================================
    ' EXP-006 -- the cash book. The owner reads ONE screen; the DRAWER
    ' arithmetic is exact (cash only -- POS is a different pot).
    ' ==================================================================
    Private Sub Exp006_CashBook(provider As IDbProvider, guard As AccessGuard, actorId As Long?, actorName As String)
        ' A fixed calendar day is used, so the window holds only the rows stamped here,
        ' provided nothing else in the run writes to that day.
        Dim day As Date = New Date(2031, 3, 14)
        ' The same key is used for the UTC-prefix comparison below and for the cashier-closing
        ' report.
        Dim dayKey = day.ToString("yyyy-MM-dd")
        ' All of the day's rows share this midday-local stamp, so each row falls inside the
        ' local day whatever the zone's offset.
        Dim stamp = MidDayUtcFor(day)

        ' One day: an invoice of 50k, paid 30k cash + 20k POS; 4k cash +
        ' 1.5k POS of expenses; manual income 7k cash + the [D-63] BOUNDARY
        ' row at 00:30 local time.
        Dim cust As New CustomerRepository(provider)
        Dim custId = cust.Insert(New Customer() With {.FullName = "Cash Book Cust",
            .PhoneNumber = "08077000001", .CustomerType = "Individual"})
        Dim inv As New InvoiceService(provider)
        ' The invoice has no job, one line of 50000, and no discount or VAT, so the two
        ' payments below (30000 + 20000) settle it exactly.
        Dim invId = inv.CreateFromJob(New Invoice With {.JobCardId = Nothing, .CustomerId = custId,
                            .InvoiceDate = stamp, .DiscountAmount = 0D, .VatAmount = 0D},
            New List(Of InvoiceLine) From {New InvoiceLine() With {.LineType = "Other",
            .Description = "Counter sale", .Quantity = 1D, .UnitPrice = 50000D}},
            actorId, actorName)
        Dim pay As New PaymentService(provider)
        pay.TakePayment(New Payment() With {.InvoiceId = invId, .CustomerId = custId,
            .Amount = 30000D, .PaymentMethod = "Cash", .PaymentDate = stamp}, actorId, actorName)
        pay.TakePayment(New Payment() With {.InvoiceId = invId, .CustomerId = custId,
            .Amount = 20000D, .PaymentMethod = "POS", .PaymentDate = stamp}, actorId, actorName)

        Dim expenses As New ExpenseService(provider)
        ' The fuel expense is paid in Cash and the card fee in POS, so only the 4000 reduces
        ' the drawer.
        expenses.Record(New Expense() With {.ExpenseDate = stamp, .Category = ExpenseCategories.All()(0),
            .Description = "Fuel", .Amount = 4000D, .PaymentMethod = "Cash",
            .PaidToName = "Filling station"}, actorId, actorName)
        expenses.Record(New Expense() With {.ExpenseDate = stamp, .Category = ExpenseCategories.All()(0),
            .Description = "Card fee", .Amount = 1500D, .PaymentMethod = "POS",
            .PaidToName = "Bank"}, actorId, actorName)

        ' Manual income THROUGH THE FORM.
        Dim incomeForm As New frmOtherIncomeEdit(provider, guard, actorId, actorName)
        ShowHidden(incomeForm)
        Dim incomeId As Long
        Try
            ' The form stamps its own date on the income, which is why the row is re-dated to
            ' the fixed day afterwards.
            incomeForm.TestRecord("ScrapSale", 7000D, "Old radiator",
                         "Cash", "Scrap buyer")
            ' The id is read before disposal because the form is gone once the Finally block
            ' runs.
            incomeId = incomeForm.SavedIncomeId
            ' TestError is added to the message only when saving failed, to show why.
            Check(incomeId > 0, "EXP-006: manual income is recorded through the form" _
                  & If(incomeId > 0, "", " -- " & incomeForm.TestError))
        Finally
            incomeForm.Dispose()
        End Try
        Dim recvd = New OtherIncomeRepository(provider).GetById(incomeId)
        Check(recvd.IncomeNumber.StartsWith("WLP-INC-", StringComparison.Ordinal),
              "EXP-006: income takes a WLP-INC- number")
        Check(recvd.ReceivedByActorName = actorName, "EXP-006: income carries its actor (invariant #7)")
        ' Re-date the form-recorded row to the stamped day (the stamp is
        ' midday of the local day, written as UTC).
        provider.ExecuteNonQuery("UPDATE tblOtherIncome SET IncomeDate = @a WHERE OtherIncomeId = @b", New Object() {stamp, incomeId})
        ' The BOUNDARY row: 1,000 income at 00:30 LOCAL [D-63].
        Dim bStamp = JustAfterLocalMidnightUtcFor(day)
        ' The boundary row is recorded through the service and then re-dated, in the same way
        ' as the form-recorded row.
        Dim bId = New OtherIncomeService(provider).Record(New OtherIncome() With {
            .Category = "MiscellaneousIncome", .Amount = 1000D,
            .Description = "Night-shift till float", .PaymentMethod = "Cash",
            .ReceivedFromName = "Night cashier"}, actorId, actorName)
        provider.ExecuteNonQuery("UPDATE tblOtherIncome SET IncomeDate = @a WHERE OtherIncomeId = @b", New Object() {bStamp, bId})
        ' The check passes in one of two ways. Either the 00:30-local stamp has rolled back
        ' onto the previous UTC date, which happens whenever the zone is ahead of UTC (for
        ' example at +01:00 it becomes 23:30 the day before). Or the zone's offset is zero or
        ' negative, in which case the claim is not tested.
        Check(Not bStamp.StartsWith(dayKey, StringComparison.Ordinal) OrElse DateRangeHelper.Zone.BaseUtcOffset <= TimeSpan.Zero,
              "EXP-006 [D-63]: the boundary row's UTC stamp is on a DIFFERENT calendar day from its local day " _
              & "(zone offset " & DateRangeHelper.Zone.BaseUtcOffset.ToString() & ")")

        ' ---- Open the Cash Book and set its window to the day in question.
        Dim book As New frmCashBook(provider, guard, actorId, actorName)
        ShowHidden(book)
        Try
            ' The window runs from the day to the same day, so the book covers one local day.
            book.TestSetWindow(day, day)

            ' Six rows: two payments, two expenses, the scrap income and the boundary income.
            Check(book.TestRowCount = 6,
                  "EXP-006: the Cash Book unites payments IN, expenses OUT and manual income IN " _
                  & "(6 rows incl. the boundary row) -- got " & book.TestRowCount)
            Dim inWindow As Boolean = False
            ' Each entry's Reference is compared with the boundary row's income number,
            ' re-read from the repository on every pass.
            For Each e In book.TestView.Entries
                If e.Reference = New OtherIncomeRepository(provider).GetById(bId).IncomeNumber Then inWindow = True
            Next
            Check(inWindow, "EXP-006 [D-63]: the 00:30-local boundary row IS inside the local day's window")

            ' 30000 cash payment + 7000 scrap + 1000 night float - 4000 fuel = 34000. The
            ' 20000 POS payment and the 1500 POS fee are left out.
            Dim want As Decimal = 34000D
            Check(book.TestView.ExpectedInDrawer = want,
                  "EXP-006 [WA-5]: Expected-in-drawer = ₦34,000 (cash in + scrap + night float - fuel; POS excluded) -- got " _
                  & book.TestView.ExpectedInDrawer.ToString("F2"))
            ' The label must contain the same Money.Naira text as the computed figure, not
            ' just a value that looks close.
            Check(book.TestDrawerText.Contains(Money.Naira(want)),
                  "EXP-006: the figure the owner READS matches the fold (the label is not a second opinion)")
            ' The identity, not a coincidence: the Cash method's running
            ' balance ends at the drawer figure.
            Check(book.TestView.BalanceByMethod("Cash") = book.TestView.ExpectedInDrawer,
                  "EXP-006: the Cash method's running balance IS Expected-in-drawer (the identity, not a coincidence)")
            Check(book.TestView.BalanceByMethod("Cash") = want,
                  "EXP-006: the Cash method's balance is ₦34,000")
            ' POS: 20000 in minus 1500 out = 18500.
            Check(book.TestView.BalanceByMethod("POS") = 18500D,
                  "EXP-006: POS balances separately (₦18,500) -- a bank pot is not a drawer")
            ' All methods: 30000 + 20000 + 7000 + 1000 = 58000 in, and 4000 + 1500 = 5500 out.
            Check(book.TestView.TotalIn = 58000D AndAlso book.TestView.TotalOut = 5500D,
                  "EXP-006: totals cover ALL methods (in ₦58,000 / out ₦5,500)")
            ' The all-method net is 58000 - 5500 = 52500, which is larger than 34000 by
            ' exactly the 18500 POS balance.
            Check(book.TestView.ExpectedInDrawer <> (book.TestView.TotalIn - book.TestView.TotalOut),
                  "EXP-006: Expected-in-drawer is NOT the all-method net -- summing every method would overstate the drawer by the POS")

            ' Cross-scenario reconcile: the DAY's cash component agrees with
            ' the cashier-closing report (two surfaces, one truth).
            Dim closing = New ReportService(provider).CashierClosing(dayKey)
            ' Stays empty if the closing report has no Cash row, and the check then fails with
            ' an empty value in its message.
            Dim cashClosing As String = ""
            ' Each closing row holds the method in its first cell and the formatted amount in
            ' its second; if more than one row says Cash, the last one wins.
            For Each r In closing.Rows
                If r(0) = "Cash" Then cashClosing = r(1)
            Next
            ' Only the 30000 cash payment is expected here, so the closing report must not
            ' include expenses or other income.
            Check(cashClosing = Money.Naira(30000D),
                  "EXP-006: the cashier-closing report agrees on the day's CASH payments (₦30,000) -- got '" & cashClosing & "'")
            ' Adds up only cash payment rows, leaving out income and expenses, so the Cash
            ' Book can be compared with the closing report.
            Dim cashIn As Decimal = 0
            For Each e In book.TestView.Entries
                If e.Kind = "Payment" AndAlso e.Method = "Cash" Then cashIn += e.AmountIn
            Next
            Check(cashIn = 30000D, "EXP-006: the Cash Book's cash-payment component reconciles with the cashier closing (two surfaces, one truth)")

            ' ---- ITEM 8: a PAYMENT row offers no void on this surface; the
            '      INCOME row voids through it.
            Dim payIncomeRef = New OtherIncomeRepository(provider).GetById(incomeId).IncomeNumber
            ' Both indexes start at -1 as "not found" markers.
            Dim iRow As Integer = -1, pRow As Integer = -1
            For i = 0 To book.TestView.Entries.Count - 1
                ' iRow points at the form-recorded scrap income, not the boundary row; pRow
                ' takes the first payment row it meets.
                If book.TestView.Entries(i).Kind = "Income" AndAlso book.TestView.Entries(i).Reference = payIncomeRef Then iRow = i
                If book.TestView.Entries(i).Kind = "Payment" AndAlso pRow < 0 Then pRow = i
            Next
            ' TestVoidRow returns error text; for a payment row, that text must mention
            ' "invoice", ignoring case.
            Dim pErr = book.TestVoidRow(pRow, "should not void")
            Check(pErr.IndexOf("invoice", StringComparison.OrdinalIgnoreCase) >= 0,
                  "item 8: a Cash Book PAYMENT row offers no void -- it redirects to Open invoice")
            ' SourceId on a payment entry is the payment's own id, so the repository confirms
            ' that the void left the payment untouched.
            Check(Not New PaymentRepository(provider).GetById(book.TestView.Entries(pRow).SourceId).IsVoided,
                  "item 8: the payment row was NOT voided from the Cash Book")
            ' The return value is ignored; success is confirmed by reading the income back
            ' from the repository.
            book.TestVoidRow(iRow, "duplicate scrap ticket")
            Check(New OtherIncomeRepository(provider).GetById(incomeId).IsVoided,
                  "item 8: the income is voided THROUGH THE FORM ([WA-12]) -- D-D closed")
            ' Setting the window again reloads the view, so the totals below come from the
            ' database after the void.
            book.TestSetWindow(day, day)
            ' 34000 - 7000 scrap = 27000. The night float and the other rows are unchanged.
            Check(book.TestView.ExpectedInDrawer = 27000D,
                  "EXP-006: voiding the scrap income drops it out of the drawer figure (₦27,000) -- Expected-in-Drawer re-derives")
            ' 6 - 1 = 5, because voided rows are left out of the ledger view.
            Check(book.TestRowCount = 5, "EXP-006: the voided row leaves the ledger view")
        Finally
            book.Dispose()
        End Try
        ' The voided income row STILL EXISTS -- void, never delete keeps the
        ' audit trail (principle #9).
        Check(New OtherIncomeRepository(provider).GetById(incomeId).IsVoided,
              "EXP-006: the voided income row still EXISTS (void-never-delete keeps the audit trail)")
    End Sub

    ' An instant just after local midnight (00:30 local), expressed as UTC ISO.
    Private Shared Function JustAfterLocalMidnightUtcFor(day As Date) As String
        ' Half past midnight local time, which is the earliest stamp still inside the local
        ' day.
        Return LocalWallToUtcIso(day, 0, 30)
    End Function

    ' ==================================================================
    ' Shared seam/fixtures
    ' ==================================================================
    ' A 12:00 LOCAL wall-clock stamp written as UTC ISO ([D-63]): the local
    ' day is unambiguous whatever the zone relation.
    Private Shared Function MidDayUtcFor(day As Date) As String
        ' Noon stays on the same local date after conversion for any offset within ±12 hours,
        ' which keeps the day's rows clear of the midnight edges.
        Return LocalWallToUtcIso(day, 12, 0)
    End Function
    Private Shared Function LocalWallToUtcIso(day As Date, hour As Integer, minute As Integer) As String
        ' The Unspecified kind lets ConvertTimeToUtc treat the wall time as belonging to
        ' DateRangeHelper.Zone. A Local or Utc kind that does not match the zone would make
        ' the call throw, and so would a wall time that the zone skips.
        Dim wall As New Date(day.Year, day.Month, day.Day, hour, minute, 0, DateTimeKind.Unspecified)
        ' The "o" format on a UTC value gives an ISO round-trip string ending in Z, and its
        ' leading date is what the boundary check compares against.
        Return TimeZoneInfo.ConvertTimeToUtc(wall, DateRangeHelper.Zone).ToString("o")
    End Function

    ''' <summary>
    ''' The form is fully shown so that its load logic runs, while zero opacity and no taskbar
    ''' entry keep it invisible; DoEvents then lets queued messages run before the test drives
    ''' the form.
    ''' </summary>
    Private Shared Sub ShowHidden(f As Form)
        f.Opacity = 0
        f.ShowInTaskbar = False
        f.Show()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Enables the four features the expense, report, stock and WIP screens need and allows
    ''' SQLite deployment; the role's permissions come from the database.
    ''' </summary>
    Private Shared Function GuardFor(provider As IDbProvider, role As String) As AccessGuard
        Dim ctx As New LicenseContext()
        ctx.Features.Add("EXPENSES_TRACKING")
        ctx.Features.Add("REPORTS_FINANCIAL")
        ctx.Features.Add("STOCK_ISSUE_TO_JOB")
        ctx.Features.Add("JOB_COSTING_WIP")
        ctx.Deployment("allow_sqlite") = True
        Return New AccessGuard(New FeatureGate(ctx), PermissionChecker.Load(provider), role)
    End Function

    ''' <summary>
    ''' Creates a fresh customer, vehicle and job each time, so each plate and customer name
    ''' stays tied to one scenario; the job is opened under the given actor id with the "Front
    ''' Desk" label.
    ''' </summary>
    Private Shared Function SeedJob(provider As IDbProvider, actorId As Long, ownerName As String, plate As String) As Long
        Dim cust As New CustomerRepository(provider)
        Dim custId = cust.Insert(New Customer() With {.FullName = ownerName, .PhoneNumber = "08030000000", .CustomerType = "Individual"})
        Dim veh As New VehicleRepository(provider)
        Dim vehId = veh.Insert(New Vehicle() With {.CustomerId = custId, .PlateNumber = plate})
        Dim jobId = New JobCardService(provider).CreateJob(New JobCard() With {
                .CustomerId = custId, .VehicleId = vehId, .CustomerComplaint = "Expenses", .Priority = "Normal"},
                New Long?(actorId), "Front Desk")
        Return jobId
    End Function

End Class
