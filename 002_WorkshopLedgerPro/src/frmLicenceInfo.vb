Imports System.Text
Imports Syrara.Licensing

''' <summary>
''' Report-style dialog showing the LICENSE DETAILS (WP-L7) — plus the in-app
''' licence actions. A licence arrives either as a file or as a number plus an
''' activation code, so both paths must be reachable from here: "Apply new
''' licence…" routes to the shared activation form, "Deactivate this
''' computer…" to the release form.
''' </summary>
Public Class frmLicenceInfo

    ''' <summary>
    ''' A Nothing context means no licence is held: BuildUi then skips the deactivate button, the
    ''' apply button enters a licence instead of replacing one, and Render prints the not-licensed
    ''' text.
    ''' </summary>
    Private ReadOnly _context As LicenseContext
    ''' <summary>
    ''' Only the provider's name is ever read, through IsNetworkedInstall, and a Nothing provider
    ''' makes the install count as single-PC.
    ''' </summary>
    Private ReadOnly _provider As IDbProvider
    ''' <summary>
    ''' When the store or manager is left Nothing, each action builds its own with Nothing
    ''' arguments. The transport is passed on unchanged to the activation, release and deactivation
    ''' code.
    ''' </summary>
    Private ReadOnly _store As LicenseStore
    Private ReadOnly _transport As ILicenseTransport
    ''' <summary>
    ''' Used only to pass on to frmActivation in both the enter and the replace paths.
    ''' </summary>
    Private ReadOnly _sqlitePath As String
    Private ReadOnly _manager As LicenseManager

    ' TEST SEAM — intercepts the modal ShowDialog. Never set in production.
    Private _showModal As Func(Of Form, DialogResult)

    ''' <summary>
    ''' BuildUi runs only after every field is set because it reads _context to decide whether the
    ''' deactivate button exists. The text box is filled later, on Load.
    ''' </summary>
    Public Sub New(context As LicenseContext,
                   Optional provider As IDbProvider = Nothing,
                   Optional store As LicenseStore = Nothing,
                   Optional transport As ILicenseTransport = Nothing,
                   Optional sqlitePath As String = Nothing,
                   Optional manager As LicenseManager = Nothing)
        _context = context
        _provider = provider
        _store = store
        _transport = transport
        _sqlitePath = sqlitePath
        _manager = manager
        BuildUi()
    End Sub

    ''' <summary>
    ''' Binary edition/deployment split captured at launch from which constructor
    ''' the app used — NOT derived from LicenseContext.Deployment["network_capable"],
    ''' which would defeat the capability-vs-deployment separation (WP-L3).
    ''' </summary>
    Private ReadOnly Property IsNetworkedInstall As Boolean
        Get
            ' Worked cases: no provider gives False; a provider named "SQLite" or "sqlite" gives
            ' False; any other provider name gives True.
            Return _provider IsNot Nothing AndAlso
                   Not String.Equals(_provider.ProviderName, "SQLite", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Private Sub BuildUi()
        Text = "WorkshopLedger Pro — Licence"
        FormBorderStyle = FormBorderStyle.Sizable
        StartPosition = FormStartPosition.CenterParent
        MinimizeBox = False
        ClientSize = New Size(700, 460)
        MinimumSize = New Size(700, 360)
        Font = UiTheme.BaseFont

        ' The monospaced font and the lack of word wrap keep the columns that PadRight builds
        ' lined up, and with no wrapping both scroll bars are needed.
        _txt = New TextBox With {
            .Dock = DockStyle.Fill,
            .Multiline = True,
            .ReadOnly = True,
            .ScrollBars = ScrollBars.Both,
            .WordWrap = False,
            .BackColor = Color.White,
            .Font = New Font("Consolas", 9.5!)
        }
        ' The Fill text box is added before the docked panel, so the panel takes its bottom strip
        ' first and the text box fills whatever space is left.
        Controls.Add(_txt)

        ' With RightToLeft flow, the first button added sits furthest right, so from the right the
        ' buttons read Close, Copy, Deactivate (if present), Apply.
        Dim bottom As New FlowLayoutPanel With {
            .Dock = DockStyle.Bottom,
            .Height = 56,
            .Padding = New Padding(8),
            .FlowDirection = FlowDirection.RightToLeft,
            .WrapContents = False
        }
        ' Its DialogResult of OK closes the modal dialog with OK, so it needs no click handler.
        Dim btnClose As New Button With {
            .Text = "Close",
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Padding = New Padding(12, 4, 12, 4),
            .DialogResult = DialogResult.OK
        }
        bottom.Controls.Add(btnClose)

        Dim btnCopy As New Button With {
            .Text = "Copy",
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Padding = New Padding(12, 4, 12, 4)
        }
        AddHandler btnCopy.Click,
            Sub()
                Clipboard.SetText(_txt.Text)
            End Sub
        bottom.Controls.Add(btnCopy)

        ' The deactivate button exists only while a licence is held. Otherwise _btnDeactivate
        ' stays Nothing, and TestCanDeactivate reports False because of that.
        If _context IsNot Nothing Then
            _btnDeactivate = New Button With {
                .Text = "Deactivate this computer…",
                .AutoSize = True,
                .AutoSizeMode = AutoSizeMode.GrowAndShrink,
                .Padding = New Padding(12, 4, 12, 4)
            }
            AddHandler _btnDeactivate.Click, AddressOf OnDeactivateClick
            bottom.Controls.Add(_btnDeactivate)
        End If

        ' The apply button is always built, because its handler decides whether this click enters
        ' a licence or replaces the current one.
        _btnApply = New Button With {
            .Text = "Apply new licence…",
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Padding = New Padding(12, 4, 12, 4)
        }
        AddHandler _btnApply.Click, AddressOf OnApplyLicenceClick
        bottom.Controls.Add(_btnApply)

        Controls.Add(bottom)
        ' Pressing Enter acts as Close, not as Apply or Deactivate.
        AcceptButton = btnClose
    End Sub

    ''' <summary>
    ''' This repeats the _context test and never inspects the licence's status or contents, so any
    ''' non-Nothing context sends Apply down the replace path.
    ''' </summary>
    Private ReadOnly Property HoldsFullLicence As Boolean
        Get
            Return _context IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Every dialog opened from the apply paths goes through here. An interceptor, when set, gets
    ''' the form in place of a real modal show, and its result is returned. The callers ignore the
    ''' result and read the form's own properties afterwards.
    ''' </summary>
    Private Function ShowModal(f As Form) As DialogResult
        If _showModal IsNot Nothing Then Return _showModal(f)
        Return f.ShowDialog(Me)
    End Function

    ''' <summary>
    ''' Two different jobs behind one button, depending on what this computer holds:
    ''' ENTER a licence when none is held, REPLACE the incumbent with a new number
    ''' when one is held (WP-L3-GATES-71C).
    ''' </summary>
    Private Sub OnApplyLicenceClick(sender As Object, e As EventArgs)
        If HoldsFullLicence Then
            ReplaceIncumbentLicence()
            Return
        End If

        ' ENTER — no licence held: the install → apply path.
        Dim store As LicenseStore = If(_store, New LicenseStore(Nothing))
        Dim manager As LicenseManager = If(_manager, New LicenseManager(Nothing))
        Dim networked As Boolean = IsNetworkedInstall
        Dim entry As LicenseInitResult = manager.Initialize(
            If(store.Exists(), store.LoadText(), ""), networked, 1, DateTime.UtcNow, store.LicenceFolder)
        Using activationForm As New frmActivation(entry, store, manager, networked, 1, store.LicenceFolder, _sqlitePath, frmActivation.EntryMode.ApplyInApp, _transport)
            ShowModal(activationForm)
            ' A Nothing ResultContext means no licence came out of the activation form, so the
            ' details text stays as it was and nothing else changes.
            If activationForm.ResultContext Is Nothing Then Return
            ' The result is read and shown while the form is still inside its Using block, before
            ' it is disposed.
            ShowApplied(activationForm.ResultContext)
        End Using
    End Sub

    ''' <summary>
    ''' REPLACE — a licence is held: get the new number's credentials in from the
    ''' seller (frmReplaceLicence), release the INCUMBENT from the licensing server
    ''' (ReleaseIncumbent), then run the replacement's own activation so it carries
    ''' the machine fingerprint. WP-L3-GATES-71C.
    ''' </summary>
    Private Sub ReplaceIncumbentLicence()
        ' The number and code of the current licence are read before any dialog opens. The later
        ' release therefore uses the values as they were before the activation form, which is
        ' given this same store, has run.
        Dim store As LicenseStore = If(_store, New LicenseStore(Nothing))
        Dim incumbentNumber As String = If(_context.LicenceNumber, "")
        Dim incumbentCode As String = store.LoadActivationCode()
        Dim boundFingerprint As String
        Try
            ' If the fingerprint cannot be computed, an empty string is used, and the release is
            ' still attempted with it.
            boundFingerprint = (New LicenseFingerprintService(Nothing)).GetMachineFingerprintHash()
        Catch
            boundFingerprint = ""
        End Try

        ' The same networked test that picks the deactivation mode also picks the wording of the
        ' replace declaration.
        Dim replaceMode As frmReplaceLicence.ReplaceMode =
            If(IsNetworkedInstall, frmReplaceLicence.ReplaceMode.RefuseNetworked,
                                    frmReplaceLicence.ReplaceMode.ConfirmSinglePc)

        Dim confirmed As Boolean = False
        Using declaration As New frmReplaceLicence(_context, replaceMode)
            ShowModal(declaration)
            confirmed = declaration.Confirmed
        End Using
        ' If the user does not confirm, nothing has been activated or released, and the dialog
        ' keeps showing the current details.
        If Not confirmed Then Return

        Dim manager As LicenseManager = If(_manager, New LicenseManager(Nothing))
        Dim applied As LicenseContext = Nothing
        ' Activation of the new licence runs before the old one is released. If activation yields
        ' no context, the method returns below and never releases anything, so a failed
        ' replacement never leaves this computer with neither licence.
        Using activationForm As New frmActivation(
                manager.Initialize(If(store.Exists(), store.LoadText(), ""),
                                   IsNetworkedInstall, 1, DateTime.UtcNow, store.LicenceFolder),
                store, manager, IsNetworkedInstall, 1, store.LicenceFolder, _sqlitePath,
                frmActivation.EntryMode.ApplyInApp, _transport)
            ShowModal(activationForm)
            applied = activationForm.ResultContext
        End Using
        If applied Is Nothing Then Return

        ' The release runs only after the new licence is in place, and its outcome changes only
        ' the text that is shown, never the new licence.
        Dim outcome As String = ReleaseIncumbent(incumbentNumber, incumbentCode, boundFingerprint)
        ShowReplaceOutcome(applied, outcome, incumbentNumber)
    End Sub

    ''' <summary>
    ''' Best-effort release of the incumbent, SHARING the deactivation exchange with
    ''' the deactivation path (ActivationClient.Deactivate). A network error degrades
    ''' to "not-released", never to a believed release — the new licence activation
    ''' already succeeded and must stand.
    ''' </summary>
    Private Function ReleaseIncumbent(number As String, code As String, fingerprint As String) As String
        ' With no number or no code, the server is never called. An empty incumbent code at this
        ' point is the usual reason for this outcome.
        If String.IsNullOrEmpty(number) OrElse String.IsNullOrEmpty(code) Then Return "no-credentials"
        Try
            Dim c As New ActivationClient(_transport, Nothing)
            ' It sends the same reason text that the deactivation dialog sends, so both paths
            ' report the same release to the server.
            Dim r As ActivationResult = c.Deactivate(number, code, fingerprint, frmDeactivateLicence.DeactivationReason)
            If r.Success Then Return "released"
            ' ACTIVATION_NOT_FOUND means the server already holds no activation, so the old seat
            ' is reported as already free rather than as refused.
            If String.Equals(r.ErrorCode, "ACTIVATION_NOT_FOUND", StringComparison.OrdinalIgnoreCase) Then
                Return "already-released"
            End If
            Return "not-released"
        Catch
            ' Any exception is folded into "not-released", the same result as a refusal, so
            ' ShowReplaceOutcome's Case Else covers both.
            Return "not-released"
        End Try
    End Function

    ''' <summary>
    ''' Builds the outcome text for a replacement. Example: outcome "no-credentials" with old number
    ''' "" prints "(not set)" both on the previous-licence line and in the support sentence.
    ''' </summary>
    Private Sub ShowReplaceOutcome(applied As LicenseContext, outcome As String, oldNumber As String)
        Dim sb As New StringBuilder()
        sb.AppendLine("Your new licence is now this computer's licence.")
        sb.AppendLine()
        sb.AppendLine("New licence number:  " & Blankable(applied.LicenceNumber))
        sb.AppendLine("Edition:             " & Blankable(applied.EditionCode))
        sb.AppendLine("Previous licence:    " & If(String.IsNullOrEmpty(oldNumber), "(not set)", oldNumber))
        sb.AppendLine()
        Select Case outcome
            Case "released"
                sb.AppendLine("The previous licence has been released. Its slot is free, so you can activate it")
                sb.AppendLine("on another computer.")
            Case "already-released"
                sb.AppendLine("The previous licence had already been released — the licensing server had no")
                sb.AppendLine("activation recorded for this computer, so there was nothing left to free.")
            Case "no-credentials"
                sb.AppendLine("The previous licence could NOT be released from here: this computer had no stored")
                sb.AppendLine("activation code for it.")
                sb.AppendLine()
                sb.AppendLine("Its machine slot may still be held. Contact " & LicenseErrorMap.SupportEmail & ",")
                sb.AppendLine("quoting licence " & If(String.IsNullOrEmpty(oldNumber), "(not set)", oldNumber) & ", and support will release it.")
            ' Only "not-released" reaches this branch from ReleaseIncumbent. Any unexpected string
            ' would also show this refusal text.
            Case Else
                sb.AppendLine("The previous licence was NOT released — the licensing server could not be reached,")
                sb.AppendLine("or it refused the request.")
                sb.AppendLine()
                sb.AppendLine("Its machine slot may still be held. Contact " & LicenseErrorMap.SupportEmail & ",")
                sb.AppendLine("quoting licence " & If(String.IsNullOrEmpty(oldNumber), "(not set)", oldNumber) & ", and support will release it.")
                sb.AppendLine("Your new licence is unaffected and keeps working.")
        End Select
        sb.AppendLine()
        sb.AppendLine("Close and reopen WorkshopLedger Pro to finish — the licence is checked when it starts.")
        sb.AppendLine()
        sb.AppendLine("Your data on this computer is untouched.")
        sb.AppendLine()
        sb.AppendLine("Support: " & LicenseErrorMap.SupportEmail)

        _txt.Text = sb.ToString()
        _txt.Select(0, 0)
        ' Apply is disabled so the same window cannot apply a second licence this session. The
        ' deactivate button keeps whatever state it already had.
        _btnApply.Enabled = False
    End Sub

    ''' <summary>
    ''' Shown after the enter path succeeds. Like the replace outcome, it overwrites the details
    ''' text rather than re-rendering it.
    ''' </summary>
    Private Sub ShowApplied(applied As LicenseContext)
        Dim sb As New StringBuilder()
        sb.AppendLine("Your licence has been applied to this computer.")
        sb.AppendLine()
        sb.AppendLine("Licence number:  " & Blankable(applied.LicenceNumber))
        sb.AppendLine("Edition:         " & Blankable(applied.EditionCode))
        sb.AppendLine()
        sb.AppendLine("Close and reopen WorkshopLedger Pro to finish. WorkshopLedger Pro checks the licence when")
        sb.AppendLine("it starts, so your edition's features appear the next time you open it — this session")
        sb.AppendLine("keeps running as it is until then.")
        sb.AppendLine()
        sb.AppendLine("Your data on this computer is untouched.")
        sb.AppendLine()
        sb.AppendLine("Support: " & LicenseErrorMap.SupportEmail)

        _txt.Text = sb.ToString()
        _txt.Select(0, 0)
        ' After an enter, a second Apply would otherwise go down the enter path again, because
        ' _context still reflects the launch-time state.
        _btnApply.Enabled = False
    End Sub

    ''' <summary>
    ''' A networked install opens the release form in its refusing mode, which offers no release
    ''' button, so only single-PC installs can release from here.
    ''' </summary>
    Private Sub OnDeactivateClick(sender As Object, e As EventArgs)
        Dim mode As frmDeactivateLicence.DeactivationMode =
            If(IsNetworkedInstall, frmDeactivateLicence.DeactivationMode.RefuseNetworked,
                                   frmDeactivateLicence.DeactivationMode.ConfirmSinglePc)
        Dim store As LicenseStore = If(_store, New LicenseStore(Nothing))
        Using deactivateForm As New frmDeactivateLicence(_context, store, mode, _transport)
            ' This form is shown with ShowDialog directly, not through ShowModal, so an
            ' interceptor set on this dialog does not catch it.
            deactivateForm.ShowDialog(Me)
            ' Released: this computer is now unlicensed. OK makes the caller close the
            ' app so the verdict is honoured at the next launch (WP-L3-GATES-3J9).
            If deactivateForm.Deactivated Then
                ' Closing with OK only after a real release lets the caller tell a release apart
                ' from a plain Close, which also returns OK.
                DialogResult = DialogResult.OK
                Close()
            End If
        End Using
    End Sub

    ' ---- test seam --------------------------------------------------
    Friend Sub TestDeactivate()
        ' Guard is called with the button before the click, so the test goes through the same
        ' button a user would press.
        UiInteractable.Guard(_btnDeactivate, "frmLicenceInfo.TestDeactivate", False)
        _btnDeactivate.PerformClick()
    End Sub

    ''' <summary>The ONE gate decision for the action — Button branch.</summary>
    Friend ReadOnly Property TestCanDeactivate As Boolean
        Get
            ' Reports False when the button was never built, because no licence is held, before
            ' asking UiInteractable.
            Return _btnDeactivate IsNot Nothing AndAlso UiInteractable.Can(_btnDeactivate, False)
        End Get
    End Property

    Friend ReadOnly Property TestIsNetworkedInstall As Boolean
        Get
            Return IsNetworkedInstall
        End Get
    End Property

    Friend Sub TestApplyLicence()
        UiInteractable.Guard(_btnApply, "frmLicenceInfo.TestApplyLicence", False)
        _btnApply.PerformClick()
    End Sub

    Friend ReadOnly Property TestCanApplyLicence As Boolean
        Get
            Return _btnApply IsNot Nothing AndAlso UiInteractable.Can(_btnApply, False)
        End Get
    End Property

    ''' <summary>
    ''' Set before triggering Apply so that nested dialogs are handed to the interceptor instead of
    ''' being shown.
    ''' </summary>
    Friend Sub TestInterceptModal(interceptor As Func(Of Form, DialogResult))
        _showModal = interceptor
    End Sub

    Friend ReadOnly Property TestMessage As String
        Get
            ' Returns "" instead of failing if the text box has not been created.
            Return If(_txt IsNot Nothing, _txt.Text, "")
        End Get
    End Property
    ' ------------------------------------------------------------------

    Private Sub frmLicenceInfo_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The details are rendered on Load, not in the constructor, and the later outcome methods
        ' overwrite this text in place.
        _txt.Text = Render()
        ' Selecting 0,0 puts the caret at the top with nothing selected, so the report opens
        ' scrolled to its first line.
        _txt.Select(0, 0)
    End Sub

    Private Function Render() As String
        Dim sb As New StringBuilder()
        sb.AppendLine("WorkshopLedger Pro — Licence details")
        sb.AppendLine("====================================")

        ' Without a context, the report stops after the not-licensed text, and no feature, limit
        ' or deployment section is printed.
        If _context Is Nothing Then
            sb.AppendLine()
            sb.AppendLine("Mode:            NOT LICENSED")
            sb.AppendLine("No licence is active on this computer.")
            sb.AppendLine()
            sb.AppendLine("Bought a licence? Choose ""Apply new licence…"" below. You can paste your licence")
            sb.AppendLine("number and activation code, or import the .wlplic file you were sent.")
            Return sb.ToString()
        End If

        sb.AppendLine()
        sb.AppendLine("Licence number:  " & Blankable(_context.LicenceNumber))
        sb.AppendLine("Edition:         " & Blankable(_context.EditionCode))
        sb.AppendLine("Licence type:    " & Blankable(_context.LicenceType))
        sb.AppendLine("Status:          " & Blankable(_context.Status))
        sb.AppendLine("Major version:   " & _context.MajorVersionEntitlement)
        sb.AppendLine("Support until:   " & DateOrNa(_context.SupportUntil))
        sb.AppendLine("Updates until:   " & DateOrNa(_context.UpdatesUntil))

        sb.AppendLine()
        sb.AppendLine("Features:")
        If _context.Features Is Nothing OrElse _context.Features.Count = 0 Then
            sb.AppendLine("  (none)")
        Else
            ' The features are sorted case-insensitively in a copy, so the context's own
            ' collection is left in its original order.
            Dim fs As New List(Of String)(_context.Features)
            fs.Sort(StringComparer.OrdinalIgnoreCase)
            For Each f In fs
                sb.AppendLine("  • " & f)
            Next
        End If

        sb.AppendLine()
        sb.AppendLine("Limits:")
        If _context.Limits Is Nothing OrElse _context.Limits.Count = 0 Then
            sb.AppendLine("  (none)")
        Else
            Dim ls As New List(Of String)(_context.Limits.Keys)
            ls.Sort(StringComparer.OrdinalIgnoreCase)
            For Each k In ls
                Dim v As Integer = _context.Limits(k)
                ' A limit of 0 prints as "Unlimited". Example: key "max_users" with value 0 prints
                ' the key padded to 22 characters, then "Unlimited".
                sb.AppendLine("  " & PadRight(k, 22) & If(v = 0, "Unlimited", v.ToString()))
            Next
        End If

        sb.AppendLine()
        sb.AppendLine("Deployment:")
        If _context.Deployment Is Nothing OrElse _context.Deployment.Count = 0 Then
            ' An empty or missing deployment map prints the defaults line and does not list any
            ' keys.
            sb.AppendLine("  (defaults: single-PC / SQLite)")
        Else
            Dim ds As New List(Of String)(_context.Deployment.Keys)
            ds.Sort(StringComparer.OrdinalIgnoreCase)
            For Each k In ds
                ' Each deployment entry is a Boolean and is printed as yes or no.
                sb.AppendLine("  " & PadRight(k, 22) & If(_context.Deployment(k), "yes", "no"))
            Next
        End If

        sb.AppendLine()
        sb.AppendLine("Support: " & LicenseErrorMap.SupportEmail)

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Null and empty strings both print as "(not set)".
    ''' </summary>
    Private Shared Function Blankable(value As String) As String
        Return If(String.IsNullOrEmpty(value), "(not set)", value)
    End Function

    Private Shared Function DateOrNa(value As DateTime?) As String
        ' The invariant culture keeps the month abbreviation in English whatever the user's
        ' regional settings are. A missing date prints "n/a".
        Return If(value.HasValue, value.Value.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture), "n/a")
    End Function

    ''' <summary>
    ''' This pads to a fixed column and always leaves at least one space. Example: "seats" (5
    ''' characters) at width 22 gets 17 spaces. A 25-character key is not cut and gets one space.
    ''' </summary>
    Private Shared Function PadRight(s As String, width As Integer) As String
        If s Is Nothing Then s = ""
        Return If(s.Length >= width, s & " ", s & New String(" "c, width - s.Length))
    End Function
End Class
