Imports Microsoft.Data.Sqlite

''' <summary>
''' v2.0 Step 9 (Phase C) — Stress &amp; Performance harness. The headless
''' <c>--stress-test</c> mode (alongside <c>--verify</c>, <c>--seed-uat</c>,
''' <c>--parity</c>). It MEASURES a target that was seeded beforehand with the
''' production-scale (<c>full</c>) tier against the five Key Performance Indicators.
''' It also ASSERTS the production invariants that matter once a large
''' <c>tblJobCostLedger</c> and job history exist. The checks are the KPI latency
''' table, the Concurrency Soak, the Backup and Migration Tool measured AT VOLUME,
''' and the keyed-open KDF cold-vs-pooled pair.
'''
''' It is a Tools-folder, dev-only tool. The target must already be seeded with the
''' 'full' tier. The harness drives the real services over that target, so some probes
''' write to it: a status change, payments and stock issues. A hard invariant failing
''' makes the process exit non-zero, exactly like <c>--verify</c>/<c>--parity</c>, so
''' CI and the regression session gate can enforce the invariant battery.
''' </summary>
Public NotInheritable Class StressHarness

    ''' <summary>KPI headline targets (milliseconds) — the five Phase-C latencies.</summary>
    Private Const SearchMs As Integer = 2000
    Private Const DashboardMs As Integer = 3000
    Private Const JobOpenSaveMs As Integer = 2000
    Private Const InvoiceGenMs As Integer = 3000
    Private Const ReportMs As Integer = 5000
    ''' <summary>The wall-clock cap for each report probe. It is a HANG DETECTOR
    ''' only: it turns a wedged report into a visible MISS line instead of an
    ''' indefinite hang.</summary>
    Private Const ReportCapMs As Integer = 5000

    ''' <summary>
    ''' Shared by every probe on the calling thread. The report battery and NewProvider avoid this
    ''' provider and open their own connections to the same target.
    ''' </summary>
    Private ReadOnly _db As IDbProvider
    ''' <summary>
    ''' The raw --target value: a SQL Server connection string or a SQLite file path. It is kept so
    ''' that fresh providers, the keyed-open probes, backup and migration can all reach the same
    ''' database again.
    ''' </summary>
    Private ReadOnly _targetSpec As String
    Private ReadOnly _isSqlite As Boolean
    ''' <summary>
    ''' The --key value, or Nothing when the flag is absent. It is passed unchanged to every SQLite
    ''' open and to the backup, and an empty key makes the keyed-open probe skip itself.
    ''' </summary>
    Private ReadOnly _key As String
    ''' <summary>
    ''' Latency lines collected in call order. They are handed to StressReport.Compose after all
    ''' measurements finish.
    ''' </summary>
    Private ReadOnly _timings As New List(Of TimingResult)()
    ''' <summary>
    ''' Hard invariant outcomes. Any False entry here is what drives the non-zero exit code.
    ''' </summary>
    Private ReadOnly _hard As New List(Of InvariantResult)()

    Private Sub New(provider As IDbProvider, targetSpec As String, isSqlite As Boolean, key As String)
        _db = provider
        _targetSpec = targetSpec
        _isSqlite = isSqlite
        _key = key
    End Sub

    ''' <summary>A FRESH provider over the same target, for off-thread (parallel) work.</summary>
    Private Function NewProvider() As IDbProvider
        ' The choice follows the same _isSqlite flag that Run derived from the spec. A worker
        ' thread therefore reaches the same kind of database as _db, with the same key.
        If _isSqlite Then Return New SQLiteProvider(_targetSpec, _key)
        Return New SqlServerProvider(_targetSpec)
    End Function

    ''' <summary>Entry point for <c>--stress-test</c>. Returns the process exit code
    ''' (0 = every hard invariant held, 1 = an invariant failed, 2 = setup error).</summary>
    Public Shared Function Run(args As String()) As Integer
        ' Flags may appear in any order and match case-insensitively. --target is the only
        ' required one.
        Dim targetSpec = ArgValue(args, "--target")
        Dim toSpec = ArgValue(args, "--to")
        Dim key = ArgValue(args, "--key")
        Dim soakMinutes As Integer = 0
        Dim soakArg = ArgValue(args, "--soak-minutes")
        ' A value that does not parse leaves soakMinutes at 0, because TryParse writes 0 on
        ' failure. A zero or negative value skips the soak below.
        If soakArg IsNot Nothing Then Integer.TryParse(soakArg, soakMinutes)

        If String.IsNullOrWhiteSpace(targetSpec) Then
            Console.WriteLine("usage: --stress-test --target <sqlite .db | sql server CS> [--to <localdb CS>] [--soak-minutes N]")
            Console.WriteLine("       (seed the target first with: --seed-uat full --to <target>)")
            Return 2
        End If

        ' Open the target provider. A spec containing "=" is a SQL Server
        ' connection string; anything else is a SQLite file path. SQLite is opened
        ' with the key so a KEYED target is measured encrypted.
        Dim provider As IDbProvider
        Dim isSqlite As Boolean
        Dim jobs As Long
        Try
            ' Any spec containing '=' is treated as a SQL Server connection string, and everything
            ' else as a SQLite path. A key supplied with a SQL Server spec is never used.
            If targetSpec.Contains("=") Then
                provider = New SqlServerProvider(targetSpec)
                isSqlite = False
            Else
                provider = New SQLiteProvider(targetSpec, key)
                isSqlite = True
            End If
            ' The seeder must have run first (tblJobCards is the canary: verify a
            ' seeded target is present before measuring). This first query is also where a
            ' target that cannot be reached or opened fails.
            jobs = Convert.ToInt64(provider.ExecuteScalar("SELECT COUNT(*) FROM tblJobCards"))
        Catch ex As Exception
            Console.WriteLine("error: cannot open target -- " & ex.Message)
            Return 2
        End Try

        ' An empty job table means the 'full' tier was never seeded. The run stops with exit code
        ' 2 instead of timing queries over empty tables.
        If jobs = 0 Then
            Console.WriteLine("error: target has no seeded data. Seed it first: --seed-uat full --to <target>")
            Return 2
        End If
        Console.WriteLine("stress target: " & provider.ProviderName & "  jobs=" & jobs)

        Dim harness As New StressHarness(provider, targetSpec, isSqlite, key)
        If isSqlite Then Console.WriteLine("encryption: " & If(String.IsNullOrEmpty(key), "PLAINTEXT", "ENCRYPTED (keyed target)"))

        ' A single stopwatch spans every measurement, the soak included. Its total is passed to
        ' the report as the overall run time.
        Dim sw = Stopwatch.StartNew()
        ' ── KPI latency table + volume-only invariants ───────────────────────
        harness.MeasureSearch()
        harness.MeasureDashboard()
        harness.MeasureJobOpenSave()
        harness.MeasureInvoiceGeneration()
        harness.MeasureReports()
        harness.MeasureCsvExports()
        If isSqlite Then
            ' Backup + migration take a SQLite source, so a SQL Server stress run
            ' measures the server-side KPIs only.
            harness.MeasureKeyedOpenColdVsPooled()
            harness.MeasureBackupAndRestore(targetSpec)
            ' Migration writes into a SQL Server target, so it runs only on
            ' demand (--to): a developer points it at an empty scratch LocalDB and
            ' it is the authoritative AT-VOLUME migration proof.
            If Not String.IsNullOrWhiteSpace(toSpec) Then
                harness.MeasureMigrationAtVolume(targetSpec, toSpec)
            End If
        Else
            Console.WriteLine("note: backup + SQLite→SQL Server migration are SQLite-source only (skipped on a SQL Server target).")
        End If
        If soakMinutes > 0 Then
            ' The Concurrency Soak is designed for SQL Server (LocalDB); on a
            ' SQLite target it is recorded as skipped.
            If isSqlite Then
                Console.WriteLine("note: concurrency soak is designed for SQL Server (LocalDB); skipping on a SQLite target.")
                ' The skip is recorded as a passing invariant, so a SQLite run with --soak-minutes
                ' set still exits 0 if everything else holds.
                harness._hard.Add(New InvariantResult("Concurrency soak (LocalDB)", True, "skipped -- SQLite target"))
            Else
                harness.RunConcurrencySoak(soakMinutes)
            End If
        Else
            Console.WriteLine("note: --soak-minutes 0 -> concurrency soak not run.")
        End If
        sw.Stop()

        ' The report receives the count, the timing list and the hard list together. The exit code
        ' depends only on report.AllHardPass, so a missed latency target alone does not make the
        ' process fail.
        Dim report = StressReport.Compose(provider, harness._timings.Count, harness._timings, harness._hard, sw.ElapsedMilliseconds)
        ' Artifacts are written before the text is printed. A failure to write them is only a
        ' warning and never changes the exit code.
        WriteArtifacts(report, provider)
        Console.WriteLine(report.Text)
        Return If(report.AllHardPass, 0, 1)
    End Function

    ' ───────────────────────────────  KPI MEASUREMENTS  ─────────────────────────────

    ''' <summary>Global search over plate and surname tokens. A fixed battery of
    ''' probes is run, and the WORST observed latency is recorded against the
    ''' 2s target.</summary>
    Private Sub MeasureSearch()
        Dim probes As New List(Of String)()
        ' The fixed seed 1 makes the 20 probe strings identical on every run, so results from
        ' different runs are comparable.
        Dim rng As New Random(1)
        For i = 0 To 9
            ' Each pass adds one surname and then one plate code, so the list alternates name,
            ' plate, name, plate, for 10 of each.
            probes.Add(UatRandom.LastNames(rng.Next(UatRandom.LastNames.Length)))
            probes.Add(UatRandom.PlateCodes(rng.Next(UatRandom.PlateCodes.Length)))
        Next
        Dim svc As New SearchService(_db)
        ' Only the maximum across the 20 searches is kept. For example, probe times of 40, 900 and
        ' 120 ms record 900 against the 2000 ms target.
        Dim worst As Long = 0
        For Each q In probes
            Dim sw = Stopwatch.StartNew()
            svc.Search(q)
            sw.Stop()
            If sw.ElapsedMilliseconds > worst Then worst = sw.ElapsedMilliseconds
        Next
        AddTiming("global search (worst of 20 probes: plate/phone/name)", worst, SearchMs)
    End Sub

    ''' <summary>Dashboard widgets on a seeded DB = the open-job count, total
    ''' work-in-progress, outstanding debt, low-stock and recent sales — the same
    ''' reads the launch dashboard performs.</summary>
    Private Sub MeasureDashboard()
        ' All five widget reads sit inside one stopwatch, so the recorded time is their sum. The
        ' query results, including wip, are discarded because only latency matters here.
        Dim sw = Stopwatch.StartNew()
        _db.ExecuteScalar("SELECT COUNT(*) FROM tblJobCards WHERE CurrentStatus NOT IN ('Closed','Cancelled','Delivered')")
        Dim wip = New JobCostService(_db).GetTotalWip()
        _db.ExecuteScalar("SELECT SUM(TotalAmount - AmountPaid) FROM tblInvoices WHERE InvoiceStatus IN ('Unpaid','PartPaid')")
        _db.ExecuteScalar("SELECT COUNT(*) FROM tblInventoryItems WHERE QuantityOnHand <= ReorderLevel")
        _db.ExecuteScalar("SELECT SUM(Amount) FROM tblPayments WHERE IsVoided = 0 AND PaymentDate >= '2026-06-01'")
        sw.Stop()
        AddTiming("dashboard widgets (open jobs / WIP / debtors / low stock / recent sales)", sw.ElapsedMilliseconds, DashboardMs)
    End Sub

    ''' <summary>Open a fully-populated job (header, status history, cost ledger) and
    ''' save a status change. This is the read-then-transition-write pair a mechanic
    ''' actually does. The open uses the lowest JobCardId row.</summary>
    Private Sub MeasureJobOpenSave()
        ' The job that is opened is the lowest JobCardId of any status. It can differ from the job
        ' that is transitioned below.
        Dim jobId = Convert.ToInt64(_db.ExecuteScalar("SELECT MIN(JobCardId) FROM tblJobCards"))
        Dim svc As New JobCardService(_db)
        Dim sw = Stopwatch.StartNew()
        ' Open: load the header + the full child set the editor binds.
        Dim repo As New JobCardRepository(_db)
        repo.GetById(jobId)
        _db.ExecuteQuery("SELECT * FROM tblJobStatusHistory WHERE JobCardId = @a", jobId)
        _db.ExecuteQuery("SELECT * FROM tblJobCostLedger WHERE JobCardId = @a", jobId)
        ' Save: a status transition (on an Opened job) — the write half of the pair.
        Dim openedId = _db.ExecuteScalar("SELECT MIN(JobCardId) FROM tblJobCards WHERE CurrentStatus = 'Opened'")
        ' When no Opened job remains, the query returns DBNull and only the read half is timed.
        Dim saveOk As Boolean = True
        If openedId IsNot Nothing AndAlso Not Convert.IsDBNull(openedId) Then
            Try
                svc.ChangeStatus(Convert.ToInt64(openedId), "AwaitingInspection", 1, "Stress", Nothing, Nothing)
            Catch ex As Exception
                saveOk = False
                Console.WriteLine("  job save probe error: " & ex.Message)
            End Try
        End If
        sw.Stop()
        AddTiming("job open (full detail) + save (status change)" & If(saveOk, "", " -- save FAILED"), sw.ElapsedMilliseconds, JobOpenSaveMs)
    End Sub

    ''' <summary>Invoice PDF generation for a seeded invoice — the print/preview path.</summary>
    Private Sub MeasureInvoiceGeneration()
        Dim invId = _db.ExecuteScalar("SELECT MIN(InvoiceId) FROM tblInvoices")
        ' When the invoice table is empty, no timing line is added for this KPI at all.
        If invId Is Nothing OrElse Convert.IsDBNull(invId) Then Return
        ' A GUID in the file name keeps concurrent or repeated runs from colliding on the same
        ' temp PDF.
        Dim path = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "WLPStress_inv_" & Guid.NewGuid().ToString("N") & ".pdf")
        Dim sw = Stopwatch.StartNew()
        Try
            Call New BillingPrintService(_db).GenerateInvoicePdf(Convert.ToInt64(invId), path)
        Catch ex As Exception
            Console.WriteLine("  invoice-gen probe error: " & ex.Message)
        Finally
            ' The delete runs inside the stopwatch, so file cleanup counts toward the invoice
            ' latency.
            Try
                If System.IO.File.Exists(path) Then System.IO.File.Delete(path)
            Catch
            End Try
        End Try
        sw.Stop()
        AddTiming("invoice PDF generation", sw.ElapsedMilliseconds, InvoiceGenMs)
    End Sub

    ''' <summary>v2.0 Step 9 — the FULL-HISTORY / volume report battery: EVERY report
    ''' that carries a 5s Phase-C latency bound. Each report is measured over its FULL
    ''' date range at the seeded volume, never a short slice, against the same
    ''' &lt;= 5s contract. WIP Summary, WIP Aging and Job Profitability are included
    ''' and run over the whole table.
    '''
    ''' Each report runs on its OWN fresh connection in its OWN thread and is
    ''' wall-clock WATCHDOGGED (Concurrency shape 5). A wedged report therefore never
    ''' hangs the harness; it is recorded as a MISS instead.
    ''' </summary>
    Private Sub MeasureReports()
        ' FULL history: spans every injected month (2025 migrated + 2026 synthetic).
        Dim dateFrom = "2025-01-01"
        Dim dateTo = "2026-07-08"
        Dim day = "2026-06-15"
        Dim month = "2026-06"
        ' The service-history probe uses the lowest CustomerId. On an empty customer table,
        ' Convert.ToInt64 of DBNull would throw here, before any report runs.
        Dim custId = Convert.ToInt64(_db.ExecuteScalar("SELECT MIN(CustomerId) FROM tblCustomers"))

        ' Pairs are kept in a list, not a dictionary, so probes run and report in the order they
        ' are added and duplicate names would be allowed.
        Dim probes As New List(Of KeyValuePair(Of String, Action(Of ReportService)))()
        probes.Add(NewProbe("Daily sales", Sub(rs) rs.DailySales(day)))
        probes.Add(NewProbe("Cashier closing", Sub(rs) rs.CashierClosing(day)))
        probes.Add(NewProbe("Payment-method summary", Sub(rs) rs.PaymentMethodSummary(dateFrom, dateTo)))
        probes.Add(NewProbe("Debtors", Sub(rs) rs.Debtors()))
        probes.Add(NewProbe("Open jobs", Sub(rs) rs.OpenJobs()))
        probes.Add(NewProbe("Completed jobs", Sub(rs) rs.CompletedJobs(dateFrom, dateTo)))
        probes.Add(NewProbe("Job status board", Sub(rs) rs.JobStatusBoard()))
        probes.Add(NewProbe("Inventory valuation", Sub(rs) rs.InventoryValuation()))
        probes.Add(NewProbe("Low stock", Sub(rs) rs.LowStock()))
        probes.Add(NewProbe("Parts issued", Sub(rs) rs.PartsIssued(dateFrom, dateTo)))
        probes.Add(NewProbe("Parts profit", Sub(rs) rs.PartsProfit(dateFrom, dateTo)))
        probes.Add(NewProbe("Technician performance", Sub(rs) rs.TechnicianPerformance(dateFrom, dateTo)))
        probes.Add(NewProbe("Service history", Sub(rs) rs.ServiceHistory(custId)))
        probes.Add(NewProbe("Monthly revenue", Sub(rs) rs.MonthlyRevenue(month)))
        probes.Add(NewProbe("Audit-log extract", Sub(rs) rs.AuditLogExtract(dateFrom, dateTo)))
        ' v2.0 Step 9 full-history battery — the formerly-un-stressed reports.
        probes.Add(NewProbe("Cash Book (full history)", Sub(rs) rs.CashBook(dateFrom, dateTo)))
        probes.Add(NewProbe("Owner daily closing", Sub(rs) rs.OwnerDailyClosing(day)))
        ' Whole-table aggregates, run over the FULL history as a volume proof.
        probes.Add(NewProbe("WIP summary", Sub(rs) rs.WipSummary()))
        probes.Add(NewProbe("WIP aging (full history)", Sub(rs) rs.WipAging()))
        probes.Add(NewProbe("Job profitability", Sub(rs) rs.JobProfitability()))
        probes.Add(NewProbe("Write-off report", Sub(rs) rs.WriteOffReport(dateFrom, dateTo)))

        For Each probe In probes
            ' The ReportService and its fresh provider are built inside the watchdogged lambda.
            ' Connection opening therefore counts toward each report's time and runs on the worker
            ' thread, away from _db.
            Dim elapsed = RunWithTimeout(Sub() probe.Value.Invoke(New ReportService(NewProvider())), ReportCapMs)
            ' ReportCapMs equals ReportMs (both 5000). A watchdog hit returns 5001, which always
            ' prints as a MISS against the 5000 target.
            AddTiming("report: " & probe.Key, elapsed, ReportMs)
        Next
    End Sub

    ''' <summary>
    ''' This only shortens the generic constructor so that the probe list reads one report per line.
    ''' </summary>
    Private Shared Function NewProbe(name As String, f As Action(Of ReportService)) As KeyValuePair(Of String, Action(Of ReportService))
        Return New KeyValuePair(Of String, Action(Of ReportService))(name, f)
    End Function

    ''' <summary>Wall-clock-watchdogged measurement (Concurrency shape 5). The action
    ''' runs on its OWN thread; if it completes within capMs the real elapsed time is
    ''' returned, else capMs+1 (a HANG, recorded against the KPI target so the result
    ''' FAILs visibly instead of wedging the harness).</summary>
    Private Function RunWithTimeout(action As Action, capMs As Integer) As Long
        ' Timing starts before the thread is created, so thread start-up is included in the
        ' measured latency.
        Dim sw = Stopwatch.StartNew()
        Dim completed As Boolean = False
        Dim t As New Threading.Thread(
            Sub()
                Try
                    ' An exception inside the action is printed and completed stays False, so a
                    ' report that throws is recorded as a miss, not as a fast completion.
                    action()
                    completed = True
                Catch ex As Exception
                    Console.WriteLine("  report probe error: " & ex.Message)
                End Try
            End Sub)
        ' A background thread lets the process exit even if a wedged report never returns.
        t.IsBackground = True
        t.Start()
        ' Join waits at most capMs. For example, a report that finishes in 1200 ms returns from
        ' Join at about 1200, and completed is True.
        t.Join(capMs)
        sw.Stop()
        ' The check reads the flag once after Join. A worker that finishes just after the cap is
        ' still reported as capMs + 1.
        If completed Then Return sw.ElapsedMilliseconds
        ' Watchdog elapsed with the worker still running -> a hang / wedge. Report
        ' the cap + 1 so it misses the target loudly (the worker thread is a
        ' background thread and dies with the process; it never blocks exit).
        Return capMs + 1L
    End Function

    ''' <summary>The four CSV exports stream the whole relevant range — they must
    ''' complete without error on the seeded DB.</summary>
    Private Sub MeasureCsvExports()
        Dim svc As New CsvExportService(_db)
        Dim sw = Stopwatch.StartNew()
        Dim ok As Boolean = True
        ' The four exports share one try block, so the first one that throws skips the rest and
        ' the time covers only the exports attempted.
        Try
            svc.ExportCustomers()
            svc.ExportInventory()
            svc.ExportPayments()
            svc.ExportDebtors()
        Catch ex As Exception
            ok = False
            Console.WriteLine("  CSV export error: " & ex.Message)
        End Try
        sw.Stop()
        ' The 15000 ms bound is set here, not as a class constant, and it covers all four exports
        ' together.
        AddTiming("CSV exports (customers/inventory/payments/debtors)", sw.ElapsedMilliseconds, 15000)
        _hard.Add(New InvariantResult("CSV exports complete without error", ok,
            If(ok, "all four exported", "an export threw")))
    End Sub

    ''' <summary>Keyed-open KDF (Key Derivation Function) cost on a keyed DB,
    ''' MEASURED both COLD (worst case) and POOLED (live UI dynamic):
    '''   • <b>COLD</b> (worst case): <c>Pooling=False</c> forces a fresh connection +
    '''     KDF on EVERY open — the cost of the first open after a cold start / a
    '''     never-seen key.
    '''   • <b>POOLED</b> (live UI): one warm keyed connection (KDF + pool binding
    '''     already paid), then re-open — steady-state, the path every later open takes.
    ''' Per-open time = (total Stopwatch time) / probes, for each of the two.</summary>
    Private Sub MeasureKeyedOpenColdVsPooled()
        ' This runs only on a SQLite target opened with a non-empty key. Otherwise it adds no
        ' timing lines, so a plaintext run has no keyed-open KPI.
        If Not _isSqlite OrElse String.IsNullOrEmpty(_key) Then Return
        Dim probes = 8
        ' ── COLD: Pooling=False -> every open pays the full KDF. ──
        Dim coldCs = (New SqliteConnectionStringBuilder() With {
            .DataSource = _targetSpec, .Password = _key, .Pooling = False}).ConnectionString
        ' Clearing drops every pooled connection from the earlier probes, so the cold series
        ' starts with no warm keyed connection anywhere in the process.
        SqliteConnection.ClearAllPools()
        Dim coldSw = Stopwatch.StartNew()
        For i = 1 To probes
            Using c As New SqliteConnection(coldCs)
                c.Open()
                Using cmd As New SqliteCommand("SELECT COUNT(*) FROM tblJobCards;", c)
                    cmd.ExecuteScalar()
                End Using
            End Using
        Next
        coldSw.Stop()
        ' Integer division truncates the average. For example, 1003 ms over 8 probes records 125
        ' ms per open.
        Dim coldMs = coldSw.ElapsedMilliseconds \ probes
        ' ── POOLED: Pooling=True -> open 1 is KDF+bind, the re-opens ride the pool. ──
        Dim pooledCs = (New SqliteConnectionStringBuilder() With {
            .DataSource = _targetSpec, .Password = _key, .Pooling = True}).ConnectionString
        ' Opening and then disposing the warm connection hands it back to the pool. The timed loop
        ' below then reuses it without paying the key derivation again.
        Using warm As New SqliteConnection(pooledCs)
            warm.Open()
            Using cmd As New SqliteCommand("SELECT 1;", warm)
                cmd.ExecuteScalar()
            End Using
        End Using
        Dim pooledSw = Stopwatch.StartNew()
        For i = 1 To probes
            Using c As New SqliteConnection(pooledCs)
                c.Open()
                Using cmd As New SqliteCommand("SELECT COUNT(*) FROM tblJobCards;", c)
                    cmd.ExecuteScalar()
                End Using
            End Using
        Next
        pooledSw.Stop()
        ' The same truncating average is used, so a fast pooled series under 8 ms in total records
        ' 0 ms per open.
        Dim pooledMs = pooledSw.ElapsedMilliseconds \ probes
        ' Both keyed-open lines use a 2000 ms bound per open, so cold and pooled are judged by the
        ' same threshold.
        AddTiming("keyed open COLD (fresh conn/probe, KDF each open -- worst case)", coldMs, 2000)
        AddTiming("keyed open POOLED (warm keyed pool, KDF amortised -- live UI)", pooledMs, 2000)
        Console.WriteLine("  keyed-open KDF cost: COLD=" & coldMs & " ms/open  vs  POOLED=" & pooledMs & " ms/open  (" & probes & " probes each)")
        ' Release the keyed pools so no pooled connection keeps holding the .db file
        ' during the backup that follows.
        SqliteConnection.ClearAllPools()
    End Sub

    ''' <summary>The SQLite online backup + round-trip restore AT VOLUME. The backup
    ''' (<c>BackupService.BackupSqlite</c>) is timed and must report success and a
    ''' passing integrity check. The KEYED backup is then reopened, and its job count
    ''' must equal the source's and its integrity must verify.</summary>
    Private Sub MeasureBackupAndRestore(sourcePath As String)
        ' The backup goes to a GUID-named file under the temp folder and is always deleted in the
        ' Finally below.
        Dim backupPath = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "WLPStress_bak_" & Guid.NewGuid().ToString("N") & ".db")
        Dim sw = Stopwatch.StartNew()
        ' The source path and key are passed straight through, so a keyed source yields a backup
        ' keyed with the same value. The round-trip below relies on that when it reopens the
        ' backup with _key.
        Dim result = BackupService.BackupSqlite(sourcePath, backupPath, _key)
        sw.Stop()
        AddTiming("SQLite online backup + integrity_check (full volume, NON-INTERACTIVE)", sw.ElapsedMilliseconds, 60000)
        ' Both Success and IntegrityOk must hold. The detail shows whole kilobytes, so 1,500,000
        ' bytes appears as 1464 KB.
        _hard.Add(New InvariantResult("Backup completed + integrity_check OK", result.Success AndAlso result.IntegrityOk,
            "size " & result.SizeBytes \ 1024 & " KB; " & result.Message))

        ' ROUND-TRIP: reopen the KEYED backup and count the job header.
        Dim matched As Boolean = False
        Dim detail As String = ""
        Try
            Dim bak As IDbProvider = New SQLiteProvider(backupPath, _key)
            Dim srcJobs = Convert.ToInt64(_db.ExecuteScalar("SELECT COUNT(*) FROM tblJobCards"))
            Dim bakJobs = Convert.ToInt64(bak.ExecuteScalar("SELECT COUNT(*) FROM tblJobCards"))
            ' A matching count alone is not enough: the backup must also pass VerifyIntegrity
            ' under the same key.
            matched = srcJobs = bakJobs AndAlso BackupService.VerifyIntegrity(backupPath, _key)
            detail = "source jobs " & srcJobs & " == backup jobs " & bakJobs
        Catch ex As Exception
            ' Any failure to open or count the backup leaves matched False, so the restore
            ' invariant fails with the exception message.
            detail = "restore open failed: " & ex.Message
        Finally
            Try
                ' Cleanup runs whether the round-trip succeeded or not. A delete failure is
                ' ignored so it cannot mask the invariant result.
                If System.IO.File.Exists(backupPath) Then System.IO.File.Delete(backupPath)
            Catch
            End Try
        End Try
        _hard.Add(New InvariantResult("Restore round-trip (reopen backup, counts match)", matched, detail))
    End Sub

    ''' <summary>The SQLite→SQL Server Data Migration Tool validation battery AT
    ''' VOLUME: migrate the full SQLite target into a (scratch) SQL Server database
    ''' and assert ALL validation invariants match. On the dev instance this is
    ''' heavy (the rows land in a SQL Server database); it is the authoritative
    ''' at-volume proof, run when a SQL Server connection is supplied (<c>--to</c>).</summary>
    Private Sub MeasureMigrationAtVolume(sourcePath As String, toCs As String)
        Console.WriteLine("migration at volume: SQLite full -> " & toCs & " ...")
        Try
            ' Creating or ensuring the destination database happens before the stopwatch starts,
            ' so only the copy and validation count toward the 600000 ms bound.
            UatSeedCli.EnsureSqlServerDatabase(toCs)
            Dim msw = Stopwatch.StartNew()
            Dim src As SQLiteProvider = New SQLiteProvider(sourcePath, _key)
            Dim dst As IDbProvider = New SqlServerProvider(toCs)
            ' Migrate returns a report whose RowsCopied, TablesCopied and AllValid feed both the
            ' timing label and the hard invariant.
            Dim rep = New DataMigrationService(src, dst).Migrate()
            msw.Stop()
            AddTiming("migration tool: SQLite full -> SQL Server (" & rep.RowsCopied & " rows)", msw.ElapsedMilliseconds, 600000)
            _hard.Add(New InvariantResult("Migration validation all-invariants matched at volume", rep.AllValid, rep.TablesCopied & " tables, " & rep.RowsCopied & " rows, valid=" & rep.AllValid))
        Catch ex As Exception
            ' On any exception no timing line is added. Only this failing invariant with the error
            ' message is recorded.
            _hard.Add(New InvariantResult("Migration validation all-invariants matched at volume", False, "error: " & ex.Message))
        End Try
    End Sub

    ''' <summary>Concurrency Soak. Six worker threads run for <paramref name="minutes"/>
    ''' against the seeded DB. Each drives a random mix of REAL operations: search,
    ''' the job status board report, taking a payment, a stock issue, and opening a
    ''' job. A deadlock victim backs off and RETRIES (shape 1/3). The harness ASSERTS
    ''' zero unrecovered deadlock-aborts, zero duplicate document numbers and zero
    ''' negative stock. On exit it re-runs the UAT invariants and asserts that WIP
    ''' integrity is green.</summary>
    Private Sub RunConcurrencySoak(minutes As Integer)
        Console.WriteLine("concurrency soak: 6 workers for " & minutes & " min ...")
        ' One UTC deadline is shared by all workers. Each checks it only between operations, so
        ' the soak can overrun by the length of the slowest operation in flight.
        Dim deadline = DateTime.UtcNow.AddMinutes(minutes)
        Dim totalOps As Integer = 0
        Dim unrecovered As Integer = 0
        ' This lock guards both totalOps and unrecovered, which all six workers increment.
        Dim lock As New Object()

        ' Workers drive REAL app operations; a deadlock (1205) aborts that op, which
        ' is RETRIED (recovery). An exhausted bounded retry counts against the
        ' zero-unrecovered invariant.
        Dim workers As New List(Of Threading.Thread)()
        For w = 0 To 5
            ' Copying the loop variable gives each closure its own index, so the workers seed
            ' their Random with 1000 through 1005 and stay reproducible.
            Dim widx = w
            Dim t As New Threading.Thread(Sub()
                                           Dim rng As New Random(1000 + widx)
                                           While DateTime.UtcNow < deadline
                                               ' The upper bound is exclusive, so kind ranges from
                                               ' 0 to 4. Kind 4 falls into the Case Else job open
                                               ' in DoSoakOp.
                                               Dim kind = rng.Next(0, 5)
                                               Dim ok As Boolean = DoSoakOp(kind, rng)
                                               SyncLock lock
                                                   totalOps += 1
                                                   If Not ok Then unrecovered += 1
                                               End SyncLock
                                           End While
                                       End Sub)
            t.IsBackground = True
            workers.Add(t)
        Next
        For Each t In workers : t.Start() : Next
        ' Join has no timeout. The run waits until every worker has passed the deadline and
        ' finished its last operation.
        For Each t In workers : t.Join() : Next

        Console.WriteLine("  soak ops=" & totalOps & " unrecovered=" & unrecovered)
        _hard.Add(New InvariantResult("Concurrency soak: zero unrecovered deadlock-aborts", unrecovered = 0,
            totalOps & " ops, " & unrecovered & " unrecovered"))

        ' Zero duplicate document numbers through the soak.
        Dim dupInv = Convert.ToInt64(_db.ExecuteScalar("SELECT COUNT(*) FROM (SELECT InvoiceNumber FROM tblInvoices GROUP BY InvoiceNumber HAVING COUNT(*) > 1) d"))
        Dim dupRcp = Convert.ToInt64(_db.ExecuteScalar("SELECT COUNT(*) FROM (SELECT ReceiptNumber FROM tblPayments GROUP BY ReceiptNumber HAVING COUNT(*) > 1) d"))
        _hard.Add(New InvariantResult("Concurrency soak: zero duplicate document numbers", dupInv = 0 AndAlso dupRcp = 0,
            "dup invoices " & dupInv & ", dup receipts " & dupRcp))
        ' Zero negative stock.
        Dim negStock = Convert.ToInt64(_db.ExecuteScalar("SELECT COUNT(*) FROM tblInventoryItems WHERE QuantityOnHand < 0"))
        _hard.Add(New InvariantResult("Concurrency soak: zero negative stock", negStock = 0, negStock & " items below zero"))
        ' WIP integrity GREEN afterwards (taken from the UAT invariant battery).
        Dim green = New UatInvariants(_db).Verify()
        ' The WIP check is found by a substring match on the invariant name. If UatInvariants
        ' reports nothing containing 'WIP integrity', no WIP line is added at all.
        Dim wipInv = green.Find(Function(x) x.Name.Contains("WIP integrity"))
        If wipInv IsNot Nothing Then
            _hard.Add(New InvariantResult("Concurrency soak: WIP integrity GREEN afterwards", wipInv.Ok, wipInv.Detail))
        End If
    End Sub

    ''' <summary>Run one soak operation of the given kind. On a deadlock (error 1205)
    ''' the victim aborts, and we back off briefly and RETRY (up to 4 attempts,
    ''' shapes 1/3). Returns False only when the op exhausts its bounded retries
    ''' unrecovered.</summary>
    Private Function DoSoakOp(kind As Integer, rng As Random) As Boolean
        Dim attempt As Integer = 0
        ' At most four attempts are made. Backoffs grow by 20 ms each, sleeping 20, 40, 60 and 80
        ' ms, so four straight deadlocks cost 200 ms of sleep before False is returned.
        While attempt < 4
            attempt += 1
            Try
                Select Case kind
                    ' Search, the status board and the job open are read-only. Kinds 2 and 3 are
                    ' the only soak operations that write.
                    Case 0 : Call New SearchService(_db).Search(UatRandom.LastNames(rng.Next(UatRandom.LastNames.Length)))
                    Case 1 : Call New ReportService(_db).JobStatusBoard()
                    Case 2 : SoakTakePayment(rng)
                    Case 3 : SoakIssueStock(rng)
                    ' The job open first reads the lowest JobCardId, then loads that job. Every
                    ' worker opening a job targets the same row.
                    Case Else : Call New JobCardRepository(_db).GetById(Convert.ToInt64(_db.ExecuteScalar("SELECT MIN(JobCardId) FROM tblJobCards")))
                End Select
                Return True
            Catch ex As Exception
                If IsDeadlock(ex) Then
                    Threading.Thread.Sleep(20 * attempt) ' brief backoff, then retry (shape 1)
                Else
                    ' Any non-deadlock exception counts as a successful operation. Only deadlocks
                    ' that survive every retry add to the unrecovered count.
                    Return True ' a non-deadlock business error is not the soak's concern
                End If
            End Try
        End While
        Return False ' bounded retries exhausted — unrecovered
    End Function

    Private Sub SoakTakePayment(rng As Random)
        ' Every call re-reads all unpaid and part-paid invoices, so concurrent workers may pick
        ' the same invoice and race to pay it.
        Dim dt = _db.ExecuteQuery("SELECT InvoiceId, CustomerId, TotalAmount, AmountPaid FROM tblInvoices WHERE InvoiceStatus IN ('Unpaid','PartPaid')")
        If dt.Rows.Count = 0 Then Return
        Dim r = dt.Rows(rng.Next(dt.Rows.Count))
        ' Outstanding is TotalAmount minus AmountPaid from the row just read. An invoice that is
        ' already settled or overpaid is skipped without error.
        Dim outstanding = Convert.ToDecimal(r("TotalAmount")) - Convert.ToDecimal(r("AmountPaid"))
        If outstanding <= 0 Then Return
        ' A quarter of the balance is paid, rounded to cents. For example, 200.00 outstanding pays
        ' 50.00, while 0.01 outstanding rounds to 0.00, so the next line pays the whole 0.01.
        Dim amt = Math.Round(outstanding * 0.25D, 2)
        If amt <= 0 Then amt = outstanding
        Dim payment As New Payment() With {.InvoiceId = Convert.ToInt64(r("InvoiceId")),
            .CustomerId = Convert.ToInt64(r("CustomerId")), .Amount = amt, .PaymentMethod = "Cash"}
        ' The fixed user id 1 and the name 'Stress' mark these payments as harness-made.
        Call New PaymentService(_db).TakePayment(payment, 1, "Stress")
    End Sub

    Private Sub SoakIssueStock(rng As Random)
        ' The lowest item with more than 5 on hand is chosen, so all workers issue from the same
        ' item until it drops to 5 and the next item takes over.
        Dim itemObj = _db.ExecuteScalar("SELECT MIN(InventoryItemId) FROM tblInventoryItems WHERE QuantityOnHand > 5")
        ' The job is the lowest one not yet closed, cancelled or delivered. If no item or no such
        ' job exists, the operation quietly does nothing.
        Dim jobObj = _db.ExecuteScalar("SELECT MIN(JobCardId) FROM tblJobCards WHERE CurrentStatus NOT IN ('Closed','Cancelled','Delivered')")
        If itemObj Is Nothing OrElse Convert.IsDBNull(itemObj) OrElse jobObj Is Nothing OrElse Convert.IsDBNull(jobObj) Then Return
        Dim issue As New StockIssue() With {.JobCardId = Convert.ToInt64(jobObj), .IssuedToName = "Stress",
            .Lines = New List(Of StockIssueLine) From {New StockIssueLine() With {.InventoryItemId = Convert.ToInt64(itemObj), .Quantity = 1D}}}
        ' Each call issues a quantity of exactly 1 to that job through the real inventory service.
        Call New InventoryService(_db).IssueToJob(issue, 1, "Stress")
    End Sub

    Private Shared Function IsDeadlock(ex As Exception) As Boolean
        ' SQL Server reports a deadlock victim as error number 1205.
        Dim sqlEx = TryCast(ex, SqlClient.SqlException)
        If sqlEx IsNot Nothing AndAlso sqlEx.Number = 1205 Then Return True
        ' Any other exception counts as a deadlock when its message contains 'deadlock' in any
        ' letter case, which also covers wrapped exceptions whose inner cause is not a
        ' SqlException.
        Return ex.Message.IndexOf("deadlock", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    Private Sub AddTiming(name As String, ms As Long, thresholdMs As Integer)
        _timings.Add(New TimingResult() With {.Name = name, .Ms = ms, .ThresholdMs = thresholdMs})
        ' A time equal to the threshold prints OK. This uses the same rule as TimingResult.Ok, so
        ' the console and the report agree.
        Console.WriteLine("  " & If(ms <= thresholdMs, "OK  ", "MISS") & "  " & (ms & " ms").PadRight(10) & " (<= " & thresholdMs & ")  " & name)
    End Sub

    Private Shared Sub WriteArtifacts(report As StressReport, provider As IDbProvider)
        Try
            ' The log and reports folders are created before writing. Any failure in this block,
            ' including PDF generation, becomes a console warning only.
            AppPaths.EnsureAllFolders()
            Dim tag = provider.ProviderName
            ' File names use only the provider name, so each run overwrites the previous run's log
            ' and PDF for that provider.
            Dim logPath = System.IO.Path.Combine(AppPaths.LogsFolder, "Stress-" & tag & ".log")
            ' The log is written as UTF-8 without a byte-order mark.
            System.IO.File.WriteAllText(logPath, report.Text, New System.Text.UTF8Encoding(False))
            Dim pdfPath = System.IO.Path.Combine(AppPaths.ReportsFolder, "Stress-" & tag & ".pdf")
            ' The PDF is rendered from report.Data through QuestPDF's GeneratePdf extension,
            ' called here in its static form.
            QuestPDF.Fluent.GenerateExtensions.GeneratePdf(New TabularReportDocument(report.Data), pdfPath)
            Console.WriteLine("stress report PDF: " & pdfPath)
        Catch ex As Exception
            Console.WriteLine("warning: could not write a stress artifact -- " & ex.Message)
        End Try
    End Sub

    Private Shared Function ArgValue(args As String(), flag As String) As String
        ' The loop stops one short of the end because a flag needs a following value. A flag given
        ' as the last argument returns Nothing, and the first occurrence wins.
        For i = 0 To args.Length - 2
            If String.Equals(args(i), flag, StringComparison.OrdinalIgnoreCase) Then Return args(i + 1)
        Next
        Return Nothing
    End Function

    ''' <summary>One Phase-C latency line: the measured time against its KPI target.</summary>
    Private NotInheritable Class TimingResult
        Public Property Name As String
        Public Property Ms As Long
        Public Property ThresholdMs As Integer
        Public ReadOnly Property Ok As Boolean
            Get
                ' Equal counts as passing. For example, 2000 ms against 2000 passes and 2001
                ' fails.
                Return Ms <= ThresholdMs
            End Get
        End Property
    End Class

End Class
