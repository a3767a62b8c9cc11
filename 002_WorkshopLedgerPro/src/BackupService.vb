Imports System.IO
Imports Microsoft.Data.Sqlite

''' <summary>
''' Creates safe SQLite backups of the workshop database. The passphrase is
''' optional: keyed (SQLCipher) on an encrypted database, plain on a legacy
''' plaintext one. Uses the native online backup API (<c>BackupDatabase</c>)
''' and verifies the copy with a <c>PRAGMA integrity_check</c>.
''' </summary>
Public NotInheritable Class BackupService

    Private Sub New()
    End Sub

    ''' <summary>Backs the source database to <paramref name="destPath"/> and verifies it.</summary>
    Public Shared Function BackupSqlite(sourceDbPath As String, destPath As String, Optional ByVal passphrase As String = Nothing) As BackupResult
        Dim result As New BackupResult() With {.DestinationPath = destPath}
        Try
            ' A missing source returns here, before the log step at the end, so it leaves no
            ' Backup.log line; the destination is not touched.
            If Not File.Exists(sourceDbPath) Then
                result.Message = "Source database not found: " & sourceDbPath
                Return result
            End If

            Dim destDir = Path.GetDirectoryName(destPath)
            ' A bare file name has an empty directory part, so no folder is created and the
            ' destination resolves against the current directory.
            If Not String.IsNullOrEmpty(destDir) AndAlso Not Directory.Exists(destDir) Then Directory.CreateDirectory(destDir)

            ' Release pooled source handles so the backup sees no live writer.
            SQLiteProvider.ClearConnectionPools()
            ' This removes any file already at the destination, including the zero-length file
            ' that UniqueOutputPath.Reserve creates when BackupToDefault claims the name, so
            ' the backup is written into a fresh file.
            If File.Exists(destPath) Then File.Delete(destPath)

            ' Keyed source + keyed destination so the backup matches the db's mode.
            Using src = SQLiteProvider.OpenKeyed(sourceDbPath, passphrase), dst = SQLiteProvider.OpenKeyed(destPath, passphrase)
                ' Both connections get the same passphrase, so the copy uses the same key as
                ' the source. The caller must pass the key the source was created with, or the
                ' open or the backup fails and the catch reports it.
                src.BackupDatabase(dst)   ' native online backup: complete & consistent
            End Using

            ' Detach pooled handles on the freshly written file before integrity_check.
            SQLiteProvider.ClearConnectionPools()

            ' Success depends only on verification, not on the copy having been written. A
            ' copy that fails integrity_check stays on disk and is reported as a failure.
            result.IntegrityOk = VerifyIntegrity(destPath, passphrase)
            result.SizeBytes = New FileInfo(destPath).Length
            result.Success = result.IntegrityOk
            result.Message = If(result.Success, "Backup completed and verified.", "Backup written but integrity check failed.")
        Catch ex As Exception
            result.Success = False
            result.Message = "Backup failed: " & ex.Message
        End Try

        ' This runs after both a verified result and a caught exception, so every attempt that
        ' got past the source check leaves one log line.
        Log(sourceDbPath, result)
        Return result
    End Function

    ''' <summary>Backs up into the reserved default backup folder with a timestamped name.</summary>
    Public Shared Function BackupToDefault(sourceDbPath As String, Optional ByVal passphrase As String = Nothing) As BackupResult
        ' The timestamp has one-second resolution. Two backups in the same second share a base
        ' name, and Reserve separates them as name.db, name-2.db and so on.
        AppPaths.EnsureAllFolders()
        ' UniqueOutputPath atomically claims the name (CreateNew) up front, so two
        ' backups can never be handed the same destination even if triggered together.
        Dim baseName = "WorkshopLedgerPro_Backup_" & DateTime.Now.ToString("yyyyMMdd_HHmmss")
        Dim dest = UniqueOutputPath.Reserve(AppPaths.BackupsFolder, baseName, ".db")
        Return BackupSqlite(sourceDbPath, dest, passphrase)
    End Function

    ''' <summary>True if the database passes <c>PRAGMA integrity_check</c> with key <paramref name="passphrase"/>.</summary>
    Public Shared Function VerifyIntegrity(dbPath As String, Optional ByVal passphrase As String = Nothing) As Boolean
        ' Open errors, a wrong key and query errors all become False rather than an exception.
        ' integrity_check returns the single row ok for a sound file and otherwise its first
        ' problem row, which fails the comparison.
        Try
            Using cn = SQLiteProvider.OpenKeyed(dbPath, passphrase) ' keyed for encrypted, plain when legacy
                Using cmd As New SqliteCommand("PRAGMA integrity_check;", cn)
                    Dim r = cmd.ExecuteScalar()
                    Return r IsNot Nothing AndAlso String.Equals(Convert.ToString(r), "ok", StringComparison.OrdinalIgnoreCase)
                End Using
            End Using
        Catch
            Return False
        End Try
    End Function

    Private Shared Sub Log(sourceDbPath As String, result As BackupResult)
        Try
            AppPaths.EnsureAllFolders()
            ' Each line holds a round-trip o-format timestamp, OK or FAIL, both paths, the
            ' byte size (0 if the file size was never read), the integrity flag and the
            ' message.
            Dim line = $"{DateTime.Now:o}  {(If(result.Success, "OK", "FAIL"))}  " _
                     & $"src={sourceDbPath}  dest={result.DestinationPath}  bytes={result.SizeBytes}  " _
                     & $"integrity={(If(result.IntegrityOk, "ok", "FAILED"))}  {result.Message}{Environment.NewLine}"
            File.AppendAllText(Path.Combine(AppPaths.LogsFolder, "Backup.log"), line)
        Catch
            ' Logging must never break a backup.
        End Try
    End Sub
End Class
