Imports System.IO

''' <summary>
''' In-app documentation library: pick a document and open it in the user's usual
''' PDF reader. A short message below the list tells the user what happened.
''' A launcher seam (<c>Action(Of String)</c>) lets tests capture the resolved path
''' without spawning a PDF viewer.
''' </summary>
Public Class frmDocumentation
    Inherits ThemedForm

    ''' <summary>
    ''' Optional override folder. Nothing or whitespace falls back to AppPaths.DocsFolder through
    ''' ResolvedFolder, so the folder is looked up each time a path is needed rather than fixed
    ''' here.
    ''' </summary>
    Private ReadOnly _docsFolder As String
    ''' <summary>
    ''' When set, this receives the full path instead of the shell launch. Anything it throws is
    ''' caught and reported just like a failed launch.
    ''' </summary>
    Private ReadOnly _launcher As Action(Of String)
    ''' <summary>
    ''' Read once at construction. The list rows are added from it in the same order, so a list
    ''' index is also an index into this list.
    ''' </summary>
    Private ReadOnly _entries As List(Of DocumentationLibrary.DocumentEntry)
    Private _list As ListBox
    Private _txt As TextBox
    Private _btnOpen As Button

    ''' <summary>Pass <paramref name="docsFolder"/> for an isolated folder (tests) and
    ''' <paramref name="launcher"/> to capture the resolved path instead of calling
    ''' <see cref="Process.Start"/>. Both are optional and default to the installed
    ''' documentation folder.</summary>
    Public Sub New(Optional docsFolder As String = Nothing,
                   Optional launcher As Action(Of String) = Nothing)
        _docsFolder = docsFolder
        _launcher = launcher
        ' Entries must be loaded before BuildUi, which fills the list from them.
        _entries = DocumentationLibrary.Documents()
        BuildUi()
    End Sub

    Private Sub BuildUi()
        Text = "WorkshopLedger Pro — Documentation"
        FormBorderStyle = FormBorderStyle.Sizable
        StartPosition = FormStartPosition.CenterParent
        MinimizeBox = False : MaximizeBox = False
        ClientSize = New Size(560, 420)
        MinimumSize = New Size(460, 340)
        Font = UiTheme.BaseFont

        Dim body As New Panel() With {.Dock = DockStyle.Fill, .Padding = New Padding(14, 12, 14, 8)}
        _txt = New TextBox() With {.Dock = DockStyle.Bottom, .Height = 120,
            .Multiline = True, .[ReadOnly] = True, .ScrollBars = ScrollBars.Vertical, .WordWrap = True,
            .BackColor = Color.White}
        ' Turning IntegralHeight off lets the list fill its docked space exactly instead of
        ' shrinking to whole rows.
        _list = New ListBox() With {.Dock = DockStyle.Fill, .Font = UiTheme.BaseFont,
            .IntegralHeight = False}
        For Each entry In _entries
            _list.Items.Add(entry.Title)
        Next
        ' Preselecting the first title lets Enter or Open work at once. With no documents the
        ' index stays -1 and OpenSelected reports that nothing is selected.
        If _list.Items.Count > 0 Then
            _list.SelectedIndex = 0
        End If
        ' Double-clicking a title opens it, just like the button.
        AddHandler _list.DoubleClick, Sub(s, ev) OpenSelected()
        ' Add order matters for docking because the control added last docks first. The text box
        ' therefore claims the bottom 120 px and the list fills the rest; in reverse order the
        ' filled list would lie under the text box.
        body.Controls.Add(_list)
        body.Controls.Add(_txt)
        Controls.Add(body)

        Dim buttons As New FlowLayoutPanel() With {.Dock = DockStyle.Bottom, .Height = 56,
            .Padding = New Padding(8), .FlowDirection = FlowDirection.RightToLeft, .WrapContents = False}
        Dim btnClose As New Button() With {.Text = "Close", .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink, .Padding = New Padding(12, 4, 12, 4),
            .DialogResult = DialogResult.OK}
        buttons.Controls.Add(btnClose)
        _btnOpen = New Button() With {.Text = "Open document", .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink, .Padding = New Padding(12, 4, 12, 4)}
        AddHandler _btnOpen.Click, Sub(s, ev) OpenSelected()
        buttons.Controls.Add(_btnOpen)
        ' The body panel was added before the button strip, so the strip docks first along the
        ' bottom and the body fills what remains above it.
        Controls.Add(buttons)

        ' Enter triggers Open document, and Esc clicks Close, whose DialogResult ends the dialog.
        AcceptButton = _btnOpen
        CancelButton = btnClose
    End Sub

    Private Sub frmDocumentation_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        _txt.Text = "Select a document and choose Open document (or double-click it). It opens in your " &
                    "usual PDF reader." & Environment.NewLine & Environment.NewLine &
                    "Installed location: " & ResolvedFolder()
        _txt.Select(0, 0)
    End Sub

    ''' <summary>
    ''' Example: an override of "   " counts as no override, so the installed folder is used.
    ''' </summary>
    Private Function ResolvedFolder() As String
        If Not String.IsNullOrWhiteSpace(_docsFolder) Then Return _docsFolder
        Return AppPaths.DocsFolder
    End Function

#Region "Open"

    Private Sub OpenSelected()
        Dim i = _list.SelectedIndex
        ' This catches both no selection (-1) and an empty list, and the upper bound keeps
        ' _entries(i) in range.
        If i < 0 OrElse i >= _entries.Count Then
            ShowMessage("Select a document first.")
            Return
        End If
        Dim entry = _entries(i)
        Dim path = DocumentationLibrary.PathFor(entry, ResolvedFolder())
        ' Checking before launching gives a missing file its own message with the expected path,
        ' instead of a shell error.
        If Not System.IO.File.Exists(path) Then
            ShowMessage(entry.Title & " is not installed on this computer." & Environment.NewLine &
                        Environment.NewLine & "Expected file:" & Environment.NewLine & path &
                        Environment.NewLine & Environment.NewLine &
                        "The documentation is installed alongside WorkshopLedger Pro. " &
                        "If this file is missing, reinstall the application or ask Lumenfield support for a " &
                        "copy — nothing else about the program is affected.")
            Return
        End If
        Try
            If _launcher IsNot Nothing Then
                _launcher(path)
            Else
                ' UseShellExecute hands the file to Windows, which opens it with the program
                ' associated with its file type, such as the usual PDF reader.
                Process.Start(New ProcessStartInfo(path) With {.UseShellExecute = True})
            End If
            ' This is reached only when the launcher or Process.Start returned without throwing.
            ShowMessage("Opening " & entry.Title & " in your PDF reader…" & Environment.NewLine &
                        Environment.NewLine & path)
        Catch ex As Exception
            ' Any launch failure ends up here, such as no program being associated with the file
            ' type. The message keeps the path so the user can open the file by hand.
            ShowMessage("Could not open " & entry.Title & " automatically." & Environment.NewLine &
                        Environment.NewLine & ex.Message & Environment.NewLine & Environment.NewLine &
                        "The file is here — you can open it yourself:" & Environment.NewLine & path)
        End Try
    End Sub

    ''' <summary>
    ''' Each outcome replaces the whole text. Resetting the selection to the start keeps the first
    ''' line in view with nothing highlighted.
    ''' </summary>
    Private Sub ShowMessage(text As String)
        _txt.Text = text
        _txt.Select(0, 0)
    End Sub

#End Region

#Region "Testing seams"

    ''' <summary>The document titles shown in the list, in order (tests).</summary>
    Friend ReadOnly Property TestDocumentTitles As List(Of String)
        Get
            ' Reads back the list's own rows rather than _entries, so a test sees exactly the
            ' titles the user sees.
            Dim titles As New List(Of String)
            For Each item In _list.Items
                titles.Add(Convert.ToString(item))
            Next
            Return titles
        End Get
    End Property

    ''' <summary>Selects row <paramref name="index"/> and triggers Open (tests).</summary>
    Friend Sub TestOpen(index As Integer)
        UiInteractable.Guard(_list, "frmDocumentation.TestOpen", False)
        UiInteractable.Guard(_btnOpen, "frmDocumentation.TestOpen", False)
        ' Index -1 clears the selection and yields "Select a document first.". The ListBox rejects
        ' values below -1 or past the last row with an exception.
        _list.SelectedIndex = index
        ' Goes through the button's Click handler, the same route a user click takes.
        _btnOpen.PerformClick()
    End Sub

    ''' <summary>The current message text (tests).</summary>
    Friend ReadOnly Property TestMessage As String
        Get
            ' Returns an empty string if _txt is Nothing.
            Return If(_txt Is Nothing, "", _txt.Text)
        End Get
    End Property

#End Region

End Class
