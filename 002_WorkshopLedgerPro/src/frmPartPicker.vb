Imports System.Data

''' <summary>
''' Part search dialog. The caller shows it modally and, when it closes with OK, reads PickedItem.
''' PickedItem is always an object taken from the latest search results, not values read back out of
''' grid cells.
''' </summary>
Public Class frmPartPicker
    Inherits ThemedForm

    ''' <summary>
    ''' Passed as the limit argument to InventoryItemRepository.Search on every search.
    ''' </summary>
    Private Const MaxResults As Integer = 200

    Private ReadOnly _provider As IDbProvider
    Private _txtSearch As TextBox
    Private _grid As DataGridView
    ''' <summary>
    ''' Holds the items behind the rows the grid shows now. It is replaced in the same step that
    ''' rebinds the grid, so any id read from a grid row can be found here. It starts empty, so the
    ''' count is 0 until the first search runs.
    ''' </summary>
    Private _results As List(Of InventoryItem) = New List(Of InventoryItem)

    ''' <summary>
    ''' Set only by PickCurrent. It stays Nothing after Cancel, or when no row could be matched to a
    ''' result.
    ''' </summary>
    Public Property PickedItem As InventoryItem

    Public Sub New(provider As IDbProvider)
        _provider = provider
        BuildUi()
    End Sub

    Private Sub BuildUi()
        Me.Text = "Select a part"
        Me.FormBorderStyle = FormBorderStyle.Sizable
        Me.StartPosition = FormStartPosition.CenterParent
        Me.MinimizeBox = False
        Me.ClientSize = New Size(720, 460)
        Me.MinimumSize = New Size(560, 360)
        Me.Font = UiTheme.BaseFont

        Dim gridPanel As New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(0, 4, 0, 0)}
        _grid = New DataGridView With {.Dock = DockStyle.Fill,
                                       .ReadOnly = True, .AllowUserToAddRows = False,
                                       .RowHeadersVisible = False,
                                       .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
                                       .MultiSelect = False,
                                       .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        ' Double-click, Enter in the grid, the Select button and Enter in the search box all go
        ' through PickCurrent, so the rule for what counts as a valid pick lives in one place.
        AddHandler _grid.CellDoubleClick, Sub(s, e) If e.RowIndex >= 0 Then PickCurrent()
        AddHandler _grid.KeyDown, Sub(s As Object, ev As KeyEventArgs)
                                      If ev.KeyCode = Keys.Enter Then
                                          ' Marks the key as handled, so Enter only triggers the
                                          ' pick.
                                          ev.SuppressKeyPress = True
                                          PickCurrent()
                                      End If
                                  End Sub
        gridPanel.Controls.Add(_grid)
        Me.Controls.Add(gridPanel)

        Dim topPanel As New Panel With {.Dock = DockStyle.Top, .AutoSize = True,
                                        .AutoSizeMode = AutoSizeMode.GrowAndShrink,
                                        .Padding = New Padding(10, 10, 10, 6)}
        topPanel.Controls.Add(New Label With {.Text = "Search (code / name / supplier part)",
                                              .Location = New Point(0, 4), .AutoSize = True})
        _txtSearch = New TextBox With {.Location = New Point(288, 2), .Width = 400}
        ' Every edit of the box reruns the query. Nothing searches at load, so the grid stays
        ' empty until the first keystroke.
        AddHandler _txtSearch.TextChanged, Sub() RunSearch()
        AddHandler _txtSearch.KeyDown, AddressOf OnSearchKey
        topPanel.Controls.Add(_txtSearch)
        Me.Controls.Add(topPanel)

        Dim bottomPanel As New Panel With {.Dock = DockStyle.Bottom, .AutoSize = True,
                                           .AutoSizeMode = AutoSizeMode.GrowAndShrink,
                                           .Padding = New Padding(10, 6, 10, 10)}
        Dim btnSelect As New Button With {.Text = "Select", .Location = New Point(0, 0),
                                          .Size = New Size(100, 30)}
        AddHandler btnSelect.Click, Sub() PickCurrent()
        Dim btnCancel As New Button With {.Text = "Cancel", .Location = New Point(108, 0),
                                          .Size = New Size(100, 30),
                                          .DialogResult = DialogResult.Cancel}
        bottomPanel.Controls.AddRange({btnSelect, btnCancel})
        Me.Controls.Add(bottomPanel)

        ' Escape clicks Cancel, whose DialogResult closes the dialog as Cancel. Select has no
        ' DialogResult, so the dialog closes with OK only when PickCurrent actually finds an item.
        Me.CancelButton = btnCancel
    End Sub

    Private Sub frmPartPicker_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Puts the caret in the search box so the user can start typing at once.
        _txtSearch.Focus()
    End Sub

    ''' <summary>
    ''' Keyboard path from the search box into the results. Down moves focus to the first row. Enter
    ''' picks the current row, falling back to the first row. Both do nothing while the grid is
    ''' empty.
    ''' </summary>
    Private Sub OnSearchKey(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Down AndAlso _grid.Rows.Count > 0 Then
            e.SuppressKeyPress = True
            _grid.Focus()
            ' Column 0 is the hidden id column, and a hidden cell cannot be made current. Index 1
            ' (Code) is therefore the first visible cell.
            _grid.CurrentCell = _grid.Rows(0).Cells(1)
        ElseIf e.KeyCode = Keys.Enter AndAlso _grid.Rows.Count > 0 Then
            e.SuppressKeyPress = True
            If _grid.CurrentRow Is Nothing Then
                _grid.CurrentCell = _grid.Rows(0).Cells(1)
            End If
            PickCurrent()
        End If
    End Sub

    Private Sub RunSearch()
        ' A fresh repository is created on each call. The query runs on the UI thread for every
        ' keystroke.
        Dim repo As New InventoryItemRepository(_provider)
        _results = repo.Search(_txtSearch.Text, MaxResults)

        ' Rebuilt on every search. The id column carries the key that PickCurrent uses to look the
        ' item up in _results.
        Dim dt As New DataTable()
        dt.Columns.Add("InventoryItemId", GetType(Long))
        dt.Columns.Add("Code", GetType(String))
        dt.Columns.Add("Item", GetType(String))
        dt.Columns.Add("Supplier part", GetType(String))
        dt.Columns.Add("Condition", GetType(String))
        dt.Columns.Add("QoH", GetType(String))
        dt.Columns.Add("Price", GetType(String))

        For Each item In _results
            ' QoH is shown with at most two decimals and no trailing zeros. For example, 3.5 shows
            ' as "3.5", 2 as "2" and 1.256 as "1.26".
            dt.Rows.Add(item.InventoryItemId, item.ItemCode, item.ItemName,
                        item.SupplierPartNumber, item.PartCondition,
                        item.QuantityOnHand.ToString("0.##"),
                        Money.Naira(item.SellingPrice))
        Next

        ' Binding a new DataTable regenerates the columns, so the id column must be hidden again
        ' after every bind.
        _grid.DataSource = dt
        If _grid.Columns.Contains("InventoryItemId") Then
            _grid.Columns("InventoryItemId").Visible = False
        End If
    End Sub

    Private Sub PickCurrent()
        ' Each early return leaves the dialog open with PickedItem unchanged: no current row, an
        ' empty id cell, or an id that is not in _results.
        If _grid.CurrentRow Is Nothing Then Return
        Dim idObj = _grid.CurrentRow.Cells("InventoryItemId").Value
        If idObj Is Nothing OrElse IsDBNull(idObj) Then Return
        Dim id As Long = Convert.ToInt64(idObj)
        ' Looking the item up by id hands the caller the full InventoryItem, including fields the
        ' grid does not show.
        PickedItem = _results.Find(Function(x) x.InventoryItemId = id)
        If PickedItem IsNot Nothing Then
            Me.DialogResult = DialogResult.OK
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Runs the Load handler without showing the form.
    ''' </summary>
    Friend Sub TestInit()
        frmPartPicker_Load(Nothing, EventArgs.Empty)
    End Sub

    Friend Sub TestSearch(term As String)
        ' Setting the text raises TextChanged, so RunSearch runs just as it does when typing.
        ' Assigning the same text again does not rerun it.
        _txtSearch.Text = term
    End Sub

    Friend ReadOnly Property TestResultCount As Integer
        Get
            Return _results.Count
        End Get
    End Property

    ''' <summary>
    ''' Picks the first row through the same path the keyboard uses. Returns the picked id, or 0
    ''' when the grid is empty or no item matched.
    ''' </summary>
    Friend Function TestPickFirst() As Long
        If _grid.Rows.Count = 0 Then Return 0
        _grid.CurrentCell = _grid.Rows(0).Cells(1)
        PickCurrent()
        Return If(PickedItem Is Nothing, 0, PickedItem.InventoryItemId)
    End Function
End Class
