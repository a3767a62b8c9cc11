''' <summary>
''' Integration coverage for the [UAT-FAB] fabrication tooling [WA-6]:
''' seeds a corpus through UatSeeder and runs the full invariant
''' catalogue against it. It is a <see cref="TestSuiteBase"/> suite. The
''' checks <b>prove</b> a seeded corpus passes all invariants, that both
''' lanes, the write-offs and the voids are produced, and that the same
''' <c>--rng</c> seed is reproducible on fresh temp SQLite corpora.
''' </summary>
Partial Public NotInheritable Class UatSeederTest
    Inherits TestSuiteBase

    Public Overrides ReadOnly Property Name As String
        Get
            ' This name labels the suite among the other TestSuiteBase suites.
            Return "UatSeeder"
        End Get
    End Property

    Protected Overrides Sub RunChecks(provider As IDbProvider)
        ' The tiny profile keeps this suite small; the CLI's argument parsing never selects
        ' it, so it is reached only through Resolve directly.
        Dim profile As UatProfile = UatProfile.Resolve("tiny")
        Dim seeder As New UatSeeder(provider, 4242)
        ' The empty lambda discards the seeder's progress log so the suite output shows only
        ' checks.
        Dim outcome As UatSeedOutcome = seeder.Seed(profile, Sub(s)
                                                              End Sub)
        Dim results As List(Of InvariantResult) = New UatInvariants(provider).Verify()
        For Each r As InvariantResult In results
            ' Each invariant is checked on its own line so a failure names the invariant and
            ' its detail, not just an aggregate false.
            Check(r.Ok, "invariant: " & r.Name & " -- " & r.Detail)
        Next
        Check(UatInvariants.AllPass(results), "UAT seed: ALL invariants pass on " & provider.ProviderName)
        ' Both lanes must be non-empty, so a profile that produced only one kind of job fails
        ' here even if every invariant passes.
        Check(outcome.BulkLaneJobs > 0 AndAlso outcome.ServiceLaneJobs > 0,
            "UAT seed: both lanes populated (bulk + service)")
        Check(outcome.WriteOffs > 0, "UAT seed: WIP write-offs produced")
        ' Either kind of void satisfies this check; it fails only when neither payments nor
        ' expenses were voided.
        Check(outcome.VoidedPayments > 0 OrElse outcome.VoidedExpenses > 0, "UAT seed: voids produced")

        ' -- A10.1: the corpus must contain jobs resting at BOTH terminal
        '    paths - Completed and Invoiced (the pay-before-release shape) -
        '    alongside Closed work, with the status history recording the
        '    visit to the gate.
        Check(StatusCount(provider, "Completed") > 0L,
            "A10.1: the seeded corpus contains job(s) resting at the Completed review gate")
        Check(StatusCount(provider, "Invoiced") > 0L,
            "A10.1: the seeded corpus contains job(s) resting at Invoiced (pay-before-release shape)")
        Check(StatusCount(provider, "Closed") > 0L,
            "A10.1: the seeded corpus still contains Closed jobs")
        ' The status binds to @a, and DISTINCT counts each job once however many times its
        ' history enters Completed.
        Dim throughGate As Long = Convert.ToInt64(provider.ExecuteScalar(
            "SELECT COUNT(DISTINCT h.JobCardId) FROM tblJobStatusHistory h WHERE h.ToStatus = @a",
            "Completed"))
        Check(throughGate > 0L, "A10.1: jobs walk THROUGH the Completed gate (history records the visit)")

        ' -- determinism: the SAME --rng on a DIFFERENT fresh corpus
        '    must produce an identical core row-count shape.
        CheckDeterminism(provider)
    End Sub

    ''' <summary>
    ''' Jobs resting at a given status [WA-A10.1].
    ''' </summary>
    Private Shared Function StatusCount(provider As IDbProvider, status As String) As Long
        ' This counts where jobs currently rest, unlike the history query, which counts jobs
        ' that passed through a status.
        Return Convert.ToInt64(provider.ExecuteScalar(
            "SELECT COUNT(*) FROM tblJobCards WHERE CurrentStatus = @a",
            status))
    End Function

    ''' <summary>
    ''' Two FRESH temp corpora, the SAME seed (9001), core tables
    ''' compared by row count.
    ''' </summary>
    Private Sub CheckDeterminism(provider As IDbProvider)
        ' Only row counts of these core tables are compared, so two seeds with equal counts
        ' but different values would still pass.
        Dim tables As String() = {"tblCustomers", "tblVehicles", "tblJobCards",
            "tblInvoices", "tblPayments", "tblExpenses", "tblStockIssueLines",
            "tblJobCostLedger"}
        ' Both sides seed brand-new corpora with seed 9001, independent of the provider this
        ' suite was given.
        Dim sideA As Dictionary(Of String, Long) = SeedSideAndCount(9001, tables)
        Dim sideB As Dictionary(Of String, Long) = SeedSideAndCount(9001, tables)

        Dim allSame As Boolean = True
        Dim mismatches As String = ""
        For Each t As String In tables
            If sideA(t) <> sideB(t) Then
                allSame = False
                ' A mismatch is listed as table name and both counts, for example
                ' tblPayments(40≠41), so the failing tables show in the check text.
                mismatches = mismatches & t & "(" & sideA(t).ToString() & "≠" & sideB(t).ToString() & ") "
            End If
        Next
        Check(allSame,
            "UAT seed: same --rng -> identical core row counts " &
            If(allSame, "", "-- " & mismatches))
    End Sub

    ''' <summary>
    ''' Seeds one fresh temp corpus with the given seed and the tiny
    ''' profile and returns the core row counts.
    ''' </summary>
    Private Function SeedSideAndCount(seed As Integer, tables As String()) _
        As Dictionary(Of String, Long)
        ' The GUID makes the two sides with the same seed land on different files, so neither
        ' side sees the other's rows.
        Dim path As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(),
            "WLPUatDet_" & seed.ToString() & "_" & Guid.NewGuid().ToString("N") & ".db")
        Dim result As New Dictionary(Of String, Long)
        Try
            ' No key is given, so these determinism corpora are plaintext temp files.
            Dim provider As IDbProvider = New SQLiteProvider(path)
            Dim seeder As New UatSeeder(provider, seed)
            seeder.Seed(UatProfile.Resolve("tiny"), Sub(s)
                                                    End Sub)
            For Each t As String In tables
                result(t) = Convert.ToInt64(provider.ExecuteScalar("SELECT COUNT(*) FROM " & t))
            Next
        Finally
            ' Cleanup runs even when seeding or counting throws, and removes the WAL and
            ' shared-memory companions as well as the database.
            For Each suffix As String In New String() {"", "-wal", "-shm"}
                Try
                    ' Delete errors are swallowed so cleanup cannot hide the seeding exception
                    ' or fail the suite by itself.
                    If System.IO.File.Exists(path & suffix) Then System.IO.File.Delete(path & suffix)
                Catch
                End Try
            Next
        End Try
        ' When seeding throws, the exception leaves before this line, so a partly filled
        ' dictionary is never returned.
        Return result
    End Function

End Class
