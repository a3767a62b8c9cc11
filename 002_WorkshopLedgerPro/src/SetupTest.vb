''' <summary>Setup Wizard logic ([D-67]): the wizard's persistent commit does BOTH
''' jobs durably on SQLite and SQL Server — it fills the <b>workshop profile row</b>
''' (workshop identity — WHAT this workshop is) AND provisions the first
''' <b>Administrator</b> (WHO runs it) — so there is no window where users exist
''' with no workshop identity.</summary>
Public NotInheritable Class SetupTest
    Inherits TestSuiteBase

    Public Overrides ReadOnly Property Name As String
        Get
            Return "Setup"
        End Get
    End Property

    ''' <summary>
    ''' No migration runs first, so the repositories below work only if ProvisionDatabase creates
    ''' the schema itself.
    ''' </summary>
    Protected Overrides Sub RunChecks(provider As IDbProvider)
        ' The commit: provision the database with the identity AND the administrator.
        Dim profile As New WorkshopProfile() With {
            .WorkshopName = "Test Motors Ltd",
            .Address = "12 Test Road, Lagos",
            .Phone1 = "08030000000",
            .VatEnabled = False
        }
        ' The arguments after the profile are the username, password, display name and role of the
        ' first administrator.
        SetupService.ProvisionDatabase(provider, profile,
            "proprietor", "Owner-Pass-1", "The Proprietor", "Owner")

        ' The workshop profile row holds the identity — durable, reopenable on restart.
        Dim saved As WorkshopProfile = (New WorkshopProfileRepository(provider)).GetProfile()
        ' GetProfile must return the single profile row written by provisioning.
        Check(saved IsNot Nothing, "workshop profile row is created")
        Check(saved.WorkshopName = "Test Motors Ltd", "workshop name is saved")
        Check(saved.Phone1 = "08030000000", "workshop phone is saved")

        Dim users As New UserRepository(provider)
        ' Provisioning must add the administrator and no other account.
        Check(users.CountUsers() = 1, "exactly one user exists after provisioning")

        ' The provisioned account is a login-eligible Owner that can sign in.
        Dim login As LoginResult = (New SecurityService(provider)).VerifyLogin("proprietor", "Owner-Pass-1")
        ' Signing in with the same password shows it was stored in a form VerifyLogin accepts.
        Check(login.Success, "the provisioned administrator can sign in")
        Check(login.User IsNot Nothing AndAlso login.User.RoleName = "Owner", "the administrator holds the Owner role")

        ' Owner keeps full administrative reach.
        Dim perms As PermissionChecker = PermissionChecker.Load(provider)
        ' The permissions are loaded from the provisioned database, so these checks also show that
        ' provisioning seeded the Owner role's rights.
        Check(perms.IsAllowed("Owner", "Settings.Manage"), "the Owner can manage settings")
        Check(perms.IsAllowed("Owner", "Users.Manage"), "the Owner can manage users")
    End Sub

End Class
