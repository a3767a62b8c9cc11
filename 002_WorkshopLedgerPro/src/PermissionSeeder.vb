Imports System.Collections.Generic

''' <summary>
''' Seeds <c>tblMenuPermissions</c> with role-based grants on a fresh database
''' so the menu permissions grid is never empty on first launch. Maps a flat
''' seven-role structure directly onto menu keys.
'''
''' Default role->menu-key matrix (permissive baseline - operator amends via
''' the grid):
'''   * Owner          -> every catalogue key.
'''   * Manager        -> front and back office, costing and all reports, but
'''                       only viewing of inventory and suppliers and no user,
'''                       settings, restore, audit-log or licence management.
'''   * Front Desk     -> Customers + Vehicles + JobCards (view/create/edit),
'''                       estimates, invoices, payments, expenses, debtors,
'''                       cash book view, reports view and messaging.
'''   * Cashier        -> cash-handling modules: Invoices/Payments/Debtors/
'''                       Expenses/CashBook/Reports.View + the two report
'''                       sub-views. No Inventory, no JobCards (except View).
'''   * Storekeeper    -> all Inventory + Suppliers keys, plus views of
'''                       customers, vehicles, job cards and reports.
'''   * Technician     -> JobCards.View + JobCards.Edit + Technicians.View.
'''   * Administrator  -> most modules + Users.Manage + Settings.Manage +
'''                       Backup/Restore + AuditLog.View + Licence.Manage (no
'''                       PriceBook.Manage and no Reports.Owner).
'''
''' SeedInto is idempotent: it only fires when tblMenuPermissions is empty.
''' </summary>
Public NotInheritable Class PermissionSeeder

    ' Stable role names the seeder understands, in display order.
    Public Shared ReadOnly Roles As String() = New String() {
        "Owner", "Manager", "Front Desk", "Cashier",
        "Storekeeper", "Technician", "Administrator"}

    ''' <summary>
    ''' A private constructor, so the class is used only through its Shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>Return the set of menu keys the shop-default template grants
    ''' <paramref name="roleName"/>. Read-only, so safe to call from UI code
    ''' to preview "what would seeding give this role".</summary>
    Public Shared Function AllowedKeys(roleName As String) As HashSet(Of String)
        ' The role name must match a Roles entry exactly; any other spelling falls to Case Else.
        Select Case roleName
            Case "Owner"
                ' The set is built afresh from the full catalogue on each call, so a caller may
                ' change it without affecting later calls.
                Return New HashSet(Of String)(MenuCatalogue.AllKeys(), StringComparer.OrdinalIgnoreCase)

            ' Inventory and Suppliers are view-only here; Users.Manage, Settings.Manage,
            ' Restore.Run, AuditLog.View and Licence.Manage are left out.
            Case "Manager"
                ' Everything except sensitive admin areas.
                Return Keys(
                    "Dashboard.View",
                    "Customers.View", "Customers.Edit",
                    "Vehicles.View", "Vehicles.Edit",
                    "JobCards.View", "JobCards.Create", "JobCards.Edit", "JobCards.Close", "JobCards.Cancel",
                    "Estimates.View", "Estimates.Create", "Estimates.Approve", "Estimates.Discount",
                    "Inventory.View",
                    "Suppliers.View",
                    "Invoices.View", "Invoices.Create", "Invoices.Void",
                    "Payments.View", "Payments.Record", "Payments.Void",
                    "Debtors.View",
                    "Expenses.View", "Expenses.Record", "Expenses.Void",
                    "CashBook.View", "CashBook.ManageCategories",
                    "OtherIncome.Record", "OtherIncome.Void",
                    "JobCosting.View", "JobCosting.WriteOff",
                    "Technicians.View", "Technicians.Edit",
                    "Reports.View", "Reports.Financial.View", "Reports.CashBook",
                    "Reports.Owner", "Reports.Wip",
                    "Messaging.Send",
                    "Backup.Run",
                    "PriceBook.Manage", "JobCategories.Manage")

            ' Compared with Manager, this set leaves out closing and cancelling job cards,
            ' estimate approval and discount, every Void key, inventory, job costing and
            ' administration.
            Case "Front Desk"
                Return Keys(
                    "Dashboard.View",
                    "Customers.View", "Customers.Edit",
                    "Vehicles.View", "Vehicles.Edit",
                    "JobCards.View", "JobCards.Create", "JobCards.Edit",
                    "Estimates.View", "Estimates.Create",
                    "Invoices.View", "Invoices.Create",
                    "Payments.View", "Payments.Record",
                    "Debtors.View",
                    "Expenses.View", "Expenses.Record",
                    "CashBook.View",
                    "Technicians.View",
                    "Reports.View",
                    "Messaging.Send")

            ' Job cards, estimates, customers and vehicles are view-only; of the report sub-views
            ' only Financial.View and CashBook are granted.
            Case "Cashier"
                Return Keys(
                    "Dashboard.View",
                    "Customers.View",
                    "Vehicles.View",
                    "JobCards.View",
                    "Estimates.View",
                    "Invoices.View", "Invoices.Create",
                    "Payments.View", "Payments.Record",
                    "Debtors.View",
                    "Expenses.View", "Expenses.Record",
                    "CashBook.View",
                    "Reports.View", "Reports.Financial.View", "Reports.CashBook",
                    "Messaging.Send")

            ' This is the only non-Owner role with every Inventory key and Suppliers.Edit, but it
            ' has no invoicing, payments or cash book.
            Case "Storekeeper"
                Return Keys(
                    "Dashboard.View",
                    "Customers.View",
                    "Vehicles.View",
                    "JobCards.View",
                    "Inventory.View", "Inventory.Edit", "Inventory.Receive",
                    "Inventory.Issue", "Inventory.Adjust", "Inventory.Return",
                    "Suppliers.View", "Suppliers.Edit",
                    "Reports.View")

            ' The smallest set, with 4 keys. JobCards.Edit is listed explicitly because seeding
            ' writes a deny row for every key left out, so no fall-through to JobCards.View would
            ' happen.
            Case "Technician"
                Return Keys(
                    "Dashboard.View",
                    "JobCards.View", "JobCards.Edit",
                    "Technicians.View")

            ' Left out: Estimates.Discount, both Void keys, Expenses, CashBook, OtherIncome,
            ' JobCosting, Reports.CashBook, Reports.Owner, Reports.Wip, PriceBook.Manage and
            ' JobCategories.Manage.
            Case "Administrator"
                ' Most of the back office but without the profits cockpit or
                ' price-book access.
                Return Keys(
                    "Dashboard.View",
                    "Customers.View", "Customers.Edit",
                    "Vehicles.View", "Vehicles.Edit",
                    "JobCards.View", "JobCards.Create", "JobCards.Edit",
                    "JobCards.Close", "JobCards.Cancel",
                    "Estimates.View", "Estimates.Create", "Estimates.Approve",
                    "Inventory.View", "Inventory.Edit", "Inventory.Receive",
                    "Inventory.Issue", "Inventory.Adjust", "Inventory.Return",
                    "Suppliers.View", "Suppliers.Edit",
                    "Invoices.View", "Invoices.Create",
                    "Payments.View", "Payments.Record",
                    "Debtors.View",
                    "Technicians.View", "Technicians.Edit",
                    "Reports.View", "Reports.Financial.View",
                    "Messaging.Send",
                    "Users.Manage", "Settings.Manage",
                    "Backup.Run", "Restore.Run",
                    "AuditLog.View", "Licence.Manage")

            Case Else
                ' An unknown role gets an empty set, so a preview shows nothing granted.
                Return New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        End Select
    End Function

    Private Shared Function Keys(ParamArray items As String()) As HashSet(Of String)
        ' Keys are not checked against the catalogue. SeedInto loops over catalogue keys only, so
        ' a misspelt key here matches nothing and the real key is seeded as denied.
        Return New HashSet(Of String)(items, StringComparer.OrdinalIgnoreCase)
    End Function

    ''' <summary>On a fresh database, if <c>tblMenuPermissions</c> is empty,
    ''' seed each role's initial grants so the menu permissions grid is never
    ''' blank on first launch. Idempotent: re-running is a no-op once any row
    ''' exists.</summary>
    Public Shared Sub SeedInto(provider As IDbProvider)
        ' Any existing row, for any role, skips the whole seed.
        Dim existing = Convert.ToInt32(provider.ExecuteScalar("SELECT COUNT(*) FROM tblMenuPermissions"))
        ' If an insert below throws partway, the rows already written make this count nonzero, so
        ' later calls will not add the missing ones.
        If existing > 0 Then Return
        ' One timestamp is shared by every seeded row.
        Dim now = DateTime.UtcNow.ToString("o")
        ' Writes a row for every role and catalogue key pair, 7 × 54 = 378 inserts, with the keys
        ' not granted stored as explicit denials.
        For Each roleName In Roles
            Dim allowed = AllowedKeys(roleName)
            For Each key In MenuCatalogue.AllKeys()
                ' IsAllowed is stored as integer 1 or 0, which PermissionChecker.Load reads back
                ' through RowMap.GetBool.
                provider.ExecuteNonQuery(
                    "INSERT INTO tblMenuPermissions (RoleName, MenuKey, IsAllowed, " &
                     "CreatedAt) VALUES (@a, @b, @c, @d)",
                    roleName, key, If(allowed.Contains(key), 1, 0), now)
            Next
        Next
    End Sub

End Class
