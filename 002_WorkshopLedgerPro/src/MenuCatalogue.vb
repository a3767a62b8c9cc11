''' <summary>
''' Single source of truth for the role/menu permission grid:
'''   * AllKeys()  -- every menu position the grid renders.
'''   * Umbrella() -- maps a key to its parent for fall-through resolution,
'''                   as applied by Security/PermissionChecker.vb.
'''
''' Key naming convention: "Module.Action[.Sub]" (string surrogate key, never
''' renumber - roles and the database store them as strings). Keys are flat
''' per-module subgroups: Sales, Job Cards, Inventory, Debtors, Cash Book,
''' Reports, Administration, etc.
''' </summary>
Public NotInheritable Class MenuCatalogue

    ' Umbrella map: child menu key -> parent menu key. A child key with no
    ' permission row of its own resolves to its parent's grant, so each
    ' *.Edit|Create|Approve|Discount|Issue|... child falls back to its *.View parent.
    Private Shared ReadOnly _umbrella As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"Customers.Edit", "Customers.View"},
        {"Vehicles.Edit", "Vehicles.View"},
        {"JobCards.Create", "JobCards.View"},
        {"JobCards.Edit", "JobCards.View"},
        {"JobCards.Close", "JobCards.View"},
        {"JobCards.Cancel", "JobCards.View"},
        {"Estimates.Create", "Estimates.View"},
        {"Estimates.Approve", "Estimates.View"},
        {"Estimates.Discount", "Estimates.View"},
        {"Inventory.Edit", "Inventory.View"},
        {"Inventory.Receive", "Inventory.View"},
        {"Inventory.Issue", "Inventory.View"},
        {"Inventory.Adjust", "Inventory.View"},
        {"Inventory.Return", "Inventory.View"},
        {"Suppliers.Edit", "Suppliers.View"},
        {"Invoices.Create", "Invoices.View"},
        {"Invoices.Void", "Invoices.View"},
        {"Payments.Record", "Payments.View"},
        {"Payments.Void", "Payments.View"},
        {"Expenses.Record", "Expenses.View"},
        {"Expenses.Void", "Expenses.View"},
        {"OtherIncome.Record", "CashBook.View"},
        {"OtherIncome.Void", "CashBook.View"},
        {"CashBook.ManageCategories", "CashBook.View"},
        {"JobCosting.WriteOff", "JobCosting.View"},
        {"Technicians.Edit", "Technicians.View"},
        {"Reports.Financial.View", "Reports.View"},
        {"Reports.CashBook", "Reports.View"},
        {"Reports.Owner", "Reports.View"},
        {"Reports.Wip", "Reports.View"}
    }

    ' Stable list of every menu position the grid renders. PermissionSeeder
    ' iterates this to seed grants for each role.
    Private Shared ReadOnly _allKeys As String() = New String() { ' -- Dashboard --
        "Dashboard.View", ' -- Customers --
        "Customers.View",
        "Customers.Edit", ' -- Vehicles --
        "Vehicles.View",
        "Vehicles.Edit", ' -- Job Cards --
        "JobCards.View",
        "JobCards.Create",
        "JobCards.Edit",
        "JobCards.Close",
        "JobCards.Cancel", ' -- Estimates --
        "Estimates.View",
        "Estimates.Create",
        "Estimates.Approve",
        "Estimates.Discount", ' -- Inventory --
        "Inventory.View",
        "Inventory.Edit",
        "Inventory.Receive",
        "Inventory.Issue",
        "Inventory.Adjust",
        "Inventory.Return",
        "Suppliers.View",
        "Suppliers.Edit", ' -- Sales / Invoices --
        "Invoices.View",
        "Invoices.Create",
        "Invoices.Void", ' -- Payments --
        "Payments.View",
        "Payments.Record",
        "Payments.Void", ' -- Debtors --
        "Debtors.View", ' -- Expenses --
        "Expenses.View",
        "Expenses.Record",
        "Expenses.Void", ' -- Cash Book --
        "CashBook.View",
        "CashBook.ManageCategories",
        "OtherIncome.Record",
        "OtherIncome.Void", ' -- Job Costing --
        "JobCosting.View",
        "JobCosting.WriteOff", ' -- Technicians --
        "Technicians.View",
        "Technicians.Edit", ' -- Reports --
        "Reports.View",
        "Reports.Financial.View",
        "Reports.CashBook",
        "Reports.Owner",
        "Reports.Wip", ' -- Messaging --
        "Messaging.Send", ' -- Administration --
        "Users.Manage",
        "Settings.Manage",
        "PriceBook.Manage",
        "JobCategories.Manage", ' -- Backup / restore / audit (granular) --
        "Backup.Run",
        "Restore.Run",
        "AuditLog.View",
        "Licence.Manage"
    }

    ' Private constructor so the catalogue cannot be instantiated.
    Private Sub New()
    End Sub

    ''' <summary>Return the stable, ordered list of every menu permission key.</summary>
    Public Shared Function AllKeys() As IReadOnlyList(Of String)
        ' The same shared array is returned on every call; it holds 54 keys in display order, and
        ' every child and parent named in the umbrella map appears among them.
        Return _allKeys
    End Function

    ''' <summary>Return the parent menu key for <paramref name="menuKey"/>, or
    ''' Nothing if the key has no umbrella.</summary>
    Public Shared Function Umbrella(menuKey As String) As String
        ' The lookup ignores case, so "reports.owner" resolves to "Reports.View". A Nothing key
        ' makes Dictionary.TryGetValue throw ArgumentNullException, so callers must check for
        ' Nothing first, as PermissionChecker.IsAllowed does.
        Dim parent As String = Nothing
        ' No parent key is itself a child in the map, so a chain is at most one step long:
        ' "JobCards.Close" gives "JobCards.View", and "JobCards.View" gives Nothing.
        If _umbrella.TryGetValue(menuKey, parent) Then
            ' A parent is not always in the child's own module: OtherIncome.Record and
            ' OtherIncome.Void both fall back to CashBook.View.
            Return parent
        End If
        ' Keys with no entry, such as any *.View key, Dashboard.View, Users.Manage or an unknown
        ' key, end the fall-through here.
        Return Nothing
    End Function

End Class
