Imports System.Drawing
Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports Syrara.Licensing

''' <summary>
''' Dialog shown after licence initialisation fails. It closes with OK only after an online
''' activation or a file import passes Initialize, and only then are ResultContext and
''' ResultGate set. Exit, Close or Escape return Cancel and leave both properties Nothing.
''' </summary>
Public Class frmActivation

    ''' <summary>
    ''' The failed result the dialog opens with. It may be Nothing, in which case Load shows a
    ''' fixed "no licence" text instead.
    ''' </summary>
    Private ReadOnly _result As LicenseInitResult
    ''' <summary>
    ''' Receives the licence text, and after online activation also the activation code, only
    ''' once Initialize has accepted the package.
    ''' </summary>
    Private ReadOnly _store As LicenseStore
    Private ReadOnly _manager As LicenseManager

    ''' <summary>
    ''' Decides both the databaseType string sent when activating online and the flag passed to
    ''' every Initialize call.
    ''' </summary>
    Private ReadOnly _dbModeIsSqlServer As Boolean
    Private ReadOnly _appMajorVersion As Integer
    ''' <summary>
    ''' Passed unchanged to Initialize on every attempt, together with DateTime.UtcNow.
    ''' </summary>
    Private ReadOnly _clockFolder As String
    ''' <summary>
    ''' When empty or Nothing, backup reports the SQL Server case instead of opening a save
    ''' dialog.
    ''' </summary>
    Private ReadOnly _sqlitePath As String
    Private ReadOnly _entry As EntryMode
    ''' <summary>
    ''' May be Nothing. It is handed unchanged to every ActivationClient, for activating and for
    ''' releasing alike.
    ''' </summary>
    Private ReadOnly _transport As ILicenseTransport

    ''' <summary>
    ''' The two modes change only captions: the window title, the heading, and Exit versus Close
    ''' on the dismiss button.
    ''' </summary>
    Public Enum EntryMode
        StartupGate
        ApplyInApp
    End Enum

    ''' <summary>
    ''' Set only by Succeed, immediately before the dialog closes with OK.
    ''' </summary>
    Public Property ResultContext As LicenseContext
    Public Property ResultGate As FeatureGate

    ''' <summary>
    ''' When set, ChooseLicenceFile returns its value instead of showing an OpenFileDialog.
    ''' TestImportFile sets it for a single click and clears it afterwards.
    ''' </summary>
    Private _fileChooser As Func(Of String)

    ''' <summary>
    ''' All arguments are stored before BuildUi runs, because the captions it builds depend on
    ''' _entry.
    ''' </summary>
    Public Sub New(result As LicenseInitResult, store As LicenseStore,
                   manager As LicenseManager, dbModeIsSqlServer As Boolean,
                   appMajorVersion As Integer, clockFolder As String,
                   sqlitePath As String, Optional entry As EntryMode = EntryMode.StartupGate,
                   Optional transport As ILicenseTransport = Nothing)
        _result = result
        _store = store
        _manager = manager
        _dbModeIsSqlServer = dbModeIsSqlServer
        _appMajorVersion = appMajorVersion
        _clockFolder = clockFolder
        _sqlitePath = sqlitePath
        _entry = entry
        _transport = transport
        BuildUi()
    End Sub

    ''' <summary>
    ''' Builds every control in code at fixed pixel positions on a 560x618 client area. The
    ''' texts that depend on the failure stay empty until Load fills them.
    ''' </summary>
    Private Sub BuildUi()
        Text = If(_entry = EntryMode.ApplyInApp, "WorkshopLedger Pro — Apply a licence", "WorkshopLedger Pro — Activation")
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        MaximizeBox = False
        MinimizeBox = False
        ClientSize = New Size(560, 618)
        Font = UiTheme.BaseFont

        Dim lblTitle As New Label() With {
            .Text = If(_entry = EntryMode.ApplyInApp, "Apply your WorkshopLedger Pro licence", "Activate WorkshopLedger Pro"),
            .Location = New Point(20, 18), .AutoSize = True,
            .Font = New Font("Segoe UI", 14.0F, FontStyle.Bold)
        }
        Controls.Add(lblTitle)

        ' Filled on Load and overwritten by every later action, so it always shows the most
        ' recent outcome.
        _lblReason = New Label() With {
            .Location = New Point(22, 54), .Size = New Size(516, 92),
            .ForeColor = Color.FromArgb(150, 40, 40),
            .Font = New Font("Segoe UI", 10.0F)
        }
        Controls.Add(_lblReason)

        ' Read-only diagnostic box. Load, failures and backups write the status, error code or
        ' exception text here.
        _txtDetail = New TextBox() With {
            .Location = New Point(22, 152), .Size = New Size(516, 72),
            .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both,
            .BackColor = Color.WhiteSmoke, .Font = New Font("Consolas", 9.0F)
        }
        Controls.Add(_txtDetail)

        Dim lblPaste As New Label() With {
            .Text = "Activate online — enter the details supplied with your licence:",
            .Location = New Point(22, 238), .AutoSize = True,
            .Font = New Font("Segoe UI", 11.0F, FontStyle.Bold)
        }
        Controls.Add(lblPaste)

        Dim lblNumber As New Label() With {
            .Text = "Licence number", .Location = New Point(22, 278), .AutoSize = True
        }
        Controls.Add(lblNumber)

        _txtLicenceNumber = New TextBox() With {
            .Location = New Point(210, 274), .Width = 328
        }
        ' Both credential boxes share one handler, so the online button follows the state of
        ' the pair.
        AddHandler _txtLicenceNumber.TextChanged, AddressOf OnCredentialChanged
        Controls.Add(_txtLicenceNumber)

        Dim lblCode As New Label() With {
            .Text = "Activation code", .Location = New Point(22, 320), .AutoSize = True
        }
        Controls.Add(lblCode)

        _txtActivationCode = New TextBox() With {
            .Location = New Point(210, 316), .Width = 328
        }
        AddHandler _txtActivationCode.TextChanged, AddressOf OnCredentialChanged
        Controls.Add(_txtActivationCode)

        Dim lblCodeHint As New Label() With {
            .Text = "The activation code looks like ACT-WLP-XXXXXXXXXXXXXXXX.",
            .Location = New Point(22, 354), .AutoSize = True,
            .ForeColor = Color.DimGray, .Font = New Font("Segoe UI", 9.0F)
        }
        Controls.Add(lblCodeHint)

        _btnOnline = New Button() With {
            .Text = "Activate online", .Location = New Point(210, 400), .Size = New Size(200, 40)
        }
        AddHandler _btnOnline.Click, AddressOf OnActivateOnline
        Controls.Add(_btnOnline)

        _btnImport = New Button() With {
            .Text = "Import licence file (.wlplic)…", .Location = New Point(22, 460),
            .Size = New Size(240, 40), .Font = New Font("Segoe UI", 10.0F, FontStyle.Bold)
        }
        AddHandler _btnImport.Click, AddressOf OnImport
        Controls.Add(_btnImport)

        Dim btnBackup As New Button() With {
            .Text = "Back up my data…", .Location = New Point(276, 460), .Size = New Size(240, 40)
        }
        AddHandler btnBackup.Click, AddressOf OnBackup
        Controls.Add(btnBackup)

        ' Because the button's DialogResult is Cancel, a modal dialog closes with Cancel
        ' without needing any click handler.
        _btnExit = New Button() With {
            .Text = If(_entry = EntryMode.ApplyInApp, "Close", "Exit"),
            .Location = New Point(438, 510), .Size = New Size(100, 40),
            .DialogResult = DialogResult.Cancel
        }
        Controls.Add(_btnExit)

        Dim lblPromise As New Label() With {
            .Text = "Your data is never held hostage — backup and export stay available even without a licence.",
            .Location = New Point(22, 558), .Size = New Size(516, 48),
            .ForeColor = Color.DimGray, .Font = New Font("Segoe UI", 8.25F)
        }
        Controls.Add(lblPromise)

        ' Escape maps to the same button, so it also returns Cancel.
        CancelButton = _btnExit
    End Sub

    ''' <summary>
    ''' Picks the reason text in this order: a non-empty error code goes through
    ''' LicenseErrorMap, otherwise the result's own Message is used, otherwise a fixed text when
    ''' there is no result.
    ''' </summary>
    Private Sub frmActivation_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim code As String = If(_result IsNot Nothing, _result.ErrorCode, Nothing)
        _lblReason.Text = If(String.IsNullOrEmpty(code),
                              If(_result IsNot Nothing, _result.Message, "No licence has been activated yet."),
                              LicenseErrorMap.Message(code))

        ' With no result the detail reads "Status: NoLicence", "Code: (none)" and an empty
        ' Detail line.
        _txtDetail.Text = "Status: " & If(_result IsNot Nothing, _result.Outcome.ToString(), "NoLicence") & Environment.NewLine &
                          "Code: " & If(String.IsNullOrEmpty(code), "(none)", code) & Environment.NewLine &
                          "Detail: " & If(_result IsNot Nothing, _result.Message, "")

        ' Called once by hand because TextChanged has not fired yet, so the online button
        ' starts disabled while both boxes are empty.
        OnCredentialChanged(Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Enabled only when both boxes contain a non-whitespace character. For example, "   " in
    ''' the code box keeps the button disabled.
    ''' </summary>
    Private Sub OnCredentialChanged(sender As Object, e As EventArgs)
        _btnOnline.Enabled = Not String.IsNullOrWhiteSpace(_txtLicenceNumber.Text) AndAlso
                             Not String.IsNullOrWhiteSpace(_txtActivationCode.Text)
    End Sub

    Private Function ChooseLicenceFile() As String
        ' An injected chooser bypasses the file dialog entirely.
        If _fileChooser IsNot Nothing Then Return _fileChooser.Invoke()
        Using dlg As New OpenFileDialog()
            dlg.Title = "Select your WorkshopLedger Pro licence file"
            dlg.Filter = "Licence files (*.wlplic)|*.wlplic|All files (*.*)|*.*"
            dlg.CheckFileExists = True
            ' Cancelling returns Nothing, which OnImport treats as doing nothing.
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return Nothing
            Return dlg.FileName
        End Using
    End Function

    ''' <summary>
    ''' Reads the file, verifies it with Initialize, then saves it. Saving comes after
    ''' verification, so a rejected file is never stored. A read or save exception only shows
    ''' its message and keeps the dialog open.
    ''' </summary>
    Private Sub OnImport(sender As Object, e As EventArgs)
        Dim licenceFile As String = ChooseLicenceFile()
        If String.IsNullOrEmpty(licenceFile) Then Return
        Dim licenceText As String
        Try
            ' Read as UTF-8 and passed unaltered to both Initialize and SaveText.
            licenceText = File.ReadAllText(licenceFile, Encoding.UTF8)
        Catch ex As Exception
            _lblReason.Text = "The licence file could not be read."
            _txtDetail.Text = ex.Message
            Return
        End Try
        ' DateTime.UtcNow supplies the current time for this check.
        Dim res = _manager.Initialize(licenceText, _dbModeIsSqlServer, _appMajorVersion, DateTime.UtcNow, _clockFolder)
        If Not res.IsOk Then
            ShowFailure(LicenseErrorMap.Message(res.ErrorCode), res)
            Return
        End If
        ' The file has passed verification at this point, but if saving throws the dialog
        ' stays open and ResultContext stays unset.
        Try
            _store.SaveText(licenceText)
        Catch ex As Exception
            _lblReason.Text = "The licence verified, but could not be saved."
            _txtDetail.Text = ex.Message
            Return
        End Try
        Succeed(res)
    End Sub

    ''' <summary>
    ''' Sends the credentials with the machine fingerprint, then verifies the returned package
    ''' locally. If verification fails it releases the activation; otherwise it stores the
    ''' package and code and closes with OK. Any exception caught by the outer Try ends in the
    ''' generic failure text.
    ''' </summary>
    Private Sub OnActivateOnline(sender As Object, e As EventArgs)
        ' Trimmed, so spaces picked up when pasting are not sent.
        Dim number As String = _txtLicenceNumber.Text.Trim()
        Dim code As String = _txtActivationCode.Text.Trim()
        ' Repeats the enable rule after trimming and returns silently if either value is
        ' empty.
        If number.Length = 0 OrElse code.Length = 0 Then Return
        Try
            ' The same fingerprint is reused for the release call below, so both calls
            ' identify this machine identically.
            Dim fingerprint As String = New LicenseFingerprintService(Nothing).GetMachineFingerprintHash()
            ' The database kind is sent as the text "SqlServer" or "SQLite".
            Dim databaseType As String = If(_dbModeIsSqlServer, "SqlServer", "SQLite")
            Dim appVersion As String = _appMajorVersion.ToString()
            Dim act As ActivationResult = New ActivationClient(_transport, Nothing).Activate(number, code, fingerprint, databaseType, appVersion)
            ' The server refused the request: its message and code are shown, nothing is
            ' stored and no release is attempted.
            If Not act.Success Then
                _lblReason.Text = act.Message
                _txtDetail.Text = "Code: " & If(String.IsNullOrEmpty(act.ErrorCode), "(none)", act.ErrorCode)
                Return
            End If
            ' The downloaded package is verified with the same call that checks an imported
            ' file.
            Dim res = _manager.Initialize(act.SignedPackageText, _dbModeIsSqlServer, _appMajorVersion, DateTime.UtcNow, _clockFolder)
            If Not res.IsOk Then
                ' A package that fails verification here would leave an activation used on the
                ' server with no usable licence on this machine, so it is released
                ' immediately.
                Dim released As Boolean = False
                Try
                    Dim rel = New ActivationClient(_transport, Nothing).Deactivate(number, code, fingerprint,
                        "Automatic release: activated package failed local verification.")
                    ' ACTIVATION_NOT_FOUND also counts as released, because there is then no
                    ' activation left to free.
                    released = rel.Success OrElse
                               String.Equals(rel.ErrorCode, "ACTIVATION_NOT_FOUND", StringComparison.OrdinalIgnoreCase)
                Catch
                    ' A throwing release is treated as not released instead of reaching the
                    ' outer Catch, so the verification message is still shown.
                    released = False
                End Try
                ' The reason shows the verification error. The detail says whether the release
                ' worked and, if it did not, which licence number to quote to support.
                _lblReason.Text = LicenseErrorMap.Message(res.ErrorCode)
                _txtDetail.Text =
                    "The activated package failed local verification: " & res.Message & Environment.NewLine &
                    Environment.NewLine &
                    If(released,
                       "This computer's activation was released again, so no activation has been used up.",
                       "This computer's activation could NOT be released automatically — contact " &
                       LicenseErrorMap.SupportEmail & ", quoting licence " & number & ", so the activation is freed.")
                Return
            End If
            ' The package is saved before the code, and both saves run only after Initialize
            ' has passed. If either throws, the outer Catch shows the generic failure and the
            ' dialog stays open.
            _store.SaveText(act.SignedPackageText)
            _store.SaveActivationCode(code)
            ' The update notice is written to the reason label just before Succeed closes the
            ' dialog.
            If act.UpdateAvailable Then
                _lblReason.Text = "Activated. A newer version (" & act.LatestVersion & ") is available."
            End If
            Succeed(res)
        Catch ex As Exception
            _lblReason.Text = "Online activation failed."
            _txtDetail.Text = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Publishes the context and gate, then closes with OK. Callers should read the two
    ''' properties only after an OK result.
    ''' </summary>
    Private Sub Succeed(res As LicenseInitResult)
        ResultContext = res.Context
        ResultGate = res.Gate
        DialogResult = DialogResult.OK
        Close()
    End Sub

    ''' <summary>
    ''' Uses the same three-line layout as the Load detail, but for a result known not to be
    ''' Nothing.
    ''' </summary>
    Private Sub ShowFailure(reason As String, res As LicenseInitResult)
        _lblReason.Text = reason
        _txtDetail.Text = "Status: " & res.Outcome.ToString() & Environment.NewLine &
                          "Code: " & If(String.IsNullOrEmpty(res.ErrorCode), "(none)", res.ErrorCode) & Environment.NewLine &
                          "Detail: " & res.Message
    End Sub

    ''' <summary>
    ''' Works without any licence. Only the SQLite case writes a file; an empty path gets an
    ''' explanation instead.
    ''' </summary>
    Private Sub OnBackup(sender As Object, e As EventArgs)
        If String.IsNullOrEmpty(_sqlitePath) Then
            _lblReason.Text = "This installation uses SQL Server."
            _txtDetail.Text = "Database backups for SQL Server are performed on the server " &
                              "(SQL Server Management Studio / your DBA's backup job), not from this " &
                              "screen. Your data is on the server and is not held here."
            Return
        End If
        Using dlg As New SaveFileDialog()
            dlg.Title = "Back up your WorkshopLedger Pro database"
            dlg.Filter = "SQLite backup (*.db)|*.db|All files (*.*)|*.*"
            dlg.FileName = "WorkshopLedgerPro-backup.db"
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            ' Stays empty for a plaintext database. If acquiring the key throws, the error is
            ' shown and no backup runs.
            Dim passphrase As String = ""
            Try
                ' The key is fetched only for a database that is not plaintext.
                If Not EncryptionUpgradeService.IsPlaintextSqlite(_sqlitePath) Then
                    passphrase = Syrara.DataProtection.KeyStore.Acquire(AppPaths.ConfigFolder, True).DatabasePassphrase
                End If
            Catch ex As Exception
                _lblReason.Text = "The backup did not complete."
                _txtDetail.Text = ex.Message
                Return
            End Try
            ' Success or failure is reported in the two text areas, and the dialog stays open
            ' either way.
            Dim res As BackupResult = BackupService.BackupSqlite(_sqlitePath, dlg.FileName, passphrase)
            If res.Success Then
                _lblReason.Text = "Backup complete."
                _txtDetail.Text = "A verified copy of your database was written to:" & Environment.NewLine & dlg.FileName
            Else
                _lblReason.Text = "The backup did not complete."
                _txtDetail.Text = res.Message
            End If
        End Using
    End Sub

    ' ============================== Test conduit ======================
    Friend Sub TestEnterCredentials(licenceNumber As String, activationCode As String)
        ' Each box is passed through UiInteractable.Guard before its text is set. Setting Text
        ' fires OnCredentialChanged, just as typing does.
        UiInteractable.Guard(_txtLicenceNumber, "frmActivation.TestEnterCredentials(number)", False)
        UiInteractable.Guard(_txtActivationCode, "frmActivation.TestEnterCredentials(code)", False)
        _txtLicenceNumber.Text = licenceNumber
        _txtActivationCode.Text = activationCode
    End Sub

    ''' <summary>True while the licence-number AND activation-code pair is complete, i.e.
    ''' Activate online is engageable. Mirrors <see cref="OnCredentialChanged"/>.</summary>
    Friend ReadOnly Property TestCanActivateOnline As Boolean
        Get
            ' Reads the online button through UiInteractable.Can, and returns False before the
            ' button exists.
            Return _btnOnline IsNot Nothing AndAlso UiInteractable.Can(_btnOnline, False)
        End Get
    End Property

    Friend Sub TestActivateOnline()
        UiInteractable.Guard(_btnOnline, "frmActivation.TestActivateOnline", False)
        ' PerformClick runs the same OnActivateOnline handler as a real click.
        _btnOnline.PerformClick()
    End Sub

    Friend Sub TestImportFile(licencePath As String)
        UiInteractable.Guard(_btnImport, "frmActivation.TestImportFile", False)
        ' The chooser returns the given path so OnImport skips the file dialog. Finally clears
        ' it even if the import throws.
        _fileChooser = Function() licencePath
        Try
            _btnImport.PerformClick()
        Finally
            _fileChooser = Nothing
        End Try
    End Sub

    Friend ReadOnly Property TestMessage As String
        Get
            ' Joins the reason and detail with a newline; either part is empty if its control
            ' does not exist.
            Return If(_lblReason Is Nothing, "", _lblReason.Text) & Environment.NewLine &
                   If(_txtDetail Is Nothing, "", _txtDetail.Text)
        End Get
    End Property

    Friend ReadOnly Property TestDismissCaption As String
        Get
            ' Returns "Exit" or "Close" depending on the entry mode, or empty if the button
            ' does not exist.
            Return If(_btnExit IsNot Nothing, _btnExit.Text, "")
        End Get
    End Property
End Class
