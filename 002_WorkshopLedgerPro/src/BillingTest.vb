''' <summary>
''' Each RunChecks pass uses one shared database, and the numbered sections build on rows left by
''' earlier ones: section 6 reuses the job from sections 3 to 5, and section 9 cancels the job that
''' section 8 failed to cancel.
''' </summary>
Public NotInheritable Class BillingTest
    Inherits TestSuiteBase

    Public Overrides ReadOnly Property Name As String
        Get
            Return "Billing"
        End Get
    End Property

    ''' <summary>
    ''' Migrations run before anything else so that every table exists before the first service
    ''' writes. The single actor created next is the acting user for every later call, and each call
    ''' passes its own role string.
    ''' </summary>
    Protected Overrides Sub RunChecks(ByVal provider As IDbProvider)
        Call New MigrationRunner(provider, Nothing).Run()

        Dim security As New SecurityService(provider)
        Dim actorId As Long = security.CreateUser("billactor", "Pass-1234", "Bill Actor", "Owner", False).UserId

        ' All four services share one provider, so expense and invoice postings show up in the
        ' balances that JobCostService reads.
        Dim costs As New JobCostService(provider)
        Dim expenses As New ExpenseService(provider)
        Dim invoices As New InvoiceService(provider)
        Dim payments As New PaymentService(provider)

        '=== 1. A job-linked expense books +WIP cost to the job ===
        Dim bookJob As Long = SeedJob(provider, actorId, "WIP Exp", "BILLEXP1")
        ' The expense id is kept so that section 2 voids exactly this expense.
        Dim expenseId As Long = expenses.Record(
            NewExpense(bookJob, 5000D, "LabourCost"), actorId, "Manager")
        ' The job is fresh, so its balance should equal this one expense: 0 + 5000 = 5000.
        Check(costs.GetJobBalance(bookJob) = 5000D,
              "hook 5: a job-linked expense books +WIP to the job (5000)")
        ' Consistency is checked after every posting, so any drift is caught at the step that
        ' caused it.
        Check(costs.IsJobConsistent(bookJob), "A5.3: ledger balance == source recompute after the expense")

        '=== 2. An expense void reverses the WIP cost ===
        expenses.Void(expenseId, "keyed to wrong job", actorId, "Manager")
        ' 5000 was booked and 5000 reversed, so the expected balance is 0.
        Check(costs.GetJobBalance(bookJob) = 0D,
              "hook 5: voiding the expense reverses the WIP (contra to 0)")
        Check(costs.IsJobConsistent(bookJob), "A5.3: consistent after the expense void")

        '=== 3. Invoicing the job relieves WIP to zero (hook 6) ===
        Dim invoiceJob As Long = SeedJob(provider, actorId, "WIP Inv", "BILLINV1")
        ' Two categories are used so the check proves that WIP adds up across categories: 3000 +
        ' 2000 = 5000.
        expenses.Record(NewExpense(invoiceJob, 3000D, "LabourCost"), actorId, "Manager")
        expenses.Record(NewExpense(invoiceJob, 2000D, "ShopSupplies"), actorId, "Manager")
        Check(costs.GetJobBalance(invoiceJob) = 5000D,
              "two expenses accumulate WIP to 5000 before invoicing")

        ' NewInvoice sets only the job and customer links; the amounts come from the lines passed
        ' to CreateFromJob.
        Dim invoice As Invoice = NewInvoice(provider, invoiceJob)
        ' The invoice total of 8000 differs from the 5000 cost. The check on the next line expects
        ' the relief to remove the booked cost and not the billed amount, so the balance should
        ' land at 0 and not at -3000.
        Dim invoiceId As Long = invoices.CreateFromJob(invoice, OneLine(8000D), actorId, "Manager")
        Check(costs.GetJobBalance(invoiceJob) = 0D,
              "hook 6: invoicing the job relieves WIP to 0 (relief -5000)")
        Check(costs.IsJobConsistent(invoiceJob), "A5.3: consistent after invoice relief")

        '=== 4. A fresh invoice is Unpaid ===
        Check(New InvoiceRepository(provider).GetById(invoiceId).InvoiceStatus = "Unpaid",
              "a fresh invoice is Unpaid")

        '=== 5. Voiding the invoice restores the relieved WIP (hook 6) ===
        invoices.VoidInvoice(invoiceId, "wrong customer", actorId, "Manager")
        ' A balance back at 5000 means the void puts back exactly the relieved amount.
        Check(costs.GetJobBalance(invoiceJob) = 5000D,
              "hook 6: voiding the invoice restores the relieved WIP (back to 5000)")
        Check(costs.IsJobConsistent(invoiceJob), "A5.3: consistent after invoice void")

        '=== 5b. Voiding an off-the-shelf sale puts its part back in stock ===
        Dim items As New InventoryItemRepository(provider)
        Dim shelfItemId As Long = items.Insert(New InventoryItem() With {
            .ItemName = "Spark plug", .ItemCode = "BILL-SP1", .SellingPrice = 500D,
            .QuantityOnHand = 10D, .IsActive = True})
        ' No job card: the sale itself takes 2 of the 10 on hand.
        Dim saleId As Long = invoices.CreateFromJob(
            New Invoice() With {.CustomerId = invoice.CustomerId},
            New List(Of InvoiceLine) From {New InvoiceLine() With {
                .LineType = "Part", .Description = "Spark plug", .Quantity = 2D, .UnitPrice = 500D,
                .InventoryItemId = shelfItemId}}, actorId, "Manager")
        invoices.VoidInvoice(saleId, "sale cancelled", actorId, "Manager")
        Check(items.GetById(shelfItemId).QuantityOnHand = 10D,
              "voiding an off-the-shelf sale restocks the part it sold (8 -> 10)")

        '=== 6. A payment moves Unpaid -> PartPaid -> Paid, derived from payments ===
        Dim payInvoice As Invoice = NewInvoice(provider, invoiceJob)
        ' This reuses invoiceJob, whose first invoice was voided, so the payment checks run
        ' against a live invoice of 8000.
        Dim payInvoiceId As Long = invoices.CreateFromJob(payInvoice, OneLine(8000D), actorId, "Manager")

        payments.TakePayment(NewPayment(payInvoiceId, 3000D), actorId, "Cashier")
        ' A fresh repository read after each payment means the status comes from storage and not
        ' from the payInvoice object in memory.
        Dim afterHalf As Invoice = New InvoiceRepository(provider).GetById(payInvoiceId)
        Check(afterHalf.AmountPaid = 3000D AndAlso afterHalf.InvoiceStatus = "PartPaid",
              "payment: 3000 of 8000 -> PartPaid, AmountPaid 3000")

        ' The id is kept for the void in section 7. Adding 3000 + 5000 reaches the 8000 total
        ' exactly, which is the point where the status should become Paid.
        Dim secondPaymentId As Long = payments.TakePayment(NewPayment(payInvoiceId, 5000D), actorId, "Cashier")
        Dim afterFull As Invoice = New InvoiceRepository(provider).GetById(payInvoiceId)
        Check(afterFull.AmountPaid = 8000D AndAlso afterFull.InvoiceStatus = "Paid",
              "payment: +5000 -> Paid, AmountPaid 8000")

        '=== 7. A payment void re-derives the payment state ===
        payments.VoidPayment(secondPaymentId, "duplicate receipt", actorId, "Cashier")
        ' With the 5000 payment voided, only 3000 remains. Both AmountPaid and the status are
        ' expected to be recomputed from the payments still standing: 3000 < 8000 gives PartPaid.
        Dim afterVoid As Invoice = New InvoiceRepository(provider).GetById(payInvoiceId)
        Check(afterVoid.AmountPaid = 3000D AndAlso afterVoid.InvoiceStatus = "PartPaid",
              "payment void: AmountPaid re-derived to 3000 -> PartPaid")

        '=== 8. Cancelling a job with WIP != 0 is BLOCKED (hook 7) ===
        Dim guardJob As Long = SeedJob(provider, actorId, "WIP Guard", "BILLGRD1")
        ' The 1500 left on the job gives the cancel guard a nonzero balance to refuse.
        expenses.Record(NewExpense(guardJob, 1500D, "LabourCost"), actorId, "Manager")
        Dim cards As New JobCardService(provider)
        ' The last argument is Nothing, meaning no write-off reason. ThrowsAny accepts any
        ' exception type, so this only proves the call fails, not why it fails.
        Check(ThrowsAny(Sub() cards.ChangeStatus(guardJob, "Cancelled", actorId, "Manager", Nothing, Nothing)),
              "hook 7: cancelling a job with WIP != 0 is BLOCKED without a write-off reason")
        ' The unchanged balance shows that the rejected cancel posted nothing.
        Check(costs.GetJobBalance(guardJob) = 1500D,
              "hook 7: the blocked cancel left the WIP untouched")

        '=== 9. A manager write-off (with a REASON) clears the residual (guarded) ===
        cards.ChangeStatus(guardJob, "Cancelled", actorId, "Manager", Nothing, "unrecoverable diagnostic time")
        ' The same call with a reason is expected to write off the 1500 and allow the cancel,
        ' bringing the balance to 0.
        Check(costs.GetJobBalance(guardJob) = 0D,
              "hook 7: a reasoned manager write-off clears the residual and allows the cancel")
        Check(costs.IsJobConsistent(guardJob), "A5.3: consistent after the write-off + cancel")

        '=== 10. Debtors shows the DERIVED outstanding balance ===
        Dim debtorJob As Long = SeedJob(provider, actorId, "Owes Money", "BILLDBT1")
        ' The invoice is 10000 and section 10 then pays 4000, so the outstanding balance should be
        ' 6000.
        Dim debtorInvoiceId As Long = invoices.CreateFromJob(
            NewInvoice(provider, debtorJob), OneLine(10000D), actorId, "Manager")
        ' The invoice is read back for its CustomerId, which NewInvoice copied from the job card.
        ' Both the debtor lookup and the statement key on this id.
        Dim debtorInvoice As Invoice = New InvoiceRepository(provider).GetById(debtorInvoiceId)
        payments.TakePayment(NewPayment(debtorInvoiceId, 4000D), actorId, "Cashier")

        Dim query As New BillingQueryService(provider)
        Dim debtor As BillingQueryService.DebtorRow = debtorFor(query, debtorInvoice.CustomerId)
        ' SeedJob gives every job its own customer, so this customer owes only on this one
        ' invoice.
        Check(debtor.Outstanding = 6000D,
              "debtors: a part-paid invoice shows the derived outstanding balance (10000 - 4000)")
        ' Earlier debtors owe whole amounts, so this balance is not the first row of the SUM column.
        Dim koboJob As Long = SeedJob(provider, actorId, "Owes Kobo", "BILLDBT2")
        Dim koboInvoiceId As Long = invoices.CreateFromJob(
            NewInvoice(provider, koboJob), OneLine(1387.5D), actorId, "Manager")
        Check(debtorFor(query, New InvoiceRepository(provider).GetById(koboInvoiceId).CustomerId).Outstanding = 1387.5D,
              "debtors: a balance with kobo keeps them after a whole-naira debtor (1387.50)")

        '=== 11. The customer statement is a chronological ledger that closes at the outstanding balance ===
        Dim statement As List(Of BillingQueryService.StatementLine) = query.CustomerStatement(debtorInvoice.CustomerId)
        ' Exactly two lines are expected because this customer has one invoice and one payment and
        ' nothing else.
        Check(statement.Count = 2, "statement: the invoice + payment both appear")
        ' The last line is taken as the closing balance: +10000 and then -4000 leaves 6000.
        Check(statement(statement.Count - 1).Balance = 6000D,
              "statement: the running balance closes at the outstanding 6000")

        '=== 12. A technician cannot see WIP: JobCosting.View is denied to a sub-Owner even with the feature on ===
        Dim technicianPerms As PermissionChecker = PermissionChecker.Load(provider)
        ' The license context switches the JOB_COSTING_WIP feature on. With the feature present,
        ' any denial must come from role permissions.
        Dim trialContext As New Syrara.Licensing.LicenseContext()
        trialContext.Features.Add("JOB_COSTING_WIP")
        Dim trialGate As New Syrara.Licensing.FeatureGate(trialContext)
        Dim technicianGuard As New WorkshopLedgerPro.Licensing.AccessGuard(
            trialGate, technicianPerms, "Technician")
        Check(Not technicianGuard.CanAccess("JobCosting.View"),
              "technician sees no WIP: JobCosting.View denied even with the feature enabled")
        Check(Not technicianGuard.CanAccess("JobCosting.WriteOff"),
              "technician sees no WIP: JobCosting.WriteOff denied")
        Dim ownerGuard As New WorkshopLedgerPro.Licensing.AccessGuard(
            trialGate, technicianPerms, "Owner")
        ' The Owner control proves the gate does let JobCosting.View through, so the technician
        ' denials above are not the gate refusing everyone.
        Check(ownerGuard.CanAccess("JobCosting.View"),
              "owner DOES see WIP when the feature is enabled (control)")
    End Sub

    ''' <summary>
    ''' Each call inserts a new customer and vehicle, so no two jobs share a customer. The returned
    ''' value is the new job card id from CreateJob.
    ''' </summary>
    Private Shared Function SeedJob(ByVal provider As IDbProvider, ByVal actorId As Long,
                                    ByVal ownerName As String, ByVal plate As String) As Long
        Dim customerId As Long = New CustomerRepository(provider).Insert(New Customer() With {
            .FullName = ownerName, .PhoneNumber = "08020000000", .CustomerType = "Individual"})
        Dim vehicleId As Long = New VehicleRepository(provider).Insert(New Vehicle() With {
            .CustomerId = customerId, .PlateNumber = plate})

        Dim cards As New JobCardService(provider)
        Return cards.CreateJob(New JobCard() With {
            .CustomerId = customerId, .VehicleId = vehicleId,
            .CustomerComplaint = "Billing", .Priority = "Normal"}, actorId, "Front Desk")
    End Function

    ''' <summary>
    ''' Only the job, amount and category vary between calls; the link to a job is what makes these
    ''' expenses post WIP.
    ''' </summary>
    Private Shared Function NewExpense(ByVal jobCardId As Long, ByVal amount As Decimal,
                                       ByVal category As String) As Expense
        Return New Expense() With {
            .JobCardId = jobCardId, .Amount = amount, .Category = category,
            .Description = "WIP cost", .PaymentMethod = "Cash", .PaidToName = "Supplier"}
    End Function

    ''' <summary>
    ''' Loads the job card to copy its CustomerId, so the invoice and the job point to the same
    ''' customer. No amounts are set here.
    ''' </summary>
    Private Shared Function NewInvoice(ByVal provider As IDbProvider, ByVal jobCardId As Long) As Invoice
        Dim jobCard As JobCard = New JobCardRepository(provider).GetById(jobCardId)
        Return New Invoice() With {.JobCardId = jobCardId, .CustomerId = jobCard.CustomerId}
    End Function

    ''' <summary>
    ''' A quantity of 1 makes the line total, and so the invoice total, equal to amount.
    ''' </summary>
    Private Shared Function OneLine(ByVal amount As Decimal) As List(Of InvoiceLine)
        Return New List(Of InvoiceLine) From {
            New InvoiceLine() With {
                .LineType = "Labour", .Description = "Repair work", .Quantity = 1D, .UnitPrice = amount}}
    End Function

    Private Shared Function NewPayment(ByVal invoiceId As Long, ByVal amount As Decimal) As Payment
        Return New Payment() With {.InvoiceId = invoiceId, .Amount = amount, .PaymentMethod = "Cash"}
    End Function

    ''' <summary>
    ''' Scans Debtors() in order and returns the first row for the customer, or Nothing if there is
    ''' none.
    ''' </summary>
    Private Shared Function debtorFor(ByVal query As BillingQueryService,
                                      ByVal customerId As Long) As BillingQueryService.DebtorRow
        For Each row As BillingQueryService.DebtorRow In query.Debtors()
            If row.CustomerId = customerId Then Return row
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Catches every Exception, so any failure inside action counts as a rejection. Returns False
    ''' only when action finishes normally.
    ''' </summary>
    Private Shared Function ThrowsAny(ByVal action As Action) As Boolean
        Try
            action()
            Return False
        Catch ex As Exception
            Return True
        End Try
    End Function
End Class
