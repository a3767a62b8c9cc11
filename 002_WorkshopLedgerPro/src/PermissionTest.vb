''' <summary>
''' Proves the permission resolution order (exact key wins over umbrella, deny wins over allow)
''' and the seeded locked baseline (Administrator does NOT inherit Owner-only keys).
''' </summary>
Public NotInheritable Class PermissionTest
    Inherits TestSuiteBase

    Public Overrides ReadOnly Property Name As String
        Get
            Return "Permission"
        End Get
    End Property

    ''' <summary>
    ''' Two halves: an in-memory checker proves the resolution rules in isolation, then a
    ''' checker loaded from a migrated database proves the seeded role presets.
    ''' </summary>
    Protected Overrides Sub RunChecks(provider As IDbProvider)
        ' --- Pure resolution order (in-memory, no DB) ---
        Dim rows As New Dictionary(Of String, Boolean) From {
            {"owner|estimates.view", True},
            {"owner|estimates.discount", False},
            {"clerk|estimates.view", True}}
        ' Keys are lower-case "role|key" strings while the checks pass mixed case, so they
        ' only hit these rows if matching ignores case.
        Dim mem As New PermissionChecker(rows)

        Check(mem.IsAllowed("Owner", "Estimates.View"), "exact allowed row wins")
        ' The exact deny for owner|estimates.discount must beat the allowed
        ' owner|estimates.view, which the Clerk check shows acts as an umbrella.
        Check(Not mem.IsAllowed("Owner", "Estimates.Discount"), "exact deny row wins over an allowed umbrella")
        ' Clerk has no estimates.discount row, so the allow can only come from its one row,
        ' estimates.view.
        Check(mem.IsAllowed("Clerk", "Estimates.Discount"), "umbrella decides ALLOW when the exact key is absent")
        ' No row exists for Nobody at any level, so the result falls to deny.
        Check(Not mem.IsAllowed("Nobody", "Reports.Financial.View"), "a fully absent chain denies")
        ' Both role and key are in a different case from the stored row.
        Check(mem.IsAllowed("owner", "ESTIMATES.VIEW"), "role/key matching is case-insensitive")

        ' --- The seeded locked baseline, loaded from a real migrated DB ---
        Call (New MigrationRunner(provider, Nothing)).Run()
        ' Loaded after migration, so it reflects the seeded tblMenuPermissions rows, not the
        ' dictionary above.
        Dim checker As PermissionChecker = PermissionChecker.Load(provider)

        ' Owner: allowed across the board.
        Check(checker.IsAllowed("Owner", "Estimates.Discount"), "Owner: Estimates.Discount allowed")
        Check(checker.IsAllowed("Owner", "Payments.Void"), "Owner: Payments.Void allowed")
        ' Restore.Run is the owner-only key that Manager is denied a few checks below.
        Check(checker.IsAllowed("Owner", "Restore.Run"), "Owner: Restore.Run allowed")

        ' Manager: full except the locked owner-only keys; may run the backup [Amendment 2 #5].
        Check(checker.IsAllowed("Manager", "Estimates.Discount"), "Manager: Estimates.Discount allowed")
        ' Backup.Run allowed but Restore.Run denied, so the two keys resolve independently.
        Check(checker.IsAllowed("Manager", "Backup.Run"), "Manager: Backup.Run allowed [Amendment 2 #5]")
        Check(Not checker.IsAllowed("Manager", "Restore.Run"), "Manager: Restore.Run denied")
        Check(checker.IsAllowed("Manager", "Inventory.View"), "Manager: Inventory.View allowed (view-only)")
        ' An allowed Inventory.View does not carry over to Inventory.Edit.
        Check(Not checker.IsAllowed("Manager", "Inventory.Edit"), "Manager: Inventory.Edit denied -- no umbrella leak from view-only")
        Check(Not checker.IsAllowed("Manager", "Users.Manage"), "Manager: Users.Manage denied")

        ' Front Desk: day-to-day intake; no finance money keys.
        Check(checker.IsAllowed("Front Desk", "Payments.Record"), "Front Desk: Payments.Record allowed")
        Check(checker.IsAllowed("Front Desk", "Invoices.Create"), "Front Desk: Invoices.Create allowed")
        Check(checker.IsAllowed("Front Desk", "Expenses.Record"), "Front Desk: Expenses.Record allowed [A1]")
        ' Front Desk records payments but cannot void them.
        Check(Not checker.IsAllowed("Front Desk", "Payments.Void"), "Front Desk: Payments.Void denied")
        Check(Not checker.IsAllowed("Front Desk", "Estimates.Discount"), "Front Desk: Estimates.Discount denied")

        ' Cashier: full money flow and reports.
        Check(checker.IsAllowed("Cashier", "Reports.Financial.View"), "Cashier: Reports.Financial.View allowed")
        Check(checker.IsAllowed("Cashier", "Expenses.Record"), "Cashier: Expenses.Record allowed [A1]")
        ' Cashier handles money flow but may not void invoices.
        Check(Not checker.IsAllowed("Cashier", "Invoices.Void"), "Cashier: Invoices.Void denied")

        ' Administrator: user mgmt allowed; reduced to view-only / denied for money and Owner keys.
        Check(checker.IsAllowed("Administrator", "Users.Manage"), "Administrator: Users.Manage allowed")
        Check(checker.IsAllowed("Administrator", "Estimates.View"), "Administrator: Estimates.View allowed")
        ' The seeded exact deny must win although Administrator's Estimates.View is allowed,
        ' the same rule proved in memory at the top.
        Check(Not checker.IsAllowed("Administrator", "Estimates.Discount"), "Administrator: Estimates.Discount DENIED despite allowed umbrella [D-9]")
        Check(Not checker.IsAllowed("Administrator", "Payments.Void"), "Administrator: Payments.Void denied [D-9]")
        ' The same key is allowed for Front Desk and Cashier but denied here.
        Check(Not checker.IsAllowed("Administrator", "Expenses.Record"), "Administrator: Expenses.Record denied (money key)")

        ' Technician: productive; no financial reports.
        Check(checker.IsAllowed("Technician", "JobCards.Edit"), "Technician: JobCards.Edit allowed")
        Check(Not checker.IsAllowed("Technician", "Reports.Financial.View"), "Technician: Reports.Financial.View denied")
        ' Technician is denied Inventory.View outright, unlike Manager's view-only access.
        Check(Not checker.IsAllowed("Technician", "Inventory.View"), "Technician: Inventory.View denied (no cost/margin sight)")

        ' Storekeeper: receive/adjust stock, not reports.
        Check(checker.IsAllowed("Storekeeper", "Inventory.Receive"), "Storekeeper: Inventory.Receive allowed")
        ' Storekeeper can receive stock yet sees no financial reports.
        Check(Not checker.IsAllowed("Storekeeper", "Reports.Financial.View"), "Storekeeper: Reports.Financial.View denied")
    End Sub

End Class
