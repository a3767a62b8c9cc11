Imports WorkshopLedgerPro.Licensing

''' <summary>
''' Expenses: merchant costs / petty cash. Record (opens frmExpenseEdit) and void (type
''' a reason, calls ExpenseService.Void - reverses any job WIP). Voiding needs the
''' Expenses.Void permission.
''' </summary>
Public Class frmExpenses
    Inherits ThemedForm

    Private ReadOnly _provider As IDbProvider
    Private ReadOnly _guard As AccessGuard
    Private ReadOnly _actorUserId As Long?
    Private ReadOnly _actorName As String
    Private _grid As DataGridView
    Private _lblInfo As Label
    ''' <summary>
    ''' Holds the list read by the last RefreshList; TestRecordCount counts this rather than the
    ''' grid.
    ''' </summary>
    Private _rows As List(Of Expense)
    ' F-026c: when >0 this instance is the per-job view - the list
    ' shows only that job's expenses, and a new record is passed the job.
    Private ReadOnly _jobCardId As Long

    Public Sub New(provider As IDbProvider, guard As AccessGuard, actorUserId As Long?, actorName As String,
                   Optional jobCardId As Long = 0)
        _provider = provider
        _guard = guard
        _actorUserId = actorUserId
        _actorName = actorName
        ' The default of 0 gives the shop-wide view; any positive id switches the title, the
        ' list and the new-record default to that job.
        _jobCardId = jobCardId
        BuildUi()
    End Sub

    Private Sub BuildUi()
        ' The per-job title shows the raw id, so job 7 gives "Expenses — job #7".
        Text = If(_jobCardId > 0, "Expenses — job #" & _jobCardId, "Expenses")
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(760, 480)
        Font = UiTheme.BaseFont

        ' The Fill panel is added first so that the later top bar and bottom strip dock to
        ' their edges before the grid fills the rest.
        Dim center As New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(0, 8, 0, 0)}
        _grid = New DataGridView With {
            .Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False,
            .RowHeadersVisible = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        }
        center.Controls.Add(_grid)
        Controls.Add(center)

        Dim top As New Panel With {.Dock = DockStyle.Top, .Height = 44}
        Dim rec As New Button With {.Text = "Record expense", .Location = New Point(8, 8), .Size = New Size(140, 30)}
        Dim voidBtn As New Button With {.Text = "Void", .Location = New Point(154, 8), .Size = New Size(90, 30)}
        AddHandler rec.Click, AddressOf OnRecord
        AddHandler voidBtn.Click, AddressOf OnVoid
        top.Controls.AddRange(New Control() {rec, voidBtn})
        Controls.Add(top)

        Dim info As New Panel With {.Dock = DockStyle.Bottom, .Height = 32}
        _lblInfo = New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft,
                                   .Padding = New Padding(10, 0, 0, 0), .ForeColor = Color.DimGray}
        info.Controls.Add(_lblInfo)
        Controls.Add(info)
    End Sub

    Private Sub frmExpenses_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        RefreshList()
    End Sub

    Private Sub RefreshList()
        Dim repo As New ExpenseRepository(_provider)
        ' F-026c: per-job view shows only that job's non-void expenses; the
        ' shop-wide view keeps the 500-row cap.
        _rows = If(_jobCardId > 0,
                   repo.ListNonVoidByJob(_jobCardId),
                   repo.ListRecent(500))
        Dim dt As New DataTable()
        dt.Columns.Add("ExpenseId", GetType(Long))
        dt.Columns.Add("Number", GetType(String))
        dt.Columns.Add("Date", GetType(String))
        dt.Columns.Add("Category", GetType(String))
        dt.Columns.Add("Description", GetType(String))
        dt.Columns.Add("Amount", GetType(String))
        dt.Columns.Add("Job", GetType(String))
        dt.Columns.Add("Status", GetType(String))
        ' Every column except the hidden id is pre-formatted text: the date through
        ' UiTheme.FriendlyDateOnly, the amount through Money.Naira, the job as "#" plus its id
        ' or blank when there is none, and the status as VOID or OK.
        For Each x In _rows
            dt.Rows.Add(x.ExpenseId, x.ExpenseNumber, UiTheme.FriendlyDateOnly(x.ExpenseDate), x.Category,
                        x.Description, Money.Naira(x.Amount),
                        If(x.JobCardId.HasValue, "#" & x.JobCardId.Value, ""),
                        If(x.IsVoided, "VOID", "OK"))
        Next
        _grid.DataSource = dt
        ' ExpenseId stays hidden in the table because SelectedExpenseId reads it back for
        ' voiding.
        If _grid.Columns.Contains("ExpenseId") Then _grid.Columns("ExpenseId").Visible = False
    End Sub

    Private Sub OnRecord(sender As Object, e As EventArgs)
        _lblInfo.Text = ""
        ' The CType to Long? is needed because without it If would type its result as Long and
        ' Nothing would become 0. A shop-wide record would then be passed job 0 instead of no
        ' job.
        Using f As New frmExpenseEdit(_provider, _guard, _actorUserId, _actorName,
                                      If(_jobCardId > 0, CType(_jobCardId, Long?), Nothing))
            ' Only an OK result reloads the list; cancelling leaves the cleared label blank.
            If f.ShowDialog(Me) = DialogResult.OK Then
                _lblInfo.Text = "Expense recorded."
                RefreshList()
            End If
        End Using
    End Sub

    Private Function SelectedExpenseId() As Long
        If _grid.CurrentRow Is Nothing Then Return 0
        Dim o = _grid.CurrentRow.Cells("ExpenseId").Value
        ' 0 means nothing is selected, so expense ids must be non-zero.
        If o Is Nothing OrElse Convert.IsDBNull(o) Then Return 0
        Return Convert.ToInt64(o)
    End Function

    Private Sub OnVoid(sender As Object, e As EventArgs)
        _lblInfo.Text = ""
        Dim expenseId As Long = SelectedExpenseId()
        If expenseId = 0 Then
            _lblInfo.Text = "Select an expense to void."
            Return
        End If
        ' InputBox returns an empty string when cancelled, so a cancel and a blank or
        ' whitespace reason both stop here, with no message and nothing voided.
        Dim reason As String = InputBox("Void expense - reason:", "Void expense")
        If String.IsNullOrWhiteSpace(reason) Then Return
        VoidCore(expenseId, reason)
    End Sub

    Private Sub VoidCore(expenseId As Long, reason As String)
        ' The permission check is in VoidCore, so TestVoid meets it too. On the button path it
        ' runs after the reason has been typed. With no guard, voiding is allowed.
        If _guard IsNot Nothing AndAlso Not _guard.CanAccess("Expenses.Void") Then
            _lblInfo.Text = "You do not have permission to void expenses."
            Return
        End If
        Try
            Dim svc As New ExpenseService(_provider)
            ' On success the list reloads before the message is set. Any exception from the
            ' service or the reload is caught, and its message replaces the label text.
            svc.Void(expenseId, reason, _actorUserId, _actorName)
            RefreshList()
            _lblInfo.Text = "Expense voided (any job WIP is reversed)."
        Catch ex As Exception
            _lblInfo.Text = ex.Message
        End Try
    End Sub

    ' ------------------------------------------------------------------
    ' F-027d test hooks.
    ' ------------------------------------------------------------------
    Friend Sub TestInit()
        ' Calls the Load handler directly, with no sender, so the list loads without the form
        ' being shown.
        frmExpenses_Load(Nothing, EventArgs.Empty)
    End Sub
    Friend ReadOnly Property TestRecordCount As Integer
        Get
            Return If(_rows IsNot Nothing, _rows.Count, 0)
        End Get
    End Property
    Friend Sub TestVoid(expenseId As Long, reason As String)
        ' Skips the selection check and the reason prompt, but not the permission check.
        VoidCore(expenseId, reason)
    End Sub
    Friend ReadOnly Property TestError As String
        Get
            ' Exposes whatever the info label last showed: a caught exception message, a
            ' permission denial or a success note.
            Return _lblInfo.Text
        End Get
    End Property
End Class
