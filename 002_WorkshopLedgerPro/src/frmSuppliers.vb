Imports System.Drawing
Imports System.Windows.Forms
Imports WorkshopLedgerPro.Licensing

''' <summary>
''' Read-only list of active suppliers. Double-click opens the editor for that row and New opens an
''' empty one. The list reloads only when the editor returns OK.
''' </summary>
Public Class frmSuppliers

    Private ReadOnly _provider As IDbProvider
    Private ReadOnly _guard As AccessGuard
    ''' <summary>
    ''' Suppliers in table row order, used to map a selected row back to its id.
    ''' </summary>
    Private _rows As List(Of Supplier)

    Public Sub New(provider As IDbProvider, guard As AccessGuard)
        _provider = provider
        _guard = guard
        BuildUi()
    End Sub

    Private Sub BuildUi()
        Me.Text = "Suppliers"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(680, 460)
        Font = UiTheme.BaseFont

        Dim content As New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(0, 8, 0, 0)}
        _grid = New DataGridView With {
            .Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False,
            .RowHeadersVisible = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        }
        AddHandler _grid.CellDoubleClick, Sub(s, e) If e.RowIndex >= 0 Then EditSelected()
        content.Controls.Add(_grid)
        ' The header added later docks at the top first, and this panel, added first, fills the
        ' space below it.
        Me.Controls.Add(content)

        Dim header As New Panel With {.Dock = DockStyle.Top, .Height = 40, .BackColor = Color.FromArgb(37, 47, 63)}
        Dim btnNew As New Button With {.Text = "New", .Dock = DockStyle.Right, .Width = 80, .FlatStyle = FlatStyle.Flat, .ForeColor = Color.White, .BackColor = Color.FromArgb(52, 66, 88)}
        btnNew.FlatAppearance.BorderSize = 0
        AddHandler btnNew.Click, Sub(s, e) NewSupplier()
        ' The hint label is added first, so it fills the space left of the New button docked on
        ' the right.
        header.Controls.Add(New Label With {.Text = "  Double-click to edit", .Dock = DockStyle.Fill, .ForeColor = Color.White, .TextAlign = ContentAlignment.MiddleLeft})
        header.Controls.Add(btnNew)
        Me.Controls.Add(header)
    End Sub

    Private Sub frmSuppliers_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        RefreshList()
    End Sub

    Private Sub RefreshList()
        ' The list is reloaded from the database each time, so changes made in the editor appear
        ' after it closes.
        _rows = (New SupplierRepository(_provider)).GetActive()
        Dim t = New DataTable()
        t.Columns.Add("Name", GetType(String))
        t.Columns.Add("Contact", GetType(String))
        t.Columns.Add("Phone", GetType(String))
        t.Columns.Add("Market", GetType(String))
        For Each s In _rows
            t.Rows.Add(s.SupplierName, s.ContactPerson, s.PhoneNumber, s.Market)
        Next
        _grid.DataSource = t
    End Sub

    Private Sub NewSupplier()
        ' Id 0 opens the editor in new-supplier mode.
        Using dlg = New frmSupplierEdit(_provider, _guard, 0)
            If dlg.ShowDialog(Me) = DialogResult.OK Then RefreshList()
        End Using
    End Sub

    Private Sub EditSelected()
        If _grid.CurrentRow Is Nothing Then Return
        Dim view = TryCast(_grid.CurrentRow.DataBoundItem, DataRowView)
        ' Uses the underlying table's row index, so a grid sorted by a column still maps to the
        ' right supplier.
        Dim index As Integer = If(view Is Nothing, _grid.CurrentRow.Index, view.Row.Table.Rows.IndexOf(view.Row))
        ' Returns quietly when the row has no matching supplier.
        If index < 0 OrElse index >= _rows.Count Then Return
        Dim id As Long = _rows(index).SupplierId
        Using dlg = New frmSupplierEdit(_provider, _guard, id)
            If dlg.ShowDialog(Me) = DialogResult.OK Then RefreshList()
        End Using
    End Sub
End Class
