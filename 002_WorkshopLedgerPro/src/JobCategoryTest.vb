Imports WorkshopLedgerPro.Licensing
Imports Syrara.Licensing

''' <summary>JOB-001 tests: the first-class job-category entity.</summary>
Public NotInheritable Class JobCategoryTest
    Inherits TestSuiteBase

    Public Overrides ReadOnly Property Name As String
        Get
            Return "JobCategory"
        End Get
    End Property

    ''' <summary>
    ''' Follows the same order as the cash-category suite, but job categories take no type
    ''' argument. The dropdown section at the end relies on "Recovery", which exists only
    ''' because the form's add ran earlier, so the form block must stay before the dropdown
    ''' checks.
    ''' </summary>
    Protected Overrides Sub RunChecks(provider As IDbProvider)
        Dim runner As New MigrationRunner(provider, Nothing)
        ' Run seeds the built-ins ("Diagnostics", "General Repair") and the
        ' JobCategories.Manage rows counted below. Without it, the First lookup for
        ' Diagnostics throws on an empty list outside any Try.
        runner.Run()
        Dim owner = (New SecurityService(provider)).CreateUser(
            "wfjcowner", "Pass-1234", "JC Owner", "Owner", False)
        Dim ownerId As Long? = owner.UserId
        Dim svc As New JobCategoryService(provider)
        Dim repo As New JobCategoryRepository(provider)

        ' The Appendix E built-ins are seeded out of the box.
        Check(svc.ActiveNames().Contains("Diagnostics") AndAlso
              svc.ActiveNames().Contains("General Repair"),
              "JOB-001: the Appendix E job categories are seeded (Diagnostics, General Repair)")

        ' A built-in is protected -- rename and deactivate refuse.
        Dim diagId = repo.List(False).First(
            Function(c) c.Name = "Diagnostics").JobCategoryId
        ' diagId is reused for the form's refused rename, so the service-level refusals must
        ' leave that row a built-in with its original name.
        Check(repo.GetById(diagId).IsBuiltIn, "JOB-001: a seeded category is a built-in")
        Try
            ' If Rename succeeds, control falls through to Check(False). Only
            ' InvalidOperationException is caught, so any other exception type ends RunChecks.
            svc.Rename(diagId, "Renamed", ownerId, owner.FullName)
            Check(False, "JOB-001: a built-in must refuse rename")
        Catch ex As InvalidOperationException
            Check(ex.Message.IndexOf("built-in", StringComparison.OrdinalIgnoreCase) >= 0,
                  "JOB-001: a built-in refuses rename")
        End Try
        Try
            svc.SetActive(diagId, False, ownerId, owner.FullName)
            Check(False, "JOB-001: a built-in must refuse deactivate")
        Catch ex As InvalidOperationException
            Check(ex.Message.IndexOf("built-in", StringComparison.OrdinalIgnoreCase) >= 0,
                  "JOB-001: a built-in refuses deactivate")
        End Try

        ' A user category -- add, rename, deactivate, and it stays resolvable.
        Dim custId = svc.Add("Panel Beating", ownerId, owner.FullName)
        ' Add returns the new row's id, and the Rename and SetActive calls that follow use it.
        Check(svc.ActiveNames().Contains("Panel Beating"),
              "JOB-001: a user category is added and active")
        ' After this rename "Panel Beating" is gone, and every later check on this row uses
        ' "Bodywork".
        svc.Rename(custId, "Bodywork", ownerId, owner.FullName)
        Check(svc.ActiveNames().Contains("Bodywork"),
              "JOB-001: a user category can be renamed")
        svc.SetActive(custId, False, ownerId, owner.FullName)
        Check(Not svc.ActiveNames().Contains("Bodywork"),
              "JOB-001: deactivating drops it from the active dropdown set")
        ' The row is still returned by id after deactivation; only the active-name list drops
        ' it.
        Check(repo.GetById(custId) IsNot Nothing,
              "JOB-001: deactivate does NOT delete -- the row survives")
        ' Reactivate is the symmetric path.
        svc.SetActive(custId, True, ownerId, owner.FullName)

        ' A duplicate name is refused.
        Try
            ' "Diagnostics" is a seeded built-in, so this shows that the duplicate check also
            ' compares against built-in names.
            svc.Add("Diagnostics", ownerId, owner.FullName)
            Check(False, "JOB-001: a duplicate name must be refused")
        Catch ex As InvalidOperationException
            ' Check(True) only records the pass; the exception's message is not inspected
            ' here.
            Check(True, "JOB-001: a duplicate category name is refused")
        End Try

        ' The management permission reaches the migrated database.
        Check((Convert.ToInt32(provider.ExecuteScalar(
                   "SELECT COUNT(*) FROM tblMenuPermissions " &
                   "WHERE MenuKey = @a AND IsAllowed = 1",
                   "JobCategories.Manage"))) = 2,
              "JOB-001 [WA-1]: JobCategories.Manage granted to exactly 2 roles (Owner, Manager)")

        ' The management form loads and drives the service.
        Dim guard = FullGuardFor(provider)
        ' The form gets the Owner guard from FullGuardFor and the owner as actor, the same
        ' actor pair used in the direct service calls above.
        Dim form As New frmJobCategories(provider, guard, ownerId, owner.FullName)
        ShowHidden(form)
        Try
            form.TestInit()
            ' "Recovery" is added here and left active, and it is the name every dropdown
            ' check below looks for.
            form.TestAdd("Recovery")
            Check(svc.ActiveNames().Contains("Recovery"),
                  "JOB-001: the form adds a category through the Add button")
            ' The refusal comes back as returned text rather than an exception, so the string
            ' is searched for "built-in".
            Dim refusal = form.TestRenameById(diagId, "Nope")
            Check(refusal.IndexOf("built-in", StringComparison.OrdinalIgnoreCase) >= 0,
                  "JOB-001: the form refuses to rename a built-in")
        Finally
            ' Dispose sits in Finally, so the hidden form is released even when a check
            ' throws.
            form.Dispose()
        End Try

        ' ---- RV-8: the category DROPDOWNS read the table. ----
        ' A category added above (Recovery) and the built-ins must appear
        ' in EVERY dropdown that picks a job category.
        Dim owner2 = (New SecurityService(provider)).CreateUser(
            "wfjcowner2", "Pass-1234", "JC Owner2", "Owner", False)

        ' The job-CARD editor dropdown.
        Dim cardForm As New frmJobCardEdit(provider, owner2, 0, 0, 0, guard)
        ' The job-card editor gets owner2 as an AppUser, zeros for its three numeric arguments
        ' and the Owner guard; only its category list is read.
        ShowHidden(cardForm)
        Try
            ' TestCategoryNames is read only after the form has been shown and pending
            ' messages pumped by ShowHidden.
            Check(cardForm.TestCategoryNames.Contains("Recovery"),
                  "JOB-001: a user job category appears in the job card's dropdown (dropdown reads the table)")
            Check(cardForm.TestCategoryNames.Contains("Diagnostics"),
                  "JOB-001: the built-ins are still in the dropdown")
        Finally
            cardForm.Dispose()
        End Try

        ' The SEGMENT editor dropdown. A job card is the segment's parent.
        Dim jobCardId = SeedJobForSegments(provider, owner2, ownerId)
        ' The segment editor is opened against the real job card created just above, with
        ' ownerId as actor and owner2's name.
        Dim segForm As New frmJobSegmentEdit(provider, jobCardId, 0, ownerId, owner2.FullName)
        ShowHidden(segForm)
        Try
            ' The built-ins would appear even in a fixed list, so "Recovery" is the name that
            ' shows the segment editor reads the job-category table.
            Check(segForm.TestCategoryNames.Contains("Recovery"),
                  "RV-8: the SEGMENT editor's category dropdown reads the table (a new category appears)")
            Check(segForm.TestCategoryNames.Contains("Diagnostics"),
                  "RV-8: the segment editor still lists the built-ins")
        Finally
            segForm.Dispose()
        End Try

        ' The PRICE-BOOK editor dropdown.
        Dim catalogueForm As New frmServiceCatalogueEdit(
            provider, guard, ownerId, owner2.FullName, 0)
        ShowHidden(catalogueForm)
        Try
            ' As with the segment editor, only the user-added "Recovery" shows that the
            ' price-book dropdown comes from the table rather than a fixed list.
            Check(catalogueForm.TestCategoryNames.Contains("Recovery"),
                  "RV-8: the PRICE-BOOK editor's category dropdown reads the table (a new category appears)")
            Check(catalogueForm.TestCategoryNames.Contains("Diagnostics"),
                  "RV-8: the price-book editor still lists the built-ins")
        Finally
            catalogueForm.Dispose()
        End Try
    End Sub

    ''' <summary>Seeds a customer, vehicle and job card so a segment
    ''' editor can hang a segment off a real parent job.</summary>
    Private Shared Function SeedJobForSegments(provider As IDbProvider,
                                               owner As AppUser,
                                               actorId As Long?) As Long
        ' Each Insert returns the new id, which links the records: the customer id goes on the
        ' vehicle, and both ids go on the job card.
        Dim customerId = (New CustomerRepository(provider)).Insert(New Customer With {
            .FullName = "RV8 Seg Cust", .PhoneNumber = "08030001111",
            .CustomerType = "Individual"})
        Dim vehicleId = (New VehicleRepository(provider)).Insert(New Vehicle With {
            .CustomerId = customerId, .PlateNumber = "RV8SEG01"})
        ' CreateJob's return value is the job-card id the segment editor opens against;
        ' actorId and the owner's full name are passed as the actor.
        Return (New JobCardService(provider)).CreateJob(New JobCard With {
            .CustomerId = customerId, .VehicleId = vehicleId,
            .CustomerComplaint = "Segments", .Priority = "Normal"},
            actorId, owner.FullName)
    End Function

    ''' <summary>
    ''' Shows a form with zero opacity and no taskbar entry, then pumps pending messages with
    ''' DoEvents so its load path has run before the checks read it.
    ''' </summary>
    Private Shared Sub ShowHidden(f As Form)
        f.Opacity = 0
        f.ShowInTaskbar = False
        f.Show()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Builds an Owner-role AccessGuard from a licence context with "allow_sqlite" set and the
    ''' permissions loaded from this migrated database.
    ''' </summary>
    Private Shared Function FullGuardFor(provider As IDbProvider) As AccessGuard
        Dim ctx As New LicenseContext()
        ctx.Deployment("allow_sqlite") = True
        Return New AccessGuard(New FeatureGate(ctx), PermissionChecker.Load(provider), "Owner")
    End Function
End Class
