''' <summary>
''' Plain-language home for the SMTP settings: server, port, encryption, from-address, username
''' and password. A "Send test" button fires a real probe so a misconfigured server is caught
''' here, not mid-way through a real batch.
''' </summary>
Public Class frmEmailSettings

    Private ReadOnly _provider As IDbProvider
    Private ReadOnly _guard As Licensing.AccessGuard
    ''' <summary>
    ''' The actor id and name are passed to SendDirect so that test sends are logged against the
    ''' person using this screen.
    ''' </summary>
    Private ReadOnly _actorUserId As Long?
    Private ReadOnly _actorName As String

    ' The password textbox shows this placeholder when a password is already stored, so the real
    ' secret is never echoed in plaintext; saving with the placeholder unchanged keeps the stored
    ' password. Clearing the box clears the stored password.
    Private Const PasswordPlaceholder As String = "••••••••"
    ''' <summary>
    ''' Set on load from whether an encrypted password is stored, and used there to choose
    ''' between the placeholder and an empty box.
    ''' </summary>
    Private _hadStoredPassword As Boolean

    ''' <summary>
    ''' The constructor only builds the controls. Saved values are filled in by the Load
    ''' handler, which TestInit also calls directly.
    ''' </summary>
    Public Sub New(provider As IDbProvider, guard As Licensing.AccessGuard, actorUserId As Long?, actorName As String)
        _provider = provider
        _guard = guard
        _actorUserId = actorUserId
        _actorName = actorName
        BuildUi()
    End Sub

    Private Sub BuildUi()
        Text = "Email settings"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MaximizeBox = False
        MinimizeBox = False
        ' Controls use fixed absolute positions inside this fixed-size, non-resizable dialog.
        ClientSize = New Size(520, 380)
        Font = UiTheme.BaseFont

        _txtHost = LabelledBox("SMTP host", 20)

        Controls.Add(New Label With {.Text = "Port", .Location = New Point(20, 60), .Size = New Size(140, 22)})
        ' The port 587 and the checked SSL box are only starting values; the Load handler
        ' overwrites them with the saved config.
        _txtPort = New TextBox With {.Location = New Point(170, 58), .Width = 80, .Text = "587"}
        _chkSsl = New CheckBox With {.Text = "Use SSL/TLS", .Location = New Point(270, 58), .Width = 160, .Checked = True}
        Controls.AddRange(New Control() {_txtPort, _chkSsl})

        _txtFrom = LabelledBox("From address", 96)
        _txtUser = LabelledBox("Username", 136)

        Controls.Add(New Label With {.Text = "Password", .Location = New Point(20, 178), .Size = New Size(140, 22)})
        ' Masking hides both a typed password and the placeholder.
        _txtPassword = New TextBox With {.Location = New Point(170, 176), .Width = 320, .UseSystemPasswordChar = True}
        Controls.Add(_txtPassword)

        Controls.Add(New Label With {.Text = "Send a test to", .Location = New Point(20, 226), .Size = New Size(140, 22)})
        _txtTestTo = New TextBox With {.Location = New Point(170, 224), .Width = 230}
        _btnTest = New Button With {.Text = "Send test", .Location = New Point(410, 223), .Size = New Size(90, 26)}
        AddHandler _btnTest.Click, AddressOf OnSendTest
        Controls.AddRange(New Control() {_txtTestTo, _btnTest})

        _lblInfo = New Label With {.Location = New Point(20, 268), .Size = New Size(480, 60), .ForeColor = Color.DimGray}
        Controls.Add(_lblInfo)

        _btnSave = New Button With {.Text = "Save", .Location = New Point(326, 336), .Size = New Size(84, 32)}
        AddHandler _btnSave.Click, AddressOf OnSave
        ' Close saves nothing. Its Cancel DialogResult closes the dialog, and as CancelButton
        ' it also answers the Escape key.
        Dim btnClose As New Button With {.Text = "Close", .Location = New Point(416, 336), .Size = New Size(84, 32),
                                         .DialogResult = DialogResult.Cancel}
        Controls.AddRange(New Control() {_btnSave, btnClose})
        CancelButton = btnClose
    End Sub

    Private Function LabelledBox(caption As String, top As Integer) As TextBox
        ' The label sits 2 pixels below the box top so the text lines up; a box at top 96 gets
        ' its label at 98.
        Controls.Add(New Label With {.Text = caption, .Location = New Point(20, top + 2), .Size = New Size(140, 22)})
        Dim box As New TextBox With {.Location = New Point(170, top), .Width = 320}
        Controls.Add(box)
        Return box
    End Function

    ' ---- load ----

    Private Sub frmEmailSettings_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Settings are read fresh each time the dialog opens, not cached in the form.
        Dim cfg As AppConfig = ConfigService.Load()
        _txtHost.Text = cfg.SmtpHost
        _txtPort.Text = cfg.SmtpPort.ToString()
        _chkSsl.Checked = cfg.SmtpUseSsl
        _txtFrom.Text = cfg.SmtpFromAddress
        _txtUser.Text = cfg.SmtpUsername
        _hadStoredPassword = Not String.IsNullOrEmpty(cfg.SmtpEncryptedPassword)
        ' The real secret is never loaded into the box; only the placeholder marks that a
        ' password exists.
        _txtPassword.Text = If(_hadStoredPassword, PasswordPlaceholder, "")
    End Sub

    ' ---- save ----

    ' Builds the config to save/test: the current app config with this screen's SMTP fields
    ' applied over it, leaving unrelated settings untouched.
    Private Function CurrentConfig() As AppConfig
        ' Reloads the saved config and overlays the screen's values, so a test can use unsaved
        ' edits while leaving other settings as stored.
        Dim cfg As AppConfig = ConfigService.Load()
        cfg.SmtpHost = _txtHost.Text.Trim()

        Dim port As Integer
        ' Bad or non-positive input falls back to 587. For example, "2525" gives 2525, while
        ' "abc", "0" and "-5" all give 587.
        cfg.SmtpPort = If(Integer.TryParse(_txtPort.Text.Trim(), port) AndAlso port > 0, port, 587)
        cfg.SmtpUseSsl = _chkSsl.Checked
        cfg.SmtpFromAddress = _txtFrom.Text.Trim()
        cfg.SmtpUsername = _txtUser.Text.Trim()

        ' A still-placeholder box means "keep the stored password"; anything else (typed,
        ' cleared, or changed) is treated as the new password and overwrites the stored one.
        If _txtPassword.Text <> PasswordPlaceholder Then
            ' An empty box stores an empty string, meaning no password. Any other text is
            ' stored only in its ProtectPassword form.
            cfg.SmtpEncryptedPassword = If(String.IsNullOrEmpty(_txtPassword.Text), "", ConfigService.ProtectPassword(_txtPassword.Text))
        End If
        Return cfg
    End Function

    ''' <summary>
    ''' Returns the first problem found, or Nothing. A blank from address passes here, but
    ''' EmailService.IsConfigured then reports that email is not set up.
    ''' </summary>
    Private Function ValidateFields() As String
        If String.IsNullOrWhiteSpace(_txtHost.Text) Then Return "Enter the SMTP host."
        If Not String.IsNullOrWhiteSpace(_txtFrom.Text) AndAlso Not InputRules.IsEmail(_txtFrom.Text) Then
            Return "Enter a valid email address (for example ada@example.com), or leave it blank."
        End If
        Return Nothing
    End Function

    ' ---- send test ----

    Private Sub OnSendTest(sender As Object, e As EventArgs)
        ' The colour is reset on every run so an earlier red or green does not carry over.
        _lblInfo.ForeColor = Color.DimGray
        Dim problem As String = ValidateFields()
        If problem IsNot Nothing Then
            _lblInfo.Text = problem
            _lblInfo.ForeColor = Color.Firebrick
            Return
        End If
        ' The test address is checked separately because it is not part of the saved config.
        If Not InputRules.IsEmail(_txtTestTo.Text) Then
            _lblInfo.Text = "Enter a valid address to send the test to."
            _lblInfo.ForeColor = Color.Firebrick
            Return
        End If
        _lblInfo.Text = "Sending test…"

        ' SendDirect runs synchronously here, so the dialog waits for the SMTP exchange; the
        ' attempt is written to the message log either way.
        Dim svc As New EmailDispatchService(_provider, CurrentConfig())
        Dim result As SendResult = svc.SendDirect(
            _txtTestTo.Text.Trim(), "WorkshopLedger Pro — test email",
            "This is a test message from WorkshopLedger Pro. If you received it, your email settings work.",
            Nothing, Nothing, Nothing, _actorUserId, _actorName)
        If result.Ok Then
            _lblInfo.ForeColor = Color.SeaGreen
            _lblInfo.Text = "Test sent to " & _txtTestTo.Text.Trim() & ". Check that inbox."
        Else
            _lblInfo.ForeColor = Color.Firebrick
            ' ErrorDetail carries the failure text from SendResult.Failed, for example the
            ' SMTP status text built by EmailService.
            _lblInfo.Text = "Test failed: " & result.ErrorDetail
        End If
    End Sub

    ' ---- save ----

    Private Sub OnSave(sender As Object, e As EventArgs)
        ' Red is set up front because any text this handler shows is an error; on success the
        ' form simply closes.
        _lblInfo.ForeColor = Color.Firebrick
        Dim problem As String = ValidateFields()
        If problem IsNot Nothing Then
            _lblInfo.Text = problem
            Return
        End If
        Try
            ' If saving throws, the message is shown and the dialog stays open with its values
            ' intact.
            ConfigService.Save(CurrentConfig())
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            _lblInfo.Text = ex.Message
        End Try
    End Sub

    ' ---- testing seams ----
    Friend Sub TestInit()
        frmEmailSettings_Load(Nothing, EventArgs.Empty)
    End Sub
    Friend Sub TestFill(host As String, port As Integer, ssl As Boolean,
                        fromAddr As String, user As String, password As String)
        Call UiInteractable.Guard(_txtHost, "frmEmailSettings.TestFill(host)", False)
        Call UiInteractable.Guard(_txtPort, "frmEmailSettings.TestFill(port)", False)
        Call UiInteractable.Guard(_chkSsl, "frmEmailSettings.TestFill(ssl)", False)
        Call UiInteractable.Guard(_txtFrom, "frmEmailSettings.TestFill(from)", False)
        Call UiInteractable.Guard(_txtUser, "frmEmailSettings.TestFill(user)", False)
        Call UiInteractable.Guard(_txtPassword, "frmEmailSettings.TestFill(password)", False)
        _txtHost.Text = host
        _txtPort.Text = port.ToString()
        _chkSsl.Checked = ssl
        _txtFrom.Text = fromAddr
        _txtUser.Text = user
        _txtPassword.Text = password
    End Sub
    Friend Sub TestSave()
        Call UiInteractable.Guard(_btnSave, "frmEmailSettings.TestSave(press Save)", False)
        OnSave(Nothing, EventArgs.Empty)
    End Sub
    ''' <summary>
    ''' Returns the label text as it stands after the synchronous send, which is either the
    ''' success line or the failure text.
    ''' </summary>
    Friend Function TestSendTo(address As String) As String
        Call UiInteractable.Guard(_txtTestTo, "frmEmailSettings.TestSendTo(address)", False)
        Call UiInteractable.Guard(_btnTest, "frmEmailSettings.TestSendTo(press Send test)", False)
        _txtTestTo.Text = address
        OnSendTest(Nothing, EventArgs.Empty)
        Return _lblInfo.Text
    End Function
    Friend ReadOnly Property TestInfo As String
        Get
            Return _lblInfo.Text
        End Get
    End Property
End Class
