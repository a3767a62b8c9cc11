Imports System.IO

''' <summary>
''' Pins the case-insensitive username contract: a second account whose only
''' difference is letter case is rejected at creation naming the existing
''' account, any case variant resolves to the same row, and the data-migration
''' pre-check catches a colliding pair before the data copy. The migration
''' check runs on a private temp SQLite DB.
''' </summary>
Public NotInheritable Class LoginCaseTest
    Inherits TestSuiteBase
    ''' <summary>
    ''' The returned text is fixed and identifies this suite among the TestSuiteBase suites.
    ''' </summary>
    Public Overrides ReadOnly Property Name As String
        Get
            Return "LoginCase"
        End Get
    End Property

    ''' <summary>
    ''' The checks run in a set order on the provided database: the login and counter checks
    ''' need the 'Admin' row created here, and the uniqueness check relies on that row still
    ''' existing.
    ''' </summary>
    Protected Overrides Sub RunChecks(provider As IDbProvider)
        ' Bring the provided database to the current schema first.
        Call New MigrationRunner(provider, Nothing).Run()
        ' Both objects share one provider, so a row created through SecurityService is read
        ' back through UserRepository.
        Dim security As New SecurityService(provider)
        Dim users As New UserRepository(provider)

        ' Create 'Admin' once.
        Dim admin = security.CreateUser("Admin", "Secret-123", "The Admin",
                                        "Owner", False)

        ' All three cases of the same name log in.
        Check(security.VerifyLogin("Admin", "Secret-123").Success,
              "login: 'Admin' (exact) succeeds")
        Check(security.VerifyLogin("admin", "Secret-123").Success,
              "login: 'admin' (lower) succeeds")
        Check(security.VerifyLogin("ADMIN", "Secret-123").Success,
              "login: 'ADMIN' (upper) succeeds")

        ' Failures from two case variants of one account resolve to the SAME
        ' row, so they accumulate in ONE counter.
        security.VerifyLogin("admin", "wrong-1")
        ' The expected count of 2 assumes the counter stood at zero before these two wrong
        ' attempts, which the three successful logins above come before.
        security.VerifyLogin("ADMIN", "wrong-2")
        ' The row is looked up by the UserId that CreateUser returned, not by name, so the
        ' count read is the one on that single row.
        Dim [shared] = users.GetById(admin.UserId)
        Check([shared] IsNot Nothing AndAlso [shared].FailedLoginCount = 2,
              "login: 'admin' + 'ADMIN' failures both hit the SAME row " &
              "(FailedLoginCount = 2, one UserId)")
        ' A successful login by any case resets that same shared counter.
        Check(security.VerifyLogin("aDmIn", "Secret-123").Success,
              "login: 'aDmIn' (mixed) succeeds and resets the shared counter")
        ' The row is read again here rather than reusing [shared], so the reset is seen as
        ' stored after the mixed-case login.
        Check(users.GetById(admin.UserId).FailedLoginCount = 0,
              "login: the shared failed counter reset on success")

        ' Now 'ADMIN' clashes with the existing 'Admin' -> refused at creation,
        ' naming the account that already holds the name.
        Dim refused As Boolean = False, msg As String = ""
        ' Any exception type counts as a refusal; its Message is kept for the naming check
        ' below.
        Try
            security.CreateUser("ADMIN", "Other-456", "Impostor", "Cashier",
                                False)
        Catch ex As Exception
            refused = True : msg = ex.Message
        End Try
        ' The ordinal search needs 'Admin' in its exact case, so a message that only echoed
        ' the requested 'ADMIN' fails; if nothing was thrown, the label gets ' [not refused]'
        ' appended.
        Check(refused AndAlso msg.IndexOf("Admin", StringComparison.Ordinal) >= 0,
              "uniqueness: create 'ADMIN' refused, naming existing 'Admin'" &
              If(refused, "", " [not refused]"))

        ' This check builds and checks its own temporary database, so it does not depend on
        ' the provider's state.
        CheckMigrationPreflight()
    End Sub

    ''' <summary>
    ''' A GUID in the file name gives each run its own database file in the temp folder.
    ''' </summary>
    Private Sub CheckMigrationPreflight()
        ' The data-migration pre-check refuses a pair of usernames that differ
        ' only by case. Seed such a pair into a private temp database.
        Dim sp = Path.Combine(Path.GetTempPath(),
                              "WLPLoginCase_" & Guid.NewGuid().ToString("N") & ".db")
        Try
            Dim target As IDbProvider = New SQLiteProvider(sp)
            ' The schema must exist before any user row can be written.
            Call New MigrationRunner(target, Nothing).Run()
            Call New SecurityService(target).CreateUser("Admin", "Secret-123", "The Admin", "Owner", False)
            Dim seed As New AppUser() With {.Username = "admin", .PasswordSalt = Convert.ToBase64String(New Byte(15) {}),
                .PasswordHash = Convert.ToBase64String(New Byte(31) {}), .HashIterations = 100000, .FullName = "Collision",
                .RoleName = "Cashier", .IsActive = True, .FailedLoginCount = 0, .MustChangePassword = False}
            ' Inserting straight through UserRepository skips the CreateUser refusal checked
            ' above, which is the only way to get a case-colliding pair into the database.
            Call New UserRepository(target).Insert(seed)

            Dim refusedMigrate As Boolean = False, migrateMsg As String = ""
            Try
                ' The same provider is passed as both arguments; the check only looks at
                ' whether Migrate throws and what its message says.
                Call New DataMigrationService(target, target).Migrate()
            Catch ex As Exception
                refusedMigrate = True : migrateMsg = ex.Message
            End Try
            ' Both spellings must appear in their exact case, so a message naming only one of
            ' the pair fails.
            Check(refusedMigrate AndAlso migrateMsg.IndexOf("Admin", StringComparison.Ordinal) >= 0 AndAlso
                  migrateMsg.IndexOf("admin", StringComparison.Ordinal) >= 0,
                  "migration pre-check: catches the case-colliding pair before copying" &
                  If(refusedMigrate, "", " [not caught]"))
        Finally
            ' SQLite can leave -wal and -shm side files next to the database, so each of the
            ' three paths is deleted if present.
            For Each suffix In {"", "-wal", "-shm"}
                Try
                    ' Delete failures are swallowed so that cleanup cannot replace the outcome
                    ' of the Try body.
                    If File.Exists(sp & suffix) Then File.Delete(sp & suffix)
                Catch
                    ' best-effort cleanup.
                End Try
            Next
        End Try
    End Sub
End Class
