Imports Syrara.Licensing
Imports WorkshopLedgerPro.Licensing

''' <summary>
''' The job charge seal (WIP enhancement #9, arch spec 05 ChargeSealGuard/JobCostService; phase
''' 8.12). Covers the SEAL (no charge after invoice - a part, a job expense, and the Option B
''' segment/estimate line - while a charge cycle open->bill->void->charge is allowed;
''' plus the REPAIR (the corrective contra zeroes the parts-leak artefact `r3` left)
''' with audit/idempotence and the form surfacing on frmStockIssue/frmExpenseEdit). Real
''' forms or real guarded writes confirm; unit tests prove.
''' </summary>
Public NotInheritable Class ChargeSealTest
    Inherits TestSuiteBase

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides ReadOnly Property Name As String
        Get
            Return "ChargeSeal"
        End Get
    End Property

    Protected Overrides Sub RunChecks(provider As IDbProvider)
        ' Migrations run first, so every table the services touch exists before any service
        ' call.
        Call New MigrationRunner(provider, Nothing).Run()

        ' The owner; one customer+vehicle+job (the seal is per-job). A part, a labour estimate,
        ' and full rights end to end (the issue form and the expense form run through the real
        ' access guard).
        Dim owner = New SecurityService(provider).CreateUser("wfsealowner", "Pass-1234", "Seal Owner", "Owner", False)
        ' The forms later take this guard, so feature and permission checks pass and only the
        ' charge seal can refuse a charge.
        Dim fullGuard = FullGuardFor(provider)
        ' Every service call below records this user as the actor.
        Dim oid As Long? = owner.UserId, oname = owner.FullName
        Dim customerId = New CustomerRepository(provider).Insert(New Customer() With {.FullName = "Seal Cust", .PhoneNumber = "08035550001", .CustomerType = "Individual"})
        Dim vehicleId = New VehicleRepository(provider).Insert(New Vehicle() With {.CustomerId = customerId, .PlateNumber = "WFSEAL01"})
        Dim jobId = New JobCardService(provider).CreateJob(New JobCard() With {.CustomerId = customerId, .VehicleId = vehicleId, .CustomerComplaint = "Seal test", .Priority = "Normal"}, oid, oname)
        Dim itemId = New InventoryService(provider).SaveItem(New InventoryItem() With {.ItemName = "Seal Part", .ItemCode = "SEAL-1", .SellingPrice = 5000D, .PartCondition = "New"}, oid, oname)
        ' 100 units at a unit cost of 1000 are received, so every later issue has stock to
        ' draw from and a non-zero cost to charge.
        Call New InventoryService(provider).Receive(New StockReceipt() With {.ReceiptDate = DateTime.UtcNow.ToString("o"), .Lines = New List(Of StockReceiptLine) From {
            New StockReceiptLine() With {.InventoryItemId = itemId, .Quantity = 100D, .UnitCost = 1000D}}},
            oid, oname)
        ' An estimate on the job gives the estimate-line seal check a real estimate to add to.
        Dim estimateId = New EstimateService(provider).BuildFromJob(New Estimate() With {.JobCardId = jobId},
            New List(Of EstimateLine) From {New EstimateLine() With {.LineType = "Labour", .Description = "Diag", .Quantity = 1D, .UnitPrice = 2000D}}, oid, oname, Nothing)

        ' ---- SEAL 1: no part after invoice (baseline charge cycle - open, then seal) ----
        Check(IssueStock(provider, jobId, itemId, 1D, oid, oname) > 0, "seal: while OPEN a stock issue is allowed (baseline)")
        ' Issuing while the job is open and then invoicing it for 10000 moves the job from
        ' open to sealed through a non-void invoice.
        Dim invoice1 = InvoiceJob(provider, jobId, customerId, 10000D, oid, oname)
        Check(invoice1 > 0, "seal: the job is invoiced (non-void)")
        ' Every seal check here expects SealedMessage, because the refusal comes from the
        ' invoice rather than from a Cancelled status.
        CheckSealed(Sub() IssueStock(provider, jobId, itemId, 1D, oid, oname),
                    "seal/stock-issue: a part cannot be issued to an invoiced job")
        CheckSealed(Sub() Call New ExpenseService(provider).Record(
                        New Expense() With {.JobCardId = jobId, .Amount = 500D, .Category = "Consumables", .ExpenseDate = DateTime.UtcNow.ToString("o")}, oid, oname),
                    "seal/job-expense: a job-linked expense cannot be posted to an invoiced job")

        ' Option B reach: tech segment and estimate line - each guarded.
        CheckSealed(Sub() Call New JobSegmentService(provider).AddSegment(jobId, "Extra work", "Mechanical", Nothing, "Tech", "d", oid, oname),
                    "seal/segment: a new work segment cannot be added to an invoiced job")
        CheckSealed(Sub() Call New EstimateService(provider).AddLine(estimateId, New EstimateLine() With {.LineType = "Labour", .Description = "More", .Quantity = 1D, .UnitPrice = 100D}, oid, oname),
                    "seal/estimate-line: a line cannot be added to an estimate on an invoiced job")
        Dim issuedLineId = Convert.ToInt64(provider.ExecuteScalar("SELECT MIN(l.StockIssueLineId) FROM tblStockIssueLines l INNER JOIN tblStockIssues s ON s.StockIssueId = l.StockIssueId WHERE s.JobCardId = @a", jobId))
        CheckSealed(Sub() Call New InventoryService(provider).ReturnPart(New PartReturn() With {.StockIssueLineId = issuedLineId, .JobCardId = jobId, .Quantity = 1D, .ReturnType = "Good", .RestockToInventory = True}, oid, oname),
                    "seal/part-return: a part return cannot credit an invoiced job")

        ' The form surfaces through (_guard ran clean) and shows the owner copy-line verbatim.
        Dim issueForm As New frmStockIssue(provider, fullGuard, jobId, oid, oname)
        ' The form is shown off-screen before the test hooks run, so its load path has
        ' completed. Finally disposes the form even when a check throws.
        ShowHidden(issueForm)
        Try
            issueForm.TestInit()
            issueForm.TestPickItem(itemId)
            issueForm.TestAddLine(1D, False)
            issueForm.TestIssue()
            ' An issued id of 0 means the form booked nothing. The error text must match the
            ' guard constant exactly, not a reworded message.
            Check(issueForm.TestIssuedId = 0, "seal/form: frmStockIssue books nothing against an invoiced job")
            Check(issueForm.TestError = ChargeSealGuard.SealedMessage, "seal/form: the Issue form shows the owner message verbatim")
        Finally
            issueForm.Dispose()
        End Try
        Dim expenseForm As New frmExpenseEdit(provider, fullGuard, oid, oname, jobId)
        ShowHidden(expenseForm)
        Try
            expenseForm.TestInit()
            ' Recording 750 against the invoiced job through the form must fail in the same
            ' way the direct service call did.
            expenseForm.TestRecord("Consumables", 750D, "rag & oil", "Shop")
            Check(expenseForm.TestSavedId = 0, "seal/form: frmExpenseEdit books nothing against an invoiced job")
            Check(expenseForm.TestError = ChargeSealGuard.SealedMessage, "seal/form: the Expense form shows the owner message verbatim")
        Finally
            expenseForm.Dispose()
        End Try

        ' ---- SEAL CYCLE: void the invoice -> the seal lifts (charges allowed) -> re-invoice -> re-seals ----
        Call New InvoiceService(provider).VoidInvoice(invoice1, "seal cycle test", oid, oname)
        ' After the void the invoice no longer seals the job, so the guard passes and a part
        ' can be issued again.
        Check(IssueStock(provider, jobId, itemId, 1D, oid, oname) > 0,
              "seal: voiding the invoice restores WIP and lifts the seal (a charge is allowed again)")
        ' A new invoice for 12000 brings back a non-void invoice, so the same issue is refused
        ' again.
        InvoiceJob(provider, jobId, customerId, 12000D, oid, oname)
        CheckSealed(Sub() IssueStock(provider, jobId, itemId, 1D, oid, oname),
                    "seal: re-invoicing seals the job again")

        ' ---- REPAIR: the corrective contra zeroes the post-relief parts leak r3 leaves ----
        Dim jobB = New JobCardService(provider).CreateJob(New JobCard() With {.CustomerId = customerId, .VehicleId = vehicleId, .CustomerComplaint = "Repair test", .Priority = "Normal"}, oid, oname)
        ' Two units issued before invoicing give the second job real WIP for the invoice
        ' relief to clear.
        Check(IssueStock(provider, jobB, itemId, 2D, oid, oname) > 0, "repair: job2 has WIP before invoicing")
        InvoiceJob(provider, jobB, customerId, 8000D, oid, oname)
        ' The relief posted inside the invoice transaction leaves nothing for the scan to
        ' report on this job.
        Check(Not New WipRepairService(provider).Scan().Any(Function(f) f.JobCardId = jobB), "repair: a freshly-invoiced job scans clean")
        ' THE PARTS LEAK: a StockIssue line posted AFTER invoicing, outside the guard. Only the
        ' low-level post RE-ADDS WIP, so this injects a real post-relief orphan - exactly the state
        ' migration r3 leaves and the orphaned-post-relief-charge finding exists to surface after r4.
        provider.RunInTransaction(Sub(conn, tx) Call New JobCostService(provider).PostPartIssue(conn, tx, jobB, 3000D, 999L, oid, oname))
        Dim orphans = New WipRepairService(provider).Scan().Where(Function(f) f.JobCardId = jobB).ToList()
        Check(orphans.Count = 1 AndAlso orphans(0).Residual = 3000D, "repair: the orphaned post-relief charge is detected (residual 3000)")
        ' The balance is captured before Repair so the test can prove the contra removed
        ' exactly 3000 and nothing else.
        Dim wipBefore = New JobCostService(provider).GetJobBalance(jobB)
        Call New WipRepairService(provider).Repair(oid, oname)
        Check(Not New WipRepairService(provider).Scan().Any(Function(f) f.JobCardId = jobB), "repair: after the contra the job scans clean")
        Check(New JobCostService(provider).GetJobBalance(jobB) = wipBefore - 3000D,
              "repair: the corrective contra removed the orphaned 3000 from WIP")
        ' At least one audit row against this job card must exist after the repair. Any other
        ' audit row for the same job would also satisfy this check.
        Check(Convert.ToInt64(provider.ExecuteScalar("SELECT COUNT(*) FROM tblAuditLog WHERE EntityName = @a AND EntityId = @b", "JobCard", jobB)) >= 1,
              "repair: the corrective contra is audited")
        ' Repair returns the list of what it corrected, so an empty list on the rerun shows
        ' the first run left nothing to fix.
        Check(New WipRepairService(provider).Repair(oid, oname).Count = 0, "repair: a second run is a no-op (idempotent)")
    End Sub

    ''' <summary>Issues one part line to the WIP job through the SAME guarded service path the
    ''' form's Issue drives; returns the issue id (0 would mean an unexpected check failure).</summary>
    Private Shared Function IssueStock(provider As IDbProvider, jid As Long, itemId As Long, qty As Decimal, actorId As Long?, actorName As String) As Long
        ' Issues one line drawn from stock, not customer-supplied. A seal refusal surfaces as
        ' the InvalidOperationException that CheckSealed catches.
        Return New InventoryService(provider).IssueToJob(New StockIssue() With {
            .JobCardId = jid, .IssueDate = DateTime.UtcNow.ToString("o"), .Lines = New List(Of StockIssueLine) From {
                New StockIssueLine() With {.InventoryItemId = itemId, .Quantity = qty, .IsCustomerSupplied = False}}},
            actorId, actorName)
    End Function

    ''' <summary>Invoices the job (the owner's end-to-end flow - the unpaid labour charge raised
    ''' into the invoice); relief posts inside the transaction, so the job is sealed. Returns id.</summary>
    Private Shared Function InvoiceJob(provider As IDbProvider, jid As Long, cid As Long, amount As Decimal, actorId As Long?, actorName As String) As Long
        ' One labour line priced at the given amount, with zero discount and zero VAT.
        Return New InvoiceService(provider).CreateFromJob(
            New Invoice() With {.JobCardId = jid, .CustomerId = cid, .DiscountAmount = 0D, .VatAmount = 0D},
            New List(Of InvoiceLine) From {New InvoiceLine() With {.LineType = "Labour", .Description = "Work", .Quantity = 1D, .UnitPrice = amount}},
            actorId, actorName)
    End Function

    ''' <summary>Asserts the action REFUSES with the exact single-source seal copy-line.</summary>
    Private Sub CheckSealed(action As Action, label As String)
        ' A charge that goes through fails the check explicitly. Only
        ' InvalidOperationException is caught, so any other exception escapes.
        ' CancelledMessage or any other text also fails the check, with the actual message in
        ' the label.
        Try
            action()
            Check(False, label & " -- expected the seal to REFUSE, but the charge went through")
        Catch ex As InvalidOperationException
            Check(ex.Message = ChargeSealGuard.SealedMessage, label & " (got: '" & ex.Message & "')")
        End Try
    End Sub

    ''' <summary>Shows the form off-screen for the real construction -> _guard wiring ->
    ''' row-source -> Load path (Opacity 0), so the helper can read a control (IssuedId).</summary>
    Private Shared Sub ShowHidden(f As Form)
        ' Opacity 0 and no taskbar entry keep the form invisible while Show still raises Load.
        ' DoEvents pumps the queued messages so the load work finishes before the test hooks
        ' run.
        f.Opacity = 0
        f.ShowInTaskbar = False
        f.Show()
        Application.DoEvents()
    End Sub

    ''' <summary>A real AccessGuard passing everything the form menu uses (loop-free: the permission
    ''' grants land before the first check, mirroring JobClosingTest). "allow_sqlite" is the
    ''' portable (SQLite) deployment marker a FULL-tier licence carries (no limits).</summary>
    Private Shared Function FullGuardFor(provider As IDbProvider) As AccessGuard
        ' The features granted here are the ones the issue and expense forms check before they
        ' allow any work.
        Dim ctx = New LicenseContext()
        ctx.Features.Add("EXPENSES_TRACKING")
        ctx.Features.Add("REPORTS_FINANCIAL")
        ctx.Features.Add("STOCK_ISSUE_TO_JOB")
        ctx.Features.Add("JOB_COSTING_WIP")
        ctx.Deployment("allow_sqlite") = True
        ' The role "Owner" matches the role of the user created in RunChecks, and
        ' PermissionChecker.Load is given the same provider the test writes to.
        Return New AccessGuard(New FeatureGate(ctx), PermissionChecker.Load(provider), "Owner")
    End Function

End Class
