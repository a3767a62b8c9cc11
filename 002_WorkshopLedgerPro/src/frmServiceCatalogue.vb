Imports WorkshopLedgerPro.Licensing

''' <summary>
''' The labor price book: browse, add, edit, deactivate and reactivate standard jobs
''' with their default labour price. Permission <c>PriceBook.Manage</c> gates
''' deactivate/reactivate.
''' </summary>
Public Class frmServiceCatalogue

    Private ReadOnly _provider As IDbProvider
    ''' <summary>
    ''' Checked here only for deactivate and reactivate, and the check is skipped when it is
    ''' Nothing; it is also handed on to the edit dialog.
    ''' </summary>
    Private ReadOnly _guard As AccessGuard
    Private ReadOnly _actorUserId As Long?
    Private ReadOnly _actorName As String

    Public Sub New(provider As IDbProvider, guard As AccessGuard, actorUserId As Long?, actorName As String)
        _provider = provider : _guard = guard : _actorUserId = actorUserId : _actorName = actorName
        BuildUi()
    End Sub

    Private Sub BuildUi()
        Text = "Labor Price Book"
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(720, 460)
        Font = UiTheme.BaseFont

        Dim host = New Panel() With {.Dock = DockStyle.Fill, .Padding = New Padding(0, 8, 0, 0)}
        _grid = New DataGridView() With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False,
            .RowHeadersVisible = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        ' Double-clicking any cell runs the Edit button's handler, which acts on the current
        ' row.
        AddHandler _grid.CellDoubleClick, Sub(s, e) If e.RowIndex >= 0 Then OnEdit(Nothing, EventArgs.Empty)
        ' Keeps the toggle button's caption in step with the Active value of whichever row
        ' becomes current.
        AddHandler _grid.SelectionChanged, AddressOf SyncToggleCaption
        host.Controls.Add(_grid)
        ' The fill panel is added before the top bar and the footer, so those take their
        ' docked edges first and the grid gets the remaining area.
        Controls.Add(host)

        Dim bar = New Panel() With {.Dock = DockStyle.Top, .Height = 46}
        Dim btnNew = New Button() With {.Text = "New entry", .Location = New Point(8, 8), .Size = New Size(110, 30)}
        Dim btnEdit = New Button() With {.Text = "Edit", .Location = New Point(126, 8), .Size = New Size(80, 30)}
        _btnToggle = New Button() With {.Text = "Deactivate", .Location = New Point(214, 8), .Size = New Size(120, 30)}
        AddHandler btnNew.Click, AddressOf OnNew
        AddHandler btnEdit.Click, AddressOf OnEdit
        AddHandler _btnToggle.Click, AddressOf OnToggle
        bar.Controls.AddRange(New Control() {btnNew, btnEdit, _btnToggle})
        Controls.Add(bar)

        Dim footer = New Panel() With {.Dock = DockStyle.Bottom, .Height = 34}
        _lblInfo = New Label() With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft,
            .Padding = New Padding(10, 0, 0, 0), .ForeColor = Color.DimGray}
        footer.Controls.Add(_lblInfo)
        Controls.Add(footer)
    End Sub

    Private Sub frmServiceCatalogue_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        RefreshList()
    End Sub

    ''' <summary>
    ''' Reloads every entry from GetAll into a fresh DataTable and rebinds the grid; it runs on
    ''' load and after each successful add, edit or toggle.
    ''' </summary>
    Private Sub RefreshList()
        Dim dt = New DataTable()
        ' Id is kept as a column that is hidden below, so SelectedId can read it back from the
        ' current row.
        dt.Columns.Add("Id", GetType(Long)) : dt.Columns.Add("Code", GetType(String)) : dt.Columns.Add("Description", GetType(String))
        dt.Columns.Add("Category", GetType(String)) : dt.Columns.Add("Default price", GetType(String)) : dt.Columns.Add("Active", GetType(String))
        For Each it As ServiceCatalogueItem In (New ServiceCatalogueRepository(_provider)).GetAll()
            ' The price is stored as text already formatted by Money.Naira, which is why its
            ' column is right-aligned by hand below; inactive entries show "—".
            dt.Rows.Add(it.ServiceCatalogueId, it.ServiceCode, it.ServiceName, it.Category, Money.Naira(it.StandardLabourPrice), If(it.IsActive, "Yes", "—"))
        Next
        _grid.DataSource = dt
        If _grid.Columns.Contains("Id") Then _grid.Columns("Id").Visible = False
        If _grid.Columns.Contains("Default price") Then _grid.Columns("Default price").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        ' Called explicitly so the caption matches after every reload; with no rows there is
        ' no current row, so the caption reads "Reactivate".
        SyncToggleCaption(Nothing, EventArgs.Empty)
    End Sub

    Private Function SelectedId() As Long
        If _grid.CurrentRow Is Nothing Then Return 0
        Dim v = _grid.CurrentRow.Cells("Id").Value
        ' 0 also means nothing is selected, and OnEdit and OnToggle check for it before
        ' acting.
        Return If(v Is Nothing OrElse Convert.IsDBNull(v), 0L, Convert.ToInt64(v))
    End Function

    Private Function SelectedIsActive() As Boolean
        If _grid.CurrentRow Is Nothing Then Return False
        ' Compares the displayed "Yes" text ordinally, so both the caption and the choice
        ' between Deactivate and Reactivate depend on the exact wording written in RefreshList.
        Return String.Equals(Convert.ToString(_grid.CurrentRow.Cells("Active").Value), "Yes", StringComparison.Ordinal)
    End Function

    Private Sub SyncToggleCaption(sender As Object, e As EventArgs)
        _btnToggle.Text = If(SelectedIsActive(), "Deactivate", "Reactivate")
    End Sub

    Private Sub OnNew(sender As Object, e As EventArgs)
        ' Passes 0 where OnEdit passes the selected id; the grid reloads only when the dialog
        ' returns OK.
        Using f = New frmServiceCatalogueEdit(_provider, _guard, _actorUserId, _actorName, 0)
            If f.ShowDialog(Me) = DialogResult.OK Then RefreshList()
        End Using
    End Sub

    Private Sub OnEdit(sender As Object, e As EventArgs)
        Dim id = SelectedId()
        If id = 0 Then _lblInfo.Text = "Select an entry to edit." : Return
        Using f = New frmServiceCatalogueEdit(_provider, _guard, _actorUserId, _actorName, id)
            If f.ShowDialog(Me) = DialogResult.OK Then RefreshList()
        End Using
    End Sub

    Private Sub OnToggle(sender As Object, e As EventArgs)
        _lblInfo.Text = ""
        ' Permission is checked before the selection, so a user without PriceBook.Manage gets
        ' the permission message even when nothing is selected.
        If _guard IsNot Nothing AndAlso Not _guard.CanAccess("PriceBook.Manage") Then _lblInfo.Text = "You do not have permission to maintain the price book." : Return
        Dim id = SelectedId()
        If id = 0 Then _lblInfo.Text = "Select an entry first." : Return
        Try
            ' The branch follows the row's displayed state at click time, which matches the
            ' caption SyncToggleCaption set.
            If SelectedIsActive() Then
                Call (New PriceBookService(_provider)).Deactivate(id, _actorUserId, _actorName)
            Else
                Call (New PriceBookService(_provider)).Reactivate(id, _actorUserId, _actorName)
            End If
            ' Reloading re-reads the changed entry and resets the caption; on an exception the
            ' grid is left as it was and the message shows in the footer.
            RefreshList()
        Catch ex As Exception
            _lblInfo.Text = ex.Message
        End Try
    End Sub

#Region "Test hooks"

    Friend Sub TestInit()
        ' Runs the Load handler directly so tests can fill the grid without showing the form.
        frmServiceCatalogue_Load(Nothing, EventArgs.Empty)
    End Sub

    Friend ReadOnly Property TestRowCount As Integer
        Get
            ' Counts only data rows, because AllowUserToAddRows is False.
            Return _grid.Rows.Count
        End Get
    End Property

#End Region

End Class
