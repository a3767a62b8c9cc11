Imports System.Text
Imports Syrara.Licensing

''' <summary>
''' Tells the user what "replace licence" will do before they do it, and — for a
''' networked (SQL Server) install — tells them the only way to do it.
''' 
''' <para>In single-PC mode this form sets the expectation and asks for confirmation.</para>
''' 
''' <para>In networked mode every workstation shares one licence held in the database,
''' so the licence is replaced on the licensing server through support, not from here.</para>
''' </summary>
Public Class frmReplaceLicence
    Inherits ThemedForm

    ''' <summary>
    ''' ReplaceMode drives the whole form: the title, the Close or Cancel caption, whether a Replace
    ''' button exists, and which message is rendered on load.
    ''' </summary>
    Public Enum ReplaceMode
        ConfirmSinglePc
        RefuseNetworked
    End Enum

    ''' <summary>
    ''' _context may be Nothing; IncumbentNumber then shows "(not set)" instead of failing.
    ''' </summary>
    Private ReadOnly _context As Syrara.Licensing.LicenseContext
    Private ReadOnly _mode As ReplaceMode

    Private _txt As TextBox
    Private _btnContinue As Button
    ''' <summary>
    ''' _Confirmed starts False and becomes True only in OnContinueClick, so a caller reading
    ''' Confirmed after the dialog closes by Cancel, Close, Esc or the window's X sees False.
    ''' </summary>
    Private _Confirmed As Boolean
    Public ReadOnly Property Confirmed As Boolean
        Get
            Return _Confirmed
        End Get
    End Property

    Public Sub New(context As Syrara.Licensing.LicenseContext, mode As ReplaceMode)
        _context = context
        _mode = mode
        ' All controls are created in the constructor, so _txt already exists when Load fills it
        ' and when the Friend members read it.
        BuildUi()
    End Sub

    Private Sub BuildUi()
        Text = If(_mode = ReplaceMode.RefuseNetworked, _
                  "WorkshopLedger Pro — Networked licence", _
                  "WorkshopLedger Pro — Replace this licence")
        FormBorderStyle = FormBorderStyle.Sizable
        StartPosition = FormStartPosition.CenterParent
        MinimizeBox = False
        MaximizeBox = False
        ClientSize = New Size(600, 420)
        MinimumSize = New Size(500, 360)
        Font = UiTheme.BaseFont

        ' A read-only multiline TextBox is used instead of a Label so a long message can be
        ' scrolled and selected.
        _txt = New TextBox() With {
            .Dock = DockStyle.Fill,
            .Multiline = True,
            .ReadOnly = True,
            .ScrollBars = ScrollBars.Vertical,
            .WordWrap = True,
            .BackColor = Color.White
        }
        ' The Fill-docked text is added before the Bottom-docked button row; WinForms docks in
        ' reverse order of the collection, so the row takes its 56 pixels first and the text fills
        ' what is left.
        Me.Controls.Add(_txt)

        ' RightToLeft flow puts the first-added button at the far right, so the row reads Copy,
        ' Replace licence…, then Close or Cancel from left to right.
        Dim buttonRow As New FlowLayoutPanel() With {
            .Dock = DockStyle.Bottom, .Height = 56, .Padding = New Padding(8), _
            .FlowDirection = FlowDirection.RightToLeft, .WrapContents = False}

        ' DialogResult.Cancel closes the modal dialog with Cancel without any handler, and
        ' CancelButton below also maps Esc to this button.
        Dim btnClose As New Button() With {.Text = If(_mode = ReplaceMode.RefuseNetworked, "Close", "Cancel"), .AutoSize = True, _
            .AutoSizeMode = AutoSizeMode.GrowAndShrink, .Padding = New Padding(12, 4, 12, 4), _
            .DialogResult = DialogResult.Cancel}
        buttonRow.Controls.Add(btnClose)

        ' Only single-PC mode gets a Replace button; in networked mode _btnContinue stays Nothing
        ' and nothing can set Confirmed.
        If _mode = ReplaceMode.ConfirmSinglePc Then
            _btnContinue = New Button() With {.Text = "Replace licence…", .AutoSize = True, _
                .AutoSizeMode = AutoSizeMode.GrowAndShrink, .Padding = New Padding(12, 4, 12, 4)}
            AddHandler _btnContinue.Click, AddressOf OnContinueClick
            buttonRow.Controls.Add(_btnContinue)
        End If

        Dim btnCopy As New Button() With {.Text = "Copy", .AutoSize = True, _
            .AutoSizeMode = AutoSizeMode.GrowAndShrink, .Padding = New Padding(12, 4, 12, 4)}
        ' Copy puts the whole rendered message on the clipboard, including the licence number the
        ' text asks the user to quote.
        AddHandler btnCopy.Click, Sub(s As Object, e As EventArgs) Clipboard.SetText(_txt.Text)
        buttonRow.Controls.Add(btnCopy)

        Me.Controls.Add(buttonRow)
        Me.CancelButton = btnClose
    End Sub

    Private Sub frmReplaceLicence_Load(sender As Object, e As EventArgs) _
            Handles MyBase.Load
        ' The text is rendered on Load, not in BuildUi; both renderers read the licence number
        ' from _context at that moment.
        _txt.Text = If(_mode = ReplaceMode.RefuseNetworked, _
                       RenderNetworkedRefusal(), _
                       RenderConfirmation())
        ' Select(0, 0) clears any selection of the whole text and leaves the caret at the top.
        _txt.Select(0, 0)
    End Sub

    Private Sub OnContinueClick(sender As Object, e As EventArgs)
        ' The mode check repeats the rule that only single-PC mode can confirm; setting
        ' DialogResult to OK is what makes ShowDialog return OK to the caller.
        If _mode = ReplaceMode.ConfirmSinglePc Then
            _Confirmed = True
            DialogResult = DialogResult.OK
            Close()
        End If
    End Sub

    ''' <summary>
    ''' The text lists the steps in the order the replacement runs them; this form performs none of
    ''' them.
    ''' </summary>
    Private Function RenderConfirmation() As String
        Dim sb As New StringBuilder()
        sb.AppendLine("Replace the licence on this computer?")
        sb.AppendLine()
        sb.AppendLine("Licence on this computer now:  " & IncumbentNumber())
        sb.AppendLine()
        sb.AppendLine("What will happen, in this order:")
        sb.AppendLine("  1. You enter or import your NEW licence, and it is checked here before anything else")
        sb.AppendLine("     changes. If that check fails, nothing is touched — this licence keeps working.")
        sb.AppendLine("  2. The new licence becomes this computer's licence.")
        sb.AppendLine("  3. The licence above is then released, freeing its slot so it can be used on another")
        sb.AppendLine("     computer.")
        sb.AppendLine()
        sb.AppendLine("Your data is NOT touched. Jobs, invoices, payments and backups stay exactly as they are.")
        sb.AppendLine()
        sb.AppendLine("Steps 2 and 3 need an internet connection. If the new licence activates but the old one")
        sb.AppendLine("cannot be released, WorkshopLedger Pro will tell you so and give you the number to quote")
        sb.AppendLine("to support — you will not be left guessing.")
        sb.AppendLine()
        sb.AppendLine("The new licence takes effect when you next open WorkshopLedger Pro.")
        sb.AppendLine()
        sb.AppendLine("Support: " & LicenseErrorMap.SupportEmail)
        Return sb.ToString()
    End Function

    Private Function RenderNetworkedRefusal() As String
        Dim sb As New StringBuilder()
        sb.AppendLine("This is a networked licence — replace it from the server, not from this PC.")
        sb.AppendLine()
        sb.AppendLine("Licence on this database:  " & IncumbentNumber())
        sb.AppendLine()
        sb.AppendLine("This installation runs on SQL Server, where every workstation shares ONE licence held in")
        sb.AppendLine("the shared database. That licence's activations belong to all of those computers, and this")
        sb.AppendLine("one cannot release slots it does not hold — so replacing the licence from here would")
        sb.AppendLine("unlicense the whole workshop while freeing only this machine.")
        sb.AppendLine()
        sb.AppendLine("To move the workshop to a new licence:")
        sb.AppendLine("  1. Email Larkmoor support at " & LicenseErrorMap.SupportEmail & ", quoting BOTH licence")
        sb.AppendLine("     numbers — the one above and the new one you have bought.")
        sb.AppendLine("  2. Support releases the old licence on the licensing server.")
        sb.AppendLine("  3. Activate the new licence, and the workstations pick it up.")
        sb.AppendLine()
        sb.AppendLine("Nothing has been changed by opening this window. Your current licence still works, and")
        sb.AppendLine("your data on this computer is untouched.")
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Both renderers use this, and a missing context and an empty number both give "(not set)".
    ''' </summary>
    Private Function IncumbentNumber() As String
        If _context Is Nothing OrElse String.IsNullOrEmpty(_context.LicenceNumber) Then
            Return "(not set)"
        End If
        Return _context.LicenceNumber
    End Function

    ''' <summary>Test-only access to the rendered message and the Continue button.
    ''' The button is Nothing in networked-refusal mode.</summary>
    Friend ReadOnly Property TestMessage As String
        Get
            ' Returns "" when _txt is Nothing; the rendered message is present only once Load has
            ' run.
            Return If(_txt Is Nothing, "", _txt.Text)
        End Get
    End Property

    Friend ReadOnly Property TestHasContinueButton As Boolean
        Get
            ' True only in ConfirmSinglePc mode, because only that mode creates the button.
            Return _btnContinue IsNot Nothing
        End Get
    End Property

    Friend Sub TestConfirm()
        ' After Guard is given the button and a caller name, PerformClick raises Click and so runs
        ' OnContinueClick as a user's click would.
        WorkshopLedgerPro.UiInteractable.Guard(_btnContinue, "frmReplaceLicence.TestConfirm", False)
        _btnContinue.PerformClick()
    End Sub

End Class
