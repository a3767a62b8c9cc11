Imports System.Text
Imports Syrara.Licensing

''' <summary>
''' The deactivation DECLARATION (WP-L3-GATES-* licence-transfer gap). Releasing a
''' licence is irreversible from the user's point of view — the slot must be freed on
''' the licensing server AND this machine's stored activation code must be given up —
''' so no code runs until the user has read exactly what will happen and confirmed.
''' Activation and release are never one click.
''' <para/>
''' <see cref="DeactivationMode.RefuseNetworked"/>: a networked install holds ONE
''' licence in a shared database covering many stations; releasing it from one machine
''' would unlicense every station, so the app refuses and points at the server-side
''' arrangement (and at support being the recovery door when a machine is gone or dead).
''' <para/>
''' <see cref="DeactivationMode.ConfirmSinglePc"/>: a single-PC install seats the
''' licence in its own LicenseStore on this computer, so release frees the seat and
''' forgets this machine.
''' </summary>
Public Class frmDeactivateLicence

    ''' <summary>
    ''' The numeric values are explicit, and the whole form branches on this mode: title, button
    ''' text, whether a release button exists, and which text is shown.
    ''' </summary>
    Public Enum DeactivationMode
        ConfirmSinglePc = 0
        RefuseNetworked = 1
    End Enum

    ''' <summary>Why the app is being deactivated, sent to the licensing server.</summary>
    Public Const DeactivationReason As String = "Deactivated in-app by user."

    ''' <summary>
    ''' The context is read only for display and for the number sent to the server, and it may be
    ''' Nothing.
    ''' </summary>
    Private ReadOnly _context As LicenseContext
    ''' <summary>
    ''' The store is required in single-PC mode, where the stored activation code is read from it
    ''' and it is cleared only after a confirmed or already-achieved release.
    ''' </summary>
    Private ReadOnly _store As LicenseStore
    Private ReadOnly _mode As DeactivationMode
    Private ReadOnly _transport As ILicenseTransport

    ''' <summary>True once the licence is genuinely released, so the caller knows to close the app.</summary>
    Public ReadOnly Property Deactivated As Boolean
    ''' <summary>Counts the deactivation requests sent to the licensing server; read by unit tests.</summary>
    Public ReadOnly Property DispatchCount As Integer

    ''' <summary>
    ''' BuildUi runs after the mode is stored, because nearly every control choice depends on it.
    ''' </summary>
    Public Sub New(context As LicenseContext,
                   store As LicenseStore,
                   mode As DeactivationMode,
                   Optional transport As ILicenseTransport = Nothing)
        _context = context
        _store = store
        _mode = mode
        _transport = transport
        BuildUi()
    End Sub

    Private Sub BuildUi()
        Text = If(_mode = DeactivationMode.RefuseNetworked,
                  "WorkshopLedger Pro — Networked licence",
                  "WorkshopLedger Pro — Deactivate this computer")
        FormBorderStyle = FormBorderStyle.Sizable
        StartPosition = FormStartPosition.CenterParent
        MinimizeBox = False
        MaximizeBox = False
        ClientSize = New Size(560, 380)
        MinimumSize = New Size(460, 320)
        Font = UiTheme.BaseFont

        ' Unlike the details report, this text is prose, so it wraps and needs only a vertical
        ' scroll bar.
        _txt = New TextBox With {
            .Dock = DockStyle.Fill,
            .Multiline = True,
            .ReadOnly = True,
            .ScrollBars = ScrollBars.Vertical,
            .WordWrap = True,
            .BackColor = Color.White
        }
        Controls.Add(_txt)

        Dim bottom As New FlowLayoutPanel With {
            .Dock = DockStyle.Bottom,
            .Height = 56,
            .Padding = New Padding(8),
            .FlowDirection = FlowDirection.RightToLeft,
            .WrapContents = False
        }

        ' Its DialogResult is Cancel, so it closes the form with Cancel. The caller reads
        ' Deactivated rather than the result.
        _btnClose = New Button With {
            .Text = If(_mode = DeactivationMode.RefuseNetworked, "Close", "Cancel"),
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Padding = New Padding(12, 4, 12, 4),
            .DialogResult = DialogResult.Cancel
        }
        bottom.Controls.Add(_btnClose)

        ' In refusing mode, _btnDeactivate is never built, so no path in this form can send a
        ' release for a networked install.
        If _mode = DeactivationMode.ConfirmSinglePc Then
            _btnDeactivate = New Button With {
                .Text = "Deactivate this computer",
                .AutoSize = True,
                .AutoSizeMode = AutoSizeMode.GrowAndShrink,
                .Padding = New Padding(12, 4, 12, 4)
            }
            AddHandler _btnDeactivate.Click, AddressOf OnDeactivateClick
            bottom.Controls.Add(_btnDeactivate)
        End If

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

        Controls.Add(bottom)
        ' Escape presses the Close/Cancel button.
        CancelButton = _btnClose
    End Sub

    Private Sub frmDeactivateLicence_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The text is chosen on Load from the mode fixed at construction, and ShowOutcome later
        ' replaces it in place.
        _txt.Text = If(_mode = DeactivationMode.RefuseNetworked,
                       RenderNetworkedRefusal(),
                       RenderConfirmation())
        _txt.Select(0, 0)
    End Sub

    Private Function RenderConfirmation() As String
        Dim sb As New StringBuilder()
        sb.AppendLine("Release this computer's licence?")
        sb.AppendLine()
        ' The licence number falls back to "(not set)" when the context is Nothing or has no
        ' number.
        sb.AppendLine("Licence number:  " & If(_context Is Nothing OrElse String.IsNullOrEmpty(_context.LicenceNumber),
                                               "(not set)", _context.LicenceNumber))
        sb.AppendLine()
        sb.AppendLine("What happens:")
        sb.AppendLine("  • This computer stops being licensed. The slot is freed, so you can activate the")
        sb.AppendLine("    same licence on another computer.")
        sb.AppendLine("  • Your data is NOT touched. Jobs, invoices, payments and backups all stay exactly")
        sb.AppendLine("    as they are on this computer.")
        sb.AppendLine("  • WorkshopLedger Pro keeps running until you close it. The licence is checked when")
        sb.AppendLine("    the app starts, so the change takes effect the next time you open it — and it will")
        sb.AppendLine("    then ask you to activate.")
        sb.AppendLine("  • You will need your licence number and activation code to activate again. Keep them.")
        sb.AppendLine()
        sb.AppendLine("This needs an internet connection: the slot is released on the Orvane licensing server,")
        sb.AppendLine("not on this computer. If the server cannot be reached, nothing changes here.")
        sb.AppendLine()
        sb.AppendLine("Support: " & LicenseErrorMap.SupportEmail)
        Return sb.ToString()
    End Function

    Private Function RenderNetworkedRefusal() As String
        Dim sb As New StringBuilder()
        sb.AppendLine("This is a networked licence — release it from the server, not from this PC.")
        sb.AppendLine()
        sb.AppendLine("This installation runs on SQL Server, where all the workstations share ONE licence held")
        sb.AppendLine("in the shared database. Releasing it from this computer would unlicense EVERY workstation")
        sb.AppendLine("in the workshop, not just this one — so WorkshopLedger Pro does not offer it here.")
        sb.AppendLine()
        sb.AppendLine("To move or release a networked licence:")
        sb.AppendLine("  1. Contact Orvane support at " & LicenseErrorMap.SupportEmail & ", quoting your licence")
        sb.AppendLine("     number" & LicenceNumberSuffix() & ".")
        sb.AppendLine("  2. Support releases the licence on the licensing server.")
        sb.AppendLine("  3. Activate it on the computer you are moving to.")
        sb.AppendLine()
        sb.AppendLine("This is also how a licence is recovered from a computer that has died, been stolen, or")
        sb.AppendLine("been reinstalled — a machine that cannot start cannot release its own licence, so the")
        sb.AppendLine("server-side release is always the fallback.")
        sb.AppendLine()
        sb.AppendLine("Nothing has been changed by opening this window.")
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Example: licence number "ABC-1" gives " (ABC-1)" for the sentence, and no number gives "",
    ''' so that sentence simply ends after "number".
    ''' </summary>
    Private Function LicenceNumberSuffix() As String
        If _context Is Nothing OrElse String.IsNullOrEmpty(_context.LicenceNumber) Then Return ""
        Return " (" & _context.LicenceNumber & ")"
    End Function

    Private Sub OnDeactivateClick(sender As Object, e As EventArgs)
        ' This repeats the mode test, so the release runs only in single-PC mode even if the
        ' handler is reached another way.
        If _mode <> DeactivationMode.ConfirmSinglePc Then Return

        ' A missing context or number is sent as "", and only the activation code is checked
        ' before calling the server.
        Dim number As String = If(_context IsNot Nothing, If(_context.LicenceNumber, ""), "")
        Dim code As String = _store.LoadActivationCode()

        ' With no code, the method stops before the server call, before the counter changes and
        ' before the button is disabled, and Deactivated stays False.
        If String.IsNullOrEmpty(code) Then
            ' The install CAN deactivate (single-PC) but this PC holds no usable
            ' activation code to prove it, so the server cannot be told. The recovery
            ' door exists for exactly this.
            ShowOutcome("This computer has no stored activation code, so it cannot release the licence itself." & Environment.NewLine &
                        Environment.NewLine &
                        "Contact Orvane support at " & LicenseErrorMap.SupportEmail &
                        " and they will release it on the licensing server." & Environment.NewLine &
                        Environment.NewLine &
                        "Your licence on this computer is unchanged.")
            Return
        End If

        ' The button is disabled for the server call. It is re-enabled on every failure path but
        ' stays disabled after a release, so the same seat cannot be released twice.
        _btnDeactivate.Enabled = False
        Try
            ' Fingerprinting sits inside the Try, so a failure there is reported like any other
            ' failure and leaves the store untouched.
            Dim fingerprint As String = (New LicenseFingerprintService(Nothing)).GetMachineFingerprintHash()
            Dim client As New ActivationClient(_transport, Nothing)
            ' The count goes up before the call, so it counts attempts even when Deactivate
            ' throws. The backing field is written because the property is read-only.
            _DispatchCount += 1
            Dim result As ActivationResult = client.Deactivate(number, code, fingerprint, DeactivationReason)

            ' ACTIVATION_NOT_FOUND means the slot is ALREADY free on the server — the
            ' deactivation has been achieved, not refused. The desired end-state already
            ' holds, so we clear and report success.
            If Not result.Success AndAlso _
               String.Equals(result.ErrorCode, "ACTIVATION_NOT_FOUND", StringComparison.OrdinalIgnoreCase) Then
                ' The store is cleared here and on success only, so that the local state matches
                ' the server.
                _store.Clear()
                _Deactivated = True
                ' After a release, Cancel no longer fits, so the button is relabelled. It still
                ' closes the form with Cancel.
                _btnClose.Text = "Close"
                ShowOutcome("This computer's activation had already been released." & Environment.NewLine &
                            Environment.NewLine &
                            "The licence server has no activation recorded for this computer — someone has " &
                            "already freed the slot (usually Orvane support, on request). The licence has now " &
                            "been cleared from this computer to match." & Environment.NewLine &
                            Environment.NewLine &
                            "WorkshopLedger Pro will keep running until you close it. Close and reopen the app " &
                            "to finish — it will then ask you to activate." & Environment.NewLine &
                            Environment.NewLine &
                            "Your data on this computer is untouched.")
                Return
            End If

            ' A refusal shows the server's message and code, and leaves the store, Deactivated and
            ' the counter as they are apart from this attempt.
            If Not result.Success Then
                ShowOutcome("This computer's licence was NOT released." & Environment.NewLine &
                            Environment.NewLine &
                            result.Message & Environment.NewLine &
                            Environment.NewLine &
                            "Code: " & If(String.IsNullOrEmpty(result.ErrorCode), "(none)", result.ErrorCode) & Environment.NewLine &
                            Environment.NewLine &
                            "Nothing on this computer has changed — your licence is still active here. " &
                            "Check your internet connection and try again, or contact " &
                            LicenseErrorMap.SupportEmail & ".")
                _btnDeactivate.Enabled = True
                Return
            End If

            ' The release succeeded: clearing the store and setting Deactivated together are what
            ' make frmLicenceInfo close with OK when this form closes.
            _store.Clear()
            _Deactivated = True
            _btnClose.Text = "Close"
            ShowOutcome("This computer's licence has been released." & Environment.NewLine &
                        Environment.NewLine &
                        "The slot is now free, so you can activate this licence on another computer." & Environment.NewLine &
                        Environment.NewLine &
                        "WorkshopLedger Pro will keep running until you close it. Close and reopen the app " &
                        "to finish — it will then ask you to activate." & Environment.NewLine &
                        Environment.NewLine &
                        "Your data on this computer is untouched.")

        Catch ex As Exception
            ' Leave the licence intact and make the failure honest, pointing the user
            ' at the recovery door. Never clear the store on a guess.
            ShowOutcome("This computer's licence was NOT released." & Environment.NewLine &
                        Environment.NewLine &
                        ex.Message & Environment.NewLine &
                        Environment.NewLine &
                        "Nothing on this computer has changed. Contact " & LicenseErrorMap.SupportEmail &
                        " if this continues.")
            ' Re-enabling allows a retry from the same window after an exception.
            _btnDeactivate.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Shows the outcome of the declaration IN PLACE — the same window, replacing the
    ''' confirmation text — so the user sees what happened.
    ''' </summary>
    Private Sub ShowOutcome(message As String)
        ' The form stays open, so the user reads the outcome before closing it.
        _txt.Text = message
        _txt.Select(0, 0)
    End Sub

    ' ---- test seam --------------------------------------------------
    Friend Sub TestDeactivate()
        ' Guard runs before the click, so the test goes through the real button. In refusing mode
        ' the button is Nothing.
        UiInteractable.Guard(_btnDeactivate, "frmDeactivateLicence.TestDeactivate", False)
        _btnDeactivate.PerformClick()
    End Sub

    ''' <summary>The ONE gate decision for the action — Button branch.</summary>
    Friend ReadOnly Property TestCanDeactivate As Boolean
        Get
            ' Reports False when the mode never built the button, before asking UiInteractable.
            Return _btnDeactivate IsNot Nothing AndAlso UiInteractable.Can(_btnDeactivate, False)
        End Get
    End Property

    Friend ReadOnly Property TestHasDeactivateButton As Boolean
        Get
            ' This is True only in single-PC mode, because that is the only mode in which BuildUi
            ' creates the button.
            Return _btnDeactivate IsNot Nothing
        End Get
    End Property

    Friend ReadOnly Property TestMessage As String
        Get
            ' Returns "" if the text box does not exist.
            Return If(_txt IsNot Nothing, _txt.Text, "")
        End Get
    End Property
    ' ------------------------------------------------------------------
End Class
