''' <summary>
''' Add or edit one job segment: its operation title, category, assigned technician,
''' description and notes. On Save the new/updated segment id is left in
''' <see cref="SavedSegmentId"/>.
''' </summary>
Public Class frmJobSegmentEdit

    Private ReadOnly _provider As IDbProvider
    Private ReadOnly _jobCardId As Long
    ''' <summary>
    ''' 0 means a new segment: it selects the "Add segment" title, and OnSave calls AddSegment
    ''' instead of UpdateDetails and Reassign.
    ''' </summary>
    Private ReadOnly _segmentId As Long
    Private ReadOnly _actorUserId As Long?
    Private ReadOnly _actorName As String

    Private ReadOnly _segSvc As JobSegmentService
    ''' <summary>
    ''' Stays 0 until a save succeeds; after that it holds the id AddSegment returned, or the
    ''' edited segment's own id.
    ''' </summary>
    Public Property SavedSegmentId As Long

    ''' <summary>
    ''' jobCardId is used only when adding; an edit identifies the segment by jobSegmentId
    ''' alone.
    ''' </summary>
    Public Sub New(provider As IDbProvider, jobCardId As Long, jobSegmentId As Long,
                   actorUserId As Long?, actorName As String)
        _provider = provider
        _jobCardId = jobCardId
        _segmentId = jobSegmentId
        _actorUserId = actorUserId
        _actorName = actorName
        _segSvc = New JobSegmentService(provider)
        BuildUi()
    End Sub

    Private Sub BuildUi()
        Text = If(_segmentId = 0, "Add segment", "Edit segment")
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MaximizeBox = False : MinimizeBox = False
        ClientSize = New Size(460, 360)
        Font = UiTheme.BaseFont

        Lbl("Title (operation)", 18) : _txtTitle = New TextBox() With {.Location = New Point(150, 16), .Width = 292}
        ' DropDown style lets the user type a category that is not among the active names
        ' offered.
        Lbl("Category", 54) : _cboCategory = New ComboBox() With {.Location = New Point(150, 52), .Width = 292, .DropDownStyle = ComboBoxStyle.DropDown}
        ' Only active category names are listed, so loading a segment whose category is not
        ' among them leaves that category as typed text rather than a selected entry.
        _cboCategory.Items.AddRange(New JobCategoryService(_provider).ActiveNames().ToArray())
        ' DropDownList limits the choice to the TechItem entries added in the Load handler.
        Lbl("Technician", 90) : _cboTechnician = New ComboBox() With {.Location = New Point(150, 88), .Width = 292, .DropDownStyle = ComboBoxStyle.DropDownList}
        Lbl("Description", 126) : _txtDescription = New TextBox() With {.Location = New Point(150, 124), .Size = New Size(292, 60), .Multiline = True}
        Lbl("Notes", 194) : _txtNotes = New TextBox() With {.Location = New Point(150, 192), .Size = New Size(292, 60), .Multiline = True}
        Controls.AddRange(New Control() {_txtTitle, _cboCategory, _cboTechnician, _txtDescription, _txtNotes})

        _lblError = New Label() With {.Location = New Point(20, 264), .Size = New Size(420, 40), .ForeColor = Color.Firebrick}
        Dim btnSave = New Button() With {.Text = "Save", .Location = New Point(256, 314), .Size = New Size(84, 32)}
        AddHandler btnSave.Click, AddressOf OnSave
        Dim btnCancel = New Button() With {.Text = "Cancel", .Location = New Point(348, 314), .Size = New Size(94, 32), .DialogResult = DialogResult.Cancel}
        Controls.AddRange(New Control() {_lblError, btnSave, btnCancel})
        CancelButton = btnCancel : AcceptButton = btnSave
    End Sub

    ''' <summary>
    ''' Places the caption 2 pixels below the given top while the matching input sits 2 pixels
    ''' above it, so for the title row these are 20 and 16.
    ''' </summary>
    Private Sub Lbl(caption As String, top As Integer)
        Controls.Add(New Label() With {.Text = caption, .Location = New Point(20, top + 2), .AutoSize = True})
    End Sub

    Private Sub frmJobSegmentEdit_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The entry with Id 0 stands for no technician; SelectedTechId and SelectedTechName
        ' turn it into Nothing.
        _cboTechnician.Items.Add(New TechItem(0, "(unassigned)"))
        For Each t As Technician In (New TechnicianRepository(_provider)).ListActive()
            _cboTechnician.Items.Add(New TechItem(t.TechnicianId, t.FullName))
        Next
        ' Index 0 is selected first, so on an edit whose technician is not in the active list
        ' SelectTechnician finds no match and "(unassigned)" stays selected.
        _cboTechnician.SelectedIndex = 0

        If _segmentId <> 0 Then
            ' If the segment id does not load, all fields stay blank and the technician stays
            ' unassigned.
            Dim seg = (New JobSegmentRepository(_provider)).GetById(_segmentId)
            If seg IsNot Nothing Then
                _txtTitle.Text = seg.Title
                _cboCategory.Text = seg.JobCategory
                _txtDescription.Text = seg.Description
                _txtNotes.Text = seg.Notes
                SelectTechnician(seg.AssignedTechnicianId)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Nothing matches the Id 0 entry and a value matches the entry with the same Id; the first
    ''' match wins, and no match leaves the current selection unchanged.
    ''' </summary>
    Private Sub SelectTechnician(technicianId As Long?)
        For i = 0 To _cboTechnician.Items.Count - 1
            Dim it = TryCast(_cboTechnician.Items(i), TechItem)
            If it Is Nothing Then Continue For
            If (Not technicianId.HasValue AndAlso it.Id = 0) OrElse (technicianId.HasValue AndAlso it.Id = technicianId.Value) Then
                _cboTechnician.SelectedIndex = i : Return
            End If
        Next
    End Sub

    Private Function SelectedTechId() As Long?
        Dim it = TryCast(_cboTechnician.SelectedItem, TechItem)
        ' The CType makes If yield a Long?; without it the result would be a Long, and Nothing
        ' would become 0.
        Return If(it Is Nothing OrElse it.Id = 0, CType(Nothing, Long?), it.Id)
    End Function

    Private Function SelectedTechName() As String
        Dim it = TryCast(_cboTechnician.SelectedItem, TechItem)
        ' Returns the display name from TechItem.ToString, so the service receives the name
        ' along with the id.
        Return If(it Is Nothing OrElse it.Id = 0, CType(Nothing, String), it.ToString())
    End Function

    ''' <summary>
    ''' Validation runs before any service call; a blank or whitespace-only title stops here
    ''' with a message and the dialog stays open.
    ''' </summary>
    Private Sub OnSave(sender As Object, e As EventArgs)
        _lblError.Text = ""
        If _txtTitle.Text.Trim().Length = 0 Then _lblError.Text = "Enter the operation title." : Return
        Try
            If _segmentId = 0 Then
                ' Adding passes the technician in the same call and takes the new id from the
                ' service's return value.
                Dim newId = _segSvc.AddSegment(_jobCardId, _txtTitle.Text.Trim(), _cboCategory.Text.Trim(),
                    SelectedTechId(), SelectedTechName(), _txtDescription.Text.Trim(), _actorUserId, _actorName)
                If _txtNotes.Text.Trim().Length > 0 Then
                    _segSvc.UpdateDetails(newId, _txtTitle.Text.Trim(), _cboCategory.Text.Trim(),
                        _txtDescription.Text.Trim(), _txtNotes.Text.Trim(), _actorUserId, _actorName)
                End If
                SavedSegmentId = newId
            Else
                ' Editing makes two service calls, details first and then the technician; an
                ' exception from either shows in the error label, keeps the dialog open and
                ' leaves SavedSegmentId unchanged.
                _segSvc.UpdateDetails(_segmentId, _txtTitle.Text.Trim(), _cboCategory.Text.Trim(),
                    _txtDescription.Text.Trim(), _txtNotes.Text.Trim(), _actorUserId, _actorName)
                _segSvc.Reassign(_segmentId, SelectedTechId(), SelectedTechName(), _actorUserId, _actorName)
                SavedSegmentId = _segmentId
            End If
            ' The caller's ShowDialog returns the DialogResult set here, so OK is reported
            ' only after a successful save.
            DialogResult = DialogResult.OK : Close()
        Catch ex As Exception
            _lblError.Text = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Combo item pairing a technician id with its display name; ToString supplies the text the
    ''' combo shows.
    ''' </summary>
    Private NotInheritable Class TechItem
        Public ReadOnly Id As Long
        Private ReadOnly _name As String

        Public Sub New(techId As Long, name As String)
            Id = techId : _name = name
        End Sub

        Public Overrides Function ToString() As String
            Return _name
        End Function
    End Class

#Region "Test hooks"

    Friend Sub TestInit()
        frmJobSegmentEdit_Load(Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' These write-only setters fill the inputs directly, as a user typing into them would.
    ''' </summary>
    Friend WriteOnly Property TestTitle As String
        Set(value As String)
            _txtTitle.Text = value
        End Set
    End Property

    Friend WriteOnly Property TestCategory As String
        Set(value As String)
            _cboCategory.Text = value
        End Set
    End Property

    ''' <summary>
    ''' Takes a plain Long, so tests can pick a technician but cannot pass Nothing; passing 0
    ''' selects "(unassigned)" through the Id match.
    ''' </summary>
    Friend Sub TestSetTechnician(technicianId As Long)
        SelectTechnician(technicianId)
    End Sub

    Friend WriteOnly Property TestDescription As String
        Set(value As String)
            _txtDescription.Text = value
        End Set
    End Property

    Friend ReadOnly Property TestError As String
        Get
            Return _lblError.Text
        End Get
    End Property

    ''' <summary>
    ''' Returns 0 if no save on this form has succeeded, because SavedSegmentId is only set on
    ''' success.
    ''' </summary>
    Friend Function TestSave() As Long
        OnSave(Nothing, EventArgs.Empty)
        Return SavedSegmentId
    End Function

    ''' <summary>The category names currently offered by the dropdown.</summary>
    Friend ReadOnly Property TestCategoryNames As List(Of String)
        Get
            ' Lists the dropdown items as text, in the order they were added.
            Dim items As New List(Of String)()
            For Each it As Object In _cboCategory.Items
                items.Add(Convert.ToString(it))
            Next
            Return items
        End Get
    End Property

#End Region

End Class
