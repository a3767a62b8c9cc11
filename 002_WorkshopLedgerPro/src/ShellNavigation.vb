Option Strict On
Option Explicit On

''' <summary>
''' The permission-gated module list the MDI shell builds the rail + dashboard
''' from -- ONE source, so UserPermissions is wired in exactly one place. Each
''' entry carries the permission code(s) that unlock it; the shell shows a
''' module only if the signed-in user holds at least one of them, and clicking
''' it calls PermissionGuard.Require (which shows the "ask your administrator"
''' dialog as a backstop).
'''
''' Administrator / OwnerManager / Workshop Manager all carry Users.Manage but
''' hold DIFFERENT permission sets (the admin excludes billing + licence), so
''' gating on Users.Manage (not a role name) is what correctly differentiates
''' them, straight from PermissionSeeds -- nothing is hardcoded.
'''
''' Permission codes that gate nav are taken ONLY from the seed catalogue
''' (PermissionSeeds.Catalog) -- never invented -- so every grant resolves to a
''' real stock permission. Each group's permission set mirrors the seed's own
''' MapPermissions for that domain. The FormFactory callback builds the actual
''' hub form when the item is chosen.
''' </summary>
Public NotInheritable Class ShellNavigation
    ''' <summary>
    ''' The private constructor keeps the class from being instantiated. All members are Shared,
    ''' and each one builds its data afresh on every call.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>The ordered, permission-gated shell navigation groups.</summary>
    Public Shared Function Groups() As List(Of ShellNavGroup)
        ' Builds a new list, new groups and new items on every call, so a caller that filters
        ' or reorders the result never affects another caller. List order is the order the
        ' groups appear in. Each group pairs a title, one gating code and an item array. Each
        ' item pairs a caption, its accepted codes and a factory. The factory receives a
        ' context c that supplies Provider, User, Guard, SqlitePath and Licence.
        Return New List(Of ShellNavGroup) From {
            New ShellNavGroup("Jobs", "JobCards.View", New ShellNavItem() {
                New ShellNavItem("Jobs", {"JobCards.View"},
                    Function(c) New frmJobs(c.Provider, c.User, c.Guard, False))
            }),
            New ShellNavGroup("Customers & Vehicles", "Customers.View", New ShellNavItem() {
                New ShellNavItem("Customers & Vehicles", {"Customers.View", "Vehicles.View"},
                    Function(c) New frmCustomers(c.Provider, c.User.UserId, c.User.FullName, c.Guard))
            }),
            New ShellNavGroup("Inventory", "Inventory.View", New ShellNavItem() {
                New ShellNavItem("Inventory items", {"Inventory.View"},
                    Function(c) New frmInventory(c.Provider, c.Guard, c.User.UserId, c.User.FullName)),
                New ShellNavItem("Receive stock", New String() {},
                    Function(c) New frmStockReceive(c.Provider, c.Guard, c.User.UserId, c.User.FullName)),
                New ShellNavItem("Stock adjustment", New String() {},
                    Function(c) New frmStockAdjust(c.Provider, c.Guard, c.User.UserId, c.User.FullName)),
                New ShellNavItem("Low stock", New String() {},
                    Function(c) New frmLowStock(c.Provider, c.Guard)),
                New ShellNavItem("Suppliers", {"Suppliers.View"},
                    Function(c) New frmSuppliers(c.Provider, c.Guard))
            }),
            New ShellNavGroup("Billing", "Invoices.View", New ShellNavItem() {
                New ShellNavItem("Invoices", {"Invoices.View"},
                    Function(c) New frmInvoices(c.Provider, c.Guard, c.User.UserId, c.User.FullName)),
                New ShellNavItem("Estimates", {"Estimates.View"},
                    Function(c) New frmEstimates(c.Provider, c.Guard, c.User.UserId, c.User.FullName, 0L)),
                New ShellNavItem("Debtors", {"Debtors.View"},
                    Function(c) New frmDebtors(c.Provider, c.Guard, c.User.UserId, c.User.FullName)),
                New ShellNavItem("Cash Book", {"CashBook.View"},
                    Function(c) New frmCashBook(c.Provider, c.Guard, c.User.UserId, c.User.FullName))
            }),
            New ShellNavGroup("Reports", "Reports.View", New ShellNavItem() {
                New ShellNavItem("Dashboard", {"Dashboard.View"},
                    Function(c) New frmDashboard(c.Provider, c.Guard)),
                New ShellNavItem("Reports", {"Reports.View"},
                    Function(c) New frmReports(c.Provider, c.Guard))
            }),
            New ShellNavGroup("Administration", "Settings.Manage", New ShellNavItem() {
                New ShellNavItem("Settings", {"Settings.Manage"},
                    Function(c) New frmSettings(c.Provider, c.Guard)),
                New ShellNavItem("Users", {"Users.Manage"},
                    Function(c) New frmUsers(c.Provider, c.Guard, c.User.UserId, c.User.FullName)),
                New ShellNavItem("Permissions", {"Users.Manage"},
                    Function(c) New frmPermissions(c.Provider, c.Guard, c.User.UserId, c.User.FullName)),
                New ShellNavItem("Technicians", {"Technicians.View"},
                    Function(c) New frmTechnicians(c.Provider, c.Guard, c.User.UserId, c.User.FullName)),
                New ShellNavItem("Labor Price Book", {"PriceBook.Manage"},
                    Function(c) New frmServiceCatalogue(c.Provider, c.Guard, c.User.UserId, c.User.FullName)),
                New ShellNavItem("Job categories", {"JobCategories.Manage"},
                    Function(c) New frmJobCategories(c.Provider, c.Guard, c.User.UserId, c.User.FullName)),
                New ShellNavItem("Backup && Restore", {"Backup.Run", "Restore.Run"},
                    Function(c) New frmBackupRestore(c.Provider, c.Guard, c.SqlitePath, c.User.UserId, c.User.FullName)),
                New ShellNavItem("Licence Info", {"Licence.Manage"},
                    Function(c) New frmLicenceInfo(c.Licence, c.Provider, Nothing, Nothing, c.SqlitePath, Nothing))
            })
        }
    End Function

    ''' <summary>
    ''' The shell surfaces that are deliberately NOT top-level rail modules --
    ''' still real, menu-reachable forms that the permission-driven rail does not
    ''' list. The shell lists these so the "every workflow is menu-reachable"
    ''' health check can enumerate every concrete Form in the app and prove that
    ''' a form with no dedicated rail entry is still addressable. The value is
    ''' the note a reviewer sees next to the surface. Stock-seed catalogue is the
    ''' single source of truth for the permission codes (these all resolve there).
    ''' </summary>
    Public Shared Function NonRailSurfaces() As Dictionary(Of String, String)
        ' Keys are permission codes and values are the notes shown beside them. The collection
        ' initializer calls Add, so a duplicated key would throw ArgumentException when this
        ' method runs. None of these keys appear in MustHaveOwnForm, which keeps excused codes
        ' and rail-owning codes disjoint.
        Return New Dictionary(Of String, String) From {
            {"Payments.View", "reached from an invoice (frmPayments needs an InvoiceId), not a top-level list"},
            {"Expenses.View", "[W-9] the Cash Book is the single drawer door; expenses are recorded from there or job-linked from the job card, so there is no standalone Expenses rail item"},
            {"JobCosting.View", "WIP is surfaced as Reports (WIP summary / aging), not a separate module"},
            {"AuditLog.View", "surfaced as a report (Audit-log extract) within Reports"},
            {"Reports.Financial.View", "a report selection within the Reports module"}
        }
    End Function

    ''' <summary>
    ''' The view-capable permission every top-level rail module must own or be
    ''' deliberately excused (PermissionSeeds.ModuleViewPermission module ->
    ''' rule: each module MUST surface on the rail for someone). (Sales is a
    ''' report, not a top-level module, so its view permission is excluded.)
    ''' </summary>
    Public Shared Function MustHaveOwnForm() As String()
        ' Returns a new array each call. Every code listed here currently appears in at least
        ' one item's code array in Groups. JobCategories.Manage gates an item there without
        ' being listed here. Adding a rail module means keeping Groups and this list in step.
        Return New String() {"Dashboard.View", "Customers.View", "Vehicles.View",
            "JobCards.View", "Estimates.View", "Inventory.View", "Suppliers.View",
            "Invoices.View", "Debtors.View", "Technicians.View", "Reports.View",
            "Users.Manage", "Settings.Manage", "PriceBook.Manage",
            "Backup.Run", "Restore.Run", "Licence.Manage", "CashBook.View"}
    End Function
End Class
