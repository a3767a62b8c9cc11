' ============================================================
' UI/Inventory/frmLowStock.vb
' ============================================================
Option Strict On
Option Explicit On

Imports WorkshopLedgerPro.Licensing

''' <summary>
''' Low-stock report: items at/below their reorder level plus the
''' warehouse valuation at cost.
''' </summary>
Public Class frmLowStock
    Inherits ThemedForm

    Private ReadOnly _provider As IDbProvider
    Private ReadOnly _guard As AccessGuard

    Public Sub New(ByVal provider As IDbProvider, ByVal guard As AccessGuard)
        _provider = provider
        _guard = guard
        BuildUi()
    End Sub

    Private Sub BuildUi()
        Me.Text = "Low Stock & Valuation"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(680, 440)
        Me.Font = UiTheme.BaseFont

        ' The Fill panel is added before the Top header, so the header is docked first and the
        ' grid takes only the space left below it.
        Dim pnl = New Panel() With {.Dock = DockStyle.Fill, .Padding = New Padding(0, 8, 0, 0)}
        _grid = New DataGridView() With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False,
                                         .RowHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        pnl.Controls.Add(_grid)
        Me.Controls.Add(pnl)

        Dim hdr = New Panel() With {.Dock = DockStyle.Top, .Height = 40, .BackColor = Color.FromArgb(37, 47, 63)}
        _lblVal = New Label() With {.Dock = DockStyle.Fill, .ForeColor = Color.White, .TextAlign = ContentAlignment.MiddleLeft,
                                    .Padding = New Padding(10, 0, 0, 0)}
        hdr.Controls.Add(_lblVal)
        Me.Controls.Add(hdr)
    End Sub

    Private Sub frmLowStock_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Dim svc As New InventoryQueryService(_provider)
        ' Every column is typed String because the values are preformatted for display before they
        ' go into the table.
        Dim dt = New DataTable()
        dt.Columns.Add("Item", GetType(String))
        dt.Columns.Add("QoH", GetType(String))
        dt.Columns.Add("Reorder", GetType(String))
        dt.Columns.Add("Avg cost", GetType(String))
        Dim listed = svc.LowStock()
        For Each it In listed
            ' Quantities show up to two decimals: 4 shows "4" and 3.456 shows "3.46". Average cost
            ' goes through Money.Naira.
            dt.Rows.Add(it.ItemName, it.QuantityOnHand.ToString("0.##"), it.ReorderLevel.ToString("0.##"), Money.Naira(it.AverageCost))
        Next
        _grid.DataSource = dt
        ' The valuation is a second query on the same service and is not summed from the rows
        ' listed above. The count is the number of low-stock items returned.
        _lblVal.Text = "Low-stock items: " & listed.Count & "     Total valuation at cost: " & Money.Naira(svc.ValuationAtCost())
    End Sub

    Friend Sub TestInit()
        frmLowStock_Load(Nothing, EventArgs.Empty)
    End Sub
    Friend ReadOnly Property TestRowCount As Integer
        Get
            ' Returns zero until Load or TestInit has bound the table.
            If _grid.DataSource IsNot Nothing Then
                Return DirectCast(_grid.DataSource, DataTable).Rows.Count
            End If
            Return 0
        End Get
    End Property
End Class
