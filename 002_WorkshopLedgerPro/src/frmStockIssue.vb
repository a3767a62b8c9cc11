Option Strict On
Option Explicit On
Imports System.Windows.Forms
Imports WorkshopLedgerPro.Licensing
''' <summary>Issue parts to a job. Pick parts, optionally mark customer-
''' supplied, fill issued-to + segment; Issue posts the lines to the job.</summary>
Public Class frmStockIssue
    Inherits ThemedForm

    ''' <summary>
    ''' Used during construction as well as on Issue, because the segment list is queried while the
    ''' UI is built.
    ''' </summary>
    Private ReadOnly _provider As IDbProvider
    ''' <summary>
    ''' May be Nothing, and then IssueCore makes no permission check.
    ''' </summary>
    Private ReadOnly _guard As AccessGuard
    ''' <summary>
    ''' Every posted line goes to this job card. The same id titles the form and limits the segment
    ''' list.
    ''' </summary>
    Private ReadOnly _jobCardId As Long
    Private ReadOnly _actorUserId As Long?
    Private ReadOnly _actorName As String

    Private _txtQty As TextBox
    Private _chkCustomer As CheckBox
    Private _txtIssuedTo As TextBox
    Private _cboSegment As ComboBox
    Private _btnPick As Button
    Private _lblPicked As Label
    Private _grid As DataGridView
    Private _lblInfo As Label
    Private _btnAdd As Button
    Private _btnIssue As Button
    Private _btnRemove As Button

    ''' <summary>
    ''' Holds the last part chosen. It is kept after Add line, so the same part can be added again.
    ''' </summary>
    Private _pickedItem As InventoryItem
    ''' <summary>
    ''' Set only by a successful IssueToJob call. It stays 0 until then and is read by TestIssuedId.
    ''' </summary>
    Private _lastIssueId As Long

    Public Sub New(provider As IDbProvider, guard As AccessGuard, jobCardId As Long,
                   actorUserId As Long?, actorName As String)
        _provider = provider
        _guard = guard
        _jobCardId = jobCardId
        _actorUserId = actorUserId
        _actorName = actorName
        BuildUi()
    End Sub

    ''' <summary>
    ''' The fill panel is added before the top and bottom panels. Because docking works in reverse
    ''' order of adding, the grid fills whatever space those two panels leave.
    ''' </summary>
    Private Sub BuildUi()
        Text = "Issue Parts to Job #" & CStr(_jobCardId)
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(620, 470)
        Font = UiTheme.BaseFont

        Dim centrePanel As New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(0, 8, 0, 0)}
        ' The grid itself is editable, but only Qty stays writable below, so a user can change a
        ' line's quantity in place. IssueCore reads whatever that cell holds when Issue is
        ' pressed.
        _grid = New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = False,
                                       .AllowUserToAddRows = False, .AllowUserToDeleteRows = True,
                                       .RowHeadersVisible = False,
                                       .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        _grid.Columns.Add("ItemId", "ItemId")
        _grid.Columns.Add("Item", "Item")
        _grid.Columns.Add("Qty", "Qty")
        _grid.Columns.Add("Cust", "Customer part")
        _grid.Columns("ItemId").Visible = False
        _grid.Columns("ItemId").ReadOnly = True
        _grid.Columns("Item").ReadOnly = True
        _grid.Columns("Cust").ReadOnly = True
        ' Editing a quantity after a shortfall clears the red banner, so the old warning does not
        ' stay up while the line is being corrected.
        AddHandler _grid.CellValueChanged, Sub() ClearBanner()
        centrePanel.Controls.Add(_grid)
        Controls.Add(centrePanel)

        Dim topPanel As New Panel With {.Dock = DockStyle.Top, .Height = 108}
        topPanel.Controls.Add(New Label With {.Text = "Issued to", .Location = New Point(10, 10), .AutoSize = True})
        _txtIssuedTo = New TextBox With {.Location = New Point(88, 8), .Width = 236}
        topPanel.Controls.Add(_txtIssuedTo)
        topPanel.Controls.Add(New Label With {.Text = "Segment", .Location = New Point(366, 76), .AutoSize = True})
        _cboSegment = New ComboBox With {.Location = New Point(448, 74), .Width = 154,
                                         .DropDownStyle = ComboBoxStyle.DropDownList}
        _cboSegment.Items.Add(New SegItem(0, "(whole job)"))
        ' Segments are queried once while the form is built, so later changes don't appear until
        ' the dialog is reopened. The entry with id 0 stands for the whole job.
        For Each seg In (New JobSegmentRepository(_provider)).ListNonTerminal(_jobCardId)
            ' A segment numbered 2 and titled "Brakes" shows as "S2 Brakes".
            _cboSegment.Items.Add(New SegItem(seg.JobSegmentId, "S" & CStr(seg.SegmentNumber) & " " & seg.Title))
        Next
        _cboSegment.SelectedIndex = 0
        topPanel.Controls.Add(_cboSegment)
        _btnPick = New Button With {.Text = "Pick part…", .Location = New Point(10, 40), .Size = New Size(110, 28)}
        AddHandler _btnPick.Click, Sub() PickPart()
        _lblPicked = New Label With {.Text = "(no part selected)", .Location = New Point(128, 44), .AutoSize = True,
                                     .ForeColor = Color.DimGray}
        topPanel.Controls.AddRange(New Control() {_btnPick, _lblPicked})

        topPanel.Controls.Add(New Label With {.Text = "Qty", .Location = New Point(10, 76), .AutoSize = True})
        _txtQty = New TextBox With {.Location = New Point(50, 74), .Width = 60, .Text = "1"}
        topPanel.Controls.Add(_txtQty)
        _chkCustomer = New CheckBox With {.Text = "Customer part", .Location = New Point(122, 76), .AutoSize = True}
        topPanel.Controls.Add(_chkCustomer)
        _btnAdd = New Button With {.Text = "Add line", .Location = New Point(260, 72), .Size = New Size(90, 28)}
        AddHandler _btnAdd.Click, Sub() AddLine()
        topPanel.Controls.Add(_btnAdd)
        ' Remove-line control: a wrong/extra row must be droppable before Issue.
        ' Deletes the current row from the grid only.
        _btnRemove = New Button With {.Text = "Remove line", .Location = New Point(500, 8), .Size = New Size(110, 28)}
        AddHandler _btnRemove.Click, Sub() RemoveSelectedLine()
        topPanel.Controls.Add(_btnRemove)
        Controls.Add(topPanel)

        Dim bottomPanel As New Panel With {.Dock = DockStyle.Bottom, .AutoSize = True,
                                           .AutoSizeMode = AutoSizeMode.GrowAndShrink, .Padding = New Padding(10, 8, 10, 10)}
        _lblInfo = New Label With {.Location = New Point(0, 4), .Size = New Size(470, 44), .ForeColor = Color.DimGray}
        bottomPanel.Controls.Add(_lblInfo)
        _btnIssue = New Button With {.Text = "Issue", .Location = New Point(490, 2), .Size = New Size(100, 32)}
        AddHandler _btnIssue.Click, AddressOf OnIssue
        bottomPanel.Controls.Add(_btnIssue)
        Controls.Add(bottomPanel)
    End Sub

    Private Sub PickPart()
        Using pick As New frmPartPicker(_provider)
            If pick.ShowDialog(Me) <> DialogResult.OK OrElse pick.PickedItem Is Nothing Then Return
            _pickedItem = pick.PickedItem
            _lblPicked.Text = _pickedItem.ItemCode & "  " & _pickedItem.ItemName
            _lblPicked.ForeColor = UiTheme.Ink
        End Using
    End Sub

    ''' <summary>
    ''' Clears any banner, validates, then appends one row. The customer flag is stored as the text
    ''' "Yes" or an empty string, and IssueCore compares it back against "Yes".
    ''' </summary>
    Private Sub AddLine()
        ClearBanner()
        If _pickedItem Is Nothing Then _lblInfo.Text = "Pick a part first." : Return
        Dim qty As Decimal
        ' Text that doesn't parse leaves qty at 0, which the next check rejects.
        Decimal.TryParse(_txtQty.Text.Trim(), qty)
        If qty <= 0 Then _lblInfo.Text = "Quantity must be greater than zero." : Return
        _grid.Rows.Add(_pickedItem.InventoryItemId, _pickedItem.ItemName,
                       qty.ToString("0.##"), If(_chkCustomer.Checked, "Yes", ""))
    End Sub

    Private Sub RemoveSelectedLine()
        ClearBanner()
        ' Does nothing when no row is current, for example when the grid is empty.
        If _grid.CurrentRow Is Nothing OrElse _grid.CurrentRow.IsNewRow Then Return
        _grid.Rows.Remove(_grid.CurrentRow)
    End Sub

    ''' <summary>Shows a visible red shortfall banner naming the part.</summary>
    Private Sub ShowStockShortfall(itemName As String, need As Decimal, have As Decimal)
        ' With need 4 and have 2.5 the banner reads "you asked for 4, only 2.5 available". The
        ' bold white-on-red style stays until ClearBanner resets it.
        _lblInfo.Text = "⚠  Not enough stock: " & itemName & " — you asked for " & need.ToString("0.##") &
                        ", only " & have.ToString("0.##") & " available. Remove or reduce that line, then Issue again."
        _lblInfo.Font = UiTheme.BoldFont
        _lblInfo.ForeColor = Color.White
        _lblInfo.BackColor = Color.FromArgb(192, 32, 32)
        ' A failure to play the sound is swallowed, so it cannot stop the banner from showing.
        Try
            System.Media.SystemSounds.Exclamation.Play()
        Catch
        End Try
    End Sub

    Private Sub ClearBanner()
        ' The grid's CellValueChanged handler is wired before _lblInfo is created, so this check
        ' covers a call that arrives before the label exists.
        If _lblInfo Is Nothing Then Return
        ' Resets every property that ShowStockShortfall changes, so any later message shows in the
        ' normal grey style.
        _lblInfo.Text = ""
        _lblInfo.Font = UiTheme.BaseFont
        _lblInfo.ForeColor = Color.DimGray
        _lblInfo.BackColor = Color.Transparent
    End Sub

    ''' <summary>
    ''' Posting and the slip prompt are kept apart so that tests can post through IssueCore without
    ''' a message box. A result of 0 keeps the dialog open, with the reason shown in _lblInfo.
    ''' </summary>
    Private Sub OnIssue(sender As Object, e As EventArgs)
        Dim issueId = IssueCore()
        If issueId <= 0 Then Return
        OfferSlip(issueId)
        ' Set after the slip prompt whether or not the slip worked. Setting the result of a modal
        ' dialog closes it.
        DialogResult = DialogResult.OK
    End Sub

    ''' <summary>Builds and posts the issue; returns the new StockIssueId
    ''' or 0 on any failure (text surfaces in _lblInfo). Pure of dialogs.</summary>
    Private Function IssueCore() As Long
        ClearBanner()
        ' Permission is checked before anything is read from the grid.
        If _guard IsNot Nothing AndAlso Not _guard.CanAccess("Inventory.Issue") Then
            _lblInfo.Text = "You do not have permission to issue stock." : Return 0
        End If
        ' Blank issued-to text is posted as an empty string. SelectedSegmentId gives Nothing for
        ' the whole job.
        Dim issue As New StockIssue With {.JobCardId = _jobCardId, .IssuedToName = _txtIssuedTo.Text.Trim(),
                                          .JobSegmentId = SelectedSegmentId()}
        For Each row As DataGridViewRow In _grid.Rows
            If row.IsNewRow Then Continue For
            Dim id = row.Cells("ItemId").Value
            If id Is Nothing OrElse IsDBNull(id) Then Continue For
            Dim qty As Decimal
            ' The Qty cell may have been edited in the grid, so it is parsed again here.
            Decimal.TryParse(Convert.ToString(row.Cells("Qty").Value), qty)
            If qty <= 0 Then _lblInfo.Text = "Quantity must be greater than zero." : Return 0
            issue.Lines.Add(New StockIssueLine With {
                .InventoryItemId = Convert.ToInt64(id), .Quantity = qty,
                .IsCustomerSupplied = (Convert.ToString(row.Cells("Cust").Value) = "Yes")})
        Next
        If issue.Lines.Count = 0 Then _lblInfo.Text = "Add at least one line." : Return 0

        ' Pre-check stock on every billable line before posting anything, so a
        ' shortfall names the part and reads red, and Issue never proceeds past it.
        Dim itemRepo As New InventoryItemRepository(_provider)
        For Each line In issue.Lines
            ' Customer-supplied lines are not compared with stock on hand.
            If line.IsCustomerSupplied Then Continue For
            ' Reads the current on-hand quantity for each line at the moment Issue is pressed.
            Dim item = itemRepo.GetById(line.InventoryItemId)
            ' A part that is no longer found is left for IssueToJob to handle.
            If item Is Nothing Then Continue For
            Dim need As Decimal = 0
            For Each other In issue.Lines
                If Not other.IsCustomerSupplied AndAlso other.InventoryItemId = line.InventoryItemId Then need += other.Quantity
            Next
            If need > item.QuantityOnHand Then
                ShowStockShortfall(item.ItemName, need, item.QuantityOnHand)
                ' Stops at the first short line, so only that part is named even if other lines
                ' are short too.
                Return 0
            End If
        Next

        Try
            Dim svc As New InventoryService(_provider)
            ' The new id is kept for tests and returned. Failures from IssueToJob arrive as
            ' exceptions, and their message is shown instead.
            _lastIssueId = svc.IssueToJob(issue, _actorUserId, _actorName)
            Return _lastIssueId
        Catch ex As Exception
            _lblInfo.Text = ex.Message
            Return 0
        End Try
    End Function

    ''' <summary>Asks whether to print the slip and, on Yes, creates and opens
    ''' the PDF. A failure is shown in _lblInfo and in a message box.</summary>
    Private Sub OfferSlip(issueId As Long)
        ' Runs only after the issue has posted, so declining or a slip failure leaves the issue in
        ' place.
        If MessageBox.Show(Me, "Parts issued. Print the issue slip?", "Issue slip",
                           MessageBoxButtons.YesNo) = DialogResult.Yes Then
            Try
                ' The slip goes to the temp folder under a name built from the issue id, so issue
                ' 57 becomes WLP-issue-57.pdf.
                Dim path = System.IO.Path.Combine(System.IO.Path.GetTempPath(),
                                                  "WLP-issue-" & CStr(issueId) & ".pdf")
                Dim printer As New InventoryPrintService(_provider)
                printer.GenerateIssueSlip(issueId, path)
                ' UseShellExecute opens the file with whatever program Windows associates with PDF
                ' files.
                Process.Start(New ProcessStartInfo(path) With {.UseShellExecute = True})
            Catch ex As Exception
                _lblInfo.Text = "Could not create or open the issue slip: " & ex.Message
                MessageBox.Show(Me, _lblInfo.Text, "Issue slip", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End If
    End Sub

#Region "Test seams"
    ''' <summary>
    ''' Empty because the segment list is already filled in the constructor.
    ''' </summary>
    Friend Sub TestInit()
    End Sub
    ''' <summary>
    ''' Sets the picked part without opening the picker dialog.
    ''' </summary>
    Friend Sub TestPickItem(itemId As Long)
        Dim itemRepo As New InventoryItemRepository(_provider)
        _pickedItem = itemRepo.GetById(itemId)
    End Sub
    Friend Sub TestAddLine(qty As Decimal, customerSupplied As Boolean)
        UiInteractable.Guard(_txtQty, "frmStockIssue.TestAddLine(qty)", False)
        UiInteractable.Guard(_chkCustomer, "frmStockIssue.TestAddLine(customerSupplied)", False)
        UiInteractable.Guard(_btnAdd, "frmStockIssue.TestAddLine(press Add line)", False)
        _txtQty.Text = qty.ToString(Globalization.CultureInfo.CurrentCulture)
        _chkCustomer.Checked = customerSupplied
        AddLine()
    End Sub
    ''' <summary>
    ''' Calls IssueCore directly, so the slip prompt is never shown. The dialog result is still set
    ''' as OnIssue would set it.
    ''' </summary>
    Friend Sub TestIssue()
        UiInteractable.Guard(_btnIssue, "frmStockIssue.TestIssue(press Issue)", False)
        If IssueCore() > 0L Then DialogResult = DialogResult.OK
    End Sub
    Friend ReadOnly Property TestIssuedId As Long
        Get
            Return _lastIssueId
        End Get
    End Property
    Friend ReadOnly Property TestError As String
        Get
            Return _lblInfo.Text
        End Get
    End Property
    ''' <summary>
    ''' Counts only real rows. With AllowUserToAddRows off there is no new row, so the count matches
    ''' Rows.Count.
    ''' </summary>
    Friend ReadOnly Property TestLineCount As Integer
        Get
            Dim n As Integer = 0
            For Each row As DataGridViewRow In _grid.Rows
                If Not row.IsNewRow Then n += 1
            Next
            Return n
        End Get
    End Property
    Friend Sub TestSetLineQty(rowIndex As Integer, qty As Decimal)
        UiInteractable.Guard(_grid, "frmStockIssue.TestSetLineQty", False)
        ' Stores the quantity in the same format AddLine uses, so 2.5 is stored as "2.5".
        _grid.Rows(rowIndex).Cells("Qty").Value = qty.ToString("0.##")
        RaiseGridCellChanged(rowIndex)
    End Sub
    Friend Sub TestRemoveLine(rowIndex As Integer)
        UiInteractable.Guard(_btnRemove, "frmStockIssue.TestRemoveLine(press Remove line)", False)
        ' The hidden ItemId cell cannot become the current cell, so a visible cell of the row is
        ' selected instead.
        _grid.CurrentCell = _grid.Rows(rowIndex).Cells("Qty")  ' select that row
        RemoveSelectedLine()
    End Sub

    Private Sub RaiseGridCellChanged(rowIndex As Integer)
        _grid.EndEdit()  ' commit the edit so the row keeps its changed value
        ClearBanner()    ' mirror the wired CellValueChanged handler
    End Sub
#End Region

    ''' <summary>Nullable JobSegmentId for the ComboBox's selected item.
    ''' (0 = "whole job", Nothing). Also the test seam's source of truth.</summary>
    Private Function SelectedSegmentId() As Long?
        ' Returns Nothing for the "(whole job)" entry or when nothing is selected, so the issue is
        ' posted without a segment.
        Dim s = TryCast(_cboSegment.SelectedItem, SegItem)
        If s IsNot Nothing AndAlso s.Id <> 0 Then Return s.Id
        Return Nothing
    End Function
    Friend Sub TestSelectSegment(jobSegmentId As Long)
        ' If no entry has that id, the selection is left unchanged.
        For i As Integer = 0 To _cboSegment.Items.Count - 1
            Dim s = TryCast(_cboSegment.Items(i), SegItem)
            If s IsNot Nothing AndAlso s.Id = jobSegmentId Then
                _cboSegment.SelectedIndex = i
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' A combo entry that pairs a segment id with its display text. ToString supplies the text the
    ''' ComboBox shows.
    ''' </summary>
    Private NotInheritable Class SegItem
        Public ReadOnly Id As Long
        Private ReadOnly _label As String
        Public Sub New(segmentId As Long, label As String)
            Id = segmentId : _label = label
        End Sub
        Public Overrides Function ToString() As String
            Return _label
        End Function
    End Class
End Class
