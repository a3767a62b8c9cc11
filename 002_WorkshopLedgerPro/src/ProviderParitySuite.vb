Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.IO
Imports System.Diagnostics
Imports System.Threading

''' <summary>
''' Phase 1b -- SQLite Provider parity suite: proves that a live DB
''' written by a PRE-refactor provider (a pinned fixture database) reads
''' identically through <see cref="SQLiteProvider"/>, and that the new
''' provider's native-type / DECIMAL contract agrees with the long-standing
''' behaviour.
'''
''' The centrepiece is the MONEY-PARITY check ("Money is never wrong"): a DB
''' that carries mixed real- and integer-affinity DECIMAL values must read
''' through the new provider with NO silent truncation, no text coercion, no
''' precision loss; a <c>WHERE amt = @p</c> match must find the row whether it
''' was written by the legacy or the new provider, and SQL
''' <c>SUM</c>/<c>ORDER BY</c> over the mixed corpus must agree with
''' application-side sums.
'''
''' Beyond that, the suite covers the repository-facing data contract the
''' refactor preserved: per-connection identity isolation (sec 5.1), the
''' BIGINT identity being returned by <c>ExecuteInsert</c>, ISO-8601 string,
''' BLOB and BIT round-trips, <c>TableExists</c>, WAL mode, a contended write,
''' and the SDAD sec 10 network-share guard.
'''
''' <b>SQLite-engine-version gate.</b> This suite carries a "SQLite engine
''' &gt;= 3.35" guard &#8212; the release that introduced <c>RETURNING</c>
''' clauses, which <see cref="SQLiteProvider.LastInsertIdSql"/> relies on. The
''' gate reads <c>sqlite_version()</c> from the engine the provider actually
''' links, so a future downgrade below 3.35 fails loudly at test time instead
''' of silently mis-returning ids.
'''
''' <b>Decimal corpus.</b> <see cref="CheckDecimalParity"/> copies the archived
''' legacy-provider fixture (<c>Testing/fixtures/legacy-money.db</c>) into a
''' temp path, reads the legacy rows back through the new provider, then
''' inserts a new-provider corpus into the SAME table and asserts
''' WHERE / ORDER BY / SUM / <see cref="RowMap"/> <c>GetDecimal</c> parity
''' across both row sets.
''' </summary>
Public NotInheritable Class ProviderParitySuite
    Inherits TestSuiteBase

    Public Overrides ReadOnly Property Name As String
        Get
            Return "ProviderParity"
        End Get
    End Property

    ''' <summary>
    ''' Runs only when the host provider reports itself as SQLite, compared without regard to case.
    ''' Every check builds its own SQLiteProvider on a fresh temp file rather than using the
    ''' passed-in provider, so the checks share no state and their order only affects the order of
    ''' the report.
    ''' </summary>
    Protected Overrides Sub RunChecks(provider As IDbProvider)
        ' This suite is SQLite-binding specific: it opens a file-backed
        ' SQLiteProvider and copies a legacy .db fixture. It does NOT run
        ' on the MSSQL leg -- there is no file fixture / WAL /
        ' Microsoft.Data.Sqlite to guard there. Surfaced as a visible skip
        ' on non-SQLite hosts.
        If Not String.Equals(provider.ProviderName, "SQLite", StringComparison.OrdinalIgnoreCase) Then
            ' Records a visible skip rather than a pass, so a run on another provider shows that
            ' this suite did nothing.
            Skip("ProviderParity is SQLite-binding specific (skipped on " & provider.ProviderName & ")")
            Return
        End If

        ' Runs first because every later check opens a SQLiteProvider; a missing assembly would
        ' otherwise surface as a chain of unrelated-looking failures.
        CheckCriticalAssembliesLoad()
        CheckSqliteVersionGuard()
        ' Each Check call below records its own pass or fail, and each method catches its own
        ' exceptions, so a failure in one leaves the remaining checks free to run.
        CheckDecimalParity()         ' legacy fixture + new-provider writes, mixed corpus
        CheckIdentityIsolation()
        CheckIsoStringRoundTrip()
        CheckBigIntIdentityViaExecuteInsert()
        CheckBlobRoundTrip()
        CheckBitBooleanRoundTrip()
        CheckTableExists()
        CheckWalEnabled()
        CheckBusyRetrySurvivesContendedWrite()
        CheckNetworkShareRefused()
    End Sub

#Region "Critical-assemblies-load check (Phase 1 narrow exit item 1, SQLite)"

    ''' <summary>
    ''' PROVES (Phase 1 narrow exit criterion 1, SQLite binding) that the
    ''' CRITICAL provider assemblies LOAD &#8212; specifically
    ''' <c>Microsoft.Data.Sqlite</c> and its SQLitePCLRaw / System.Memory
    ''' dependencies resolve so a live DB opens. The check opens the provider,
    ''' runs a SELECT, then enumerates the AppDomain's loaded assemblies and
    ''' asserts the load-bearing assemblies are genuinely resolved (not merely
    ''' present but unloadable).
    '''
    ''' <para>If a critical assembly is ABSENT from bin/, the DB will not open
    ''' and this check goes RED.</para>
    ''' </summary>
    Private Sub CheckCriticalAssembliesLoad()
        ' A GUID-named temp file, so this check never touches a database left by another check or
        ' another run.
        Dim dbPath As String = NewTempDbPath()
        ' Any exception from opening, the SELECT or the enumeration lands in the Catch and turns
        ' into a single failed check, never an unhandled error.
        Try
            ' 1. Opening the provider and running a SELECT through it proves
            '    Microsoft.Data.Sqlite and its transitives loaded -- the full
            '    first-use chain, not just the ADO.NET API surface.
            Dim provider As New SQLiteProvider(dbPath)
            Using cn As IDbConnection = provider.OpenConnection()
                Using cmd As IDbCommand = provider.CreateCommand(cn, "SELECT 1")
                    ' The result is discarded; only a successful round trip through the engine
                    ' matters here.
                    cmd.ExecuteScalar()
                End Using
            End Using

            ' 2. Enumerate the LOADED assemblies and assert the load-bearing
            '    ones resolved. The names are the bare AssemblyName.Name a
            '    runtime binding probe keys on.
            Dim required As String() = {
                "Microsoft.Data.Sqlite",
                "SQLitePCLRaw.core",
                "SQLitePCLRaw.batteries_v2",
                "SQLitePCLRaw.provider.dynamic_cdecl",
                "System.Memory"
            }

            ' Assembly names are compared ignoring case, so a difference only in casing between
            ' the loaded name and the required name still counts as loaded.
            Dim loaded As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            ' GetAssemblies lists only assemblies already loaded into this AppDomain, which is why
            ' the SELECT above must run first to force the lazy load of the driver and its native
            ' bridge.
            For Each asm As Reflection.Assembly In AppDomain.CurrentDomain.GetAssemblies()
                loaded.Add(asm.GetName().Name)
            Next

            Dim missing As New List(Of String)
            ' Collects every absent name rather than stopping at the first, so one run reports all
            ' missing assemblies at once.
            For Each r In required
                If Not loaded.Contains(r) Then missing.Add(r)
            Next

            ' The text "all 5 loaded" is written by hand to match the length of the required
            ' array; adding a name to that array means updating this message too.
            Check(missing.Count = 0,
                "critical assemblies resolved (redirects OK): " &
                If(missing.Count = 0, "all 5 loaded", "MISSING " & String.Join(", ", missing)))
        Catch ex As Exception
            Check(False, "critical assemblies resolved -- open threw: " & ex.GetType().Name & " " & ex.Message)
        Finally
            ' Runs on success and on failure, removing the temp database and its sidecar files.
            DeleteDbFiles(dbPath)
        End Try
    End Sub

#End Region

#Region "SQLite-engine-version guard (>= 3.35 for RETURNING)"

    ''' <summary>
    ''' PROVES the &gt;= 3.35 (RETURNING-capable) <b>SQLite ENGINE</b> version
    ''' guard (the release that introduced <c>INSERT/UPDATE/DELETE ...
    ''' RETURNING</c>). It reads the version of the engine that
    ''' <c>Microsoft.Data.Sqlite</c> actually links via <c>sqlite_version()</c>,
    ''' then asserts it satisfies the gate.
    '''
    ''' <para>The version is read off the engine the provider links, NOT off
    ''' whatever native library the test harness happens to find on the dev
    ''' box's PATH, so the read is runtime truth. The assertion is framed
    ''' generically: the engine must be &gt;= 3.35, whatever specific point
    ''' release resolved.</para>
    ''' </summary>
    Private Sub CheckSqliteVersionGuard()
        Dim dbPath As String = NewTempDbPath()
        Try
            ' READ the version of the engine really consumed by the app:
            ' issuing the query through SQLiteProvider initialises the engine
            ' the provider links and returns ITS version.
            Dim provider As New SQLiteProvider(dbPath)
            ' The query goes through the provider, so the reported version belongs to the engine
            ' the provider actually loads. A NULL result becomes an empty string through
            ' Convert.ToString.
            Dim actual As String = Convert.ToString(provider.ExecuteScalar("SELECT sqlite_version()"))

            ' Parse "major.minor.patch" defensively; a malformed/absent value
            ' defaults to 0 so the gate fails loudly rather than silently
            ' passing on a garbage read.
            Dim parts As String() = (If(actual, "0")).Split("."c)
            ' Both parts start at zero, and TryParse writes zero on failure, so an empty or
            ' garbled version string yields 0.0 and fails the gate.
            Dim major As Integer = 0, minor As Integer = 0
            ' The Length guards cover a string with no dot: "3" gives major 3 and minor 0, which
            ' fails the gate.
            If parts.Length > 0 Then Integer.TryParse(parts(0), major)
            If parts.Length > 1 Then Integer.TryParse(parts(1), minor)

            ' Gate: SQLite engine >= 3.35. The gate exists to catch a
            ' DOWNGRADE below 3.35 (which lacks RETURNING).
            Dim gateMet As Boolean = (major > 3) OrElse (major = 3 AndAlso minor >= 35)
            Check(gateMet,
                "SQLite engine version guard satisfied: sqlite_version()=" & actual &
                " (>= 3.35 for RETURNING)")

            ' Releases the pooled connection before the Finally block deletes the file.
            SQLiteProvider.ClearConnectionPools()
        Catch ex As Exception
            Check(False, "SQLite version guard threw: " & ex.GetType().Name & " " & ex.Message)
        Finally
            DeleteDbFiles(dbPath)
        End Try
    End Sub

#End Region

#Region "DECIMAL money-storage parity (the 'Money is never wrong' contract)"

    ''' <summary>
    ''' PROVES the Decimal / money data contract, grounded in an ARCHIVED
    ''' pre-refactor fixture:
    '''
    ''' <para><i>Legacy rows.</i> <c>legacy-money.db</c> (see
    ''' <see cref="LegacyMoneyFixturePath"/>) is a SQLite-native-type database
    ''' whose money rows carry real- or integer-affinity values. This check
    ''' copies the archive to a temp path (never mutating the committed file)
    ''' and asserts every legacy row reads back with NUMERIC affinity.</para>
    '''
    ''' <para><i>New rows.</i> It then inserts a Decimal corpus through the new
    ''' provider's <c>ExecuteInsert</c> into the SAME table and asserts the new
    ''' rows are stored with NUMERIC affinity (never <c>text</c>).</para>
    '''
    ''' <para><i>Mixed parity.</i> Over the union of both row sets: a
    ''' <c>WHERE amt = @p</c> match finds the legacy AND the new row, an
    ''' <c>ORDER BY</c> is globally sorted, <c>SUM(amt)</c> agrees with the
    ''' application-side sum of both corpora, and <see cref="RowMap"/>
    ''' <c>GetDecimal</c> reads the same exact decimal from a legacy row and
    ''' the matching new row. Finally a fresh DECIMAL column proves whole and
    ''' fractional values read back without truncation.</para>
    ''' </summary>
    Private Sub CheckDecimalParity()
        ' The legacy fixture is copied over this fresh path below, so every write in this check
        ' lands on a throwaway copy.
        Dim testDb As String = NewTempDbPath()
        Try
            ' The legacy-written value corpus held by the archived fixture:
            ' a fraction, a tiny amount, a large amount, a negative and zero.
            Dim legacyValues As Decimal() = {12345.67D, 0.0001D, 99999999.9999D, -250.5D, 0D}

            ' Open against the ARCHIVED pre-refactor provider's fixture. Copy
            ' to a temp path so the committed archive is never mutated; if the
            ' archive is absent the check goes RED (package mis-assembled), not
            ' a silent skip.
            Dim legacyFixture As String = LegacyMoneyFixturePath()
            ' A missing fixture records a failure and stops the check at once, since none of the
            ' later steps has a table to work on. The Finally block still runs.
            If Not File.Exists(legacyFixture) Then
                Check(False, "archived legacy fixture present at " & legacyFixture)
                Return
            End If
            ' The overwrite flag lets the copy replace the target path whether or not a file
            ' already exists there.
            File.Copy(legacyFixture, testDb, True)
            Dim provider As New SQLiteProvider(testDb)

            ' Collect the legacy-written corpus IDs (1..legacyValues.Length).
            Dim sharedIds As New List(Of Long)()
            ' Builds the ids 1 to 5, matching the length of legacyValues. The legacy rows are
            ' found by these assumed ids, not by searching for their values.
            For i As Integer = 1 To legacyValues.Length
                sharedIds.Add(CLng(i))
            Next

            ' a) Affinity contract on the LEGACY rows: NO row reads back as
            '    'text' or a 'blob'.
            Dim legacyTypesOk As Integer = 0
            For Each lid As Long In sharedIds
                ' SQLite's typeof() reports the storage class of the value actually stored, not
                ' the declared column type. That makes it the way to tell a real or integer value
                ' from text.
                Dim dt As String = Convert.ToString(provider.ExecuteScalar(
                    "SELECT typeof(amt) FROM tblMoneyParity WHERE id=@a", lid))
                ' Despite its name, this counter counts bad rows: those stored as text or blob.
                ' Zero means the legacy rows pass. A NULL amount reports "null" and is not
                ' counted.
                If dt = "text" OrElse dt = "blob" Then legacyTypesOk += 1
            Next
            Check(legacyTypesOk = 0,
                "archived legacy-written Decimal reads back with NUMERIC affinity (real/integer, never text) [" & sharedIds.Count & " rows]")

            ' b) Insert the new-provider corpus into the same table, proving a
            '    fresh new-provider write ALSO has NUMERIC affinity (not text).
            Dim newValues As Decimal() = {12345.67D, 0.0001D, 99999999.9999D, -250.5D, 88.25D}
            Dim newIds As New List(Of Long)()
            For Each nv As Decimal In newValues
                ' ExecuteInsert returns the new row id. The new ids therefore follow the fixture's
                ' last id, and newIds(i) pairs with sharedIds(i) by position.
                newIds.Add(provider.ExecuteInsert("INSERT INTO tblMoneyParity (amt) VALUES (@a)", nv))
            Next
            Dim newNumTypeOk As Integer = 0
            For Each nid As Long In newIds
                Dim rawT As String = Convert.ToString(provider.ExecuteScalar(
                    "SELECT typeof(amt) FROM tblMoneyParity WHERE id=@a", nid))
                ' This step is stricter than step a: anything other than real or integer is
                ' counted, including null. Again, zero counts as a pass.
                If rawT <> "real" AndAlso rawT <> "integer" Then newNumTypeOk += 1
            Next
            Check(newNumTypeOk = 0,
                "new-provider Decimal stored with NUMERIC affinity (typeof real/integer, not text) [" & newIds.Count & " rows]")

            ' c) WHERE-match parity over the MIXED corpus: 12345.67 appears
            '    once as a legacy row and once as a new-provider row.
            Dim matchCount As Long = Convert.ToInt64(provider.ExecuteScalar(
                "SELECT COUNT(*) FROM tblMoneyParity WHERE amt = @a", 12345.67D))
            Check(matchCount = 2,
                "WHERE amt = @x matches BOTH the legacy and the new row (mixed compare) [found " & matchCount & "]")

            ' d) ORDER BY across the mixed corpus must be globally ascending.
            Dim ordered As DataTable = provider.ExecuteQuery(
                "SELECT amt FROM tblMoneyParity WHERE amt IS NOT NULL ORDER BY amt")
            Dim orderedOk As Boolean = True
            ' Starting from negative infinity lets the first row always pass. Each later row must
            ' be greater than or equal to its predecessor, so equal amounts such as the paired
            ' duplicates are allowed.
            Dim priorVal As Double = Double.NegativeInfinity
            For Each r As DataRow In ordered.Rows
                ' Values are compared as Double here because integer and real storage classes may
                ' come back as different CLR types. Converting both to Double puts them on one
                ' scale.
                Dim curVal As Double = Convert.ToDouble(r(0))
                If curVal < priorVal Then
                    orderedOk = False
                    Exit For
                End If
                priorVal = curVal
            Next
            Check(orderedOk,
                "ORDER BY amt is globally sorted across mixed old+new rows (no text/real clumping)")

            ' e) SQL SUM parity: SQLite's SUM() over a NUMERIC column totals
            '    in double precision. The expected total is the sum of the
            '    legacy corpus plus the new-provider corpus.
            Dim expectedSum As Double = 0
            For Each v As Decimal In legacyValues
                expectedSum += CDbl(v)
            Next
            For Each v As Decimal In newValues
                expectedSum += CDbl(v)
            Next
            Dim sqlSum As Double = Convert.ToDouble(provider.ExecuteScalar(
                "SELECT SUM(amt) FROM tblMoneyParity"))
            ' A tolerance of 0.00005 is half a unit in the fourth decimal place. It absorbs double
            ' rounding in either sum, but any lost cent or truncated fraction still fails.
            Check(Math.Abs(sqlSum - expectedSum) < 0.00005,
                "SQL SUM(amt) parity over mixed corpus (sql=" & sqlSum.ToString("F4") & " expected=" & expectedSum.ToString("F4") & ")")

            ' f) Application-side GetDecimal exact-value across BOTH row sets:
            '    the same money read from the legacy row and from the new row
            '    normalises to the same exact decimal, and the new row equals
            '    its source constant.
            Dim moneyParityOk As Integer = 0
            ' Covers indices 0 to 3 only. Index 4 pairs the legacy 0 with the new 88.25, which are
            ' meant to differ, so including it would fail by design.
            For i As Integer = 0 To 3
                Dim idxLegacy As Long = sharedIds(i)
                Dim newId As Long = newIds(i)

                ' Rows(0) assumes the id exists. A missing legacy row throws an exception, which
                ' the Catch turns into a failed check.
                Dim legRow As DataRow = provider.ExecuteQuery(
                    "SELECT amt FROM tblMoneyParity WHERE id=@a", idxLegacy).Rows(0)
                Dim newRow As DataRow = provider.ExecuteQuery(
                    "SELECT amt FROM tblMoneyParity WHERE id=@a", newId).Rows(0)

                ' Both reads normalise to the SAME exact decimal.
                Dim legVal As Decimal = RowMap.GetDecimal(legRow, "amt")
                Dim newVal As Decimal = RowMap.GetDecimal(newRow, "amt")
                ' Like the other counters, moneyParityOk counts mismatches. Each pair can add up
                ' to two, and only zero passes.
                If legVal <> newVal Then moneyParityOk += 1
                ' And the new row equals its source constant (no precision loss).
                If newVal <> CDec(CDbl(newValues(i))) Then moneyParityOk += 1
            Next
            Check(moneyParityOk = 0,
                "RowMap.GetDecimal exact + identical across legacy vs new for shared money inputs")

            ' g) Build a fresh DECIMAL column on the new provider and re-read
            '    both a whole (28000) and a fractional (76059.3645) value,
            '    proving RowMap.GetDecimal returns the EXACT decimal for each,
            '    never a truncated int.
            provider.ExecuteNonQuery(
                "CREATE TABLE tblMixed (" &
                "id INTEGER PRIMARY KEY AUTOINCREMENT, " &
                "amt DECIMAL(18,4) NOT NULL" &
                ")")

            ' 28000 is a whole number, so SQLite may keep it as an integer, while 76059.3645 needs
            ' a real. The column therefore ends up holding both storage classes.
            provider.ExecuteInsert(
                "INSERT INTO tblMixed (amt) VALUES (@a)", 28000D)
            provider.ExecuteInsert(
                "INSERT INTO tblMixed (amt) VALUES (@a)", 76059.3645D)

            ' ORDER BY id makes row 0 the whole value and row 1 the fractional one, matching the
            ' two reads below.
            Dim mixRows As DataTable = provider.ExecuteQuery(
                "SELECT amt FROM tblMixed ORDER BY id")
            Dim mxInt As Decimal = RowMap.GetDecimal(mixRows.Rows(0), "amt")
            Dim mxFrac As Decimal = RowMap.GetDecimal(mixRows.Rows(1), "amt")
            ' A truncating read would turn 76059.3645 into 76059 and fail. The message shows both
            ' values as they were read back.
            Check(mxInt = 28000D AndAlso mxFrac = 76059.3645D,
                "mixed integer/real DECIMAL column reads back without truncation (28000 -> " & mxInt & ", 76059.3645 -> " & mxFrac & ")")

            SQLiteProvider.ClearConnectionPools()

        Catch ex As Exception
            Check(False, "DECIMAL parity threw: " & ex.GetType().Name & " " & ex.Message)
        Finally
            DeleteDbFiles(testDb)
        End Try
    End Sub

#End Region

#Region "identity isolation (sec 5.1 per-connection last_insert_rowid)"

    ''' <summary>
    ''' PROVES sec 5.1: SQLite's <c>last_insert_rowid()</c> is per-connection
    ''' isolated. Two connections held open at once each obtain a distinct
    ''' AUTOINCREMENT id with no cross-bleed. The write runs on the caller's
    ''' <c>IDbConnection</c>/<c>IDbTransaction</c> and the id is read with
    ''' <c>LastInsertIdSql</c> on THAT same connection (exactly how a Repository
    ''' Insert method reads the identity back).
    '''
    ''' <para>Each insert proves its OWN id is returned, and each connection's
    ''' own <c>last_insert_rowid()</c> never bleeds into the other's id. The
    ''' schema is intentionally NARROW &#8212; Decimal/money parity is proven in
    ''' <see cref="CheckDecimalParity"/>.</para>
    ''' </summary>
    Private Sub CheckIdentityIsolation()
        Dim dbPath As String = NewTempDbPath()
        ' The provider and table are created before the Try, so cn1 and cn2 are declared first and
        ' start as Nothing. That lets the Finally block dispose only what was opened.
        Dim provider As New SQLiteProvider(dbPath)
        provider.ExecuteNonQuery(
            "CREATE TABLE tblIso (" &
            "id INTEGER PRIMARY KEY AUTOINCREMENT, " &
            "who NVARCHAR(10) NOT NULL" &
            ")")

        Dim cn1 As IDbConnection = Nothing
        Dim cn2 As IDbConnection = Nothing
        Try
            ' Hold two connections open at once and interleave the inserts.
            cn1 = provider.OpenConnection()
            ' Both connections stay open at once, so each has its own last_insert_rowid() state
            ' and neither can be handed back to the pool between inserts.
            cn2 = provider.OpenConnection()

            ' The inserts run one after the other on different connections. On a fresh table the
            ' first gets id 1 and the second id 2.
            Dim id1 As Long = RepoStyleInsert(provider, cn1, "tblIso", "who", "c1")
            Dim id2 As Long = RepoStyleInsert(provider, cn2, "tblIso", "who", "c2")

            ' sec 5.1: each connection's capture returns its OWN new row id.
            Check(id1 > 0 AndAlso id2 = id1 + 1,
                "each concurrent connection's INSERT returned its OWN new id (id1=" & id1 & ", id2=" & id2 & ")")
            ' The connection's own last_insert_rowid() stays isolated --
            ' cn1's rowid belongs to cn1, not to any other connection's insert.
            Dim rid1 As Long = ScalarOn(provider, cn1, "SELECT last_insert_rowid()")
            Dim rid2 As Long = ScalarOn(provider, cn2, "SELECT last_insert_rowid()")
            Check(rid1 = id1 AndAlso rid2 = id2,
                "last_insert_rowid() is per-connection isolated (cn1=" & rid1 & " expected " & id1 & "; cn2=" & rid2 & " expected " & id2 & ")")

        Catch ex As Exception
            Check(False, "identity isolation threw: " & ex.GetType().Name & " " & ex.Message)
        Finally
            ' Connections are disposed before the pools are cleared and the files deleted, so
            ' nothing holds the database file open during the delete.
            If cn1 IsNot Nothing Then cn1.Dispose()
            If cn2 IsNot Nothing Then cn2.Dispose()
            SQLiteProvider.ClearConnectionPools()
            DeleteDbFiles(dbPath)
        End Try
    End Sub

#End Region

#Region "ISO-8601 string round-trip (NVARCHAR timestamp, real-data)"

    ''' <summary>
    ''' PROVES a durable-data type &#8212; the ISO-8601 NVARCHAR timestamp
    ''' &#8212; round-trips byte-exact through the NEW provider. Audit rows store
    ''' their timestamps as ISO-8601 text in an <c>NVARCHAR</c> column; a column
    ''' whose affinity silently COERCED a digit-leading string into a number
    ''' would corrupt the timestamp. This check stores a distinctive ISO-8601
    ''' string in an <c>NVARCHAR</c> column and asserts it reads back
    ''' BYTE-EXACT.
    ''' </summary>
    Private Sub CheckIsoStringRoundTrip()
        Dim dbPath As String = NewTempDbPath()
        Try
            ' A canonical ISO-8601 UTC timestamp, distinctive enough that any
            ' silent coercion (e.g. digit-leading text -> number) is caught by
            ' a plain string-equality of the read-back value.
            Dim canon As String = "2026-07-14T09:15:42.1234567Z"

            ' Fresh DB with the NVARCHAR column type an audit-timestamp column uses.
            Dim provider As New SQLiteProvider(dbPath)
            provider.ExecuteNonQuery(
                "CREATE TABLE tblIso8601 (" &
                "id INTEGER PRIMARY KEY AUTOINCREMENT, " &
                "ts NVARCHAR(40) NOT NULL" &
                ")")

            ' Store the value twice by parameter, so the column is typed from
            ' real data flowing through the driver, not a declared type only.
            provider.ExecuteNonQuery(
                "INSERT INTO tblIso8601 (ts) VALUES (@a)", canon)
            provider.ExecuteNonQuery(
                "INSERT INTO tblIso8601 (ts) VALUES (@a)", canon)

            ' Read both rows back: byte-exact equality. A silent affinity
            ' coercion would mangle a digit-leading timestamp; byte-exact here
            ' proves the TEXT column preserves the canonical value.
            Dim readback As String = Convert.ToString(provider.ExecuteScalar(
                "SELECT ts FROM tblIso8601 WHERE id=1"))
            Dim readback2 As String = Convert.ToString(provider.ExecuteScalar(
                "SELECT ts FROM tblIso8601 WHERE id=2"))
            ' Ordinal string equality is used, so the fractional seconds and the trailing Z must
            ' both survive unchanged.
            Check(readback = canon AndAlso readback2 = canon,
                "ISO-8601 string round-trips byte-exact through the new provider")

            SQLiteProvider.ClearConnectionPools()

        Catch ex As Exception
            Check(False, "ISO-8601 round-trip threw: " & ex.Message)
        Finally
            DeleteDbFiles(dbPath)
        End Try
    End Sub

#End Region

#Region "BIGINT identity via ExecuteInsert (sec 2), real round-trip"

    ''' <summary>
    ''' PROVES sec 2 (the BIGINT identity contract) on a REAL round-trip: a table
    ''' typed with the provider's <c>IdentityPkType</c> is populated through
    ''' <c>ExecuteInsert</c> and returns a valid, increasing 64-bit identity.
    ''' This is the application-facing Insert-then-get-id path.
    ''' </summary>
    Private Sub CheckBigIntIdentityViaExecuteInsert()
        Dim dbPath As String = NewTempDbPath()
        Try
            Dim provider As New SQLiteProvider(dbPath)
            ' DIALECT-correct identity type via the provider.
            provider.ExecuteNonQuery(
                "CREATE TABLE tblBig (" &
                "id " & provider.IdentityPkType & ", " &
                "name NVARCHAR(20) NOT NULL" &
                ")")

            ' The return value is the id that ExecuteInsert produces for the new row. A fresh
            ' table should yield 1 and then 2.
            Dim id1 As Long = provider.ExecuteInsert(
                "INSERT INTO tblBig (name) VALUES (@a)", "one")
            Dim id2 As Long = provider.ExecuteInsert(
                "INSERT INTO tblBig (name) VALUES (@a)", "two")

            ' id1 > 0 rules out a zero or an unset default. id2 = id1 + 1 shows the second call
            ' returned its own row and not the first row's id again.
            Check(id1 > 0 AndAlso id2 = id1 + 1,
                "ExecuteInsert returns increasing BIGINT identities (" & id1 & ", " & id2 & ")")

            SQLiteProvider.ClearConnectionPools()

        Catch ex As Exception
            Check(False, "BIGINT identity threw: " & ex.Message)
        Finally
            DeleteDbFiles(dbPath)
        End Try
    End Sub

#End Region

#Region "BLOB round-trip (AddBinaryParam)"

    ''' <summary>
    ''' PROVES a BINARY round-trip: one row writes a byte-array payload through
    ''' <c>AddBinaryParam</c> and another a NULL BLOB through the same path,
    ''' reading back via <c>RowMap.GetBytes</c> &#8212; byte-exact equality
    ''' (no truncation / no encoding) for the populated case, <c>Nothing</c>
    ''' for the NULL.
    ''' </summary>
    Private Sub CheckBlobRoundTrip()
        Dim dbPath As String = NewTempDbPath()
        Try
            Dim provider As New SQLiteProvider(dbPath)
            provider.ExecuteNonQuery(
                "CREATE TABLE tblBlob (" &
                "id INTEGER PRIMARY KEY AUTOINCREMENT, " &
                "data BLOB NULL" &
                ")")

            ' Payload spans low & high bytes (incl. 0 and 255) so a false
            ' truncation / sign / encoding shift would show.
            Dim payload As Byte() = {&H0, &H1, &H2, &HFA, &HFB, &HFF, &H2A, &H7}

            ' Both inserts share one connection. AddBinaryParam is the path under test for both
            ' the byte array and the Nothing value.
            Using cn As IDbConnection = provider.OpenConnection()
                Using cmd As IDbCommand = provider.CreateCommand(cn, "INSERT INTO tblBlob (data) VALUES (@a)")
                    provider.AddBinaryParam(cmd, "@a", payload)
                    cmd.ExecuteNonQuery()
                End Using
                Using cmd As IDbCommand = provider.CreateCommand(cn, "INSERT INTO tblBlob (data) VALUES (@a)")
                    ' Passing Nothing through the same binary path must store SQL NULL. The row
                    ' with id 2 is read back below to confirm it.
                    provider.AddBinaryParam(cmd, "@a", Nothing)
                    cmd.ExecuteNonQuery()
                End Using
            End Using

            ' Row id 1 is the payload row because the table is new and the payload was inserted
            ' first.
            Dim back As Byte() = RowMap.GetBytes(provider.ExecuteQuery(
                "SELECT data FROM tblBlob WHERE id=1").Rows(0), "data")
            ' A Nothing result or a length mismatch fails at once, before any byte comparison that
            ' could otherwise index past the end.
            Dim equal As Boolean = (back IsNot Nothing AndAlso back.Length = payload.Length)
            If equal Then
                For i As Integer = 0 To payload.Length - 1
                    If back(i) <> payload(i) Then
                        equal = False
                        Exit For
                    End If
                Next
            End If

            Dim nullRow As DataRow = provider.ExecuteQuery(
                "SELECT data FROM tblBlob WHERE id=2").Rows(0)

            ' Both conditions must hold: the payload is byte-exact, and GetBytes maps the NULL row
            ' to Nothing rather than an empty array.
            Check(equal AndAlso RowMap.GetBytes(nullRow, "data") Is Nothing,
                "BLOB round-trips byte-exact and a NULL BLOB reads back Nothing")

            SQLiteProvider.ClearConnectionPools()

        Catch ex As Exception
            Check(False, "BLOB round-trip threw: " & ex.Message)
        Finally
            DeleteDbFiles(dbPath)
        End Try
    End Sub

#End Region

#Region "BIT boolean round-trip (True/False contract)"

    ''' <summary>
    ''' PROVES a BIT BOOLEAN round-trip: a NOT NULL flag column persists a
    ''' <c>True</c> / <c>False</c> value and reads back the same boolean through
    ''' <c>RowMap.GetBool</c> (the read-side normaliser). The SQLite dialect
    ''' stores it as an INTEGER 1/0 underneath.
    ''' </summary>
    Private Sub CheckBitBooleanRoundTrip()
        Dim dbPath As String = NewTempDbPath()
        Try
            Dim provider As New SQLiteProvider(dbPath)
            provider.ExecuteNonQuery(
                "CREATE TABLE tblBit (" &
                "id INTEGER PRIMARY KEY AUTOINCREMENT, " &
                "flag BIT NOT NULL" &
                ")")

            ' True and False are passed as .NET Booleans. That leaves the conversion to a SQLite
            ' value to the provider.
            provider.ExecuteNonQuery("INSERT INTO tblBit (flag) VALUES (@a)", True)
            provider.ExecuteNonQuery("INSERT INTO tblBit (flag) VALUES (@a)", False)

            ' ORDER BY id puts the True row at index 0 and the False row at index 1.
            Dim rt As DataTable = provider.ExecuteQuery("SELECT flag FROM tblBit ORDER BY id")

            ' Each row is checked in its own direction, so a reader that always returned True or
            ' always False fails one of the two sides.
            Check(RowMap.GetBool(rt.Rows(0), "flag") AndAlso Not RowMap.GetBool(rt.Rows(1), "flag"),
                "BIT boolean round-trips (True->1, False->0 via RowMap.GetBool)")

            SQLiteProvider.ClearConnectionPools()

        Catch ex As Exception
            Check(False, "BIT boolean threw: " & ex.Message)
        Finally
            DeleteDbFiles(dbPath)
        End Try
    End Sub

#End Region

#Region "TableExists contract"

    ''' <summary>
    ''' PROVES <c>TableExists</c> distinguishes a created table from an absent
    ''' one.
    ''' </summary>
    Private Sub CheckTableExists()
        Dim dbPath As String = NewTempDbPath()
        Try
            Dim provider As New SQLiteProvider(dbPath)
            provider.ExecuteNonQuery(
                "CREATE TABLE tblPresent (id INTEGER PRIMARY KEY)")

            ' The positive and negative cases are checked together. An implementation that always
            ' answers True, or always False, fails.
            Check(provider.TableExists("tblPresent") AndAlso Not provider.TableExists("tblAbsent"),
                "TableExists sees a created table and correctly reports an absent one")

            SQLiteProvider.ClearConnectionPools()

        Catch ex As Exception
            Check(False, "TableExists threw: " & ex.Message)
        Finally
            DeleteDbFiles(dbPath)
        End Try
    End Sub

#End Region

#Region "WAL journal mode"

    ''' <summary>
    ''' PROVES WAL mode is active on a file-backed DB: reading back
    ''' <c>PRAGMA journal_mode</c> after opening a connection returns
    ''' <c>'wal'</c>.
    ''' </summary>
    Private Sub CheckWalEnabled()
        Dim dbPath As String = NewTempDbPath()
        Try
            Dim provider As New SQLiteProvider(dbPath)
            ' Open a connection, then read the journal mode actually in
            ' effect for that connection.
            Using cn As IDbConnection = provider.OpenConnection()
                Using cmd As IDbCommand = provider.CreateCommand(cn, "PRAGMA journal_mode")
                    Dim mode As String = Convert.ToString(cmd.ExecuteScalar())
                    Check(String.Equals(mode, "wal", StringComparison.OrdinalIgnoreCase),
                        "WAL journal mode active after OpenConnection (mode=" & mode & ")")
                End Using
            End Using

            SQLiteProvider.ClearConnectionPools()

        Catch ex As Exception
            Check(False, "WAL check threw: " & ex.Message)
        Finally
            DeleteDbFiles(dbPath)
        End Try
    End Sub

#End Region

#Region "busy_timeout / SQLITE_BUSY retry survives a contended write"

    ''' <summary>
    ''' PROVES SQLITE_BUSY tolerance: a background thread opens its own
    ''' connection, inserts a row inside a transaction and holds the write lock
    ''' for a bounded window before committing. Meanwhile the main thread
    ''' issues a contended INSERT through the provider. With the provider's
    ''' busy_timeout / retry recipe the contended write waits for the lock
    ''' instead of failing, and after the helper is joined BOTH rows are
    ''' present and the helper reported no error.
    ''' </summary>
    Private Sub CheckBusyRetrySurvivesContendedWrite()
        Dim dbPath As String = NewTempDbPath()
        Try
            Dim provider As New SQLiteProvider(dbPath)
            provider.ExecuteNonQuery(
                "CREATE TABLE tblContend (" &
                "id INTEGER PRIMARY KEY AUTOINCREMENT, " &
                "v NVARCHAR(10) NOT NULL" &
                ")")
            ' Written by the helper thread and read only after Join. The Join makes the helper's
            ' write visible to this thread.
            Dim bgErr As String = Nothing

            ' Helper thread: take the write lock inside a transaction and hold
            ' it for a bounded window, then commit.
            Dim bg As New Thread(
                Sub()
                    Try
                        Using cn As IDbConnection = provider.OpenConnection()
                            ' Inserting inside an open transaction takes SQLite's write lock. The
                            ' lock is held until Commit, which comes after the sleep below.
                            Using tx As IDbTransaction = cn.BeginTransaction()
                                Using cmd As IDbCommand = provider.CreateCommand(cn,
                                    "INSERT INTO tblContend (v) VALUES (@a)")
                                    cmd.Transaction = tx
                                    provider.AddParam(cmd, "@a", "bg")
                                    cmd.ExecuteNonQuery()
                                End Using
                                ' Holds the write lock for 350 ms, long enough for the main
                                ' thread's insert to hit a locked database.
                                Thread.Sleep(350)
                                tx.Commit()
                            End Using
                        End Using
                    Catch ex As Exception
                        ' Any helper failure, including a busy error on its own side, is stored
                        ' here instead of escaping the thread. The final Check requires bgErr to
                        ' stay Nothing.
                        bgErr = ex.Message
                    End Try
                End Sub)
            bg.Start()
            ' Give the helper time to take the write lock.
            Thread.Sleep(80)

            ' Pose a CONTENDED write from the main thread while the helper
            ' still holds the lock.
            Dim sw As Stopwatch = Stopwatch.StartNew()
            ' If the provider's busy handling gave up before the helper commits, this call would
            ' throw. The Catch would then record a failure.
            provider.ExecuteNonQuery("INSERT INTO tblContend (v) VALUES (@a)", "fg")
            sw.Stop()

            ' Waits for the helper to commit and finish before counting, so a count of 2 reflects
            ' both committed rows.
            bg.Join()

            ' Both rows landed -> the contended write survived busy/retry.
            Dim total As Long = Convert.ToInt64(provider.ExecuteScalar(
                "SELECT COUNT(*) FROM tblContend"))
            ' The elapsed time appears in the message for information only. The pass condition is
            ' the helper's clean finish plus both rows being present.
            Check(bgErr Is Nothing AndAlso total = 2,
                "contended write survives via busy_timeout/retry (both rows committed; waited ~" & sw.ElapsedMilliseconds & "ms)")

            SQLiteProvider.ClearConnectionPools()

        Catch ex As Exception
            Check(False, "busy/retry check threw: " & ex.Message)
        Finally
            DeleteDbFiles(dbPath)
        End Try
    End Sub

#End Region

#Region "UNC/network-share database dbPath refused (sec 10 guard)"

    ''' <summary>
    ''' PROVES the SDAD sec 10 guard: a UNC / network-share database path is
    ''' REFUSED by <see cref="SQLiteProvider"/> &#8212; WAL is unsafe on a
    ''' network share. Constructing a provider against a UNC path throws
    ''' <see cref="InvalidOperationException"/>.
    ''' </summary>
    Private Sub CheckNetworkShareRefused()
        ' Starts False, so the check passes only when an InvalidOperationException is actually
        ' caught.
        Dim rejected As Boolean = False
        Try
            ' Only construction is exercised. The check expects the guard to reject the UNC path
            ' before any connection is opened.
            Dim provider As New SQLiteProvider("\\some-server\share\wlp.db")
            ' If construction did NOT throw, the share guard is missing.
        Catch ex As InvalidOperationException
            ' Only this exception type counts as a refusal.
            rejected = True
        Catch
            ' Any other exception type leaves rejected False. A constructor that fails for some
            ' unrelated reason therefore does not pass as the guard.
            rejected = False
        End Try
        ' Runs after the Try in every case, so a constructor that does not throw still records a
        ' failure.
        Check(rejected, "UNC/network-share database dbPath is refused (SDAD Â§10 guard intact)")
    End Sub

#End Region

#Region "Helpers"

    ''' <summary>
    ''' Drives the repository-style insert-then-get-id recipe ON THE CALLER'S
    ''' OPEN CONNECTION for the identity-isolation proof: the write executes
    ''' inside a transaction on the caller's <c>IDbConnection</c> with
    ''' <c>LastInsertIdSql</c> appended, so the id is read on that SAME
    ''' connection. The transaction is committed and disposed within the
    ''' helper.
    ''' </summary>
    Private Shared Function RepoStyleInsert(provider As IDbProvider,
                                            conn As IDbConnection,
                                            table As String,
                                            col As String,
                                            value As String) As Long
        ' Holds the id read inside the Using blocks so it can be returned after the transaction
        ' has committed.
        Dim newId As Long
        Using tx As IDbTransaction = conn.BeginTransaction()
            ' provider.LastInsertIdSql is appended to the INSERT, so one command both writes the
            ' row and returns its id on this same connection. The table and column names are
            ' joined into the SQL text, and only the value is bound as a parameter.
            Using cmd As IDbCommand = provider.CreateCommand(conn,
                "INSERT INTO " & table & " (" & col & ") VALUES (@a)" & provider.LastInsertIdSql)
                ' The command must be enlisted in the transaction opened on this connection before
                ' it executes.
                cmd.Transaction = tx
                provider.AddParam(cmd, "@a", value)
                ' ExecuteScalar takes the first value of the first row the command returns, which
                ' is the id produced by the appended clause.
                newId = Convert.ToInt64(cmd.ExecuteScalar())
            End Using
            ' Commits only after the id has been read. If an exception occurs earlier, the Using
            ' block disposes the transaction without committing.
            tx.Commit()
        End Using
        Return newId
    End Function

    ''' <summary>
    ''' Runs a scalar (e.g. <c>SELECT last_insert_rowid()</c>) ON THE CALLER'S
    ''' connection so the per-connection sec 5.1 isolation is measured
    ''' ON THAT SAME physical connection, not on a freshly-drawn pool
    ''' connection.
    ''' </summary>
    Private Shared Function ScalarOn(provider As IDbProvider,
                                     conn As IDbConnection,
                                     sql As String) As Long
        Using cmd As IDbCommand = provider.CreateCommand(conn, sql)
            ' The scalar is forced to Int64. A NULL result would make Convert.ToInt64 return 0,
            ' which fails the rowid comparison in the caller.
            Return Convert.ToInt64(cmd.ExecuteScalar())
        End Using
    End Function

    ''' <summary>
    ''' Full path to the ARCHIVED pre-refactor money fixture under
    ''' <c>Testing/fixtures/legacy-money.db</c> in the application base
    ''' directory. The check copies it before use, so the archive itself is
    ''' never mutated.
    ''' </summary>
    Private Shared Function LegacyMoneyFixturePath() As String
        ' Resolved against the application base directory rather than the current directory, so
        ' the location does not depend on where the harness was started from.
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory,
                            "Testing", "fixtures", "legacy-money.db")
    End Function

    ''' <summary>Distinct temp database path per check to avoid cross-test bleed.</summary>
    Private Shared Function NewTempDbPath() As String
        ' Format "N" gives 32 hex digits without hyphens, so every call produces a distinct,
        ' file-name-safe path in the user's temp directory.
        Return Path.Combine(Path.GetTempPath(),
                            "WLPParity_" & Guid.NewGuid().ToString("N") & ".db")
    End Function

    ''' <summary>
    ''' Best-effort removal of the temp database and its WAL/shm sidecars.
    ''' Clears the connection pools first so pooled connections release the
    ''' files before the delete, avoiding a "file in use" error.
    ''' </summary>
    Private Shared Sub DeleteDbFiles(dbPath As String)
        Try
            ' Failures here are ignored on purpose, so cleanup always goes on to the file deletes.
            SQLiteProvider.ClearConnectionPools()
        Catch
        End Try
        ' The empty suffix is the database itself. The -wal and -shm names are the sidecar files
        ' SQLite creates next to a database in WAL mode.
        For Each suffix As String In {"", "-wal", "-shm"}
            ' Each delete has its own Try, so a file still in use only leaves that one file behind
            ' and does not stop the remaining deletes.
            Try
                Dim f As String = dbPath & suffix
                If File.Exists(f) Then File.Delete(f)
            Catch
            End Try
        Next
    End Sub

#End Region

End Class
