Imports System.Data

''' <summary>Jobs screen: lists jobs with a status filter and a today-only toggle, and
''' opens or creates job cards.</summary>
Public Class frmJobs

    Private ReadOnly _provider As IDbProvider
    Private ReadOnly _user As AppUser
    Private ReadOnly _guard As Licensing.AccessGuard
    Private ReadOnly _jobs As JobCardRepository
    ''' <summary>
    ''' This is read only while BuildUi sets the initial combo index and checkbox state; after that
    ''' RefreshList reads the checkbox itself.
    ''' </summary>
    Private ReadOnly _openToday As Boolean

    ''' <summary>
    ''' This sentinel sits at index 0, and RefreshList compares the selected text with it to call
    ''' ListAll instead of ListByStatus.
    ''' </summary>
    Private Const AllStatuses As String = "(all)"

    ''' <param name="todayOnly">When True the screen opens pre-filtered to today's jobs.
    ''' The checkbox stays user-changeable.</param>
    Public Sub New(ByVal provider As IDbProvider, ByVal currentUser As AppUser,
                   Optional ByVal guard As Licensing.AccessGuard = Nothing,
                   Optional ByVal todayOnly As Boolean = False)
        _provider = provider
        _user = currentUser
        _guard = guard
        _openToday = todayOnly
        _jobs = New JobCardRepository(provider)

        ' Building the controls in the constructor means they exist before Load fires and before
        ' the test hooks set them.
        BuildUi()
    End Sub

    Private Sub BuildUi()
        Me.Text = "Jobs"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(760, 500)
        Me.Font = UiTheme.BaseFont

        Dim body As New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(0, 8, 0, 0)}

        ' Read-only, single-row selection means CurrentRow identifies exactly one job for
        ' OpenSelected.
        _grid = New DataGridView With {
            .Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False,
            .RowHeadersVisible = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        AddHandler _grid.CellDoubleClick, Sub(s, e) If e.RowIndex >= 0 Then OpenSelected()
        ' Theme: colour the Status cell by job status.
        AddHandler _grid.CellFormatting,
            Sub(s, e)
                If e.ColumnIndex >= 0 AndAlso _grid.Columns(e.ColumnIndex).Name = "Status" AndAlso e.Value IsNot Nothing Then
                    e.CellStyle.ForeColor = UiTheme.StatusColor(Convert.ToString(e.Value))
                    e.CellStyle.Font = UiTheme.BoldFont
                End If
            End Sub
        ' WinForms docks controls in reverse order of addition, so the Fill body is added before
        ' the Top filter panel; the filters then take the top 48 pixels and the grid fills the
        ' rest.
        body.Controls.Add(_grid)
        Me.Controls.Add(body)

        Dim filters As New Panel With {.Dock = DockStyle.Top, .Height = 48}
        filters.Controls.Add(New Label With {.Text = "Status", .Location = New Point(8, 16), .Size = New Size(52, 22)})
        _cboStatus = New ComboBox With {.Location = New Point(62, 12), .Size = New Size(180, 24), .DropDownStyle = ComboBoxStyle.DropDownList}
        _cboStatus.Items.Add(AllStatuses)
        _cboStatus.Items.AddRange(JobCardService.Chain)
        _cboStatus.Items.Add("Cancelled")
        ' Default to the first pipeline status; a today-only view shows every status.
        _cboStatus.SelectedIndex = If(_openToday, 0, 1)
        AddHandler _cboStatus.SelectedIndexChanged, Sub(s, e) RefreshList()
        _chkToday = New CheckBox With {.Text = "Today only", .Location = New Point(250, 14), .AutoSize = True,
                                       .Checked = _openToday}
        ' The checkbox was given its initial value before this handler was attached, so, as with
        ' the status combo, the first list load comes only from the Load event.
        AddHandler _chkToday.CheckedChanged, Sub(s, e) RefreshList()
        Dim btnNew As New Button With {.Text = "New job", .Location = New Point(360, 10), .Size = New Size(110, 30)}
        AddHandler btnNew.Click, AddressOf OnNewJob
        Dim btnOpen As New Button With {.Text = "Open", .Location = New Point(478, 10), .Size = New Size(90, 30)}
        AddHandler btnOpen.Click, Sub(s, e) OpenSelected()
        filters.Controls.AddRange(New Control() {_cboStatus, _chkToday, btnNew, btnOpen})
        Me.Controls.Add(filters)
    End Sub

    Private Sub frmJobs_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        RefreshList()
    End Sub

    ''' <summary>
    ''' A new DataTable is built and rebound on every refresh; the status filter runs in the
    ''' repository query, and the today filter runs in memory on the cards it returns.
    ''' </summary>
    Private Sub RefreshList()
        Dim dt As New DataTable()
        dt.Columns.Add("JobCardId", GetType(Long))
        dt.Columns.Add("Number", GetType(String))
        dt.Columns.Add("Opened", GetType(String))
        dt.Columns.Add("Status", GetType(String))
        dt.Columns.Add("Priority", GetType(String))
        dt.Columns.Add("Segments", GetType(String))

        Dim wanted As String = Convert.ToString(_cboStatus.SelectedItem)
        Dim cards As List(Of JobCard) = If(wanted = AllStatuses, _jobs.ListAll(), _jobs.ListByStatus(wanted))
        Dim segments As New JobSegmentRepository(_provider)
        For Each j As JobCard In cards
            ' Cards dropped by the today filter are skipped before the Progress lookup, so only
            ' listed cards cost a segment query.
            If _chkToday.Checked AndAlso Not IsToday(j.DateOpened) Then Continue For
            ' Segments column shows the stage progress.
            dt.Rows.Add(j.JobCardId, j.JobCardNumber, j.DateOpened, j.CurrentStatus, j.Priority,
                        segments.Progress(j.JobCardId))
        Next

        ' Rebinding regenerates the grid columns, so JobCardId must be hidden again after each
        ' bind; it stays in the row for OpenSelected to read.
        _grid.DataSource = dt
        If _grid.Columns.Contains("JobCardId") Then _grid.Columns("JobCardId").Visible = False
    End Sub

    ''' <summary>
    ''' RoundtripKind keeps a trailing Z as UTC, and ToLocalTime also treats offset-less values as
    ''' UTC, so a job stamped 23:30Z counts as the next day on a UTC+2 machine; values that do not
    ''' parse are never "today".
    ''' </summary>
    Private Shared Function IsToday(ByVal isoStored As String) As Boolean
        Dim parsed As DateTime
        If Not DateTime.TryParse(isoStored, Globalization.CultureInfo.InvariantCulture,
                                 Globalization.DateTimeStyles.RoundtripKind, parsed) Then Return False
        Return parsed.ToLocalTime().Date = Date.Now.Date
    End Function

    Private Sub OnNewJob(ByVal sender As Object, ByVal e As EventArgs)
        Dim customerId As Long
        Dim vehicleId As Long
        Using picker As New frmPickCustomerVehicle(_provider, _user.UserId, _user.FullName, False)
            ' Cancelling the picker leaves no editor open, and the ids are copied out before the
            ' picker is disposed.
            If picker.ShowDialog(Me) <> DialogResult.OK Then Return
            customerId = picker.PickedCustomerId
            vehicleId = picker.PickedVehicleId
        End Using

        ' A new card is opened with job id 0 and the picked customer and vehicle, while
        ' OpenSelected passes a real id with zeros for both.
        Using job As New frmJobCardEdit(_provider, _user, 0, customerId, vehicleId, _guard)
            job.ShowDialog(Me)
            ' The list is refreshed whatever the dialog returned, so a card saved in the editor
            ' shows up at once.
            RefreshList()
        End Using
    End Sub

    ' --- test hooks ---------------------------------------------------------------------
    Friend Sub TestInit()
        ' Calling the Load handler directly fills the grid without the form ever being shown.
        frmJobs_Load(Nothing, EventArgs.Empty)
    End Sub
    Friend WriteOnly Property TestStatusFilter As String
        Set(ByVal value As String)
            ' Changing the selection raises SelectedIndexChanged, so the grid is refreshed before
            ' the setter returns.
            _cboStatus.SelectedItem = value
        End Set
    End Property
    Friend WriteOnly Property TestTodayOnly As Boolean
        Set(ByVal value As Boolean)
            _chkToday.Checked = value
        End Set
    End Property
    Friend ReadOnly Property TestRowCount As Integer
        Get
            ' AllowUserToAddRows is False, so there is no placeholder new row and this equals the
            ' number of jobs listed.
            Return _grid.Rows.Count
        End Get
    End Property

    Private Sub OpenSelected()
        If _grid.CurrentRow Is Nothing Then Return
        Dim idVal As Object = _grid.CurrentRow.Cells("JobCardId").Value
        ' The id is read from the hidden column, so hiding it must not remove it from the bound
        ' table.
        If idVal Is Nothing OrElse Convert.IsDBNull(idVal) Then Return

        Using job As New frmJobCardEdit(_provider, _user, Convert.ToInt64(idVal), 0, 0, _guard)
            job.ShowDialog(Me)
            RefreshList()
        End Using
    End Sub
End Class
