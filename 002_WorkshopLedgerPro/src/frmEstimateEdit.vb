Imports System.Globalization

''' <summary>
''' The estimate editor and viewer. With openExisting False the id is a job card id and the form
''' starts as an editable new estimate for that job; with True the id is a saved estimate, shown
''' read-only with approve, reject, convert, print, WhatsApp, email and revise actions. A revise
''' (Supersede) turns the open estimate's lines into an editable copy; saving it writes a new Draft
''' and the view stays on the now Superseded original. BuildUi runs in the constructor, before
''' Load, so every control exists by the time Load fills it and the test seams touch it.
''' </summary>
Public Class frmEstimateEdit
    Inherits ThemedForm

    ''' <summary>
    ''' Shared by every repository and service the form creates. Each action builds a fresh
    ''' service on this provider rather than holding one.
    ''' </summary>
    Private ReadOnly _provider As IDbProvider
    Private ReadOnly _tax As TaxService
    ''' <summary>
    ''' May be Nothing. The form's own checks then allow every action; EstimateService still refuses
    ''' a discount without a guard.
    ''' </summary>
    Private ReadOnly _guard As Licensing.AccessGuard
    Private ReadOnly _actorUserId As Long?
    Private ReadOnly _actorName As String
    ''' <summary>
    ''' True when the id given to the constructor is an estimate id, False when it is a job card
    ''' id. It fixes the grid's starting AllowUserToAddRows, which Load must leave unchanged.
    ''' </summary>
    Private ReadOnly _openExisting As Boolean
    ''' <summary>
    ''' The job the estimate belongs to: given directly in new mode, read from the estimate
    ''' otherwise.
    ''' </summary>
    Private _jobCardId As Long
    ''' <summary>
    ''' The estimate on view. 0 until a new estimate is saved. A supersede does not move it: the
    ''' view stays on the original, which is then Superseded.
    ''' </summary>
    Private _estimateId As Long
    ''' <summary>Set by LoadEstimate; Nothing while nothing is saved or the id is unknown.</summary>
    Private _estimate As Estimate
    ''' <summary>True between Revise and Save revision; nothing is written in that state.</summary>
    Private _revising As Boolean
    ''' <summary>The Draft written by the last Save revision.</summary>
    Private _lastRevisionId As Long
    ''' <summary>
    ''' The invoice made from this estimate in this session. Above 0 it disables Convert, so one
    ''' approval is not invoiced twice from the same window.
    ''' </summary>
    Private _invoiceId As Long

    Private _grid As DataGridView
    Private _cboService As ComboBox
    Private _btnAddLabour As Button
    Private _btnAddPart As Button
    ''' <summary>
    ''' Parallel to the combo's items: the combo's SelectedIndex is used directly as an index into
    ''' this list, so PopulateServices rebuilds both together.
    ''' </summary>
    Private _services As List(Of ServiceCatalogueItem)
    Private _lblTotals As Label
    Private _txtDiscount As TextBox
    Private _txtApprover As TextBox
    Private _cboChannel As ComboBox
    Private _lblInfo As Label
    Private _btnBuild As Button
    Private _btnApprove As Button
    Private _btnReject As Button
    Private _btnConvert As Button
    Private _btnRevise As Button
    Private _btnPrint As Button
    Private _btnWhatsApp As Button
    Private _btnEmail As Button

    Public Sub New(provider As IDbProvider, guard As Licensing.AccessGuard, id As Long, actorUserId As Long?, actorName As String, Optional openExisting As Boolean = False)
        _provider = provider : _guard = guard : _actorUserId = actorUserId : _actorName = actorName
        _openExisting = openExisting
        If openExisting Then _estimateId = id Else _jobCardId = id
        _tax = New TaxService(provider)
        BuildUi()
    End Sub

    Private Sub BuildUi()
        Text = If(_openExisting, "Estimate", "New estimate")
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(800, 600)
        Font = UiTheme.BaseFont

        Dim mid As New Panel() With {.Dock = DockStyle.Fill, .Padding = New Padding(0, 8, 0, 0)}
        _grid = New DataGridView() With {.Dock = DockStyle.Fill, .RowHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        ' These column names are the keys AddLineRow, ReadLines, RecalcTotals and the test seams
        ' read by. Qty and Unit hold invariant "0.##" text; Amount is display text only.
        _grid.Columns.Add("Description", "Description")
        _grid.Columns.Add("Qty", "Qty")
        _grid.Columns.Add("Unit", "Unit (₦)")
        _grid.Columns.Add("Amount", "Amount (₦)")
        _grid.Columns.Add("Type", "Type")
        _grid.Columns("Description").FillWeight = 200
        _grid.Columns("Qty").FillWeight = 50
        _grid.Columns("Unit").FillWeight = 90
        _grid.Columns("Amount").FillWeight = 100
        _grid.Columns("Type").FillWeight = 70
        ' Hidden carrier for the inventory id of a part line, so the saved line stays linked to
        ' stock.
        _grid.Columns.Add("ItemId", "ItemId")
        _grid.Columns("ItemId").Visible = False
        ' A new estimate is typed into the grid (the placeholder row is the free line); a saved
        ' one opens read-only. Load keeps this value; only Revise and Save change it later.
        _grid.AllowUserToAddRows = Not _openExisting
        _grid.ReadOnly = _openExisting
        AddHandler _grid.CellValueChanged, AddressOf OnCellValueChanged
        mid.Controls.Add(_grid) : Controls.Add(mid)

        ' Added after the Fill panel, so this top-docked bar takes its strip first.
        Dim addBar As New Panel() With {.Dock = DockStyle.Top, .Height = 44}
        addBar.Controls.Add(New Label() With {.Text = "Labour", .Location = New Point(10, 12), .AutoSize = True})
        ' DropDownList allows only price-book entries, keeping item positions aligned with
        ' _services.
        _cboService = New ComboBox() With {.Location = New Point(90, 8), .Width = 330, .DropDownStyle = ComboBoxStyle.DropDownList}
        _btnAddLabour = New Button() With {.Text = "Add labour", .Location = New Point(430, 6), .Size = New Size(130, 30)}
        AddHandler _btnAddLabour.Click, AddressOf OnAddLabour
        _btnAddPart = New Button() With {.Text = "Add part…", .Location = New Point(570, 6), .Size = New Size(130, 30)}
        AddHandler _btnAddPart.Click, AddressOf OnAddPart
        addBar.Controls.AddRange(New Control() {_cboService, _btnAddLabour, _btnAddPart})
        Controls.Add(addBar)

        ' AutoSize lets the panel grow to hold everything down to the second button row.
        Dim bottom As New Panel() With {.Dock = DockStyle.Bottom, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .Padding = New Padding(0, 4, 0, 12)}
        bottom.Controls.Add(New Label() With {.Text = "Discount (₦)", .Location = New Point(10, 12), .AutoSize = True})
        ' Starts at "0". Text that does not parse counts as no discount. The permission for a
        ' discount is checked by EstimateService when the estimate is saved.
        _txtDiscount = New TextBox() With {.Location = New Point(130, 9), .Width = 100, .Text = "0"}
        AddHandler _txtDiscount.TextChanged, Sub(s, e) RecalcTotals()
        bottom.Controls.Add(New Label() With {.Text = "Approved by", .Location = New Point(10, 48), .AutoSize = True})
        _txtApprover = New TextBox() With {.Location = New Point(130, 45), .Width = 200}
        bottom.Controls.Add(New Label() With {.Text = "via", .Location = New Point(345, 48), .AutoSize = True})
        ' The service accepts only these exact channel names, so the list allows no free text.
        _cboChannel = New ComboBox() With {.Location = New Point(385, 44), .Width = 140, .DropDownStyle = ComboBoxStyle.DropDownList}
        _cboChannel.Items.AddRange(EstimateService.Channels)
        _cboChannel.SelectedIndex = 0
        bottom.Controls.AddRange(New Control() {_txtDiscount, _txtApprover, _cboChannel})

        ' A monospaced font keeps the padded captions, such as "Total:    ", lined up.
        _lblTotals = New Label() With {.Location = New Point(540, 8), .Size = New Size(250, 100), .Font = New Font("Consolas", 9.5F)}
        bottom.Controls.Add(_lblTotals)

        ' The single status line: refusals, validation messages and results. TestError reads it.
        _lblInfo = New Label() With {.Location = New Point(10, 112), .Size = New Size(780, 44), .ForeColor = Color.DimGray}
        bottom.Controls.Add(_lblInfo)

        ' Every button stays visible; ApplyState enables the ones the state and the guard allow.
        _btnBuild = New Button() With {.Text = "Save estimate", .Location = New Point(10, 162), .Size = New Size(150, 32)}
        _btnApprove = New Button() With {.Text = "Approve", .Location = New Point(170, 162), .Size = New Size(110, 32)}
        _btnReject = New Button() With {.Text = "Reject", .Location = New Point(290, 162), .Size = New Size(100, 32)}
        _btnConvert = New Button() With {.Text = "Convert to invoice", .Location = New Point(400, 162), .Size = New Size(180, 32)}
        _btnRevise = New Button() With {.Text = "Revise estimate…", .Location = New Point(10, 200), .Size = New Size(160, 32)}
        _btnPrint = New Button() With {.Text = "Print estimate", .Location = New Point(180, 200), .Size = New Size(150, 32)}
        _btnWhatsApp = New Button() With {.Text = "WhatsApp approval", .Location = New Point(340, 200), .Size = New Size(185, 32)}
        _btnEmail = New Button() With {.Text = "Email estimate", .Location = New Point(535, 200), .Size = New Size(150, 32)}
        AddHandler _btnBuild.Click, AddressOf OnBuild
        AddHandler _btnApprove.Click, AddressOf OnApprove
        AddHandler _btnReject.Click, AddressOf OnReject
        AddHandler _btnConvert.Click, AddressOf OnConvert
        AddHandler _btnRevise.Click, AddressOf OnRevise
        AddHandler _btnPrint.Click, AddressOf OnPrintEstimate
        AddHandler _btnWhatsApp.Click, AddressOf OnWhatsApp
        AddHandler _btnEmail.Click, AddressOf OnEmail
        bottom.Controls.AddRange(New Control() {_btnBuild, _btnApprove, _btnReject, _btnConvert, _btnRevise, _btnPrint, _btnWhatsApp, _btnEmail})
        Controls.Add(bottom)
    End Sub

    ''' <summary>
    ''' New mode checks the job and waits for lines; open mode loads the saved estimate. Either way
    ''' the grid keeps the AllowUserToAddRows the constructor gave it.
    ''' </summary>
    Private Sub frmEstimateEdit_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        PopulateServices()
        If _openExisting Then
            LoadEstimate()
        Else
            Dim job As JobCard = New JobCardRepository(_provider).GetById(_jobCardId)
            If job Is Nothing Then
                _lblInfo.Text = "Job card not found."
            Else
                Text = "New estimate   —   " & JobContext(job)
                _lblInfo.Text = "Add labour, parts or free lines, then Save estimate."
            End If
            ApplyState()
            RecalcTotals()
        End If
    End Sub

    ''' <summary>Load the Active labour price book into the add-labour dropdown.</summary>
    Private Sub PopulateServices()
        _services = New ServiceCatalogueRepository(_provider).GetActive()
        _cboService.Items.Clear()
        For Each s As ServiceCatalogueItem In _services
            _cboService.Items.Add(s.ServiceName & "  (" & Money.Naira(s.StandardLabourPrice) & ")")
        Next
        ' An empty price book leaves the index at -1, and OnAddLabour then does nothing.
        If _cboService.Items.Count > 0 Then _cboService.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Reads the estimate on view and shows its lines, approval and stored totals read-only.
    ''' </summary>
    Private Sub LoadEstimate()
        _estimate = New EstimateService(_provider).GetById(_estimateId)
        If _estimate Is Nothing Then
            _lblInfo.Text = "Estimate not found."
            ApplyState()
            Return
        End If
        _jobCardId = _estimate.JobCardId
        ' Read-only first, so the rows below are not treated as edits.
        ApplyState()
        _grid.Rows.Clear()
        For Each l As EstimateLine In New EstimateRepository(_provider).GetLines(_estimateId)
            AddLineRow(l)
        Next
        _txtDiscount.Text = _estimate.DiscountAmount.ToString("0.##", CultureInfo.InvariantCulture)
        _txtApprover.Text = If(_estimate.ApprovedByCustomerName, "")
        If _cboChannel.Items.Contains(If(_estimate.ApprovalChannel, "")) Then _cboChannel.SelectedItem = _estimate.ApprovalChannel
        ShowTotals(_estimate.Subtotal, _estimate.DiscountAmount, _estimate.VatAmount, _estimate.TotalAmount, 0D)
        Dim job As JobCard = New JobCardRepository(_provider).GetById(_jobCardId)
        Text = "Estimate " & _estimate.EstimateNumber & "  (" & _estimate.ApprovalStatus & ")" &
               If(job IsNot Nothing, "   —   " & JobContext(job), "")
    End Sub

    ''' <summary>"Job JC-… · make model plate", for the title.</summary>
    Private Function JobContext(job As JobCard) As String
        Dim v As Vehicle = New VehicleRepository(_provider).GetById(job.VehicleId)
        Dim cd As String = If(v IsNot Nothing, String.Join(" ", New String() {v.Make, v.Model, v.PlateNumber}).Trim(), "")
        Return ("Job " & job.JobCardNumber & If(cd.Length > 0, "  ·  " & cd, "")).Trim()
    End Function

    ''' <summary>
    ''' The current status: "Revising" while a revision is open, "New" before a new estimate is
    ''' saved, otherwise the saved ApprovalStatus.
    ''' </summary>
    Private ReadOnly Property CurrentStatus As String
        Get
            If _revising Then Return "Revising"
            If _estimate Is Nothing Then Return "New"
            Return _estimate.ApprovalStatus
        End Get
    End Property

    Private Function StatusIs(status As String) As Boolean
        Return String.Equals(CurrentStatus, status, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>Lines can be typed only in an unsaved new estimate or an open revision.</summary>
    Private ReadOnly Property IsEditable As Boolean
        Get
            Return (_estimateId <= 0 AndAlso Not _openExisting) OrElse _revising
        End Get
    End Property

    ''' <summary>With no guard, every key is allowed.</summary>
    Private Function Allowed(key As String) As Boolean
        Return _guard Is Nothing OrElse _guard.CanAccess(key)
    End Function

    ''' <summary>
    ''' Enables the grid, the add bar and each button for the current state and permissions. At
    ''' Load it sets the grid to the values the constructor already gave it.
    ''' </summary>
    Private Sub ApplyState()
        Dim editable As Boolean = IsEditable
        ' Leaving the placeholder row first lets it be removed when the grid locks.
        If Not editable AndAlso _grid.AllowUserToAddRows Then _grid.CurrentCell = Nothing
        _grid.ReadOnly = Not editable
        _grid.AllowUserToAddRows = editable
        If editable Then
            ' The type and amount of a line follow from how it was added and from Qty × Unit.
            _grid.Columns("Type").ReadOnly = True
            _grid.Columns("Amount").ReadOnly = True
        End If
        _cboService.Enabled = editable : _btnAddLabour.Enabled = editable : _btnAddPart.Enabled = editable
        ' A revision keeps the original's discount (EstimateService.Supersede), so the box is
        ' typed into only for a new estimate.
        _txtDiscount.ReadOnly = Not editable OrElse _revising
        _btnBuild.Text = If(_revising, "Save revision", "Save estimate")
        _btnBuild.Enabled = editable AndAlso Allowed("Estimates.Create")

        Dim saved As Boolean = _estimate IsNot Nothing AndAlso Not _revising
        Dim canDecide As Boolean = saved AndAlso StatusIs(EstimateService.Status.Draft) AndAlso Allowed("Estimates.Approve")
        _txtApprover.Enabled = canDecide : _cboChannel.Enabled = canDecide
        _btnApprove.Enabled = canDecide : _btnReject.Enabled = canDecide
        _btnConvert.Enabled = saved AndAlso _invoiceId <= 0 AndAlso StatusIs(EstimateService.Status.Approved) AndAlso Allowed("Invoices.Create")
        _btnRevise.Enabled = saved AndAlso Not StatusIs(EstimateService.Status.Superseded) AndAlso Allowed("Estimates.Create")
        ' Print works for every saved estimate; a Superseded one prints under its stamp.
        _btnPrint.Enabled = _estimate IsNot Nothing
        ' The WhatsApp message asks the customer to approve, so it is offered for a Draft only.
        _btnWhatsApp.Enabled = saved AndAlso StatusIs(EstimateService.Status.Draft) AndAlso Allowed("Messaging.Send")
        ' Email needs the mailbox configured and an address on file for the customer.
        _btnEmail.Enabled = saved AndAlso Not StatusIs(EstimateService.Status.Superseded) AndAlso Allowed("Messaging.Send") AndAlso EmailReady()
    End Sub

    Private Function EmailReady() As Boolean
        If Not New EmailDispatchService(_provider, ConfigService.Load()).IsConfigured() Then Return False
        Dim job As JobCard = New JobCardRepository(_provider).GetById(_jobCardId)
        If job Is Nothing Then Return False
        Dim cust As Customer = New CustomerRepository(_provider).GetById(job.CustomerId)
        Return cust IsNot Nothing AndAlso InputRules.IsEmail(cust.EmailAddress)
    End Function

#Region "Lines and totals"
    Private Sub OnAddLabour(sender As Object, e As EventArgs)
        ' Returns silently when nothing is selected, as with an empty price book.
        If _services Is Nothing OrElse _cboService.SelectedIndex < 0 OrElse _cboService.SelectedIndex >= _services.Count Then Return
        Try
            ' Priced by the service at the price book's standard labour price.
            AddLineRow(New EstimateService(_provider).LineFromService(_services(_cboService.SelectedIndex).ServiceCatalogueId, 1D))
            RecalcTotals()
        Catch ex As Exception
            _lblInfo.Text = ex.Message
        End Try
    End Sub

    Private Sub OnAddPart(sender As Object, e As EventArgs)
        ' Only an OK with a picked item adds a line; cancelling leaves the grid unchanged.
        Using pk As New frmPartPicker(_provider)
            If pk.ShowDialog(Me) = DialogResult.OK AndAlso pk.PickedItem IsNot Nothing Then
                AddPart(pk.PickedItem.InventoryItemId)
            End If
        End Using
    End Sub

    ''' <summary>Adds a stock part quoted at its selling price (EstimateService.LineFromInventory).</summary>
    Private Sub AddPart(itemId As Long)
        Try
            AddLineRow(New EstimateService(_provider).LineFromInventory(itemId, 1D))
            RecalcTotals()
        Catch ex As Exception
            _lblInfo.Text = ex.Message
        End Try
    End Sub

    ''' <summary>Appends one line. Shared by the add buttons, the free line and LoadEstimate.</summary>
    Private Sub AddLineRow(l As EstimateLine)
        Dim idx As Integer = _grid.Rows.Add()
        Dim row As DataGridViewRow = _grid.Rows(idx)
        row.Cells("Description").Value = l.Description
        row.Cells("Qty").Value = l.Quantity.ToString("0.##", CultureInfo.InvariantCulture)
        row.Cells("Unit").Value = l.UnitPrice.ToString("0.##", CultureInfo.InvariantCulture)
        row.Cells("Amount").Value = Money.Naira(l.Quantity * l.UnitPrice)
        row.Cells("Type").Value = If(String.IsNullOrEmpty(l.LineType), "Other", l.LineType)
        If l.InventoryItemId.HasValue Then row.Cells("ItemId").Value = l.InventoryItemId.Value
    End Sub

    ''' <summary>A typed Qty or Unit refreshes that line's amount and the totals.</summary>
    Private Sub OnCellValueChanged(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex < 0 OrElse e.ColumnIndex < 0 OrElse Not IsEditable Then Return
        Dim name As String = _grid.Columns(e.ColumnIndex).Name
        If name <> "Qty" AndAlso name <> "Unit" Then Return
        Dim row As DataGridViewRow = _grid.Rows(e.RowIndex)
        row.Cells("Amount").Value = Money.Naira(RowQty(row) * ParseDecimal(row.Cells("Unit").Value))
        RecalcTotals()
    End Sub

    ''' <summary>A zero or unparseable quantity counts as 1, as the saved line will.</summary>
    Private Shared Function RowQty(row As DataGridViewRow) As Decimal
        Dim q As Decimal = ParseDecimal(row.Cells("Qty").Value)
        Return If(q <= 0D, 1D, q)
    End Function

    Private Shared Function ParseDecimal(v As Object) As Decimal
        Dim d As Decimal = 0D
        Decimal.TryParse(Convert.ToString(v, CultureInfo.InvariantCulture), NumberStyles.Number, CultureInfo.InvariantCulture, d)
        Return d
    End Function

    ''' <summary>The typed lines, skipping the placeholder row and blank descriptions.</summary>
    Private Function ReadLines() As List(Of EstimateLine)
        Dim lines As New List(Of EstimateLine)
        For Each r As DataGridViewRow In _grid.Rows
            If r.IsNewRow Then Continue For
            Dim desc As String = Convert.ToString(r.Cells("Description").Value)
            If String.IsNullOrWhiteSpace(desc) Then Continue For
            Dim iid As Long = 0
            Dim iv = r.Cells("ItemId").Value
            If iv IsNot Nothing AndAlso Not Convert.IsDBNull(iv) Then Long.TryParse(Convert.ToString(iv), iid)
            Dim t As String = Convert.ToString(r.Cells("Type").Value)
            lines.Add(New EstimateLine With {.LineType = If(String.IsNullOrEmpty(t), "Other", t), .Description = desc.Trim(),
                                             .Quantity = RowQty(r), .UnitPrice = ParseDecimal(r.Cells("Unit").Value),
                                             .InventoryItemId = If(iid > 0, CType(iid, Long?), Nothing)})
        Next
        Return lines
    End Function

    ''' <summary>
    ''' Re-derive the totals from the typed lines, with VAT on the discounted subtotal as
    ''' EstimateService will compute it. A saved estimate shows its stored totals instead.
    ''' </summary>
    Private Sub RecalcTotals()
        If Not IsEditable Then Return
        Dim sub_ As Decimal = 0D
        For Each l As EstimateLine In ReadLines()
            sub_ += l.Quantity * l.UnitPrice
        Next
        Dim disc As Decimal = ParseDecimal(_txtDiscount.Text.Trim())
        Dim vat As Decimal = _tax.ComputeVat(sub_ - disc)
        ShowTotals(sub_, disc, vat, sub_ - disc + vat, _tax.ActiveRate())
    End Sub

    ''' <summary>The VAT line, with the rate when known, appears only when VAT is above zero.</summary>
    Private Sub ShowTotals(subtotal As Decimal, discount As Decimal, vat As Decimal, total As Decimal, rate As Decimal)
        Dim s As String = "Subtotal: " & Money.Naira(subtotal) & Environment.NewLine &
                          "Discount: " & Money.Naira(discount) & Environment.NewLine
        If vat > 0 Then s &= "VAT" & If(rate > 0, " (" & rate.ToString("0.##") & "%)", "") & ": " & Money.Naira(vat) & Environment.NewLine
        _lblTotals.Text = s & "Total:    " & Money.Naira(total)
    End Sub
#End Region

#Region "Actions"
    Private Sub OnBuild(sender As Object, e As EventArgs)
        BuildCore()
    End Sub

    ''' <summary>
    ''' Saves a new estimate (BuildFromJob, which checks a discount against the guard) or, while
    ''' revising, supersedes the estimate on view. Returns False with the reason in _lblInfo.
    ''' </summary>
    Private Function BuildCore() As Boolean
        _lblInfo.Text = ""
        If Not Allowed("Estimates.Create") Then _lblInfo.Text = "You do not have permission to create estimates." : Return False
        Dim lines As List(Of EstimateLine) = ReadLines()
        If lines.Count = 0 Then _lblInfo.Text = "Add at least one line." : Return False
        Try
            Dim svc As New EstimateService(_provider)
            If _revising Then
                ' The view stays on the original, which the service has now marked Superseded.
                _lastRevisionId = svc.Supersede(_estimateId, lines, _actorUserId, _actorName)
                _revising = False
                LoadEstimate()
                Dim rev As Estimate = svc.GetById(_lastRevisionId)
                _lblInfo.Text = "Revision " & If(rev IsNot Nothing, rev.EstimateNumber, "") & " saved as a Draft; this estimate is now Superseded."
            Else
                Dim est As New Estimate With {.JobCardId = _jobCardId, .DiscountAmount = ParseDecimal(_txtDiscount.Text.Trim())}
                _estimateId = svc.BuildFromJob(est, lines, _actorUserId, _actorName, _guard)
                LoadEstimate()
                _lblInfo.Text = "Estimate saved as a Draft."
            End If
            Return True
        Catch ex As Exception
            _lblInfo.Text = ex.Message : Return False
        End Try
    End Function

    Private Sub OnApprove(sender As Object, e As EventArgs)
        ApproveCore()
    End Sub

    ''' <summary>Records the customer's approval; the service checks the name and channel.</summary>
    Private Sub ApproveCore()
        _lblInfo.Text = ""
        If Not Allowed("Estimates.Approve") Then _lblInfo.Text = "You do not have permission to approve estimates." : Return
        Try
            Call New EstimateService(_provider).Approve(_estimateId, _txtApprover.Text.Trim(), Convert.ToString(_cboChannel.SelectedItem), _actorUserId, _actorName)
            LoadEstimate()
            _lblInfo.Text = "Estimate approved."
        Catch ex As Exception
            _lblInfo.Text = ex.Message
        End Try
    End Sub

    Private Sub OnReject(sender As Object, e As EventArgs)
        _lblInfo.Text = ""
        If Not Allowed("Estimates.Approve") Then _lblInfo.Text = "You do not have permission to approve estimates." : Return
        If MessageBox.Show(Me, "Record that the customer rejected this estimate?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        Try
            Call New EstimateService(_provider).Reject(_estimateId, _actorUserId, _actorName)
            LoadEstimate()
            _lblInfo.Text = "Estimate rejected. Revise it to quote again."
        Catch ex As Exception
            _lblInfo.Text = ex.Message
        End Try
    End Sub

    Private Sub OnConvert(sender As Object, e As EventArgs)
        ConvertCore()
    End Sub

    ''' <summary>Invoices the approved estimate; returns the invoice id, or 0 with the reason shown.</summary>
    Private Function ConvertCore() As Long
        _lblInfo.Text = ""
        If Not Allowed("Invoices.Create") Then _lblInfo.Text = "You do not have permission to create invoices." : Return 0
        Try
            _invoiceId = New InvoiceService(_provider).CreateFromEstimate(_estimateId, _actorUserId, _actorName)
            Dim inv As Invoice = New InvoiceRepository(_provider).GetById(_invoiceId)
            _lblInfo.Text = "Invoice " & If(inv IsNot Nothing, inv.InvoiceNumber, "") & " created from this estimate."
            ApplyState()
            Return _invoiceId
        Catch ex As Exception
            _lblInfo.Text = ex.Message : Return 0
        End Try
    End Function

    Private Sub OnRevise(sender As Object, e As EventArgs)
        SupersedeBegin()
    End Sub

    ''' <summary>
    ''' Opens the lines on view as an editable revision. Nothing is written until Save revision.
    ''' </summary>
    Private Sub SupersedeBegin()
        _lblInfo.Text = ""
        If Not Allowed("Estimates.Create") Then _lblInfo.Text = "You do not have permission to create estimates." : Return
        If _estimate Is Nothing OrElse StatusIs(EstimateService.Status.Superseded) Then Return
        _revising = True
        ApplyState()
        RecalcTotals()
        _lblInfo.Text = "Revising: edit the lines, then Save revision."
    End Sub

    Private Sub OnPrintEstimate(sender As Object, e As EventArgs)
        If _estimateId <= 0 Then Return    ' nothing saved yet to print
        Dim path As String = ""
        Try
            ' A fresh file in the dated reports folder, opened in the default PDF viewer.
            path = PrintCore()
            Process.Start(New ProcessStartInfo(path) With {.UseShellExecute = True})
        Catch ex As Exception
            ' The message includes the path, so the user can find the file if only the opening
            ' step failed.
            _lblInfo.Text = "Could not create or open the estimate PDF" & If(path.Length > 0, " at " & path, "") & " — " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Writes the estimate on view to a new PDF in the reports folder. The status comes from the
    ''' database at print time, so a Superseded estimate prints under its stamp.
    ''' </summary>
    Private Function PrintCore() As String
        Return New BillingPrintService(_provider).GenerateEstimateToReports(_estimateId)
    End Function

    Private Sub OnWhatsApp(sender As Object, e As EventArgs)
        _lblInfo.Text = ""
        Try
            Dim c As WhatsAppComposer.Composed = ComposeWhatsApp()
            ' Copied before the launch attempt, so the message is on the clipboard even when
            ' WhatsApp cannot be opened.
            Syrara.Messaging.MessageLauncher.CopyToClipboard(c.Body)
            Dim r = Syrara.Messaging.MessageLauncher.LaunchWaMe(c.Url)
            _lblInfo.Text = If(r = Syrara.Messaging.LaunchResult.Launched,
                "WhatsApp opened for " & c.E164 & " (message copied to clipboard).",
                "WhatsApp could not be opened; the message was copied to the clipboard for " & c.E164 & ".")
        Catch ex As Exception
            _lblInfo.Text = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Composes the "EstimateApproval" WhatsApp request for the estimate on view and logs it to
    ''' tblMessageLog (never sends). Refusals are thrown, so the button and the test see the same
    ''' messages.
    ''' </summary>
    Private Function ComposeWhatsApp() As WhatsAppComposer.Composed
        If Not Allowed("Messaging.Send") Then Throw New InvalidOperationException("You do not have permission to send messages.")
        If _estimate Is Nothing Then Throw New InvalidOperationException("Save the estimate first.")
        Dim job As JobCard = New JobCardRepository(_provider).GetById(_estimate.JobCardId)
        If job Is Nothing Then Throw New InvalidOperationException("The estimate's job card was not found.")
        Dim cust As Customer = New CustomerRepository(_provider).GetById(job.CustomerId)
        If cust Is Nothing Then Throw New InvalidOperationException("Customer not found.")
        ' A WhatsApp number is preferred; the ordinary phone number is the fallback.
        Dim phone As String = If(String.IsNullOrWhiteSpace(cust.WhatsAppNumber), cust.PhoneNumber, cust.WhatsAppNumber)
        If String.IsNullOrWhiteSpace(phone) Then Throw New InvalidOperationException("This customer has no phone number on file.")
        ' The template reads "your estimate {JobCardNumber}", so it is given the estimate number.
        Dim fields As Dictionary(Of String, String) = MessageFields(job, cust, _estimate.EstimateNumber)
        Return New WhatsAppComposer(_provider).Compose("EstimateApproval", TemplateBody("EstimateApproval"), phone, fields,
                                                       job.CustomerId, _estimate.JobCardId, _actorUserId, _actorName)
    End Function

    Private Sub OnEmail(sender As Object, e As EventArgs)
        _lblInfo.Text = ""
        Dim r As SendResult = EmailEstimateCore()
        _lblInfo.Text = If(r.Ok, "Estimate emailed.", "Email failed: " & r.ErrorDetail)
    End Sub

    ''' <summary>
    ''' Builds the estimate PDF and emails it with the "EstimateApproval" template. The dispatch
    ''' service logs the attempt to tblMessageLog.
    ''' </summary>
    Private Function EmailEstimateCore() As SendResult
        If Not Allowed("Messaging.Send") Then Return SendResult.Failed("You do not have permission to send messages.")
        If _estimate Is Nothing Then Return SendResult.Failed("Save the estimate first.")
        Dim job As JobCard = New JobCardRepository(_provider).GetById(_estimate.JobCardId)
        If job Is Nothing Then Return SendResult.Failed("The estimate's job card was not found.")
        Dim cust As Customer = New CustomerRepository(_provider).GetById(job.CustomerId)
        If cust Is Nothing Then Return SendResult.Failed("Customer not found.")
        If Not InputRules.IsEmail(cust.EmailAddress) Then Return SendResult.Failed("This customer has no valid email address on file.")
        ' The PDF is regenerated before every send, so the attachment shows the current status.
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "WLP-estimate-" & _estimateId & ".pdf")
        Try
            Call New BillingPrintService(_provider).GenerateEstimatePdf(_estimateId, path)
        Catch ex As Exception
            Return SendResult.Failed("Could not create the estimate PDF — " & ex.Message)
        End Try
        ' The email template reads "on job {JobCardNumber}", so it is given the job number.
        Return New EmailDispatchService(_provider, ConfigService.Load()).SendTemplated(
            "EstimateApproval", cust.EmailAddress, "Estimate " & _estimate.EstimateNumber & " — " & WorkshopName(),
            MessageFields(job, cust, job.JobCardNumber), path, job.CustomerId, _estimate.JobCardId, _actorUserId, _actorName)
    End Function

    ''' <summary>The tokens of the "EstimateApproval" templates.</summary>
    Private Function MessageFields(job As JobCard, cust As Customer, number As String) As Dictionary(Of String, String)
        Dim vd As String = "", pn As String = ""
        Dim v As Vehicle = New VehicleRepository(_provider).GetById(job.VehicleId)
        If v IsNot Nothing Then vd = String.Join(" ", New String() {v.Make, v.Model}).Trim() : pn = If(v.PlateNumber, "")
        Return New Dictionary(Of String, String) From {
            {"CustomerName", cust.FullName}, {"JobCardNumber", number},
            {"VehicleDesc", vd}, {"PlateNumber", pn},
            {"EstimateTotal", Money.Naira(_estimate.TotalAmount)},
            {"WorkshopName", WorkshopName()}}
    End Function

    Private Function TemplateBody(key As String) As String
        ' The stored WhatsApp body, or the seeded text when none is active.
        Dim b As String = New MessageTemplateRepository(_provider).Body(key, "WhatsApp")
        If Not String.IsNullOrEmpty(b) Then Return b
        Return "Hello {CustomerName}, your estimate {JobCardNumber} for {VehicleDesc} ({PlateNumber}) totals {EstimateTotal}. Reply YES to approve. - {WorkshopName}"
    End Function

    Private Function WorkshopName() As String
        Dim v As Object = _provider.ExecuteScalar("SELECT WorkshopName FROM tblWorkshopProfile")
        If v IsNot Nothing AndAlso Not Convert.IsDBNull(v) Then Return Convert.ToString(v)
        Return "Our workshop"
    End Function
#End Region

#Region "Test seams"
    ' Each mirrors an interaction on the form so the integration suite can drive it without
    ' invoking a private click handler by name.

    ''' <summary>Selects a labour price-book entry and presses 'Add labour'.</summary>
    Friend Sub TestAddLabour(serviceIndex As Integer)
        UiInteractable.Guard(_cboService, "frmEstimateEdit.TestAddLabour(service)", False)
        UiInteractable.Guard(_btnAddLabour, "frmEstimateEdit.TestAddLabour(press Add labour)", False)
        _cboService.SelectedIndex = serviceIndex
        OnAddLabour(Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>"Picks" a stock item as the 'Add part…' button would, bypassing the picker.</summary>
    Friend Sub TestAddPart(itemId As Long)
        UiInteractable.Guard(_btnAddPart, "frmEstimateEdit.TestAddPart(press Add part)", False)
        AddPart(itemId)
    End Sub

    ''' <summary>Types a free line into the grid and recalculates the totals.</summary>
    Friend Sub TestAddFreeLine(description As String, qty As Decimal, unit As Decimal)
        UiInteractable.Guard(_grid, "frmEstimateEdit.TestAddFreeLine", True)
        AddLineRow(New EstimateLine With {.LineType = "Other", .Description = description, .Quantity = qty, .UnitPrice = unit})
        RecalcTotals()
    End Sub

    ''' <summary>Lines in the grid, not counting the placeholder row.</summary>
    Friend ReadOnly Property TestLineCount As Integer
        Get
            Dim n As Integer = 0
            For Each r As DataGridViewRow In _grid.Rows
                If Not r.IsNewRow Then n += 1
            Next
            Return n
        End Get
    End Property

    ''' <summary>Types a discount amount (raising TextChanged like a keystroke).</summary>
    Friend Sub TestSetDiscount(amount As Decimal)
        UiInteractable.Guard(_txtDiscount, "frmEstimateEdit.TestSetDiscount", True)
        _txtDiscount.Text = amount.ToString(CultureInfo.InvariantCulture)
    End Sub

    ''' <summary>Presses 'Save estimate' / 'Save revision'. A refusal leaves the reason in TestError.</summary>
    Friend Sub TestBuild()
        UiInteractable.Guard(_btnBuild, "frmEstimateEdit.TestBuild", False)
        BuildCore()
    End Sub

    Friend ReadOnly Property TestEstimateId As Long
        Get
            Return _estimateId
        End Get
    End Property

    Friend ReadOnly Property TestLastRevisionId As Long
        Get
            Return _lastRevisionId
        End Get
    End Property

    Friend ReadOnly Property TestStatus As String
        Get
            Return CurrentStatus
        End Get
    End Property

    Friend ReadOnly Property TestError As String
        Get
            Return _lblInfo.Text
        End Get
    End Property

    Friend Function TestComposeWhatsApp() As String
        ' Only the wa.me URL is returned; the body and number are dropped.
        Return ComposeWhatsApp().Url
    End Function

    Friend Sub TestSetApprover(name As String)
        UiInteractable.Guard(_txtApprover, "frmEstimateEdit.TestSetApprover", True)
        _txtApprover.Text = name
    End Sub

    Friend Sub TestSetChannel(channel As String)
        UiInteractable.Guard(_cboChannel, "frmEstimateEdit.TestSetChannel", False)
        _cboChannel.SelectedItem = channel
    End Sub

    Friend Sub TestApprove()
        UiInteractable.Guard(_btnApprove, "frmEstimateEdit.TestApprove", False)
        ApproveCore()
    End Sub

    ''' <summary>Presses 'Convert to invoice'; returns the invoice id (0 on failure).</summary>
    Friend Function TestConvertToInvoice() As Long
        UiInteractable.Guard(_btnConvert, "frmEstimateEdit.TestConvertToInvoice", False)
        Return ConvertCore()
    End Function

    ''' <summary>Presses 'Revise estimate…': an editable copy, nothing written yet.</summary>
    Friend Sub TestSupersedeBegin()
        UiInteractable.Guard(_btnRevise, "frmEstimateEdit.TestSupersedeBegin", False)
        SupersedeBegin()
    End Sub

    ''' <summary>Types a new unit price into the first line (raising CellValueChanged).</summary>
    Friend Sub TestSetFirstLineUnit(unit As Decimal)
        UiInteractable.Guard(_grid, "frmEstimateEdit.TestSetFirstLineUnit", True)
        _grid.Rows(0).Cells("Unit").Value = unit.ToString("0.##", CultureInfo.InvariantCulture)
    End Sub

    ''' <summary>A freshly built print model for the estimate on view.</summary>
    Friend Function TestBuildCurrentModel() As EstimatePrintModel
        Return New BillingPrintService(_provider).BuildEstimateModel(_estimateId)
    End Function

    ''' <summary>The Print button's PDF (without opening a viewer); each call writes a new file.</summary>
    Friend Function TestPrintCurrent() As String
        UiInteractable.Guard(_btnPrint, "frmEstimateEdit.TestPrintCurrent", False)
        Return PrintCore()
    End Function

    Friend ReadOnly Property TestPrintVisible As Boolean
        Get
            Return _btnPrint.Visible
        End Get
    End Property

    ''' <summary>The Print button path: the PDF written to the reports folder, and its path.</summary>
    Friend Function TestPrintToReports() As String
        UiInteractable.Guard(_btnPrint, "frmEstimateEdit.TestPrintToReports", False)
        Return PrintCore()
    End Function

    ''' <summary>Whether 'Email estimate' is enabled (mailbox configured, customer address on file).</summary>
    Friend ReadOnly Property TestOffersEmail As Boolean
        Get
            Return _btnEmail.Enabled
        End Get
    End Property

    ''' <summary>Drives the 'Email estimate' button's guts and returns the send result.</summary>
    Friend Function TestEmailEstimate() As SendResult
        Return EmailEstimateCore()
    End Function
#End Region
End Class
