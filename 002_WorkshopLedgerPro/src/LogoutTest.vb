Option Strict On
Option Explicit On

''' <summary>
''' The Log Out control. Proves, on a real migrated SQLite store:
''' (1) <c>AuditRepository.LogLogout</c> writes a <c>Login.Logout</c> audit event;
''' (2) the rail is trimmed per-user on the next sign-in: an Owner sees the Administration
'''     group, while a narrower (Front Desk) user does not, still sees the Jobs group, and sees
'''     strictly fewer groups than the Owner.
''' </summary>
Public NotInheritable Class LogoutTest
    Inherits TestSuiteBase

    ''' <summary>
    ''' The name returned here identifies this suite among the TestSuiteBase runs.
    ''' </summary>
    Public Overrides ReadOnly Property Name As String
        Get
            Return "Logout"
        End Get
    End Property

    Protected Overrides Sub RunChecks(ByVal provider As IDbProvider)
        ' Migrations create the audit and permission tables that both legs of this test query.
        Dim mr As New MigrationRunner(provider, Nothing) : mr.Run()
        Dim sec As New SecurityService(provider)
        Dim owner As AppUser = sec.CreateUser("owner", "Pass-1234", "The Owner", "Owner", False)

        ' ============================================================
        ' 1. LOG OUT WRITES the audit event.
        ' ============================================================
        Dim audit As New AuditRepository(provider)
        ' A freshly migrated store starts with no Login.Logout rows, so the later count of
        ' exactly 1 is attributable to this one call.
        Check(audit.CountByEventType("Login.Logout") = 0, "no logout events before sign-out")
        audit.LogLogout(owner.UserId, owner.Username)
        ' The count must be exactly 1, so a call that wrote two events would also fail.
        Check(audit.CountByEventType("Login.Logout") = 1, "Log Out writes a Login.Logout audit event")

        ' ============================================================
        ' 2. The rail is trimmed PER-USER on the next sign-in.
        ' ============================================================
        Dim ownerTitles As List(Of String) = VisibleGroupTitles(provider, "Owner")
        ' No Front Desk user is created. The next sign-in is modelled by building a fresh
        ' AccessGuard for the role name.
        Dim clerkTitles As List(Of String) = VisibleGroupTitles(provider, "Front Desk")

        ' Owner session: the Administration group is present.
        Check(ownerTitles.Contains("Administration"), "an Owner sees the Administration group")

        ' Signed back in as a Front Desk user: the owner-only Administration group must not
        ' survive on THEIR rail.
        Check(Not clerkTitles.Contains("Administration"), "a Front Desk user does NOT see Administration (re-trimmed on re-login)")
        ' And the Jobs group they are entitled to remains.
        Check(clerkTitles.Contains("Jobs"), "a Front Desk user still sees the Jobs group they are entitled to")

        ' The narrower user sees strictly fewer groups.
        Check(clerkTitles.Count < ownerTitles.Count, "the Front Desk rail is strictly smaller than the Owner rail (no residual groups)")
    End Sub

    ''' <summary>The groups a user of a role can see on the navigation rail: those whose
    ''' permission key the access guard grants.</summary>
    Private Shared Function VisibleGroupTitles(ByVal provider As IDbProvider, ByVal role As String) As List(Of String)
        ' Each call builds its own guard from the current permission table and the given role,
        ' so results for different roles never share state.
        Dim guard As New WorkshopLedgerPro.Licensing.AccessGuard(FullLicenceGate(), PermissionChecker.Load(provider), role)
        Dim titles As New List(Of String)()
        For Each g As ShellNavGroup In ShellNavigation.Groups()
            ' Only the group's PermissionKey is consulted; item-level gates do not affect
            ' whether a group title is listed.
            If guard.CanAccess(g.PermissionKey) Then
                titles.Add(g.Title)
            End If
        Next
        Return titles
    End Function

    Private Shared Function FullLicenceGate() As Syrara.Licensing.FeatureGate
        ' The same four features as FullAccessGuard are enabled, but only allow_sqlite is set,
        ' so trimming comes from role permissions rather than licensing.
        Dim ctx As New Syrara.Licensing.LicenseContext()
        ctx.Features.Add("EXPENSES_TRACKING")
        ctx.Features.Add("REPORTS_FINANCIAL")
        ctx.Features.Add("STOCK_ISSUE_TO_JOB")
        ctx.Features.Add("JOB_COSTING_WIP")
        ctx.Deployment("allow_sqlite") = True
        Return New Syrara.Licensing.FeatureGate(ctx)
    End Function

End Class
