Imports WorkshopLedgerPro.Licensing

''' <summary>
''' Cash-Book category manager (A10.3b). The flat, two-type category list
''' (Expense | Income) the Record-income / Record-expense forms pick from:
''' add a custom category, rename any row, deactivate / reactivate (built-in
''' or custom alike -- a soft switch, never a hard delete, so past entries
''' keep their label). The caller in frmCashBook gates the button on
''' CashBook.ManageCategories.
''' </summary>
Partial Public Class frmCashCategories
    Inherits ThemedForm

    Private ReadOnly _provider As IDbProvider
    Private ReadOnly _guard As AccessGuard
    Private ReadOnly _actorUserId As Long?
    Private ReadOnly _actorName As String
    ''' <summary>
    ''' One service instance serves every list, add, rename and toggle for the form's lifetime.
    ''' </summary>
    Private ReadOnly _svc As CashCategoryService

    Public Sub New(provider As IDbProvider, guard As AccessGuard,
                   actorUserId As Long?, actorName As String)
        _provider = provider
        _guard = guard
        _actorUserId = actorUserId
        _actorName = actorName
        _svc = New CashCategoryService(provider)
        BuildUi()
    End Sub

    Private Sub BuildUi()
        Text = "Cash Book categories"
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(560, 460)
        Font = UiTheme.BaseFont

        ' Type row.
        Dim topPanel As New Panel() With {.Dock = DockStyle.Top, .Height = 44}
        topPanel.Controls.Add(New Label() With {.Text = "Type", .Location = New Point(10, 12), .AutoSize = True})
        ' DropDownList allows only the two listed items, so once an item is selected
        ' CurrentType is "Expense" or "Income".
        _cboType = New ComboBox() With {.Location = New Point(56, 8), .Width = 140, .DropDownStyle = ComboBoxStyle.DropDownList}
        _cboType.Items.Add("Expense")
        _cboType.Items.Add("Income")
        _cboType.SelectedIndex = 0
        ' The handler is attached after SelectedIndex is set to 0, so that first selection
        ' loads nothing. The first load comes from the Load event.
        AddHandler _cboType.SelectedIndexChanged, Sub(s, e) LoadGrid()
        topPanel.Controls.Add(_cboType)
        Controls.Add(topPanel)

        Dim gridPanel As New Panel() With {.Dock = DockStyle.Fill, .Padding = New Padding(0, 4, 0, 0)}
        _grid = New DataGridView() With {.Dock = DockStyle.Fill, .ReadOnly = True,
            .AllowUserToAddRows = False, .RowHeadersVisible = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        ' The hidden Id column holds CashCategoryId, which SelectedId and SelectRow read back.
        ' The visible columns hold display text only.
        _grid.Columns.Add("Id", "Id")
        _grid.Columns("Id").Visible = False
        _grid.Columns.Add("Name", "Category")
        _grid.Columns.Add("Kind", "Kind")
        _grid.Columns("Kind").FillWeight = 40
        _grid.Columns.Add("Active", "Active")
        _grid.Columns("Active").FillWeight = 30
        gridPanel.Controls.Add(_grid)
        Controls.Add(gridPanel)

        ' Bottom: add a new category + per-row actions.
        Dim bottom As New Panel() With {.Dock = DockStyle.Bottom, .Height = 92, .Padding = New Padding(10, 6, 10, 8)}
        bottom.Controls.Add(New Label() With {.Text = "New category", .Location = New Point(0, 10), .AutoSize = True})
        _txtNew = New TextBox() With {.Location = New Point(112, 8), .Width = 232}
        _btnAdd = New Button() With {.Text = "Add", .Location = New Point(354, 6), .Size = New Size(90, 28)}
        AddHandler _btnAdd.Click, AddressOf OnAdd
        _btnRename = New Button() With {.Text = "Rename", .Location = New Point(0, 48), .Size = New Size(120, 30)}
        AddHandler _btnRename.Click, AddressOf OnRename
        _btnToggle = New Button() With {.Text = "Deactivate / Reactivate", .Location = New Point(130, 48), .Size = New Size(200, 30)}
        AddHandler _btnToggle.Click, AddressOf OnToggle
        _lblInfo = New Label() With {.Location = New Point(340, 54), .Size = New Size(200, 30), .ForeColor = Color.DimGray}
        bottom.Controls.AddRange(New Control() {_txtNew, _btnAdd, _btnRename, _btnToggle, _lblInfo})
        Controls.Add(bottom)
        gridPanel.BringToFront()
    End Sub

    Private Sub frmCashCategories_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        LoadGrid()
    End Sub

    Private ReadOnly Property CurrentType As String
        Get
            Return Convert.ToString(_cboType.SelectedItem)
        End Get
    End Property

    Private Sub LoadGrid()
        ' This returns when called before BuildUi has created the grid.
        If _grid Is Nothing Then Return
        ' The grid is cleared and refilled in full, so the current selection is lost after
        ' every reload.
        _grid.Rows.Clear()
        ' IsActive is shown as the text "Yes" or "No", and OnToggle reads that same text back
        ' to decide which way to switch.
        For Each c As CashCategory In _svc.List(CurrentType, False)
            _grid.Rows.Add(c.CashCategoryId, c.Name,
                           If(c.IsBuiltIn, "Built-in", "Custom"),
                           If(c.IsActive, "Yes", "No"))
        Next
    End Sub

    Private Function SelectedId() As Long
        ' 0 is the no-selection value that the rename and toggle handlers test for.
        If _grid.CurrentRow Is Nothing OrElse _grid.CurrentRow.IsNewRow Then Return 0
        Return Convert.ToInt64(_grid.CurrentRow.Cells("Id").Value)
    End Function

    Private Sub OnAdd(sender As Object, e As EventArgs)
        Try
            ' Validation is left to the service, and any exception message is shown on the
            ' info line. The text box is cleared only on success, so a rejected name stays for
            ' editing.
            _svc.Add(CurrentType, _txtNew.Text, _actorUserId, _actorName)
            _txtNew.Text = ""
            _lblInfo.Text = "Added."
            LoadGrid()
        Catch ex As Exception
            _lblInfo.Text = ex.Message
        End Try
    End Sub

    Private Sub OnRename(sender As Object, e As EventArgs)
        Dim id As Long = SelectedId()
        If id = 0 Then
            _lblInfo.Text = "Select a category first."
            Return
        End If
        ' The prompt is prefilled with the current name. Cancel returns an empty string, which
        ' the next line treats as no rename.
        Dim newName As String = InputBox("Rename category to:", "Rename",
                                         _grid.CurrentRow.Cells("Name").Value.ToString())
        If String.IsNullOrWhiteSpace(newName) Then Return
        Try
            _svc.Rename(id, newName, _actorUserId, _actorName)
            _lblInfo.Text = "Renamed."
            LoadGrid()
        Catch ex As Exception
            _lblInfo.Text = ex.Message
        End Try
    End Sub

    Private Sub OnToggle(sender As Object, e As EventArgs)
        Dim id As Long = SelectedId()
        If id = 0 Then
            _lblInfo.Text = "Select a category first."
            Return
        End If
        ' The current state comes from the grid's text, not from the database. For example, a
        ' row showing "Yes" leads to SetActive(id, False) and the message "Deactivated."
        Dim active As Boolean = (Convert.ToString(_grid.CurrentRow.Cells("Active").Value) = "Yes")
        Try
            _svc.SetActive(id, Not active, _actorUserId, _actorName)
            _lblInfo.Text = If(active, "Deactivated.", "Reactivated.")
            LoadGrid()
        Catch ex As Exception
            _lblInfo.Text = ex.Message
        End Try
    End Sub

#Region "Test hooks (internal -- reached via InternalsVisibleTo)"

    Friend Sub TestInit()
        frmCashCategories_Load(Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>Selects the Type dropdown and reloads the grid -- the
    ''' manual tie into the UI path (NX-1).</summary>
    Friend Sub TestSelectType(categoryType As String)
        ' Setting SelectedItem raises SelectedIndexChanged, and so reloads the grid, only when
        ' the selection actually changes. Picking the type already shown does not reload.
        _cboType.SelectedItem = categoryType
    End Sub

    ''' <summary>Adds a custom category of the current Type via the UI
    ''' path: types the name and presses Add ([VH], NX-1).</summary>
    Friend Function TestAdd(name As String) As String
        UiInteractable.Guard(_txtNew, "frmCashCategories.TestAdd(name)", False)
        UiInteractable.Guard(_btnAdd, "frmCashCategories.TestAdd(press Add)", False)
        _txtNew.Text = name
        ' The test calls the Add handler directly, so it takes the same service call and
        ' message path as a button press.
        OnAdd(Nothing, EventArgs.Empty)
        Return _lblInfo.Text
    End Function

    ''' <summary>Deactivates / reactivates the category with the
    ''' given id (found in the grid, then presses Toggle) via the UI
    ''' path ([VH], NX-1) -- returns the outcome label.</summary>
    Friend Function TestToggleById(id As Long) As String
        UiInteractable.Guard(_btnToggle, "frmCashCategories.TestToggle(press)", False)
        ' If no grid row has this id, nothing is toggled.
        SelectRow(id)
        If SelectedId() <> id Then
            _lblInfo.Text = "Select a category first."
            Return _lblInfo.Text
        End If
        OnToggle(Nothing, EventArgs.Empty)
        Return _lblInfo.Text
    End Function

    ''' <summary>Renames the category with the given id via the UI
    ''' path; returns the info-line outcome ([VH], NX-1). Mirrors
    ''' OnRename minus the InputBox modal -- the new name is passed in
    ''' and the rename goes through the SAME service call.</summary>
    Friend Function TestRenameById(id As Long, newName As String) As String
        UiInteractable.Guard(_btnRename, "frmCashCategories.TestRename(press)", False)
        SelectRow(id)
        Try
            ' The id argument is used directly, not SelectedId, and the name is not checked
            ' for blanks the way OnRename checks it.
            _svc.Rename(id, newName, _actorUserId, _actorName)
            _lblInfo.Text = "Renamed."
            LoadGrid()
        Catch ex As Exception
            _lblInfo.Text = ex.Message
        End Try
        Return _lblInfo.Text
    End Function

    Friend ReadOnly Property TestRowCount As Integer
        Get
            ' AllowUserToAddRows is False, so no placeholder row is counted.
            Return _grid.Rows.Count
        End Get
    End Property

    Private Sub SelectRow(id As Long)
        For Each row As DataGridViewRow In _grid.Rows
            If Not row.IsNewRow AndAlso Convert.ToInt64(row.Cells("Id").Value) = id Then
                ' The visible Name cell is targeted because making a cell in the hidden Id
                ' column current throws InvalidOperationException.
                _grid.CurrentCell = row.Cells("Name")
                Return
            End If
        Next
    End Sub

#End Region

End Class
