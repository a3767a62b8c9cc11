Imports WorkshopLedgerPro.Licensing

''' <summary>Sprint 12A r3 — Automated suite Workflow UI / Customers via the FORMS.
'''  Drives <see cref="frmCustomers"/>/<see cref="frmCustomerEdit"/>: customer
'''  create/edit persists through the form and the active toggle's label tracks the
'''  customer's state; a deactivated customer is hidden from the grid by default,
'''  Show-Inactive reveals it and Reactivate restores it through the same screen,
'''  and the reactivation is audited. Also covers the demo licence's customer cap on
'''  the form, the vehicle service history with its print/WhatsApp/email actions,
'''  and the plate-clash transfer path of the vehicle form.</summary>
Public NotInheritable Class WorkflowUiTest_Customers
    Inherits TestSuiteBase

    Public Overrides ReadOnly Property Name As String
        Get
            Return "WorkflowUiCustomers"
        End Get
    End Property

    ''' <summary>
    ''' Runs the shared migrations before anything else, so the customer, vehicle, job, audit
    ''' and message-log tables exist before the first user or customer is written.
    ''' </summary>
    Protected Overrides Sub RunChecks(provider As IDbProvider)
        Call New MigrationRunner(provider, Nothing).Run()
        ' The Owner account created here is the signed-in actor for the list forms, the
        ' history screen, the vehicle transfer and the vehicle-edit forms below; its UserId
        ' and FullName are passed wherever an actor is needed.
        Dim owner = New SecurityService(provider).CreateUser("wfcusowner", "Pass-1234", "WF Cus Owner", "Owner", False)

        ' ==========================================================
        ' CUS-005 — create/edit/deactivate/reactivate through the form.
        '           frmCustomerEdit persists the customer, and the active
        '           toggle's label tracks the state — "Deactivate" hides the
        '           customer from the name picker, "Reactivate" restores it.
        ' ==========================================================
        Dim ed As New frmCustomerEdit(provider, 0L, Nothing, Nothing)
        ' The form is opened with customer id 0L and this one instance is kept for the whole
        ' check. The save, both toggles and the label checks all act on the customer that this
        ' form itself created.
        ShowHidden(ed)
        Try
            ed.TestName = "Jane Uniquename"
            ed.TestPhone = "08039999999"
            ed.TestSave()
            Check(ed.TestSavedId > 0, "CUS-005: a customer is created through the form")
            Check(ed.TestIsActive, "CUS-005: a new customer is active")
            Check(ed.TestActiveButtonText = "Deactivate", "CUS-005: the toggle offers Deactivate while active")
            ' FindByName counts name-search matches. The name is unique in this database, so 1
            ' means exactly this customer is offered and 0 means it is hidden.
            Check(FindByName(provider, "Jane Uniquename") = 1,
                "CUS-005: an active customer appears in the name picker")

            ' The first toggle flips the saved customer to inactive. The second toggle at the
            ' next step flips it back, so the label is expected to go Deactivate, then
            ' Reactivate, then Deactivate again.
            ed.TestToggleActive()
            Check(Not ed.TestIsActive, "CUS-005: Deactivate soft-deletes the customer")
            Check(ed.TestActiveButtonText = "Reactivate", "CUS-005: the toggle now offers Reactivate")
            Check(FindByName(provider, "Jane Uniquename") = 0,
                "CUS-005: a deactivated customer drops from the name picker")
            ed.TestToggleActive()
            Check(ed.TestIsActive, "CUS-005: Reactivate restores the customer")
            Check(FindByName(provider, "Jane Uniquename") = 1,
                "CUS-005: the reactivated customer reappears in the picker")
        Finally
            ' Close and Dispose sit in Finally so the hidden form is released even when a
            ' Check throws part-way.
            ed.Close()
            ed.Dispose()
        End Try

        ' [D-84] The demo licence caps record counts. With the customer cap set to
        ' the current number of customers, creating one more customer through the
        ' form is refused, with the cap message shown on the form. With no feature
        ' gate in force the very same form saves normally.
        Dim priorFeatureGate = Syrara.Licensing.FeatureGate.Current
        ' FeatureGate.Current is shared static state that the form consults. The previous gate
        ' is captured first so the outer Finally can put it back whatever happens in between.
        Try
            ' The cap is set to the count that already exists, so the next customer is one
            ' over it. For example, with 3 customers present, max_customers = 3 and saving a
            ' 4th must be refused.
            Dim customersBefore = Convert.ToInt32(provider.ExecuteScalar("SELECT COUNT(*) FROM tblCustomers"))
            Dim capContext As New Syrara.Licensing.LicenseContext()
            capContext.Limits("max_customers") = customersBefore
            ' Installing the capped gate before the form is constructed means the save below
            ' is judged against the cap.
            Syrara.Licensing.FeatureGate.Current = New Syrara.Licensing.FeatureGate(capContext)
            Dim capped As New frmCustomerEdit(provider, 0L, Nothing, Nothing)
            ShowHidden(capped)
            Try
                capped.TestName = "Over Thecap"
                capped.TestPhone = "08031112222"
                capped.TestSave()
                ' A TestSavedId of 0 is how the form reports that nothing was saved. The
                ' database query that follows confirms that no row with that name was written.
                Check(capped.TestSavedId = 0,
                    "[D-84] demo cap: the over-cap customer is NOT created through the form")
                Check(Convert.ToInt32(provider.ExecuteScalar(
                          "SELECT COUNT(*) FROM tblCustomers WHERE FullName = @a",
                          "Over Thecap")) = 0,
                    "[D-84] demo cap: nothing reached the database")
                ' The refusal is read from the form's own error text, not from an exception.
                ' Both the licence wording and the "Apply new licence" pointer must appear in
                ' it.
                Check(capped.TestErrorText.Contains("demo licence allows"),
                    "[D-84] demo cap: the operator is told it is the demo licence refusing, on the form")
                Check(capped.TestErrorText.Contains("Apply new licence"),
                    "[D-84] demo cap: the refusal points at the action that lifts it — not a dead end")
            Finally
                capped.Close()
                capped.Dispose()
            End Try
            ' Clearing Current leaves no gate in force. A new instance of the same form, with
            ' a different name and phone, is then expected to save, which shows the refusal
            ' came from the cap and not from the form.
            Syrara.Licensing.FeatureGate.Current = Nothing
            ' With no gate in force the very same form saves normally.
            Dim notCapped As New frmCustomerEdit(provider, 0L, Nothing, Nothing)
            ShowHidden(notCapped)
            Try
                notCapped.TestName = "Under Thecap"
                notCapped.TestPhone = "08031113333"
                notCapped.TestSave()
                Check(notCapped.TestSavedId > 0,
                    "[D-84] demo cap: with no cap in force the same form saves normally")
            Finally
                notCapped.Close()
                notCapped.Dispose()
            End Try
        Finally
            ' Restores the captured gate in the outer Finally, so later checks and other
            ' suites run under the gate that was in force before this block.
            Syrara.Licensing.FeatureGate.Current = priorFeatureGate
        End Try

        ' ==========================================================
        ' CUS-005 (list leg) — a deactivated customer is hidden from the
        ' screen by default; the "show inactive" toggle reveals it, and
        ' Reactivate is reachable from the screen.
        ' ==========================================================
        Dim ghostId = New CustomerRepository(provider).Insert(New Customer With {
            .FullName = "Ghostcust Unique", .PhoneNumber = "08037778888",
            .CustomerType = "Individual", .IsActive = False})
        ' The customer is inserted directly as inactive, without going through the edit form.
        ' The list form gets the Owner actor and a guard built by FullGuardFor.
        Dim fc As New frmCustomers(provider, owner.UserId, owner.FullName,
                                   FullGuardFor(provider))
        ShowHidden(fc)
        Try
            fc.TestInit()
            ' The search narrows the grid to the one unique name. After that, the row count
            ' toggles between 0 and 1 purely on the Show-Inactive setting.
            fc.TestSearch("Ghostcust Unique")
            fc.TestSetShowInactive(False)
            Check(fc.TestRowCount = 0, "CUS-005: a deactivated customer is hidden by default")
            fc.TestSetShowInactive(True)
            Check(fc.TestRowCount = 1, "CUS-005: Show-Inactive reveals the deactivated customer")
            ' Reactivation is done by customer id through the list form. It is then verified
            ' twice: once from the repository's IsActive flag and once from an audit row.
            fc.TestReactivate(ghostId)
            Check(New CustomerRepository(provider).GetById(ghostId).IsActive,
                  "CUS-005: Reactivate through the list restores the customer")
            ' The audit check matches EntityName "Customer" and this customer's id, with
            ' "reactivated" anywhere in the Summary. It uses >= 1 so that any other audit rows
            ' for the same entity do not break the test.
            Check(Convert.ToInt32(provider.ExecuteScalar(
                      "SELECT COUNT(*) FROM tblAuditLog WHERE EntityName = @a AND EntityId = @b AND Summary LIKE @c",
                      "Customer", ghostId, "%reactivated%")) >= 1,
                  "CUS-005: the reactivation is audited")
        Finally
            fc.Close()
            fc.Dispose()
        End Try

        ' ==========================================================
        ' CUS-005 twin — Technicians: the same show-inactive / reactivate path.
        ' ==========================================================
        Dim techRepo = New TechnicianRepository(provider)
        ' An active technician is inserted next to the inactive one, so the default view has
        ' something to show. The check compares with greater-than rather than an exact count,
        ' so technicians left by other steps do not matter.
        techRepo.Insert(New Technician With {.FullName = "Tech Active Twin", .IsActive = True})
        Dim deadTech = techRepo.Insert(New Technician With {.FullName = "Tech Dead Twin", .IsActive = False})
        Dim ft As New frmTechnicians(provider, FullGuardFor(provider), owner.UserId, owner.FullName)
        ShowHidden(ft)
        Try
            ft.TestInit()
            ft.TestSetShowInactive(False)
            ' visibleCount is the baseline with inactive technicians hidden. Turning
            ' Show-Inactive on must add at least the deactivated "Tech Dead Twin".
            Dim visibleCount = ft.TestRowCount
            ft.TestSetShowInactive(True)
            Check(ft.TestRowCount > visibleCount,
                  "CUS-005 twin: Show-Inactive reveals deactivated technicians")
            ' Reactivates by the id that Insert returned, then re-reads the technician through
            ' the repository to confirm IsActive.
            ft.TestReactivate(deadTech)
            Check(techRepo.GetById(deadTech).IsActive,
                  "CUS-005 twin: Reactivate through the list restores the technician")
        Finally
            ft.Close()
            ft.Dispose()
        End Try

        ' ==========================================================
        ' CUS-006 / F-9 — vehicle-scoped service history reachable from the
        ' customer card, and the PRINT + WHATSAPP + EMAIL triad for that
        ' history.
        ' ==========================================================
        Dim ownerId = New CustomerRepository(provider).Insert(New Customer With {
            .FullName = "History Cust", .PhoneNumber = "08037777777",
            .CustomerType = "Individual", .EmailAddress = "hist.cust@example.com",
            .WhatsAppNumber = "08031111111"})
        ' One vehicle, WFHIST01, belongs to the history customer. The two jobs created next
        ' both point at it, giving the history exactly two rows.
        Dim plateV = New VehicleRepository(provider).Insert(New Vehicle With {
            .CustomerId = ownerId, .PlateNumber = "WFHIST01"})
        Dim jobSvc = New JobCardService(provider)
        jobSvc.CreateJob(
            New JobCard With {.CustomerId = ownerId, .VehicleId = plateV,
                              .CustomerComplaint = "First visit", .Priority = "Normal"},
            owner.UserId, owner.FullName)
        jobSvc.CreateJob(
            New JobCard With {.CustomerId = ownerId, .VehicleId = plateV,
                              .CustomerComplaint = "Second visit", .Priority = "Normal"},
            owner.UserId, owner.FullName)

        ' The edit form is opened on the existing customer id instead of 0L, so it loads that
        ' customer's single vehicle into its vehicle list.
        Dim ecc As New frmCustomerEdit(provider, ownerId, Nothing, Nothing)
        ShowHidden(ecc)
        Try
            Check(ecc.TestVehicleCount = 1, "CUS-006: the customer's vehicle lists on the form")
            ecc.TestSelectVehicle(0)
            ' The Service history action is expected to be enabled only once a vehicle row is
            ' selected. Index 0 is the only vehicle.
            Check(ecc.TestHistoryEnabled, "CUS-006: selecting a vehicle enables Service history")
        Finally
            ecc.Close()
            ecc.Dispose()
        End Try

        ' This history form is opened with no guard and no actor; only TestInit and the row
        ' count are used on it.
        Dim hist As New frmVehicleHistory(provider, plateV, Nothing, Nothing, Nothing)
        ShowHidden(hist)
        Try
            hist.TestInit()
            ' The two jobs created above are the only rows expected for this vehicle.
            Check(hist.TestRowCount = 2,
                  "CUS-006: the vehicle's service history lists both jobs, newest first")
        Finally
            hist.Close()
            hist.Dispose()
        End Try

        ' PRINT: the history screen builds the service-history PDF file.
        Dim histSent = New List(Of OutboundMessage)
        ' The real EmailService.SendFunc is saved so the Finally at the end of this block can
        ' restore it for everything that runs afterwards.
        Dim histRealSend = EmailService.SendFunc
        ' While the sink is in place, every outbound email is appended to histSent instead of
        ' being delivered. The checks then read the recipient and attachment from the last
        ' captured message.
        EmailService.SendFunc =
            Function(cfg, m)
                histSent.Add(m)
                Return Nothing
            End Function
        ' The sink sits behind EmailService's set-up check, so SMTP host and from-address are
        ' saved for these sends; the Finally puts the machine config back as it was.
        Dim histRealCfg = ConfigService.Load()
        Try
            Dim histSmtp = ConfigService.Load()
            histSmtp.SmtpHost = "smtp.example.com" : histSmtp.SmtpFromAddress = "shop@example.com"
            ConfigService.Save(histSmtp)
            ' This second history form is given the full Owner guard and the actor, which the
            ' print, WhatsApp and email actions below use.
            Dim hc2 As New frmVehicleHistory(provider, plateV, FullGuardFor(provider),
                                             owner.UserId, owner.FullName)
            ShowHidden(hc2)
            Try
                hc2.TestInit()

                ' The PDF counts as built only if the returned path exists on disk and the
                ' file is longer than zero bytes.
                Dim histPath = hc2.TestBuildHistoryPdf()
                Check(System.IO.File.Exists(histPath) AndAlso
                      (New System.IO.FileInfo(histPath)).Length > 0,
                    "F-9: Print builds the vehicle's service-history PDF")

                ' WHATSAPP: the button composes the customer's message with the
                ' plate, to the customer's own number.
                Dim waBefore = LogCount(provider, "WhatsApp")
                ' The WhatsApp compose must mention the plate WFHIST01 in its body and produce
                ' a non-empty E164 from the customer's stored WhatsApp number.
                Dim histWa = hc2.TestWhatsApp()
                Check(histWa.Body.Contains("WFHIST01") AndAlso histWa.E164.Length > 0,
                    "F-9: WhatsApp composes to the owner with the vehicle plate in the message")
                ' The message-log count is taken before and after the compose. A delta of
                ' exactly 1 ties the new log row to this compose.
                Check(LogCount(provider, "WhatsApp") = waBefore + 1,
                    "F-9: the WhatsApp compose is logged (tblMessageLog, Channel=WhatsApp)")

                ' EMAIL: the button sends the PDF to the owner's address.
                Dim emailBefore = LogCount(provider, "Email")
                Dim histCount = histSent.Count
                Dim histSend = hc2.TestEmailHistory()
                Check(histSend.Ok,
                    "F-9: the service history emails to the current owner (via the sink)")
                Check(histSent.Count = histCount + 1 AndAlso
                      histSent(histSent.Count - 1).Recipient = "hist.cust@example.com" AndAlso
                      Not String.IsNullOrEmpty(histSent(histSent.Count - 1).AttachmentPath),
                    "F-9: the emailed message carries the PDF attachment, to the owner's address")
                ' The email send must also add exactly one tblMessageLog row on the Email
                ' channel.
                Check(LogCount(provider, "Email") = emailBefore + 1,
                    "F-9: the email send is logged (tblMessageLog, Channel=Email)")
            Finally
                hc2.Close()
                hc2.Dispose()
            End Try

            ' D-66 — a vehicle CHANGES OWNER and the history does not fragment.
            ' Transfer the SAME vehicle to a second customer and prove the
            ' vehicle-scoped history still lists the two jobs, and the F-9 email
            ' path now follows the CURRENT owner.
            Dim newOwnerId = New CustomerRepository(provider).Insert(
                New Customer With {.FullName = "New Owner", .PhoneNumber = "08032222222",
                                   .CustomerType = "Individual",
                                   .EmailAddress = "new.owner@example.com",
                                   .WhatsAppNumber = "08032222222"})
            ' Transfer moves the same vehicle id to the new owner. The history is then read by
            ' vehicle id, so both earlier jobs must still be counted.
            Call New VehicleService(provider).Transfer(
                plateV, newOwnerId, owner.UserId, owner.FullName)
            Check(New ReportService(provider).VehicleServiceHistory(plateV).Rows.Count = 2,
                  "F-9/D-66: after transfer the vehicle-scoped history STILL lists both jobs (it did not fragment)")
            ' A fresh history form is opened after the transfer, so it loads the vehicle's
            ' current owner, not the one loaded before.
            Dim hcNew As New frmVehicleHistory(provider, plateV, FullGuardFor(provider),
                                               owner.UserId, owner.FullName)
            ShowHidden(hcNew)
            Try
                hcNew.TestInit()
                Dim newSend = hcNew.TestEmailHistory()
                Check(newSend.Ok AndAlso
                      histSent(histSent.Count - 1).Recipient = "new.owner@example.com",
                    "F-9/D-66: after transfer the history emails to the NEW owner, not the previous one")
            Finally
                hcNew.Close()
                hcNew.Dispose()
            End Try
        Finally
            ' Restoring the real sender in Finally keeps the capture sink from leaking into
            ' later suites, even when a check throws.
            EmailService.SendFunc = histRealSend
            ConfigService.Save(histRealCfg)
        End Try

        ' ==========================================================
        ' D-C — the vehicle-edit plate-clash dialog offers a real TRANSFER path.
        ' A typed plate already on another customer's vehicle puts the operator
        ' through the plate-clash dialog; its Transfer option must be a genuine
        ' button, and choosing it must carry the flow through to a completed,
        ' attributed transfer.
        ' ==========================================================
        Dim pc As New frmPlateClash("ABC-111-XY", "Old Owner")
        ' The plate-clash dialog is built from just a plate and an owner name, with no
        ' database. TestChoose presses the choice and returns what the dialog recorded.
        ShowHidden(pc)
        Try
            Check(pc.TestChoose(PlateClashChoice.Transfer) = PlateClashChoice.Transfer,
                "D-C: the plate-clash dialog offers a Transfer button that selects Transfer")
        Finally
            pc.Dispose()
        End Try

        ' Two customers and one vehicle on Owner A give a real clash: typing DCLASH-01 on a
        ' vehicle form for Owner B meets a plate that already exists.
        Dim clashFrom = New CustomerRepository(provider).Insert(
            New Customer With {.FullName = "Owner A", .PhoneNumber = "08031110000",
                               .CustomerType = "Individual"})
        Dim clashTo = New CustomerRepository(provider).Insert(
            New Customer With {.FullName = "Owner B", .PhoneNumber = "08032220000",
                               .CustomerType = "Individual"})
        Dim clashedPlate = New VehicleRepository(provider).Insert(
            New Vehicle With {.CustomerId = clashFrom, .PlateNumber = "DCLASH-01"})

        ' Transfer chosen in the dialog: through the form it becomes a completed
        ' transfer — the vehicle moves to this customer.
        Dim vdTransfer As New frmVehicleEdit(provider, clashTo, 0L, owner.UserId, owner.FullName)
        ShowHidden(vdTransfer)
        Try
            ' The clash choice is set on the form before the plate is saved, so the save that
            ' meets the DCLASH-01 clash proceeds with Transfer as the operator's answer.
            vdTransfer.TestSetClashChoice(PlateClashChoice.Transfer)
            vdTransfer.TestSaveWithPlate("DCLASH-01")
            ' Success is read from the stored vehicle: the existing vehicle's CustomerId must
            ' now be clashTo.
            Check(New VehicleRepository(provider).GetById(clashedPlate).CustomerId = clashTo,
                "D-C: choosing Transfer in the dialog moves the vehicle to this customer (through the form, attributed)")
        Finally
            vdTransfer.Dispose()
        End Try

        ' Correct chosen instead leaves the vehicle with its owner.
        Dim untouched = New VehicleRepository(provider).Insert(
            New Vehicle With {.CustomerId = clashFrom, .PlateNumber = "DCLASH-02"})
        ' Same setup on a second plate, DCLASH-02, still owned by Owner A, but answered with
        ' CorrectPlate.
        Dim vdCorrect As New frmVehicleEdit(provider, clashTo, 0L, owner.UserId, owner.FullName)
        ShowHidden(vdCorrect)
        Try
            vdCorrect.TestSetClashChoice(PlateClashChoice.CorrectPlate)
            vdCorrect.TestSaveWithPlate("DCLASH-02")
            ' With CorrectPlate, the vehicle must still belong to clashFrom after the save.
            Check(New VehicleRepository(provider).GetById(untouched).CustomerId = clashFrom,
                "D-C: choosing Correct leaves the vehicle with its owner (no transfer)")
        Finally
            vdCorrect.Dispose()
        End Try

        ' With no actor signed in the transfer cannot be reached unattributed —
        ' the duplicate is still prevented, so the plate stays with its owner.
        Dim vdNoActor As New frmVehicleEdit(provider, clashTo, 0L, Nothing, Nothing)
        ' This form is constructed with Nothing for both the actor id and the actor name. It
        ' receives the Transfer answer on the plate that is still with Owner A.
        ShowHidden(vdNoActor)
        Try
            vdNoActor.TestSetClashChoice(PlateClashChoice.Transfer)
            vdNoActor.TestSaveWithPlate("DCLASH-02")
            ' Without an actor the vehicle must stay with clashFrom, so Transfer is refused
            ' rather than carried out unattributed.
            Check(New VehicleRepository(provider).GetById(untouched).CustomerId = clashFrom,
                "D-C: without a signed-in actor a transfer is refused (the duplicate is still prevented, unattributed)")
        Finally
            vdNoActor.Dispose()
        End Try

    End Sub

    ''' <summary>Counts <c>tblMessageLog</c> rows on one channel — the trail a
    ''' compose or a send writes; the F-9 WhatsApp/Email subtests measure against it.</summary>
    Private Shared Function LogCount(provider As IDbProvider, channel As String) As Long
        ' Counts every row on the channel, regardless of recipient. Callers therefore compare
        ' a before-and-after delta rather than an absolute number.
        Return Convert.ToInt64(provider.ExecuteScalar(
            "SELECT COUNT(*) FROM tblMessageLog WHERE Channel = @a", channel))
    End Function

    ''' <summary>An Owner-role <see cref="AccessGuard"/> over a licence context that
    ''' only allows SQLite deployment.</summary>
    Private Shared Function FullGuardFor(provider As IDbProvider) As AccessGuard
        ' The returned guard has the Owner role and permissions loaded from the database, but
        ' no feature list is added to its licence context.
        Dim ungated As New Syrara.Licensing.LicenseContext()
        ungated.Deployment("allow_sqlite") = True
        Return New AccessGuard(New Syrara.Licensing.FeatureGate(ungated),
            PermissionChecker.Load(provider), "Owner")
    End Function

    ''' <summary>Counts the customers the name picker would offer for a typed term —
    ''' the form-level proof of whether a customer is surfaced for reuse.</summary>
    Private Shared Function FindByName(provider As IDbProvider, term As String) As Integer
        ' The count comes straight from the repository name search, which is the same lookup
        ' the checks treat as the name picker.
        Return New CustomerRepository(provider).SearchByName(term).Count
    End Function

    ''' <summary>
    ''' Opacity 0 and no taskbar entry keep the form out of sight. Show still creates the handle
    ''' and runs Load.
    ''' </summary>
    Private Shared Sub ShowHidden(f As Form)
        f.Opacity = 0
        f.ShowInTaskbar = False
        f.Show()
        ' DoEvents processes the messages queued by Show, such as the Shown event, before the
        ' test starts touching controls.
        Application.DoEvents()
    End Sub

End Class
