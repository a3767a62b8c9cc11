''' <summary>The app-side <b>database backup</b> ([D-20]): snapshots a
''' <b>verifiably-good copy</b> of the database — a timestamped copy through the SQLite backup
''' API, checked with PRAGMA integrity_check. SQLite only: on SQL Server the server's own backup
''' is the workshop's job. This is a deliberate backup COPY, distinct from the forensic data
''' RECOVERY export ([D-58]).</summary>
Public NotInheritable Class BackupTest
    Inherits TestSuiteBase

    Public Overrides ReadOnly Property Name As String
        Get
            Return "Backup"
        End Get
    End Property

    ''' <summary>
    ''' The provider's own database is never used here; only its name decides whether the test runs.
    ''' </summary>
    Protected Overrides Sub RunChecks(provider As IDbProvider)
        If provider.ProviderName <> "SQLite" Then
            Skip("Backup is SQLite-only (SQL Server backup is the server's own job)")
            Return
        End If

        ' Fresh source and destination paths in the temp folder, made unique by GUIDs.
        Dim srcPath As String = IO.Path.Combine(IO.Path.GetTempPath(), "WLPBak_src_" & Guid.NewGuid().ToString("N") & ".db")
        Dim bakPath As String = IO.Path.Combine(IO.Path.GetTempPath(), "WLPBak_dst_" & Guid.NewGuid().ToString("N") & ".db")
        Try
            ' A migrated, real-shaped database as the source.
            Call New MigrationRunner(New SQLiteProvider(srcPath)).Run()

            ' Works on file paths only, copying the migrated source to bakPath and reporting
            ' success, size and the integrity-check result.
            Dim r As BackupResult = BackupService.BackupSqlite(srcPath, bakPath)

            Check(r.Success, "backup reports success")
            Check(IO.File.Exists(bakPath), "the backup file exists on disk")
            Check(r.SizeBytes > 0, "the backup file is non-empty")
            Check(r.IntegrityOk, "the backup passes PRAGMA integrity_check")

            ' The copy is a REAL workshop: all 42 tables, at the live schema version.
            Dim backupDb As New SQLiteProvider(bakPath)
            ' Both 42 tables and schema version 16 are fixed numbers, so adding a table or a
            ' migration means updating these checks.
            Check(TestDb.CountTables(backupDb) = 42, "the backup carries all 42 tables")
            Check(Convert.ToInt32(backupDb.ExecuteScalar("SELECT MAX(VersionNumber) FROM tblSchemaVersion")) = 16,
                  "the backup is at schema version 16")
        Finally
            ' Deletes both databases and their -wal and -shm side files, swallowing every delete
            ' error.
            For Each p As String In {srcPath, bakPath}
                For Each suffix As String In {"", "-wal", "-shm"}
                    Try
                        If IO.File.Exists(p & suffix) Then IO.File.Delete(p & suffix)
                    Catch
                    End Try
                Next
            Next
        End Try
    End Sub

End Class
