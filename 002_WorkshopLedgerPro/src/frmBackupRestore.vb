Imports System.IO
Imports Syrara.DataProtection

''' <summary>
''' Backup and restore work only when _sqlitePath is non-empty; an empty path marks a SQL Server
''' install, and every action reports that instead of touching files.
''' </summary>
Public Class frmBackupRestore
    Inherits ThemedForm

    ''' <summary>
    ''' _provider is used only for audit rows; backups and restores act on the file at _sqlitePath
    ''' directly.
    ''' </summary>
    Private ReadOnly _provider As IDbProvider
    ''' <summary>
    ''' _guard may be Nothing, and then every permission check passes.
    ''' </summary>
    Private ReadOnly _guard As Licensing.AccessGuard
    Private ReadOnly _sqlitePath As String
    Private ReadOnly _actorUserId As Long?
    Private ReadOnly _actorName As String

    Private _lblInfo As Label
    Private _lblStatus As Label
    Private _numReminder As NumericUpDown
    ''' <summary>
    ''' Round-trip UTC text of the last successful backup, or "" when none is known; it is fed with
    ''' _reminderDays to BackupReminder.Evaluate.
    ''' </summary>
    Private _lastBackupIso As String = ""
    Private _reminderDays As Integer = 3
    ''' <summary>
    ''' Holds the staleness result of the latest RefreshStatus so it can be read without evaluating
    ''' again.
    ''' </summary>
    Private _lastStale As Boolean
    ''' <summary>
    ''' USB drive discovery goes through this delegate, so the USB path can run against a given
    ''' drive list instead of the machine's real drives.
    ''' </summary>
    Private _driveLister As Func(Of List(Of String)) = AddressOf DefaultRemovableDrives

    Public Sub New(provider As IDbProvider, guard As Licensing.AccessGuard, sqlitePath As String, actorUserId As Long?, actorName As String)
        _provider = provider
        _guard = guard
        _sqlitePath = sqlitePath
        _actorUserId = actorUserId
        _actorName = actorName
        BuildUi()
    End Sub

    Private Sub BuildUi()
        Text = "Backup & Restore"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MaximizeBox = False
        MinimizeBox = False
        ClientSize = New Drawing.Size(600, 340)
        Font = UiTheme.BaseFont

        Dim btnBackup As New Button() With {.Text = "Back up now…", _
            .Location = New Drawing.Point(24, 24), .Size = New Drawing.Size(150, 40)}
        AddHandler btnBackup.Click, AddressOf OnBackup

        Dim btnUsb As New Button() With {.Text = "Back up to USB…", _
            .Location = New Drawing.Point(184, 24), .Size = New Drawing.Size(150, 40)}
        AddHandler btnUsb.Click, AddressOf OnUsbBackup

        Dim btnRestore As New Button() With {.Text = "Restore…", _
            .Location = New Drawing.Point(344, 24), .Size = New Drawing.Size(150, 40)}
        AddHandler btnRestore.Click, AddressOf OnRestore

        _lblStatus = New Label() With {.Location = New Drawing.Point(24, 82), .Size = New Drawing.Size(552, 24), .Font = UiTheme.BoldFont}

        Me.Controls.Add(New Label() With {.Text = "Remind me to back up every", .Location = New Drawing.Point(24, 120), .AutoSize = True})
        ' Range 1 to 90 days; Load clamps the saved setting into this range before assigning
        ' Value, since a Value outside Minimum to Maximum throws.
        _numReminder = New NumericUpDown() With {.Location = New Drawing.Point(230, 116), .Size = New Drawing.Size(56, 26), .Minimum = 1, .Maximum = 90, .Value = 3}
        ' The handler is attached while Value is 3, so when Load assigns a different saved value,
        ' ValueChanged fires and the config is saved again.
        AddHandler _numReminder.ValueChanged, AddressOf OnReminderChanged
        Me.Controls.Add(New Label() With {.Text = "day(s)", .Location = New Drawing.Point(292, 120), .AutoSize = True})

        _lblInfo = New Label() With {.Location = New Drawing.Point(24, 160), .Size = New Drawing.Size(552, 160), .ForeColor = Drawing.Color.DimGray}

        Me.Controls.AddRange(New Control() {btnBackup, btnUsb, btnRestore, _lblStatus, _numReminder, _lblInfo})
    End Sub

    Private Sub frmBackupRestore_Load(sender As Object, e As EventArgs) _
            Handles MyBase.Load
        ' With no loaded config the defaults are 3 days and no recorded backup.
        _reminderDays = If(Startup.Config IsNot Nothing, Startup.Config.BackupReminderDays, 3)
        _lastBackupIso = If(Startup.Config IsNot Nothing, Startup.Config.LastBackupAt, "")
        ' Zero or negative values become 1, and the next line also caps at 90: a saved 120 sets
        ' the spinner to 90, whose ValueChanged then rewrites _reminderDays and the config to 90.
        If _reminderDays < 1 Then _reminderDays = 1
        _numReminder.Value = Math.Min(_numReminder.Maximum, Math.Max(_numReminder.Minimum, CDec(_reminderDays)))
        ' Only the explanatory text differs here; the buttons stay enabled on SQL Server and
        ' refuse when clicked.
        If String.IsNullOrEmpty(_sqlitePath) Then
            _lblInfo.Text = "This installation uses SQL Server. Backups are performed on the server (your DBA's backup job)."
        Else
            _lblInfo.Text = "Manual backup writes a verified copy you can keep off-site (a USB stick is ideal). Restore always takes a fresh pre-restore backup first."
        End If
        RefreshStatus()
    End Sub

    Private Sub RefreshStatus()
        ' Passes UTC now, the same clock RecordBackup uses for the stored timestamp.
        Dim s = BackupReminder.Evaluate(_lastBackupIso, _reminderDays, DateTime.UtcNow)
        _lastStale = s.IsStale
        _lblStatus.Text = s.Text
        _lblStatus.ForeColor = If(s.IsStale, Drawing.Color.Firebrick, Drawing.Color.ForestGreen)
    End Sub

    ''' <summary>
    ''' Every spin step saves the config at once; save errors are swallowed, so the value may last
    ''' only for this session.
    ''' </summary>
    Private Sub OnReminderChanged(sender As Object, e As EventArgs)
        _reminderDays = CInt(_numReminder.Value)
        If Startup.Config IsNot Nothing Then
            Startup.Config.BackupReminderDays = _reminderDays
            SaveConfigQuietly()
        End If
        RefreshStatus()
    End Sub

    Private Sub OnBackup(sender As Object, e As EventArgs)
        ' Permission is checked before the SQLite path, so a user without Backup.Run gets the
        ' permission message even on SQL Server.
        If _guard IsNot Nothing AndAlso Not _guard.CanAccess("Backup.Run") Then
            _lblInfo.Text = "You do not have permission to back up."
            Return
        End If
        If String.IsNullOrEmpty(_sqlitePath) Then
            _lblInfo.Text = "SQL Server backups are the server's job."
            Return
        End If
        ' Cancelling the dialog returns with no backup, no audit row and no change to the
        ' last-backup time.
        Using dlg As New SaveFileDialog()
            dlg.Filter = "SQLite backup (*.db)|*.db"
            dlg.FileName = "WorkshopLedgerPro-backup.db"
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            RunBackupTo(dlg.FileName)
        End Using
    End Sub

    Private Sub OnUsbBackup(sender As Object, e As EventArgs)
        If _guard IsNot Nothing AndAlso Not _guard.CanAccess("Backup.Run") Then
            _lblInfo.Text = "You do not have permission to back up."
            Return
        End If
        If String.IsNullOrEmpty(_sqlitePath) Then
            _lblInfo.Text = "SQL Server backups are the server's job."
            Return
        End If
        ' The first ready removable drive is used without asking, and the file name carries only
        ' the local date, so two USB backups on one day target the same path.
        Dim dest = ResolveUsbTarget(_driveLister())
        If String.IsNullOrEmpty(dest) Then
            _lblInfo.Text = "No USB drive detected. Insert a removable drive and try again."
            Return
        End If
        RunBackupTo(dest)
    End Sub

    Private Sub RunBackupTo(destPath As String)
        ' The key is resolved once and then used for the backup, for the [encrypted] tag and for
        ' the decision to copy the recovery bundle.
        Dim key = SqliteKey()
        Dim result = BackupService.BackupSqlite(_sqlitePath, destPath, key)
        ' The tag is shown only when the backup was made with a key.
        Dim keyTag As String = If(String.IsNullOrEmpty(key), "", " [encrypted]")
        _lblInfo.Text = If(result.Success, _
                           "Backup complete" & keyTag & " (" & CStr(result.SizeBytes) & " bytes, integrity " & CStr(result.IntegrityOk) & "):" & _
                           Environment.NewLine & destPath, _
                           "Backup failed: " & result.Message)
        ' An encrypted backup must be self-sufficient, so carry the recovery bundle beside it.
        If result.Success AndAlso Not String.IsNullOrEmpty(key) Then
            CopyRecoveryBundleBeside(destPath)
        End If
        ' The audit row is written whether or not the backup succeeded, with the same wording;
        ' only success updates the last-backup time.
        Call New AuditRepository(_provider).Write("Update", _actorName, _actorUserId, "Backup", Nothing, "Manual backup to " & destPath & keyTag, Nothing, Nothing)
        If result.Success Then RecordBackup()
    End Sub

    ''' <summary>
    ''' Returns the key of the SQLite database, or "" for a plaintext database or when
    ''' the key cannot be resolved, so backup/restore never hard-errors on key discovery.
    ''' </summary>
    Private Function SqliteKey() As String
        Try
            ' A pre-encryption plaintext database has no key yet: "" keeps the backup
            ' portable (it is encrypted on the next start).
            If EncryptionUpgradeService.IsPlaintextSqlite(_sqlitePath) Then Return ""
            Return KeyStore.Acquire(AppPaths.ConfigFolder, True).DatabasePassphrase
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>Copy the Recovery bundle to sit beside a backup, if one has been made.</summary>
    Private Shared Sub CopyRecoveryBundleBeside(destPath As String)
        Try
            ' The bundle is read from the config folder and copied under the same fixed name, so
            ' each encrypted backup written to a folder replaces the bundle already there.
            Dim src = Path.Combine(AppPaths.ConfigFolder, "recovery.wlpkey")
            If File.Exists(src) Then
                ' GetFullPath first lets a relative destination still yield a folder; any copy
                ' error is swallowed and the success message already shown is left as it is.
                Dim destDir = Path.GetDirectoryName(Path.GetFullPath(destPath))
                File.Copy(src, Path.Combine(destDir, "recovery.wlpkey"), True)
            End If
        Catch
        End Try
    End Sub

    Private Sub RecordBackup()
        ' The "o" format gives round-trip ISO 8601 text in UTC, which is stored in LastBackupAt
        ' and passed to Evaluate.
        _lastBackupIso = DateTime.UtcNow.ToString("o")
        If Startup.Config IsNot Nothing Then
            Startup.Config.LastBackupAt = _lastBackupIso
            SaveConfigQuietly()
        End If
        RefreshStatus()
    End Sub

    ''' <summary>
    ''' It reads the shared Startup.Config, so it can be Shared; failures are ignored so a config
    ''' write never interrupts a backup or a setting change.
    ''' </summary>
    Private Shared Sub SaveConfigQuietly()
        Try
            ConfigService.Save(Startup.Config)
        Catch
        End Try
    End Sub

    Private Shared Function ResolveUsbTarget(drives As List(Of String)) As String
        If drives Is Nothing OrElse drives.Count = 0 Then Return ""
        ' Only drives(0) is used; a null or empty list gives "", which OnUsbBackup reports as no
        ' USB drive.
        Return Path.Combine(drives(0), "WorkshopLedgerPro-backup-" & DateTime.Now.ToString("yyyyMMdd") & ".db")
    End Function

    Private Shared Function DefaultRemovableDrives() As List(Of String)
        Dim result As New List(Of String)()
        Try
            For Each d In DriveInfo.GetDrives()
                ' Only removable drives that report ready count; an enumeration error keeps
                ' whatever was gathered before it, possibly an empty list.
                If d.DriveType = DriveType.Removable AndAlso d.IsReady Then result.Add(d.RootDirectory.FullName)
            Next
        Catch
        End Try
        Return result
    End Function

    Private Sub OnRestore(sender As Object, e As EventArgs)
        If _guard IsNot Nothing AndAlso Not _guard.CanAccess("Restore.Run") Then
            _lblInfo.Text = "You do not have permission to restore."
            Return
        End If
        If String.IsNullOrEmpty(_sqlitePath) Then
            _lblInfo.Text = "Restore is a single-PC (SQLite) operation."
            Return
        End If
        Using dlg As New OpenFileDialog()
            dlg.Filter = "SQLite backup (*.db)|*.db|All files (*.*)|*.*"
            dlg.CheckFileExists = True
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                ' Resolve the key that opens the backup; a pre-encryption plaintext
                ' backup needs none and is recognised and labelled.
                Dim backupKey As String = Nothing
                Dim isPlaintext = EncryptionUpgradeService.IsPlaintextSqlite(dlg.FileName)
                ' Returning here keeps the message TryResolveRestoreKey left in _lblInfo; for a
                ' plaintext backup backupKey stays Nothing.
                If Not isPlaintext AndAlso Not TryResolveRestoreKey(dlg.FileName, backupKey) Then Return
                Dim backupVer = ReadVersion(dlg.FileName, backupKey)
                ' The last catalogue entry is taken as the highest schema version this build
                ' knows.
                Dim appMax = MigrationCatalogue.All()(MigrationCatalogue.All().Count - 1).Version
                ' A backup from a newer build is refused, e.g. version 14 against appMax 12 stops
                ' here before anything is overwritten.
                If backupVer > appMax Then
                    _lblInfo.Text = "This backup is schema version " & CStr(backupVer) & " but this app supports up to " & CStr(appMax) & ". Update the app before restoring."
                    Return
                End If
                ' The plaintext flag drives the prompt and the tag.
                Dim plaintextTag As String = If(isPlaintext, " (a plaintext pre-encryption backup -- it will be encrypted automatically on the next start)", "")
                If MessageBox.Show(Me, "Restore will replace the current database. A pre-restore backup is taken first. Continue?" & plaintextTag, "Restore", MessageBoxButtons.YesNo) <> DialogResult.Yes Then Return
                ' The pre-restore copy sits beside the live database, named with a UTC time to the
                ' second, so repeated restores get distinct names unless two fall within one
                ' second.
                Dim pre = _sqlitePath & ".pre-restore-" & DateTime.UtcNow.ToString("yyyyMMddHHmmss") & ".db"
                ' The pre-restore backup uses the live database's own key, not the key that opened
                ' the chosen backup.
                Dim preResult = BackupService.BackupSqlite(_sqlitePath, pre, SqliteKey())
                ' A failed safety copy aborts before the live database is touched.
                If Not preResult.Success Then
                    _lblInfo.Text = "Aborted: the pre-restore backup failed (" & preResult.Message & ")."
                    Return
                End If
                ' The backup file is copied byte for byte over the live database; if the file is
                ' locked this throws into the Catch below, after the pre-restore copy already
                ' exists.
                File.Copy(dlg.FileName, _sqlitePath, True)
                Call New AuditRepository(_provider).Write("Update", _actorName, _actorUserId, "Restore", Nothing, _
                    "Restored from " & dlg.FileName & " (pre-restore backup: " & pre & ")" & If(isPlaintext, " [plaintext->will encrypt on next boot]", " [encrypted]"), Nothing, Nothing)
                ' The restart prompt appears only after the copy and the audit row have both
                ' succeeded.
                MessageBox.Show(Me, "Restore complete. Please close and reopen WorkshopLedger Pro." & plaintextTag, "Restore")
                _lblInfo.Text = "Restored. Pre-restore backup: " & pre
            Catch ex As Exception
                _lblInfo.Text = "Restore failed (the database may be in use): " & ex.Message
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Opens the file with the given key, Nothing for plaintext, and reads the highest recorded
    ''' schema version; any exception yields 0.
    ''' </summary>
    Private Shared Function ReadVersion(dbPath As String, key As String) As Integer
        Try
            Dim p As New SQLiteProvider(dbPath, key)
            Return Convert.ToInt32(p.ExecuteScalar("SELECT MAX(VersionNumber) FROM tblSchemaVersion"))
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Finds a key that opens <paramref name="backupPath"/>: this machine's DPAPI key
    ''' first, else — for a restore onto a replacement PC — a Recovery Key entered
    ''' by the user plus the Recovery bundle beside (or near) the backup. On success
    ''' the chosen key is returned through <paramref name="key"/>. When no local key
    ''' store exists, the recovered key is written back so the restored machine opens
    ''' the database on its own next time.
    ''' </summary>
    Private Function TryResolveRestoreKey(backupPath As String, ByRef key As String) As Boolean
        ' The machine's key store is read only if it already exists; any error leaves machineKey
        ' empty and moves on to the recovery route.
        Dim machineKey As String = ""
        Try
            Dim machineStore As New KeyStore(AppPaths.ConfigFolder)
            If machineStore.Exists() Then
                machineStore.Initialize()
                machineKey = machineStore.DatabasePassphrase
            End If
        Catch
        End Try

        ' A local key counts only if it passes the backup's integrity check, so a backup made on
        ' another machine falls through even when this machine has its own key.
        If Not String.IsNullOrEmpty(machineKey) AndAlso BackupService.VerifyIntegrity(backupPath, machineKey) Then
            key = machineKey
            Return True
        End If

        ' Machine key failed (or DPAPI is gone) — fall back to the Recovery bundle.
        Dim bundle = FindRecoveryBundle(backupPath)
        If bundle Is Nothing Then
            _lblInfo.Text = "This backup is encrypted and cannot be opened with this machine's key, and no Recovery bundle (recovery.wlpkey) was found beside it. Copy recovery.wlpkey next to the backup, or restore on the original machine."
            Return False
        End If

        ' The user is asked for the Recovery Key only after a bundle has been found, so there is
        ' always something for the key to open.
        Dim userKey As String = InputBox("This backup was encrypted on another machine. Enter your printed Recovery Key:", "Recovery Key", "")
        ' Cancel or a blank entry returns False without changing _lblInfo.
        If String.IsNullOrWhiteSpace(userKey) Then Return False

        Dim checksumError As String = Nothing
        ' The checksum is checked before Import, so a mistyped key gets the checksum message
        ' instead of an import error.
        If Not RecoveryBundle.ValidateChecksum(userKey, checksumError) Then
            _lblInfo.Text = checksumError
            Return False
        End If

        Dim ks As RecoveredSecrets
        Try
            ks = RecoveryBundle.Import(bundle, userKey)
        Catch ex As Exception
            _lblInfo.Text = "The Recovery Key did not match this backup: " & ex.Message
            Return False
        End Try

        ' A successful Import is not enough by itself; the recovered passphrase must also open
        ' this particular backup.
        If Not BackupService.VerifyIntegrity(backupPath, ks.DatabasePassphrase) Then
            _lblInfo.Text = "The Recovery Key was valid but does not open this backup."
            Return False
        End If

        ' The key could not be obtained locally: persist the recovered key so this
        ' machine can open the database on its own.
        Try
            Dim restoreKs As New KeyStore(AppPaths.ConfigFolder)
            ' An existing key store is never overwritten, so a machine whose own key simply did
            ' not match this backup keeps it; errors here are ignored and the restore goes on with
            ' the recovered key.
            If Not restoreKs.Exists() Then restoreKs.RestoreFrom(ks.DatabasePassphrase)
        Catch
        End Try

        key = ks.DatabasePassphrase
        Return True
    End Function

    ''' <summary>Finds recovery.wlpkey beside the backup, in the backups folder, or in the config folder.</summary>
    Private Shared Function FindRecoveryBundle(backupPath As String) As Byte()
        ' Candidates are tried in order (beside the backup, then the backups folder, then the
        ' config folder), and the first file that exists and can be read wins.
        Dim candidates As New List(Of String)
        Try
            ' A bad backup path only drops this candidate; the two folder candidates are still
            ' tried.
            candidates.Add(Path.Combine(Path.GetDirectoryName(Path.GetFullPath(backupPath)), "recovery.wlpkey"))
        Catch
        End Try
        candidates.Add(Path.Combine(AppPaths.BackupsFolder, "recovery.wlpkey"))
        candidates.Add(Path.Combine(AppPaths.ConfigFolder, "recovery.wlpkey"))
        For Each candidate In candidates
            Try
                If File.Exists(candidate) Then Return File.ReadAllBytes(candidate)
            Catch
            End Try
        Next
        Return Nothing
    End Function

    Friend Sub TestInit()
        ' Runs the Load logic directly, reading Startup.Config, without showing the form.
        frmBackupRestore_Load(Nothing, EventArgs.Empty)
    End Sub
    Friend Sub TestSetBackupState(lastBackupIso As String, reminderDays As Integer)
        ' Sets the backup state straight into the fields and refreshes the status without saving
        ' the config.
        _lastBackupIso = lastBackupIso : _reminderDays = reminderDays : RefreshStatus()
    End Sub
    Friend ReadOnly Property TestStatusText As String
        Get
            Return _lblStatus.Text
        End Get
    End Property
    Friend ReadOnly Property TestIsStale As Boolean
        Get
            Return _lastStale
        End Get
    End Property
    Friend Sub TestSetDrives(drives As List(Of String))
        ' Later USB lookups get this list as given, and Nothing is treated as no drives.
        _driveLister = Function() drives
    End Sub
    Friend Function TestResolveUsbTarget() As String
        Return ResolveUsbTarget(_driveLister())
    End Function
    Friend Function TestUsbMessage() As String
        ' Runs the full USB handler, permission and SQLite-path checks included, and a real backup
        ' if a drive resolves.
        OnUsbBackup(Nothing, EventArgs.Empty)
        Return _lblInfo.Text
    End Function

End Class
