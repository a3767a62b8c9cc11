Imports System.IO
Imports System.Text

Imports QuestPDF.Fluent
Imports QuestPDF.Infrastructure

Imports Syrara.DataProtection

''' <summary>
''' The [UAT-RESTART] fabrication tooling's CLI surface [WA-6]. Every
''' entry point follows the WA-7 CLI contract (<c>Run</c>... returns the
''' exit code; the caller ends the process), so the argument validation
''' and every refusal path are directly testable.
'''
''' <b>The seeder - <c>Run</c>.</b> Seeds a profile into a fresh temp
''' SQLite corpus, the given SQLite path or (for a connection string) a
''' SQL Server database, then runs the invariant catalogue and writes the
''' seed report.
'''
''' <b>Posture (a) - the encrypted parity corpus [D-59].</b>
''' <c>--verify-uat-db</c> OPENS the given database READ-ONLY
''' (<see cref="SQLiteProvider.IsReadOnly"/>, D-62), probes it to decide
''' the key, and then runs the full invariant set - verify tools stay
''' non-mutating BY CONSTRUCTION [D-62]. A database whose schema is not
''' at the catalogue's current version is refused with the EXIT 3
''' schema-drift message rather than opened for writes: the invariant
''' catalogue measures columns as they exist ON THIS SCHEMA, so running
''' it against a drifted schema would be harness-by-mutation ([D-62]).
''' Key resolution for <c>--verify-uat-db</c> [WA-9]: <c>--plaintext</c>
''' or an explicit <c>--key</c> wins; else the machine-keystore key; else
''' a database predating the encryption decision holds no password at
''' all - the pre-[WA-9] WA-3 fabrication corpus opens with NO key. The
''' report then carries the [WA-5] DISPLAY surface (billed / receivables
''' / receipts / expenses / WIP ledger) on the corpus as found.
'''
''' <b>Posture (b) - the LIVE-DATA restart [D-61, D-62].</b>
''' <c>--provision-uat PROFILE --rng N --to FRESH.db [--workshop
''' "name"]</c> renames any existing target aside (timestamped), seeds a
''' FRESH ENCRYPTED corpus, runs the invariant catalogue and
''' <c>UatSeedReport</c> against it, and ONLY THEN points the live
''' <c>config.json</c> at it (<c>DatabaseProvider = SQLite</c>, the
''' path, <c>FirstRunComplete = True</c>). Nothing is pointed - and
''' nothing is handed off - unless every invariant is GREEN; a failure
''' leaves the config untouched, the suspect corpus for inspection, and
''' exit 1. Every step writes a reviewable artefact (report text + table
''' PDF, the Recovery Key, loud logging) rather than a bare line (D-61).
''' Exit codes mirror the seeder convention: 0 success, 1 invariant or
''' assertion failure, 3 schema drift, 2 usage/setup error.
''' </summary>
Public NotInheritable Class UatSeedCli

    ''' <summary>
    ''' The private constructor keeps the class from being instantiated, so every entry point is
    ''' called as a Shared function that returns its exit code.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' <c>[PROFILE] [--rng N] [--to TARGET] [--key PASS]</c>: seeds the
    ''' profile into TARGET (a SQLite path, or a SQL Server connection
    ''' string when it contains <c>=</c>; a fresh temp SQLite corpus when
    ''' absent), runs the invariant catalogue and writes the report.
    ''' Exit 0 = all-pass, 1 = invariant failure, 2 = open or seed error.
    ''' </summary>
    Public Shared Function Run(args As String()) As Integer
        ' The profile can appear anywhere in args; with none of smoke, standard or full
        ' present, the seeder runs the standard profile.
        Dim profileName As String = PositionalProfile(args)
        Dim seed As Integer = 12345
        Dim rngText As String = ArgValue(args, "--rng")
        ' Integer.TryParse writes zero to seed when it fails, so "--rng abc" seeds with 0
        ' rather than keeping 12345; a missing --rng keeps 12345.
        If rngText IsNot Nothing Then Integer.TryParse(rngText, seed)
        Dim toPath As String = ArgValue(args, "--to")
        ' An empty or absent key leaves the SQLite corpus unencrypted; the key is ignored on
        ' the SQL Server branch.
        Dim key As String = ArgValue(args, "--key")

        Dim provider As IDbProvider
        Dim tempPath As String = Nothing
        Try
            If String.IsNullOrWhiteSpace(toPath) Then
                ' The temp name depends only on profile and seed, for example
                ' WLPUat_standard_12345.db, so a rerun with the same arguments reuses the same
                ' path.
                tempPath = Path.Combine(Path.GetTempPath(),
                    "WLPUat_" & profileName & "_" & seed.ToString() & ".db")
                ' The old database and its WAL and shared-memory companions are deleted first,
                ' so a reused temp path always starts as an empty corpus rather than seeding
                ' on top of a previous run.
                For Each suffix As String In New String() {"", "-wal", "-shm"}
                    If File.Exists(tempPath & suffix) Then
                        File.Delete(tempPath & suffix)
                    End If
                Next
                ' Only the temp-file branch deletes anything; an explicit --to SQLite path is
                ' opened as it stands.
                provider = New SQLiteProvider(tempPath, key)
                Console.WriteLine("target: fresh SQLite " & tempPath &
                    If(String.IsNullOrEmpty(key), "", "  [ENCRYPTED]"))
            ElseIf toPath.Contains("=") Then
                ' A target containing "=" is treated as a SQL Server connection string, and
                ' its database is created through master before the provider connects to it.
                EnsureSqlServerDatabase(toPath)
                provider = New SqlServerProvider(toPath)
                ' Redact blanks the password, so the connection string can be echoed to the
                ' console without exposing credentials.
                Console.WriteLine("target: SQL Server " & Redact(toPath))
            Else
                provider = New SQLiteProvider(toPath, key)
                Console.WriteLine("target: SQLite " & toPath &
                    If(String.IsNullOrEmpty(key), "", "  [ENCRYPTED]"))
            End If
        Catch ex As Exception
            ' Any failure while deleting temp files, creating the database or constructing a
            ' provider ends in exit 2, before any seeding starts.
            Console.WriteLine("error: could not open the target -- " & ex.Message)
            Return 2
        End Try

        ' Resolve runs outside both try blocks, so whatever it does with the name happens
        ' before seeding and is not turned into an exit code here.
        Dim profile As UatProfile = UatProfile.Resolve(profileName)
        Dim log As Action(Of String) = Sub(s) Console.WriteLine(s)
        ' The stopwatch covers only the seed call; invariant checking and report composition
        ' are not part of the elapsed time passed to the report.
        Dim seedTimer As Stopwatch = Stopwatch.StartNew()
        Dim outcome As UatSeedOutcome
        Try
            Console.WriteLine("seeding profile '" & profile.Name &
                "' (rng " & seed.ToString() & ") ...")
            outcome = New UatSeeder(provider, seed).Seed(profile, log)
        Catch ex As Exception
            Console.WriteLine("error: seed failed -- " & ex.Message)
            ' The full exception text, with its stack trace, follows the one-line message so a
            ' seed failure can be diagnosed from the console alone.
            Console.WriteLine(ex.ToString())
            Return 2
        End Try
        seedTimer.Stop()

        Console.WriteLine("verifying invariants ...")
        ' Invariants run on the same provider that was seeded, so they measure exactly the
        ' rows that were just written.
        Dim invariantResults As List(Of InvariantResult) = New UatInvariants(provider).Verify()
        Dim report As UatSeedReport = UatSeedReport.Compose(provider, profile, seed, outcome,
            invariantResults, seedTimer.ElapsedMilliseconds)
        ' Artefacts are written before the report is printed, and their failure only warns, so
        ' the exit code below depends solely on the invariants.
        WriteArtifacts(report, profile, seed)
        Console.WriteLine(report.Text)
        ' Exit 1 means the seed completed but at least one invariant failed; open and seed
        ' errors have already returned 2.
        Return If(report.AllInvariantsPass, 0, 1)
    End Function

    ''' <summary>
    ''' <c>--verify-existing --verify-uat-db PATH [--key PASS |
    ''' --plaintext]</c>: opens the corpus READ-ONLY by construction
    ''' [D-62] and runs the WHOLE invariant catalogue against it WITHOUT
    ''' mutating it. Key resolution is documented at the class summary
    ''' (D-59 encrypted corpus, with the WA-9 keystore/plaintext
    ''' fallbacks). Exit 0 = all-pass, 1 = invariant failure, 3 = schema
    ''' drift (database not at the catalogue's current version: never
    ''' upgraded by a verify tool), 2 = usage or environment error.
    ''' </summary>
    Public Shared Function RunVerifyExisting(args As String()) As Integer
        ' The path must already exist before anything is opened, so a mistyped path is a usage
        ' error with exit 2 instead of an open attempt.
        Dim dbPath As String = ArgValue(args, "--verify-uat-db")
        If String.IsNullOrWhiteSpace(dbPath) OrElse Not File.Exists(dbPath) Then
            Console.WriteLine("error: --verify-uat-db requires an existing SQLite .db path")
            Return 2
        End If

        Console.WriteLine("=== --verify-uat-db  [D-62 READ-ONLY BY CONSTRUCTION] ===")
        Console.WriteLine("db: " & dbPath)

        Dim provider As SQLiteProvider
        Try
            ' OpenForVerify throws when no key choice opens the file, including the final
            ' plaintext probe, and that lands here as exit 2.
            provider = OpenForVerify(dbPath, args)
        Catch ex As Exception
            Console.WriteLine("error: could not open the database -- " & ex.Message)
            Return 2
        End Try
        Console.WriteLine("provider: " & provider.ProviderName &
            "  [read-only: " & provider.IsReadOnly.ToString() & "]")

        ' Refuse schema drift BEFORE running any invariant: a verify tool may never
        ' migrate. The invariants measure the migrated schema, so on a drifted
        ' corpus they would measure a schema that corpus does not have.
        Dim driftExit As Integer = ReportSchemaVersion(provider)
        ' A non-zero value here is always exit 3 from ReportSchemaVersion, which returns
        ' before any invariant or display sum reads the corpus.
        If driftExit <> 0 Then Return driftExit

        Console.WriteLine("--- invariants (all " & CStr(10) & ") ---")
        Dim results As List(Of InvariantResult) = New UatInvariants(provider).Verify()
        ' Each invariant is printed before the pass flag is returned, so a failing run still
        ' shows every result.
        Dim allPass As Boolean = ReportInvariants(results)
        ' The display sums are printed whether or not the invariants passed; they only read
        ' the corpus and do not affect the exit code.
        PrintDisplaySums(provider, "corpus as-found")

        ' The tally counts passing results against the total returned, for example 9/10 when
        ' one invariant fails.
        Console.WriteLine("RESULT: " & If(allPass, "ALL INVARIANTS PASS", "INVARIANT FAILURE") &
            "  (" & results.Where(Function(r) r.Ok).Count().ToString() & "/" &
                 results.Count.ToString() & ")")
        Return If(allPass, 0, 1)
    End Function

    ''' <summary>
    ''' Opens an existing corpus for <c>--verify-existing</c> [D-62,
    ''' D-59, WA-9 fallbacks]: explicit <c>--plaintext</c> or
    ''' <c>--key</c>, else a MACHINE-KEYSTORE probe (the encrypted
    ''' WA-9 corpus), else a PLAINTEXT probe (the pre-WA-9 WA-3
    ''' fabrication corpus). A probe opens read-only and touches
    ''' <c>sqlite_master</c>; a wrong key throws HERE, not on first
    ''' query. The opener is configured read-only (a verify tool never
    ''' writes [D-62]).
    ''' </summary>
    Private Shared Function OpenForVerify(dbPath As String, args As String()) _
        As SQLiteProvider

        ' --plaintext takes no value and is matched anywhere in args without regard to case;
        ' it wins over --key and over the keystore.
        If args.Any(Function(a) String.Equals(
            a, "--plaintext", StringComparison.OrdinalIgnoreCase)) Then
            Console.WriteLine("key: none (--plaintext)")
            ' An explicit choice is probed once with no fallback, so a wrong --plaintext or
            ' --key throws out of this method.
            Return Probe(dbPath, Nothing)
        End If

        Dim key As String = ArgValue(args, "--key")
        If Not String.IsNullOrEmpty(key) Then
            Console.WriteLine("key: supplied via --key")
            Return Probe(dbPath, key)
        End If

        ' The machine keystore key - the WA-9 encrypted corpus. Failure to
        ' ACQUIRE the keystore is not failure to decrypt; both fall through
        ' to the plaintext probe for the pre-WA-9 fixture.
        Dim keystoreKey As String = Nothing
        Try
            ' Any exception from acquiring the keystore is logged and leaves keystoreKey as
            ' Nothing, which skips the keyed probe entirely.
            keystoreKey = KeyStore.Acquire(AppPaths.ConfigFolder, True).DatabasePassphrase
        Catch ex As Exception
            Console.WriteLine("keystore: unavailable -- " & ex.Message)
        End Try

        If keystoreKey IsNot Nothing Then
            Try
                ' A keystore key that fails to decrypt is not fatal here: the catch below
                ' falls through to the plaintext probe.
                Dim keyed As SQLiteProvider = Probe(dbPath, keystoreKey)
                Console.WriteLine("key: machine keystore (encrypted corpus opened transparently)")
                Return keyed
            Catch ex As Exception
                Console.WriteLine("keystore key did not open it (" & ex.Message &
                    "); trying plaintext ...")
            End Try
        End If

        ' No password at all: an unencrypted corpus - the pre-WA-9
        ' acceptance fixture.
        Dim plain As SQLiteProvider = Probe(dbPath, Nothing)
        Console.WriteLine("key: none -- opened as a PLAINTEXT database (pre-[WA-9] fixture)")
        Return plain
    End Function

    ''' <summary>
    ''' Opens read-only and forces a <c>sqlite_master</c> round-trip, so
    ''' that a wrong passphrase surfaces here as an exception.
    ''' </summary>
    Private Shared Function Probe(dbPath As String, passphrase As String) As SQLiteProvider
        ' The third argument opens the provider read-only, which is what makes every verify
        ' path unable to write.
        Dim provider As New SQLiteProvider(dbPath, passphrase, True)
        ' The count itself is discarded; the query exists only to force a real read, so a
        ' wrong passphrase fails inside Probe and the caller can try the next key.
        provider.ExecuteScalar("SELECT COUNT(*) FROM sqlite_master")
        Return provider
    End Function

    ''' <summary>
    ''' [D-62] Compares the corpus's schema version against the
    ''' catalogue's CURRENT version (highest <c>IMigration.Version</c>),
    ''' read read-only - a verify tool never migrates and never writes.
    ''' Returns 0 when current; exit 3 - distinct from invariant
    ''' failures as per the class contract - when the corpus lacks the
    ''' table, drifted LOW (pending migrations: the invariants would
    ''' measure a schema the corpus does not have) or ahead HIGH (a
    ''' newer build's database: verify with that build). Exit 3 leaves
    ''' the corpus and the code where they are.
    ''' </summary>
    Private Shared Function ReportSchemaVersion(provider As IDbProvider) As Integer
        ' A missing version table is refused rather than created, because creating it would be
        ' a write.
        If Not provider.TableExists("tblSchemaVersion") Then
            Console.WriteLine("SCHEMA DRIFT: no tblSchemaVersion -- this is not a " &
                "migrated WLP database.")
            Console.WriteLine("  (refusing to create it: --verify-uat-db never " &
                "writes. [D-62])")
            Return 3
        End If

        ' An empty version table makes MAX return NULL, which leaves the database version at 0
        ' and sends it down the drift path like any other mismatch.
        Dim databaseVersion As Integer = 0
        Dim current As Object = provider.ExecuteScalar(
            "SELECT MAX(VersionNumber) FROM tblSchemaVersion")
        If current IsNot Nothing AndAlso Not Convert.IsDBNull(current) Then
            databaseVersion = Convert.ToInt32(current)
        End If

        ' The code version is the highest Version across the migration catalogue, not a count
        ' of migrations.
        Dim codeVersion As Integer = MigrationCatalogue.All().Max(Function(m) m.Version)

        ' Only an exact match lets the invariants run; both lower and higher database versions
        ' return 3.
        If databaseVersion = codeVersion Then
            Console.WriteLine("schema: version " & databaseVersion.ToString() & " (current)")
            Return 0
        End If

        If databaseVersion > codeVersion Then
            Console.WriteLine("SCHEMA DRIFT: database is at version " &
                databaseVersion.ToString() & " but this build only knows " &
                codeVersion.ToString() & " -- it was written by a NEWER build. " &
                "Verify with that build.")
            Return 3
        End If

        ' The pending count is the difference of the two versions; for example, a database at
        ' 7 against a catalogue at 9 prints 2 migration(s) pending.
        Console.WriteLine("SCHEMA DRIFT: database is at version " &
            databaseVersion.ToString() & "; this build's catalogue is at " &
            codeVersion.ToString() & " (" & (codeVersion - databaseVersion).ToString() &
            " migration(s) pending).")
        Console.WriteLine("  Invariants are NOT run: they would measure a schema this " &
            "corpus does not have.")
        Console.WriteLine("  --verify-uat-db will NOT migrate it ([D-62]: verify " &
            "tools are read-only by")
        Console.WriteLine("  construction). To bring it current, open it in the app " &
            "(which backs up first),")
        Console.WriteLine("  then re-run this verification.")
        Return 3
    End Function

    ''' <summary>
    ''' <c>--provision-uat [PROFILE] --rng N --to FRESH.db [--workshop
    ''' "name"]</c>: the [UAT-RESTART] provisioning ritual. The
    ''' irreversible work (the fresh corpus seed + invariant catalogue)
    ''' is proved BEFORE the config is pointed; so are the report
    ''' artefacts (best effort, never before the seed). Every atomic step
    ''' holds for VERIFICATION rather than acting on a plausible
    ''' assumption [D-61]. See the class contract for the exit codes.
    ''' </summary>
    Public Shared Function RunProvisionUat(args As String()) As Integer
        ' Profile and seed are parsed the same way as in Run, including the zero seed when
        ' --rng does not parse.
        Dim profileName As String = PositionalProfile(args)
        Dim seed As Integer = 12345
        Dim rngText As String = ArgValue(args, "--rng")
        If rngText IsNot Nothing Then Integer.TryParse(rngText, seed)
        Dim toPath As String = ArgValue(args, "--to")
        ' Provisioning accepts only a SQLite file path: a missing --to or a connection string
        ' containing "=" is a usage error before any keystore or file work.
        If String.IsNullOrWhiteSpace(toPath) OrElse toPath.Contains("=") Then
            Console.WriteLine("usage: --provision-uat [smoke|standard|full] [--rng N] " &
                "--to <sqlite .db> [--workshop ""<name>""]")
            Return 2
        End If

        Dim workshop As String = ArgValue(args, "--workshop")
        ' Without --workshop, the sentinel name marks the corpus as test data, and it is
        ' printed on the Recovery Key and in the hand-off.
        If String.IsNullOrWhiteSpace(workshop) Then workshop = "WLP UAT -- SENTINEL TEST DATA (do not use)"

        ' One timestamp is shared by the renamed corpus, the Recovery Key PDF and the config
        ' backup, so the artefacts of a single run can be matched by name.
        Dim stamp As String = DateTime.Now.ToString("yyyyMMdd-HHmmss")

        ' 1. Key: acquire (or GENERATE, on a genuine first run [WA-9]) the
        '    machine-keystore key BEFORE anything is created, so the fresh
        '    corpus is created ENCRYPTED with it and the config pointed at it
        '    opens with the SAME key. The key never reaches config.json and
        '    no database without its key may reach the config [D-61].
        Dim key As String
        Try
            ' Exists is read before Acquire because Acquire may create the keystore, and the
            ' log must say whether this run generated the key.
            Dim ks As New KeyStore(AppPaths.ConfigFolder)
            Dim existed As Boolean = ks.Exists()
            ' The passphrase stays in this local: it is used to create the corpus and the
            ' Recovery Key, and it is never written into the config.
            key = KeyStore.Acquire(AppPaths.ConfigFolder, False).DatabasePassphrase
            Console.WriteLine("keystore: " &
                If(existed, "loaded existing", "GENERATED (genuine first run)"))
        Catch ex As Exception
            Console.WriteLine("error: keystore acquire failed -- " & ex.Message)
            Return 2
        End Try

        ' 2. Rename any existing target aside - with its WAL companions,
        '    timestamped. Nothing discoverable is ever deleted.
        Dim replacedPath As String = Nothing
        ' The rename happens only after the key is in hand, so a keystore failure leaves any
        ' existing target exactly where it was.
        If File.Exists(toPath) Then
            ' The existing file keeps its name with a suffix, for example FRESH.db becomes
            ' FRESH.db.replaced-20240101-120000 in that format.
            replacedPath = toPath & ".replaced-" & stamp
            Try
                ' The main file moves before its companions, and companions are looked for
                ' only when the main file existed.
                File.Move(toPath, replacedPath)
                For Each companion As String In New String() {"-wal", "-shm"}
                    If File.Exists(toPath & companion) Then
                        File.Move(toPath & companion,
                                  replacedPath & companion)
                    End If
                Next
                Console.WriteLine("existing corpus renamed aside: " & replacedPath)
            Catch ex As Exception
                ' A failed move returns 2 before seeding, so the seed never writes over a
                ' corpus that could not be moved aside.
                Console.WriteLine("error: could not rename the existing target aside -- " & ex.Message)
                Return 2
            End Try
        End If

        ' 3. Seed the fresh corpus. This is the irreversible work; prove it
        '    completes and ALL invariants pass before anything else.
        Dim provider As SQLiteProvider
        Dim outcome As UatSeedOutcome
        Dim seedTimer As Stopwatch = Stopwatch.StartNew()
        Try
            ' The provider is created at the now-vacant path with the keystore key, so the
            ' fresh corpus is created encrypted with the key the app will use.
            provider = New SQLiteProvider(toPath, key)
            Dim seedProfile As UatProfile = UatProfile.Resolve(profileName)
            Console.WriteLine("seeding ENCRYPTED profile '" & seedProfile.Name &
                "' (rng " & seed.ToString() & ") -> " & toPath)
            outcome = New UatSeeder(provider, seed).Seed(seedProfile, Sub(s) Console.WriteLine(s))
        Catch ex As Exception
            Console.WriteLine("error: seed failed -- " & ex.Message)
            Console.WriteLine(ex.ToString())
            ' A seed failure leaves the config untouched and prints where the prior corpus
            ' went, so restoring it is a rename back.
            Console.WriteLine("(the prior corpus, if any, is preserved at " &
                If(replacedPath, "<none>") & ")")
            Return 2
        End Try
        seedTimer.Stop()

        ' The profile is resolved again from the same name for the report, because the one
        ' used for seeding lives only inside the try block.
        Dim profile As UatProfile = UatProfile.Resolve(profileName)
        Dim invariantResults As List(Of InvariantResult) = New UatInvariants(provider).Verify()
        Dim report As UatSeedReport = UatSeedReport.Compose(provider, profile, seed, outcome,
            invariantResults, seedTimer.ElapsedMilliseconds)
        ' The seed report PDF is written even when invariants fail, so a failed corpus still
        ' leaves a reviewable artefact.
        WriteArtifacts(report, profile, seed)
        Console.WriteLine(report.Text)

        ' NOTHING is pointed and nothing is a hand-off unless everything passes.
        If Not report.AllInvariantsPass Then
            Console.WriteLine("ABORT: invariants FAILED -- config left untouched; " &
                "new (suspect) corpus at " & toPath & "; prior corpus preserved at " &
                If(replacedPath Is Nothing, "<none>", replacedPath) &
                " (rename it back to restore).")
            Return 1
        End If

        ' 4. Print the Recovery Key now - the ONE moment a fresh key can be
        '    shown - and write it beside the seed report.
        Dim recoveryPdf As String = "(failed)"
        Dim recoveryKeyText As String = ""
        Try
            ' The Recovery Key text is derived from the same key and workshop name; a failure
            ' here or in the PDF write does not stop the config from being pointed.
            recoveryKeyText = RecoveryKeyService.EnsureRecoveryKey(key, workshop)
            recoveryPdf = Path.Combine(AppPaths.ReportsFolder,
                "UAT-RecoveryKey-" & stamp & ".pdf")
            RecoveryKeyService.WritePdf(recoveryPdf, workshop, recoveryKeyText)
        Catch ex As Exception
            Console.WriteLine("warning: Recovery Key print failed -- " & ex.Message)
        End Try

        ' 5. Point the config - last, after everything above is proven.
        Dim configBak As String = "(none -- fresh config)"
        Try
            ' A backup is taken only when a config file already exists; otherwise the hand-off
            ' reports a fresh config, and there is no file to restore.
            If File.Exists(AppPaths.ConfigFile) Then
                configBak = AppPaths.ConfigFile & ".pre-uat-" & stamp & ".bak"
                ' The copy overwrites a backup of the same name, which can only come from
                ' another run in the same second.
                File.Copy(AppPaths.ConfigFile, configBak, True)
            End If
            ' Load, change and Save keep every other config setting as it was and change only
            ' the provider, the database path and the first-run flag.
            Dim cfg As AppConfig = ConfigService.Load()
            cfg.DatabaseProvider = "SQLite"
            cfg.SQLiteDatabasePath = toPath
            cfg.FirstRunComplete = True
            ConfigService.Save(cfg)
        Catch ex As Exception
            ' A config failure returns 2 after the corpus, the artefacts and the Recovery Key
            ' already exist, and the printed backup path can be used to restore.
            Console.WriteLine("error: could not point config -- " & ex.Message)
            Return 2
        End Try

        Console.WriteLine("")
        Console.WriteLine("=== UAT RESTART -- HAND-OFF (HOLD for the owner) ===")
        Console.WriteLine("Database    : " & toPath)
        Console.WriteLine("              encrypted at rest; the app opens it transparently via the machine keystore.")
        Console.WriteLine("Login       : uatseeder / Pass-1234   (Owner)")
        ' The report path is rebuilt with the same name pattern WriteArtifacts uses, not read
        ' from it, so it is printed even when that PDF could not be written.
        Console.WriteLine("Invariants  : all " & CStr(10) &
            " GREEN -- report: " & Path.Combine(AppPaths.ReportsFolder,
            "UatSeed-" & profile.Name & "-rng" & seed.ToString() & ".pdf"))
        ' An empty line here means the Recovery Key step failed and its warning was printed
        ' above.
        Console.WriteLine("Recovery Key: " & recoveryKeyText)
        Console.WriteLine("Recovery PDF: " & recoveryPdf)
        Console.WriteLine("Config bkup : " & configBak)
        Console.WriteLine("              REVERT: restore that file over " & AppPaths.ConfigFile &
            " to un-point the config.")
        If replacedPath IsNot Nothing Then
            Console.WriteLine("Prior corpus: " & replacedPath &
                "   (safe to delete once UAT is under way)")
        End If
        Console.WriteLine("REMINDER    : this database is SENTINEL-MARKED TEST DATA (workshop '" &
            workshop & "') -- NOT real customer data.")
        Return 0
    End Function

    ' -- Output helpers ---------------------------------------------------

    ''' <summary>
    ''' Prints one line per invariant and returns the all-pass flag.
    ''' </summary>
    Private Shared Function ReportInvariants(results As List(Of InvariantResult)) As Boolean
        For Each r As InvariantResult In results
            Console.WriteLine("  " & If(r.Ok, "PASS", "FAIL") & "  " & r.Name &
                " -- " & r.Detail)
        Next
        ' The pass flag comes from UatInvariants.AllPass rather than from the lines printed,
        ' so it matches the rule used by Run and by the seed report.
        Return UatInvariants.AllPass(results)
    End Function

    ''' <summary>
    ''' The [WA-5] DISPLAY surface read directly off a corpus: billed
    ''' (S TotalAmount), receivables (open balance), receipts, expenses
    ''' and the WIP ledger [D-60]. A read-only --verify-uat-db reports
    ''' them as found on the schema at hand.
    ''' </summary>
    Private Shared Sub PrintDisplaySums(provider As IDbProvider, label As String)
        ' Each entry pairs a display label with the scalar query that produces it.
        Dim sums As New List(Of String())
        sums.Add({"billed (S TotalAmount)", "SELECT SUM(TotalAmount) FROM tblInvoices"})
        ' Receivables count only Unpaid and PartPaid invoices, as total minus amount paid per
        ' invoice.
        sums.Add({"receivables (open balance)",
                  "SELECT SUM(TotalAmount - AmountPaid) FROM tblInvoices " &
                  "WHERE InvoiceStatus IN ('Unpaid','PartPaid')"})
        sums.Add({"receipts (non-void payments)",
                  "SELECT SUM(Amount) FROM tblPayments WHERE IsVoided = 0"})
        sums.Add({"expenses (non-void)",
                  "SELECT SUM(Amount) FROM tblExpenses WHERE IsVoided = 0"})
        sums.Add({"WIP ledger (S Amount)", "SELECT SUM(Amount) FROM tblJobCostLedger"})

        Console.WriteLine("  [WA-5] display sums (" & label & "):")
        For Each row As String() In sums
            ' Every query is a plain SUM read, so this runs on a read-only provider without
            ' writing.
            Dim v As Object = provider.ExecuteScalar(row(1))
            ' SUM over no matching rows yields NULL, shown as (null) rather than 0.00; other
            ' values use N2 in the current culture, for example 1234.5 as 1,234.50 under
            ' en-US.
            Dim rendered As String = If(v Is Nothing OrElse Convert.IsDBNull(v),
                "(null)", Convert.ToDecimal(v).ToString("N2"))
            ' Labels are padded to 34 characters so the equals signs line up in a column.
            Console.WriteLine("    " & row(0).PadRight(34) & " = " & rendered)
        Next
    End Sub

    ''' <summary>
    ''' The reviewable artefacts [D-61]: the seed report text <c>.log</c>
    ''' in the logs folder and the table-style <c>.pdf</c> through the
    ''' existing report renderer (<see cref="TabularReportDocument"/> via
    ''' <c>UatSeedReport.Data</c>) in the reports folder. Best effort: an
    ''' artefact failure is reported, never thrown.
    ''' </summary>
    Private Shared Sub WriteArtifacts(report As UatSeedReport, profile As UatProfile, seedN As Integer)
        Try
            ' The folders are ensured first so that a fresh machine does not fail on a missing
            ' logs or reports directory.
            AppPaths.EnsureAllFolders()
            ' The stem is built from profile and seed only, for example standard-rng12345, so
            ' a rerun with the same arguments overwrites the previous log and PDF.
            Dim stem As String = profile.Name & "-rng" & seedN.ToString()
            File.WriteAllText(Path.Combine(AppPaths.LogsFolder, "UatSeed-" & stem & ".log"),
                report.Text, New UTF8Encoding(False))
            Dim pdfPath As String = Path.Combine(AppPaths.ReportsFolder, "UatSeed-" & stem & ".pdf")
            ' The PDF uses the report's tabular Data rather than its Text, so the log and the
            ' PDF show the same run in two forms.
            Dim pdfDocument As IDocument = New TabularReportDocument(report.Data)
            pdfDocument.GeneratePdf(pdfPath)
            Console.WriteLine("report PDF: " & pdfPath)
        Catch ex As Exception
            ' One catch covers both files, so when the PDF fails after the log is written, the
            ' log stays and only a warning is printed.
            Console.WriteLine("warning: could not write an artifact -- " & ex.Message)
        End Try
    End Sub

    ' -- Argument helpers -------------------------------------------------

    ''' <summary>The first argument naming a known profile; else standard.</summary>
    Private Shared Function PositionalProfile(args As String()) As String
        ' Every argument is checked, including values that follow flags, and the first one
        ' matching a profile name wins.
        For i As Integer = 0 To args.Length - 1
            Dim candidate As String = args(i)
            If String.Equals(candidate, "smoke", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(candidate, "standard", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(candidate, "full", StringComparison.OrdinalIgnoreCase) Then
                ' The result is lower-cased, so FULL and full give the same profile and the
                ' same artefact names.
                Return candidate.ToLowerInvariant()
            End If
        Next
        Return "standard"
    End Function

    ''' <summary>The value following a flag, or Nothing.</summary>
    Private Shared Function ArgValue(args As String(), flag As String) As String
        ' The loop stops one short of the end, so a flag given as the last argument has no
        ' value and yields Nothing; for {"--rng","7"} it returns "7".
        For i As Integer = 0 To args.Length - 2
            ' Flags match without regard to case, and only the first occurrence counts.
            If String.Equals(args(i), flag, StringComparison.OrdinalIgnoreCase) Then
                Return args(i + 1)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>Creates the SQL Server database if it does not exist.</summary>
    Friend Shared Sub EnsureSqlServerDatabase(cs As String)
        Dim builder As New Data.SqlClient.SqlConnectionStringBuilder(cs)
        Dim target As String = builder.InitialCatalog
        ' With no Initial Catalog, or with master itself named, there is nothing to create,
        ' and the provider connects as given.
        If String.IsNullOrWhiteSpace(target) OrElse
           String.Equals(target, "master", StringComparison.OrdinalIgnoreCase) Then
            Return
        End If
        ' The builder is switched to master so the same server and credentials can create the
        ' target database, which need not exist yet.
        builder.InitialCatalog = "master"
        Using masterConn As New Data.SqlClient.SqlConnection(builder.ConnectionString)
            masterConn.Open()
            Using cmd As Data.SqlClient.SqlCommand = masterConn.CreateCommand()
                cmd.CommandText =
                    "IF DB_ID(@n) IS NULL BEGIN DECLARE @sql nvarchar(300) = " &
                    "N'CREATE DATABASE ' + QUOTENAME(@n); EXEC(@sql); END"
                cmd.Parameters.AddWithValue("@n", target)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>A connection string with any password blanked out.</summary>
    Private Shared Function Redact(cs As String) As String
        Try
            ' Re-serialising through the builder can change key spelling and order from the
            ' input, but every value other than the password is kept.
            Dim b As New Data.SqlClient.SqlConnectionStringBuilder(cs)
            If Not String.IsNullOrEmpty(b.Password) Then b.Password = "***"
            Return b.ConnectionString
        Catch
            ' A string the builder cannot parse is returned unchanged.
            Return cs
        End Try
    End Function

End Class
