Option Strict On
Option Explicit On
Imports System.Windows.Forms
Imports WorkshopLedgerPro.Licensing
''' <summary>Receive stock. Pick a part, enter qty + unit cost,
''' optional supplier; Receive posts the lines.</summary>
Public Class frmStockReceive
    Inherits ThemedForm

    ''' <summary>
    ''' Handed to every repository and service the form creates, so they all work against the same
    ''' data source.
    ''' </summary>
    Private ReadOnly _provider As IDbProvider
    ''' <summary>
    ''' May be Nothing, and then OnReceive makes no permission check.
    ''' </summary>
    Private ReadOnly _guard As AccessGuard
    ''' <summary>
    ''' Passed unchanged with _actorName to InventoryService.Receive.
    ''' </summary>
    Private ReadOnly _actorUserId As Long?
    Private ReadOnly _actorName As String

    Private _cboSupplier As ComboBox
    Private _txtQty As TextBox
    Private _txtCost As TextBox
    Private _btnPick As Button
    Private _lblPicked As Label
    Private _grid As DataGridView
    Private _lblInfo As Label

    ''' <summary>
    ''' Kept in the same order as the supplier combo entries that follow the leading "(none)" entry,
    ''' so combo index i maps to _suppliers(i - 1).
    ''' </summary>
    Private _suppliers As List(Of Supplier)
    ''' <summary>
    ''' Holds the last part chosen in the picker. It is kept after Add line, so pressing Add line
    ''' again adds another row for the same part.
    ''' </summary>
    Private _pickedItem As InventoryItem

    Public Sub New(provider As IDbProvider, guard As AccessGuard, actorUserId As Long?, actorName As String)
        _provider = provider : _guard = guard
        _actorUserId = actorUserId : _actorName = actorName
        BuildUi()
    End Sub

    ''' <summary>
    ''' The fill panel is added first, then the top and bottom panels. Windows Forms docks controls
    ''' in reverse order of adding, so the top and bottom panels claim their edges and the grid
    ''' takes the space left between them.
    ''' </summary>
    Private Sub BuildUi()
        Text = "Receive Stock"
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(620, 470)
        Font = UiTheme.BaseFont

        Dim centrePanel As New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(0, 8, 0, 0)}
        _grid = New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True,
                                       .AllowUserToAddRows = False, .RowHeadersVisible = False,
                                       .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        _grid.Columns.Add("ItemId", "ItemId")
        _grid.Columns.Add("Item", "Item")
        _grid.Columns.Add("Qty", "Qty")
        _grid.Columns.Add("Cost", "Unit cost (₦)")
        ' This hidden column carries the id that OnReceive posts. The visible Item column is for
        ' display only.
        _grid.Columns("ItemId").Visible = False
        centrePanel.Controls.Add(_grid)
        Controls.Add(centrePanel)

        Dim supplierPanel As New Panel With {.Dock = DockStyle.Top, .Height = 108}
        supplierPanel.Controls.Add(New Label With {.Text = "Supplier", .Location = New Point(10, 10), .AutoSize = True})
        _cboSupplier = New ComboBox With {.Location = New Point(84, 8), .Width = 240, .DropDownStyle = ComboBoxStyle.DropDownList}
        supplierPanel.Controls.Add(_cboSupplier)
        _btnPick = New Button With {.Text = "Pick part…", .Location = New Point(10, 40), .Size = New Size(110, 28)}
        AddHandler _btnPick.Click, Sub() PickPart()
        _lblPicked = New Label With {.Text = "(no part selected)", .Location = New Point(128, 44), .AutoSize = True,
                                     .ForeColor = Color.DimGray}
        supplierPanel.Controls.AddRange(New Control() {_btnPick, _lblPicked})

        supplierPanel.Controls.Add(New Label With {.Text = "Qty", .Location = New Point(10, 76), .AutoSize = True})
        _txtQty = New TextBox With {.Location = New Point(50, 74), .Width = 60, .Text = "1"}
        supplierPanel.Controls.Add(_txtQty)
        supplierPanel.Controls.Add(New Label With {.Text = "Cost", .Location = New Point(122, 76), .AutoSize = True})
        _txtCost = New TextBox With {.Location = New Point(166, 74), .Width = 80, .Text = "0"}
        supplierPanel.Controls.Add(_txtCost)

        Dim btnAdd As New Button With {.Text = "Add line", .Location = New Point(260, 72), .Size = New Size(90, 28)}
        AddHandler btnAdd.Click, Sub() AddLine()
        supplierPanel.Controls.Add(btnAdd)
        Controls.Add(supplierPanel)

        Dim bottomPanel As New Panel With {.Dock = DockStyle.Bottom, .AutoSize = True,
                                           .AutoSizeMode = AutoSizeMode.GrowAndShrink, .Padding = New Padding(10, 8, 10, 10)}
        _lblInfo = New Label With {.Location = New Point(0, 6), .Size = New Size(430, 20), .ForeColor = Color.DimGray}
        bottomPanel.Controls.Add(_lblInfo)
        Dim btnReceive As New Button With {.Text = "Receive", .Location = New Point(490, 2), .Size = New Size(100, 32)}
        AddHandler btnReceive.Click, AddressOf OnReceive
        bottomPanel.Controls.Add(btnReceive)
        Controls.Add(bottomPanel)
    End Sub

    ''' <summary>
    ''' Suppliers are loaded when the form loads, not in the constructor. TestInit calls this
    ''' handler directly to do the same load.
    ''' </summary>
    Private Sub frmStockReceive_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        _suppliers = (New SupplierRepository(_provider)).GetActive()
        _cboSupplier.Items.Add("(none)")
        For Each s In _suppliers : _cboSupplier.Items.Add(s.SupplierName) : Next
        _cboSupplier.SelectedIndex = 0
    End Sub

    Private Sub PickPart()
        Using pick As New frmPartPicker(_provider)
            ' Cancelling, or a pick with no item, leaves the previous selection and label in
            ' place.
            If pick.ShowDialog(Me) <> DialogResult.OK OrElse pick.PickedItem Is Nothing Then Return
            _pickedItem = pick.PickedItem
            _lblPicked.Text = _pickedItem.ItemCode & "  " & _pickedItem.ItemName
            _lblPicked.ForeColor = UiTheme.Ink
        End Using
    End Sub

    ''' <summary>
    ''' Parses quantity and cost from the boxes and appends one grid row. Until OnReceive reads the
    ''' grid back, the grid is the only store of lines.
    ''' </summary>
    Private Sub AddLine()
        If _pickedItem Is Nothing Then _lblInfo.Text = "Pick a part first." : Return
        Dim qty, cost As Decimal
        ' Text that doesn't parse leaves the value at 0. A bad quantity is then rejected by the
        ' check below, while a bad cost becomes a 0 unit cost.
        Decimal.TryParse(_txtQty.Text.Trim(), qty)
        Decimal.TryParse(_txtCost.Text.Trim(), cost)
        If qty <= 0 Then _lblInfo.Text = "Quantity must be greater than zero." : Return
        ' Values are stored as strings rounded to two places, so a cost of 12.345 shows as
        ' "12.35". That rounded text is what OnReceive parses and posts.
        _grid.Rows.Add(_pickedItem.InventoryItemId, _pickedItem.ItemName,
                       qty.ToString("0.##"), cost.ToString("0.##"))
    End Sub

    ''' <summary>
    ''' Rebuilds a StockReceipt from the grid rows and posts all of them in one Receive call.
    ''' </summary>
    Private Sub OnReceive(sender As Object, e As EventArgs)
        If _guard IsNot Nothing AndAlso Not _guard.CanAccess("Inventory.Receive") Then
            _lblInfo.Text = "You do not have permission to receive stock." : Return
        End If
        Dim r As New StockReceipt()
        ' SelectedIndex 0 is "(none)" and leaves SupplierId unset. Index 3, for example, picks
        ' _suppliers(2).
        If _cboSupplier.SelectedIndex > 0 Then r.SupplierId = _suppliers(_cboSupplier.SelectedIndex - 1).SupplierId
        For Each row As DataGridViewRow In _grid.Rows
            If row.IsNewRow Then Continue For
            Dim id = row.Cells("ItemId").Value
            If id Is Nothing OrElse IsDBNull(id) Then Continue For
            Dim qty, cost As Decimal
            Decimal.TryParse(Convert.ToString(row.Cells("Qty").Value), qty)
            Decimal.TryParse(Convert.ToString(row.Cells("Cost").Value), cost)
            r.Lines.Add(New StockReceiptLine With {
                .InventoryItemId = Convert.ToInt64(id), .Quantity = qty, .UnitCost = cost})
        Next
        If r.Lines.Count = 0 Then _lblInfo.Text = "Add at least one line." : Return
        ' On success the form closes with OK. On failure the message is shown and the grid keeps
        ' its rows, so Receive can be pressed again.
        Try
            Dim svc As New InventoryService(_provider)
            svc.Receive(r, _actorUserId, _actorName)
            _lblInfo.Text = "Stock received."
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            _lblInfo.Text = ex.Message
        End Try
    End Sub

#Region "Test seams"
    Friend Sub TestInit()
        frmStockReceive_Load(Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Drives the same AddLine and OnReceive path as the buttons, with quantity and cost written as
    ''' invariant-culture text. supplierIndex uses combo indexing, so 0 means no supplier.
    ''' </summary>
    Friend Sub TestReceiveOne(supplierIndex As Integer, itemId As Long, qty As Decimal, cost As Decimal)
        _cboSupplier.SelectedIndex = supplierIndex
        Dim itemRepo As New InventoryItemRepository(_provider)
        _pickedItem = itemRepo.GetById(itemId)
        _txtQty.Text = qty.ToString(Globalization.CultureInfo.CurrentCulture)
        _txtCost.Text = cost.ToString(Globalization.CultureInfo.CurrentCulture)
        AddLine()
        OnReceive(Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' True only after OnReceive has posted the receipt and set the dialog result.
    ''' </summary>
    Friend ReadOnly Property TestReceived As Boolean
        Get
            Return DialogResult = DialogResult.OK
        End Get
    End Property
    Friend ReadOnly Property TestError As String
        Get
            Return _lblInfo.Text
        End Get
    End Property
#End Region
End Class
