Imports WorkshopLedgerPro.Licensing
Imports Syrara.Licensing

''' <summary>W-5 tests: the expense/income category management.</summary>
Public NotInheritable Class CashCategoryTest
    Inherits TestSuiteBase

    Public Overrides ReadOnly Property Name As String
        Get
            Return "CashCategory"
        End Get
    End Property

    ''' <summary>
    ''' RunChecks uses one migrated database and runs in a fixed order: create an owner, drive
    ''' the category service directly, show that expense recording honours the active flag, then
    ''' drive the management form. Later steps reuse ids and names made by earlier ones (rentId,
    ''' dieselId, "Generator Diesel"), so the blocks cannot be reordered freely.
    ''' </summary>
    Protected Overrides Sub RunChecks(provider As IDbProvider)
        Dim runner As New MigrationRunner(provider, Nothing)
        ' The migration must run first, because the seeded built-ins (Rent, LabourCost,
        ' ScrapSale) and the menu-permission rows counted below exist only after it.
        runner.Run()
        Dim owner = (New SecurityService(provider)).CreateUser(
            "wfcatowner", "Pass-1234", "Cat Owner", "Owner", False)
        ' The owner's id and full name are passed to every mutating call as the actor, the
        ' same pair that ExpenseService.Record stamps as payer and writes into its audit
        ' entry.
        Dim ownerId As Long? = owner.UserId
        Dim svc As New CashCategoryService(provider)
        Dim repo As New CashCategoryRepository(provider)

        ' The 2.0.1 built-ins are available out of the box.
        Check(svc.ActiveNames("Expense").Contains("Rent") AndAlso
              svc.ActiveNames("Expense").Contains("LabourCost"),
              "W-5: the expense built-ins are seeded (Rent, LabourCost)")
        Check(svc.ActiveNames("Income").Contains("ScrapSale"),
              "W-5: the income built-ins are seeded (ScrapSale)")

        ' A built-in is protected -- rename and deactivate refuse.
        Dim rentId = repo.ListByType("Expense", False).First(
            Function(c) c.Name = "Rent").CashCategoryId
        ' rentId is reused at the end to show that the form refuses the same rename, so the
        ' service-level refusals here must leave this row unchanged.
        Check(repo.GetById(rentId).IsBuiltIn, "W-5: a seeded category is a built-in")
        Try
            ' If Rename returns normally, the next Check(False) records a failure. An
            ' exception of any type other than InvalidOperationException is not caught here
            ' and ends RunChecks.
            svc.Rename(rentId, "Renamed Rent", ownerId, owner.FullName)
            Check(False, "W-5: a built-in must refuse rename")
        Catch ex As InvalidOperationException
            ' The match is a case-insensitive substring search, so the service's message may
            ' change its wording but must keep the word "built-in".
            Check(ex.Message.IndexOf("built-in", StringComparison.OrdinalIgnoreCase) >= 0,
                  "W-5: a built-in refuses rename (control significance)")
        End Try
        Try
            svc.SetActive(rentId, False, ownerId, owner.FullName)
            Check(False, "W-5: a built-in must refuse deactivate")
        Catch ex As InvalidOperationException
            Check(ex.Message.IndexOf("built-in", StringComparison.OrdinalIgnoreCase) >= 0,
                  "W-5: a built-in refuses deactivate")
        End Try

        ' A user category -- add, rename, deactivate, and it stays resolvable.
        Dim dieselId = svc.Add("Expense", "Diesel", ownerId, owner.FullName)
        Check(svc.ActiveNames("Expense").Contains("Diesel"),
              "W-5: a user category is added and active")
        ' Rename keeps the same id, so dieselId still points at the renamed row for the
        ' activation steps that follow.
        svc.Rename(dieselId, "Generator Diesel", ownerId, owner.FullName)
        Check(svc.ActiveNames("Expense").Contains("Generator Diesel"),
              "W-5: a user category can be renamed")

        ' Deactivate: it leaves the dropdown, the row stays.
        svc.SetActive(dieselId, False, ownerId, owner.FullName)
        Check(Not svc.ActiveNames("Expense").Contains("Generator Diesel"),
              "W-5: deactivating drops the category from the active dropdown set")
        ' GetById still returns the row after deactivation; only the ActiveNames list leaves
        ' it out.
        Check(repo.GetById(dieselId) IsNot Nothing,
              "W-5: deactivate does NOT delete -- the row survives so history stays resolvable")
        ' Reactivate is the symmetric path.
        svc.SetActive(dieselId, True, ownerId, owner.FullName)
        Check(svc.ActiveNames("Expense").Contains("Generator Diesel"),
              "W-5: reactivate restores it")

        ' A duplicate name is refused.
        Try
            ' "Rent" is a seeded built-in, so this shows that the duplicate check also
            ' compares against built-in names, not only user-added ones.
            svc.Add("Expense", "Rent", ownerId, owner.FullName)
            Check(False, "W-5: a duplicate category name must be refused")
        Catch ex As InvalidOperationException
            Check(True, "W-5: a duplicate category name is refused")
        End Try
        ' Diesel is switched off again on purpose, so that the first Record call below meets
        ' an inactive category.
        svc.SetActive(dieselId, False, ownerId, owner.FullName)

        ' BEHAVIORAL PROOF of the D1 category-edit rule at the data layer:
        ' a DEACTIVATED category is refused by the expense-recording
        ' validation (CashCategoryRepository.IsValidName), while an
        ' ACTIVE user category is accepted.
        Dim customerRepo As New CustomerRepository(provider)
        customerRepo.Insert(New Customer With {.FullName = "Cat Cust",
                                               .PhoneNumber = "08039990000",
                                               .CustomerType = "Individual"})
        Dim exSvc As New ExpenseService(provider)
        Try
            ' Traced through ExpenseService.Record: the amount 100 passes the
            ' greater-than-zero check, then IsValidName("Expense", "Generator Diesel") is
            ' false, so an ArgumentException is thrown before any transaction starts and
            ' nothing is written.
            exSvc.Record(New Expense With {
                             .Amount = 100D, .Category = "Generator Diesel",
                             .Description = "test", .PaymentMethod = "Cash",
                             .PaidToName = "X", .ExpenseDate = DateTime.UtcNow.ToString("o")},
                         ownerId, owner.FullName)
            Check(False, "W-5: recording an expense in a DEACTIVATED category must be refused")
        Catch ex As ArgumentException
            Check(ex.Message.IndexOf("inactive", StringComparison.OrdinalIgnoreCase) >= 0,
                  "W-5: an expense in a deactivated category is refused")
        End Try
        ' Reactivate it and the same expense is accepted.
        svc.SetActive(dieselId, True, ownerId, owner.FullName)
        ' With the category active, the same input passes both checks. JobCardId is unset, so
        ' the seal guard and the job-cost posting are skipped, and only the numbered expense
        ' row and its audit entry are written.
        Dim dieselExpenseId As Long = exSvc.Record(New Expense With {
                             .Amount = 100D, .Category = "Generator Diesel",
                             .Description = "test", .PaymentMethod = "Cash",
                             .PaidToName = "X", .ExpenseDate = DateTime.UtcNow.ToString("o")},
                         ownerId, owner.FullName)
        ' Record returns the id from InsertExpense, so any positive value means the row was
        ' written.
        Check(dieselExpenseId > 0, "W-5: an expense in an ACTIVE user category records")

        ' W-8: the write-allow reaches the MIGRATED database, so the
        ' user-facing category-management key is present for exactly the
        ' intended roles on a real migration.
        Check((Convert.ToInt32(provider.ExecuteScalar(
                   "SELECT COUNT(*) FROM tblMenuPermissions " &
                   "WHERE MenuKey = @a AND IsAllowed = 1",
                   "CashBook.ManageCategories"))) = 2,
              "W-5 [WA-1]: CashBook.ManageCategories granted to exactly 2 roles (Owner, Manager)")

        ' The management form loads and drives the service.
        Dim guard = FullGuardFor(provider)
        ' The guard comes from FullGuardFor: the "allow_sqlite" deployment flag is set and
        ' permissions are loaded for the Owner role from the migrated tables.
        Dim form As New frmCashCategories(provider, guard, ownerId, owner.FullName)
        ShowHidden(form)
        Try
            form.TestInit()
            ' "Toll" is checked afterwards among the Expense names, so the form is switched to
            ' that type before the add.
            form.TestSelectType("Expense")
            form.TestAdd("Toll")
            Check(svc.ActiveNames("Expense").Contains("Toll"),
                  "W-5: the form adds a category through the Add button")
            ' A built-in must refuse rename through the form.
            Dim refusal = form.TestRenameById(rentId, "Nope")
            ' TestRenameById hands back the refusal as text instead of throwing, so the string
            ' itself is searched; the next check confirms that the stored name is still
            ' "Rent".
            Check(refusal.IndexOf("built-in", StringComparison.OrdinalIgnoreCase) >= 0,
                  "W-5: the form refuses to rename a built-in")
            Check(repo.GetById(rentId).Name = "Rent",
                  "W-5: the built-in name is unchanged after the refused rename")
        Finally
            ' Dispose sits in Finally, so the hidden form is released even when a check or the
            ' form throws.
            form.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Shows a form without it being seen: zero opacity and no taskbar entry keep it hidden,
    ''' Show runs its load path, and DoEvents pumps pending messages before any check reads the
    ''' form.
    ''' </summary>
    Private Shared Sub ShowHidden(f As Form)
        f.Opacity = 0
        f.ShowInTaskbar = False
        f.Show()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Builds an AccessGuard for the Owner role from a licence context with "allow_sqlite" set
    ''' and the permissions loaded from this database, so the forms run under the same grants
    ''' that the permission-count checks verify.
    ''' </summary>
    Private Shared Function FullGuardFor(provider As IDbProvider) As AccessGuard
        Dim ctx As New LicenseContext()
        ctx.Deployment("allow_sqlite") = True
        Return New AccessGuard(New FeatureGate(ctx), PermissionChecker.Load(provider), "Owner")
    End Function
End Class
