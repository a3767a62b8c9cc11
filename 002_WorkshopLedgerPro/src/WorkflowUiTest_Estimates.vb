Imports System.IO
Imports Syrara.Licensing
Imports WorkshopLedgerPro.Licensing

''' <summary>
''' MP-7 ([P-REPORTS]) -- REAL FORM-BASED revenue-flow tests (E1..E6), driving the
''' actual frmEstimateEdit / frmEstimates / frmServiceCatalogueEdit / frmServiceCatalogue
''' path, as the owner actually experiences the estimate path (the operating rule
''' learned after the silent-defect review gap): type the labour and part, add a
''' sundries line with a price, display the total, APPROVE via WhatsApp, CONVERT to
''' invoice (the VAT state FROZEN from the estimate); SUPERSEDE the approved estimate
''' -- the revision is a NEW draft reopened editable (old stays as record), repricing
''' it approves; a Front Desk discount add is refused through the form and an Owner's
''' succeeds; VAT carries from estimate to invoice; the price-book CRUD through the
''' form including the estimate-picker effect; the estimates list shows this job's
''' estimate(s) AND reopens -- the route the owner lacked ([D-B], verified pre-edit).
''' All on the disposable test DB.
'''
''' Also [H-2] Section 3 / [H-C] / [D-80] / [F-H]: the ESTIMATE PRINT on frmEstimateEdit
''' -- a draft approval instrument prints CLEAN (validity + signature block; no state
''' stamp), approved prints clean, superseded reprints STAMPED; print is reachable and
''' BUILDS for a Draft, a Superseded, AND an Approved estimate (button surface mirrors
''' InvoicePrintButtonSurfaceTest); the estimate email via the SendFunc seam; and the
''' [F-H] subsequence: AFTER a supersede the still-open view carries the owner's print
''' to the SUPERSEDED ORIGINAL and its reprint shows the red diagonal watermark, while
''' a DRAFT and an APPROVED reprint render clean.
''' </summary>
Public NotInheritable Class WorkflowUiTest_Estimates
    Inherits TestSuiteBase

    ''' <summary>
    ''' The suite name the test harness reports this run under; the checks themselves are in
    ''' RunChecks.
    ''' </summary>
    Public Overrides ReadOnly Property Name As String
        Get
            Return "WorkflowUiEstimates"
        End Get
    End Property

    ''' <summary>
    ''' The sections run in a fixed order on one database, and later sections lean on earlier
    ''' state. EST-006 reopens the estimate EST-005 approved. The estimates list expects the
    ''' estimates built on the first job. The print sections run after the VAT profile has been
    ''' saved.
    ''' </summary>
    Protected Overrides Sub RunChecks(provider As IDbProvider)
        ' Migrations run first so every table and the seeded defaults exist before any
        ' repository, guard or form touches the database. The 14-day validity check in
        ' EstimatePrint_A11 expects such a default.
        Call New MigrationRunner(provider, Nothing).Run()

        Dim owner = New SecurityService(provider).CreateUser("wfestowner", "Pass-1234", "WF Est Owner", "Owner", False)
        ' Kept nullable because every form constructor and service call below takes the actor
        ' id as Long?.
        Dim ownerId As Long? = owner.UserId
        Dim ownerName As String = owner.FullName

        ' A priced catalogue labour row + an inventory part (the in-shop path).
        Call New ServiceCatalogueRepository(provider).Insert(
            New ServiceCatalogueItem With {.ServiceName = "Full service", .Category = "General", .StandardLabourPrice = 15000D})
        ' The inserted part id is what TestAddPart needs to pick this inventory row into an
        ' estimate.
        Dim partId As Long = New InventoryItemRepository(provider).Insert(
            New InventoryItem With {.ItemName = "Brake pad", .PartCondition = "New", .UnitOfMeasure = "each", .SellingPrice = 8000D})

        ' Both guards carry identical licence features and the same database permissions, and
        ' differ only in the role string. The discount checks therefore isolate the role
        ' alone.
        Dim ownerGuard = GuardFor(provider, "Owner")
        Dim frontDeskGuard = GuardFor(provider, "Front Desk")

        ' Each section seeds its own customer, vehicle and job so its estimates don't mix with
        ' another section's.
        Dim jobId As Long = SeedJob(provider, ownerId.Value, "WF Customer", "WFEST01A")

        ' ===== EST-001 / EST-004 / EST-005 — build, WhatsApp-approve, lock =====
        Dim editor As New frmEstimateEdit(provider, ownerGuard, jobId, ownerId, ownerName)
        ' The form must be shown before any Test hook is called, so its load logic has
        ' populated pickers and grids.
        ShowHidden(editor)
        Dim estimateId As Long
        Try
            ' Index 0 of the labour picker, then the seeded part by id, then a free line with
            ' quantity 1 and unit 500. These are the three line kinds, so the count below must
            ' be exactly 3.
            editor.TestAddLabour(0)
            editor.TestAddPart(partId)
            editor.TestAddFreeLine("Sundries", 1D, 500D)
            Check(editor.TestLineCount = 3, "EST-001: labour + inventory part + free line all added through the form")

            ' Build saves the typed lines as an estimate; a refused build leaves
            ' TestEstimateId at 0, as the Front Desk case relies on.
            editor.TestBuild()
            Check(editor.TestEstimateId > 0, "EST-001: the estimate builds from the job through the form")
            Check(editor.TestStatus = "Draft", "EST-001: the built estimate is a Draft")

            ' EST-004: a WhatsApp approval message is composed + logged (pure logging).
            Dim msg As String = editor.TestComposeWhatsApp()
            ' Ordinal StartsWith compares the exact prefix of the composed approval link, so
            ' the link must open with that prefix byte for byte.
            Check(msg.StartsWith("https://wa.me/234", StringComparison.Ordinal),
                  "EST-004: a WhatsApp approval message is composed to the customer (E.164)")
            ' The message log is shared by the whole run, so this asserts at least one row
            ' rather than an exact count.
            Check(MsgLogCount(provider) >= 1, "EST-004: the composed WhatsApp message is logged")

            ' EST-005: approving against with Approved-Via WhatsApp locks it.
            editor.TestSetApprover("Mrs Customer")
            editor.TestSetChannel("WhatsApp")
            ' Approval needs both an approver name and a channel set first; here the channel
            ' is WhatsApp, and the revision later uses Phone.
            editor.TestApprove()
            Check(editor.TestStatus = "Approved", "EST-005: approving with channel WhatsApp locks the estimate")

            ' Captured before the Finally disposes the editor, because the supersede section
            ' reopens this id.
            estimateId = editor.TestEstimateId
            ' The lock (not just the editor's IsApproved flag): the service refuses an add.
            Check(ThrowsAny(Sub() Call New EstimateService(provider).AddLine(estimateId,
                FreshOther(), ownerId, ownerName)), "EST-005: an approved estimate is locked against edits (service rejects a new line)")

            ' Convert through the form — the estimate frozen to an invoice.
            Dim invoiceId As Long = editor.TestConvertToInvoice()
            Check(invoiceId > 0, "BIL-001: the approved estimate converts to an invoice through the form")
        Finally
            ' Closing and disposing in Finally releases the hidden window even when a Test
            ' hook throws mid-section.
            editor.Close() : editor.Dispose()
        End Try

        ' ===== EST-006 — SUPERSEDE then re-approve (the reopen guarantee) =====
        Dim revisionId As Long = 0
        ' The trailing True makes the fifth argument an existing estimate id to reopen, where
        ' the editor above received a job id to build from.
        Dim reopen = New frmEstimateEdit(provider, ownerGuard, estimateId, ownerId, ownerName, True)
        ShowHidden(reopen)
        Try
            Check(reopen.TestStatus = "Approved", "EST-006: the approved estimate reopens")
            ' TestSupersedeBegin only opens the Revising state; nothing is written until
            ' TestBuild below.
            reopen.TestSupersedeBegin()
            Check(reopen.TestStatus = "Revising", "EST-006: Supersede opens an editable revision")
            ' Changing the first line's unit price to 19999 makes the revision's content
            ' differ from the approved original.
            reopen.TestSetFirstLineUnit(19999D)
            reopen.TestBuild()
            ' The revision id comes from its own hook because, as the later check shows,
            ' TestEstimateId keeps pointing at the original after the build.
            revisionId = reopen.TestLastRevisionId
            ' The revision must be a new row; reusing the approved id would mean the original
            ' was edited in place.
            Check(revisionId > 0 AndAlso revisionId <> estimateId, "EST-006: the revision is a NEW draft")
            Check(New EstimateService(provider).GetById(revisionId).ApprovalStatus = "Draft", "EST-006: the revision is a Draft")
            ' [F-H]: the still-open view after a supersede stays on the SUPERSEDED
            ' ORIGINAL (so an immediate reprint is stamped); the DB resolves the
            ' revision as the live version (the re-open check just above).
            Check(reopen.TestEstimateId = estimateId AndAlso reopen.TestStatus = "Superseded",
                  "EST-006/[F-H]: the still-open view stays on the SUPERSEDED original (so its reprint stamps)")
            ' The database, not just the form, must mark the original Superseded so the record
            ' of what was approved survives.
            Check(New EstimateService(provider).GetById(estimateId).ApprovalStatus = "Superseded", "EST-006: the old estimate becomes Superseded")
        Finally
            ' The revision id survives in revisionId after this form is disposed, and the next
            ' block reopens it.
            reopen.Close() : reopen.Dispose()
        End Try

        ' --- E6: the Draft revision approves on reopen ---
        Dim approveRevision = New frmEstimateEdit(provider, ownerGuard, revisionId, ownerId, ownerName, True)
        ShowHidden(approveRevision)
        Try
            ' The revision reopens as an ordinary Draft, so the normal approve path applies to
            ' it.
            Check(approveRevision.TestStatus = "Draft", "EST-006: the revision reopens as a Draft")
            approveRevision.TestSetApprover("Mrs Customer")
            approveRevision.TestSetChannel("Phone")
            approveRevision.TestApprove()
            Check(approveRevision.TestStatus = "Approved", "EST-006: the revision (v2) approves")
        Finally
            approveRevision.Close() : approveRevision.Dispose()
        End Try

        ' ===== EST-003 — the discount is the authority join =====
        ' Front Desk: the discount add is refused (inline Vetoed message).
        Dim fdEditor = New frmEstimateEdit(provider, frontDeskGuard, jobId, ownerId, ownerName)
        ShowHidden(fdEditor)
        Try
            fdEditor.TestAddLabour(0)
            ' A discount of 1000 is what triggers the permission check; the labour line alone
            ' would build.
            fdEditor.TestSetDiscount(1000D)
            fdEditor.TestBuild()
            ' A TestEstimateId of 0 proves no estimate row was saved at all, not that one was
            ' saved without the discount.
            Check(fdEditor.TestEstimateId = 0, "EST-003: a Front Desk user cannot apply a discount (build refused)")
            ' TestError carries the inline refusal text; an empty string would mean the build
            ' failed silently.
            Check(fdEditor.TestError.Length > 0, "EST-003: the discount refusal surfaces inline")
        Finally
            fdEditor.Close() : fdEditor.Dispose()
        End Try

        ' Owner: the discount applies.
        Dim ownerEditor = New frmEstimateEdit(provider, ownerGuard, jobId, ownerId, ownerName)
        ShowHidden(ownerEditor)
        Try
            ownerEditor.TestAddLabour(0)
            ownerEditor.TestSetDiscount(1000D)
            ownerEditor.TestBuild()
            Check(ownerEditor.TestEstimateId > 0, "EST-003: an Owner applies the discount and builds")
            ' Read back through the service, so the stored DiscountAmount must equal the typed
            ' 1000 exactly.
            Check(New EstimateService(provider).GetById(ownerEditor.TestEstimateId).DiscountAmount = 1000D,
                  "EST-003: the discount is recorded on the estimate")
        Finally
            ownerEditor.Close() : ownerEditor.Dispose()
        End Try

        ' ===== VAT — carried from estimate to invoice (RV-6) =====
        Dim pr As New WorkshopProfileRepository(provider)
        ' The profile is saved before the VAT editor is created, so that editor and its build
        ' see VAT enabled at 7.5.
        pr.Save(New WorkshopProfile With {.WorkshopName = "WF Shop", .VatEnabled = True, .VatRate = 7.5D})
        ' A fresh job keeps this estimate and its invoice apart from the discount and
        ' supersede estimates above.
        Dim vatJobId As Long = SeedJob(provider, ownerId.Value, "Vat Cust", "WFVAT01A")
        Dim vatEditor = New frmEstimateEdit(provider, ownerGuard, vatJobId, ownerId, ownerName)
        ShowHidden(vatEditor)
        Dim vatEstimateId As Long
        Try
            vatEditor.TestAddLabour(0)
            vatEditor.TestBuild()
            ' Captured inside Try because the approval and conversion below run after the form
            ' is disposed.
            vatEstimateId = vatEditor.TestEstimateId
            Check(New EstimateService(provider).GetById(vatEstimateId).VatAmount > 0D,
                  "EST-002: with the VAT toggle on, the estimate reflects VAT")
        Finally
            vatEditor.Close() : vatEditor.Dispose()
        End Try
        Dim echeck = New EstimateService(provider)
        ' Approval goes through the service directly; it comes before conversion, matching the
        ' order the form path used.
        echeck.Approve(vatEstimateId, "Customer", "WhatsApp", ownerId, ownerName)
        ' The estimate's VAT is read after approval, so the invoice is compared with the
        ' stored figure the conversion starts from.
        Dim estimateVat As Decimal = echeck.GetById(vatEstimateId).VatAmount
        Dim vatInvoiceId As Long = New InvoiceService(provider).CreateFromEstimate(vatEstimateId, ownerId, ownerName)
        Dim vatInvoice = New InvoiceRepository(provider).GetById(vatInvoiceId)
        ' Decimal equality is exact: the invoice must carry the estimate's VAT amount
        ' unchanged, not a recomputed value that could round differently.
        Check(vatInvoice.VatAmount > 0D AndAlso vatInvoice.VatAmount = estimateVat,
              "RV-6: estimate -> invoice carries the derived VAT (matches the estimate's â‚¦" & estimateVat.ToString("0.##") & ")")

        ' ===== EST-007 — the price-book CRUD through the form =====
        ' The price-book list's row count before the new entry exists, so the soft-delete
        ' check below can tell the new entry apart from the rows already listed.
        Dim catalogueBaseline As Integer = CatalogueRowCount(provider, ownerGuard, ownerId, ownerName)
        Dim entry = New frmServiceCatalogueEdit(provider, ownerGuard, ownerId, ownerName, 0L)
        ShowHidden(entry)
        Dim newCatId As Long
        Try
            entry.TestName = "Full engine overhaul"
            entry.TestCategory = "General Repair"
            ' The price is set as text, as a user would type it, so the form's own parsing of
            ' the string is exercised.
            entry.TestPrice = "45000"
            ' TestSave returns the new row's id, which the deactivate step needs to reopen the
            ' same entry.
            newCatId = entry.TestSave()
            Check(newCatId > 0, "EST-007: a price-book entry is created through the form")
        Finally
            entry.Close() : entry.Dispose()
        End Try
        ' ActiveNames reads the repository's active rows, so visibility here depends only on
        ' the Active flag the form saved.
        Check(ActiveNames(provider).Contains("Full engine overhaul"),
              "EST-007: a new active entry appears in the estimate labour picker immediately")

        Dim toggleOff = New frmServiceCatalogueEdit(provider, ownerGuard, ownerId, ownerName, newCatId)
        ShowHidden(toggleOff)
        Try
            ' Only the Active flag changes; the row itself stays, which the catalogue list
            ' count below depends on.
            toggleOff.TestActive = False
            toggleOff.TestSave()
        Finally
            toggleOff.Close() : toggleOff.Dispose()
        End Try
        Check(Not ActiveNames(provider).Contains("Full engine overhaul"),
              "EST-007: a deactivated entry vanishes from the estimate picker")

        Dim catalogueForm = New frmServiceCatalogue(provider, ownerGuard, ownerId, ownerName)
        ShowHidden(catalogueForm)
        Try
            ' TestInit runs the list form's load so TestRowCount reflects what the price-book
            ' grid shows.
            catalogueForm.TestInit()
            Check(catalogueForm.TestRowCount = catalogueBaseline + 1,
                  "EST-007: the deactivated entry is still listed in the price book (soft delete)")
        Finally
            catalogueForm.Close() : catalogueForm.Dispose()
        End Try

        ' ===== [D-B] — the estimates list: this job's estimates list AND reopen =====
        ' Same bug class as the invoice blank-screen / completed-job blank-screen:
        ' the list must be populated and its estimates must reopen. (Verified FIXED
        ' pre-edit -- this check is the standing no-regress guard for the build.)
        Dim listForm = New frmEstimates(provider, ownerGuard, ownerId, ownerName, jobId)
        ShowHidden(listForm)
        Try
            listForm.TestInit()
            Check(listForm.TestRowCount >= 1, "D-B: the job card's estimate list shows THIS job's estimate(s)")
            ' TestReopenFirst yields the reopened estimate's id, so a value above 0 shows the
            ' row led back to a saved estimate.
            Check(listForm.TestReopenFirst() > 0,
                  "D-B: a saved estimate reopens from the job-filtered list (the route the owner lacked)")
        Finally
            listForm.Close() : listForm.Dispose()
        End Try

        ' ===== [H-2] Section 3 / [D-80] — the estimate PRINT from frmEstimateEdit =====
        ' The owner repro material for [F-H] is asserted inside EstimatePrint_FH
        EstimatePrint_A11(provider, ownerGuard, ownerId, ownerName)
        ' ===== [F-H] — open-view print dispatch (subsequence after the supersede) =====
        EstimatePrint_FH(provider, ownerGuard, ownerId, ownerName)

        ' ===== [F-I] — the search bars fire on name, number, AND plate =====
        EstimatesSearch_FI(provider, ownerGuard, ownerId, ownerName)
    End Sub

    ''' <summary>[F-I] the estimates search fires on number, customer NAME, and
    ''' PLATE (chained through the vehicle) -- the documents' exact search
    ''' contract (InvoicesSearchTests.Invoices_SearchFiresOnNumberNameAndPlate)
    ''' extended with the plate term and estimate-side assertions.</summary>
    Private Sub EstimatesSearch_FI(provider As IDbProvider,
                                   ownerGuard As AccessGuard,
                                   actorId As Long?,
                                   actorName As String)
        ' A distinctive customer name and plate let each search term below match only this
        ' estimate.
        Dim jobId As Long = SeedJob(provider, actorId.Value, "Ada Searchable", "FISRCH99")
        Dim est = New EstimateService(provider)
        ' Built through the service, not the form, since only the search is under test. The
        ' trailing Nothing is passed as the form path would not.
        Dim estId As Long = est.BuildFromJob(New Estimate With {.JobCardId = jobId},
            New List(Of EstimateLine) From {New EstimateLine With {.LineType = "Labour",
            .Description = "Svc", .Quantity = 1D, .UnitPrice = 5000D}}, actorId, actorName, Nothing)
        ' The estimate number is generated on save, so it is read back before being used as a
        ' search term.
        Dim estNumber As String = est.GetById(estId).EstimateNumber
        est.Approve(estId, "Customer", "WhatsApp", actorId, actorName)

        ' With 0L as the job filter the list is not limited to one job, so the search runs
        ' over every estimate in the database.
        Dim listForm = New frmEstimates(provider, ownerGuard, actorId, actorName, 0L)
        ShowHidden(listForm)
        Try
            listForm.TestInit()
            listForm.TestSearch(estNumber)
            Check(listForm.TestShownNumbers.Contains(estNumber), "F-I: a NUMBER term finds the estimate")
            listForm.TestSearch("Ada Searchable")
            Check(listForm.TestShownNumbers.Contains(estNumber), "F-I: a customer NAME term finds the estimate")
            ' The plate lives on the vehicle, not the estimate, so this term matches only if
            ' the search follows estimate to job to vehicle.
            listForm.TestSearch("FISRCH99")
            Check(listForm.TestShownNumbers.Contains(estNumber), "F-I: a PLATE term finds the estimate via its vehicle")
            ' The same name in lower case must still match, so the filter compares without
            ' case.
            listForm.TestSearch("ada searchable")
            Check(listForm.TestShownNumbers.Contains(estNumber), "F-I: the search is case-insensitive (contains)")
            listForm.TestSearch("Nobody Whatsoever ZZZ")
            ' An empty shown-number list proves the filter removes rows rather than only
            ' highlighting matches.
            Check(listForm.TestShownNumbers.Count = 0, "F-I: a non-matching term filters the list to nothing")
            ' An empty term must bring back the full list, including the estimate hidden by
            ' the non-matching search.
            listForm.TestSearch("")
            Check(listForm.TestShownNumbers.Contains(estNumber), "F-I: clearing the box restores the full list")
        Finally
            listForm.Close() : listForm.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' [F-H] the subsequence the owner ran (the operating rule: verife sub-flows,
    ''' not just each step in isolation). The flow that bit: the still-open estimate
    ''' view AFTER a supersede represents the SUPERSEDED ORIGINAL (so a reprint is
    ''' stamped -- EstimatePrint_A11 below pins the 4 pure-service states, including
    ''' the DB-resolved superseded stamp); and an immediate print-to-PDF must write a
    ''' FRESH, complete file (never reuse a prior print's snapshot -- the
    ''' deterministic -2 siblings of [D-80]) BEFORE it is opened in the
    ''' viewer. A freshly-approved sibling is built here to carry the owner's two
    ''' PDFs (print-to-PDF + later reprint-from-post).
    ''' </summary>
    Private Sub EstimatePrint_FH(provider As IDbProvider,
                                 ownerGuard As AccessGuard,
                                 actorId As Long?,
                                 actorName As String)
        ' The F-H sequence gets its own job, so its supersede does not disturb the estimates
        ' A11 printed.
        Dim jobId As Long = SeedJob(provider, actorId.Value, "F-H Cust", "WFFH01A")
        Dim svc = New EstimateService(provider)

        ' The owner repro material: one approved single-labour estimate.
        Dim estId As Long = svc.BuildFromJob(New Estimate With {.JobCardId = jobId},
            New List(Of EstimateLine) From {New EstimateLine With {.LineType = "Labour",
            .Description = "Brakes", .Quantity = 1D, .UnitPrice = 15000D}}, actorId, actorName, Nothing)
        ' Approving first makes the open view start as Approved, the state Supersede is
        ' offered from.
        svc.Approve(estId, "Mrs Buyer", "WhatsApp", actorId, actorName)

        ' Open the estimate, SUPERSEDE it from the still-open view, then print from
        ' that exact view -- the owner's flow: print-to-PDF, reopen, print-to-PDF.
        Dim open = New frmEstimateEdit(provider, ownerGuard, estId, actorId, actorName, True)
        ShowHidden(open)
        Try
            ' HasRedWatermark renders the document and looks for the red stamp, so this checks
            ' the rendered page, not a model field.
            Check(Not PdfInspect.HasRedWatermark(New EstimateDocument(open.TestBuildCurrentModel())),
                  "F-H: the approved estimate renders clean from the open view before supersede")
            open.TestSupersedeBegin()
            ' Moving the unit from 15000 to 16000 gives the revision different content before
            ' the build commits it.
            open.TestSetFirstLineUnit(16000D)
            open.TestBuild()
            ' After the build the open view keeps the original id and shows it as Superseded,
            ' so the prints below come from the superseded estimate.
            Check(open.TestEstimateId = estId AndAlso open.TestStatus = "Superseded",
                  "F-H: after supersede the still-open view represents the SUPERSEDED original (not the clean revision)")
            Check(PdfInspect.HasRedWatermark(New EstimateDocument(open.TestBuildCurrentModel())),
                  "F-H: reprint from the still-open view AFTER supersede carries the SUPERSEDED watermark (the owner repro)")

            ' Print-to-PDF my dispatch (the button path), TWICE in the same second:
            ' both files exist and are complete, and the second is a fresh sibling.
            Dim firstPath = open.TestPrintCurrent()
            Dim secondPath = open.TestPrintCurrent()
            ' Distinct paths show the second print wrote its own file rather than returning
            ' the first print's path.
            Check(firstPath <> secondPath,
                  "F-H: each print dispatch writes a FRESH file (no reuse of a prior print's PDF snapshot)")
            Check(File.Exists(firstPath) AndAlso File.Exists(secondPath),
                  "F-H: both dispatched PDFs exist on disk")
            ' The second file name must contain -2, the suffix the print path adds when the
            ' first name is already taken.
            Check(Path.GetFileName(secondPath).Contains("-2"),
                  "F-H [D-80]: the same-second reprint takes the deterministic '-2' sibling (was " & Path.GetFileName(secondPath) & ")")
            ' A non-empty first file shows the second dispatch did not truncate or overwrite
            ' it.
            Check(New FileInfo(firstPath).Length > 0L,
                  "F-H [D-80]: the FIRST print still has content -- the reprint did not overwrite it")
        Finally
            open.Close() : open.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' [H-2] Section 3 (A-11/D-80/F-H) + the parked gap: the ESTIMATE PRINT on
    ''' frmEstimateEdit, as the owner walks it through the silent-defect review --
    ''' a DRAFT (the approval instrument) prints CLEAN with a validity line and a
    ''' customer-named signature block, never a "DRAFT" stamp; the APPROVED estimate
    ''' prints clean; the SUPERSEDED estimate reprints STAMPED (resolved from the DB
    ''' at print time, so dispatching a stale instance is not possible); the validity
    ''' line reads the workshop SETTING live; Print is reachable and builds for a
    ''' Draft, a Superseded, AND an Approved estimate; and the estimate email (offered
    ''' when the customer has an address, carrying the built PDF, logged) is asserted
    ''' through the existing EmailService.SendFunc seam.
    ''' </summary>
    Private Sub EstimatePrint_A11(provider As IDbProvider,
                                  ownerGuard As AccessGuard,
                                  actorId As Long?,
                                  actorName As String)
        ' This job's customer gets an email address so the email offer at the end has a
        ' recipient.
        Dim jobId As Long = SeedJob(provider, actorId.Value, "Print Cust", "WFPRN01A")
        ' Parameters @a and @b take the address and job id in order. The subquery finds the
        ' job's customer, so no customer id is needed here.
        provider.ExecuteNonQuery("UPDATE tblCustomers SET EmailAddress = @a WHERE CustomerId = " &
            "(SELECT CustomerId FROM tblJobCards WHERE JobCardId = @b)", "print@example.com", jobId)
        Dim print = New BillingPrintService(provider)
        Dim svc = New EstimateService(provider)

        ' --- pure-service lifecycle cases (the renderer's rules, through the
        '     service that owns the rule) ---

        ' A DRAFT estimate prints clean: no state stamp, a validity line, and a
        ' signature block with the customer name.
        Dim draftId As Long = svc.BuildFromJob(New Estimate With {.JobCardId = jobId},
            New List(Of EstimateLine) From {New EstimateLine With {.LineType = "Labour",
            .Description = "Diagnostics", .Quantity = 1D, .UnitPrice = 12000D}}, actorId, actorName, Nothing)
        ' BuildEstimateModel reads state from the database each call, so models built after
        ' later status changes reflect them.
        Dim draftModel = print.BuildEstimateModel(draftId)
        Check(String.IsNullOrEmpty(draftModel.StateStamp),
              "A-11: a DRAFT estimate prints CLEAN (no SUPERSEDED stamp) -- it is the approval instrument")
        Check(String.IsNullOrEmpty(draftModel.ApprovalText), "A-11: a draft shows no approval line")
        Check(draftModel.CustomerName.Length > 0,
              "A-11: the signature/approval block carries the customer name (on EVERY estimate)")
        ' An exact string match: both the wording and the day count come from the model, here
        ' 14.
        Check(draftModel.ValidityText = "Valid for 14 days",
              "A-11: the validity line reads the seeded default (14 days)")

        ' ...and the draft renders to a real A4 PDF carrying all three blocks.
        Dim draftPdf As String = Path.Combine(Path.GetTempPath(),
                                              "wlp-est-draft-" & draftId & ".pdf")
        print.GenerateEstimatePdf(draftId, draftPdf)
        Check(File.Exists(draftPdf) AndAlso New FileInfo(draftPdf).Length > 0L,
              "A-11: the draft estimate renders to a non-empty A4 PDF (signature block + validity)")

        ' An approved estimate prints clean with the approval line (by + when).
        svc.Approve(draftId, "Mrs Buyer", "WhatsApp", actorId, actorName)
        Dim approvedModel = print.BuildEstimateModel(draftId)
        Check(String.IsNullOrEmpty(approvedModel.StateStamp),
              "A-11: an APPROVED estimate prints clean (no stamp)")
        ' Ordinal IndexOf requires both the approver phrase and the " on " before the date, so
        ' an approval line without its date fails.
        Check(approvedModel.ApprovalText.IndexOf("Approved by Mrs Buyer", StringComparison.Ordinal) >= 0 AndAlso
              approvedModel.ApprovalText.IndexOf(" on ", StringComparison.Ordinal) >= 0,
              "A-11: an approved estimate shows the approval line WITH the approval date")

        ' A superseded estimate reprints under the SUPERSEDED stamp -- resolved
        ' FROM THE DB at print time (the repository decides which instance is
        ' live, so a stale view dispatching a superseded id stamps too).
        Dim revisionId As Long = svc.Supersede(draftId,
            New List(Of EstimateLine) From {New EstimateLine With {.LineType = "Labour",
            .Description = "Diagnostics", .Quantity = 1D, .UnitPrice = 13000D}}, actorId, actorName)
        ' Rebuilt from draftId after the supersede, so the stamp is resolved from the
        ' database, not from a model kept in memory.
        Check(print.BuildEstimateModel(draftId).StateStamp = "SUPERSEDED",
              "A-11: a SUPERSEDED estimate reprints under the SUPERSEDED stamp (DB-resolved at print time, never silent)")
        ' [F-H]: ...and the stamp actually RENDERS -- the red diagonal watermark
        ' in the rasterised A4 page, not just a "SUPERSEDED" string in the model.
        Check(PdfInspect.HasRedWatermark(New EstimateDocument(print.BuildEstimateModel(draftId))),
              "F-H: a SUPERSEDED estimate RENDERS the SUPERSEDED watermark (rasterised page, not just the model)")
        ' The clean archival retained for sibling estimates ([F-H] EstimatePrint_FH).
        Check(Not PdfInspect.HasRedWatermark(New EstimateDocument(draftModel)),
              "F-H: a DRAFT estimate renders CLEAN (no watermark in the rasterised page)")
        Check(Not PdfInspect.HasRedWatermark(New EstimateDocument(approvedModel)),
              "F-H: an APPROVED estimate renders CLEAN (no watermark)")

        ' The validity line reads the workshop SETTING, live (a thing you set
        ' once is a setting; never a constant).
        Dim profileRepo = New WorkshopProfileRepository(provider)
        ' Falls back to a new profile when none is stored, so the save below always has an
        ' object to write.
        Dim profile As WorkshopProfile = If(profileRepo.GetProfile(), New WorkshopProfile())
        ' A value of 21 must appear in the very next model; the check fails if validity came
        ' from a constant.
        profile.EstimateValidityDays = 21
        profileRepo.Save(profile)
        Check(print.BuildEstimateModel(draftId).ValidityText = "Valid for 21 days",
              "A-11: the validity line reads the WORKSHOP SETTING (changed to 21), not a constant")
        ' The profile is re-read from the repository so the second change is applied to the
        ' row just saved.
        profile = profileRepo.GetProfile()
        profile.EstimateValidityDays = 30
        profileRepo.Save(profile)
        ' A second change to 30 shows each print reads the setting again; a value cached after
        ' the first read would still say 21.
        Check(print.BuildEstimateModel(draftId).ValidityText = "Valid for 30 days",
              "A-11: a settings change is LIVE-resolved on the next print (no restart) -- the [F-A] class rule")

        ' --- the UI surface (the InvoicePrintButtonSurfaceTest pattern: Print is
        '     reachable and BUILDS for a Draft, a Superseded, and an Approved one) ---
        Check(PrintVisibleAndBuilds(provider, ownerGuard, revisionId, actorId, actorName),
              "A-11: Print is reachable and builds for a DRAFT estimate")
        Check(PrintVisibleAndBuilds(provider, ownerGuard, draftId, actorId, actorName),
              "A-11: Print is reachable and builds for a SUPERSEDED estimate")
        svc.Approve(revisionId, "Mrs Buyer", "Phone", actorId, actorName)
        Check(PrintVisibleAndBuilds(provider, ownerGuard, revisionId, actorId, actorName),
              "A-11: Print is reachable and builds for an APPROVED estimate")

        ' --- the parked gap, class (ii): email-WhatsApp parity, through the
        '     EmailService.SendFunc seam (OQ-M-tests-1's "stub a send, assert it
        '     enqueued, it does not really send") ---
        Dim sent As New List(Of OutboundMessage)
        ' The shared send function is saved so the Finally can put it back. Without that,
        ' later suites would keep recording instead of sending.
        Dim priorFunc As Func(Of AppConfig, OutboundMessage, String) = EmailService.SendFunc
        ' The replacement records each message and returns Nothing; the r.Ok check below
        ' expects that return to count as success.
        EmailService.SendFunc = Function(cfg As AppConfig, msg As OutboundMessage) As String
                                    sent.Add(msg) : Return Nothing
                                End Function
        ' Loaded before any change, so the Finally restores the stored configuration as it
        ' was.
        Dim priorCfg = ConfigService.Load()
        Try
            ' SMTP configured and the customer has an email on file, so the
            ' email offer must fire for this estimate.
            Dim cfg = ConfigService.Load()
            ' Host and from address are both set so email sending counts as configured for the
            ' offer below.
            cfg.SmtpHost = "smtp.example.com" : cfg.SmtpFromAddress = "shop@example.com"
            ConfigService.Save(cfg)
            ' A baseline taken after everything above has logged, so exactly one new row is
            ' expected from the email send.
            Dim logBefore As Integer = MsgLogCount(provider)

            ' The revision opens in read mode; by now it is the approved estimate with a
            ' customer email on file.
            Dim emailForm = New frmEstimateEdit(provider, ownerGuard, revisionId, actorId, actorName, True)
            ShowHidden(emailForm)
            Try
                ' Class (ii): the email step fires only after the PDF build completes,
                ' and offers ONLY when the contact yields a valid address.
                Check(emailForm.TestOffersEmail,
                      "A-11: the post-build email offer fires (the customer has an email on file)")
                ' TestEmailEstimate builds the PDF and sends through the replaced function, so
                ' nothing leaves the machine.
                Dim r = emailForm.TestEmailEstimate()
                Check(r.Ok, "A-11: the estimate emails through the existing send surface (system composes, human sends)")
            Finally
                emailForm.Close() : emailForm.Dispose()
            End Try

            ' The composed message carries the BUILT PDF as its attachment and is
            ' prefilled to the customer's address.
            Check(sent.Count = 1 AndAlso Not String.IsNullOrEmpty(sent(0).AttachmentPath) AndAlso
                  File.Exists(sent(0).AttachmentPath),
                  "A-11: the emailed estimate carries the BUILT PDF (email prompt fires only after the PDF build completes)")
            ' The recipient must equal the address written into the customer row at the top of
            ' this method.
            Check(sent.Count > 0 AndAlso sent(0).Recipient = "print@example.com",
                  "A-11: the estimate email is prefilled to the customer's address")
            ' The normal success path lands in the log ("Channel logged").
            Check(MsgLogCount(provider) = logBefore + 1,
                  "A-11: the estimate send lands in the message log (Channel logged)")
        Finally
            ' Both the send function and the configuration are restored even when a check or
            ' hook above throws.
            EmailService.SendFunc = priorFunc : ConfigService.Save(priorCfg)
        End Try
    End Sub

    ''' <summary>Open the estimate editor in printable read mode, assert Print is
    ''' visible, and drive the exact button path -- print-to-PDF -- which opens
    ''' the rendered file through the default handler. True when it builds.</summary>
    Private Shared Function PrintVisibleAndBuilds(provider As IDbProvider,
                                                  guard As AccessGuard,
                                                  estimateId As Long,
                                                  actorId As Long?,
                                                  actorName As String) As Boolean
        ' The True flag opens the estimate by id in read mode, where Print is offered.
        Dim editor = New frmEstimateEdit(provider, guard, estimateId, actorId, actorName, True)
        ShowHidden(editor)
        Try
            ' Returns False without printing when the button is hidden, so a missing button
            ' and a failed build give the same False.
            If Not editor.TestPrintVisible Then Return False
            Dim printed = editor.TestPrintToReports()
            ' A path is not enough; the file must exist on disk for the print to count as
            ' built.
            Return Not String.IsNullOrEmpty(printed) AndAlso File.Exists(printed)
        Finally
            editor.Close() : editor.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Collects the service names the repository reports as active; deactivated rows never
    ''' appear.
    ''' </summary>
    Private Shared Function ActiveNames(provider As IDbProvider) As List(Of String)
        Dim names As New List(Of String)
        For Each item In New ServiceCatalogueRepository(provider).GetActive()
            names.Add(item.ServiceName)
        Next
        Return names
    End Function

    ''' <summary>Force-show a form hidden (a transparent, untaskbarred window --
    ''' some headless hosts refuse to raise an invisible window) so its OnLoad runs
    ''' and its controls render, exactly as real usage does.</summary>
    Private Shared Sub ShowHidden(f As Form)
        ' Opacity 0 and no taskbar entry keep the window invisible while Show still raises it
        ' and fires its load.
        f.Opacity = 0
        f.ShowInTaskbar = False
        f.Show()
        ' DoEvents pumps queued messages so load handlers and layout finish before the caller
        ' uses the form.
        Application.DoEvents()
    End Sub

    Private Shared Function GuardFor(provider As IDbProvider, role As String) As AccessGuard
        ' Every guard gets the same feature set and the same deployment flag, so only the role
        ' passed in differs between guards.
        Dim lic As New LicenseContext()
        lic.Features.Add("EXPENSES_TRACKING")
        lic.Features.Add("REPORTS_FINANCIAL")
        lic.Features.Add("STOCK_ISSUE_TO_JOB")
        lic.Features.Add("JOB_COSTING_WIP")
        lic.Deployment("allow_sqlite") = True
        ' PermissionChecker.Load reads role permissions from the database, which is why the
        ' guards are built after the migrations.
        Return New AccessGuard(New FeatureGate(lic), PermissionChecker.Load(provider), role)
    End Function

    Private Shared Function CatalogueRowCount(provider As IDbProvider, guard As AccessGuard,
                                              actorId As Long?, actorName As String) As Integer
        Dim listForm = New frmServiceCatalogue(provider, guard, actorId, actorName)
        ShowHidden(listForm)
        Try
            listForm.TestInit()
            Return listForm.TestRowCount
        Finally
            listForm.Close() : listForm.Dispose()
        End Try
    End Function

    Private Shared Function MsgLogCount(provider As IDbProvider) As Integer
        ' ExecuteScalar returns an Object, so the count is converted; the whole message log is
        ' counted, across every section.
        Return Convert.ToInt32(provider.ExecuteScalar("SELECT COUNT(*) FROM tblMessageLog"))
    End Function

    Private Shared Function FreshOther() As EstimateLine
        ' An ordinary one-unit line at 5000, used only to prove an approved estimate refuses
        ' any new line.
        Return New EstimateLine With {.LineType = "Other", .Description = "Sneaky", .Quantity = 1D, .UnitPrice = 5000D}
    End Function

    Private Shared Function SeedJob(provider As IDbProvider, actorId As Long,
                                    ownerName As String, plate As String) As Long
        ' The ownerName parameter becomes the customer's full name, which the search section
        ' relies on when it searches by name.
        Dim custId As Long = New CustomerRepository(provider).Insert(
            New Customer With {.FullName = ownerName, .PhoneNumber = "08030000000", .CustomerType = "Individual"})
        ' The plate is stored on the vehicle; the plate search reaches the estimate through
        ' this vehicle and the job.
        Dim vehId As Long = New VehicleRepository(provider).Insert(
            New Vehicle With {.CustomerId = custId, .PlateNumber = plate})
        ' The job is created by the given actor under the Front Desk role, and the new job
        ' card id is returned.
        Return New JobCardService(provider).CreateJob(
            New JobCard With {.CustomerId = custId, .VehicleId = vehId,
                              .CustomerComplaint = "Estimate", .Priority = "Normal"}, actorId, "Front Desk")
    End Function

    Private Shared Function ThrowsAny(action As Action) As Boolean
        Try
            ' Any exception from the action counts as True; no exception means the action was
            ' allowed, giving False.
            action()
            Return False
        Catch ex As Exception
            Return True
        End Try
    End Function

End Class
