''' <summary>
''' The tiles are built once on Load; the figures are not refreshed while the form stays open.
''' </summary>
Public Class frmDashboard
    Inherits ThemedForm

    Private ReadOnly _provider As IDbProvider
    Private ReadOnly _guard As Licensing.AccessGuard
    Private _flow As FlowLayoutPanel

    Public Sub New(provider As IDbProvider, guard As Licensing.AccessGuard)
        _provider = provider
        _guard = guard
        BuildUi()
    End Sub

    Private Sub BuildUi()
        Text = "Dashboard"
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Drawing.Size(640, 320)
        Font = UiTheme.BaseFont
        _flow = New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .Padding = New Padding(16), .BackColor = Drawing.Color.White}
        Me.Controls.Add(_flow)
    End Sub

    Private Sub frmDashboard_Load(sender As Object, e As EventArgs) _
            Handles MyBase.Load
        ' Today is taken as a local date and turned into UTC bounds, so payments are matched
        ' against the local day's start and end.
        Dim todayLocal = Date.Today.ToString("yyyy-MM-dd")
        Dim fromUtc As String = Nothing, toUtc As String = Nothing
        DateRangeHelper.UtcBoundsForLocalDay(todayLocal, fromUtc, toUtc, Nothing)

        ' A row counts as open when its status is anything other than Closed or Cancelled; under
        ' SQL's NOT IN rules a NULL status is not counted.
        Dim openJobs = Convert.ToInt32(Scalar("SELECT COUNT(*) FROM tblJobCards WHERE CurrentStatus NOT IN ('Closed', 'Cancelled')"))
        ' The half-open range counts a payment on the midnight boundary in only one day; voided
        ' payments are left out, and a day with none gives NULL, which Scalar turns into 0.
        Dim todaySales = Scalar("SELECT SUM(Amount) FROM tblPayments WHERE IsVoided = 0 AND PaymentDate >= @a AND PaymentDate < @b", fromUtc, toUtc)
        Dim receivables = New BillingQueryService(_provider).TotalOutstanding()
        Dim lowStock = New InventoryQueryService(_provider).LowStock().Count

        Tile("Open jobs", openJobs.ToString(), Drawing.Color.FromArgb(52, 66, 88))
        Tile("Today's sales", Money.Naira(todaySales), Drawing.Color.FromArgb(39, 121, 78))
        ' Total WIP needs JobCosting.View; it is hidden otherwise.
        Dim canSeeWip = (_guard Is Nothing OrElse _guard.CanAccess("JobCosting.View"))
        ' When WIP is hidden, GetTotalWip is never called and the tile shows a dash.
        Tile("Total WIP", If(canSeeWip, Money.Naira(New JobCostService(_provider).GetTotalWip()), "—"), Drawing.Color.FromArgb(120, 80, 40))
        Tile("Debtors", Money.Naira(receivables), Drawing.Color.FromArgb(150, 60, 60))
        Tile("Low stock items", lowStock.ToString(), Drawing.Color.FromArgb(80, 80, 110))
    End Sub

    Private Sub Tile(caption As String, value As String, back As Drawing.Color)
        ' Each tile takes 200 pixels with its margins; 640 wide minus 32 of padding leaves 608, so
        ' three tiles fit per row and the five tiles make two rows.
        Dim p As New Panel() With {.Size = New Drawing.Size(180, 96), .Margin = New Padding(10), .BackColor = back}
        p.Controls.Add(New Label() With {.Text = value, .Dock = DockStyle.Fill, .ForeColor = Drawing.Color.White, .Font = New Drawing.Font("Segoe UI", 16, Drawing.FontStyle.Bold), .TextAlign = Drawing.ContentAlignment.MiddleCenter})
        ' The caption is added after the Fill value label, so it docks first, takes the bottom 26
        ' pixels, and leaves the value label the rest.
        p.Controls.Add(New Label() With {.Text = caption, .Dock = DockStyle.Bottom, .Height = 26, .ForeColor = Drawing.Color.White, .TextAlign = Drawing.ContentAlignment.MiddleCenter})
        _flow.Controls.Add(p)
    End Sub

    ''' <summary>
    ''' Nothing and DBNull both become 0D, so an empty table or a SUM over no rows reads as zero
    ''' instead of throwing.
    ''' </summary>
    Private Function Scalar(sql As String, ParamArray params() As Object) As Decimal
        Dim v = _provider.ExecuteScalar(sql, params)
        If v Is Nothing OrElse Convert.IsDBNull(v) Then Return 0D
        Return Convert.ToDecimal(v)
    End Function

End Class
