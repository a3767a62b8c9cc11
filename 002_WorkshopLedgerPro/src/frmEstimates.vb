Imports WorkshopLedgerPro.Licensing

Public Class frmEstimates
    Inherits ThemedForm

    Private ReadOnly _provider As IDbProvider
    Private ReadOnly _guard As AccessGuard
    Private ReadOnly _actorUserId As Long?
    Private ReadOnly _actorName As String

    Private _grid As DataGridView
    Private _btnNew As Button
    Private _txtSearch As TextBox

    ' 0 = workshop-wide list; otherwise scoped to a job card.
    Private ReadOnly _jobCardId As Long

    ''' <summary>
    ''' The form builds its controls here, so the grid and search box exist before Load fires;
    ''' leaving jobCardId at 0 gives the workshop-wide list.
    ''' </summary>
    Public Sub New(provider As IDbProvider, guard As AccessGuard, actorUserId As Long?, actorName As String, Optional jobCardId As Long = 0)
        _provider = provider
        _guard = guard
        _actorUserId = actorUserId
        _actorName = actorName
        _jobCardId = jobCardId
        BuildUi()
    End Sub

    Private Sub BuildUi()
        ' For job card 12 the title reads "Estimates — job #12".
        Text = If(_jobCardId > 0, "Estimates — job #" & _jobCardId, "Estimates")
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(720, 460)
        Font = UiTheme.BaseFont

        ' The fill panel is added first because docking works in reverse z-order: the search bar,
        ' added last, takes the top edge, the dark header sits below it, and the grid fills what
        ' is left.
        Dim body As New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(0, 8, 0, 0)}
        _grid = New DataGridView With {
            .Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        }
        AddHandler _grid.CellDoubleClick, AddressOf OnOpen
        body.Controls.Add(_grid)
        Controls.Add(body)

        Dim top As New Panel With {.Dock = DockStyle.Top, .Height = 40, .BackColor = Color.FromArgb(37, 47, 63)}
        ' The New button appears only when the list is scoped to a job card, because OnNew passes
        ' _jobCardId to the editor.
        If _jobCardId > 0 Then
            ' The button docks right before the label is added, so the fill label takes the
            ' remaining width.
            _btnNew = New Button With {.Text = "New estimate", .Dock = DockStyle.Right, .Width = 140, .FlatStyle = FlatStyle.Flat, .ForeColor = Color.White, .BackColor = Color.FromArgb(52, 66, 88)}
            _btnNew.FlatAppearance.BorderSize = 0
            AddHandler _btnNew.Click, AddressOf OnNew
            top.Controls.Add(_btnNew)
        End If
        top.Controls.Add(New Label With {.Text = "  Double-click an estimate to open it", .Dock = DockStyle.Fill, .ForeColor = Color.White, .TextAlign = ContentAlignment.MiddleLeft})
        Controls.Add(top)

        Dim searchBar As New Panel With {.Dock = DockStyle.Top, .Height = 40}
        searchBar.Controls.Add(New Label With {.Text = "Search", .Location = New Point(10, 10), .AutoSize = True})
        _txtSearch = New TextBox With {.Location = New Point(70, 8), .Width = 260}
        ' Every keystroke reruns the full database query through LoadRows.
        AddHandler _txtSearch.TextChanged, Sub(s, e) ApplyFilter()
        searchBar.Controls.Add(_txtSearch)
        Controls.Add(searchBar)
    End Sub

    Private Sub ApplyFilter()
        LoadRows(_txtSearch.Text)
    End Sub

    Private Sub OnNew(sender As Object, e As EventArgs)
        Using f As New frmEstimateEdit(_provider, _guard, _jobCardId, _actorUserId, _actorName)
            f.ShowDialog(Me)
        End Using
        ' Reloads with the current search text, so the list shows any estimate saved in the
        ' dialog.
        Call frmEstimates_Load(Nothing, Nothing)
    End Sub

    Private Sub frmEstimates_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' With no search box, the term falls back to empty, which shows every row.
        LoadRows(If(_txtSearch Is Nothing, "", _txtSearch.Text))
    End Sub

    Private Sub LoadRows(term As String)
        Dim scope As String = If(_jobCardId > 0, "WHERE e.JobCardId = @a ", "")
        ' Inner joins drop estimates whose job card or customer row is missing, while the left
        ' join keeps estimates with no vehicle and a null plate; the newest EstimateId comes
        ' first.
        Dim sql As String = "SELECT e.EstimateId AS EstimateId, e.EstimateNumber AS EstimateNumber, c.FullName AS Customer, e.EstimateDate AS EstimateDate, e.TotalAmount AS TotalAmount, " &
                            "e.ApprovalStatus AS ApprovalStatus, v.PlateNumber AS Plate " &
                            "FROM tblEstimates e INNER JOIN tblJobCards j ON j.JobCardId = e.JobCardId INNER JOIN tblCustomers c ON c.CustomerId = j.CustomerId LEFT JOIN tblVehicles v ON v.VehicleId = j.VehicleId " &
                            scope & "ORDER BY e.EstimateId DESC"
        Dim dt As DataTable = If(_jobCardId > 0, _provider.ExecuteQuery(sql, _jobCardId), _provider.ExecuteQuery(sql))

        ' Filtering happens in memory after the whole scope is fetched, and trimming makes a
        ' whitespace-only term show everything.
        Dim t As String = (If(term, "")).Trim()
        ' Plate is used for matching but is not displayed; EstimateId is kept so OnOpen can read
        ' it and is hidden after binding.
        Dim shown As New DataTable()
        shown.Columns.Add("EstimateId", GetType(Long))
        shown.Columns.Add("Number", GetType(String))
        shown.Columns.Add("Customer", GetType(String))
        shown.Columns.Add("Date", GetType(String))
        shown.Columns.Add("Total", GetType(String))
        shown.Columns.Add("Status", GetType(String))
        For Each r As DataRow In dt.Rows
            Dim number As String = RowMap.GetString(r, "EstimateNumber")
            Dim customer As String = RowMap.GetString(r, "Customer")
            Dim plate As String = RowMap.GetString(r, "Plate")
            ' Matching ignores case, so the term "abc" matches the plate "ABC-123".
            If t.Length = 0 OrElse Contains(number, t) OrElse Contains(customer, t) OrElse Contains(plate, t) Then
                ' Date and total are stored as display strings, so the grid sorts those columns as
                ' text.
                shown.Rows.Add(RowMap.GetLong(r, "EstimateId"), number, customer,
                    ShortDate(RowMap.GetString(r, "EstimateDate")), Money.Naira(RowMap.GetDecimal(r, "TotalAmount")),
                    RowMap.GetString(r, "ApprovalStatus"))
            End If
        Next
        ' Rebinding regenerates the columns, which is why the hidden flag is set again after each
        ' load.
        _grid.DataSource = shown
        If _grid.Columns.Contains("EstimateId") Then _grid.Columns("EstimateId").Visible = False
    End Sub

    Private Shared Function Contains(haystack As String, needle As String) As Boolean
        ' A null field counts as empty, so it never matches a non-empty term.
        Return If(haystack, "").IndexOf(needle, StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    Private Sub OnOpen(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex < 0 Then Return
        If _grid.CurrentRow Is Nothing Then Return
        Dim idObj = _grid.CurrentRow.Cells("EstimateId").Value
        ' A missing or null id leaves the form unchanged.
        If idObj Is Nothing OrElse Convert.IsDBNull(idObj) Then Return
        Dim estimateId As Long = Convert.ToInt64(idObj)
        Using f As New frmEstimateEdit(_provider, _guard, estimateId, _actorUserId, _actorName, True)
            f.ShowDialog(Me)
        End Using
        Call frmEstimates_Load(Nothing, Nothing)
    End Sub

    Private Shared Function ShortDate(iso As String) As String
        Return UiTheme.FriendlyDateOnly(iso)
    End Function

    ''' <summary>
    ''' Runs the same load path as the Load event without showing the form.
    ''' </summary>
    Friend Sub TestInit()
        Call frmEstimates_Load(Nothing, Nothing)
    End Sub

    Friend ReadOnly Property TestRowCount As Integer
        Get
            ' Adding rows is disabled, so this counts only data rows.
            Return _grid.Rows.Count
        End Get
    End Property

    Friend Sub TestSearch(term As String)
        ' Setting Text raises TextChanged, which reloads and filters the grid.
        _txtSearch.Text = term
    End Sub

    Friend ReadOnly Property TestShownNumbers As List(Of String)
        Get
            Dim l As New List(Of String)
            For Each row As DataGridViewRow In _grid.Rows
                If row.IsNewRow Then Continue For
                l.Add(Convert.ToString(row.Cells("Number").Value))
            Next
            Return l
        End Get
    End Property

    Friend Function TestReopenFirst() As Long
        If _grid.Rows.Count = 0 Then Return 0
        ' The code selects the visible Number cell because the EstimateId column is hidden.
        _grid.CurrentCell = _grid.Rows(0).Cells("Number")
        Dim id As Long = Convert.ToInt64(_grid.CurrentRow.Cells("EstimateId").Value)
        Using f As New frmEstimateEdit(_provider, _guard, id, _actorUserId, _actorName, True)
        End Using
        Return id
    End Function
End Class
