Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Diagnostics
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Windows.Forms
Imports Syrara.Messaging
Imports WorkshopLedgerPro.Licensing

Partial Public Class frmJobCardEdit
    Inherits ThemedForm

    Private ReadOnly _provider As IDbProvider
    Private ReadOnly _user As AppUser
    Private ReadOnly _guard As AccessGuard
    Private ReadOnly _svc As JobCardService
    Private ReadOnly _jobs As JobCardRepository
    Private ReadOnly _techs As TechnicianRepository
    Private ReadOnly _photos As PhotoService
    ''' <summary>
    ''' _customerId and _vehicleId are read only when OnPrimary creates a new job. Both default to
    ''' zero, so when the form is opened for an existing job the stored job's own values are used
    ''' instead, as in OnInvoiceJob.
    ''' </summary>
    Private ReadOnly _customerId As Long
    Private ReadOnly _vehicleId As Long
    ''' <summary>
    ''' Zero means the job has not been created yet, and every action checks for that. OnPrimary
    ''' replaces it with the id returned by CreateJob, which switches the form into edit mode.
    ''' </summary>
    Private _jobCardId As Long
    ''' <summary>
    ''' The last snapshot read by LoadExisting; it stays Nothing until a job has loaded. Photo
    ''' uploads take its JobCardNumber.
    ''' </summary>
    Private _job As JobCard
    Private ReadOnly _segSvc As JobSegmentService
    Private ReadOnly _segRepo As JobSegmentRepository
    ' Thumbnails handed to _photoImages, kept so they can be disposed on the next rebuild.
    Private ReadOnly _thumbs As New List(Of Image)()

    ''' <summary>
    ''' Passing jobCardId 0 opens the form in create mode. A Nothing guard makes Allowed grant every
    ''' key and lets SegmentGuardBlocks skip its permission test. Only the controls are built here;
    ''' data loads in the Load handler.
    ''' </summary>
    Public Sub New(provider As IDbProvider, currentUser As AppUser,
                    Optional jobCardId As Long = 0, Optional customerId As Long = 0,
                    Optional vehicleId As Long = 0, Optional guard As AccessGuard = Nothing)
        _provider = provider
        _user = currentUser
        _guard = guard
        _svc = New JobCardService(provider)
        _jobs = New JobCardRepository(provider)
        _techs = New TechnicianRepository(provider)
        _photos = New PhotoService(provider)
        _segSvc = New JobSegmentService(provider)
        _segRepo = New JobSegmentRepository(provider)
        _jobCardId = jobCardId
        _customerId = customerId
        _vehicleId = vehicleId
        ' The UI is built in the constructor so every control exists before Load fires and before
        ' any Friend property reads it.
        BuildUi()
    End Sub

    ''' <summary>
    ''' Controls are placed at absolute coordinates inside a 748 by 748 client area. The Estimate,
    ''' Parts, Expense, Invoice and Print buttons start disabled; only LoadExisting turns them on,
    ''' so nothing but saving is reachable for a new job.
    ''' </summary>
    Private Sub BuildUi()
        Me.Text = "Job card"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New System.Drawing.Size(748, 748)
        Me.Font = UiTheme.BaseFont

        _lblHeader = New Label() With {.Location = New Point(16, 12), .Size = New Size(284, 28), .Font = New Font("Segoe UI", 13, FontStyle.Bold)}
        Me.Controls.Add(_lblHeader)

        _btnEstimate = New Button() With {.Text = "Estimate", .Location = New Point(306, 10), .Size = New Size(96, 30), .Enabled = False}
        AddHandler _btnEstimate.Click, AddressOf OnEstimate
        _btnParts = New Button() With {.Text = "Parts", .Location = New Point(406, 10), .Size = New Size(84, 30), .Enabled = False}
        AddHandler _btnParts.Click, AddressOf OnParts
        _btnExpense = New Button() With {.Text = "Expense", .Location = New Point(494, 10), .Size = New Size(124, 30), .Enabled = False}
        AddHandler _btnExpense.Click, AddressOf OnExpense
        _btnInvoice = New Button() With {.Text = "Invoice job", .Location = New Point(622, 10), .Size = New Size(110, 30), .Enabled = False}
        AddHandler _btnInvoice.Click, AddressOf OnInvoiceJob
        Me.Controls.AddRange(New Control() {_btnEstimate, _btnParts, _btnExpense, _btnInvoice})

        Me.Controls.Add(New Label() With {.Text = "Complaint", .Location = New Point(16, 52), .Size = New Size(110, 22)})
        _txtComplaint = New TextBox() With {.Location = New Point(130, 50), .Size = New Size(494, 48), .Multiline = True}
        Me.Controls.Add(_txtComplaint)

        ' Combo puts a labelled row at the given y. Its DropDown style lets the user type a value
        ' that is not in the list, and OnPrimary turns a blank priority into "Normal".
        _cboPriority = Combo("Priority", 106, JobCardService.Priorities)
        _cboPriority.Text = "Normal"
        ' The category list is read once, from active categories, when the form is built. A stored
        ' category that is missing from the list still shows, because LoadExisting sets Text
        ' rather than SelectedItem.
        _cboCategory = Combo("Category", 142, New JobCategoryService(_provider).ActiveNames().ToArray())

        Me.Controls.Add(New Label() With {.Text = "Odometer", .Location = New Point(16, 180), .Size = New Size(110, 22)})
        _txtOdometer = New TextBox() With {.Location = New Point(130, 178), .Size = New Size(150, 24)}
        Me.Controls.Add(_txtOdometer)

        _cboFuel = Combo("Fuel level", 214, New String() {"Empty", "Quarter", "Half", "Three-quarter", "Full"})

        Me.Controls.Add(New Label() With {.Text = "Technician", .Location = New Point(16, 252), .Size = New Size(110, 22)})
        ' DropDownList limits the choice to TechItem entries, which LoadTechnicians adds during
        ' Load.
        _cboTechnician = New ComboBox() With {.Location = New Point(130, 250), .Size = New Size(300, 24), .DropDownStyle = ComboBoxStyle.DropDownList}
        Me.Controls.Add(_cboTechnician)

        Me.Controls.Add(New Label() With {.Text = "Diagnosis", .Location = New Point(16, 288), .Size = New Size(110, 22)})
        _txtDiagnosis = New TextBox() With {.Location = New Point(130, 286), .Size = New Size(494, 60), .Multiline = True}
        Me.Controls.Add(_txtDiagnosis)

        Me.Controls.Add(New Label() With {.Text = "Status actions", .Location = New Point(16, 356), .Size = New Size(140, 22), .Font = New Font("Segoe UI", 10, FontStyle.Bold)})
        ' BuildStatusButtons rebuilds this panel on every LoadExisting. With 180-pixel buttons
        ' plus an 8-pixel right margin, three fit per row (564 of 608 pixels) before the panel
        ' wraps.
        _flowStatus = New FlowLayoutPanel() With {.Location = New Point(16, 380), .Size = New Size(608, 44), .WrapContents = True}
        Me.Controls.Add(_flowStatus)

        ' Segments grid
        Me.Controls.Add(New Label() With {.Text = "Segments", .Location = New Point(16, 432), .AutoSize = True,
                                          .Font = New Font("Segoe UI", 10, FontStyle.Bold)})
        ' The grid is read-only with single full-row selection, so CurrentRow always names one
        ' segment for Edit, Complete, Cancel and Reassign.
        _gridSegments = New DataGridView() With {.Location = New Point(16, 456), .Size = New Size(628, 104),
                                                 .ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False,
                                                 .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False,
                                                 .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        ' Only cells in the column named "Status", which RefreshSegments's DataTable creates, get
        ' colour and bold. The ColumnIndex check skips header cells, whose index is -1.
        AddHandler _gridSegments.CellFormatting, Sub(s, e)
                                                     If e.ColumnIndex >= 0 AndAlso _gridSegments.Columns(e.ColumnIndex).Name = "Status" AndAlso e.Value IsNot Nothing Then
                                                         e.CellStyle.ForeColor = SegmentColour(Convert.ToString(e.Value))
                                                         e.CellStyle.Font = UiTheme.BoldFont
                                                     End If
                                                 End Sub
        Me.Controls.Add(_gridSegments)

        ' Add and Edit are not kept in fields because nothing changes them after they are built;
        ' the other three segment buttons are fields.
        Dim btnSegAdd As New Button() With {.Text = "Add segment", .Location = New Point(16, 566), .Size = New Size(118, 30)}
        Dim btnSegEdit As New Button() With {.Text = "Edit", .Location = New Point(140, 566), .Size = New Size(70, 30)}
        _btnSegComplete = New Button() With {.Text = "Complete", .Location = New Point(216, 566), .Size = New Size(100, 30)}
        _btnSegCancel = New Button() With {.Text = "Cancel seg.", .Location = New Point(322, 566), .Size = New Size(110, 30)}
        _btnSegReassign = New Button() With {.Text = "Reassign", .Location = New Point(438, 566), .Size = New Size(100, 30)}
        AddHandler btnSegAdd.Click, AddressOf OnSegAdd
        AddHandler btnSegEdit.Click, AddressOf OnSegEdit
        AddHandler _btnSegComplete.Click, AddressOf OnSegComplete
        AddHandler _btnSegCancel.Click, AddressOf OnSegCancel
        AddHandler _btnSegReassign.Click, AddressOf OnSegReassign
        Me.Controls.AddRange(New Control() {btnSegAdd, btnSegEdit, _btnSegComplete, _btnSegCancel, _btnSegReassign})

        Me.Controls.Add(New Label() With {.Text = "Photos", .Location = New Point(16, 610), .Size = New Size(110, 22),
                                          .Font = New Font("Segoe UI", 10, FontStyle.Bold)})
        ' This ImageSize sets the tile that MakeThumbnail and PlaceholderTile draw to: 72 by 72
        ' pixels at 32-bit depth.
        _photoImages = New ImageList() With {.ImageSize = New Size(72, 72), .ColorDepth = ColorDepth.Depth32Bit}
        _lvPhotos = New ListView() With {.Location = New Point(130, 610), .Size = New Size(380, 74),
                                         .View = View.LargeIcon, .LargeImageList = _photoImages, .MultiSelect = False}
        Me.Controls.Add(_lvPhotos)
        Dim btnAddPhoto As New Button() With {.Text = "Add photo", .Location = New Point(520, 610), .Size = New Size(104, 30)}
        AddHandler btnAddPhoto.Click, AddressOf OnAddPhoto
        Me.Controls.Add(btnAddPhoto)

        ' Every handler reports failures in this one label, and most clear it first so an old
        ' message does not linger.
        _lblError = New Label() With {.Location = New Point(16, 698), .Size = New Size(300, 40), .ForeColor = Color.Firebrick}
        _btnPrint = New Button() With {.Text = "Print job card", .Location = New Point(320, 700), .Size = New Size(114, 32), .Enabled = False}
        AddHandler _btnPrint.Click, AddressOf OnPrintClick
        ' Its caption is set later: "Create job" in the Load handler for a new job, or "Save
        ' details" in LoadExisting.
        _btnPrimary = New Button() With {.Location = New Point(440, 700), .Size = New Size(100, 32)}
        AddHandler _btnPrimary.Click, AddressOf OnPrimary
        ' DialogResult.OK closes a modal form as soon as Close is clicked. The button saves
        ' nothing itself, so any edit not already sent through OnPrimary is dropped.
        Dim btnClose As New Button() With {.Text = "Close", .Location = New Point(546, 700), .Size = New Size(78, 32), .DialogResult = DialogResult.OK}
        Me.Controls.AddRange(New Control() {_lblError, _btnPrint, _btnPrimary, btnClose})
    End Sub

    ' Green completed / red cancelled / amber in progress / grey otherwise.
    Private Shared Function SegmentColour(status As String) As Color
        ' Matching is exact and case-sensitive, and "InProgress" has no space. Any other value,
        ' such as an unknown status, falls through to grey.
        Select Case status
            Case "Completed" : Return Color.ForestGreen
            Case "Cancelled" : Return Color.Firebrick
            Case "InProgress" : Return Color.DarkOrange
            Case Else : Return Color.DimGray
        End Select
    End Function

    ' labelled combo-box row: returns the combo
    Private Function Combo(labelText As String, y As Integer, items As String()) As ComboBox
        ' y is the combo's top and the label sits 2 pixels lower. For example, Combo("Priority",
        ' 106, ...) puts the label at 108 and the combo at 106.
        Me.Controls.Add(New Label() With {.Text = labelText, .Location = New Point(16, y + 2), .Size = New Size(110, 22)})
        Dim cb As New ComboBox() With {.Location = New Point(130, y), .Size = New Size(220, 24), .DropDownStyle = ComboBoxStyle.DropDown}
        cb.Items.AddRange(items)
        Me.Controls.Add(cb)
        Return cb
    End Function

    ''' <summary>
    ''' Technicians must load first because LoadExisting's SelectTechnician searches the combo's
    ''' items.
    ''' </summary>
    Private Sub frmJobCardEdit_Load(sender As Object, e As EventArgs) Handles Me.Load
        LoadTechnicians()
        If _jobCardId = 0 Then
            _lblHeader.Text = "New job card"
            _btnPrimary.Text = "Create job"
        Else
            LoadExisting()
        End If
    End Sub

    Private Sub LoadTechnicians()
        _cboTechnician.Items.Clear()
        ' Id 0 is the "(unassigned)" sentinel. SelectedTechnicianId turns it into Nothing, and
        ' SelectTechnician turns Nothing back into this entry.
        _cboTechnician.Items.Add(New TechItem(0, "(unassigned)"))
        For Each t In _techs.ListActive()
            _cboTechnician.Items.Add(New TechItem(t.TechnicianId, t.FullName))
        Next
        _cboTechnician.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Reads the job fresh and repaints every field, the action buttons, the status buttons, the
    ''' photos and the segments. It runs after each action that may change the job, so unsaved
    ''' typing in the form is replaced by stored values.
    ''' </summary>
    Private Sub LoadExisting()
        _job = _jobs.GetById(_jobCardId)
        ' If no job exists for the id, the form is left as it was and _job stays Nothing.
        If _job Is Nothing Then Return
        _lblHeader.Text = _job.JobCardNumber & "   ·   " & _job.CurrentStatus
        _btnPrimary.Text = "Save details"
        _txtComplaint.Text = _job.CustomerComplaint
        _txtDiagnosis.Text = _job.DiagnosisSummary
        _cboPriority.Text = _job.Priority
        _cboCategory.Text = _job.JobCategory
        ' A null reading leaves the box blank, which ParseOdometer turns back into Nothing.
        If _job.OdometerReading.HasValue Then _txtOdometer.Text = _job.OdometerReading.Value.ToString()
        _cboFuel.Text = _job.FuelLevel
        SelectTechnician(_job.AssignedTechnicianId)
        _txtComplaint.ReadOnly = True       ' immutable from here on
        _btnPrint.Enabled = True            ' can print once saved
        _btnEstimate.Enabled = Allowed("Estimates.View")
        ' Parts has no permission check here; the guard is passed on to frmJobParts instead.
        _btnParts.Enabled = True
        _btnExpense.Enabled = Allowed("Expenses.View")
        ' Invoicing needs both the "Invoices.Create" permission and a status that CanInvoiceFrom
        ' accepts. The tooltip text is chosen from the resulting Enabled value.
        _btnInvoice.Enabled = Allowed("Invoices.Create") AndAlso JobCardService.CanInvoiceFrom(_job.CurrentStatus)
        _invoiceTip.SetToolTip(_btnInvoice, If(_btnInvoice.Enabled,
            "Create an invoice seeded from this job's actuals (parts net of returns, labour, expenses).",
            "A job can be invoiced from Ready-for-delivery onward. This job is " & _job.CurrentStatus & "."))
        ' These three steps come last because they rely on _job and _jobCardId, which are now
        ' loaded.
        BuildStatusButtons()
        RefreshPhotos()   ' photos exist only once the job does
        RefreshSegments()
    End Sub

    Private Sub OnEstimate(sender As Object, e As EventArgs)
        _lblError.Text = ""
        If _jobCardId = 0 Then
            _lblError.Text = "Create the job before building an estimate."
            Return
        End If
        ' The estimate dialog is modal and disposed by Using. The reload afterwards then picks up
        ' any status change it made.
        Using f As New frmEstimates(_provider, _guard, _user.UserId, _user.FullName, _jobCardId)
            f.ShowDialog(Me)
        End Using
        LoadExisting()   ' a converted / approved estimate may have moved the job on
    End Sub

    Private Sub OnParts(sender As Object, e As EventArgs)
        _lblError.Text = ""
        If _jobCardId = 0 Then
            _lblError.Text = "Create the job before issuing parts."
            Return
        End If
        ' No reload follows this dialog, so the header and status buttons keep what was loaded
        ' before it opened.
        Using f As New frmJobParts(_provider, _guard, _jobCardId, _user.UserId, _user.FullName)
            f.ShowDialog(Me)
        End Using
    End Sub

    ' Create an invoice seeded from this job's actuals (parts issued net of returns,
    ' approved labour, approved job expenses — all net of already-invoiced bill-through).
    Private Sub OnInvoiceJob(sender As Object, e As EventArgs)
        _lblError.Text = ""
        If _jobCardId = 0 Then
            _lblError.Text = "Create the job before invoicing it."
            Return
        End If
        ' The status is checked against a fresh read rather than the cached _job, so the gate uses
        ' the stored status at the moment of the click.
        Dim j = New JobCardRepository(_provider).GetById(_jobCardId)
        If j Is Nothing OrElse Not JobCardService.CanInvoiceFrom(j.CurrentStatus) Then
            _lblError.Text = "A job can be invoiced from Ready-for-delivery onward. This job is " &
                If(j Is Nothing, "unavailable", j.CurrentStatus) & "."
            Return
        End If
        ' The customer id comes from the job record, because _customerId may be zero when the form
        ' was opened by job id.
        Using f As New frmInvoiceView(_provider, _guard, _jobCardId, j.CustomerId, _user.UserId, _user.FullName)
            f.ShowDialog(Me)
        End Using
        LoadExisting()
    End Sub

    Private Sub OnExpense(sender As Object, e As EventArgs)
        _lblError.Text = ""
        If _jobCardId = 0 Then
            _lblError.Text = "Create the job before recording an expense."
            Return
        End If
        Using f As New frmExpenses(_provider, _guard, _user.UserId, _user.FullName, _jobCardId)
            f.ShowDialog(Me)
        End Using
        LoadExisting()
    End Sub

    ' Print the job card: generate the PDF to the reports folder, then open it.
    ' Only offered once the job is saved.
    Private Sub OnPrintClick(sender As Object, e As EventArgs)
        _lblError.Text = ""
        ' An unsaved job is ignored without a message; the button stays disabled until
        ' LoadExisting runs anyway.
        If _jobCardId = 0 Then Return
        Try
            Dim pdfPath = New JobCardPrintService(_provider).GenerateToReports(_jobCardId)
            ' UseShellExecute opens the PDF in the application associated with the file type. A
            ' failure to generate or open the file is shown in _lblError.
            Process.Start(New ProcessStartInfo(pdfPath) With {.UseShellExecute = True})
        Catch ex As Exception
            _lblError.Text = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' With no guard, every key is allowed.
    ''' </summary>
    Private Function Allowed(key As String) As Boolean
        Return _guard Is Nothing OrElse _guard.CanAccess(key)
    End Function

    ' One button per allowed next status.
    Private Sub BuildStatusButtons()
        _flowStatus.Controls.Clear()
        ' Each next status from AllowedTransitions gets one button. Its lambda captures its own
        ' ts, so every button moves the job to its own status.
        For Each nextStatus As String In JobCardService.AllowedTransitions(_job.CurrentStatus)
            Dim ts = nextStatus
            ' TestOfferedTransitions recovers the status by cutting at the first space, so the
            ' caption must keep the form of arrow, space, status.
            Dim b As New Button() With {.Text = "→ " & ts, .Size = New Size(180, 32), .Margin = New Padding(0, 0, 8, 4)}
            AddHandler b.Click, Sub() MoveTo(ts)
            _flowStatus.Controls.Add(b)
        Next
        ' Zero transitions means the job is in a final state, so a label stands in.
        ' TestOfferedTransitions skips it because it reads only buttons.
        If _flowStatus.Controls.Count = 0 Then
            _flowStatus.Controls.Add(New Label() With {.Text = "This job is in a final state.", .AutoSize = True, .ForeColor = Color.DimGray})
        End If
    End Sub

    ' Every terminal move is a hard gate on the WIP balance — a job carrying uninvoiced
    ' WIP can only be closed or cancelled with a manager write-off.
    Private Sub MoveTo(toStatus As String)
        ' Prompts appear only for Closed and Cancelled, compared without regard to case. Any other
        ' move goes straight to MoveToCore with a null note and write-off.
        _lblError.Text = ""
        Dim note As String = Nothing
        Dim writeOff As String = Nothing
        If String.Equals(toStatus, "Closed", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(toStatus, "Cancelled", StringComparison.OrdinalIgnoreCase) Then
            ' InputBox returns an empty string when cancelled or left blank. The note is optional,
            ' so either way the move continues.
            note = InputBox("Reason / note for " & toStatus & " (optional):", toStatus)
            ' Any nonzero balance, positive or negative, demands a write-off reason. A balance of
            ' exactly 0 skips the prompt and leaves writeOff as Nothing.
            Dim wipBalance = New JobCostService(_provider).GetJobBalance(_jobCardId)
            If wipBalance <> 0D Then
                writeOff = InputBox("This job carries uninvoiced WIP of " & Money.Naira(wipBalance) & "." &
                    Environment.NewLine & "A manager write-off reason is required to " & toStatus.ToLowerInvariant() & " it:",
                    "Write off WIP")
                ' A cancelled or whitespace-only reason stops the move here: nothing is written
                ' and the status is unchanged.
                If String.IsNullOrWhiteSpace(writeOff) Then
                    _lblError.Text = "A write-off reason is required to " & toStatus.ToLowerInvariant() & " a job carrying WIP."
                    Return
                End If
            End If
        End If
        MoveToCore(toStatus, note, writeOff)
    End Sub

    ' The status flip once any reason has been gathered — factored out so tests can
    ' drive it (the WriteOff prompt is a modal InputBox a test cannot enter).
    Private Sub MoveToCore(toStatus As String, note As String, writeOff As String)
        ' The service decides whether the move is legal. If it throws, the message is shown and
        ' the form is not reloaded. On success the reload refreshes the header, the status buttons
        ' and the invoice gate.
        Try
            _svc.ChangeStatus(_jobCardId, toStatus, _user.UserId, _user.FullName, note, writeOff)
            LoadExisting()
        Catch ex As Exception
            _lblError.Text = ex.Message
        End Try
    End Sub

    ' Primary action: create the job on first save, or persist diagnosis + technician.
    Private Sub OnPrimary(sender As Object, e As EventArgs)
        _lblError.Text = ""
        Try
            If _jobCardId = 0 Then
                ' A blank priority becomes "Normal". Category and fuel are stored as trimmed free
                ' text, and an odometer that cannot be parsed is stored as no reading.
                Dim nj As New JobCard() With {
                    .CustomerId = _customerId, .VehicleId = _vehicleId,
                    .CustomerComplaint = _txtComplaint.Text.Trim(),
                    .Priority = If(_cboPriority.Text.Trim().Length = 0, "Normal", _cboPriority.Text.Trim()),
                    .JobCategory = _cboCategory.Text.Trim(), .FuelLevel = _cboFuel.Text.Trim(),
                    .OdometerReading = ParseOdometer(), .AssignedTechnicianId = SelectedTechnicianId(),
                    .DiagnosisSummary = _txtDiagnosis.Text.Trim()}
                ' If CreateJob throws, _jobCardId stays zero and the form remains in create mode.
                ' On success, LoadExisting relabels the button "Save details" and enables the job
                ' actions.
                _jobCardId = _svc.CreateJob(nj, _user.UserId, _user.FullName)
                LoadExisting()
            Else
                ' For an existing job only the diagnosis and technician are written, in two
                ' separate calls. If AssignTechnician throws, the diagnosis update has already
                ' been saved and the form is not reloaded.
                _jobs.UpdateDiagnosis(_jobCardId, _txtDiagnosis.Text.Trim())
                _svc.AssignTechnician(_jobCardId, SelectedTechnicianId(), _user.UserId, _user.FullName)
                LoadExisting()
            End If
        Catch ex As Exception
            _lblError.Text = ex.Message
        End Try
    End Sub

    ' --- Photos ----------------------------------------------------------------

    Private Sub OnAddPhoto(sender As Object, e As EventArgs)
        If _jobCardId = 0 Then
            _lblError.Text = "Create the job before adding photos."
            Return
        End If
        ' The filter offers only .jpg, .jpeg and .png files, one at a time.
        Using dlg As New OpenFileDialog() With {.Filter = "Images (*.jpg;*.jpeg;*.png)|*.jpg;*.jpeg;*.png", .Multiselect = False}
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                Try
                    ' The caption is empty and the category is "Other", so RefreshPhotos labels
                    ' the tile with the file name.
                    _photos.AddPhoto(_jobCardId, _job.JobCardNumber, dlg.FileName, "", "Other")
                    RefreshPhotos()
                Catch ex As Exception
                    _lblError.Text = ex.Message
                End Try
            End If
        End Using
    End Sub

    ' Rebuild the thumbnail strip from the saved photos.
    Private Sub RefreshPhotos()
        ' BeginUpdate and EndUpdate hold back repainting during the rebuild. Items and images are
        ' cleared together so the keys restart at "0".
        _lvPhotos.BeginUpdate()
        _lvPhotos.Items.Clear()
        _photoImages.Images.Clear()
        For Each img In _thumbs
            img.Dispose()
        Next
        _thumbs.Clear()
        Dim i = 0
        For Each ph In _photos.ListPhotos(_jobCardId)
            ' The running index string is the image key, and the item below points to the same
            ' key. This pairs each item with its thumbnail; the third photo, for example, uses key
            ' "2".
            Dim thumb = MakeThumbnail(ph.FilePath)
            _thumbs.Add(thumb)
            _photoImages.Images.Add(i.ToString(), thumb)
            Dim itemText = If(String.IsNullOrEmpty(ph.Caption), System.IO.Path.GetFileName(ph.FilePath), ph.Caption)
            _lvPhotos.Items.Add(New ListViewItem(itemText, i.ToString()))
            i += 1
        Next
        _lvPhotos.EndUpdate()
    End Sub

    ' Scale a picture into a fixed square tile (fitted, centred); fall back to
    ' a grey "no image" tile if the file is missing or unreadable.
    Private Function MakeThumbnail(filePath As String) As Image
        Dim tileSize = _photoImages.ImageSize
        Try
            If Not String.IsNullOrEmpty(filePath) AndAlso System.IO.File.Exists(filePath) Then
                ' Decoding from a MemoryStream of the file's bytes avoids Image.FromFile, which
                ' keeps the source file locked while the image lives.
                Using src = Image.FromStream(New System.IO.MemoryStream(System.IO.File.ReadAllBytes(filePath)))
                    Dim bmp As New Bitmap(tileSize.Width, tileSize.Height)
                    Using g = Graphics.FromImage(bmp)
                        g.InterpolationMode = InterpolationMode.HighQualityBicubic
                        ' The smaller ratio fits the whole picture inside the tile. A 1440 by 960
                        ' photo gives min(0.05, 0.075) = 0.05, so it is drawn 72 by 48 at offset
                        ' (0, 12).
                        Dim scale = Math.Min(CDbl(tileSize.Width) / src.Width, CDbl(tileSize.Height) / src.Height)
                        ' Math.Max keeps extreme shapes from collapsing to zero. A 7200 by 10
                        ' image gives scale 0.01, so its height would round to 0 and becomes 1.
                        Dim w = Math.Max(1, CInt(src.Width * scale))
                        Dim h = Math.Max(1, CInt(src.Height * scale))
                        g.DrawImage(src, (tileSize.Width - w) \ 2, (tileSize.Height - h) \ 2, w, h)
                    End Using
                    Return bmp
                End Using
            End If
        Catch
        End Try
        ' Reached for an empty or missing path and for any read or decode error, because the empty
        ' Catch swallows them all.
        Return PlaceholderTile(tileSize)
    End Function

    ''' <summary>
    ''' Fills the tile grey, draws a one-pixel border and centres "no image" in the theme font.
    ''' </summary>
    Private Shared Function PlaceholderTile(tileSize As Size) As Image
        Dim bmp As New Bitmap(tileSize.Width, tileSize.Height)
        Using g = Graphics.FromImage(bmp)
            g.Clear(Color.Gainsboro)
            Using pen As New Pen(Color.DarkGray)
                ' Width and height are reduced by 1 because DrawRectangle with a pen covers x
                ' through x+width inclusive. Without the reduction the right and bottom edges
                ' would fall outside the bitmap.
                g.DrawRectangle(pen, 0, 0, tileSize.Width - 1, tileSize.Height - 1)
            End Using
            TextRenderer.DrawText(g, "no image", UiTheme.BaseFont, New Rectangle(0, 0, tileSize.Width, tileSize.Height),
                                  Color.DimGray, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
        End Using
        Return bmp
    End Function

    ' --- Segments -------------------------------------------------------------

    Private Sub RefreshSegments()
        ' Segments exist only for a saved job.
        If _jobCardId = 0 Then Return
        ' A new table is bound on each refresh. It includes SegmentId so SelectedSegmentId can
        ' read it, and the column is hidden after binding.
        Dim dt As New DataTable()
        dt.Columns.Add("SegmentId", GetType(Long))
        dt.Columns.Add("S#", GetType(Integer))
        dt.Columns.Add("Title", GetType(String))
        dt.Columns.Add("Category", GetType(String))
        dt.Columns.Add("Technician", GetType(String))
        dt.Columns.Add("Status", GetType(String))
        For Each s In _segRepo.ListByJob(_jobCardId)
            ' An empty technician name shows as "(unassigned)". The status text here is what
            ' SegmentColour colours.
            dt.Rows.Add(s.JobSegmentId, s.SegmentNumber, s.Title, s.JobCategory, If(String.IsNullOrEmpty(s.AssignedTechnicianName), "(unassigned)", s.AssignedTechnicianName), s.SegmentStatus)
        Next
        _gridSegments.DataSource = dt
        ' The grid generates its columns from the DataSource, so the column is hidden only after
        ' binding, and only if it exists.
        If _gridSegments.Columns.Contains("SegmentId") Then _gridSegments.Columns("SegmentId").Visible = False
    End Sub

    ''' <summary>
    ''' Returns 0 when no row is current or the cell is null or DBNull, and callers treat 0 as
    ''' "nothing selected".
    ''' </summary>
    Private Function SelectedSegmentId() As Long
        If _gridSegments.CurrentRow Is Nothing Then Return 0
        Dim v = _gridSegments.CurrentRow.Cells("SegmentId").Value
        If v Is Nothing OrElse Convert.IsDBNull(v) Then Return 0
        Return Convert.ToInt64(v)
    End Function

    ''' <summary>
    ''' Returns True and sets the message when an action must stop. The job must exist first; then
    ''' "JobCards.Edit" is checked, unless there is no guard.
    ''' </summary>
    Private Function SegmentGuardBlocks() As Boolean
        If _jobCardId = 0 Then
            _lblError.Text = "Create the job before managing segments."
            Return True
        End If
        If _guard IsNot Nothing AndAlso Not _guard.CanAccess("JobCards.Edit") Then
            _lblError.Text = "You do not have permission to edit this job's segments."
            Return True
        End If
        Return False
    End Function

    Private Sub OnSegAdd(sender As Object, e As EventArgs)
        _lblError.Text = ""
        If SegmentGuardBlocks() Then Return
        ' Segment id 0 asks the editor to create a new segment. The grid refreshes only when the
        ' dialog returns OK.
        Using f As New frmJobSegmentEdit(_provider, _jobCardId, 0, _user.UserId, _user.FullName)
            If f.ShowDialog(Me) = DialogResult.OK Then RefreshSegments()
        End Using
    End Sub

    Private Sub OnSegEdit(sender As Object, e As EventArgs)
        _lblError.Text = ""
        If SegmentGuardBlocks() Then Return
        Dim sid = SelectedSegmentId()
        If sid = 0 Then
            _lblError.Text = "Select a segment to edit."
            Return
        End If
        Using f As New frmJobSegmentEdit(_provider, _jobCardId, sid, _user.UserId, _user.FullName)
            If f.ShowDialog(Me) = DialogResult.OK Then RefreshSegments()
        End Using
    End Sub

    Private Sub OnSegComplete(sender As Object, e As EventArgs)
        _lblError.Text = ""
        If SegmentGuardBlocks() Then Return
        Dim sid = SelectedSegmentId()
        If sid = 0 Then
            _lblError.Text = "Select a segment to complete."
            Return
        End If
        Try
            ' Completing needs no reason, so Nothing is passed. Any refusal from the service
            ' appears in _lblError.
            _segSvc.SetStatus(sid, "Completed", Nothing, _user.UserId, _user.FullName)
            RefreshSegments()
        Catch ex As Exception
            _lblError.Text = ex.Message
        End Try
    End Sub

    Private Sub OnSegCancel(sender As Object, e As EventArgs)
        _lblError.Text = ""
        If SegmentGuardBlocks() Then Return
        Dim sid = SelectedSegmentId()
        If sid = 0 Then
            _lblError.Text = "Select a segment to cancel."
            Return
        End If
        ' A reason is mandatory: a cancelled or blank InputBox stops before the service is called.
        Dim reason = InputBox("Reason for cancelling this segment:", "Cancel segment")
        If String.IsNullOrWhiteSpace(reason) Then
            _lblError.Text = "A segment cancel needs a reason."
            Return
        End If
        Try
            _segSvc.SetStatus(sid, "Cancelled", reason, _user.UserId, _user.FullName)
            RefreshSegments()
        Catch ex As Exception
            _lblError.Text = ex.Message
        End Try
    End Sub

    Private Sub OnSegReassign(sender As Object, e As EventArgs)
        _lblError.Text = ""
        If SegmentGuardBlocks() Then Return
        Dim sid = SelectedSegmentId()
        If sid = 0 Then
            _lblError.Text = "Select a segment to reassign."
            Return
        End If
        ' Reassign opens the same editor as Edit for the selected segment.
        Using f As New frmJobSegmentEdit(_provider, _jobCardId, sid, _user.UserId, _user.FullName)
            If f.ShowDialog(Me) = DialogResult.OK Then RefreshSegments()
        End Using
    End Sub

    ''' <summary>
    ''' Long.TryParse accepts only a plain integer after trimming. "  48213 " gives 48213, but
    ''' "48,213" fails and is stored as Nothing.
    ''' </summary>
    Private Function ParseOdometer() As Long?
        Dim v As Long
        If Long.TryParse(_txtOdometer.Text.Trim(), v) Then Return v
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing when nothing is selected or the sentinel with id 0 is chosen.
    ''' </summary>
    Private Function SelectedTechnicianId() As Long?
        Dim t = TryCast(_cboTechnician.SelectedItem, TechItem)
        If t Is Nothing OrElse t.Id = 0 Then Return Nothing
        Return t.Id
    End Function

    ''' <summary>
    ''' Nothing selects the sentinel. An id that is not among the listed technicians is added as
    ''' an entry of its own and selected, so saving keeps the stored assignment.
    ''' </summary>
    Private Sub SelectTechnician(technicianId As Long?)
        For i = 0 To _cboTechnician.Items.Count - 1
            Dim t = TryCast(_cboTechnician.Items(i), TechItem)
            If t Is Nothing Then Continue For
            If (Not technicianId.HasValue AndAlso t.Id = 0) OrElse
               (technicianId.HasValue AndAlso t.Id = technicianId.Value) Then
                _cboTechnician.SelectedIndex = i
                Return
            End If
        Next
        If technicianId.HasValue Then
            _cboTechnician.SelectedIndex = _cboTechnician.Items.Add(New TechItem(technicianId.Value, "(inactive technician #" & technicianId.Value.ToString() & ")"))
        End If
    End Sub

    ' --- Test seams ----------------------------------------------------------

    Friend Sub TestMoveTo(toStatus As String, Optional note As String = Nothing, Optional writeOff As String = Nothing)
        ' Skips MoveTo's prompts and WIP check and applies the given note and write-off directly.
        MoveToCore(toStatus, note, writeOff)
    End Sub

    Friend ReadOnly Property TestError As String
        Get
            Return _lblError.Text
        End Get
    End Property

    Friend ReadOnly Property TestCurrentStatus As String
        Get
            ' Reads the status from the repository rather than the header, so it reflects what was
            ' actually stored.
            Dim j = _jobs.GetById(_jobCardId)
            Return If(j Is Nothing, "", j.CurrentStatus)
        End Get
    End Property

    Friend ReadOnly Property TestPhotoCount As Integer
        Get
            Return _lvPhotos.Items.Count
        End Get
    End Property

    Friend ReadOnly Property TestEstimateEnabled As Boolean
        Get
            Return _btnEstimate.Enabled
        End Get
    End Property

    Friend ReadOnly Property TestExpenseEnabled As Boolean
        Get
            Return _btnExpense.Enabled
        End Get
    End Property

    Friend ReadOnly Property TestOfferedTransitions As List(Of String)
        Get
            Dim result As New List(Of String)()
            For Each c As Control In _flowStatus.Controls
                Dim b = TryCast(c, Button)
                ' Takes everything after the first space, so a button captioned "→ Closed" yields
                ' "Closed".
                If b IsNot Nothing Then _
                    result.Add(b.Text.Substring(b.Text.IndexOf(" "c) + 1).Trim())
            Next
            Return result
        End Get
    End Property

    Friend ReadOnly Property TestInvoiceEnabled As Boolean
        Get
            Return _btnInvoice.Enabled
        End Get
    End Property

    ' Attach a photo directly from a source file (the dialog itself cannot be driven).
    Friend Sub TestAddPhoto(sourcePath As String)
        ' This depends on _job having been loaded, because the job number comes from it. Unlike
        ' OnAddPhoto, exceptions reach the caller.
        _photos.AddPhoto(_jobCardId, _job.JobCardNumber, sourcePath, "", "Other")
        RefreshPhotos()
    End Sub

    ' --- Segment test seams --------------------------------------------------

    Friend ReadOnly Property TestSegmentCount As Integer
        Get
            ' Counts from the repository, while TestSegmentGridRows counts rows in the grid, so
            ' comparing the two shows whether the grid was refreshed.
            Return _segRepo.CountByJob(_jobCardId)
        End Get
    End Property

    Friend ReadOnly Property TestSegmentGridRows As Integer
        Get
            Return _gridSegments.Rows.Count
        End Get
    End Property

    Friend Function TestAddSegment(title As String, category As String, technicianId As Long?,
                                    technicianName As String, description As String) As Long
        ' Returns the new segment's id and refreshes the grid at once.
        Dim id = _segSvc.AddSegment(_jobCardId, title, category, technicianId, technicianName,
                                    description, _user.UserId, _user.FullName)
        RefreshSegments()
        Return id
    End Function

    Friend Sub TestCompleteSegment(jobSegmentId As Long)
        ' Same as OnSegComplete but without the selection and guard checks. Exceptions reach the
        ' caller instead of the label.
        _segSvc.SetStatus(jobSegmentId, "Completed", Nothing, _user.UserId, _user.FullName)
        RefreshSegments()
    End Sub

    Friend Sub TestCancelSegment(jobSegmentId As Long, reason As String)
        ' The reason is passed as given, with no blank check like the one in OnSegCancel.
        _segSvc.SetStatus(jobSegmentId, "Cancelled", reason, _user.UserId, _user.FullName)
        RefreshSegments()
    End Sub

    Friend Function TestSegmentStatus(jobSegmentId As Long) As String
        Dim s = _segRepo.GetById(jobSegmentId)
        Return If(s Is Nothing, "", s.SegmentStatus)
    End Function

    Friend ReadOnly Property TestSegmentIds As List(Of Long)
        Get
            Dim result As New List(Of Long)()
            For Each s In _segRepo.ListByJob(_jobCardId)
                result.Add(s.JobSegmentId)
            Next
            Return result
        End Get
    End Property

    Friend ReadOnly Property TestCategoryNames As List(Of String)
        Get
            Dim result As New List(Of String)()
            For Each o In _cboCategory.Items
                ' The items are the category name strings loaded in BuildUi.
                result.Add(Convert.ToString(o))
            Next
            Return result
        End Get
    End Property

    ''' <summary>
    ''' ToString supplies the text the combo displays. Id 0 is reserved for the "(unassigned)"
    ''' entry.
    ''' </summary>
    Private NotInheritable Class TechItem
        Public ReadOnly Id As Long
        Private ReadOnly _name As String
        Public Sub New(techId As Long, name As String)
            Me.Id = techId : _name = name
        End Sub
        Public Overrides Function ToString() As String
            Return _name
        End Function
    End Class

End Class
