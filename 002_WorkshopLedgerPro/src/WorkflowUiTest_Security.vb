Imports Syrara.Licensing
Imports WorkshopLedgerPro.Licensing

''' <summary>
''' Owner-4 findings #4-6 burned-in proofs. The Section-16.5a security gaps
''' close: the segmented-SHEET gate re-derives on every surface (SEC-007) and
''' a payment void is RESERVED for the Owner (SEC-008).
''' [XFM-004] The Enter-confirms baseline rides along on the payment dialog.
''' Each check builds the UI under the exact AccessGuard (role feature-set)
''' the main menu hands it.
''' </summary>
Public NotInheritable Class WorkflowUiTest_Security
    Inherits TestSuiteBase

    Public Overrides ReadOnly Property Name As String
        Get
            Return "WorkflowUiSecurity"
        End Get
    End Property

    ''' <summary>
    ''' Every block below reads state set by an earlier one. There is one Owner user, one seeded
    ''' job and one invoice. The steps must run in order: create the invoice, pay it in full,
    ''' have a Front Desk void refused, then have the Owner void it. Each form is opened once
    ''' under a restricted role and once under the Owner, so every permission check has both a
    ''' refused case and an allowed case on the same data.
    ''' </summary>
    Protected Overrides Sub RunChecks(provider As IDbProvider)
        ' Security-service tables are baseline migrations; the suite runs
        ' post-migration.
        Call New MigrationRunner(provider, Nothing).Run()

        ' Every form below gets this Owner as the acting user, even when its guard carries a
        ' lesser role. Any difference a check sees must therefore come from the guard's role
        ' string alone.
        Dim owner = New SecurityService(provider).CreateUser("wfsecowner", "Pass-1234", "WF Sec Owner", "Owner", False)
        Dim ownerId = owner.UserId
        Dim ownerName = owner.FullName
        ' The three guards share the identical feature set built by GuardFor. Only the role
        ' text differs between them.
        Dim ownerGuard = GuardFor(provider, "Owner")
        Dim technicianGuard = GuardFor(provider, "Technician")
        Dim frontDeskGuard = GuardFor(provider, "Front Desk")

        ' Seed a job with a labour expense so the WIP sheet has real figures to hide.
        Dim jcId As Long = SeedJob(provider, ownerId, "Sec Cust", "WFSEC01A")
        ' The 7000 labour expense gives the job a non-zero WIP figure. The Owner check can
        ' then find a real ₦ amount, and the Technician check proves the amount is masked
        ' rather than simply never computed.
        Call New ExpenseService(provider).Record(New Expense() With {
            .JobCardId = jcId, .Amount = 7000D, .Category = "LabourCost",
            .Description = "Labour", .PaymentMethod = "Cash", .PaidToName = "Workshop"},
            ownerId, ownerName)

        '  SEC-007 ─ segmented-SHEET gate re-derives on every surface
        Dim tech As New frmJobCardEdit(provider, owner, jcId, 0, 0, technicianGuard)
        ' The form is shown, not just constructed. Load-time code that enables or disables the
        ' estimate and expense controls has then run before the flags are read.
        ShowHidden(tech)
        Try
            Check(Not tech.TestEstimateEnabled, "SEC-007: a Technician cannot reach the estimate (prices) from the job card")
            Check(Not tech.TestExpenseEnabled, "SEC-007: a Technician cannot reach the expense (amounts) from the job card")
        Finally
            ' Close and Dispose sit in Finally, so a failing Check or an exception still tears
            ' the form down before the next block opens another.
            tech.Close() : tech.Dispose()
        End Try

        Dim techParts As New frmJobParts(provider, technicianGuard, jcId, ownerId, ownerName)
        ShowHidden(techParts)
        Try
            ' The parts view needs TestInit before its WIP text is read. The job card checks
            ' above read their flags straight after ShowHidden.
            techParts.TestInit()
            ' A Technician passes only if the WIP text contains the em-dash placeholder in
            ' place of an amount.
            Check(techParts.TestWipText.Contains("—"), "SEC-007: a Technician sees the WIP figure hidden in the Parts view")
        Finally
            techParts.Close() : techParts.Dispose()
        End Try

        Dim own As New frmJobCardEdit(provider, owner, jcId, 0, 0, ownerGuard)
        ShowHidden(own)
        Try
            Check(own.TestEstimateEnabled, "SEC-007: an Owner CAN reach the estimate from the job card")
            Check(own.TestExpenseEnabled, "SEC-007: an Owner CAN reach the expense from the job card")
        Finally
            own.Close() : own.Dispose()
        End Try

        Dim ownerParts As New frmJobParts(provider, ownerGuard, jcId, ownerId, ownerName)
        ShowHidden(ownerParts)
        Try
            ownerParts.TestInit()
            ' Both conditions are required: no placeholder and a ₦ sign present. An empty
            ' label therefore cannot pass as "shown".
            Check(Not ownerParts.TestWipText.Contains("—") AndAlso ownerParts.TestWipText.Contains("₦"), "SEC-007: an Owner sees the WIP figure in the Parts view")
        Finally
            ownerParts.Close() : ownerParts.Dispose()
        End Try

        '  SEC-008 ─ payment void is Owner-only
        ' An invoice for a job-free customer-only sale, fully paid by the Owner.
        Dim saleCustomerId = New CustomerRepository(provider).Insert(New Customer() With {.FullName = "Void Cust", .PhoneNumber = "08036666666", .CustomerType = "Individual"})
        ' The vehicle is inserted for this customer but never handed to the invoice form. The
        ' form receives 0 for the job argument and the customer id instead.
        Call New VehicleRepository(provider).Insert(New Vehicle() With {.CustomerId = saleCustomerId, .PlateNumber = "WFSEC02A"})
        Dim invFrontOwner As New frmInvoiceView(provider, ownerGuard, 0L, saleCustomerId, ownerId, ownerName)
        ShowHidden(invFrontOwner)
        Dim invoiceId As Long
        Try
            invFrontOwner.TestAddLine("Battery", 1D, 20000D)
            ' The single line of 1 × 20000 makes the invoice total 20000, which the cash
            ' payment below matches exactly. invoiceId is reused by every later form.
            invoiceId = invFrontOwner.TestCreate()
        Finally
            invFrontOwner.Dispose()
        End Try

        Dim payOwner As New frmPayments(provider, ownerGuard, invoiceId, ownerId, ownerName, False)
        ShowHidden(payOwner)
        Dim paymentId As Long
        Try
            payOwner.TestSetPrinter("")
            payOwner.TestTakePayment(20000D, "Cash", "")
            ' The saved payment id is captured here because both void attempts below target
            ' this exact payment.
            paymentId = payOwner.SavedPaymentId
            ' A 20000 invoice minus a 20000 cash payment gives a balance of 0. Both void
            ' checks compare against this starting balance.
            Check(payOwner.TestBalance = 0D, "SEC-008 fixture: the invoice is settled by the Owner's payment")
        Finally
            payOwner.Dispose()
        End Try

        ' A Front Desk user tries to void the payment → refused.
        Dim payFront As New frmPayments(provider, frontDeskGuard, invoiceId, ownerId, ownerName, False)
        ShowHidden(payFront)
        Try
            payFront.TestInit()
            payFront.TestVoid(paymentId, "front desk tries to void")
            ' The refusal is detected by the word "permission" in the form's error text. The
            ' balance staying at 0 shows the payment is still counted.
            Check(payFront.TestError.Contains("permission"), "SEC-008: a Front Desk user is refused voiding a payment")
            Check(payFront.TestBalance = 0D, "SEC-008: the refused void leaves the payment standing (balance unchanged)")
        Finally
            payFront.Dispose()
        End Try

        ' The Owner voids it → the balance re-derives from the active payments.
        Dim payOwner2 As New frmPayments(provider, ownerGuard, invoiceId, ownerId, ownerName, False)
        ShowHidden(payOwner2)
        Try
            payOwner2.TestInit()
            payOwner2.TestVoid(paymentId, "owner reverses a mis-post")
            ' After the void, no active payment remains, so the balance is 20000 − 0 = 20000:
            ' the full invoice total again.
            Check(payOwner2.TestBalance = 20000D, "SEC-008: an Owner voids the payment and the balance re-derives")
        Finally
            payOwner2.Dispose()
        End Try

        ' The invoice form's own Void affordance hides for a Front Desk user.
        Dim invFrontUi As New frmInvoiceView(provider, frontDeskGuard, invoiceId, ownerId, ownerName)
        ShowHidden(invFrontUi)
        Try
            Check(Not invFrontUi.TestVoidEnabled, "SEC-008: the invoice Void control is disabled for a Front Desk user")
        Finally
            invFrontUi.Dispose()
        End Try

        Dim invOwnerUi As New frmInvoiceView(provider, ownerGuard, invoiceId, ownerId, ownerName)
        ShowHidden(invOwnerUi)
        Try
            Check(invOwnerUi.TestVoidEnabled, "SEC-008: the invoice Void control is enabled for an Owner")

            '  XFM-004 ─ Enter confirms the baseline ride-along
            Dim pay As New frmPayments(provider, ownerGuard, invoiceId, ownerId, ownerName, False)
            ShowHidden(pay)
            Try
                ' The AcceptButton is identified by its button text, and the Amount field must
                ' hold tab index 0.
                Check(pay.TestAcceptButtonText = "Take Payment", "XFM-004: Enter confirms Take Payment (AcceptButton set)")
                Check(pay.TestAmountTabIndex = 0, "XFM-004: the Amount field is first in the tab order")
            Finally
                pay.Dispose()
            End Try
        Finally
            invOwnerUi.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Opacity 0 and no taskbar entry let the form go through a real Show without a visible
    ''' window. DoEvents pumps the queued messages so Load and Shown handlers have run before
    ''' any check reads the controls.
    ''' </summary>
    Private Shared Sub ShowHidden(f As Form)
        f.Opacity = 0.0
        f.ShowInTaskbar = False
        f.Show()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' This grants the four features the job, expense, WIP and financial screens depend on, and
    ''' sets allow_sqlite, so the feature gate never hides a screen. Only the role can then
    ''' restrict access. PermissionChecker.Load reads the database, which is why RunChecks
    ''' migrates first.
    ''' </summary>
    Private Shared Function GuardFor(provider As IDbProvider, role As String) As AccessGuard
        Dim context As New LicenseContext()
        context.Features.Add("EXPENSES_TRACKING")
        context.Features.Add("REPORTS_FINANCIAL")
        context.Features.Add("STOCK_ISSUE_TO_JOB")
        context.Features.Add("JOB_COSTING_WIP")
        context.Deployment("allow_sqlite") = True
        Return New AccessGuard(New FeatureGate(context), PermissionChecker.Load(provider), role)
    End Function

    ''' <summary>
    ''' Inserts the customer, then the vehicle, then the job, each using the previous id, and
    ''' returns the new job card id. The ownerName argument becomes the customer's full name,
    ''' and the job is created under the "Front Desk" role text.
    ''' </summary>
    Private Shared Function SeedJob(provider As IDbProvider, actorId As Long, ownerName As String, plate As String) As Long
        Dim customerId = New CustomerRepository(provider).Insert(New Customer() With {.FullName = ownerName, .PhoneNumber = "08030000000", .CustomerType = "Individual"})
        Dim vehicleId = New VehicleRepository(provider).Insert(New Vehicle() With {.CustomerId = customerId, .PlateNumber = plate})
        Return New JobCardService(provider).CreateJob(New JobCard() With {.CustomerId = customerId, .VehicleId = vehicleId, .CustomerComplaint = "Job", .Priority = "Normal"}, actorId, "Front Desk")
    End Function

End Class
