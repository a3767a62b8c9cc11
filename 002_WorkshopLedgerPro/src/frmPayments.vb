Imports System.Data
Imports System.Windows.Forms
Imports WorkshopLedgerPro.ThermalReceiptPrinter

Public Class frmPayments
    Inherits ThemedForm

    ''' <summary>
    ''' Database provider passed to every repository and service the form creates. A new repository
    ''' or service is built for each call instead of being kept.
    ''' </summary>
    Private ReadOnly _provider As IDbProvider
    ''' <summary>
    ''' Permission checker. When it is Nothing, OnSave and VoidCore skip their checks and the action
    ''' goes ahead.
    ''' </summary>
    Private ReadOnly _guard As Licensing.AccessGuard
    ''' <summary>
    ''' Passed with _actorName to each service call that records or voids a payment or dispatches a
    ''' receipt.
    ''' </summary>
    Private ReadOnly _actorUserId As Long?
    Private ReadOnly _actorName As String
    ''' <summary>
    ''' The one invoice this window reads and pays against for its whole lifetime.
    ''' </summary>
    Private ReadOnly _invoiceId As Long
    ''' <summary>
    ''' When True, BuildUi never creates the amount, method, reference and Take Payment controls, so
    ''' those fields stay Nothing.
    ''' </summary>
    Private ReadOnly _receiptsOnly As Boolean

    Private _lblTotals As Label
    Private _txtAmount As TextBox
    Private _cboMethod As ComboBox
    Private _txtRef As TextBox
    Private _btnTakePayment As Button
    Private _rdo58 As RadioButton
    Private _rdo80 As RadioButton
    Private _grid As DataGridView
    Private _lblInfo As Label

    ''' <summary>
    ''' Payments of the invoice as last read by RefreshList. It is Nothing until the first refresh, and
    ''' TestPaymentCount reports that as zero.
    ''' </summary>
    Private _rows As List(Of Payment)
    ''' <summary>
    ''' Outcome of the latest receipt dispatch, kept so the test seam can read its status after a
    ''' save or reprint.
    ''' </summary>
    Private _lastDispatch As DispatchResult
    ''' <summary>
    ''' Printer override. Nothing means the configured printer is used, but an empty string set
    ''' through TestSetPrinter still counts as an override.
    ''' </summary>
    Private _receiptPrinter As String = Nothing

    ''' <summary>
    ''' Id returned by TakePayment for the last payment saved in this window. It stays zero if none
    ''' was recorded.
    ''' </summary>
    Public Property SavedPaymentId As Long

    Public Sub New(provider As IDbProvider, guard As Licensing.AccessGuard,
                   invoiceId As Long, actorUserId As Long?, actorName As String,
                   Optional receiptsOnly As Boolean = False)
        _provider = provider
        _guard = guard
        _invoiceId = invoiceId
        _actorUserId = actorUserId
        _actorName = actorName
        _receiptsOnly = receiptsOnly
        ' Controls are built in the constructor, so they exist before Load runs and before any
        ' test-seam call.
        BuildUi()
    End Sub

    Private Sub BuildUi()
        Text = If(_receiptsOnly, "Receipts", "Payments")
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(460, 520)
        Font = UiTheme.BaseFont

        ' ---- centre: receipt history grid ----
        Dim centre As New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(0, 4, 0, 4)}
        _grid = New DataGridView With {
            .Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False,
            .RowHeadersVisible = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        centre.Controls.Add(_grid)
        ' Docked controls are laid out starting from the last one added, so this Fill panel, added
        ' first, gets only the space left by the top and bottom panels added later.
        Controls.Add(centre)

        ' ---- top: totals + take payment + width ----
        Dim top As New Panel With {.Dock = DockStyle.Top, .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink, .Padding = New Padding(20, 12, 20, 8)}
        ' A fixed-width font keeps the padded captions of the totals text lined up in one column.
        _lblTotals = New Label With {.Location = New Point(0, 0), .Size = New Size(420, 64),
            .Font = New Font("Consolas", 10.0!)}
        top.Controls.Add(_lblTotals)

        If _receiptsOnly Then
            ' Payment fields are not built in receipts-only mode, so no payment
            ' can be recorded from this window.
            Dim lblW As New Label With {.Text = "Receipt width", .Location = New Point(0, 72), .Size = New Size(104, 22)}
            ' The width choice moves up to the row the amount field would take in the other
            ' layout.
            _rdo58 = New RadioButton With {.Text = "58 mm", .Location = New Point(110, 70), .Size = New Size(80, 24)}
            _rdo80 = New RadioButton With {.Text = "80 mm", .Location = New Point(196, 70), .Size = New Size(80, 24)}
            top.Controls.AddRange(New Control() {lblW, _rdo58, _rdo80})
            Controls.Add(top)
        Else
            Dim lblA As New Label With {.Text = "Amount (₦)", .Location = New Point(0, 72), .Size = New Size(100, 22)}
            _txtAmount = New TextBox With {.Location = New Point(110, 70), .Width = 300}
            Dim lblM As New Label With {.Text = "Method", .Location = New Point(0, 104), .Size = New Size(100, 22)}
            _cboMethod = New ComboBox With {.Location = New Point(110, 102), .Width = 300, .DropDownStyle = ComboBoxStyle.DropDownList}
            Dim lblR As New Label With {.Text = "Reference", .Location = New Point(0, 136), .Size = New Size(100, 22)}
            _txtRef = New TextBox With {.Location = New Point(110, 134), .Width = 300}
            Dim lblW As New Label With {.Text = "Receipt width", .Location = New Point(0, 168), .Size = New Size(104, 22)}
            _rdo58 = New RadioButton With {.Text = "58 mm", .Location = New Point(110, 166), .Size = New Size(80, 24)}
            _rdo80 = New RadioButton With {.Text = "80 mm", .Location = New Point(196, 166), .Size = New Size(80, 24)}
            _btnTakePayment = New Button With {.Text = "Take Payment", .Location = New Point(110, 198), .Size = New Size(140, 30)}
            AddHandler _btnTakePayment.Click, AddressOf OnSave
            top.Controls.AddRange(New Control() {lblA, lblM, lblR, lblW,
                                                 _txtAmount, _cboMethod, _txtRef,
                                                 _rdo58, _rdo80, _btnTakePayment})
            Controls.Add(top)
            ' Tab order follows the entry fields from top to bottom. TestAmountTabIndex reads the
            ' first stop.
            _txtAmount.TabIndex = 0 : _cboMethod.TabIndex = 1 : _txtRef.TabIndex = 2
            _rdo58.TabIndex = 3 : _rdo80.TabIndex = 4 : _btnTakePayment.TabIndex = 5
            ' Pressing Enter presses Take Payment. Receipts-only mode sets no AcceptButton, so
            ' TestAcceptButtonText returns an empty string there.
            AcceptButton = _btnTakePayment
        End If

        Dim bottom As New Panel With {.Dock = DockStyle.Bottom, .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink, .Padding = New Padding(20, 6, 20, 12)}
        ' Void and reprint work on the grid's current row, so they are built in both modes.
        Dim btnVoid As New Button With {.Text = "Void payment", .Location = New Point(0, 0), .Size = New Size(130, 30)}
        Dim btnReprint As New Button With {.Text = "Reprint receipt", .Location = New Point(138, 0), .Size = New Size(140, 30)}
        AddHandler btnVoid.Click, AddressOf OnVoid
        AddHandler btnReprint.Click, AddressOf OnReprint
        ' A maximum width with zero height lets long messages wrap at 420 pixels while the label
        ' grows downward.
        _lblInfo = New Label With {.Location = New Point(0, 36), .AutoSize = True, .MaximumSize = New Size(420, 0), .ForeColor = Color.DimGray}
        bottom.Controls.AddRange(New Control() {btnVoid, btnReprint, _lblInfo})
        Controls.Add(bottom)
    End Sub

    Private Sub frmPayments_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' _cboMethod is Nothing in receipts-only mode, so the method list is filled only when
        ' payment entry exists.
        If _cboMethod IsNot Nothing Then
            For Each m In {"Cash", "BankTransfer", "POS", "Cheque", "MobileTransfer"}
                _cboMethod.Items.Add(m)
            Next
            ' DropDownList accepts no typed text, so selecting the first item ensures a method is
            ' always chosen.
            _cboMethod.SelectedIndex = 0
        End If
        ' Falls back to 80 when no configuration is loaded. Any width of 58 or less selects 58 mm;
        ' anything above, such as 76, selects 80 mm.
        Dim w As Integer = If(Startup.Config IsNot Nothing, Startup.Config.ReceiptWidthMm, 80)
        _rdo58.Checked = (w <= 58)
        _rdo80.Checked = Not _rdo58.Checked
        ' RefreshList fills the totals and grid and needs the controls built in the constructor.
        RefreshList()
    End Sub

    ''' <summary>
    ''' Rereads the invoice and its payments from the database. It runs after Load, after a saved
    ''' payment and after a void.
    ''' </summary>
    Private Sub RefreshList()
        Dim inv = New InvoiceRepository(_provider).GetById(_invoiceId)
        ' When the invoice is missing, only the totals label changes; the grid and _rows keep what
        ' they held.
        If inv Is Nothing Then
            _lblTotals.Text = "Invoice not found."
            Return
        End If
        ' Balance is the stored total minus the stored amount paid. For example, a total of 50,000
        ' with 20,000 paid shows 30,000.
        _lblTotals.Text = "Invoice:  " & inv.InvoiceNumber & Environment.NewLine &
            "Total:    " & Money.Naira(inv.TotalAmount) & Environment.NewLine &
            "Paid:     " & Money.Naira(inv.AmountPaid) & Environment.NewLine &
            "Balance:  " & Money.Naira(inv.TotalAmount - inv.AmountPaid)

        _rows = New PaymentRepository(_provider).ListByInvoice(_invoiceId)
        ' Rows are copied into a DataTable of display strings, so dates and amounts show already
        ' formatted. PaymentId stays a Long for SelectedPaymentId to read back.
        Dim dt As New DataTable()
        dt.Columns.Add("PaymentId", GetType(Long))
        dt.Columns.Add("Receipt", GetType(String))
        dt.Columns.Add("Date", GetType(String))
        dt.Columns.Add("Method", GetType(String))
        dt.Columns.Add("Amount", GetType(String))
        dt.Columns.Add("Status", GetType(String))
        ' Voided payments stay in the list, marked VOID, rather than being dropped.
        For Each p In _rows
            dt.Rows.Add(p.PaymentId, p.ReceiptNumber, UiTheme.FriendlyDateOnly(p.PaymentDate),
                        p.PaymentMethod, Money.Naira(p.Amount), If(p.IsVoided, "VOID", "OK"))
        Next
        _grid.DataSource = dt
        ' The id column stays in the grid but is hidden. The Contains check covers the case where
        ' no column of that name was generated.
        If _grid.Columns.Contains("PaymentId") Then _grid.Columns("PaymentId").Visible = False
    End Sub

    ''' <summary>
    ''' Maps the radio pair to the width sent to the printing service: 58 when the 58 mm button is
    ''' checked, otherwise 80.
    ''' </summary>
    Private Function WidthMm() As Integer
        Return If(_rdo58.Checked, 58, 80)
    End Function

    Private Sub OnSave(sender As Object, e As EventArgs)
        _lblInfo.Text = ""
        ' Permission is checked before the amount, so an unauthorised user sees the permission
        ' message even if the amount is invalid.
        If _guard IsNot Nothing AndAlso Not _guard.CanAccess("Payments.Record") Then
            _lblInfo.Text = "You do not have permission to record payments."
            Return
        End If
        Dim amount As Decimal
        ' Parsing uses the current culture. Zero, negative amounts and text such as "abc" are
        ' rejected before anything is saved.
        If Not Decimal.TryParse(_txtAmount.Text.Trim(), amount) OrElse amount <= 0D Then
            _lblInfo.Text = "Enter a valid amount greater than zero."
            Return
        End If
        ' Any exception from saving, refreshing or dispatching is shown in _lblInfo instead of
        ' being passed up.
        Try
            Dim p As New Payment With {.InvoiceId = _invoiceId, .Amount = amount,
                .PaymentMethod = Convert.ToString(_cboMethod.SelectedItem),
                .ReferenceNumber = _txtRef.Text.Trim()}
            SavedPaymentId = New PaymentService(_provider).TakePayment(p, _actorUserId, _actorName)
            ' Only the amount is cleared; the method and reference keep their values for the next
            ' entry.
            _txtAmount.Clear()
            RefreshList()
            ' Dispatch runs after the refresh, so the grid already lists the new payment. The
            ' dispatch message is appended after "Payment recorded. ".
            DispatchReceipt(SavedPaymentId, "Payment recorded. ")
        Catch ex As Exception
            _lblInfo.Text = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Sends one receipt through BillingPrintService at the chosen width, keeps the result in
    ''' _lastDispatch and shows its message after the given prefix.
    ''' </summary>
    Private Sub DispatchReceipt(paymentId As Long, prefix As String)
        Dim printer As String = ResolveReceiptPrinter()
        _lastDispatch = New BillingPrintService(_provider).DispatchReceipt(paymentId, WidthMm(), printer, _actorUserId, _actorName)
        Select Case _lastDispatch.Status
            Case DispatchStatus.Printed
                _lblInfo.Text = prefix & _lastDispatch.Message
            Case DispatchStatus.NoPrinterConfigured
                _lblInfo.Text = prefix & _lastDispatch.Message
            Case Else
                _lblInfo.Text = prefix & _lastDispatch.Message
        End Select
    End Sub

    ''' <summary>The configured receipt printer, unless a test injected one.</summary>
    Private Function ResolveReceiptPrinter() As String
        ' The override wins. Otherwise the configured printer is used, or an empty string when no
        ' configuration is loaded.
        If _receiptPrinter IsNot Nothing Then Return _receiptPrinter
        Return If(Startup.Config IsNot Nothing, Startup.Config.ReceiptPrinter, "")
    End Function

    ''' <summary>
    ''' Returns zero when no row is current or its id cell is empty. Callers treat zero as nothing
    ''' selected.
    ''' </summary>
    Private Function SelectedPaymentId() As Long
        If _grid.CurrentRow Is Nothing Then Return 0
        Dim v = _grid.CurrentRow.Cells("PaymentId").Value
        If v Is Nothing OrElse Convert.IsDBNull(v) Then Return 0
        Return Convert.ToInt64(v)
    End Function

    Private Sub OnVoid(sender As Object, e As EventArgs)
        _lblInfo.Text = ""
        Dim paymentId As Long = SelectedPaymentId()
        If paymentId = 0 Then
            _lblInfo.Text = "Select a payment to void."
            Return
        End If
        ' InputBox returns an empty string on cancel, so cancelling and entering a blank reason
        ' both stop here without a message.
        Dim reason As String = InputBox("Void payment - reason:", "Void payment")
        If String.IsNullOrWhiteSpace(reason) Then Return
        VoidCore(paymentId, reason)
    End Sub

    ''' <summary>
    ''' OnVoid and TestVoid both call this, so the permission check here applies to both paths.
    ''' </summary>
    Private Sub VoidCore(paymentId As Long, reason As String)
        If _guard IsNot Nothing AndAlso Not _guard.CanAccess("Payments.Void") Then
            _lblInfo.Text = "You do not have permission to void payments."
            Return
        End If
        Try
            ' The Call keyword is needed because the statement begins with New.
            Call New PaymentService(_provider).VoidPayment(paymentId, reason, _actorUserId, _actorName)
            ' Refreshes after the void, so the totals and the VOID status are reread from the
            ' database.
            RefreshList()
            _lblInfo.Text = "Payment voided; the balance is re-derived."
        Catch ex As Exception
            _lblInfo.Text = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Reprints the selected payment's receipt at the current width choice. No permission check is
    ''' made on this path.
    ''' </summary>
    Private Sub OnReprint(sender As Object, e As EventArgs)
        _lblInfo.Text = ""
        Dim paymentId As Long = SelectedPaymentId()
        If paymentId = 0 Then
            _lblInfo.Text = "Select a payment to reprint."
            Return
        End If
        DispatchReceipt(paymentId, "Reprint: ")
    End Sub

#Region "test seam"
    Friend Sub TestInit()
        ' Runs the Load handler directly, so tests get filled controls without showing the form.
        frmPayments_Load(Nothing, EventArgs.Empty)
    End Sub

    Friend Sub TestSetPrinter(printerName As String)
        _receiptPrinter = printerName
    End Sub

    Friend Function TestResolvedPrinter() As String
        Return ResolveReceiptPrinter()
    End Function

    Friend Sub TestSetWidth(mm As Integer)
        ' Uses the same rule as Load: 58 or less picks 58 mm, anything else picks 80 mm.
        _rdo58.Checked = (mm <= 58)
        _rdo80.Checked = Not _rdo58.Checked
    End Sub

    ''' <summary>Types into the entry fields and presses Take Payment.</summary>
    Friend Sub TestTakePayment(amount As Decimal, method As String, reference As String)
        ' Each control is passed to UiInteractable.Guard with a label naming its step before
        ' anything is typed into it.
        UiInteractable.Guard(_txtAmount, "frmPayments.TestTakePayment(amount)", False)
        UiInteractable.Guard(_cboMethod, "frmPayments.TestTakePayment(method)", False)
        UiInteractable.Guard(_txtRef, "frmPayments.TestTakePayment(reference)", False)
        UiInteractable.Guard(_btnTakePayment, "frmPayments.TestTakePayment(press Take Payment)", False)
        ' Current-culture formatting writes the same decimal separator that OnSave parses.
        _txtAmount.Text = amount.ToString(System.Globalization.CultureInfo.CurrentCulture)
        _cboMethod.SelectedItem = method
        _txtRef.Text = reference
        ' Calls the click handler directly, so the permission and amount checks run just as for a
        ' real button press.
        OnSave(Nothing, EventArgs.Empty)
    End Sub

    Friend Sub TestVoid(paymentId As Long, reason As String)
        VoidCore(paymentId, reason)
    End Sub

    ''' <summary>Selection-independent reprint; returns the dispatch outcome.</summary>
    Friend Function TestReprint(paymentId As Long) As String
        ' Uses the given id instead of the grid selection.
        DispatchReceipt(paymentId, "Reprint: ")
        Return _lastDispatch.Status.ToString()
    End Function

    Friend ReadOnly Property TestLastDispatch As String
        Get
            Return _lastDispatch.Status.ToString()
        End Get
    End Property

    Friend ReadOnly Property TestPaymentCount As Integer
        Get
            Return If(_rows Is Nothing, 0, _rows.Count)
        End Get
    End Property

    Friend ReadOnly Property TestBalance As Decimal
        Get
            ' Reads the invoice fresh from the database rather than from the label, so it reflects
            ' changes made since the last refresh. A missing invoice gives zero.
            Dim inv = New InvoiceRepository(_provider).GetById(_invoiceId)
            Return If(inv Is Nothing, 0D, inv.TotalAmount - inv.AmountPaid)
        End Get
    End Property

    Friend ReadOnly Property TestError As String
        Get
            ' Returns whatever _lblInfo shows, including success and dispatch messages, not only
            ' errors.
            Return _lblInfo.Text
        End Get
    End Property

    Friend ReadOnly Property TestAcceptButtonText As String
        Get
            Dim b = TryCast(Me.AcceptButton, Button)
            Return If(b IsNot Nothing, b.Text, "")
        End Get
    End Property

    Friend ReadOnly Property TestAmountTabIndex As Integer
        Get
            Return _txtAmount.TabIndex
        End Get
    End Property
#End Region

End Class
