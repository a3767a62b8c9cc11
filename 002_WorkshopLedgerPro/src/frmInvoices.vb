Public Class frmInvoices
    Inherits ThemedForm

    Private ReadOnly _provider As IDbProvider
    ''' <summary>
    ''' Not checked on this form; it is only handed on to frmInvoiceView.
    ''' </summary>
    Private ReadOnly _guard As WorkshopLedgerPro.Licensing.AccessGuard
    Private ReadOnly _actorUserId As Long?
    Private ReadOnly _actorName As String

    ''' <summary>
    ''' Bound to a DataTable rebuilt on every load, including a hidden InvoiceId column that OnOpen
    ''' reads.
    ''' </summary>
    Private _grid As DataGridView

    Public Sub New(provider As IDbProvider, guard As WorkshopLedgerPro.Licensing.AccessGuard, _
                   actorUserId As Long?, actorName As String)
        _provider = provider
        _guard = guard
        _actorUserId = actorUserId
        _actorName = actorName
        BuildUi()
    End Sub

    Private Sub BuildUi()
        Me.Text = "Invoices"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(760, 460)
        Me.Font = UiTheme.BaseFont

        Dim body As New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(0, 8, 0, 0)}
        _grid = New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, _
                                       .RowHeadersVisible = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, _
                                       .MultiSelect = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        ' A double-click opens the invoice of the current row.
        AddHandler _grid.CellDoubleClick, AddressOf OnOpen
        body.Controls.Add(_grid)
        Me.Controls.Add(body)

        Dim actions As New Panel With {.Dock = DockStyle.Top, .Height = 44}
        Dim btnSale As New Button With {.Text = "New parts sale", .Location = New Point(8, 7), .Size = New Size(140, 30)}
        AddHandler btnSale.Click, AddressOf OnNewSale
        Dim hint As New Label With {.Text = "   Double-click an invoice to open it", .Location = New Point(156, 7), _
                                    .Size = New Size(400, 30), .TextAlign = ContentAlignment.MiddleLeft, _
                                    .ForeColor = Color.DimGray}
        actions.Controls.AddRange(New Control() {btnSale, hint})
        Me.Controls.Add(actions)
    End Sub

    Private Sub OnNewSale(sender As Object, e As EventArgs)
        Dim cid As Long
        ' Only the picked customer id is taken from this picker.
        Using pick As New frmPickCustomerVehicle(_provider, _actorUserId, _actorName, True)
            ' Cancelling the picker ends the sale before any invoice view opens.
            If pick.ShowDialog(Me) <> DialogResult.OK Then Return
            cid = pick.PickedCustomerId
        End Using
        ' Zero means no customer was picked, so no invoice view is shown.
        If cid = 0 Then Return
        ' Passes 0 in the invoice-id position together with the picked customer id.
        Using v As New frmInvoiceView(_provider, _guard, 0, cid, _actorUserId, _actorName)
            ' The grid reloads only when the invoice view closes with OK.
            If v.ShowDialog(Me) = DialogResult.OK Then frmInvoices_Load(Nothing, Nothing)
        End Using
    End Sub

    Private Sub frmInvoices_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Newest invoices come first by InvoiceId; the INNER JOIN leaves out invoices whose
        ' customer row is missing.
        Dim src As DataTable = _provider.ExecuteQuery( _
            "SELECT i.InvoiceId AS InvoiceId, i.InvoiceNumber AS InvoiceNumber, c.FullName AS Customer, " & _
            "i.InvoiceDate AS InvoiceDate, i.TotalAmount AS TotalAmount, i.AmountPaid AS AmountPaid, " & _
            "i.InvoiceStatus AS InvoiceStatus " & _
            "FROM tblInvoices i INNER JOIN tblCustomers c ON c.CustomerId = i.CustomerId " & _
            "ORDER BY i.InvoiceId DESC")
        Dim dt As New DataTable()
        dt.Columns.Add("InvoiceId", GetType(Long))
        dt.Columns.Add("Number", GetType(String))
        dt.Columns.Add("Customer", GetType(String))
        dt.Columns.Add("Date", GetType(String))
        dt.Columns.Add("Total", GetType(String))
        dt.Columns.Add("Paid", GetType(String))
        dt.Columns.Add("Balance", GetType(String))
        dt.Columns.Add("Status", GetType(String))
        For Each r As DataRow In src.Rows
            Dim total As Decimal = RowMap.GetDecimal(r, "TotalAmount")
            Dim paid As Decimal = RowMap.GetDecimal(r, "AmountPaid")
            ' Balance is derived, not stored: TotalAmount minus AmountPaid, e.g. 50,000 total and
            ' 20,000 paid shows 30,000, and an overpayment shows a negative figure.
            dt.Rows.Add(RowMap.GetLong(r, "InvoiceId"), RowMap.GetString(r, "InvoiceNumber"), _
                        RowMap.GetString(r, "Customer"), ShortDate(RowMap.GetString(r, "InvoiceDate")), _
                        Money.Naira(total), Money.Naira(paid), Money.Naira(total - paid), _
                        RowMap.GetString(r, "InvoiceStatus"))
        Next
        _grid.DataSource = dt
        ' InvoiceId stays in the table so OnOpen can read it, but it is hidden from view.
        If _grid.Columns.Contains("InvoiceId") Then _grid.Columns("InvoiceId").Visible = False
    End Sub

    Private Sub OnOpen(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex < 0 Then Return
        If _grid.CurrentRow Is Nothing Then Return
        ' The id is read by column name from the current row, not looked up by row position.
        Dim id As Object = _grid.CurrentRow.Cells("InvoiceId").Value
        If id Is Nothing OrElse Convert.IsDBNull(id) Then Return
        ' This constructor call passes the invoice id and no customer id.
        Using view As New frmInvoiceView(_provider, _guard, Convert.ToInt64(id), _actorUserId, _actorName)
            view.ShowDialog(Me)
        End Using
        ' Reloads after every close, whatever the dialog result, so paid amounts and balances
        ' reflect any edits.
        frmInvoices_Load(Nothing, Nothing)
    End Sub

    Private Shared Function ShortDate(iso As String) As String
        ' Invoice dates arrive as strings and are shown date-only through
        ' UiTheme.FriendlyDateOnly.
        Return UiTheme.FriendlyDateOnly(iso)
    End Function
End Class
