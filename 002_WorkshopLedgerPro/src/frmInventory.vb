Imports System.Drawing
Imports System.Windows.Forms
Imports WorkshopLedgerPro.Licensing

''' <summary>
''' Lists active parts, or search results, in a read-only grid and shows the stock valuation in the
''' header. It opens the item editor for a new part or the selected one, and reloads the grid from
''' the database only after the editor returns OK.
''' </summary>
Public Class frmInventory

    Private ReadOnly _provider As IDbProvider
    Private ReadOnly _guard As AccessGuard
    ''' <summary>
    ''' Optional id and name of the acting user. They are passed unchanged to every editor this form
    ''' opens, so saves can be recorded against that user.
    ''' </summary>
    Private ReadOnly _actorUserId As Long?
    Private ReadOnly _actorName As String

    ''' <summary>
    ''' Parts behind the grid, in the same order as the table rows. EditSelected relies on this
    ''' order to turn a selected row into an item id.
    ''' </summary>
    Private _items As List(Of InventoryItem)

    Public Sub New(provider As IDbProvider, guard As AccessGuard, Optional actorUserId As Long? = Nothing, Optional actorName As String = Nothing)
        _provider = provider
        _guard = guard
        _actorUserId = actorUserId
        _actorName = actorName
        BuildUi()
    End Sub

    Private Sub BuildUi()
        Me.Text = "Inventory"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(760, 470)
        Font = UiTheme.BaseFont

        Dim content As New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(0, 8, 0, 0)}
        _grid = New DataGridView With {
            .Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False,
            .RowHeadersVisible = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        }
        ' Double-clicking any cell edits that row, the same as the Edit button.
        AddHandler _grid.CellDoubleClick, Sub(s, e) If e.RowIndex >= 0 Then EditSelected()
        content.Controls.Add(_grid)
        Me.Controls.Add(content)

        Dim header As New Panel With {.Dock = DockStyle.Top, .Height = 40, .BackColor = Color.FromArgb(37, 47, 63)}
        Dim btnNew As New Button With {.Text = "New", .Dock = DockStyle.Right, .Width = 80, .FlatStyle = FlatStyle.Flat, .ForeColor = Color.White, .BackColor = Color.FromArgb(52, 66, 88)}
        btnNew.FlatAppearance.BorderSize = 0
        AddHandler btnNew.Click, Sub(s, e) NewItem()
        Dim btnEdit As New Button With {.Text = "Edit", .Dock = DockStyle.Right, .Width = 80, .FlatStyle = FlatStyle.Flat, .ForeColor = Color.White, .BackColor = Color.FromArgb(52, 66, 88)}
        btnEdit.FlatAppearance.BorderSize = 0
        AddHandler btnEdit.Click, Sub(s, e) EditSelected()
        _lblVal = New Label With {.Dock = DockStyle.Fill, .ForeColor = Color.White, .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(10, 0, 0, 0)}
        header.Controls.Add(_lblVal)
        ' Both buttons dock right, and the later one is docked first. So New sits at the far
        ' right, Edit is to its left, and the label fills the rest.
        header.Controls.Add(btnEdit)
        header.Controls.Add(btnNew)
        Me.Controls.Add(header)

        Dim searchBar As New Panel With {.Dock = DockStyle.Top, .Height = 40}
        searchBar.Controls.Add(New Label With {.Text = "Search", .Location = New Point(10, 10), .AutoSize = True})
        _txtSearch = New TextBox With {.Location = New Point(70, 8), .Width = 300}
        ' Every keystroke re-runs the query and rebuilds the grid. Clearing the box returns to the
        ' full active list.
        AddHandler _txtSearch.TextChanged, Sub(s, e) RefreshList()
        searchBar.Controls.Add(_txtSearch)
        ' Docked controls are laid out starting with the last one added. So the search bar takes
        ' the very top, the header sits below it, and the grid panel added first fills what is
        ' left.
        Me.Controls.Add(searchBar)
    End Sub

    Private Sub frmInventory_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        RefreshList()
    End Sub

    Private Sub RefreshList()
        ' A missing search box counts as an empty query.
        Dim q As String = If(_txtSearch Is Nothing, "", _txtSearch.Text.Trim())
        ' A non-empty query returns at most 500 matches; an empty one loads all active items.
        _items = If(q.Length > 0, (New InventoryItemRepository(_provider)).Search(q, 500), (New InventoryItemRepository(_provider)).GetActive())
        Dim t = New DataTable()
        t.Columns.Add("Code", GetType(String))
        t.Columns.Add("Item", GetType(String))
        t.Columns.Add("Supplier part", GetType(String))
        t.Columns.Add("Condition", GetType(String))
        t.Columns.Add("QoH", GetType(String))
        t.Columns.Add("Reorder", GetType(String))
        t.Columns.Add("Avg cost", GetType(String))
        t.Columns.Add("Sell", GetType(String))
        For Each i In _items
            ' "0.##" shows up to two decimals without trailing zeros: 12.50 shows as "12.5" and 3
            ' as "3".
            t.Rows.Add(i.ItemCode, i.ItemName, i.SupplierPartNumber, i.PartCondition,
                       i.QuantityOnHand.ToString("0.##"), i.ReorderLevel.ToString("0.##"),
                       Money.Naira(i.AverageCost), Money.Naira(i.SellingPrice))
        Next
        _grid.DataSource = t
        ' The valuation comes from a separate service call, not from _items. So a search changes
        ' the item count in brackets but not the amount.
        _lblVal.Text = "Valuation at cost: " & Money.Naira(New InventoryQueryService(_provider).ValuationAtCost()) _
                       & "   (" & _items.Count & " items)"
    End Sub

    Private Sub NewItem()
        ' Id 0 opens the editor in new-item mode.
        Using dlg = New frmInventoryItemEdit(_provider, _guard, 0, _actorUserId, _actorName)
            If dlg.ShowDialog(Me) = DialogResult.OK Then RefreshList()
        End Using
    End Sub

    Private Sub EditSelected()
        If _grid.CurrentRow Is Nothing Then Return
        Dim view = TryCast(_grid.CurrentRow.DataBoundItem, DataRowView)
        ' The table's own row index is used rather than the grid index. Sorting the grid by a
        ' column reorders the view but not the table, and the table keeps the order of _items. The
        ' grid index is only used when the row is not bound to a DataRowView.
        Dim index As Integer = If(view Is Nothing, _grid.CurrentRow.Index, view.Row.Table.Rows.IndexOf(view.Row))
        ' A row with no matching item is ignored instead of indexing past the list.
        If index < 0 OrElse index >= _items.Count Then Return
        Dim id As Long = _items(index).InventoryItemId
        Using dlg = New frmInventoryItemEdit(_provider, _guard, id, _actorUserId, _actorName)
            If dlg.ShowDialog(Me) = DialogResult.OK Then RefreshList()
        End Using
    End Sub

    ' test helpers
    Friend Sub TestSearch(term As String)
        UiInteractable.Guard(_txtSearch, "frmInventory.TestSearch", False)
        ' Setting the text raises TextChanged, so the grid and _items refresh just as if the user
        ' had typed.
        _txtSearch.Text = term
    End Sub
    Friend ReadOnly Property TestVisibleCount As Integer
        Get
            ' Counts the list from the latest refresh, which has one entry per grid row.
            Return _items.Count
        End Get
    End Property
End Class
