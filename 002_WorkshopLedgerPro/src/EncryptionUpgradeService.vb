Imports System.IO
Imports System.Text
Imports Microsoft.Data.Sqlite

''' <summary>Outcome of an at-rest database encryption (upgrade) attempt.</summary>
Public Class EncryptionUpgradeResult
    ''' <summary>
    ''' Success is set only after the swap. BackupVerified and RowsVerified show how far an
    ''' upgrade got when it stops early, and BackupPath is filled once the backup is attempted.
    ''' </summary>
    Public Property Success As Boolean
    Public Property BackupPath As String
    Public Property BackupVerified As Boolean
    Public Property RowsVerified As Boolean
    Public Property Message As String
End Class

''' <summary>
''' Encrypts the workshop database at rest with SQLCipher.
'''
''' It detects a pre-existing plaintext database (via the standard SQLite file
''' header) and upgrades it in one operation that:
'''   - refuses to proceed unless a forced, verified pre-encryption backup succeeds;
'''   - writes a brand-new encrypted copy via sqlcipher_export() and only swaps it in
'''     once the encrypted copy re-opens with the correct key AND passes integrity_check;
'''   - is ONE-WAY;
'''   - logs the event and keeps the pre-encryption backup on disk (never deletes it).
''' </summary>
Public NotInheritable Class EncryptionUpgradeService

    Private Sub New()
    End Sub

    ' Standard SQLite file header: "SQLite format 3" + NUL. A SQLCipher database
    ' begins with a random 16-byte salt, so it never carries this header.
    Private Const SqliteMagic As String = "SQLite format 3" & vbNullChar

    ''' <summary>
    ''' True if the file at <paramref name="dbPath"/> is a legacy PLAINTEXT SQLite database,
    ''' identified by the standard SQLite header (never an encrypted file).
    ''' A file that is missing, empty or unreadable returns False.
    ''' </summary>
    Public Shared Function IsPlaintextSqlite(dbPath As String) As Boolean
        ' A Nothing, empty or missing path returns False, so UpgradeInPlace reports a missing
        ' file as having nothing to upgrade.
        If String.IsNullOrEmpty(dbPath) OrElse Not File.Exists(dbPath) Then Return False
        Try
            ' header(15) declares 16 bytes, indices 0 to 15, which is exactly the length of
            ' the magic string including its NUL.
            Dim header(15) As Byte
            Using fs As New FileStream(dbPath, FileMode.Open, FileAccess.Read)
                ' A file shorter than 16 bytes reads short and is reported as not plaintext. A
                ' single Read call is trusted to return the full header otherwise.
                If fs.Read(header, 0, 16) < 16 Then Return False
            End Using
            ' ASCII decoding maps each byte to one character, so this compares all 16 bytes
            ' one to one. Any read error in the Try becomes False.
            Return Encoding.ASCII.GetString(header) = SqliteMagic
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Encrypts the plaintext database at <paramref name="dbPath"/> in place under key
    ''' <paramref name="passphrase"/>. No other connection may be open to it (call this
    ''' before the rest of startup). Returns a result; the database is left untouched
    ''' on any failure.
    ''' </summary>
    Public Shared Function UpgradeInPlace(dbPath As String, passphrase As String) As EncryptionUpgradeResult
        Dim result As New EncryptionUpgradeResult()

        ' The file type is checked before the key, so an already-encrypted or missing file
        ' reports that there is nothing to upgrade even when no key is given.
        If Not IsPlaintextSqlite(dbPath) Then
            result.Message = "The database is not a plaintext SQLite file (already encrypted, or missing) -- nothing to upgrade."
            Return result
        End If
        If String.IsNullOrEmpty(passphrase) Then
            result.Message = "No encryption key was supplied for the upgrade."
            Return result
        End If

        Try
            AppPaths.EnsureAllFolders()

            ' 1. Forced, VERIFIED pre-encryption backup (never negotiable).
            Dim stamp = DateTime.Now.ToString("yyyyMMdd_HHmmss")
            ' The name is stamped to the second in the dedicated pre-encryption folder.
            ' BackupSqlite deletes any file already at that name before writing.
            Dim preBackup = Path.Combine(AppPaths.PreEncryptionBackupsFolder, "WorkshopLedgerPro_PreEncryption_" & stamp & ".db")
            ' No passphrase is passed because the source is still plaintext. A backup that
            ' fails or does not verify stops the upgrade before the database is touched.
            Dim bk = BackupService.BackupSqlite(dbPath, preBackup)
            result.BackupPath = preBackup
            result.BackupVerified = bk.Success AndAlso bk.IntegrityOk
            If Not result.BackupVerified Then
                result.Message = "Refusing to encrypt: the forced pre-encryption backup did not verify (" & bk.Message & ")."
                Return result
            End If

            ' 2. Release pooled source handles so the export sees no live writer.
            SQLiteProvider.ClearConnectionPools()

            ' 3. Export a brand-new encrypted copy FROM the plaintext source.
            ' ATTACH the destination as an empty file and key it via the KEY clause.
            Dim tmp = dbPath & ".enc.tmp"
            ' This clears a temp copy left by an earlier failed run, so the export writes into
            ' a new empty file.
            SafeDelete(tmp)

            ' The source is opened with no key because it is still plaintext at this point.
            Using srcCn = SQLiteProvider.OpenKeyed(dbPath, Nothing)
                Using attachCmd As SqliteCommand = srcCn.CreateCommand()
                    ' The temp path and the key are bound as parameters, not spliced into the
                    ' SQL, so quotes in either cannot break the statement.
                    attachCmd.CommandText = "ATTACH DATABASE @enc AS enc KEY @key;"
                    attachCmd.Parameters.AddWithValue("@enc", tmp)
                    attachCmd.Parameters.AddWithValue("@key", passphrase)
                    attachCmd.ExecuteNonQuery()
                End Using
                ' 4. Copy every object + row from main (plaintext) into enc (SQLCipher).
                Using exportCmd As SqliteCommand = srcCn.CreateCommand()
                    ' sqlcipher_export copies the schema and data of main into the attached
                    ' enc database, which is encrypted under the key given in the ATTACH.
                    exportCmd.CommandText = "SELECT sqlcipher_export('enc');"
                    exportCmd.ExecuteNonQuery()
                End Using

                Using detachCmd As SqliteCommand = srcCn.CreateCommand()
                    ' The copy is detached before the connection closes, so the temp file has
                    ' no open handle when it is verified and renamed.
                    detachCmd.CommandText = "DETACH DATABASE enc;"
                    detachCmd.ExecuteNonQuery()
                End Using
            End Using
            ' Pooled connections are cleared again so the verification opens and the later
            ' renames are not blocked by a handle still holding either file.
            SQLiteProvider.ClearConnectionPools()

            ' 5. VERIFY the new encrypted copy before any swap -- never promote an
            '    encryption we cannot PROVE is readable with the correct key.
            Dim srcTables = CountUserTables(dbPath, Nothing)
            Dim encTables = CountUserTables(tmp, passphrase)
            Dim encIntegrity = KeyedIntegrityOk(tmp, passphrase)
            ' All three checks must hold. With 12 tbl tables on each side and integrity ok,
            ' the check passes. If the copy cannot be opened with the key, CountUserTables
            ' returns -1, and 12 against -1 fails. A database with no tbl tables also fails,
            ' because encTables must be above zero.
            result.RowsVerified = (srcTables = encTables) AndAlso encIntegrity AndAlso encTables > 0
            If Not result.RowsVerified Then
                ' The failed copy is deleted. The plaintext file has not been moved yet, and
                ' the verified backup from step 1 stays on disk.
                SafeDelete(tmp)
                result.Message = $"Encryption produced an unreadable copy (tables src={srcTables} enc={encTables}, integrity={encIntegrity}); the original plaintext database is untouched. Backup: {preBackup}"
                Return result
            End If

            ' 6. Swap the encrypted copy in (rename-into-place).
            '    The plaintext is moved aside during the swap, then removed.
            SQLiteProvider.ClearConnectionPools()
            ' File.Move does not overwrite an existing file, so any stale .preenc.bak is
            ' deleted first. Then the plaintext is renamed aside and the verified copy is
            ' renamed into dbPath.
            Dim legacyBackup = dbPath & ".preenc.bak"
            SafeDelete(legacyBackup)
            File.Move(dbPath, legacyBackup)
            Try
                File.Move(tmp, dbPath)
            Catch moveEx As Exception
                ' The plaintext is renamed back so the database path is never left empty.
                Try
                    File.Move(legacyBackup, dbPath)
                Catch
                    result.Message = $"Encryption upgrade failed while swapping files: {moveEx.Message}. The plaintext database is at {legacyBackup} and the verified encrypted copy at {tmp}. Backup: {preBackup}"
                    Return result
                End Try
                Throw
            End Try
            For Each side In New String() {"-wal", "-shm"}
                SafeDelete(legacyBackup & side) ' orphans of the dead plaintext db
            Next
            ' This deletes the moved-aside plaintext. The verified pre-encryption backup
            ' becomes the only plaintext copy kept.
            SafeDelete(legacyBackup)

            ' 7. Log the event (backup path + table count, one-way).
            LogEvent(dbPath, preBackup, srcTables)

            result.Success = True
            result.Message = "Database encrypted at rest. A verified plaintext backup was kept at " & preBackup & ". This change is ONE-WAY."
            Return result
        Catch ex As Exception
            result.Message = "Encryption upgrade failed: " & ex.Message & " (the original database is unchanged)."
            ' This removes a partial encrypted copy left by whichever step threw. The
            ' pre-encryption backup is never deleted on this path.
            SafeDelete(dbPath & ".enc.tmp")
            Return result
        End Try
    End Function

    ' ---- helpers ----------------------------------------------------------------

    Private Shared Function CountUserTables(dbPath As String, passphrase As String) As Integer
        ' Only tables whose names start with tbl are counted (LIKE ignores ASCII case), so
        ' both files are compared on the same set. Any open, key or query failure returns -1,
        ' which never equals a real count.
        Try
            Using cn = SQLiteProvider.OpenKeyed(dbPath, passphrase)
                Using cmd = cn.CreateCommand()
                    cmd.CommandText = "SELECT COUNT(*) FROM sqlite_master WHERE type='table' AND name LIKE 'tbl%'"
                    Return Convert.ToInt32(cmd.ExecuteScalar())
                End Using
            End Using
        Catch
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Any exception, such as from a wrong key, gives False. The result must be the single row
    ''' ok to pass.
    ''' </summary>
    Private Shared Function KeyedIntegrityOk(dbPath As String, passphrase As String) As Boolean
        Try
            Using cn = SQLiteProvider.OpenKeyed(dbPath, passphrase)
                Using cmd = cn.CreateCommand()
                    cmd.CommandText = "PRAGMA integrity_check;"
                    Dim r = cmd.ExecuteScalar()
                    Return r IsNot Nothing AndAlso String.Equals(Convert.ToString(r), "ok", StringComparison.OrdinalIgnoreCase)
                End Using
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' This swallows every error, so a locked or undeletable file is left in place without
    ''' notice to the caller.
    ''' </summary>
    Private Shared Sub SafeDelete(path As String)
        Try
            If File.Exists(path) Then File.Delete(path)
        Catch
        End Try
    End Sub

    Private Shared Sub LogEvent(dbPath As String, backupPath As String, tables As Integer)
        Try
            AppPaths.EnsureAllFolders()
            ' The table count logged comes from the source, which the verification has just
            ' shown equals the encrypted copy's count.
            Dim line As String = $"{DateTime.Now:o}  ENCRYPT-AT-REST  db={dbPath}  preencryption_backup={backupPath}  tables={tables}  one_way=true{Environment.NewLine}"
            File.AppendAllText(Path.Combine(AppPaths.LogsFolder, "Encryption.log"), line)
        Catch
            ' Logging must never fail an encryption.
        End Try
    End Sub
End Class
