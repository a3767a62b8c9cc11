Imports System.Security.Cryptography

''' <summary>
''' The verify tool's database, opened through SQLiteProvider.OpenReadOnly,
''' is provably untouched afterwards [D-62] -- and an UNMIGRATED database is
''' not rejected at connect time just for being unmigrated.
'''
''' [D-62] root cause (changelog 1.4.16): the verify tool opened the SUPPLIED
''' database -- on the OPERATOR's machine, the one thing under audit -- with
''' the ordinary read-WRITE provider, then ran MigrationRunner against it. An
''' opening tool must never write to what it is verifying before it has
''' reported on what was there. A read-only mode that FAILS on an unmigrated
''' database is HALF a treatment: it stops the write but makes the tool
''' useless exactly when it is most wanted -- decrypting the live file the
''' restore checklist tells the operator to verify BEFORE swapping it in,
''' which may be arbitrarily far behind. Hence read-only-plus-the-pending-
''' title ([D-38]). Here we also prove the read-only provider still READS.
'''
''' [WA-9] kinship -- this is the read-only twin of VerifyToolKeyCorrectnessTest.
''' What [D-62]'s ReadOnly mode ADDED is the CHECK: rather than PREDICTING the
''' write from the key's success, [D-62] CAPTURES it. Here we prove the promise
''' BOUND in both groups -- plaintext and ENCRYPTED: every SQL-layer write fails
''' and the canary is byte-unchanged.
''' </summary>
Public NotInheritable Class VerifyToolReadOnlyTest
    Inherits TestSuiteBase

    Public Overrides ReadOnly Property Name As String
        Get
            Return "VerifyToolReadOnly"
        End Get
    End Property

    ''' <summary>
    ''' SQL Server is skipped before any scratch directory exists. For SQLite every fixture
    ''' lives in a directory named with a fresh GUID under the temp path, so repeated or
    ''' parallel runs never share files, and the Finally removes it whichever check fails.
    ''' </summary>
    Protected Overrides Sub RunChecks(provider As IDbProvider)
        If provider.ProviderName = "SqlServer" Then
            Skip("[D-62] the read-only verify provider is a SQLite open mode (SQL Server verification is server-side)")
            Return
        End If

        Dim work = System.IO.Path.Combine(System.IO.Path.GetTempPath(),
            "WLPVro_" & Guid.NewGuid().ToString("N"))
        System.IO.Directory.CreateDirectory(work)
        Try
            ' The same canary runs twice, once with no key and once with a random per-run key.
            ' Read-only refusal is therefore proven for both a plain and an encrypted file,
            ' and no key is reused between runs.
            CanaryUnchanged(work, "plain.db", Nothing, "plaintext canary")
            CanaryUnchanged(work, "enc.db",
                            "canary-key-" & Guid.NewGuid().ToString("N"),
                            "encrypted canary ([WA-9] shape)")
            ReadsStillWork(work)
        Finally
            ' [P-101] A pool entry mid-transaction survives Close(); clear
            ' it before the directory goes, or Delete meets a locked file.
            SQLiteProvider.ClearConnectionPools()
            Try
                System.IO.Directory.Delete(work, True)
            Catch
                ' Leave-behind only; never a reason to fail a run.
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' The order matters. The file is built and filled through the writable provider, the pools
    ''' are cleared, the file is hashed, it is reopened read-only and attacked, the pools are
    ''' cleared again and it is rehashed. The two hashes are comparable only because no writer
    ''' handle is open at either moment.
    ''' </summary>
    Private Sub CanaryUnchanged(work As String, fileName As String,
                                key As String, label As String)
        Dim path = System.IO.Path.Combine(work, fileName)

        ' The test needs an actual fixture to run against, or a write
        ' elsewhere would pass silently: one table populated through the
        ' ORDINARY provider, then closed. One table suffices -- the
        ' property under test is provenance, not the catalogue's reach.
        Dim fixture As New SQLiteProvider(path, key)
        fixture.ExecuteNonQuery(
            "CREATE TABLE tblCanary (Id INTEGER PRIMARY KEY AUTOINCREMENT, Note NVARCHAR(100))")
        fixture.ExecuteNonQuery(
            "INSERT INTO tblCanary (Note) VALUES ('do-not-touch')")
        ' The writable fixture connection would otherwise stay pooled, so the baseline hash
        ' could be taken while another handle still holds the file.
        SQLiteProvider.ClearConnectionPools()

        ' This digest is the only baseline. The byte-identity check further down compares
        ' against it and nothing else.
        Dim digest = HashFile(path)

        ' [D-62] read-ONLY: no barrier, even over an unmigrated canary --
        ' connecting is allowed, mutating is not.
        Dim verifier As New SQLiteProvider(path, key, True)
        Check(verifier.IsReadOnly, label & ": the provider reports read-only")
        ' The absence of tblSchemaVersion is what makes this the unmigrated case, where
        ' opening read-only must still succeed.
        Check(Not verifier.TableExists("tblSchemaVersion"),
              label & ": canary starts unmigrated (version 0, whole catalogue pending)")

        ' Now mutate, exactly as a sloppy tool would. Here an Open that
        ' SUCCEEDS while every write FAILS is not a pre-check failure --
        ' it is read-only mode doing its job.
        Check(Refused(Sub() verifier.ExecuteNonQuery(
                  "INSERT INTO tblCanary (Note) VALUES ('intruder')")),
              label & ": INSERT is refused by the engine")
        ' Each statement kind is tried on its own because one refusal says nothing about
        ' another. Row inserts, updates and deletes are covered as well as CREATE and DROP of
        ' a table.
        Check(Refused(Sub() verifier.ExecuteNonQuery(
                  "UPDATE tblCanary SET Note = 'tampered'")),
              label & ": UPDATE is refused by the engine")
        Check(Refused(Sub() verifier.ExecuteNonQuery("DELETE FROM tblCanary")),
              label & ": DELETE is refused by the engine")
        Check(Refused(Sub() verifier.ExecuteNonQuery(
                  "CREATE TABLE tblCanaryIntruder (Id INTEGER PRIMARY KEY AUTOINCREMENT)")),
              label & ": CREATE TABLE is refused by the engine")
        Check(Refused(Sub() verifier.ExecuteNonQuery("DROP TABLE tblCanary")),
              label & ": DROP TABLE is refused by the engine")

        ' ...and the VERIFY TOOL's own migration run is a barrier write
        ' ([D-62]: functional, not incidental); refused outright on a
        ' read-only database -- the [D-62] root cause made a test.
        Check(Refused(Sub() Call New WorkshopLedgerPro.MigrationRunner(verifier,
                      Nothing).Run()),
              label & ": MigrationRunner.Run() is refused on a read-only database ([D-62] root cause)")
        ' A runner that wrote its version table and failed later would leave tblSchemaVersion
        ' behind. Its absence shows the refused run left nothing partial.
        Check(Not verifier.TableExists("tblSchemaVersion"),
              label & ": the refused migration created no tblSchemaVersion")

        ' The read-only handle is released before rehashing, mirroring the clear before the
        ' first hash.
        SQLiteProvider.ClearConnectionPools()
        ' The digests are hex strings of the full SHA-256 output, so equality means every byte
        ' of the main file matched.
        Check(HashFile(path) = digest,
              label & ": the database is BYTE-IDENTICAL after the read-only run")

        ' No-write is not only "same file SHA": a WAL file on disk is an
        ' equivalent mutation channel, so a read-only run must leave it
        ' absent or empty.
        Check(Not System.IO.File.Exists(path & "-wal") OrElse
              New System.IO.FileInfo(path & "-wal").Length = 0,
              label & ": a read-only run produced no WAL content")
    End Sub

    ''' <summary>
    ''' This is the converse of the canary. A fresh encrypted file is migrated through the
    ''' writable provider and then reopened read-only, so any failure here is a read being
    ''' blocked, not a missing schema.
    ''' </summary>
    Private Sub ReadsStillWork(work As String)
        ' Read-only must not mean barred: the provider still reads, and the
        ' invariant pass runs through it (PRAGMA query_only blocks writes, not
        ' reads). An empty-but-migrated canary satisfies every invariant.
        Dim path = System.IO.Path.Combine(work, "readable.db")
        Dim key = "readable-key-" & Guid.NewGuid().ToString("N")
        ' A writable provider is used here on purpose: the reader needs a migrated catalogue
        ' to find tables and run invariants against.
        Call New WorkshopLedgerPro.MigrationRunner(
            New SQLiteProvider(path, key), Nothing).Run()
        SQLiteProvider.ClearConnectionPools()

        Dim reader As New SQLiteProvider(path, key, True)
        Check(reader.TableExists("tblSchemaVersion"),
              "read-only provider can still READ (schema is visible)")

        ' Verify runs entirely through the read-only provider. The count of 10 asserts that
        ' every invariant produced a result, not just that none failed.
        Dim results = New UatInvariants(reader).Verify()
        Check(results.Count = 10,
              "the invariant pass runs through a read-only provider (" &
              results.Count & " of " & 10 & ")")
        Check(UatInvariants.AllPass(results),
              "an empty-but-migrated canary satisfies every invariant read-only")

        ' Pools are released so the Finally in RunChecks can delete readable.db.
        SQLiteProvider.ClearConnectionPools()
    End Sub

    ''' <summary>
    ''' Whether the action is rejected by the provider -- at Open or at a
    ''' write. Any exception counts as a refusal.
    ''' </summary>
    Private Shared Function Refused(action As Action) As Boolean
        ' If the action returns normally it was accepted and the result is False. Any
        ' exception, whatever its type, yields True.
        Try
            action.Invoke()
            Return False
        Catch ex As Exception
            Return True
        End Try
    End Function

    ''' <summary>
    ''' The file is opened with read access only, so hashing cannot itself change the file.
    ''' BitConverter renders the 32 hash bytes as dash-separated hex pairs.
    ''' </summary>
    Private Shared Function HashFile(path As String) As String
        Using sha As SHA256 = SHA256.Create(), stream As New System.IO.FileStream(
            path, System.IO.FileMode.Open, System.IO.FileAccess.Read)
            Return BitConverter.ToString(sha.ComputeHash(stream))
        End Using
    End Function
End Class
