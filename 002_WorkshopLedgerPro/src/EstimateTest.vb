''' <summary>
''' One estimate on one job goes through draft, approval lock, supersede and conversion to an
''' invoice. After that, separate jobs cover catalogue prefill, discount gating and VAT.
''' </summary>
Public NotInheritable Class EstimateTest
    Inherits TestSuiteBase

    Public Overrides ReadOnly Property Name As String
        Get
            Return "Estimate"
        End Get
    End Property

    ''' <summary>
    ''' Migrations run first so the estimate, catalogue and inventory tables exist before any
    ''' insert.
    ''' </summary>
    Protected Overrides Sub RunChecks(ByVal provider As IDbProvider)
        Call New MigrationRunner(provider, Nothing).Run()

        Dim security As New SecurityService(provider)
        Dim actorId As Long = security.CreateUser("estactor", "Pass-1234", "Est Actor", "Owner", False).UserId

        ' Sections 1 to 7 all use this job, so its estimates and its WIP carry over from one
        ' section to the next.
        Dim jobId As Long = SeedJob(provider, actorId, "Est Owner", "ESTC001A")

        '=== 1. Price book: LineFromService pre-fills the standard labour line ===
        Dim catalogue As New ServiceCatalogueRepository(provider)
        Dim brakeServiceId As Long = catalogue.Insert(New ServiceCatalogueItem() With {
            .ServiceName = "Full brake service", .Category = "Brakes", .StandardLabourPrice = 15000D})
        Dim estimates As New EstimateService(provider)
        ' A quantity of 1 means the prefilled line totals exactly the 15000 standard price.
        Dim fromCatalogue As EstimateLine = estimates.LineFromService(brakeServiceId, 1D)
        Check(fromCatalogue.Description = "Full brake service" AndAlso fromCatalogue.UnitPrice = 15000D,
              "price book: LineFromService copies the service name + standard price")

        '=== 2. Build a Draft estimate; total = SUM of line totals ===
        Dim lines As New List(Of EstimateLine) From {
            fromCatalogue,
            New EstimateLine() With {
                .LineType = "Part", .Description = "Brake fluid", .Quantity = 2D, .UnitPrice = 2500D}
        }
        ' The last argument is the access guard. It is Nothing here because this estimate carries
        ' no discount.
        Dim estimateId As Long = estimates.BuildFromJob(New Estimate() With {.JobCardId = jobId}, lines, actorId, "Front Desk", Nothing)
        Dim draft As Estimate = estimates.GetById(estimateId)
        Check(draft.ApprovalStatus = "Draft", "a new estimate is Draft")
        ' The catalogue line gives 1 × 15000 and the brake fluid gives 2 × 2500 = 5000.
        Check(draft.TotalAmount = 20000D, "estimate total = SUM of line totals (15000 + 2*2500 = 20000)")

        estimates.AddLine(estimateId, New EstimateLine() With {
            .LineType = "Other", .Description = "Sundries", .Quantity = 1D, .UnitPrice = 1000D}, actorId, "Front Desk")
        ' The Draft total of 20000 plus the 1 × 1000 sundries line gives 21000.
        Check(estimates.GetById(estimateId).TotalAmount = 21000D, "adding a line to a Draft re-totals (21000)")

        '=== 3. Approve it; the snapshot LOCKS ===
        estimates.Approve(estimateId, "Ms Sample", "WhatsApp", actorId, "Front Desk")
        Dim approved As Estimate = estimates.GetById(estimateId)
        Check(approved.ApprovalStatus = "Approved", "approve moves Draft -> Approved")
        ' ApprovedAt is only checked for being non-empty; its format is not asserted.
        Check(approved.ApprovedByCustomerName = "Ms Sample" AndAlso approved.ApprovalChannel = "WhatsApp" AndAlso
              Not String.IsNullOrEmpty(approved.ApprovedAt),
              "approval records the name + channel + time")

        '=== 4. LOCK: an approved estimate's lines cannot be edited ===
        Check(ThrowsAny(Sub() estimates.AddLine(estimateId, New EstimateLine() With {
                .LineType = "Other", .Description = "Sneaky", .Quantity = 1D, .UnitPrice = 5000D},
              actorId, "Front Desk")),
              "LOCK: adding a line to an APPROVED estimate is rejected at the service layer")
        ' Approving the same id a second time must throw; ThrowsAny does not tell one exception
        ' type from another.
        Check(ThrowsAny(Sub() estimates.Approve(estimateId, "X", "Phone", actorId, "Front Desk")),
              "LOCK: re-approving an approved estimate is rejected")
        ' The total is read after both rejected calls, so any partial write would show as
        ' something other than 21000.
        Check(estimates.GetById(estimateId).TotalAmount = 21000D,
              "LOCK: the approved estimate's total is unchanged after the rejected mutation")

        '=== 5. Supersede: a revision is a fresh Draft; the approved snapshot stays intact ===
        Dim revisionLines As New List(Of EstimateLine) From {
            New EstimateLine() With {
                .LineType = "Labour", .Description = "Brake service (revised)", .Quantity = 1D, .UnitPrice = 18000D}
        }
        ' Supersede returns the id of the new revision; estimateId still refers to the old
        ' snapshot.
        Dim revisionId As Long = estimates.Supersede(estimateId, revisionLines, actorId, "Front Desk")

        Dim supersededOld As Estimate = estimates.GetById(estimateId)
        Dim revision As Estimate = estimates.GetById(revisionId)
        Check(supersededOld.ApprovalStatus = "Superseded", "supersede: the old estimate becomes Superseded")
        ' SupersededByEstimateId is nullable; the HasValue test stops Value from being read when
        ' it has no value.
        Check(supersededOld.SupersededByEstimateId.HasValue AndAlso supersededOld.SupersededByEstimateId.Value = revisionId,
              "supersede: the old -> new link is preserved")
        Check(revision.ApprovalStatus = "Draft" AndAlso revision.JobCardId = jobId,
              "supersede: the revision is a fresh Draft on the same job")
        ' The three lines are the catalogue line, the brake fluid and the sundries. A fourth would
        ' mean the rejected line or the revision's lines had reached the old snapshot.
        Check(New EstimateRepository(provider).GetLines(estimateId).Count = 3,
              "supersede: the approved snapshot's lines are untouched (still 3)")

        '=== 6. estimate -> invoice: invoicing a Draft revision is REJECTED; the approved revision invoices ===
        Check(ThrowsAny(Sub() Call New InvoiceService(provider).CreateFromEstimate(revisionId, actorId, "Manager")),
              "estimate->invoice: a Draft revision cannot be invoiced")
        ' The revision is approved only after the failed conversion, so the same id can pass the
        ' conversion in section 7.
        estimates.Approve(revisionId, "Ms Sample", "Phone", actorId, "Front Desk")

        '=== 7. invoice FROM the approved estimate reconciles to the same WIP ===
        Dim costs As New JobCostService(provider)
        Dim expenses As New ExpenseService(provider)
        ' 6000 of WIP is booked so the conversion has a cost to relieve.
        expenses.Record(New Expense() With {
            .JobCardId = jobId, .Amount = 6000D, .Category = "LabourCost",
            .Description = "labour", .PaymentMethod = "Cash", .PaidToName = "shop"}, actorId, "Manager")
        Dim invoiceId As Long = New InvoiceService(provider).CreateFromEstimate(revisionId, actorId, "Manager")
        Dim convertedInvoice As Invoice = New InvoiceRepository(provider).GetById(invoiceId)
        ' AndAlso short-circuits, so a missing invoice fails the Check instead of throwing on
        ' JobCardId.
        Check(convertedInvoice IsNot Nothing AndAlso convertedInvoice.JobCardId.HasValue AndAlso
              convertedInvoice.JobCardId.Value = jobId,
              "estimate->invoice: an approved estimate produces an invoice for its job")
        ' 18000 is the revision's single line and not the 21000 superseded snapshot. VAT is not
        ' enabled until section 10, so no VAT is added.
        Check(convertedInvoice.TotalAmount = 18000D,
              "estimate->invoice: the invoice copies the approved estimate's lines (18000)")
        ' The booked cost of 6000 is expected to be relieved in full, leaving 0 even though 18000
        ' was billed.
        Check(costs.GetJobBalance(jobId) = 0D,
              "estimate->invoice relieves the job's WIP (hook 6)")

        '=== 8. Inventory catalogue: a part line pre-fills name + price + link ===
        Dim inventoryItemId As Long = provider.ExecuteInsert(
            "INSERT INTO tblInventoryItems (ItemName, PartCondition, UnitOfMeasure, SellingPrice, IsActive, CreatedAt) " &
            "VALUES (@a, @b, @c, @d, @e, @f)",
            "Oil filter", "New", "each", 3500D, 1, DateTime.UtcNow.ToString("o"))
        ' Quantity is 2, but the check covers only the name, the unit price and the link, so
        ' UnitPrice stays at the per-item 3500.
        Dim fromInventory As EstimateLine = estimates.LineFromInventory(inventoryItemId, 2D)
        Check(fromInventory.LineType = "Part" AndAlso fromInventory.Description = "Oil filter" AndAlso
              fromInventory.UnitPrice = 3500D AndAlso fromInventory.InventoryItemId.Value = inventoryItemId,
              "inventory: LineFromInventory copies the item name + selling price + link")

        '=== 9. Discount role-gating ===
        Dim technicianPerms As PermissionChecker = PermissionChecker.Load(provider)
        ' Both gates are built with no license context, and the two guards share one checker, so
        ' only the role decides the discount checks.
        Dim ownerGuard As New WorkshopLedgerPro.Licensing.AccessGuard(
            New Syrara.Licensing.FeatureGate(Nothing), technicianPerms, "Owner")
        Dim technicianGuard As New WorkshopLedgerPro.Licensing.AccessGuard(
            New Syrara.Licensing.FeatureGate(Nothing), technicianPerms, "Technician")

        ' Separate jobs keep the rejected Technician attempt apart from the Owner's accepted
        ' estimate.
        Dim discountJobId As Long = SeedJob(provider, actorId, "Disc A", "ESTD001A")
        Dim secondDiscountJobId As Long = SeedJob(provider, actorId, "Disc B", "ESTD002B")
        ' The build must be refused because the guard's role is Technician and a discount is set;
        ' any exception passes the check.
        Check(ThrowsAny(Sub() Call New EstimateService(provider).BuildFromJob(
                New Estimate() With {.JobCardId = discountJobId, .DiscountAmount = 1000D},
                FreshLine(5000D), actorId, "Tech", technicianGuard)),
              "discount gate: a Technician cannot apply a discount")

        Dim discountedId As Long = New EstimateService(provider).BuildFromJob(
            New Estimate() With {.JobCardId = secondDiscountJobId, .DiscountAmount = 1000D},
            FreshLine(5000D), actorId, "Owner", ownerGuard)
        ' 5000 minus the 1000 discount gives 4000. VAT is still off at this point.
        Check(estimates.GetById(discountedId).DiscountAmount = 1000D AndAlso
              estimates.GetById(discountedId).TotalAmount = 4000D,
              "discount gate: an Owner applies the discount (5000 - 1000 = 4000)")

        '=== 10. Optional VAT in the estimate total ===
        Dim vatProfile As New WorkshopProfileRepository(provider)
        ' VAT is turned on only here, after every earlier total was checked, so only estimates
        ' built from now on should include it.
        vatProfile.Save(New WorkshopProfile() With {
            .WorkshopName = "VAT Shop", .VatEnabled = True, .VatRate = 7.5D})
        Dim vatEnabledJobId As Long = SeedJob(provider, actorId, "Vat Job", "ESTV001A")
        Dim vatEstimateId As Long = New EstimateService(provider).BuildFromJob(
            New Estimate() With {.JobCardId = vatEnabledJobId},
            FreshLine(10000D), actorId, "Owner", Nothing)
        ' 7.5 is applied as a percentage: 10000 × 7.5 / 100 = 750, and 10000 + 750 = 10750.
        Check(estimates.GetById(vatEstimateId).VatAmount = 750D AndAlso
              estimates.GetById(vatEstimateId).TotalAmount = 10750D,
              "optional VAT: profile VAT 7.5% is applied (10000 -> VAT 750, total 10750)")
        ' A line added to the Draft re-works the VAT on the new subtotal of 12000: VAT 900, total 12900.
        estimates.AddLine(vatEstimateId, FreshLine(2000D)(0), actorId, "Owner")
        Check(estimates.GetById(vatEstimateId).VatAmount = 900D AndAlso
              estimates.GetById(vatEstimateId).TotalAmount = 12900D,
              "optional VAT: a line added to a Draft re-computes the VAT (12000 -> VAT 900, total 12900)")
    End Sub

    ''' <summary>
    ''' A single line with quantity 1, so the pre-discount, pre-VAT subtotal equals amount.
    ''' </summary>
    Private Shared Function FreshLine(ByVal amount As Decimal) As List(Of EstimateLine)
        Return New List(Of EstimateLine) From {
            New EstimateLine() With {
                .LineType = "Labour", .Description = "Work", .Quantity = 1D, .UnitPrice = amount}}
    End Function

    ''' <summary>
    ''' Each call creates a new customer and vehicle and returns the new job card id. The discount
    ''' and VAT jobs therefore never share a customer with the main job.
    ''' </summary>
    Private Shared Function SeedJob(ByVal provider As IDbProvider, ByVal actorId As Long,
                                    ByVal ownerName As String, ByVal plate As String) As Long
        Dim customerId As Long = New CustomerRepository(provider).Insert(New Customer() With {
            .FullName = ownerName, .PhoneNumber = "08030000000", .CustomerType = "Individual"})
        Dim vehicleId As Long = New VehicleRepository(provider).Insert(New Vehicle() With {
            .CustomerId = customerId, .PlateNumber = plate})

        Dim cards As New JobCardService(provider)
        Return cards.CreateJob(New JobCard() With {
            .CustomerId = customerId, .VehicleId = vehicleId,
            .CustomerComplaint = "Estimate", .Priority = "Normal"}, actorId, "Front Desk")
    End Function

    ''' <summary>
    ''' Catches every Exception, so any failure in action counts as a rejection. Returns False only
    ''' when action completes.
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
