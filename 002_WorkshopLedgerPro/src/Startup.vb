Imports System.IO
Imports System.Threading
Imports Syrara.Licensing
Imports WorkshopLedgerPro.Licensing

''' <summary>
''' Main runs everything in order on the single STA thread: profiles, headless tools, folders and
''' config, database, then the login loop with its once-only licence setup and the main window.
''' </summary>
Module Startup
   ' Global app configuration reference, loaded during startup.
   Public Config As AppConfig

   ' Application major version, passed to the licence trust service and the heartbeat.
   Public Const AppMajorVersion As Integer = 1

   ''' <summary>
   ''' Application entry point:
   '''  1. Enables TLS 1.2 and installs the licensing and data-protection profiles.
   '''  2. If --migrate, --repair-wip, --verify-package or one of the developer tool flags (--screenshots,
   '''     --seed-uat, --verify-existing, --provision-uat, --stress-test, --report-smoke, --print-smoke,
   '''     --receipt-smoke, --regression) is present, hands off to that tool and exits.
   '''  3. If first run has not been completed, shows frmSetupWizard. Otherwise, it upgrades a
   '''     plaintext database, opens the existing database and runs migrations.
   '''  4. Shows the login form; after the first login initialises the licence (activation if needed).
   '''  5. Opens the main window, returning to the login form on logout.
   ''' </summary>
   <STAThread>
   Public Sub Main()
      ' TLS 1.2 for outgoing connections.
      System.Net.ServicePointManager.SecurityProtocol = System.Net.ServicePointManager.SecurityProtocol _
       Or System.Net.SecurityProtocolType.Tls12

      ' QuestPDF needs its licence type declared before the first document is generated.
      QuestPDF.Settings.License = QuestPDF.Infrastructure.LicenseType.Community

      ' ---------------------------------------------------------------
      ' LICENSED PRODUCT PROFILE - install Syrara.Licensing's product identity ONCE, before anything
      ' licence-related runs.
      ' ---------------------------------------------------------------
      WlpLicenseProfile.Install()

      ' ---------------------------------------------------------------
      ' ENCRYPTION AT REST - install Syrara.DataProtection's product profile once, before any
      ' encrypted database is opened.
      ' ---------------------------------------------------------------
      WlpDataProtectionProfile.Install()

      ' ---------------------------------------------------------------
      ' UNATTENDED MIGRATION MODE - run headless and exit, never show UI.
      ' ---------------------------------------------------------------
      Dim args = Environment.GetCommandLineArgs()
      ' The headless flags are checked in this order, so if more than one is given only the
      ' first listed here runs. A tool starts after both profiles are installed but before Main
      ' has created any folders, loaded config or opened a database.
      If HasFlag(args, "--migrate") Then
         ' Environment.Exit ends the process with the tool's return value as the exit code, so the
         ' Return below is not reached.
         Environment.Exit(MigrationCli.Run(args))
         Return
      End If

      ' ---------------------------------------------------------------
      ' WIP REPAIR MODE - run headless and exit, never show UI.
      ' ---------------------------------------------------------------
      If HasFlag(args, "--repair-wip") Then
         Environment.Exit(WipRepairCli.Run(args))
         Return
      End If

      ' ---------------------------------------------------------------
      ' PACKAGE VERIFICATION MODE - a read-only, hidden debugging entry point:
      '     WorkshopLedgerPro.exe --verify-package "<path to a .wlplic or an activate-response .txt>"
      ' See LicencePackageCli. It runs the SHIPPED verifier verbatim — there is no second path.
      ' ---------------------------------------------------------------
      If HasFlag(args, "--verify-package") Then
         Environment.Exit(LicencePackageCli.Run(args))
         Return
      End If

      ' ---------------------------------------------------------------
      ' DEVELOPER TOOLS - each runs headless (the screenshot harness opens its own forms) and
      ' exits with the tool's return value, like the three above.
      ' ---------------------------------------------------------------
      If HasFlag(args, "--screenshots") Then Environment.Exit(ScreenshotHarness.Run(args)) : Return
      If HasFlag(args, "--seed-uat") Then Environment.Exit(UatSeedCli.Run(args)) : Return
      If HasFlag(args, "--verify-existing") Then Environment.Exit(UatSeedCli.RunVerifyExisting(args)) : Return
      If HasFlag(args, "--provision-uat") Then Environment.Exit(UatSeedCli.RunProvisionUat(args)) : Return
      If HasFlag(args, "--stress-test") Then Environment.Exit(StressHarness.Run(args)) : Return
      If HasFlag(args, "--report-smoke") Then Environment.Exit(ReportSmoke.Run()) : Return
      If HasFlag(args, "--print-smoke") Then Environment.Exit(PrintSmoke.Run()) : Return
      If HasFlag(args, "--receipt-smoke") Then Environment.Exit(ReceiptSmoke.Run()) : Return
      If HasFlag(args, "--regression") Then Environment.Exit(RegressionRunner.RunAll()) : Return

      ' Both calls must come before any form is created, so they follow the headless checks and
      ' precede the wizard and login forms.
      Application.EnableVisualStyles()
      Application.SetCompatibleTextRenderingDefault(False)

      ' ---------------------------------------------------------------
      ' 1) FIRST-RUN CHECK
      ' ---------------------------------------------------------------
      AppPaths.EnsureAllFolders()
      ' Config is loaded only after EnsureAllFolders, so the config folder exists whether or not a
      ' config file does.
      Config = ConfigService.Load()

      ' The sqlite path used by the migration runner. Only relevant when provider is SQLite.
      Dim sqlitePath As String = Nothing
      ' For any other provider sqlitePath stays Nothing, and MigrationRunner and frmActivation
      ' then receive that Nothing. A null or empty configured path falls back to
      ' AppPaths.DefaultSqlitePath.
      If String.Equals(Config.DatabaseProvider, "SQLite", System.StringComparison.OrdinalIgnoreCase) Then
         sqlitePath = If(String.IsNullOrEmpty(Config.SQLiteDatabasePath),
                         AppPaths.DefaultSqlitePath,
                         Config.SQLiteDatabasePath)
      End If

      Dim provider As IDbProvider   ' Active database provider instance.

      ' The first-run branch skips both the plaintext upgrade and MigrationRunner; from then on
      ' only the provider returned by the wizard is used.
      If Not Config.FirstRunComplete Then
         ' First-run path: show the setup wizard, which creates everything and returns the provider.
         Using wizard As New frmSetupWizard(Config)
            ' If the user cancels the wizard there is no database - exit the application.
            If wizard.ShowDialog() <> DialogResult.OK Then
               ' Returning from Main here ends the application before any login.
               Return
            End If
            provider = wizard.ProvisionedProvider
         End Using
      Else
         ' Subsequent launches: one-time upgrade of a plaintext database in place.
         If String.Equals(Config.DatabaseProvider, "SQLite", System.StringComparison.OrdinalIgnoreCase) _
          AndAlso EncryptionUpgradeService.IsPlaintextSqlite(sqlitePath) Then
            ' A False result returns from Main, so the app stops rather than opening a database
            ' that is still unencrypted. The check is made only when the provider is SQLite, the
            ' only case where sqlitePath is set.
            If Not UpgradeExistingPlaintextDb(sqlitePath) Then Return
         End If

         ' Normal launch: open the existing database and bring the schema up to date.
         provider = ProviderFactory.Create(Config)

         ' Run any pending migrations before any UI reads data.
         Dim runner As New MigrationRunner(provider, sqlitePath)
         ' Migrations finish before SecurityService and the login form are created on this
         ' provider.
         runner.Run()
      End If

      ' Security service shared between the login form and the change-password flow.
      Dim securitySvc As New SecurityService(provider)

      ' These three values live outside the login loop, so the licence set up after the first
      ' login carries across later logouts and logins in the same process.
      Dim licenceContext As LicenseContext = Nothing   ' The in-memory current licence; Nothing until one exists.
      Dim licenceGate As FeatureGate = Nothing         ' The restricted/safe-mode gate everything reads.
      Dim licenceInitialised As Boolean = False

      ' ---------------------------------------------------------------
      ' 4) CHANGE PASSWORD & LOGIN LOOP
      ' ---------------------------------------------------------------
      ' Loop so the user can change password and return to the login screen.
      Dim logoutRequested As Boolean
      Do
         Dim sessionUser As AppUser

         Using loginForm As New frmLogin(securitySvc)
            ' Cancelling the login leaves the loop, and Main returns and closes the app. The same
            ' happens at any later login that follows a logout.
            If loginForm.ShowDialog() <> DialogResult.OK Then Exit Do
            sessionUser = loginForm.AuthenticatedUser
         End Using

         ' ---------------------------------------------------------------
         ' LICENCE INITIALISATION - after the first login, once per session. We read whatever
         ' .wlplic copy is stored (if any) and hand it to the trust service, which decides
         ' validity and the normal/restricted mode. A first-ever launch has no copy, so it comes
         ' back refused; that is the activation screen.
         ' ---------------------------------------------------------------
         If Not licenceInitialised Then
            ' Any provider name other than SQLite counts as a server install for both the trust
            ' service and the activation form.
            Dim isServerInstall As Boolean = Not String.Equals(provider.ProviderName, "SQLite", StringComparison.OrdinalIgnoreCase)
            Dim licenceStore As New LicenseStore(Nothing)                    ' Where the .wlplic lives.
            Dim licenceManager As New LicenseManager(Nothing)                ' The trust service; profile from Main.
            ' With no stored copy, an empty string is passed rather than Nothing.
            Dim licenceText As String = If(licenceStore.Exists(), licenceStore.LoadText(), "")
            Dim licenceResult As LicenseInitResult =
                   licenceManager.Initialize(licenceText, isServerInstall, AppMajorVersion, DateTime.UtcNow,
                                             licenceStore.LicenceFolder)
            ' On success the context and gate come straight from the result. Otherwise both stay
            ' Nothing until the activation form supplies them.
            If licenceResult.IsOk Then
               licenceContext = licenceResult.Context
               licenceGate = licenceResult.Gate
            Else
               ' First launch (or a revoked / missing / invalid package) - gather a fresh activation key.
               Using activate As New frmActivation(licenceResult, licenceStore, licenceManager, isServerInstall, AppMajorVersion,
                                                   licenceStore.LicenceFolder, sqlitePath, frmActivation.EntryMode.StartupGate, Nothing)
                  ' The user backed out of the activation - no licence, no app.
                  If activate.ShowDialog() <> DialogResult.OK Then Exit Do
                  ' The trust service validated the key and wrote the package; pick up the live context.
                  licenceContext = activate.ResultContext
                  licenceGate = activate.ResultGate
               End Using
            End If

            ' ---------------------------------------------------------------
            ' LICENCE HEARTBEAT - one-shot online check-in, strictly best-effort and on a
            ' background thread so startup never waits on the network.
            ' ---------------------------------------------------------------
            If licenceContext IsNot Nothing Then
               ' The context is copied to a local before the thread starts, so the closure reads
               ' one fixed reference rather than the outer variable.
               Dim beatContext As LicenseContext = licenceContext
               Dim heartbeatThread As New Thread(New ThreadStart(
                  Sub()
                     Try
                        ' Every exception is swallowed, and IsBackground lets the process exit
                        ' without waiting for this thread, so a slow or failed check-in never
                        ' holds up startup or shutdown.
                        Dim client As New HeartbeatClient(New WlpHeartbeatSink(provider), Nothing, Nothing)
                        ' The user reported is the one from the login that ran this once-only
                        ' block; later logins in the same process send no heartbeat from here.
                        client.BeatIfDue(beatContext.LicenceNumber, beatContext.EditionCode, New LicenseFingerprintService(Nothing).GetMachineFingerprintHash(), AppMajorVersion.ToString(),
                                         sessionUser.UserId, sessionUser.FullName, provider.ProviderName)
                     Catch
                     End Try
                  End Sub)) With {.IsBackground = True}
               ' The thread starts at most once per process, and only when a licence context
               ' exists. With no context the caption below is DEMO and no check-in is made here.
               heartbeatThread.Start()
            End If

            ' No licence context means DEMO.
            TrialWatermark.Caption = If(licenceContext Is Nothing, "DEMO", TrialWatermark.Resolve(licenceContext.LicenceType, licenceContext.EditionCode))
            ' The gate is published to FeatureGate.Current for code that reads it statically, and
            ' it is also passed directly to AccessGuard and frmMain below.
            FeatureGate.Current = licenceGate
            ' This flag is set last, so the whole block above runs at most once per process.
            licenceInitialised = True
         End If

         ' Create the permission checker and access guard for the authenticated user.
         Dim checker = PermissionChecker.Load(provider)
         ' The guard combines the licence gate with the role of the user who has just logged in.
         ' Permissions are reloaded on every login, so role changes take effect from the next
         ' login.
         Dim guard = New Licensing.AccessGuard(licenceGate, checker, sessionUser.RoleName)

         ' Main workspace - Application.Run(frmMain) blocks until the form closes.
         ThemedForm.PersistenceEnabled = True
         ' A new frmMain is built for each login, but it always receives the same provider,
         ' licence context and gate.
         Dim mainForm As New frmMain(sessionUser, guard, provider, licenceContext, licenceGate)
         ' Application.Run returns when frmMain closes. Its LogoutRequested flag then decides
         ' whether the loop shows the login form again or Main ends.
         Application.Run(mainForm)

         ' If the user clicked Logout, loop back to the login screen.
         logoutRequested = mainForm.LogoutRequested
      Loop While logoutRequested
   End Sub

   ''' <summary>
   ''' Handles a plaintext database on an otherwise normal launch: takes a verified backup,
   ''' encrypts in place (one-way), shows the Recovery Key, and has the user save it. Returns False
   ''' if the upgrade did not succeed - in which case the app does NOT continue against a
   ''' still-plaintext database.
   ''' </summary>
   Private Function UpgradeExistingPlaintextDb(sqlitePath As String) As Boolean
      ' Any exception inside this block lands in the catch and returns False, which stops Main.
      Try
         ' Folders are ensured again so the key store finds its config folder even when this
         ' method runs without Main's earlier call.
         AppPaths.EnsureAllFolders()
         ' The passphrase from this key store encrypts the file, reopens it below and feeds the
         ' recovery key.
         Dim keyStore = Syrara.DataProtection.KeyStore.Acquire(AppPaths.ConfigFolder, False)
         Dim result = EncryptionUpgradeService.UpgradeInPlace(sqlitePath, keyStore.DatabasePassphrase)
         ' On failure nothing further runs: no recovery key is produced and the user is asked to
         ' free disk space.
         If Not result.Success Then
            MessageBox.Show("WorkshopLedger Pro could not encrypt your database:" & Environment.NewLine & Environment.NewLine &
               result.Message & Environment.NewLine & Environment.NewLine &
               "Your original data is unchanged. Please free up disk space and try again.",
               "Encryption at rest", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
         End If
         ' Now encrypted - the Recovery Key is the way this data is opened on a new PC.
         Dim workshopName As String = ""
         ' The workshop name only labels the recovery key. Any error while reading the profile
         ' leaves the name empty, and the upgrade still succeeds.
         Try
            ' A new SQLiteProvider is opened on the same file with the new passphrase to read the
            ' workshop profile.
            Dim profile = (New WorkshopProfileRepository(New SQLiteProvider(sqlitePath, keyStore.DatabasePassphrase))).GetProfile()
            If profile IsNot Nothing Then workshopName = profile.WorkshopName
         Catch
         End Try
         ' The recovery key is produced only after encryption has reported success.
         Dim recoveryKey = RecoveryKeyService.EnsureRecoveryKey(keyStore.DatabasePassphrase, workshopName)
         MessageBox.Show("Your database is now encrypted at rest." & Environment.NewLine & Environment.NewLine &
            "A verified plaintext backup was kept at:" & Environment.NewLine & result.BackupPath & Environment.NewLine & Environment.NewLine &
            "This change is ONE-WAY. Please print or save your Recovery Key next -- it is the only way to open your data on a new computer.",
            "Encryption at rest", MessageBoxButtons.OK, MessageBoxIcon.Information)
         ' The dialog's result is ignored; True is returned once the dialog closes.
         Using rkForm As New frmRecoveryKey(recoveryKey, workshopName, True)
            rkForm.ShowDialog()
         End Using
         Return True
      Catch ex As Exception
         MessageBox.Show("Encryption upgrade error: " & ex.Message & Environment.NewLine &
            "Your original data is unchanged.", "Encryption at rest",
            MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
         Return False
      End Try
   End Function

   ' True when the command line holds the flag, in any case.
   Private Function HasFlag(args As String(), flag As String) As Boolean
      Return args.Any(Function(a) String.Equals(a, flag, StringComparison.OrdinalIgnoreCase))
   End Function

End Module
