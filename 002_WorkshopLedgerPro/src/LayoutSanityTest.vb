Option Strict On
Option Explicit On

Imports System.IO
Imports System.Windows.Forms
Imports System.Drawing
Imports Syrara.Licensing
Imports WorkshopLedgerPro.Licensing

''' <summary>
''' Layout gate. Builds every user-reachable window: the menu forms, the edit and sub-flow
''' forms, and the forms that are only launched from a handler. Each form is shown off-screen
''' and its controls are examined at 100% and at 125%: leaf controls must not overlap, labels,
''' button captions and grid headers must not clip, buttons must sit inside the client area,
''' docked controls must not overlap, and a resizable form must carry a MinimumSize.
''' </summary>
Public NotInheritable Class LayoutSanityTest
    Inherits TestSuiteBase

    Public Overrides ReadOnly Property Name As String
        Get
            Return "LayoutSanity"
        End Get
    End Property

    ' A form passes when it builds at both scales below and none of the checks fails. An
    ' exception while building or an overlapping leaf pair is a failure; fixing the LAYOUT
    ' is what makes a check pass.

    Private Structure FormCase
        Public Label As String
        Public Factory As System.Func(Of Form)
    End Structure

    Protected Overrides Sub RunChecks(provider As IDbProvider)
        ' ---- Seed a consistent workshop fixture so the real forms enumerate and have data
        '      (estimate Draft, Approved and Superseded lines, a stock-issued job part).
        Call New MigrationRunner(provider, Nothing).Run()
        ' Every seeded row and every service call below depends on the tables that the migration
        ' run above creates. The SecurityService is kept in a variable because frmChangePassword
        ' and frmLogin are later built directly on it.
        Dim security As New SecurityService(provider)
        ' This owner is the only user created. Its id and full name are passed as the acting user
        ' to every service call and to most form constructors. The role string "Owner" matches the
        ' role that FullGuard passes to AccessGuard.
        Dim owner As AppUser = security.CreateUser("layoutowner", "Pass-1234", "Layout Owner", "Owner", False)
        ' This is held as Long? because the service calls and form constructors below take the
        ' acting user's id in that nullable shape.
        Dim ownerId As Long? = owner.UserId
        Dim ownerName As String = owner.FullName
        ' FullGuard calls PermissionChecker.Load on the provider, so it has to run after the
        ' migration. The same guard instance is shared by every form that takes one.
        Dim guard As WorkshopLedgerPro.Licensing.AccessGuard = FullGuard(provider)

        ' ---- A complete workshop graph, created the way the app creates it, so every
        '      seeded form has a LIVE row to open.
        Dim supplierId As Long = New SupplierRepository(provider).Insert(New Supplier With {
            .SupplierName = "Layout Supplier", .Market = "Ladipo"})
        ' This one stock item is used twice. It is received into stock with 5 units, and then 2
        ' units are issued to the return job. The part-return and item-edit cases open it.
        Dim partId As Long = New InventoryItemRepository(provider).Insert(New InventoryItem With {
            .ItemName = "Layout Item", .PartCondition = "New", .UnitOfMeasure = "each",
            .SellingPrice = 1000D})
        ' A single customer owns the vehicle and every job, invoice and payment seeded below. The
        ' edit, picker and invoice-from-job cases open this id.
        Dim customerId As Long = New CustomerRepository(provider).Insert(New Customer With {
            .FullName = "Layout Cust", .PhoneNumber = "08030000000", .CustomerType = "Individual"})
        ' Every job card below is created against this vehicle. frmPlateClash is later given the
        ' same plate text and customer name.
        Dim vehicleId As Long = New VehicleRepository(provider).Insert(
            New Vehicle With {.CustomerId = customerId, .PlateNumber = "LAY-001-AA"})
        ' This job is used by the new-estimate, stock-issue, job-parts and segment cases, and by
        ' the "from job" invoice view. No invoice is created against this job; the invoices below
        ' are built on separate jobs.
        Dim jobId As Long = New JobCardService(provider).CreateJob(New JobCard With {
            .CustomerId = customerId, .VehicleId = vehicleId,
            .CustomerComplaint = "Layout", .Priority = "Normal"}, ownerId, ownerName)
        ' This job exists only so that CreateFromJob has a job to bill. That keeps jobId free of
        ' an invoice.
        Dim invJobId As Long = New JobCardService(provider).CreateJob(New JobCard With {
            .CustomerId = customerId, .VehicleId = vehicleId,
            .CustomerComplaint = "Layout2", .Priority = "Normal"}, ownerId, ownerName)
        ' The invoice has one Labour line of 1 × 5000 with zero discount and zero VAT. The view
        ' case and both frmPayments cases open it, and nothing is paid against it.
        Dim invId As Long = New InvoiceService(provider).CreateFromJob(
            New Invoice With {.JobCardId = New Long?(invJobId),
                        .CustomerId = customerId, .DiscountAmount = 0D, .VatAmount = 0D},
            New List(Of InvoiceLine) From {
                New InvoiceLine With {.LineType = "Labour", .Description = "Layout",
                                        .Quantity = 1D, .UnitPrice = 5000D}},
            ownerId, ownerName)
        ' A Paid invoice, so the invoice view is also built for an invoice that has a payment.
        Dim paidJobId As Long = New JobCardService(provider).CreateJob(New JobCard With {
            .CustomerId = customerId, .VehicleId = vehicleId,
            .CustomerComplaint = "LayoutPaid", .Priority = "Normal"}, ownerId, ownerName)
        ' This is built the same way as the invoice above, on its own job. The payment below then
        ' has an invoice to settle.
        Dim paidInvId As Long = New InvoiceService(provider).CreateFromJob(
            New Invoice With {.JobCardId = New Long?(paidJobId),
                        .CustomerId = customerId, .DiscountAmount = 0D, .VatAmount = 0D},
            New List(Of InvoiceLine) From {
                New InvoiceLine With {.LineType = "Labour", .Description = "LayoutPaid",
                                        .Quantity = 1D, .UnitPrice = 5000D}},
            ownerId, ownerName)
        ' The amount of 5000 equals the only line (1 × 5000) with no discount or VAT, so the
        ' payment covers the whole invoice total. ReferenceNumber is given as an empty string
        ' rather than left unset.
        Call New PaymentService(provider).TakePayment(
            New Payment With {.InvoiceId = paidInvId, .CustomerId = customerId,
                              .Amount = 5000D, .PaymentMethod = "Cash", .ReferenceNumber = ""},
            ownerId, ownerName)
        ' A technician and a catalogue item with a standard labour price, for their edit forms.
        Dim technicianId As Long = New TechnicianRepository(provider).Insert(
            New Technician With {.TechnicianCode = "LAY-T1", .FullName = "Layout Tech",
                                 .PhoneNumber = "08030000001", .IsActive = True})
        ' The catalogue item has a standard labour price of 5000 and is active. The
        ' frmServiceCatalogueEdit edit case opens it.
        Dim catalogueItemId As Long = New ServiceCatalogueRepository(provider).Insert(
            New ServiceCatalogueItem With {.ServiceName = "Layout Service",
                                           .StandardLabourPrice = 5000D, .IsActive = True})
        ' Each estimate gets its own job card: approved here, then draft and superseded below. The
        ' three estimate-view cases therefore open independent rows.
        Dim estJobId As Long = New JobCardService(provider).CreateJob(New JobCard With {
            .CustomerId = customerId, .VehicleId = vehicleId,
            .CustomerComplaint = "LayoutEst", .Priority = "Normal"}, ownerId, ownerName)
        ' One EstimateService instance builds, approves and supersedes all three seeded estimates.
        Dim estSvc As New EstimateService(provider)
        ' Approved estimate.
        Dim estApprovedId As Long = estSvc.BuildFromJob(
            New Estimate With {.JobCardId = estJobId},
            New List(Of EstimateLine) From {
                New EstimateLine With {.LineType = "Labour", .Description = "Est labour",
                                        .Quantity = 1D, .UnitPrice = 5000D}},
            ownerId, ownerName, Nothing)
        ' This estimate is approved straight after it is built and never changed again. That makes
        ' it the approved specimen for the estimate view.
        estSvc.Approve(estApprovedId, "Customer", "WhatsApp", ownerId, ownerName)
        ' Draft estimate (never approved or superseded).
        Dim estDraftJobId As Long = New JobCardService(provider).CreateJob(New JobCard With {
            .CustomerId = customerId, .VehicleId = vehicleId,
            .CustomerComplaint = "LayoutEstDraft", .Priority = "Normal"}, ownerId, ownerName)
        ' This one is built and then left alone, so it stays in the state BuildFromJob leaves it
        ' in. The draft view case opens it.
        Dim estDraftId As Long = estSvc.BuildFromJob(
            New Estimate With {.JobCardId = estDraftJobId},
            New List(Of EstimateLine) From {
                New EstimateLine With {.LineType = "Labour", .Description = "Draft est",
                                        .Quantity = 1D, .UnitPrice = 4000D}},
            ownerId, ownerName, Nothing)
        ' Approved then superseded estimate.
        Dim estSupJobId As Long = New JobCardService(provider).CreateJob(New JobCard With {
            .CustomerId = customerId, .VehicleId = vehicleId,
            .CustomerComplaint = "LayoutEstSup", .Priority = "Normal"}, ownerId, ownerName)
        ' The superseded specimen starts out like the draft, with one line of 1 × 4000. It is then
        ' moved through approval and supersession below.
        Dim estSupId As Long = estSvc.BuildFromJob(
            New Estimate With {.JobCardId = estSupJobId},
            New List(Of EstimateLine) From {
                New EstimateLine With {.LineType = "Labour", .Description = "Sup est",
                                        .Quantity = 1D, .UnitPrice = 4000D}},
            ownerId, ownerName, Nothing)
        ' Approval comes before Supersede. The superseded specimen is therefore one that had
        ' already been approved, as the comment above it says.
        estSvc.Approve(estSupId, "Customer", "WhatsApp", ownerId, ownerName)
        ' Supersede is given a replacement line of 1 × 5000 for the same description. The estimate
        ' at estSupId is the one the superseded view case opens.
        estSvc.Supersede(estSupId,
            New List(Of EstimateLine) From {
                New EstimateLine With {.LineType = "Labour", .Description = "Sup est",
                                        .Quantity = 1D, .UnitPrice = 5000D}},
            ownerId, ownerName)
        ' One InventoryService instance receives stock and then issues it, so both operations run
        ' against the same item.
        Dim invSvc As New InventoryService(provider)
        ' Receiving 5 units at a unit cost of 100 comes before the issue below. The issue of 2
        ' therefore draws on 5 units on hand, which leaves 3.
        invSvc.Receive(
            New StockReceipt With {.Lines = New List(Of StockReceiptLine) From {
                New StockReceiptLine With {.InventoryItemId = partId, .Quantity = 5D, .UnitCost = 100D}}},
            ownerId, ownerName)
        ' A live stock-issue LINE for frmPartReturn: issue a part to its own job and read
        ' back the line.
        Dim returnJobId As Long = New JobCardService(provider).CreateJob(New JobCard With {
            .CustomerId = customerId, .VehicleId = vehicleId,
            .CustomerComplaint = "LayoutRet", .Priority = "Normal"}, ownerId, ownerName)
        ' Two units of the received item are issued to the dedicated return job, not marked as
        ' customer-supplied. The id returned is the stock issue header, not the line.
        Dim returnIssueId As Long = invSvc.IssueToJob(
            New StockIssue With {.JobCardId = returnJobId, .Lines = New List(Of StockIssueLine) From {
                New StockIssueLine With {.InventoryItemId = partId, .Quantity = 2D,
                                         .IsCustomerSupplied = False}}},
            ownerId, ownerName)
        ' MIN picks the lowest line id of this issue; with the single line issued above, that is
        ' the line itself. If the query found no row, ExecuteScalar would give DBNull,
        ' Convert.ToInt64 would throw, and RunChecks would stop before any form is built. The
        ' segment lookup just below relies on the same pattern for jobId.
        Dim issueLineId As Long = Convert.ToInt64(provider.ExecuteScalar(
            "SELECT MIN(StockIssueLineId) FROM tblStockIssueLines WHERE StockIssueId = @a",
            returnIssueId))
        ' A live JobSegment for frmJobSegmentEdit in edit mode.
        Dim segmentId As Long = Convert.ToInt64(provider.ExecuteScalar(
            "SELECT MIN(JobSegmentId) FROM tblJobSegments WHERE JobCardId = @a", jobId))


        ' =============================================================
        ' THE FORM INVENTORY
        ' One entry per user-reachable dialog: the ShellNavItem factories for the menu
        ' items, then the edit/sub-flow forms and the handler-launched forms individually.
        ' =============================================================
        Dim ctx As New ShellNavContext(provider, owner, guard,
                                       System.IO.Path.Combine(Path.GetTempPath(),
                                           "layout_" & Guid.NewGuid().ToString("N") & ".db"),
                                       New Syrara.Licensing.FeatureGate(CType(Nothing, Syrara.Licensing.LicenseContext)),
                                       Nothing)
        ' The shared ShellNavContext above points at a temp database path made unique by a GUID.
        ' Its FeatureGate is built on a Nothing licence context, unlike the guard, which carries
        ' the full feature set. Each case pairs a label, used in every failure message, with a
        ' factory that builds a fresh form on each call.
        Dim cases As New List(Of FormCase)
        ' Menu forms come first: one case for every item in every navigation group. Each case is
        ' labelled "Group/Item", so a failure names the menu path.
        For Each grp As ShellNavGroup In ShellNavigation.Groups()
            For Each itm As ShellNavItem In grp.Items
                ' The lambda below captures this per-iteration copy and the shared ctx. Each
                ' factory therefore invokes its own item's Factory when it runs later, inside
                ' CheckLayout.
                Dim pItm As ShellNavItem = itm
                cases.Add(New FormCase With {
                    .Label = grp.Title & "/" & itm.Label,
                    .Factory = (Function() pItm.Factory.Invoke(ctx))})
            Next
        Next
        ' Edit/sub-flow forms each menu reaches
        cases.Add(New FormCase With {
            .Label = "frmEstimateEdit(new)",
            .Factory = (Function() New frmEstimateEdit(provider, guard, jobId,
                ownerId, ownerName))})
        ' The stock-issue form is opened on jobId, the job without stock issued to it. The return
        ' flow uses returnJobId instead.
        cases.Add(New FormCase With {
            .Label = "frmStockIssue",
            .Factory = (Function() New frmStockIssue(provider, guard, jobId,
                ownerId, ownerName))})
        cases.Add(New FormCase With {
            .Label = "frmStockReceive",
            .Factory = (Function() New frmStockReceive(provider, guard, ownerId, ownerName))})
        cases.Add(New FormCase With {
            .Label = "frmStockAdjust",
            .Factory = (Function() New frmStockAdjust(provider, guard, ownerId, ownerName))})
        cases.Add(New FormCase With {
            .Label = "frmExpenseEdit",
            .Factory = (Function() New frmExpenseEdit(provider, guard, ownerId,
                                                       ownerName, Nothing))})
        ' Passing 0 as the user id gives the add shape of the form. The edit case further down
        ' passes owner.UserId.
        cases.Add(New FormCase With {
            .Label = "frmUserEdit(add)",
            .Factory = (Function() New frmUserEdit(provider, guard, ownerId, ownerName, 0))})
        ' The reset-password form is opened for the seeded owner, who is both the acting user and
        ' the target.
        cases.Add(New FormCase With {
            .Label = "frmUserResetPassword",
            .Factory = (Function() New frmUserResetPassword(
                provider, guard, ownerId, ownerName, owner.UserId))})

        ' Passing 0 with Nothing for both the user id and the name gives the new-item shape. The
        ' edit case later passes partId and the owner.
        cases.Add(New FormCase With {
            .Label = "frmInventoryItemEdit(new)",
            .Factory = (Function() New frmInventoryItemEdit(provider, guard, 0, Nothing,
                                                             Nothing))})
        cases.Add(New FormCase With {
            .Label = "frmSupplierEdit",
            .Factory = (Function() New frmSupplierEdit(provider, guard, supplierId))})
        cases.Add(New FormCase With {
            .Label = "frmCustomerEdit",
            .Factory = (Function() New frmCustomerEdit(provider, customerId, Nothing, Nothing))})
        cases.Add(New FormCase With {
            .Label = "frmVehicleEdit",
            .Factory = (Function() New frmVehicleEdit(provider, customerId, vehicleId,
                                                       Nothing, Nothing))})
        cases.Add(New FormCase With {
            .Label = "frmVehicleHistory",
            .Factory = (Function() New frmVehicleHistory(provider, vehicleId, Nothing, Nothing,
                                                          Nothing))})

        ' The job card edit form takes the full AppUser and the guard, rather than an id and a
        ' name. The two zeros are passed as they stand.
        cases.Add(New FormCase With {
            .Label = "frmJobCardEdit",
            .Factory = (Function() New frmJobCardEdit(provider, owner, jobId, 0, 0, guard))})
        cases.Add(New FormCase With {
            .Label = "frmInvoiceView(view)",
            .Factory = (Function() New frmInvoiceView(provider, guard, invId, ownerId,
                                                       ownerName))})
        cases.Add(New FormCase With {
            .Label = "frmInvoiceView(paid)",
            .Factory = (Function() New frmInvoiceView(provider, guard, paidInvId, ownerId,
                                                       ownerName))})
        ' This overload takes a job id and a customer id instead of an invoice id. It is opened on
        ' jobId, which has no invoice.
        cases.Add(New FormCase With {
            .Label = "frmInvoiceView(from job)",
            .Factory = (Function() New frmInvoiceView(provider, guard, jobId, customerId, ownerId,
                              ownerName))})
        ' The final flag is False here and True in the "receipts" case below; both open the same
        ' unpaid invoice.
        cases.Add(New FormCase With {
            .Label = "frmPayments",
            .Factory = (Function() New frmPayments(provider, guard, invId, ownerId,
                                                    ownerName, False))})
        cases.Add(New FormCase With {
            .Label = "frmPayments(receipts)",
            .Factory = (Function() New frmPayments(provider, guard, invId, ownerId,
                                                    ownerName, True))})
        cases.Add(New FormCase With {
            .Label = "frmJobParts",
            .Factory = (Function() New frmJobParts(provider, guard, jobId, ownerId,
                                                    ownerName))})
        ' A segment id of 0 gives the new-segment shape. The edit case later opens the segment
        ' found by the MIN query.
        cases.Add(New FormCase With {
            .Label = "frmJobSegmentEdit(new)",
            .Factory = (Function() New frmJobSegmentEdit(provider, jobId, 0,
                                                          ownerId, ownerName))})
        cases.Add(New FormCase With {
            .Label = "frmPartPicker",
            .Factory = (Function() New frmPartPicker(provider))})
        cases.Add(New FormCase With {
            .Label = "frmServiceCatalogue",
            .Factory = (Function() New frmServiceCatalogue(provider, guard, ownerId,
                                                            ownerName))})
        cases.Add(New FormCase With {
            .Label = "frmServiceCatalogueEdit(new)",
            .Factory = (Function() New frmServiceCatalogueEdit(provider, guard, ownerId,
                                                                ownerName, 0))})
        ' The key and workshop name are fixed literals passed straight to the constructor.
        cases.Add(New FormCase With {
            .Label = "frmRecoveryKey",
            .Factory = (Function() New frmRecoveryKey("K7MP-4Q2R-9XVW-8H3N-BCDF-A5", "Layout Workshop",
                                                       False))})
        ' Each licence-related case calls LayoutSpecimenLicence, so every form gets its own
        ' licence context, and the Nothing arguments are passed as they stand.
        cases.Add(New FormCase With {
            .Label = "frmLicenceInfo(licensed)",
            .Factory = (Function() New frmLicenceInfo(LayoutSpecimenLicence(), provider,
                                                       Nothing, Nothing, Nothing, Nothing))})
        ' The Deactivate Licence form in both of its modes.
        cases.Add(New FormCase With {
            .Label = "frmDeactivateLicence(single PC)",
            .Factory = (Function() New frmDeactivateLicence(LayoutSpecimenLicence(), LayoutLicenceStore(),
                    frmDeactivateLicence.DeactivationMode.ConfirmSinglePc, Nothing))})
        ' LayoutDocsFolder only builds a unique temp path and never creates it. The form is
        ' therefore opened on a folder that does not exist.
        cases.Add(New FormCase With {
            .Label = "frmDocumentation",
            .Factory = (Function() New frmDocumentation(LayoutDocsFolder(), Nothing))})
        ' Both deactivation cases use a fresh specimen licence and a fresh, uniquely named licence
        ' store; only the mode differs.
        cases.Add(New FormCase With {
            .Label = "frmDeactivateLicence(networked refusal)",
            .Factory = (Function() New frmDeactivateLicence(LayoutSpecimenLicence(), LayoutLicenceStore(),
                    frmDeactivateLicence.DeactivationMode.RefuseNetworked, Nothing))})
        ' The activation surface in both entry shapes: the startup gate and the apply flow.
        cases.Add(New FormCase With {
            .Label = "frmActivation(startup gate)",
            .Factory = (Function() LayoutActivation(frmActivation.EntryMode.StartupGate))})
        ' LayoutActivation builds a new manager and store on every call. The startup-gate and
        ' in-app cases, and their 100% and 125% runs, never share state.
        cases.Add(New FormCase With {
            .Label = "frmActivation(apply in-app)",
            .Factory = (Function() LayoutActivation(frmActivation.EntryMode.ApplyInApp))})
        ' Replace Licence in both of its modes.
        cases.Add(New FormCase With {
            .Label = "frmReplaceLicence(confirm)",
            .Factory = (Function() New frmReplaceLicence(LayoutSpecimenLicence(),
                    frmReplaceLicence.ReplaceMode.ConfirmSinglePc))})
        ' Replace Licence takes only the specimen licence and a mode, with no store or provider.
        cases.Add(New FormCase With {
            .Label = "frmReplaceLicence(networked refusal)",
            .Factory = (Function() New frmReplaceLicence(LayoutSpecimenLicence(),
                    frmReplaceLicence.ReplaceMode.RefuseNetworked))})
        cases.Add(New FormCase With {
            .Label = "frmCashCategories",
            .Factory = (Function() New frmCashCategories(provider, guard, ownerId,
                                                          ownerName))})
        cases.Add(New FormCase With {
            .Label = "frmEmailSettings",
            .Factory = (Function() New frmEmailSettings(provider, guard, ownerId,
                                                         ownerName))})
        cases.Add(New FormCase With {
            .Label = "frmOtherIncomeEdit",
            .Factory = (Function() New frmOtherIncomeEdit(provider, guard, ownerId, ownerName))})
        ' The trailing 0 is passed as it stands, the same value the frmExpenses constructor
        ' receives from the new-record cases.
        cases.Add(New FormCase With {
            .Label = "frmExpenses",
            .Factory = (Function() New frmExpenses(provider, guard, ownerId, ownerName, 0))})
        ' Technician id 0 gives the new shape. The case below opens the seeded technician row.
        cases.Add(New FormCase With {
            .Label = "frmTechnicianEdit(new)",
            .Factory = (Function() New frmTechnicianEdit(provider, 0))})
        cases.Add(New FormCase With {
            .Label = "frmTechnicianEdit(edit)",
            .Factory = (Function() New frmTechnicianEdit(provider, technicianId))})
        ' The customer/vehicle picker from both of its callers: the job doorway and the
        ' parts doorway.
        cases.Add(New FormCase With {
            .Label = "frmPickCustomerVehicle(job)",
            .Factory = (Function() New frmPickCustomerVehicle(provider, ownerId, ownerName,
                False))})
        cases.Add(New FormCase With {
            .Label = "frmPickCustomerVehicle(parts)",
            .Factory = (Function() New frmPickCustomerVehicle(provider, ownerId, ownerName,
                True))})
        ' The plate-clash dialog.
        cases.Add(New FormCase With {
            .Label = "frmPlateClash",
            .Factory = (Function() New frmPlateClash("LAY-001-AA", "Layout Cust"))})
        ' Change Password in both modes: voluntary and forced.
        cases.Add(New FormCase With {
            .Label = "frmChangePassword(voluntary)",
            .Factory = (Function() New frmChangePassword(security, owner.UserId, False))})
        ' The forced shape is built with the same service and user as the voluntary one; only the
        ' final flag changes.
        cases.Add(New FormCase With {
            .Label = "frmChangePassword(forced)",
            .Factory = (Function() New frmChangePassword(security, owner.UserId, True))})
        ' frmLogin renders BEFORE any session (takes only a SecurityService).
        cases.Add(New FormCase With {
            .Label = "frmLogin",
            .Factory = (Function() New frmLogin(security))})

        ' The first-launch setup wizard.
        cases.Add(New FormCase With {
            .Label = "frmSetupWizard",
            .Factory = (Function() New frmSetupWizard(New AppConfig()))})

        ' ---- Handler-launched forms (no menu factory, so outside the inventory above).
        cases.Add(New FormCase With {
            .Label = "frmPartReturn",
            .Factory = (Function() New frmPartReturn(provider, guard, issueLineId,
                                                      New Long?(returnJobId), ownerId, ownerName))})
        ' The item-edit case is opened on the part that has stock movements (a receipt and an
        ' issue), rather than on an untouched item.
        cases.Add(New FormCase With {
            .Label = "frmInventoryItemEdit(edit)",
            .Factory = (Function() New frmInventoryItemEdit(provider, guard, partId,
                                                             ownerId, ownerName))})
        ' The user-edit case is opened on the owner account itself, the only user that exists.
        cases.Add(New FormCase With {
            .Label = "frmUserEdit(edit)",
            .Factory = (Function() New frmUserEdit(provider, guard, ownerId, ownerName, owner.UserId))})
        cases.Add(New FormCase With {
            .Label = "frmServiceCatalogueEdit(edit)",
            .Factory = (Function() New frmServiceCatalogueEdit(provider, guard, ownerId,
                                                                ownerName, catalogueItemId))})

        ' The estimate edit form for an approved, a draft and a superseded estimate.
        cases.Add(New FormCase With {
            .Label = "frmEstimateEdit(view/approved)",
            .Factory = (Function() New frmEstimateEdit(provider, guard, estApprovedId,
                                                        ownerId, ownerName, False))})
        ' All three estimate-view cases pass False as the last argument and differ only in which
        ' seeded estimate they open.
        cases.Add(New FormCase With {
            .Label = "frmEstimateEdit(view/draft)",
            .Factory = (Function() New frmEstimateEdit(provider, guard, estDraftId,
                                                        ownerId, ownerName, False))})
        cases.Add(New FormCase With {
            .Label = "frmEstimateEdit(view/superseded)",
            .Factory = (Function() New frmEstimateEdit(provider, guard, estSupId,
                                                        ownerId, ownerName, False))})
        ' segmentId comes from the MIN query on jobId's segments, so this case opens an existing
        ' row rather than a new one.
        cases.Add(New FormCase With {
            .Label = "frmJobSegmentEdit(edit)",
            .Factory = (Function() New frmJobSegmentEdit(provider, jobId, segmentId,
                                                          ownerId, ownerName))})

        ' The home window.
        cases.Add(New FormCase With {
            .Label = "frmMain (home)",
            .Factory = (Function() New frmMain(owner, guard, provider, Nothing, Nothing))})

        ' Each case runs at 100% and then at 125%. CheckLayout invokes the factory every time, so
        ' the 125% run always gets a fresh form and never one already scaled.
        For Each fc As FormCase In cases
            CheckLayout(fc, 100)
            CheckLayout(fc, 125)
        Next
    End Sub

    ''' <summary>
    ''' The form is built, shown off-screen, optionally scaled, then passed through four
    ''' control-tree passes and a MinimumSize test. Any exception from the factory or from any pass
    ''' becomes a single failure for this label and scale. The form is always closed and disposed,
    ''' so the next case starts clean.
    ''' </summary>
    Private Sub CheckLayout(fc As FormCase, pct As Integer)
        Dim f As Form = Nothing
        Try
            f = fc.Factory.Invoke()
            ' A factory that yields Nothing is skipped without any check, for this scale only.
            If f Is Nothing Then Return
            ' Opacity 0 and no taskbar entry keep the form unseen. Manual start position makes the
            ' far-off-screen Location below take effect instead of being overridden.
            f.Opacity = 0 : f.ShowInTaskbar = False : f.StartPosition = FormStartPosition.Manual
            ' Park the form far off-screen: it is shown, so its layout runs, without a
            ' visible window.
            f.Location = New Point(-6000, -6000)
            ' Show runs the load and layout code. DoEvents pumps the queued messages so the
            ' control bounds are final before they are measured.
            f.Show() : Application.DoEvents()
            If pct = 125 Then
                ' Form.Scale multiplies the locations and sizes of the form and its children by
                ' 1.25, so a 400 × 80 panel becomes 500 × 100. DoEvents lets the resulting layout
                ' settle before the passes run.
                f.Scale(New SizeF(1.25F, 1.25F)) : Application.DoEvents()
            End If
            ' The pass order does not matter; each pass only reads bounds and records checks. They
            ' all read the same settled layout of this one form.
            WalkControls(f, f, fc.Label, pct)
            ' A button that falls outside the form's client area is neither seen nor clicked.
            ' Both the right and the bottom bound allow 1px.
            CheckActionablesInBounds(f, f, fc.Label, pct)
            ' Docked controls are excluded from the leaf overlap pass, so this separate pass is
            ' the only one that compares docked controls with each other.
            CheckDockedOcclusion(f, f, fc.Label, pct)
            ' Caption text is scale-independent, so one scale suffices.
            If pct = 100 Then CheckActionableCaptions(f, fc.Label)
            ' RESIZABLE windows must carry a MinimumSize floor so a shrink is bounded.
            ' Checked at 100% only.
            If pct = 100 AndAlso
               (f.FormBorderStyle = FormBorderStyle.Sizable OrElse
                f.FormBorderStyle = FormBorderStyle.SizableToolWindow) Then
                ' Both dimensions have to be positive. A MinimumSize of 0 × 300 still fails,
                ' because a zero width leaves the shrink unbounded on that axis.
                Check(f.MinimumSize.Width > 0 AndAlso f.MinimumSize.Height > 0,
                      "XFM-006: resizable form '" & fc.Label & "' has no MinimumSize floor")
            End If
        Catch ex As Exception
            ' The exception is recorded and swallowed. Every remaining scale and case still runs,
            ' and the failure names the exception type and message.
            Check(False, "layout: '" & fc.Label & "' @" & pct & "% threw " & ex.GetType().Name & ": " & ex.Message)
        Finally
            ' Errors while closing or disposing are deliberately ignored, so a failing teardown
            ' cannot hide the result already recorded or stop the loop.
            Try
                If f IsNot Nothing Then
                    f.Close() : f.Dispose()
                End If
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Every actionable caption must name its OBJECT, never the bare generic action. A
    ''' visible <c>Button</c> whose whole caption (ignoring case) is <c>Export</c>,
    ''' <c>Print</c> or <c>CSV</c>, or starts with <c>CSV:</c>, fails. Captions such as
    ''' <c>Export customers…</c> or <c>Exports…</c> pass.
    ''' </summary>
    Private Sub CheckActionableCaptions(root As Control, formLabel As String)
        ' Only direct children are examined here, and the recursion below walks the whole tree.
        ' Buttons are tested only when their own Visible is true.
        For Each c As Control In root.Controls
            If c.Visible AndAlso TypeOf c Is Button Then
                ' After normalization "&Print…" becomes "Print" and fails. "CSV: customers" fails
                ' through the prefix test, while "Exports…" and "Print history…" pass.
                Dim key As String = NormalizeCaption(c.Text)
                Dim bareGeneric As Boolean = String.Equals(key, "Export", StringComparison.OrdinalIgnoreCase) OrElse
                                             String.Equals(key, "Print", StringComparison.OrdinalIgnoreCase) OrElse
                                             String.Equals(key, "CSV", StringComparison.OrdinalIgnoreCase) OrElse
                                             key.StartsWith("CSV:", StringComparison.OrdinalIgnoreCase)
                Check(Not bareGeneric,
                    "[L-1 caption] on " & formLabel & " actionable button caption '" & Trim(c.Text) &
                    "' is a bare generic — a caption must name its object (e.g. 'Export customers…', " &
                    "'Print history…'), not just the action.")
            End If
            ' Recurse into EVERY control regardless of its visibility, so a button in a
            ' hidden host is checked too.
            CheckActionableCaptions(c, formLabel)
        Next
    End Sub

    ''' <summary>Normalizes an actionable caption for the bare-generic test: drops the
    ''' WinForms accelerator <c>&amp;</c>, trims whitespace, and strips any trailing
    ''' ellipsis/period, then re-trims — so <c>Export</c>, <c>&amp;Export</c>, <c>Export.</c> and
    ''' <c>Export …</c> all normalize to <c>Export</c>, while <c>Exports…</c> keeps its
    ''' plural.</summary>
    Private Shared Function NormalizeCaption(t As String) As String
        If String.IsNullOrEmpty(t) Then Return ""
        ' The order matters. The accelerator is removed first, then outer whitespace, then
        ' trailing dots, ellipses and spaces, then whitespace again. "&Export …" becomes "Export
        ' …", then drops its "…" and space to become "Export". Null or empty text becomes "",
        ' which matches none of the generic captions.
        Return t.Replace("&", "").Trim().TrimEnd("…"c, "."c, " "c).Trim()
    End Function

    ''' <summary>
    ''' No visible button may sit outside the form's client area (1px tolerance on every
    ''' side). Its bounds are mapped from its parent into form client coordinates, so a
    ''' button inside an overflowing panel is caught too: <b>if a button is not on screen it
    ''' is not clickable</b>.
    ''' </summary>
    Private Sub CheckActionablesInBounds(root As Control, form As Form,
                                         formLabel As String, pct As Integer)
        ' Unlike the caption pass, this walk does not descend into hidden controls. Buttons inside
        ' an invisible container are never bounds-checked.
        For Each c As Control In root.Controls
            If c.Visible Then
                If TypeOf c Is Button AndAlso c.Parent IsNot Nothing Then
                    ' Bounds are in the parent's coordinates. Mapping them parent → screen → form
                    ' client puts a button deep inside nested panels on the same axes as
                    ' ClientSize.
                    Dim br As Rectangle = form.RectangleToClient(c.Parent.RectangleToScreen(c.Bounds))
                    ' With a client area 400 wide, a right edge of 401 passes and 402 fails. The
                    ' same 1px slack applies to the left and top edges at −1.
                    Dim inBounds As Boolean = br.Left >= -1 AndAlso br.Top >= -1 AndAlso
                        br.Right <= form.ClientSize.Width + 1 AndAlso
                        br.Bottom <= form.ClientSize.Height + 1
                    Check(inBounds,
                          "layout @" & pct & "%: on " & formLabel & " actionable '" & Trim(c.Text) &
                          "' must sit within the form's default client bounds (button right=" &
                          br.Right & " bottom=" & br.Bottom & " vs client " &
                          form.ClientSize.Width & "x" & form.ClientSize.Height & ")")
                End If
                CheckActionablesInBounds(c, form, formLabel, pct)
            End If
        Next
    End Sub

    ''' <summary>
    ''' A <b>docked</b> leaf must never overlap another <b>docked</b> leaf in the same
    ''' container. Docked leaves are visible <c>Label</c>/<c>Button</c>/<c>TextBox</c>/
    ''' <c>ComboBox</c> controls whose Dock is not None; an action bar that overflows its
    ''' width draws one over the other, which neither the non-docked pairwise pass nor the
    ''' bounds pass sees.
    ''' </summary>
    Private Sub CheckDockedOcclusion(root As Control, form As Form, formLabel As String, pct As Integer)
        ' Only direct children of this container are gathered, so docked controls are compared
        ' only with their siblings. Two docked buttons in different panels are never paired.
        Dim docked As New List(Of Control)
        For Each c As Control In root.Controls
            If c.Visible AndAlso c.Dock <> DockStyle.None Then
                If TypeOf c Is Label OrElse TypeOf c Is Button OrElse
                   TypeOf c Is TextBox OrElse TypeOf c Is ComboBox Then docked.Add(c)
            End If
        Next
        For i As Integer = 0 To docked.Count - 1
            For j As Integer = i + 1 To docked.Count - 1
                ' Both rectangles come from the same parent and get the same mapping, so the
                ' mapping does not change whether they intersect. It only keeps the coordinates
                ' consistent with the other passes.
                Dim r1 As Rectangle = form.RectangleToClient(docked(i).Parent.RectangleToScreen(docked(i).Bounds))
                Dim r2 As Rectangle = form.RectangleToClient(docked(j).Parent.RectangleToScreen(docked(j).Bounds))
                ' Rectangle.IntersectsWith uses strict comparisons. Two buttons docked edge to
                ' edge, where one's Right equals the other's Left, do not count as overlapping.
                Check(Not r1.IntersectsWith(r2),
                      "layout @" & pct & "%: on " & formLabel & " docked '" & Trim(docked(i).Text) &
                      "' and '" & Trim(docked(j).Text) & "' must not overlap (an action bar that " &
                      "overflows its width draws one over the other)")
            Next
        Next
        ' The recursion runs only into visible children, so docked controls inside hidden hosts
        ' are never compared.
        For Each c As Control In root.Controls
            If c.Visible Then CheckDockedOcclusion(c, form, formLabel, pct)
        Next
    End Sub

    ''' <summary>A LEAF is a control we can measure directly: a Label, TextBox, Button,
    ''' ComboBox, CheckBox, RadioButton or DateTimePicker that is NOT docked (docked
    ''' controls are left to the docked-occlusion pass).</summary>
    Private Shared Function IsLeaf(c As Control) As Boolean
        ' The Dock test comes first, so a docked Button returns False here even though Button is a
        ' leaf type. A docked button is left entirely to CheckDockedOcclusion.
        If c.Dock <> DockStyle.None Then Return False
        Return TypeOf c Is Label OrElse TypeOf c Is TextBox OrElse
               TypeOf c Is Button OrElse TypeOf c Is ComboBox OrElse
               TypeOf c Is CheckBox OrElse TypeOf c Is RadioButton OrElse
               TypeOf c Is DateTimePicker
    End Function

    ''' <summary>
    ''' The pass recurses through visible containers. At each level it compares sibling leaves for
    ''' overlap, then measures each visible child that is a label, fixed-size button or grid, then
    ''' descends into that child.
    ''' </summary>
    Private Sub WalkControls(root As Control, form As Form, formLabel As String, pct As Integer)
        ' --- 1. Leaf overlap within this container ---
        Dim leaves As New List(Of Control)
        For Each c As Control In root.Controls
            If c.Visible AndAlso IsLeaf(c) Then leaves.Add(c)
        Next
        ' Every unordered pair is tested once; n leaves give n(n−1)/2 checks. Bounds are compared
        ' raw because siblings share their parent's coordinate space.
        For i As Integer = 0 To leaves.Count - 1
            For j As Integer = i + 1 To leaves.Count - 1
                Dim r1 As Rectangle = leaves(i).Bounds
                ' Because IntersectsWith is strict, a label whose Right equals a textbox's Left
                ' passes. Any shared area, even 1 × 1 px, fails.
                Check(Not r1.IntersectsWith(leaves(j).Bounds),
                      "layout @" & pct & "%: on " & formLabel & " '" & Trim(leaves(i).Text) &
                      "' overlaps '" & Trim(leaves(j).Text) & "'")
            Next
        Next

        ' --- 2. Label clipping vs measured text, and grid header width ---
        For Each c As Control In root.Controls
            ' Hidden controls are neither measured nor descended into, so nothing beneath them is
            ' checked by this pass.
            If c.Visible Then
                Dim lbl As Label = TryCast(c, Label)
                ' This applies only to fixed-size, undocked, non-empty labels shorter than 30px,
                ' which are treated as single-line. AutoSize labels size themselves, so they are
                ' skipped.
                If lbl IsNot Nothing AndAlso Not lbl.AutoSize AndAlso lbl.Dock = DockStyle.None AndAlso
                   Not String.IsNullOrEmpty(lbl.Text) AndAlso lbl.Height < 30 Then
                    ' The label's own preferred size is the room its text needs as this platform
                    ' paints a label: on Windows, TextRenderer's measure (with the same GDI margins
                    ' the label draws with) plus any border and padding. Mono's
                    ' TextRenderer.MeasureText pads by 9px that its labels do not draw with.
                    Dim need As Size = lbl.GetPreferredSize(Size.Empty)
                    ' This compares the unwrapped text width with the label width, with no
                    ' tolerance. Text needing 120px fails in a 100px label and passes at exactly
                    ' 120px.
                    Check(lbl.Width >= need.Width,
                          "layout @" & pct & "%: label '" & lbl.Text & "' on " & formLabel &
                          " clips (needs " & need.Width & "px, has " & lbl.Width & ")")
                End If
                ' A label 30px or taller may WRAP: measure the height its text needs at its
                ' real width and require that it fits. Labels with explicit line breaks are
                ' skipped.
                If lbl IsNot Nothing AndAlso Not lbl.AutoSize AndAlso lbl.Dock = DockStyle.None AndAlso
                   Not String.IsNullOrEmpty(lbl.Text) AndAlso lbl.Height >= 30 AndAlso
                   lbl.Text.IndexOf(ChrW(10)) < 0 Then
                    ' The label width is clamped to at least 1 so a zero-width label still gives a
                    ' measurable wrap. A height of 0 leaves the height unbounded, so the text wraps
                    ' as far as it needs, laid out by the label as above.
                    Dim wrapped As Size = lbl.GetPreferredSize(New Size(Math.Max(1, lbl.Width), 0))
                    ' There is 1px of slack. Text that wraps to 46px passes in a 45px label and
                    ' fails in a 44px one.
                    Check(wrapped.Height <= lbl.Height + 1,
                          "layout @" & pct & "%: label '" & lbl.Text & "' on " & formLabel &
                          " wraps/clips vertically (text needs " & wrapped.Height & "px at " &
                          lbl.Width & "px wide, label is " & lbl.Height &
                          "px) — AutoSize the label, raise its height, or shorten the text")
                End If
                ' A fixed-size button under 40px high must carry a caption that fits on ONE
                ' line at its own width and font.
                Dim btn As Button = TryCast(c, Button)
                ' This covers every visible fixed-size button under 40px high, docked or not.
                ' AutoSize buttons, captionless buttons and taller buttons are skipped.
                If btn IsNot Nothing AndAlso Not btn.AutoSize AndAlso btn.Height < 40 AndAlso
                   Not String.IsNullOrEmpty(btn.Text) Then
                    Dim oneLine As Size = TextRenderer.MeasureText(btn.Text, btn.Font)
                    ' The usable width is the client width minus the horizontal padding and a
                    ' further 6px, with a floor of 1. A 75px button with no padding gets 69px.
                    Dim inner As Integer = Math.Max(1, btn.ClientSize.Width - btn.Padding.Horizontal - 6)
                    Dim wrapped As Size = TextRenderer.MeasureText(btn.Text, btn.Font,
                        New Size(inner, Integer.MaxValue), TextFormatFlags.WordBreak)
                    ' The test passes only when the caption wrapped at the inner width is no more
                    ' than 1px taller than a single line. In effect the caption must fit on one
                    ' line inside that width.
                    Check(wrapped.Height <= oneLine.Height + 1,
                          "layout @" & pct & "%: button '" & btn.Text & "' on " & formLabel &
                          " wraps/clips (caption " & oneLine.Width & "px > inner " & inner &
                          "px; wraps to " & wrapped.Height & "px vs one line " & oneLine.Height &
                          "px) — widen the button, AutoSize it, or shorten the caption")
                End If
                ' Only grids whose columns are not auto-sized are checked. With any auto-size mode
                ' the header widths come from the grid, not from the form's layout.
                Dim grid As DataGridView = TryCast(c, DataGridView)
                If grid IsNot Nothing AndAlso
                   grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None Then
                    For Each col As DataGridViewColumn In grid.Columns
                        If col.Visible AndAlso Not String.IsNullOrEmpty(col.HeaderText) Then
                            ' The header is measured in the grid's column-header default font, so
                            ' a bolder or larger header font raises the needed width.
                            Dim need As Size = TextRenderer.MeasureText(col.HeaderText, grid.ColumnHeadersDefaultCellStyle.Font)
                            ' There is 6px of slack. A header needing 90px passes in an 84px
                            ' column and fails in an 83px one. Hidden columns and empty headers
                            ' are skipped.
                            Check(col.Width + 6 >= need.Width,
                                  "layout @" & pct & "%: grid header '" & col.HeaderText & "' on " &
                                  formLabel & " clips (needs " & need.Width & "px, col " & col.Width & ")")
                        End If
                    Next
                End If
                ' The recursion descends into every visible child, grids and labels included.
                ' Sibling overlap is then checked again at each nested container level.
                WalkControls(c, form, formLabel, pct)
            End If
        Next
    End Sub

    ' An owner session with the expense, financial report, stock issue and job costing
    ' features enabled.
    Private Shared Function FullGuard(provider As IDbProvider) As WorkshopLedgerPro.Licensing.AccessGuard
        ' The context enables the four feature codes named above and sets the allow_sqlite
        ' deployment flag to True.
        Dim ctx As New Syrara.Licensing.LicenseContext()
        ctx.Features.Add("EXPENSES_TRACKING")
        ctx.Features.Add("REPORTS_FINANCIAL")
        ctx.Features.Add("STOCK_ISSUE_TO_JOB")
        ctx.Features.Add("JOB_COSTING_WIP")
        ctx.Deployment("allow_sqlite") = True
        ' The permission checker is loaded from the migrated database. The role "Owner" matches
        ' the role given to the seeded user.
        Return New WorkshopLedgerPro.Licensing.AccessGuard(
            New Syrara.Licensing.FeatureGate(ctx), PermissionChecker.Load(provider), "Owner")
    End Function

    ''' <summary>
    ''' A new context is returned on each call, so no licence form shares its specimen with another
    ''' form or with another scale.
    ''' </summary>
    Private Shared Function LayoutSpecimenLicence() As Syrara.Licensing.LicenseContext
        Return New Syrara.Licensing.LicenseContext() With {
            .LicenceNumber = "WLP-LAYOUT-0001", .EditionCode = "PROFESSIONAL",
            .LicenceType = "PERPETUAL", .Status = "Active"}
    End Function

    ''' <summary>
    ''' The store path is made unique with a GUID under the temp folder, so every call yields a
    ''' separate, empty store location.
    ''' </summary>
    Private Shared Function LayoutLicenceStore() As Syrara.Licensing.LicenseStore
        Return New Syrara.Licensing.LicenseStore(
            Path.Combine(Path.GetTempPath(), "WLPLayoutLic_" & Guid.NewGuid().ToString("N")))
    End Function

    ''' <summary>
    ''' The manager is built with a Nothing verifier and initialized against the same folder that
    ''' the form receives. The manager, the store and the form therefore all refer to one location.
    ''' The database path is unique per call.
    ''' </summary>
    Private Shared Function LayoutActivation(entry As frmActivation.EntryMode) As Form
        ' A licence manager without a verifier and a fresh, empty licence store.
        Dim store As Syrara.Licensing.LicenseStore = LayoutLicenceStore()
        Dim mgr As New Syrara.Licensing.LicenseManager(CType(Nothing, Syrara.Licensing.LicenseVerifier))
        Return New frmActivation(mgr.Initialize("", False, 1, DateTime.UtcNow, store.LicenceFolder),
                                 store, mgr, False, 1, store.LicenceFolder,
                                 Path.Combine(Path.GetTempPath(), "WLPLayoutDb_" & Guid.NewGuid().ToString("N") & ".db"),
                                 entry, Nothing)
    End Function

    ''' <summary>
    ''' Only a unique path under the temp folder is returned; the folder itself is not created here.
    ''' </summary>
    Private Shared Function LayoutDocsFolder() As String
        Return Path.Combine(Path.GetTempPath(), "WLPLayoutDocs_" & Guid.NewGuid().ToString("N"))
    End Function

End Class
