Imports Syrara.DataProtection

''' <summary>
''' First-run setup wizard. A minimal, standalone, <c>Next</c>/<c>Back</c>/<c>Finish</c>
''' navigator (deliberately *not* derived from MainForm's sidebar layout - that
''' chrome needs an authenticated, open database). The workshop picks a setup
''' mode, points at/creates a data store, fills in workshop details, creates its
''' first Administrator account, configures backups, and decides about sample
''' data. On Finish the database is provisioned, the
''' configuration is persisted, <c>ProvisionedProvider</c>/<c>DialogResult.OK</c>
''' are set, and Form1 (program.vb) re-opens the database properly through its
''' unchanged login flow.
''' </summary>
Public Class frmSetupWizard

    ''' <summary>
    ''' Caller-owned configuration. OnFinish writes the database, backup and receipt choices into
    ''' it, so its fields change in memory even when provisioning then fails.
    ''' </summary>
    Private ReadOnly _config As AppConfig

    ''' <summary>
    ''' The (possibly newly created) provider to hand back to Form1. Only set once
    ''' the database has been provisioned successfully; <see cref="Nothing"/> if the
    ''' user cancels or provisioning fails.
    ''' </summary>
    Public Property ProvisionedProvider As IDbProvider

    ''' <summary>
    ''' The order of panels here fixes every step index. GoStep, Headers, RecoveryStepIndex and the
    ''' hard-coded Case numbers in ValidateStep all rely on it.
    ''' </summary>
    Private _steps As List(Of Panel)
    ''' <summary>
    ''' Index of the step now shown. Back and Next both move relative to it, and OnNext validates
    ''' only this step.
    ''' </summary>
    Private _stepIndex As Integer

    ''' <summary>
    ''' Holds Nothing until the Recovery step is first entered, and the empty string on the SQL
    ''' Server path. OnPrintRecovery does nothing while it is null or empty.
    ''' </summary>
    Private _recoveryCode As String

    ''' <summary>
    ''' Must equal the position of BuildRecoveryStep in BuildSteps (0-based) and of "Recovery Key"
    ''' in Headers. GoStep uses it to trigger key generation, and ValidateStep uses it to gate
    ''' advancing.
    ''' </summary>
    Private Const RecoveryStepIndex As Integer = 6

    ''' <summary>
    ''' One title per panel, in _steps order. GoStep indexes this array with the step index, so a
    ''' panel added without a matching title would throw when that step is shown.
    ''' </summary>
    Private Shared ReadOnly Headers As String() = {
        "Setup mode", "Database location", "Workshop profile", "Administrator account",
        "Backups", "Tax & printing", "Recovery Key", "Finish"}

    ''' <summary>
    ''' Builds the standalone wizard. Designer-free (matches <c>Form1.vb</c> /
    ''' <c>frmRegister.vb</c>); shows exactly one step panel at a time.
    ''' </summary>
    ''' <param name="config">
    ''' The configuration object - <c>ConfigService.Load()</c>'s in-memory
    ''' defaults when the file is missing. The caller (<c>program.vb</c>)
    ''' persists it only on successful completion.
    ''' </param>
    Public Sub New(config As AppConfig)
        ' The whole UI is built and step 0 is shown during construction, so the form is ready
        ' before the caller displays it.
        _config = config
        BuildUi()
    End Sub

    Private Sub BuildUi()
        Text = "WorkshopLedger Pro - Setup"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        MaximizeBox = False
        MinimizeBox = False
        ClientSize = New Size(580, 440)
        Font = UiTheme.BaseFont

        ' Content area that hosts exactly one step panel at a time.
        _host = New Panel() With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(20, 60, 20, 20)
        }
        ' The host is added first on purpose. WinForms docks controls from the last added to the
        ' first, so the header and footer added later take the top and bottom edges, and this Fill
        ' panel gets the remaining space.
        Controls.Add(_host)

        ' Header bar: "Step N of 8 - Title".
        Dim header As New Panel() With {.Dock = DockStyle.Top, .Height = 48, .BackColor = Color.FromArgb(25, 33, 46)}
        ' The text is set by GoStep on every navigation, e.g. "Step 1 of 8  -  Setup mode".
        _lblHeader = New Label() With {
            .Dock = DockStyle.Fill,
            .ForeColor = Color.White,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Segoe UI", 12, FontStyle.Bold),
            .Padding = New Padding(16, 0, 0, 0)
        }
        header.Controls.Add(_lblHeader)
        Controls.Add(header)

        ' Footer navigation bar.
        Dim footer As New Panel() With {.Dock = DockStyle.Bottom, .Height = 56}
        ' Validation and setup failures are written here. GoStep and ValidateStep clear it before
        ' their own checks, so an old message disappears on the next action.
        _lblError = New Label() With {.Location = New Point(20, 8), .Size = New Size(250, 40), .ForeColor = Color.Firebrick}
        _btnBack = New Button() With {.Text = "Back", .Size = New Size(90, 30), .Location = New Point(280, 12)}
        _btnNext = New Button() With {.Text = "Next", .Size = New Size(90, 30), .Location = New Point(376, 12)}
        ' Finish sits exactly where Next sits. GoStep shows only one of the two, Finish only on
        ' the last step.
        _btnFinish = New Button() With {.Text = "Finish", .Size = New Size(90, 30), .Location = New Point(376, 12), .Visible = False}
        ' NB: AcceptButton is deliberately not set, so the [Next] button does not
        ' become the window's default button. ESC still cancels via CancelButton below.
        Dim btnCancel As New Button() With {.Text = "Cancel", .Size = New Size(90, 30), .Location = New Point(472, 12), .DialogResult = DialogResult.Cancel}
        ' Back skips validation. At step 0 the index becomes -1, and GoStep's range guard ignores
        ' it.
        AddHandler _btnBack.Click, Sub(s, e) GoStep(_stepIndex - 1)
        ' Next only advances after ValidateStep passes for the current step.
        AddHandler _btnNext.Click, AddressOf OnNext
        AddHandler _btnFinish.Click, AddressOf OnFinish
        footer.Controls.AddRange(New Control() {_lblError, _btnBack, _btnNext, _btnFinish, btnCancel})
        Controls.Add(footer)
        ' Esc or Cancel closes with DialogResult.Cancel. OnFinish never ran, so the caller gets no
        ' OK result and ProvisionedProvider is not assigned by it.
        CancelButton = btnCancel

        ' The panels must exist before GoStep(0), which reads _steps and Headers.
        BuildSteps()
        GoStep(0)
    End Sub

    Private Sub BuildSteps()
        _steps = New List(Of Panel)()
        _steps.Add(BuildModeStep())
        _steps.Add(BuildDatabaseStep())
        _steps.Add(BuildProfileStep())
        _steps.Add(BuildAdminStep())
        _steps.Add(BuildBackupStep())
        _steps.Add(BuildTaxPrintingStep())
        _steps.Add(BuildRecoveryStep())
        _steps.Add(BuildFinishStep())
        ' Every step panel fills the same host and starts hidden. GoStep then makes exactly one of
        ' them visible.
        For Each p In _steps
            p.Dock = DockStyle.Fill
            p.Visible = False
            _host.Controls.Add(p)
        Next
    End Sub

    ''' <summary>
    ''' Builds a fixed-size 200x22 label at the panel's left edge, at vertical offset y.
    ''' </summary>
    Private Shared Function Lbl(text As String, y As Integer) As Label
        Return New Label() With {.Text = text, .Location = New Point(0, y), .Size = New Size(200, 22)}
    End Function

    Private Function BuildModeStep() As Panel
        Dim p As New Panel()
        ' SQLite is checked by default. This pair's state decides which database fields are
        ' validated and saved, and whether the Recovery step asks for anything.
        _rdoSqlite = New RadioButton() With {
            .Text = "This computer only (SQLite) - recommended",
            .Location = New Point(0, 30), .Size = New Size(460, 24), .Checked = True}
        _rdoSqlServer = New RadioButton() With {
            .Text = "Networked / multi-computer (SQL Server)",
            .Location = New Point(0, 62), .Size = New Size(460, 24)}
        p.Controls.AddRange(New Control() {
            New Label() With {.Text = "How will this workshop use WorkshopLedger Pro?",
                .Location = New Point(0, 0), .Size = New Size(500, 22)},
            _rdoSqlite, _rdoSqlServer})
        Return p
    End Function

    Private Function BuildDatabaseStep() As Panel
        Dim p As New Panel()
        ' The SQLite path and the SQL Server fields are shown together. Only the set matching the
        ' mode radio is validated in ValidateStep and copied into the config in OnFinish.
        _txtSqlitePath = New TextBox() With {
            .Location = New Point(0, 24), .Size = New Size(420, 24), .Text = AppPaths.DefaultSqlitePath}
        Dim btnBrowse As New Button() With {
            .Text = "Browse...", .Location = New Point(428, 23), .Size = New Size(90, 26)}
        ' The browse dialog only fills the text box; the path is probed later, when Next is
        ' pressed on this step.
        AddHandler btnBrowse.Click, AddressOf OnBrowseSqlite

        ' The defaults here reach the config unchanged if the user picks SQL Server and edits
        ' nothing, since validation only rejects empty values.
        _txtSqlHost = New TextBox() With {.Location = New Point(0, 96), .Size = New Size(240, 24), .Text = ".\SQLEXPRESS"}
        _txtSqlDb = New TextBox() With {.Location = New Point(0, 150), .Size = New Size(240, 24), .Text = "WorkshopLedgerPro"}

        p.Controls.AddRange(New Control() {
            Lbl("SQLite database file:", 0), _txtSqlitePath, btnBrowse,
            Lbl("SQL Server host (if networked):", 72), _txtSqlHost,
            Lbl("Database name (if networked):", 126), _txtSqlDb})
        Return p
    End Function

    Private Function BuildProfileStep() As Panel
        Dim p As New Panel()
        _txtWorkshopName = New TextBox() With {.Location = New Point(0, 24), .Size = New Size(420, 24)}
        _txtWorkshopPhone = New TextBox() With {.Location = New Point(0, 78), .Size = New Size(240, 24)}
        _txtWorkshopAddress = New TextBox() With {.Location = New Point(0, 132), .Size = New Size(420, 60), .Multiline = True}

        p.Controls.AddRange(New Control() {
            Lbl("Workshop name (required):", 0), _txtWorkshopName,
            Lbl("Phone:", 54), _txtWorkshopPhone,
            Lbl("Address:", 108), _txtWorkshopAddress})
        Return p
    End Function

    Private Function BuildAdminStep() As Panel
        Dim p As New Panel()
        ' Prefilled with "owner". Validation requires it to be non-empty once trimmed, and
        ' OnFinish passes the trimmed value.
        _txtAdminUser = New TextBox() With {.Location = New Point(160, 4), .Size = New Size(220, 24), .Text = "owner"}
        _txtAdminFullName = New TextBox() With {.Location = New Point(160, 40), .Size = New Size(220, 24)}
        ' Both password boxes are masked, so ValidateStep's equality check is the user's only
        ' guard against a typo.
        _txtAdminPass = New TextBox() With {.Location = New Point(160, 76), .Size = New Size(220, 24), .UseSystemPasswordChar = True}
        _txtAdminConfirm = New TextBox() With {.Location = New Point(160, 112), .Size = New Size(220, 24), .UseSystemPasswordChar = True}

        p.Controls.AddRange(New Control() {
            New Label() With {.Text = "Username:", .Location = New Point(0, 6), .Size = New Size(150, 22)}, _txtAdminUser,
            New Label() With {.Text = "Full name:", .Location = New Point(0, 42), .Size = New Size(150, 22)}, _txtAdminFullName,
            New Label() With {.Text = "Password:", .Location = New Point(0, 78), .Size = New Size(150, 22)}, _txtAdminPass,
            New Label() With {.Text = "Confirm password:", .Location = New Point(0, 114), .Size = New Size(150, 22)}, _txtAdminConfirm})
        Return p
    End Function

    Private Function BuildBackupStep() As Panel
        Dim p As New Panel()
        ' Default to the live backups folder so a novice's first on-disk write lands
        ' in a deliberate place; the user can change it here and again in Backup Center.
        _txtBackupFolder = New TextBox() With {.Location = New Point(0, 24), .Size = New Size(420, 24), .Text = AppPaths.BackupsFolder}
        ' The folder text is never validated. OnFinish copies the trimmed value into the config as
        ' typed.
        _btnBrowseBackup = New Button() With {.Text = "Browse…", .Location = New Point(428, 23), .Size = New Size(90, 26)}
        AddHandler _btnBrowseBackup.Click, AddressOf OnBrowseBackupFolder
        p.Controls.AddRange(New Control() {
            Lbl("Where should backups be written?", 0), _txtBackupFolder, _btnBrowseBackup})
        Return p
    End Function

    Private Sub OnBrowseBackupFolder(sender As Object, e As EventArgs)
        Using dlg As New FolderBrowserDialog() With {.Description = "Choose the folder where backups should be written"}
            Dim existing = _txtBackupFolder.Text.Trim()
            ' The current text is pre-selected only when it names an existing directory. Otherwise
            ' the dialog opens at its own default.
            If existing.Length > 0 AndAlso IO.Directory.Exists(existing) Then dlg.SelectedPath = existing
            ' Cancelling the dialog leaves the typed folder unchanged.
            If dlg.ShowDialog(Me) = DialogResult.OK Then _txtBackupFolder.Text = dlg.SelectedPath
        End Using
    End Sub

    Private Function BuildFinishStep() As Panel
        Dim p As New Panel()
        p.Controls.Add(New Label() With {
            .Text = "Ready to set up WorkshopLedger Pro." & Environment.NewLine & Environment.NewLine &
                    "Click Finish to create the database, save your workshop details, and create your administrator account.",
            .Location = New Point(0, 0), .Size = New Size(500, 100)})
        ' Read on Finish - a real opt-in for sample data, default OFF so a paying
        ' workshop always starts empty, never with mock data.
        _chkSampleData = New CheckBox() With {
            .Text = "Load sample demo data (customers, vehicles, jobs) so I can explore first",
            .Location = New Point(0, 110), .Size = New Size(500, 24)}
        ' The hint is indented by 20 pixels so that it lines up under the checkbox's text rather
        ' than its box.
        Dim lblSampleHint As New Label() With {
            .Text = "Tick this to evaluate the software with a realistic Nigerian workshop dataset. Leave it unticked to start with an empty, ready-for-business database.",
            .Location = New Point(20, 136), .Size = New Size(500, 44), .ForeColor = Color.DimGray}
        p.Controls.AddRange(New Control() {_chkSampleData, lblSampleHint})
        Return p
    End Function

    Private Function BuildTaxPrintingStep() As Panel
        Dim p As New Panel()
        _chkVat = New CheckBox() With {.Text = "This workshop charges VAT", .Location = New Point(0, 8), .Size = New Size(400, 24)}
        ' The 7.5 default stays in the box even when VAT is unticked. ComposeProfile then stores a
        ' rate of 0, and ValidateStep does not check the rate.
        _txtVatRate = New TextBox() With {.Location = New Point(160, 40), .Size = New Size(80, 24), .Text = "7.5"}
        _cboPrinter = New ComboBox() With {.Location = New Point(160, 96), .Size = New Size(320, 24), .DropDownStyle = ComboBoxStyle.DropDown}
        ' The DropDown style presents a real dropdown of installed printers while
        ' still allowing a user-typed queue name.
        _cboPrinter.Items.Add("(none)")
        ' If the installed printers cannot be listed, the error is swallowed and the list holds
        ' only "(none)", so the wizard still opens.
        Try
            For Each pr As String In System.Drawing.Printing.PrinterSettings.InstalledPrinters
                _cboPrinter.Items.Add(pr)
            Next
        Catch
        End Try
        ' Index 0 is "(none)". ApplyReceiptConfig stores an empty printer name for it.
        _cboPrinter.SelectedIndex = 0

        _rdoRcpt58 = New RadioButton() With {.Text = "58 mm", .Location = New Point(160, 132), .Size = New Size(80, 24)}
        ' 80 mm is the default. These radios live on a different panel from the database-mode
        ' radios, so the two groups do not uncheck each other.
        _rdoRcpt80 = New RadioButton() With {.Text = "80 mm", .Location = New Point(248, 132), .Size = New Size(80, 24), .Checked = True}

        p.Controls.AddRange(New Control() {
            _chkVat,
            New Label() With {.Text = "VAT rate (%):", .Location = New Point(0, 42), .Size = New Size(150, 22)}, _txtVatRate,
            New Label() With {.Text = "Receipt printer:", .Location = New Point(0, 98), .Size = New Size(150, 22)}, _cboPrinter,
            New Label() With {.Text = "Receipt width:", .Location = New Point(0, 134), .Size = New Size(150, 22)}, _rdoRcpt58, _rdoRcpt80})
        Return p
    End Function

    Private Function BuildRecoveryStep() As Panel
        Dim p As New Panel()
        Dim lblExplain As New Label() With {
             .Text = "Your database is encrypted at rest. This Recovery Key is the only way to open your data on a new computer if this one is lost.",
             .AutoSize = False, .Location = New Point(0, 0), .Size = New Size(520, 44)}
        ' A read-only TextBox rather than a Label, so the code can still be selected and copied.
        ' The placeholder text stays if key preparation fails.
        _lblRecoveryCode = New TextBox() With {
            .Location = New Point(0, 52), .Size = New Size(360, 28), .ReadOnly = True,
            .Font = New Font("Consolas", 13, FontStyle.Bold), .Text = "(generated when you reach this step)"}
        ' Printing ticks the confirmation box itself on success, see OnPrintRecovery.
        Dim btnPrint As New Button() With {.Text = "Print / save Recovery Key", .Location = New Point(0, 90), .Size = New Size(220, 30)}
        AddHandler btnPrint.Click, AddressOf OnPrintRecovery
        ' For SQLite, ValidateStep will not leave this step until this box is ticked.
        _chkRecoveryStored = New CheckBox() With {
            .Text = "I have printed or saved my Recovery Key and stored it safely.",
            .Location = New Point(0, 134), .Size = New Size(520, 24)}
        ' Hidden on the SQL Server path and shown again on the SQLite path by OnEnterRecoveryStep.
        _lblRecoveryHint = New Label() With {
            .Text = "WARNING: if you lose BOTH this computer and this Recovery Key, the data cannot be recovered by anyone -- by design.",
            .AutoSize = False, .Location = New Point(0, 164), .Size = New Size(520, 44), .ForeColor = Color.Firebrick}
        p.Controls.AddRange(New Control() {lblExplain, _lblRecoveryCode, btnPrint, _chkRecoveryStored, _lblRecoveryHint})
        Return p
    End Function

    Private Sub OnEnterRecoveryStep()
        If Not _rdoSqlite.Checked Then
            ' Recovery Key is a SQLite at-rest-encryption concept. For SQL Server,
            ' at-rest protection is TDE/Always-Encrypted, server-side, outside this
            ' wizard -- so this step carries no SQLite-specific promise. Auto-satisfy.
            _recoveryCode = ""
            _lblRecoveryCode.Text = "(not applicable -- SQL Server at-rest protection is server-side)"
            _chkRecoveryStored.Checked = True
            _chkRecoveryStored.Enabled = False
            _lblRecoveryHint.Visible = False
            Return
        End If
        ' Re-enables the box and re-shows the warning, which the SQL Server branch disabled and
        ' hid. This matters when the user goes back and switches to SQLite after visiting this
        ' step. A tick left by that branch is cleared, so the user must confirm it here.
        If Not _chkRecoveryStored.Enabled Then _chkRecoveryStored.Checked = False
        _chkRecoveryStored.Enabled = True
        _lblRecoveryHint.Visible = True
        Try
            ' Makes sure the application folders exist before the keystore is acquired from the
            ' config folder.
            AppPaths.EnsureAllFolders()
            Dim ks As KeyStore = KeyStore.Acquire(AppPaths.ConfigFolder, False)
            ' The keystore's database passphrase and the trimmed workshop name are passed in, and
            ' the returned code is shown. Reaching here through Next means step 2 already required
            ' a non-empty name.
            _recoveryCode = RecoveryKeyService.EnsureRecoveryKey(ks.DatabasePassphrase, _txtWorkshopName.Text.Trim())
            _lblRecoveryCode.Text = _recoveryCode
        Catch ex As Exception
            ' On failure the previous code is kept, Nothing on a first attempt, so the Print
            ' button silently does nothing. GoStep cleared the error label before calling this, so
            ' the message stays visible.
            _lblError.Text = "Could not prepare the Recovery Key: " & ex.Message
        End Try
    End Sub

    Private Sub OnPrintRecovery(sender As Object, e As EventArgs)
        ' Nothing to print before a code exists, or on the SQL Server path where the code is
        ' empty.
        If String.IsNullOrEmpty(_recoveryCode) Then Return
        Using dlg As New SaveFileDialog() With {.Filter = "PDF document (*.pdf)|*.pdf", .FileName = "WorkshopLedgerPro-RecoveryKey.pdf"}
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                Try
                    ' The PDF gets the trimmed workshop name and the current code.
                    RecoveryKeyService.WritePdf(dlg.FileName, _txtWorkshopName.Text.Trim(), _recoveryCode)
                    ' Only a successful write ticks the box. A cancelled dialog or a failed write
                    ' leaves it as it was.
                    _chkRecoveryStored.Checked = True
                Catch ex As Exception
                    _lblError.Text = "Could not write the Recovery Key PDF: " & ex.Message
                End Try
            End If
        End Using
    End Sub

    Private Function ComposeProfile() As WorkshopProfile
        Dim vatRate As Decimal
        ' The TryParse result is ignored. Unparsable text leaves vatRate at 0, e.g. "abc" gives 0
        ' while "7.5" gives 7.5. The parse follows the current culture's decimal separator.
        Decimal.TryParse(_txtVatRate.Text.Trim(), vatRate)
        Return New WorkshopProfile() With {
            .WorkshopName = _txtWorkshopName.Text.Trim(),
            .Phone1 = _txtWorkshopPhone.Text.Trim(),
            .Address = _txtWorkshopAddress.Text.Trim(),
            .VatEnabled = _chkVat.Checked,
            .VatRate = If(_chkVat.Checked, vatRate, 0D)
        }
    End Function

    Private Sub ApplyReceiptConfig(cfg As AppConfig)
        cfg.VatEnabled = _chkVat.Checked
        ' Only an actual printer entry (index 1 or more) is saved by name; "(none)" at index 0 is
        ' saved as an empty string.
        cfg.ReceiptPrinter = If(_cboPrinter.SelectedIndex > 0, Convert.ToString(_cboPrinter.SelectedItem), "")
        ' The width is either 58 or 80, matching the two radio buttons.
        cfg.ReceiptWidthMm = If(_rdoRcpt58.Checked, 58, 80)
    End Sub

    Private Sub GoStep(index As Integer)
        ' Out-of-range requests are ignored, e.g. Back from step 0.
        If index < 0 OrElse index >= _steps.Count Then Return
        _stepIndex = index
        ' Cleared before OnEnterRecoveryStep runs below, so any error it reports survives.
        _lblError.Text = ""
        For i = 0 To _steps.Count - 1
            _steps(i).Visible = (i = index)
        Next
        ' Index 6 gives "Step 7 of 8  -  Recovery Key".
        _lblHeader.Text = "Step " & (index + 1) & " of " & _steps.Count & "  -  " & Headers(index)
        _btnBack.Enabled = (index > 0)
        ' Runs on every entry to the step, including Back from Finish, so the key is prepared
        ' again each time and reflects the current mode and workshop name.
        If index = RecoveryStepIndex Then OnEnterRecoveryStep()
        ' The last step (index 7) swaps Next for Finish; every earlier step shows Next.
        Dim isLast = (index = _steps.Count - 1)
        _btnNext.Visible = Not isLast
        _btnFinish.Visible = isLast
    End Sub

    Private Sub OnNext(sender As Object, e As EventArgs)
        ' Steps 0, 4 and 7 have no Case in ValidateStep, so Next always passes them.
        If ValidateStep(_stepIndex) Then GoStep(_stepIndex + 1)
    End Sub

    ''' <summary>Per-step validation; sets <c>_lblError</c> and returns <c>False</c> if invalid.</summary>
    Private Function ValidateStep(index As Integer) As Boolean
        ' Cleared first, so a pass leaves no stale message and a failure shows only the newest
        ' one.
        _lblError.Text = ""
        Select Case index
            Case 1 ' Database location
                If _rdoSqlite.Checked Then
                    Try
                        ' Clears any previously handed-back provider before the path is probed.
                        ProvisionedProvider = Nothing
                        ' Constructing the provider probes the path, so a non-writable/invalid
                        ' path fails here in the wizard, not after Finish (which would leave a
                        ' half-provisioned, zero-user database).
                        If New SQLiteProvider(_txtSqlitePath.Text.Trim()) Is Nothing Then Return False
                    Catch ex As Exception
                        ' The probe's own exception message is shown unchanged, for example an
                        ' access or path error.
                        _lblError.Text = ex.Message
                        Return False
                    End Try
                Else
                    ' Only checks that both values are non-empty; no server connection is
                    ' attempted before Finish.
                    If _txtSqlHost.Text.Trim().Length = 0 OrElse _txtSqlDb.Text.Trim().Length = 0 Then
                        _lblError.Text = "Enter the SQL Server host and database name."
                        Return False
                    End If
                End If
            Case 2 ' Workshop profile
                If _txtWorkshopName.Text.Trim().Length = 0 Then
                    _lblError.Text = "Workshop name is required."
                    Return False
                End If
            Case 3 ' Administrator account
                If _txtAdminUser.Text.Trim().Length = 0 Then
                    _lblError.Text = "Username is required."
                    Return False
                End If
                ' The length is measured on the untrimmed text, so spaces count, e.g. "abc12" (5)
                ' fails and "abc 12" (6) passes. OnFinish also passes the untrimmed password.
                If _txtAdminPass.Text.Length < 6 Then
                    _lblError.Text = "Password must be at least " & 6 & " characters."
                    Return False
                End If
                ' An exact string comparison of the two boxes, with no trimming.
                If _txtAdminPass.Text <> _txtAdminConfirm.Text Then
                    _lblError.Text = "Password and confirmation do not match."
                    Return False
                End If
            Case 5 ' Tax & printing
                If _chkVat.Checked Then
                    Dim r As Decimal
                    ' The rate is checked only when VAT is ticked, and the bounds are inclusive:
                    ' "0" and "100" pass, "100.5", "-1" and an empty box fail.
                    If Not Decimal.TryParse(_txtVatRate.Text.Trim(), r) OrElse r < 0D OrElse r > 100D Then
                        _lblError.Text = "Enter a VAT rate between 0 and 100."
                        Return False
                    End If
                End If
            Case RecoveryStepIndex
                ' The user must confirm they've stored the Recovery Key before advancing.
                ' For SQL Server the checkbox is pre-ticked + disabled (OnEnterRecoveryStep),
                ' so this never blocks that path; it only bites for SQLite.
                If _rdoSqlite.Checked AndAlso Not _chkRecoveryStored.Checked Then
                    _lblError.Text = "Print or save your Recovery Key, then tick the box to confirm you have stored it."
                    Return False
                End If
        End Select
        ' Any step without a failing rule, including steps with no Case at all, lets navigation
        ' proceed.
        Return True
    End Function

    ''' <summary>Test-only seam: sets the tax & printing controls.</summary>
    Friend Sub TestSetVat(enabled As Boolean, rate As String)
        ' Sets the same controls the user would, so ComposeProfile and ValidateStep(5) see them as
        ' real input.
        _chkVat.Checked = enabled : _txtVatRate.Text = rate
    End Sub

    ''' <summary>Test-only seam: selects the receipt width.</summary>
    Friend Sub TestSetReceiptWidth(mm As Integer)
        ' 58 or less selects 58 mm; any larger value selects 80 mm, e.g. 60 gives 80.
        _rdoRcpt58.Checked = (mm <= 58) : _rdoRcpt80.Checked = Not _rdoRcpt58.Checked
    End Sub

    ''' <summary>Test-only seam: composes the wizard's <see cref="WorkshopProfile"/>.</summary>
    Friend Function TestComposeProfile() As WorkshopProfile
        Return ComposeProfile()
    End Function

    ''' <summary>Test-only seam: writes the wizard's receipt/tax preferences into <paramref name="cfg"/>.</summary>
    Friend Sub TestApplyConfig(cfg As AppConfig)
        ApplyReceiptConfig(cfg)
    End Sub

    ''' <summary>Test-only seam: runs the Tax & printing step's validation (index 5).</summary>
    Friend Function TestValidateTaxStep() As Boolean
        Return ValidateStep(5)
    End Function

    ''' <summary>Test-only seam: force-generate a Recovery Code without touching the real keystore.</summary>
    Friend Sub TestPrepareRecovery()
        ' Generates a code directly, bypassing the keystore and the SQL Server check that
        ' OnEnterRecoveryStep applies.
        _recoveryCode = Syrara.DataProtection.RecoveryBundle.GenerateRecoveryCode()
        _lblRecoveryCode.Text = _recoveryCode
    End Sub

    ''' <summary>Test-only seam: the current Recovery Code.</summary>
    Friend Function TestRecoveryCode() As String
        Return _recoveryCode
    End Function

    ''' <summary>Test-only seam: simulate storing (or not) the Recovery Key.</summary>
    Friend Sub TestConfirmRecovery(stored As Boolean)
        _chkRecoveryStored.Checked = stored
    End Sub

    ''' <summary>Test-only seam: run the Recovery-step validation (index 6).</summary>
    Friend Function TestValidateRecoveryStep() As Boolean
        ' Goes through the same check as Next, so for SQLite it fails until the confirmation box
        ' is ticked.
        Return ValidateStep(RecoveryStepIndex)
    End Function

    ''' <summary>Test-only seam: the number of wizard steps.</summary>
    Friend Function TestStepCount() As Integer
        Return _steps.Count
    End Function

    ''' <summary>Test-only seam: the ordered, numbered step headers.</summary>
    Friend Shared Function TestStepHeaders() As String()
        ' Returns the same Headers array that GoStep uses for its titles.
        Return Headers
    End Function

    ''' <summary>
    ''' Test-only seam: shows exactly one step panel (index <paramref name="index"/>,
    ''' relayout included) without disturbing the focused control. Drives
    ''' <c>GoStep</c>'s layout logic deterministically for opt-in focus tests;
    ''' does not call <c>Activate</c>, <c>Focus</c> or <c>BringToFront</c>, so it
    ''' is safe inside the parallel test suite.
    ''' </summary>
    Friend Sub TestLayoutStepForCapture(index As Integer)
        ' Repeats GoStep's layout logic step for step, so a change to GoStep's layout must be
        ' copied here for the tests to keep matching.
        If index < 0 OrElse index >= _steps.Count Then Return
        _stepIndex = index
        _lblError.Text = ""
        For i = 0 To _steps.Count - 1
            _steps(i).Visible = (i = index)
        Next
        _lblHeader.Text = "Step " & (index + 1) & " of " & _steps.Count & "  -  " & Headers(index)
        _btnBack.Enabled = (index > 0)
        ' Unlike GoStep, this always takes the SQLite path and uses a freshly generated code
        ' instead of the keystore.
        If index = RecoveryStepIndex Then
            _chkRecoveryStored.Enabled = True
            _lblRecoveryHint.Visible = True
            TestPrepareRecovery()
        End If
        Dim isLast = (index = _steps.Count - 1)
        _btnNext.Visible = Not isLast
        _btnFinish.Visible = isLast
    End Sub

    Private Sub OnBrowseSqlite(sender As Object, e As EventArgs)
        ' A save dialog, so the user can name a database file that does not exist yet. The path is
        ' only probed when Next is pressed.
        Using dlg As New SaveFileDialog() With {.Filter = "SQLite database (*.db)|*.db", .FileName = "workshopledgerpro.db"}
            If dlg.ShowDialog(Me) = DialogResult.OK Then _txtSqlitePath.Text = dlg.FileName
        End Using
    End Sub

    Private Sub OnFinish(sender As Object, e As EventArgs)
        _lblError.Text = ""
        Try
            ' The mode radio decides which connection fields are written. Fields for the other
            ' mode keep whatever the config already held.
            If _rdoSqlite.Checked Then
                _config.DatabaseProvider = "SQLite"
                _config.SQLiteDatabasePath = _txtSqlitePath.Text.Trim()
            Else
                _config.DatabaseProvider = "SqlServer"
                _config.SqlServerHost = _txtSqlHost.Text.Trim()
                _config.SqlServerDatabaseName = _txtSqlDb.Text.Trim()
            End If
            _config.BackupFolder = _txtBackupFolder.Text.Trim()
            ' Receipt and VAT settings are written into the same config that is saved below.
            ApplyReceiptConfig(_config)

            ' The provider is built from _config, so the assignments above must come first.
            Dim provider As IDbProvider = ProviderFactory.Create(_config)
            Dim profile = ComposeProfile()
            ' Receives the provider, the composed profile, the trimmed username, the raw password,
            ' the trimmed full name and the literal "Owner". The returned Long is used below for
            ' the sample data.
            Dim newId As Long = SetupService.ProvisionDatabase(
                provider, profile,
                _txtAdminUser.Text.Trim(), _txtAdminPass.Text, _txtAdminFullName.Text.Trim(),
                "Owner")

            ' Opt-in only: demo rows are loaded solely when the workshop explicitly
            ' ticks "Load sample demo data" on the Finish step - never on by default.
            If _chkSampleData IsNot Nothing AndAlso _chkSampleData.Checked Then
                ' Uses the same provider that was just provisioned, with the Long returned by
                ' ProvisionDatabase and the trimmed full name.
                Dim svc As New SampleDataService(provider)
                svc.Load(newId, _txtAdminFullName.Text.Trim())
            End If

            ' Real setup completion, not the legacy boolean's implicit signal.
            _config.FirstRunComplete = True
            ConfigService.Save(_config)
            ProvisionedProvider = provider
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            ' The wizard stays on the Finish step with the error shown, and the user can press
            ' Finish again.
            _lblError.Text = "Setup failed: " & ex.Message
        End Try
    End Sub

End Class
