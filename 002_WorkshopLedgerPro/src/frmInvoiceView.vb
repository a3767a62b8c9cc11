Imports System.Globalization

''' <summary>
''' A billing dialog with two modes fixed by which constructor runs. Create mode builds an editable
''' bill and saves it through InvoiceService. View mode shows a saved invoice read-only and offers
''' payment, void, print, WhatsApp and email actions. BuildUi runs in both constructors, before
''' Load, so every control exists by the time Load seeds or loads data and the test seams touch
''' them.
''' </summary>
Public Class frmInvoiceView
    Inherits ThemedForm

    ''' <summary>
    ''' Shared by every repository and service the form creates. Each action builds a fresh
    ''' repository on this provider rather than holding one.
    ''' </summary>
    Private ReadOnly _provider As IDbProvider
    Private ReadOnly _tax As TaxService
    ''' <summary>
    ''' May be Nothing. Every permission check treats a missing guard as allowing the action.
    ''' </summary>
    Private ReadOnly _guard As Licensing.AccessGuard
    ''' <summary>
    ''' Passed unchanged to invoice creation, voiding, payments and messaging, so those records
    ''' carry the acting user.
    ''' </summary>
    Private ReadOnly _actorUserId As Long?
    Private ReadOnly _actorName As String
    ''' <summary>
    ''' True when the create constructor ran (editable bill), False for the view constructor (saved
    ''' invoice, read-only grid).
    ''' </summary>
    Private ReadOnly _createMode As Boolean
    ''' <summary>
    ''' Set only by the create constructor. Above 0 it makes the bill a job invoice with Bill and
    ''' Source columns; 0 makes it a Parts Sale counter invoice.
    ''' </summary>
    Private ReadOnly _jobCardId As Long
    ''' <summary>
    ''' Used only when creating. In view mode it stays 0, and the customer is read from the saved
    ''' invoice instead.
    ''' </summary>
    Private ReadOnly _customerId As Long
    ''' <summary>
    ''' Given by the view constructor, or filled by CreateCore after a successful save. Print, email
    ''' and WhatsApp refuse to act while it is 0 or below.
    ''' </summary>
    Private _invoiceId As Long
    ''' <summary>
    ''' Set by LoadInvoice from the saved status. It is passed to frmPayments so a Paid invoice
    ''' opens the receipts workflow.
    ''' </summary>
    Private _isPaid As Boolean

    Private _grid As DataGridView
    Private _lblTotals As Label
    Private _txtDiscount As TextBox
    Private _txtVat As TextBox
    Private _lblInfo As Label
    Private _btnPrimary As Button
    Private _btnPay As Button
    Private _btnVoid As Button
    Private _btnWhatsApp As Button
    Private _btnEmail As Button
    Private _cboService As ComboBox
    Private _btnAddLabour As Button
    ''' <summary>
    ''' Parallel to the combo's items: the combo's SelectedIndex is used directly as an index into
    ''' this list. Both must therefore be rebuilt together, as PopulateServices does.
    ''' </summary>
    Private _services As List(Of ServiceCatalogueItem)
    Private _btnAddPart As Button
    Private _lblPickedPart As Label

    ''' <summary>
    ''' Create-mode constructor. A jobCardId of 0 gives a counter sale; customerId is stored on the
    ''' new invoice.
    ''' </summary>
    Public Sub New(provider As IDbProvider, guard As Licensing.AccessGuard, jobCardId As Long, customerId As Long, actorUserId As Long?, actorName As String)
        _provider = provider : _guard = guard : _jobCardId = jobCardId : _customerId = customerId : _actorUserId = actorUserId : _actorName = actorName
        _createMode = True
        _tax = New TaxService(provider)
        BuildUi()
    End Sub

    ''' <summary>
    ''' View-mode constructor. _jobCardId and _customerId stay 0, so IsJobInvoice is False and the
    ''' grid has no Bill or Source column.
    ''' </summary>
    Public Sub New(provider As IDbProvider, guard As Licensing.AccessGuard, invoiceId As Long, actorUserId As Long?, actorName As String)
        _provider = provider : _guard = guard : _invoiceId = invoiceId : _actorUserId = actorUserId : _actorName = actorName
        _createMode = False
        _tax = New TaxService(provider)
        BuildUi()
    End Sub

    Private Sub BuildUi()
        Text = If(_createMode, "Create Invoice", "Invoice")
        StartPosition = FormStartPosition.CenterParent
        ' The wider size is used only for job invoices, to make room for the extra Bill and Source
        ' columns.
        ClientSize = If(_createMode AndAlso _jobCardId > 0, New Size(880, 460), New Size(690, 460))
        Font = UiTheme.BaseFont

        Dim mid As New Panel() With {.Dock = DockStyle.Fill, .Padding = New Padding(0, 8, 0, 0)}
        _grid = New DataGridView() With {.Dock = DockStyle.Fill, .RowHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        ' IsJobInvoice reads _createMode and _jobCardId, which the constructor sets before calling
        ' BuildUi.
        If IsJobInvoice Then
            Dim bill As New DataGridViewCheckBoxColumn() With {.Name = "Bill", .HeaderText = "Bill", .FillWeight = 30F, .MinimumWidth = 52}
            ' An unset checkbox displays as ticked. IsBilled also treats Nothing or DBNull as
            ' billed, so what the user sees matches what the totals count.
            bill.DefaultCellStyle.NullValue = True
            _grid.Columns.Add(bill)
        End If
        ' These column names are the keys RecalcTotals, CreateCore, the seeding code and the test
        ' seams read by.
        _grid.Columns.Add("Description", "Description")
        _grid.Columns.Add("Qty", "Qty")
        _grid.Columns.Add("Unit", "Unit (₦)")
        _grid.Columns.Add("Amount", "Amount (₦)")
        If IsJobInvoice Then
            _grid.Columns.Add("Source", "From")
            _grid.Columns("Source").ReadOnly = True
            ' The fill weights let all columns track the grid as the user
            ' widens or narrows the window.
            _grid.Columns("Description").FillWeight = 150
            _grid.Columns("Qty").FillWeight = 46
            _grid.Columns("Unit").FillWeight = 80
            _grid.Columns("Amount").FillWeight = 100
            _grid.Columns("Source").FillWeight = 150
            _grid.Columns("Source").MinimumWidth = 168
        End If
        ' Hidden carrier for the inventory id of a stock line added by AddPartRow. CreateCore
        ' reads it to link the saved line to stock; rows without it save unlinked.
        _grid.Columns.Add("ItemId", "ItemId")
        _grid.Columns("ItemId").Visible = False
        ' The blank placeholder row appears only in create mode. RecalcTotals and CreateCore skip
        ' it through IsNewRow.
        _grid.AllowUserToAddRows = _createMode
        _grid.ReadOnly = Not _createMode
        If _createMode Then
            ' Each committed cell edit recomputes the displayed totals.
            AddHandler _grid.CellValueChanged, Sub(s, e) RecalcTotals()
            ' commit a toggled checkbox at once so the totals follow it
            AddHandler _grid.CurrentCellDirtyStateChanged,
                Sub(s, e) If _grid.IsCurrentCellDirty Then _grid.CommitEdit(DataGridViewDataErrorContexts.Commit)
        End If
        ' a manually-added row is billed by default (its checkbox starts ticked)
        If IsJobInvoice Then
            ' Registered only for job invoices, because only they have a Bill column to fill.
            AddHandler _grid.DefaultValuesNeeded,
                Sub(s, e) e.Row.Cells("Bill").Value = True
        End If
        mid.Controls.Add(_grid) : Controls.Add(mid)

        ' a labor price book to quickly drop a consistent charge onto the job
        If IsJobInvoice Then
            ' Added after the Fill panel, so this top-docked bar takes its strip first and the
            ' grid fills the rest.
            Dim svcBar As New Panel() With {.Dock = DockStyle.Top, .Height = 42}
            svcBar.Controls.Add(New Label() With {.Text = "Labour", .Location = New Point(0, 12), .AutoSize = True})
            ' DropDownList allows only price-book entries, keeping item positions aligned with
            ' _services.
            _cboService = New ComboBox() With {.Location = New Point(60, 9), .Width = 360, .DropDownStyle = ComboBoxStyle.DropDownList}
            _btnAddLabour = New Button() With {.Text = "Add labour", .Location = New Point(430, 7), .Size = New Size(120, 28)}
            AddHandler _btnAddLabour.Click, AddressOf OnAddLabour
            svcBar.Controls.AddRange(New Control() {_cboService, _btnAddLabour})
            Controls.Add(svcBar)
        ElseIf _createMode Then
            ' a Parts Sale counter invoice: no job, so part lines come from stock
            ' (a cash sale with no car). Picking a part adds a priced stock line.
            Dim partBar As New Panel() With {.Dock = DockStyle.Top, .Height = 42}
            ' Counter sales have no price book. Parts are chosen through a picker dialog, and the
            ' label only reports the last part added.
            partBar.Controls.Add(New Label() With {.Text = "Part", .Location = New Point(0, 12), .Size = New Size(56, 22)})
            _lblPickedPart = New Label() With {.Text = "(pick a part to add)", .Location = New Point(60, 12), .Size = New Size(360, 22), .ForeColor = Color.DimGray}
            _btnAddPart = New Button() With {.Text = "Add part…", .Location = New Point(430, 7), .Size = New Size(120, 28)}
            AddHandler _btnAddPart.Click, AddressOf OnAddPart
            partBar.Controls.AddRange(New Control() {_lblPickedPart, _btnAddPart})
            Controls.Add(partBar)
        End If

        ' AutoSize lets the panel grow to hold everything down to the button row at y 100.
        Dim bottom As New Panel() With {.Dock = DockStyle.Bottom, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .Padding = New Padding(0, 4, 0, 12)}
        ' A monospaced font keeps the padded captions, such as "Total:    ", lined up above the
        ' figures.
        _lblTotals = New Label() With {.Location = New Point(360, 8), .Size = New Size(290, 60), .Font = New Font("Consolas", 9.5F)}
        bottom.Controls.Add(_lblTotals)

        If _createMode Then
            bottom.Controls.Add(New Label() With {.Text = "Discount (₦)", .Location = New Point(10, 12), .Size = New Size(96, 22)})
            ' Starts at "0". Text that does not parse is taken as a discount of 0 by both
            ' RecalcTotals and CreateCore.
            _txtDiscount = New TextBox() With {.Location = New Point(112, 10), .Width = 90, .Text = "0"}
            ' Every keystroke recomputes VAT and totals.
            AddHandler _txtDiscount.TextChanged, Sub(s, e) RecalcTotals()
            bottom.Controls.Add(New Label() With {.Text = "VAT (₦)", .Location = New Point(10, 44), .Size = New Size(90, 22)})
            ' Computed from the discount-adjusted subtotal by the TaxService, and
            ' shown here read-only.
            _txtVat = New TextBox() With {.Location = New Point(104, 42), .Width = 90, .Text = "0", .ReadOnly = True}
            bottom.Controls.AddRange(New Control() {_txtDiscount, _txtVat})
        End If

        ' The single status line. It carries seeding summaries, validation messages, exception
        ' text and send results; TestError reads it.
        _lblInfo = New Label() With {.Location = New Point(10, 78), .Size = New Size(640, 20), .ForeColor = Color.DimGray}
        bottom.Controls.Add(_lblInfo)

        ' All action buttons start hidden; the mode block below reveals the ones that apply.
        _btnPrimary = New Button() With {.Location = New Point(10, 100), .Size = New Size(120, 30), .Visible = False}
        _btnPay = New Button() With {.Text = "Take Payment", .Location = New Point(140, 100), .Size = New Size(120, 30), .Visible = False}
        _btnVoid = New Button() With {.Text = "Void", .Location = New Point(270, 100), .Size = New Size(90, 30), .Visible = False}
        ' Print is always visible, but OnPrint returns at once while no invoice has been saved.
        Dim btnPrint As New Button() With {.Text = "Print A4", .Location = New Point(370, 100), .Size = New Size(90, 30)} : AddHandler btnPrint.Click, AddressOf OnPrint
        _btnWhatsApp = New Button() With {.Text = "WhatsApp", .Location = New Point(470, 100), .Size = New Size(110, 30), .Visible = False} : AddHandler _btnWhatsApp.Click, AddressOf OnWhatsApp
        _btnEmail = New Button() With {.Text = "Email", .Location = New Point(586, 100), .Size = New Size(84, 30), .Visible = False} : AddHandler _btnEmail.Click, AddressOf OnEmail

        If _createMode Then
            ' In create mode the primary button saves, prints and closes through OnCreate.
            _btnPrimary.Text = "Create Invoice" : _btnPrimary.Visible = True : AddHandler _btnPrimary.Click, AddressOf OnCreate
        Else
            _btnPay.Visible = True : _btnVoid.Visible = True : _btnWhatsApp.Visible = True : _btnEmail.Visible = True
            ' disabled until the workshop configures the mailbox
            _btnEmail.Enabled = New EmailDispatchService(_provider, ConfigService.Load()).IsConfigured()
            AddHandler _btnPay.Click, AddressOf OnPay : AddHandler _btnVoid.Click, AddressOf OnVoid
        End If
        ' Buttons sit at fixed x positions, so hidden ones leave gaps rather than shifting the
        ' rest.
        bottom.Controls.AddRange(New Control() {_btnPrimary, _btnPay, _btnVoid, btnPrint, _btnWhatsApp, _btnEmail})
        Controls.Add(bottom)
    End Sub

    ''' <summary>Re-derive the Subtotal / Vat / Total display from the bill rows.</summary>
    Private Sub RecalcTotals()
        ' In view mode the totals come from the saved invoice in LoadInvoice, so nothing is
        ' recomputed here.
        If Not _createMode Then Return
        ' the bill totals only the lines that are ticked, so the displayed subtotal
        ' rises and falls as lines are (un)ticked
        Dim sub_ As Decimal = 0D
        ' Applies the same row filter as CreateCore: the placeholder row, unticked lines and blank
        ' descriptions are skipped. This keeps the displayed subtotal in step with the lines that
        ' would be saved.
        For Each r As DataGridViewRow In _grid.Rows
            If r.IsNewRow OrElse Not IsBilled(r) Then Continue For
            If String.IsNullOrWhiteSpace(Convert.ToString(r.Cells("Description").Value)) Then Continue For
            Dim q As Decimal = 0D, u As Decimal = 0D
            ' A quantity or unit that fails to parse stays 0. The Amount column is never read; the
            ' totals come only from Qty times Unit.
            Decimal.TryParse(Convert.ToString(r.Cells("Qty").Value), NumberStyles.Number, CultureInfo.InvariantCulture, q)
            Decimal.TryParse(Convert.ToString(r.Cells("Unit").Value), NumberStyles.Number, CultureInfo.InvariantCulture, u)
            If q <= 0 Then q = 1D
            sub_ += q * u
        Next
        Dim disc As Decimal = 0D
        ' The box exists in every create-mode form; unparseable text leaves the discount at 0.
        If _txtDiscount IsNot Nothing Then Decimal.TryParse(_txtDiscount.Text.Trim(), disc)
        ' VAT on the net of discount
        Dim vat As Decimal = _tax.ComputeVat(sub_ - disc)
        ' Written in invariant "0.##" form, for example 675 or 675.5, for CreateCore and
        ' TestVatDisplayed to read back.
        If _txtVat IsNot Nothing Then _txtVat.Text = vat.ToString("0.##", CultureInfo.InvariantCulture)
        Dim s As String = "Subtotal: " & Money.Naira(sub_) & Environment.NewLine &
                          "Discount: " & Money.Naira(disc) & Environment.NewLine
        ' The VAT line, with the active rate to at most two decimals, appears only when the VAT is
        ' above zero.
        If vat > 0 Then s &= "VAT (" & _tax.ActiveRate().ToString("0.##") & "%): " & Money.Naira(vat) & Environment.NewLine
        ' Total is subtotal minus discount plus VAT. If ComputeVat returned 675 on the example
        ' above, this shows 10,000 − 1,000 + 675 = 9,675.
        _lblTotals.Text = s & "Total:    " & Money.Naira(sub_ - disc + vat)
    End Sub

    ''' <summary>Whether a seeded row's line is ticked to be billed.</summary>
    Private Function IsBilled(row As DataGridViewRow) As Boolean
        ' Counter sales and view mode have no Bill column, so every line counts.
        If Not IsJobInvoice Then Return True          ' counter sales have no checkbox
        Dim v = row.Cells("Bill").Value
        ' An empty cell means billed, matching the ticked display set by the column's NullValue.
        If v Is Nothing OrElse Convert.IsDBNull(v) Then Return True
        Return Convert.ToBoolean(v)
    End Function

    Private ReadOnly Property IsJobInvoice As Boolean
        Get
            ' View mode is never a job invoice here, even when the saved invoice belongs to a job.
            ' This is why a loaded invoice shows no Bill or Source column.
            Return _createMode AndAlso _jobCardId > 0
        End Get
    End Property

    ''' <summary>
    ''' View mode loads the saved invoice; a job invoice seeds its lines. A counter sale starts with
    ''' an empty grid, and the totals label stays blank until the first edit.
    ''' </summary>
    Private Sub frmInvoiceView_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If Not _createMode Then
            LoadInvoice()
        ElseIf IsJobInvoice Then
            SeedFromJob()
        End If
    End Sub

    Private Sub OnAddLabour(sender As Object, e As EventArgs)
        ' Returns silently when nothing is selected or the index falls outside _services, as with
        ' an empty price book.
        If _cboService Is Nothing OrElse _services Is Nothing OrElse _cboService.SelectedIndex < 0 OrElse _cboService.SelectedIndex >= _services.Count Then Return
        Dim first As ServiceCatalogueItem = _services(_cboService.SelectedIndex)
        ' Rows.Add() appends an empty row above the placeholder row; its cells are then filled one
        ' by one by name.
        Dim idx As Integer = _grid.Rows.Add()
        Dim row As DataGridViewRow = _grid.Rows(idx)
        ' labour is billed to the customer, so the new line starts ticked
        row.Cells("Bill").Value = True
        row.Cells("Description").Value = first.ServiceName
        ' Qty and Unit are stored as invariant text, the same form seeded rows use, for
        ' RecalcTotals and CreateCore to parse.
        row.Cells("Qty").Value = "1"
        row.Cells("Unit").Value = first.StandardLabourPrice.ToString("0.##", CultureInfo.InvariantCulture)
        ' Amount is display text only; editing it changes neither the totals nor the saved line.
        row.Cells("Amount").Value = Money.Naira(first.StandardLabourPrice)
        row.Cells("Source").Value = "labor price book"
        ' Called explicitly so the new line shows in the totals at once.
        RecalcTotals()
    End Sub

    ' Parts Sale counter invoice: pick a stock part and add it as a priced line.
    Private Sub OnAddPart(sender As Object, e As EventArgs)
        ' The picker is disposed after use. Only an OK with a picked item adds a row; cancelling
        ' leaves the grid unchanged.
        Using pk As New frmPartPicker(_provider)
            If pk.ShowDialog(Me) = DialogResult.OK AndAlso pk.PickedItem IsNot Nothing Then
                AddPartRow(pk.PickedItem)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Shared by OnAddPart and TestAddPart. No Bill cell is set because counter sales have no Bill
    ''' column. ItemId is what ties the saved line to stock.
    ''' </summary>
    Private Sub AddPartRow(item As InventoryItem)
        Dim idx As Integer = _grid.Rows.Add()
        Dim row As DataGridViewRow = _grid.Rows(idx)
        row.Cells("ItemId").Value = item.InventoryItemId
        row.Cells("Description").Value = item.ItemName
        row.Cells("Qty").Value = "1"
        row.Cells("Unit").Value = item.SellingPrice.ToString("0.##", CultureInfo.InvariantCulture)
        row.Cells("Amount").Value = Money.Naira(item.SellingPrice)
        If _lblPickedPart IsNot Nothing Then _lblPickedPart.Text = "Added " & item.ItemName
        RecalcTotals()
    End Sub

    ''' <summary>Load the Active labor price book into the add-labour dropdown.</summary>
    Private Sub PopulateServices()
        ' Only job invoices have the labour combo.
        If _cboService Is Nothing Then Return
        ' Replaces the list, then rebuilds the combo items in the same order, so combo indexes
        ' match list indexes.
        _services = New ServiceCatalogueRepository(_provider).GetActive()
        _cboService.Items.Clear()
        For Each s As ServiceCatalogueItem In _services
            _cboService.Items.Add(s.ServiceName & "  (" & Money.Naira(s.StandardLabourPrice) & ")")
        Next
        ' Preselects the first entry so Add labour works at once. An empty price book leaves the
        ' index at -1, and OnAddLabour then does nothing.
        If _cboService.Items.Count > 0 Then _cboService.SelectedIndex = 0
    End Sub

    ' ── create mode: seed a bill from the job's actuals ───────────────────────
    Private Sub SeedFromJob()
        ' Filled here because seeding runs only for job invoices, the only ones with a labour bar.
        PopulateServices()
        ' Proposed bill lines from the job's recorded work. Each line's IncludeByDefault becomes
        ' its Bill tick, so the user can untick lines that should not be charged.
        Dim seed As List(Of SeededInvoiceLine) = New JobInvoiceSeedService(_provider).Build(_jobCardId)
        For Each l As SeededInvoiceLine In seed
            Dim idx As Integer = _grid.Rows.Add()
            Dim row As DataGridViewRow = _grid.Rows(idx)
            row.Cells("Bill").Value = l.IncludeByDefault
            row.Cells("Description").Value = l.Description
            ' Invariant "0.##" turns 2.5 into "2.5" and 3 into "3", the form RecalcTotals parses
            ' back.
            row.Cells("Qty").Value = l.Quantity.ToString("0.##", CultureInfo.InvariantCulture)
            row.Cells("Unit").Value = l.UnitPrice.ToString("0.##", CultureInfo.InvariantCulture)
            row.Cells("Amount").Value = Money.Naira(l.LineTotal)
            ' where the line came from
            row.Cells("Source").Value = l.Source
        Next
        If seed.Count = 0 Then
            _lblInfo.Text = "This job has no billable actuals yet — add lines by hand."
        Else
            _lblInfo.Text = seed.Count & " line(s) seeded from the job's actuals. Edit freely, then Create Invoice."
        End If
        ' One recomputation after seeding, so the totals reflect the initially ticked lines.
        RecalcTotals()
    End Sub

    ' ── load/print mode ───────────────────────────────────────────────────────
    Private Sub LoadInvoice()
        Dim inv As Invoice = New InvoiceRepository(_provider).GetById(_invoiceId)
        ' Returns with only the status message; the grid stays empty and the title keeps its
        ' generic caption.
        If inv Is Nothing Then _lblInfo.Text = "Invoice not found." : Return
        ' Clears first, so reloading after a payment or void does not duplicate the lines.
        _grid.Rows.Clear()
        For Each l As InvoiceLine In New InvoiceRepository(_provider).GetLines(_invoiceId)
            ' Positional values fill from the first column. The view grid has no Bill column, so
            ' they land in Description, Qty, Unit and Amount.
            _grid.Rows.Add(l.Description, l.Quantity.ToString("0.##"), Money.Naira(l.UnitPrice), Money.Naira(l.LineTotal))
        Next
        ' In view mode the figures come from the saved invoice. Total 9,675 with 5,000 paid shows
        ' a balance of 4,675.
        _lblTotals.Text = "Total:    " & Money.Naira(inv.TotalAmount) & Environment.NewLine &
                          "Paid:     " & Money.Naira(inv.AmountPaid) & Environment.NewLine &
                          "Balance:  " & Money.Naira(inv.TotalAmount - inv.AmountPaid)

        ' Describe the source plainly: the owning repair job (with its car), or —
        ' when there is no job behind it — a counter / Parts Sale invoice.
        Dim ctx As String
        ' A job invoice names its job number and the car as make, model and plate; a missing job
        ' or vehicle drops those parts. An invoice with no job card is labelled a counter sale.
        If inv.JobCardId.HasValue Then
            Dim job As JobCard = New JobCardRepository(_provider).GetById(inv.JobCardId.Value)
            Dim cd As String = ""
            If job IsNot Nothing Then
                Dim v As Vehicle = New VehicleRepository(_provider).GetById(job.VehicleId)
                If v IsNot Nothing Then cd = String.Join(" ", New String() {v.Make, v.Model, v.PlateNumber}).Trim()
            End If
            ctx = ("Job " & If(job IsNot Nothing, job.JobCardNumber, "") & If(cd.Length > 0, "  ·  " & cd, "")).Trim()
        Else
            ctx = "Counter sale"
        End If
        Text = "Invoice " & inv.InvoiceNumber & "  (" & inv.InvoiceStatus & ")   —   " & ctx
        ' Void needs permission (or no guard) and an invoice not already void; the status
        ' comparison ignores case.
        _btnVoid.Enabled = (_guard Is Nothing OrElse _guard.CanAccess("Invoices.Void")) AndAlso Not String.Equals(inv.InvoiceStatus, "Void", StringComparison.OrdinalIgnoreCase)
        ' A void invoice takes no payments or receipts.
        _btnPay.Enabled = Not String.Equals(inv.InvoiceStatus, "Void", StringComparison.OrdinalIgnoreCase)
        ' A Paid invoice offers the Receipts workflow instead of taking another payment.
        _isPaid = String.Equals(inv.InvoiceStatus, "Paid", StringComparison.OrdinalIgnoreCase)
        ' The same button opens frmPayments in either case; only its caption and the _isPaid flag
        ' differ.
        _btnPay.Text = If(_isPaid, "Receipts", "Take Payment")
    End Sub

#Region "Actions"
    ''' <summary>
    ''' On success the invoice is printed and the dialog closes with OK. On failure the form stays
    ''' open, with the reason in the status line.
    ''' </summary>
    Private Sub OnCreate(sender As Object, e As EventArgs)
        ' Creating the invoice is itself the billing — print it straight away rather
        ' than requiring a second click, then close the dialog.
        If CreateCore() Then
            ' CreateCore has already set _invoiceId, so OnPrint prints the newly saved invoice.
            OnPrint(Nothing, Nothing)
            DialogResult = DialogResult.OK
        End If
    End Sub

    ''' <summary>
    ''' Returns True with _invoiceId set to the new invoice, or False with the reason in _lblInfo.
    ''' Permission is checked before any row is read.
    ''' </summary>
    Private Function CreateCore() As Boolean
        _lblInfo.Text = ""
        If _guard IsNot Nothing AndAlso Not _guard.CanAccess("Invoices.Create") Then
            _lblInfo.Text = "You do not have permission to create invoices." : Return False
        End If
        Dim lines As New List(Of InvoiceLine)
        For Each r As DataGridViewRow In _grid.Rows
            ' Same filter as RecalcTotals, so the saved lines are the ones the totals counted.
            If r.IsNewRow OrElse Not IsBilled(r) Then Continue For   ' only ticked lines are billed
            Dim desc = Convert.ToString(r.Cells("Description").Value)
            If String.IsNullOrWhiteSpace(desc) Then Continue For
            Dim q As Decimal = 0D, u As Decimal = 0D
            Decimal.TryParse(Convert.ToString(r.Cells("Qty").Value), NumberStyles.Number, CultureInfo.InvariantCulture, q)
            Decimal.TryParse(Convert.ToString(r.Cells("Unit").Value), NumberStyles.Number, CultureInfo.InvariantCulture, u)
            ' A zero or unparseable quantity is saved as 1, matching the displayed total.
            If q <= 0 Then q = 1D
            Dim iid As Long = 0
            Dim iv = r.Cells("ItemId").Value
            ' Only part rows carry an ItemId. A missing, zero or unparseable value saves the line
            ' with no inventory link.
            If iv IsNot Nothing AndAlso Not Convert.IsDBNull(iv) Then Long.TryParse(Convert.ToString(iv), iid)
            ' Every line is saved with LineType "Other", whatever its source. Only quantity and
            ' unit price are passed; the Amount column is ignored.
            lines.Add(New InvoiceLine With {.LineType = "Other", .Description = desc.Trim(),
                                            .InventoryItemId = If(iid > 0, CType(iid, Long?), Nothing),
                                            .Quantity = q, .UnitPrice = u})
        Next
        ' The message depends on the mode: a job invoice may have all its lines unticked, while a
        ' counter sale may have none at all.
        If lines.Count = 0 Then _lblInfo.Text = If(IsJobInvoice, "Tick at least one line to bill.", "Add at least one line.") : Return False
        Dim disc As Decimal = 0D, vat As Decimal = 0D
        ' VAT is not recomputed here; it is read from the box RecalcTotals last filled.
        Decimal.TryParse(_txtDiscount.Text.Trim(), disc) : Decimal.TryParse(_txtVat.Text.Trim(), NumberStyles.Number, CultureInfo.InvariantCulture, vat)
        Try
            ' A job card of 0 becomes Nothing. That is how LoadInvoice and EmailInvoiceCore later
            ' recognise a counter sale.
            Dim jc As Long? = If(_jobCardId <> 0, CType(_jobCardId, Long?), Nothing)
            ' The service returns the new invoice id. Any exception shows as the status text, and
            ' CreateCore returns False.
            _invoiceId = New InvoiceService(_provider).CreateFromJob(
                New Invoice With {.JobCardId = jc, .CustomerId = _customerId,
                                  .DiscountAmount = disc, .VatAmount = vat},
                lines, _actorUserId, _actorName)
            _lblInfo.Text = "Invoice created."
            Return True
        Catch ex As Exception
            _lblInfo.Text = ex.Message : Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens frmPayments modally.
    ''' </summary>
    Private Sub OnPay(sender As Object, e As EventArgs)
        ' For a Paid invoice this opens the Receipts workflow; either way, the
        ' totals re-derive from the saved state afterwards.
        Using f As New frmPayments(_provider, _guard, _invoiceId, _actorUserId, _actorName, _isPaid)
            f.ShowDialog(Me)
        End Using
        ' Reloads after the dialog closes so the balance, status, caption and button states
        ' reflect any payment taken.
        LoadInvoice()
    End Sub

    Private Sub OnVoid(sender As Object, e As EventArgs)
        ' Permission is checked again at click time.
        If _guard IsNot Nothing AndAlso Not _guard.CanAccess("Invoices.Void") Then _lblInfo.Text = "You do not have permission to void invoices." : Return
        ' InputBox returns an empty string on Cancel, so cancelling or giving a blank reason
        ' aborts the void.
        Dim r As String = InputReason("Void invoice - reason:")
        If String.IsNullOrWhiteSpace(r) Then Return
        Try
            ' Reloading updates the title status and disables Void. The status line is set
            ' afterwards because a successful LoadInvoice leaves it alone.
            Call New InvoiceService(_provider).VoidInvoice(_invoiceId, r, _actorUserId, _actorName)
            LoadInvoice() : _lblInfo.Text = "Invoice voided."
        Catch ex As Exception
            _lblInfo.Text = ex.Message
        End Try
    End Sub

    Private Sub OnPrint(sender As Object, e As EventArgs)
        ' Also reached from OnCreate, which calls it only after a successful save.
        If _invoiceId <= 0 Then Return    ' nothing saved yet to print
        ' Render the saved invoice to a temporary PDF and open it in the viewer.
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "WLP-invoice-" & _invoiceId & ".pdf")
        Try
            Call New BillingPrintService(_provider).GenerateInvoicePdf(_invoiceId, path)
            ' Shell execution opens the PDF in the default viewer for that file type.
            Process.Start(New ProcessStartInfo(path) With {.UseShellExecute = True})
        Catch ex As Exception
            ' The message includes the path, so the user can find the file if only the opening
            ' step failed.
            _lblInfo.Text = "Could not create or open the invoice PDF at " & path & " — " & ex.Message
        End Try
    End Sub

    Private Sub OnWhatsApp(sender As Object, e As EventArgs)
        _lblInfo.Text = ""
        Try
            ' Composition failures, such as no permission, no invoice, no customer or no phone,
            ' arrive as exceptions and are shown as the status text.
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

    ''' <summary>Composes the WhatsApp balance-reminder for the saved invoice (never sends).</summary>
    Private Function ComposeWhatsApp() As WhatsAppComposer.Composed
        ' Throws instead of returning a result, so both OnWhatsApp and TestComposeWhatsApp see the
        ' same messages.
        If (_guard Is Nothing OrElse _guard.CanAccess("Messaging.Send")) = False Then Throw New InvalidOperationException("You do not have permission to send messages.")
        If _invoiceId <= 0 Then Throw New InvalidOperationException("Create the invoice first.")
        Dim inv As Invoice = New InvoiceRepository(_provider).GetById(_invoiceId)
        If inv Is Nothing Then Throw New InvalidOperationException("Invoice not found.")
        Dim cust As Customer = New CustomerRepository(_provider).GetById(inv.CustomerId)
        If cust Is Nothing Then Throw New InvalidOperationException("Customer not found.")
        ' A WhatsApp number is preferred; the ordinary phone number is the fallback.
        Dim phone As String = If(String.IsNullOrWhiteSpace(cust.WhatsAppNumber), cust.PhoneNumber, cust.WhatsAppNumber)
        If String.IsNullOrWhiteSpace(phone) Then Throw New InvalidOperationException("This customer has no phone number on file.")
        ' The "JobCardNumber" placeholder is given the invoice number, so templates show the
        ' invoice number there.
        Dim fields As New Dictionary(Of String, String) From {
            {"CustomerName", cust.FullName},
            {"JobCardNumber", inv.InvoiceNumber},
            {"BalanceDue", Money.Naira(inv.TotalAmount - inv.AmountPaid)},
            {"WorkshopName", WorkshopName()}}
        ' Returns the composed message; OnWhatsApp uses its Body, Url and E164 number.
        Return New WhatsAppComposer(_provider).Compose("BalanceDue", TemplateBody("BalanceDue"), phone, fields, inv.CustomerId, inv.JobCardId, _actorUserId, _actorName)
    End Function

    Private Sub OnEmail(sender As Object, e As EventArgs)
        _lblInfo.Text = ""
        ' Failures come back as a SendResult rather than an exception, and their detail is shown
        ' after "Email failed: ".
        Dim r As SendResult = EmailInvoiceCore()
        _lblInfo.Text = If(r.Ok, "Invoice emailed.", "Email failed: " & r.ErrorDetail)
    End Sub

    ''' <summary>Emails the invoice PDF. A job invoice uses the "Job completed"
    ''' template; a Parts Sale counter invoice is sent directly.</summary>
    Private Function EmailInvoiceCore() As SendResult
        ' Each check returns SendResult.Failed with a reason, in order: permission, saved invoice,
        ' invoice found, customer found, valid email address.
        If _guard IsNot Nothing AndAlso Not _guard.CanAccess("Messaging.Send") Then Return SendResult.Failed("You do not have permission to send messages.")
        If _invoiceId <= 0 Then Return SendResult.Failed("Create the invoice first.")
        Dim inv As Invoice = New InvoiceRepository(_provider).GetById(_invoiceId)
        If inv Is Nothing Then Return SendResult.Failed("Invoice not found.")
        Dim cust As Customer = New CustomerRepository(_provider).GetById(inv.CustomerId)
        If cust Is Nothing Then Return SendResult.Failed("Customer not found.")
        If Not InputRules.IsEmail(cust.EmailAddress) Then Return SendResult.Failed("This customer has no valid email address on file.")
        ' The PDF is regenerated before every send, so the attachment reflects current payments.
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "WLP-invoice-" & _invoiceId & ".pdf")
        Try
            Call New BillingPrintService(_provider).GenerateInvoicePdf(_invoiceId, path)
        Catch ex As Exception
            Return SendResult.Failed("Could not create the invoice PDF — " & ex.Message)
        End Try
        Dim svc As New EmailDispatchService(_provider, ConfigService.Load())
        ' A job card id above 0 marks a job invoice; counter sales have none.
        If inv.JobCardId.HasValue AndAlso inv.JobCardId.Value > 0 Then
            ' A job (counter sales have no job card) — the full job context goes
            ' into the "Job completed" template.
            Dim vd As String = "", pn As String = ""
            Dim job As JobCard = New JobCardRepository(_provider).GetById(inv.JobCardId.Value)
            If job IsNot Nothing Then
                Dim v As Vehicle = New VehicleRepository(_provider).GetById(job.VehicleId)
                ' The vehicle description is make and model; the plate is sent separately, or as
                ' empty text when missing.
                If v IsNot Nothing Then vd = String.Join(" ", New String() {v.Make, v.Model}).Trim() : pn = If(v.PlateNumber, "")
            End If
            Dim fields As New Dictionary(Of String, String) From {
                {"CustomerName", cust.FullName}, {"JobCardNumber", inv.InvoiceNumber},
                {"VehicleDesc", vd}, {"PlateNumber", pn},
                {"InvoiceTotal", Money.Naira(inv.TotalAmount)},
                {"BalanceDue", Money.Naira(inv.TotalAmount - inv.AmountPaid)},
                {"WorkshopName", WorkshopName()}}
            ' Templated "JobCompleted" email with subject "Invoice <number> — <workshop>" and the
            ' PDF attached.
            Return svc.SendTemplated("JobCompleted", cust.EmailAddress, "Invoice " & inv.InvoiceNumber & " — " & WorkshopName(),
                fields, path, inv.CustomerId, inv.JobCardId, _actorUserId, _actorName)
        End If
        ' Parts Sale counter invoice — sent directly.
        Return svc.SendDirect(cust.EmailAddress, "Parts Sale invoice " & inv.InvoiceNumber & " — " & WorkshopName(),
            "Thank you for your purchase. Please find attached Parts Sale invoice " & inv.InvoiceNumber &
            " (total " & Money.Naira(inv.TotalAmount) & ", balance " & Money.Naira(inv.TotalAmount - inv.AmountPaid) & ").",
            path, inv.CustomerId, Nothing, _actorUserId, _actorName)
    End Function

    Private Function TemplateBody(key As String) As String
        ' Looks up the stored WhatsApp body for the key. A null or empty result falls back to the
        ' default below, whose placeholders match the field keys ComposeWhatsApp supplies.
        Dim b As String = New MessageTemplateRepository(_provider).Body(key, "WhatsApp")
        If Not String.IsNullOrEmpty(b) Then Return b
        Return "Hello {CustomerName}, your balance on {JobCardNumber} is {BalanceDue}. - {WorkshopName}"
    End Function

    Private Function WorkshopName() As String
        ' ExecuteScalar yields the first column of the first row, so only one workshop profile row
        ' is read.
        Dim v As Object = _provider.ExecuteScalar("SELECT WorkshopName FROM tblWorkshopProfile")
        ' Nothing or DBNull falls back to a generic name, so messages never carry an empty
        ' workshop name.
        If v IsNot Nothing AndAlso Not Convert.IsDBNull(v) Then Return Convert.ToString(v)
        Return "Our workshop"
    End Function
#End Region

#Region "Test seams"
    ' Each mirrors an interaction on the form so the integration suite can drive
    ' it without invoking a private click handler by name.

    ''' <summary>Runs the form's own Load handler — loads the saved invoice (view
    ''' mode) or seeds the editable bill-entry grid (create mode, with a job).</summary>
    Friend Sub TestInit()
        ' Calls the Load handler directly, since Load fires only when the form is shown.
        frmInvoiceView_Load(Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>Types one line into the bill-entry grid and recalculates the
    ''' totals.</summary>
    Friend Sub TestAddLine(description As String, qty As Decimal, unit As Decimal)
        UiInteractable.Guard(_grid, "frmInvoiceView.TestAddLine", True)
        ' Positional values fill from the first column: in a counter-sale grid they land in
        ' Description, Qty and Unit, as invariant text.
        _grid.Rows.Add(description, qty.ToString(CultureInfo.InvariantCulture), unit.ToString(CultureInfo.InvariantCulture))
        RecalcTotals()
    End Sub

    ''' <summary>Selects a labour price-book entry and presses 'Add labour'.</summary>
    Friend Sub TestAddLabour(serviceIndex As Integer)
        UiInteractable.Guard(_cboService, "frmInvoiceView.TestAddLabour(service)", False)
        UiInteractable.Guard(_btnAddLabour, "frmInvoiceView.TestAddLabour(press Add labour)", False)
        ' An index outside the combo's items raises ArgumentOutOfRangeException from the ComboBox.
        _cboService.SelectedIndex = serviceIndex
        OnAddLabour(Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>Parts-Sale create-mode path: "pick" a stock item as the
    ''' 'Add part…' button would.</summary>
    Friend Sub TestAddPart(itemId As Long)
        UiInteractable.Guard(_btnAddPart, "frmInvoiceView.TestAddPart(press Add part)", False)
        ' Bypasses the picker dialog. An unknown id adds nothing.
        Dim item As InventoryItem = New InventoryItemRepository(_provider).GetById(itemId)
        If item IsNot Nothing Then AddPartRow(item)
    End Sub

    ''' <summary>Types a discount amount (raising TextChanged like a keystroke) so
    ''' the VAT / total recalc runs exactly as a typist's would.</summary>
    Friend Sub TestSetDiscount(amount As Decimal)
        UiInteractable.Guard(_txtDiscount, "frmInvoiceView.TestSetDiscount", False)
        ' Setting Text raises TextChanged, which runs RecalcTotals just as typing would.
        _txtDiscount.Text = amount.ToString(CultureInfo.CurrentCulture)
    End Sub

    ''' <summary>The VAT figure currently displayed (computed by TaxService).</summary>
    Friend ReadOnly Property TestVatDisplayed As Decimal
        Get
            ' Reads the VAT box as text; unparseable text gives 0.
            Dim v As Decimal : Decimal.TryParse(_txtVat.Text.Trim(), NumberStyles.Number, CultureInfo.InvariantCulture, v) : Return v
        End Get
    End Property

    ''' <summary>Creates the invoice as the 'Create Invoice' button does and
    ''' returns the created invoice id (0 on failure).</summary>
    Friend Function TestCreate() As Long
        UiInteractable.Guard(_btnPrimary, "frmInvoiceView.TestCreate", False)
        ' Unlike OnCreate, this neither prints nor closes. The result is ignored: a failed create
        ' leaves _invoiceId at 0, and the reason in TestError.
        CreateCore()
        Return _invoiceId
    End Function

    ''' <summary>The bill-entry grid (create mode) / read-only line grid.</summary>
    Friend ReadOnly Property TestEntryGrid As DataGridView
        Get
            Return _grid
        End Get
    End Property

    ''' <summary>The seeded bill rows as [Description, Qty, Unit, Source, Billed]
    ''' string tuples ('Billed' is True/False) — the assertable view of what the
    ''' bill will carry, including the ticked-to-bill checkbox state.</summary>
    Friend ReadOnly Property TestSeededRows As List(Of String())
        Get
            Dim l As New List(Of String())
            For Each r As DataGridViewRow In _grid.Rows
                If Not r.IsNewRow Then
                    ' Billed goes through IsBilled, so an empty checkbox reports True. Source is
                    ' empty when the grid has no Source column.
                    l.Add(New String() {Convert.ToString(r.Cells("Description").Value),
                                        Convert.ToString(r.Cells("Qty").Value),
                                        Convert.ToString(r.Cells("Unit").Value),
                                        If(_grid.Columns.Contains("Source"), Convert.ToString(r.Cells("Source").Value), ""),
                                        IsBilled(r).ToString()})
                End If
            Next
            Return l
        End Get
    End Property

    ''' <summary>Toggles the bill checkbox of one seeded row and recalculates the
    ''' totals.</summary>
    Friend Sub TestSetBilled(rowIndex As Integer, billed As Boolean)
        UiInteractable.Guard(_grid, "frmInvoiceView.TestSetBilled", True)
        ' Writes the checkbox value and recomputes explicitly, without going through a click.
        _grid.Rows(rowIndex).Cells("Bill").Value = billed
        RecalcTotals()
    End Sub

    ''' <summary>The totals block currently displayed (Subtotal / Discount / VAT /
    ''' Total) — recalculated from the ticked bill lines.</summary>
    Friend ReadOnly Property TestTotalsText As String
        Get
            Return _lblTotals.Text
        End Get
    End Property

    Friend Function TestComposeWhatsApp() As String
        ' Only the wa.me URL is returned; the body and number are dropped.
        Return ComposeWhatsApp().Url
    End Function

    ''' <summary>Drives the email path (the 'Email' button's guts) for the
    ''' invoice just created — routing included.</summary>
    Friend Function TestEmailInvoice() As SendResult
        ' Same routing as the Email button, including the job-or-counter-sale choice, returned
        ' without touching the status line.
        Return EmailInvoiceCore()
    End Function

    ''' <summary>Whether the 'Email' button is enabled (false until the workshop's
    ''' mailbox is configured).</summary>
    Friend ReadOnly Property TestEmailEnabled As Boolean
        Get
            Return _btnEmail.Enabled
        End Get
    End Property

    ''' <summary>
    ''' Calls VoidInvoice directly with the reason given, then reloads and reports as OnVoid does.
    ''' </summary>
    Friend Sub TestVoid(reason As String)
        ' mirrors OnVoid without a modal prompt
        Try
            Call New InvoiceService(_provider).VoidInvoice(_invoiceId, reason, _actorUserId, _actorName)
            LoadInvoice()
            _lblInfo.Text = "Invoice voided."
        Catch ex As Exception
            _lblInfo.Text = ex.Message
        End Try
    End Sub

    Friend ReadOnly Property TestInvoiceId As Long
        Get
            Return _invoiceId
        End Get
    End Property
    Friend ReadOnly Property TestError As String
        Get
            Return _lblInfo.Text
        End Get
    End Property

    ''' <summary>Whether the Void button is currently enabled (false right after voiding).</summary>
    Friend ReadOnly Property TestVoidEnabled As Boolean
        Get
            Return _btnVoid.Enabled
        End Get
    End Property

    ''' <summary>The caption of the 'Take Payment' / 'Receipts' button — the Paid-invoice
    ''' branch is observable without opening the modal receipts window.</summary>
    Friend ReadOnly Property TestPayActionText As String
        Get
            Return _btnPay.Text
        End Get
    End Property

    ''' <summary>Builds the payments view the 'Take Payment' / 'Receipts' button
    ''' opens so a test can show it non-modally and assert its rendered state.</summary>
    Friend Function TestOpenPaymentsView() As frmPayments
        ' The caller receives an unshown form and is responsible for showing and disposing it.
        Return New frmPayments(_provider, _guard, _invoiceId, _actorUserId, _actorName, _isPaid)
    End Function

    ''' <summary>A freshly built print model for the saved invoice.</summary>
    Friend Function TestFreshInvoiceModel() As InvoicePrintModel
        ' Builds the print model for the saved invoice without writing a PDF.
        Return New BillingPrintService(_provider).BuildInvoiceModel(_invoiceId)
    End Function
#End Region

    Private Function InputReason(prompt As String) As String
        ' The prompt window uses the form's caption as its title and returns an empty string on
        ' Cancel.
        Return InputBox(prompt, Text)
    End Function
End Class
