Imports WorkshopLedgerPro.Licensing

''' <summary>
''' Parts on a job: lists the stock issued to one job card (issued, returned and net qty
''' per issue line), "Issue parts" (opens frmStockIssue), "Return part" (opens
''' frmPartReturn for the selected line), and the job's WIP. No costing edit - the WIP
''' figure is just GetJobBalance, shown read-only, and only with job-costing visibility.
''' </summary>
Public Class frmJobParts
    Inherits ThemedForm

    Private ReadOnly _provider As IDbProvider
    Private ReadOnly _guard As AccessGuard
    ''' <summary>
    ''' The one job card whose issue lines, WIP and dialogs this form works on; it is fixed for
    ''' the form's lifetime.
    ''' </summary>
    Private ReadOnly _jobCardId As Long
    Private ReadOnly _actorUserId As Long?
    Private ReadOnly _actorName As String

    Private _grid As DataGridView
    ''' <summary>
    ''' The WIP label docks left in the bottom strip, and _lblInfo fills the rest with action
    ''' messages.
    ''' </summary>
    Private _lblWip As Label
    Private _lblInfo As Label

    Public Sub New(provider As IDbProvider, guard As AccessGuard, jobCardId As Long,
                   actorUserId As Long?, actorName As String)
        _provider = provider
        _guard = guard
        _jobCardId = jobCardId
        _actorUserId = actorUserId
        _actorName = actorName
        BuildUi()
    End Sub

    Private Sub BuildUi()
        ' The title shows the raw id, so job 42 gives "Parts on job #42".
        Text = "Parts on job #" & _jobCardId
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(600, 420)
        Font = UiTheme.BaseFont

        ' The Fill panel is added first so that the top bar and the bottom strip, added later
        ' and docked first, claim their edges before the grid fills the rest.
        Dim center As New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(0, 8, 0, 0)}
        _grid = New DataGridView With {
            .Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False,
            .RowHeadersVisible = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        }
        center.Controls.Add(_grid)
        Controls.Add(center)

        Dim top As New Panel With {.Dock = DockStyle.Top, .Height = 44}
        Dim issue As New Button With {.Text = "Issue parts", .Location = New Point(8, 8), .Size = New Size(120, 30)}
        Dim ret As New Button With {.Text = "Return part", .Location = New Point(134, 8), .Size = New Size(120, 30)}
        AddHandler issue.Click, AddressOf OnIssue
        AddHandler ret.Click, AddressOf OnReturn
        top.Controls.AddRange(New Control() {issue, ret})
        Controls.Add(top)

        Dim info As New Panel With {.Dock = DockStyle.Bottom, .Height = 40}
        _lblWip = New Label With {.Dock = DockStyle.Left, .Width = 300, .TextAlign = ContentAlignment.MiddleLeft,
                                  .Padding = New Padding(10, 0, 0, 0), .Font = UiTheme.BoldFont}
        _lblInfo = New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft,
                                   .ForeColor = Color.DimGray}
        ' _lblInfo (Fill) goes in before _lblWip (Left), so the 300-pixel WIP label takes the
        ' left edge first and the message gets the remaining width.
        info.Controls.Add(_lblInfo)
        info.Controls.Add(_lblWip)
        Controls.Add(info)
    End Sub

    Private Sub frmJobParts_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The Load event and TestInit both reach the same refresh.
        RefreshList()
    End Sub

    Private Sub RefreshList()
        ' The repository rows are copied into a separate display table rather than bound
        ' directly, so the quantities can appear as trimmed text.
        Dim dt = (New StockRepository(_provider)).IssuedLinesByJob(_jobCardId)
        Dim view As New DataTable()
        view.Columns.Add("LineId", GetType(Long))
        view.Columns.Add("Item", GetType(String))
        view.Columns.Add("Issued", GetType(String))
        view.Columns.Add("Returned", GetType(String))
        view.Columns.Add("Net", GetType(String))
        view.Columns.Add("Customer part", GetType(String))
        For Each r As DataRow In dt.Rows
            ' ReturnedQty is read once because it decides both whether the cell is blank and
            ' what it shows.
            Dim retQty As Decimal = RowMap.GetDecimal(r, "ReturnedQty")
            ' Quantities use the format 0.##: 2.50 shows as 2.5, 3 as 3 and 1.256 as 1.26. A
            ' zero return shows blank, and Net is taken as stored in NetQty rather than worked
            ' out here.
            view.Rows.Add(RowMap.GetLong(r, "LineId"), RowMap.GetString(r, "ItemName"),
                          RowMap.GetDecimal(r, "IssuedQty").ToString("0.##"),
                          If(retQty = 0, "", retQty.ToString("0.##")),
                          RowMap.GetDecimal(r, "NetQty").ToString("0.##"),
                          If(RowMap.GetBool(r, "Cust"), "Yes", ""))
        Next
        _grid.DataSource = view
        ' LineId stays hidden in the table because SelectedLineId reads it back for the Return
        ' dialog.
        If _grid.Columns.Contains("LineId") Then _grid.Columns("LineId").Visible = False

        ' With no guard there is no restriction and WIP is shown; with a guard,
        ' JobCosting.View decides. The balance is fetched again on every refresh, so it
        ' follows issues and returns made through the dialogs below.
        If _guard Is Nothing OrElse _guard.CanAccess("JobCosting.View") Then
            _lblWip.Text = "Job WIP: " & Money.Naira((New JobCostService(_provider)).GetJobBalance(_jobCardId))
        Else
            ' Without the permission the label keeps its place but shows a dash instead of an
            ' amount.
            _lblWip.Text = "Job WIP: —"
        End If
    End Sub

    Private Sub OnIssue(sender As Object, e As EventArgs)
        ' Cleared first so that a message from an earlier action does not linger if this
        ' dialog is cancelled.
        _lblInfo.Text = ""
        Using f As New frmStockIssue(_provider, _guard, _jobCardId, _actorUserId, _actorName)
            If f.ShowDialog(Me) = DialogResult.OK Then
                _lblInfo.Text = "Parts issued."
                ' Reloading after OK refreshes both the lines and the WIP figure.
                RefreshList()
            End If
        End Using
    End Sub

    Private Sub OnReturn(sender As Object, e As EventArgs)
        _lblInfo.Text = ""
        ' 0 means no row is current, so line ids must be non-zero.
        Dim lineId As Long = SelectedLineId()
        If lineId = 0 Then
            _lblInfo.Text = "Select an issued part first."
            Return
        End If
        ' frmPartReturn is given both the line and the job; the reload after OK brings in the
        ' new Returned, Net and WIP values.
        Using f As New frmPartReturn(_provider, _guard, lineId, _jobCardId, _actorUserId, _actorName)
            If f.ShowDialog(Me) = DialogResult.OK Then
                _lblInfo.Text = "Part returned."
                RefreshList()
            End If
        End Using
    End Sub

    Private Function SelectedLineId() As Long
        If _grid.CurrentRow Is Nothing Then Return 0
        Dim o = _grid.CurrentRow.Cells("LineId").Value
        If o Is Nothing OrElse Convert.IsDBNull(o) Then Return 0
        Return Convert.ToInt64(o)
    End Function

    ' ------------------------------------------------------------------
    ' F-027g test hooks.
    ' ------------------------------------------------------------------
    Friend Sub TestInit()
        ' Calls the Load handler directly, with no sender, so the grid and WIP label fill
        ' without the form being shown.
        frmJobParts_Load(Nothing, EventArgs.Empty)
    End Sub
    Friend ReadOnly Property TestPartsCount As Integer
        Get
            ' Counts rows of the bound display table, so it reads 0 before the first refresh.
            Return If(_grid.DataSource IsNot Nothing, CType(_grid.DataSource, DataTable).Rows.Count, 0)
        End Get
    End Property
    Friend ReadOnly Property TestWipText As String
        Get
            Return _lblWip.Text
        End Get
    End Property

    ' ---------------------------------------------------------------------------
    ' F-028c test hooks: inspect the columns and a row's cells so the test can
    ' verify the grid includes the "Customer part" column and shows the right
    ' yes/no value for customer-supplied vs store items.
    ' ---------------------------------------------------------------------------
    Friend ReadOnly Property TestColumns As String()
        Get
            ' Returns an empty array, not Nothing, before any data is bound.
            If _grid.DataSource Is Nothing Then Return New String() {}
            Dim names As New List(Of String)
            For Each col As DataColumn In CType(_grid.DataSource, DataTable).Columns
                names.Add(col.ColumnName)
            Next
            Return names.ToArray()
        End Get
    End Property
    ''' <summary>
    ''' Finds the row by its hidden LineId and returns that cell's display text, so "Customer
    ''' part" reads "Yes" or an empty string. Returns Nothing when no data is bound or no row
    ''' has that id.
    ''' </summary>
    Friend Function TestCellFor(lineId As Long, columnName As String) As String
        If _grid.DataSource Is Nothing Then Return Nothing
        For Each r As DataRow In CType(_grid.DataSource, DataTable).Rows
            If Convert.ToInt64(r("LineId")) = lineId Then
                Return Convert.ToString(r(columnName))
            End If
        Next
        Return Nothing
    End Function
End Class
