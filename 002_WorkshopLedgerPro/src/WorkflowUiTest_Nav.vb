Imports Syrara.Licensing
Imports WorkshopLedgerPro.Licensing

''' <summary>
''' Item 6-C ([NAV-002]) burned-in proof of the main-menu home reframe. The
''' home action row is a job-lifecycle surface -- four role-gated jump tiles
''' (New Job, Find Vehicle, Today's Jobs, Payments) plus the dispensary pair
''' (Inventory, Part Sale) and Reports -- rather than five module tabs of equal
''' weight. Real frmMain instances are built under both the install-building
''' Owner (the full eight-action home) and the narrowest non-Owner role
''' (Technician -- the trim rides the permission baseline).
''' </summary>
Public NotInheritable Class WorkflowUiTest_Nav
    Inherits TestSuiteBase

    Public Overrides ReadOnly Property Name As String
        Get
            Return "WorkflowUiNav"
        End Get
    End Property

    ''' <summary>
    ''' Both frmMain instances get the same Owner user; only the guard's role differs. The tile
    ''' sets compared below therefore reflect the role, not the user record.
    ''' </summary>
    Protected Overrides Sub RunChecks(provider As IDbProvider)
        ' The main form and a seeded Owner call PermissionChecker.Load(provider),
        ' so the migration baseline must be in place.
        Call New MigrationRunner(provider, Nothing).Run()

        Dim owner = New SecurityService(provider).CreateUser("wfnavowner", "Pass-1234", "WF Nav Owner", "Owner", False)

        'Owner home: all eight named actions, in order ([D-81] Documentation).
        Dim ownerForm As New frmMain(owner, GuardFor(provider, "Owner"), provider, Nothing, Nothing)
        ShowHidden(ownerForm)
        Try
            ' Show capture is switched on before any click, so each click's opened form can be
            ' read from TestLastShownForm.
            ownerForm.TestCaptureShows()
            ' Exactly eight labels are expected, and "Documentation" must be one of them.
            Dim homeLabels = ownerForm.TestHomeActionLabels
            Check(homeLabels.Count = 8, "NAV-002: an Owner sees exactly eight named home actions (owner ruling §16.5 + [D-81] Documentation)")
            Check(homeLabels.Contains("Documentation"), "NAV-002 [D-81]: the Owner's home offers Documentation")

            'New Job -> customer/vehicle picker (requires a vehicle).
            ownerForm.TestClickHomeAction("New Job")
            Check(TypeOf ownerForm.TestLastShownForm Is frmPickCustomerVehicle, "NAV-002: 'New Job' opens the customer/vehicle picker (the job-card flow)")
            ' New Job and Part Sale both open frmPickCustomerVehicle. They are told apart only
            ' by TestAllowCustomerOnly: false here, true for Part Sale below.
            Check(Not DirectCast(ownerForm.TestLastShownForm, frmPickCustomerVehicle).TestAllowCustomerOnly, "NAV-002: the New Job picker REQUIRES a vehicle (not customer-only)")

            'Find Vehicle -> Customers & Vehicles (the narrowed lookup).
            ownerForm.TestClickHomeAction("Find Vehicle")
            Check(TypeOf ownerForm.TestLastShownForm Is frmCustomers, "NAV-002: 'Find Vehicle' opens Customers & Vehicles (NOT a no-op focus)")

            'Today's Jobs -> the job board; Payments -> the invoices/cashier surface.
            ownerForm.TestClickHomeAction("Today's Jobs")
            Check(TypeOf ownerForm.TestLastShownForm Is frmJobs, "NAV-002: 'Today's Jobs' opens the job board")
            ownerForm.TestClickHomeAction("Payments")
            Check(TypeOf ownerForm.TestLastShownForm Is frmInvoices, "NAV-002: 'Payments' opens the invoices/cashier surface")

            'Inventory -> renamed Parts; Part Sale -> the counter-sale picker.
            ownerForm.TestClickHomeAction("Inventory")
            Check(TypeOf ownerForm.TestLastShownForm Is frmInventory, "NAV-002: 'Inventory' (renamed from Parts) opens Inventory")
            ownerForm.TestClickHomeAction("Part Sale")
            Check(TypeOf ownerForm.TestLastShownForm Is frmPickCustomerVehicle, "NAV-002: 'Part Sale' opens the counter-sale customer picker")
            Check(DirectCast(ownerForm.TestLastShownForm, frmPickCustomerVehicle).TestAllowCustomerOnly, "NAV-002: the Part Sale picker is customer-only (vehicle optional, [BIL-001b]) -- distinct from New Job")

            ' Reports is the eighth action exercised here. Documentation is counted above but
            ' never clicked.
            ownerForm.TestClickHomeAction("Reports")
            Check(TypeOf ownerForm.TestLastShownForm Is frmReports, "NAV-002: 'Reports' opens Reports")
        Finally
            ownerForm.Close() : ownerForm.Dispose()
        End Try

        'Technician home: trimmed to the work-touching actions only ([D-81]).
        Dim techForm As New frmMain(owner, GuardFor(provider, "Technician"), provider, Nothing, Nothing)
        ShowHidden(techForm)
        Try
            techForm.TestCaptureShows()
            Dim techLabels = techForm.TestHomeActionLabels
            ' Count 2 plus both named labels pins the whole set, so no other action can be
            ' present.
            Check(techLabels.Count = 2 AndAlso techLabels.Contains("Today's Jobs"), "NAV-002: a Technician's home trims to 'Today's Jobs' + Documentation ([D-81])")
            Check(techLabels.Contains("Documentation"), "NAV-002 [D-81]: Documentation survives the trim for a least-privileged role (help a technician cannot reach is not help)")
            ' The money, inventory and part-sale actions are also checked by name, so the
            ' failure message says which kind of action leaked.
            Check(Not techLabels.Contains("Payments") AndAlso Not techLabels.Contains("Inventory") AndAlso Not techLabels.Contains("Part Sale"), "NAV-002: a Technician sees no money/inventory/part-sale actions")
            ' The surviving tile must still navigate, not just be listed.
            techForm.TestClickHomeAction("Today's Jobs")
            Check(TypeOf techForm.TestLastShownForm Is frmJobs, "NAV-002: the Technician's 'Today's Jobs' tile still opens the job board")
        Finally
            techForm.Close() : techForm.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' In addition to opacity 0, the window is placed at −6000, −6000 so it lands off-screen.
    ''' StartPosition is set to Manual first because otherwise Show would override the Location.
    ''' </summary>
    Private Shared Sub ShowHidden(f As Form)
        f.Opacity = 0.0
        f.ShowInTaskbar = False
        f.StartPosition = FormStartPosition.Manual
        f.Location = New Point(-6000, -6000)
        f.Show()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Builds the same feature set and allow_sqlite flag as the security suite. Only the role
    ''' restricts access, and the permission table is read from the migrated database.
    ''' </summary>
    Private Shared Function GuardFor(provider As IDbProvider, role As String) As AccessGuard
        Dim context As New LicenseContext()
        context.Features.Add("EXPENSES_TRACKING")
        context.Features.Add("REPORTS_FINANCIAL")
        context.Features.Add("STOCK_ISSUE_TO_JOB")
        context.Features.Add("JOB_COSTING_WIP")
        context.Deployment("allow_sqlite") = True
        Return New AccessGuard(New FeatureGate(context), PermissionChecker.Load(provider), role)
    End Function

End Class
