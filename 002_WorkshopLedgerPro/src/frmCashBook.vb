Imports WorkshopLedgerPro.Licensing

''' <summary>
''' Cash Book (A10.3b). A date-filtered running ledger of every
''' locally-recorded money movement -- invoice payments (money in), other
''' income (money in) and expenses (money out) -- with a running balance,
''' the expected in-drawer (cash) figure and a by-method breakdown. Entries
''' are recorded on the income / expense screens; this is the reconciliation
''' view. Voiding works in place for income/expense rows; a payment is
''' voided on its invoice.
''' </summary>
Partial Public Class frmCashBook
    Inherits ThemedForm

    Private ReadOnly _provider As IDbProvider
    ''' <summary>
    ''' When _guard is Nothing, every permission check on this form passes. The actor id and
    ''' name are handed unchanged to each dialog and service call.
    ''' </summary>
    Private ReadOnly _guard As AccessGuard
    Private ReadOnly _actorUserId As Long?
    Private ReadOnly _actorName As String

    ''' <summary>
    ''' The last view built by RefreshList, replaced on every reload. Grid row i is built from
    ''' Entries(i), and SelectedEntry relies on that match.
    ''' </summary>
    Private _view As CashBookView

    Public Sub New(provider As IDbProvider, guard As AccessGuard,
                   actorUserId As Long?, actorName As String)
        _provider = provider
        _guard = guard
        _actorUserId = actorUserId
        _actorName = actorName
        ' The controls must exist before the Load handler sets the pickers and button states.
        BuildUi()
    End Sub

    Private Sub BuildUi()
        Text = "Cash Book"
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(940, 560)
        Font = UiTheme.BaseFont

        Dim gridPanel As New Panel() With {.Dock = DockStyle.Fill, .Padding = New Padding(0, 8, 0, 0)}
        ' The grid is read-only with one full-row selection, so CurrentRow always stands for
        ' at most one cash-book entry.
        _grid = New DataGridView() With {.Dock = DockStyle.Fill, .ReadOnly = True,
            .AllowUserToAddRows = False, .RowHeadersVisible = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        gridPanel.Controls.Add(_grid)
        Controls.Add(gridPanel)

        ' WinForms docks the most recently added control first. Because the fill panel was
        ' added before the top and bottom panels, those two take their edges and the grid gets
        ' the space left between them.
        Dim top As New Panel() With {.Dock = DockStyle.Top, .Height = 86}
        ' -- From / To -----------------------------------------------------
        top.Controls.Add(New Label() With {.Text = "From", .Location = New Point(10, 14), .AutoSize = True})
        _dtFrom = New DateTimePicker() With {.Location = New Point(56, 11), .Width = 124,
            .Format = DateTimePickerFormat.Short}
        top.Controls.Add(New Label() With {.Text = "To", .Location = New Point(190, 14), .AutoSize = True})
        _dtTo = New DateTimePicker() With {.Location = New Point(216, 11), .Width = 124,
            .Format = DateTimePickerFormat.Short}
        _btnRefresh = New Button() With {.Text = "Show", .Location = New Point(350, 9), .Size = New Size(80, 30)}
        AddHandler _btnRefresh.Click, Sub(s, e) RefreshList()
        ' -- Record actions ------------------------------------------------
        _btnIncome = New Button() With {.Text = "Record income", .Location = New Point(444, 9), .Size = New Size(140, 30)}
        AddHandler _btnIncome.Click, AddressOf OnRecordIncome
        _btnExpense = New Button() With {.Text = "Record expense", .Location = New Point(592, 9), .Size = New Size(146, 30)}
        AddHandler _btnExpense.Click, AddressOf OnRecordExpense
        _btnCategories = New Button() With {.Text = "Manage categories", .Location = New Point(748, 9), .Size = New Size(160, 30)}
        AddHandler _btnCategories.Click, AddressOf OnManageCategories
        ' -- Row actions (the selected grid row) ---------------------------
        _btnVoidRow = New Button() With {.Text = "Void selected", .Location = New Point(10, 48), .Size = New Size(140, 30)}
        AddHandler _btnVoidRow.Click, AddressOf OnVoidRow
        _btnOpenInvoice = New Button() With {.Text = "Open invoice", .Location = New Point(158, 48), .Size = New Size(130, 30)}
        AddHandler _btnOpenInvoice.Click, AddressOf OnOpenInvoice
        top.Controls.Add(New Label() With {.Text = "(select a row)", .Location = New Point(298, 54),
            .AutoSize = True, .ForeColor = Color.DimGray})
        top.Controls.AddRange(New Control() {_dtFrom, _dtTo, _btnRefresh, _btnIncome, _btnExpense,
                                              _btnCategories, _btnVoidRow, _btnOpenInvoice})
        Controls.Add(top)

        ' GrowAndShrink lets the panel size itself to the three stacked labels instead of
        ' using a fixed height.
        Dim bottom As New Panel() With {.Dock = DockStyle.Bottom, .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink, .Padding = New Padding(0, 6, 0, 10)}
        _lblDrawer = New Label() With {.Location = New Point(10, 6), .Size = New Size(360, 26), .Font = UiTheme.BoldFont}
        _lblMethods = New Label() With {.Location = New Point(10, 34), .Size = New Size(900, 24), .ForeColor = Color.DimGray}
        _lblInfo = New Label() With {.Location = New Point(10, 60), .Size = New Size(900, 22), .ForeColor = Color.DimGray}
        bottom.Controls.AddRange(New Control() {_lblDrawer, _lblMethods, _lblInfo})
        Controls.Add(bottom)
    End Sub

    Private Sub frmCashBook_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim f As DateTime
        Dim t As DateTime
        ' MonthDates fills f and t through its ByRef arguments, so the window opens on the
        ' range it returns for today.
        CashBookService.MonthDates(DateTime.Today, f, t)
        _dtFrom.Value = f
        _dtTo.Value = t
        ' A missing guard enables every record button. Otherwise each button follows its own
        ' permission key.
        _btnIncome.Enabled = (_guard Is Nothing OrElse _guard.CanAccess("OtherIncome.Record"))
        _btnExpense.Enabled = (_guard Is Nothing OrElse _guard.CanAccess("Expenses.Record"))
        _btnCategories.Enabled = (_guard Is Nothing OrElse _guard.CanAccess("CashBook.ManageCategories"))
        RefreshList()
    End Sub

    Private Sub RefreshList()
        Dim fromIso As String = Nothing
        Dim toIso As String = Nothing
        ' Taking .Date drops the pickers' time of day. The local From/To days are then turned
        ' into UTC ISO bounds comparable with the stored UTC timestamps.
        DateRangeHelper.UtcBoundsForLocalDates(_dtFrom.Value.Date, _dtTo.Value.Date,
                                               fromIso, toIso, Nothing)
        ' A new service builds the whole view on every reload; nothing from the previous view
        ' is kept.
        _view = New CashBookService(_provider).Build(fromIso, toIso)

        ' Every column is text, holding already-formatted amounts. An entry with AmountIn 5000
        ' and AmountOut 0 shows In formatted, Out blank, and Balance always filled, even when
        ' zero.
        Dim t As New DataTable()
        t.Columns.Add("Date", GetType(String))
        t.Columns.Add("Type", GetType(String))
        t.Columns.Add("Ref", GetType(String))
        t.Columns.Add("Method", GetType(String))
        t.Columns.Add("In", GetType(String))
        t.Columns.Add("Out", GetType(String))
        t.Columns.Add("Balance", GetType(String))
        ' Rows are added in Entries order, which keeps table row index and entry index aligned.
        For Each en As CashBookEntry In _view.Entries
            t.Rows.Add(UiTheme.FriendlyDateOnly(en.EntryDate), en.Kind, If(en.Reference, ""), en.Method,
                       If(en.AmountIn = 0D, "", Money.Naira(en.AmountIn)),
                       If(en.AmountOut = 0D, "", Money.Naira(en.AmountOut)),
                       Money.Naira(en.RunningBalance))
        Next
        _grid.DataSource = t

        _lblDrawer.Text = "Expected in drawer (cash): " & Money.Naira(_view.ExpectedInDrawer)
        Dim parts As New List(Of String)
        For Each kv As KeyValuePair(Of String, Decimal) In _view.BalanceByMethod
            parts.Add(kv.Key & " " & Money.Naira(kv.Value))
        Next
        ' The method name leads each string, so the parts sort alphabetically by method. For
        ' example, "Cash …" comes before "Transfer …".
        parts.Sort()
        ' An empty BalanceByMethod means the period had no movements, so the text is replaced
        ' by a message.
        _lblMethods.Text = If(parts.Count = 0, "No movements in this period.",
                              "By method:  " & String.Join("   ", parts.ToArray()))
        ' Net is TotalIn minus TotalOut. For example, In 12000 and Out 4500 give Net 7500; Net
        ' is negative when more went out than came in.
        _lblInfo.Text = _view.Entries.Count & " entr(ies)   In " & Money.Naira(_view.TotalIn) &
            "   Out " & Money.Naira(_view.TotalOut) &
            "   Net " & Money.Naira(_view.TotalIn - _view.TotalOut)
    End Sub

    Private Sub OnRecordIncome(sender As Object, e As EventArgs)
        Using dlg As New frmOtherIncomeEdit(_provider, _guard, _actorUserId, _actorName)
            ' Only an OK result reloads, so a cancelled dialog leaves the grid as it was.
            If dlg.ShowDialog(Me) = DialogResult.OK Then RefreshList()
        End Using
    End Sub

    Private Sub OnManageCategories(sender As Object, e As EventArgs)
        Using dlg As New frmCashCategories(_provider, _guard, _actorUserId, _actorName)
            dlg.ShowDialog(Me)
        End Using
        ' The reload runs whatever the dialog returned, because renames or deactivations made
        ' there do not report back through a result.
        RefreshList()
    End Sub

    Private Sub OnRecordExpense(sender As Object, e As EventArgs)
        Dim dlg As New frmExpenseEdit(_provider, _guard, _actorUserId, _actorName, Nothing)
        Try
            If dlg.ShowDialog(Me) = DialogResult.OK Then RefreshList()
        Finally
            ' The Finally block disposes the dialog even if ShowDialog throws, which is the
            ' same lifetime a Using block gives.
            dlg.Dispose()
        End Try
    End Sub

    ''' <summary>The CashBookEntry behind the selected grid row, or
    ''' Nothing when none selected / no view built.</summary>
    Private Function SelectedEntry() As CashBookEntry
        ' This returns Nothing before the first reload or when there is no current row. The
        ' bounds check guards against a row index beyond the current Entries.
        If _view Is Nothing OrElse _grid.CurrentRow Is Nothing Then Return Nothing
        Dim drv As DataRowView = TryCast(_grid.CurrentRow.DataBoundItem, DataRowView)
        If drv Is Nothing Then Return Nothing
        Dim i As Integer = drv.Row.Table.Rows.IndexOf(drv.Row)
        If i < 0 OrElse i >= _view.Entries.Count Then Return Nothing
        Return _view.Entries(i)
    End Function

    Private Sub OnVoidRow(sender As Object, e As EventArgs)
        Dim en As CashBookEntry = SelectedEntry()
        If en Is Nothing Then
            _lblInfo.Text = "Select a row to void."
            Return
        End If
        ' Payment rows are refused here by an exact, case-sensitive kind match. They are
        ' voided on their invoice, reached through Open invoice.
        If String.Equals(en.Kind, "Payment", StringComparison.Ordinal) Then
            _lblInfo.Text = "A payment is voided on its invoice -- use Open invoice."
            Return
        End If
        ' InputBox returns an empty string on Cancel, so a cancel and a blank reason both end
        ' the void with no change.
        Dim reason As String = InputBox(
            "Reason for voiding this " & en.Kind.ToLowerInvariant() & " (required):", "Void", "")
        If String.IsNullOrWhiteSpace(reason) Then Return
        VoidEntry(en, reason)
    End Sub

    ''' <summary>Voids a selected Income / Expense grid row (DL-3) -- marks the
    ''' record voided with the reason. Gates on the record's void key.
    ''' Factored out of the click handler so a test can drive it
    ''' deterministically.</summary>
    Private Sub VoidEntry(en As CashBookEntry, reason As String)
        ' Callers filter out Payment first, so any kind other than an exact "Income" is
        ' treated as an expense and needs Expenses.Void.
        Dim need As String = If(String.Equals(en.Kind, "Income", StringComparison.Ordinal),
            "OtherIncome.Void", "Expenses.Void")
        If _guard IsNot Nothing AndAlso Not _guard.CanAccess(need) Then
            _lblInfo.Text = "You do not have permission to void this."
            Return
        End If
        Try
            If String.Equals(en.Kind, "Income", StringComparison.Ordinal) Then
                ' A failing Void is caught below, and its message goes to the info line.
                Call New OtherIncomeService(_provider).Void(en.SourceId, reason, _actorUserId, _actorName)
            Else
                Call New ExpenseService(_provider).Void(en.SourceId, reason, _actorUserId, _actorName)
            End If
            _lblInfo.Text = en.Kind & " voided."
        Catch ex As Exception
            _lblInfo.Text = ex.Message
        End Try
        ' The reload runs after both success and failure, so the grid always reflects what the
        ' database now holds.
        RefreshList()
    End Sub

    Private Sub OnOpenInvoice(sender As Object, e As EventArgs)
        Dim en As CashBookEntry = SelectedEntry()
        If en Is Nothing OrElse Not String.Equals(en.Kind, "Payment", StringComparison.Ordinal) Then
            _lblInfo.Text = "Open invoice applies to a payment row."
            Return
        End If
        ' GetById may return Nothing. An InvoiceId of zero or less is treated as having no
        ' invoice to open.
        Dim pay As Payment = New PaymentRepository(_provider).GetById(en.SourceId)
        If pay Is Nothing OrElse pay.InvoiceId <= 0 Then
            _lblInfo.Text = "Invoice not found for this payment."
            Return
        End If
        Using dlg As New frmInvoiceView(_provider, _guard, pay.InvoiceId, _actorUserId, _actorName)
            dlg.ShowDialog(Me)
        End Using
        ' The reload follows the invoice screen, because payments can be changed or voided
        ' there.
        RefreshList()
    End Sub

#Region "Test hooks (internal -- reached via InternalsVisibleTo)"

    Friend Sub TestInit()
        ' This runs the same Load handler the form uses: month window, button states, first
        ' reload.
        frmCashBook_Load(Nothing, EventArgs.Empty)
    End Sub

    Friend Function TestRowKind(rowIndex As Integer) As String
        ' An index outside the current view, or no view yet, yields an empty string instead of
        ' throwing.
        If _view Is Nothing OrElse rowIndex < 0 OrElse rowIndex >= _view.Entries.Count Then Return ""
        Return _view.Entries(rowIndex).Kind
    End Function

    ''' <summary>Voids the grid row at <paramref name="rowIndex"/> via
    ''' the UI path (DL-3) -- selects it and presses Void selected ([VH])
    ''' -- returning the info-line outcome.</summary>
    Friend Function TestVoidRow(rowIndex As Integer, reason As String) As String
        UiInteractable.Guard(_btnVoidRow, "frmCashBook.TestVoidRow(press Void)", False)
        ' Setting CurrentCell moves CurrentRow, which is what SelectedEntry reads. An index
        ' outside Rows throws here.
        _grid.CurrentCell = _grid.Rows(rowIndex).Cells(0)
        Dim en As CashBookEntry = SelectedEntry()
        If en Is Nothing Then Return "no row"
        If String.Equals(en.Kind, "Payment", StringComparison.Ordinal) Then
            _lblInfo.Text = "A payment is voided on its invoice -- use Open invoice."
            Return _lblInfo.Text
        End If
        ' Unlike OnVoidRow, the reason is passed on as given, without the blank check.
        VoidEntry(en, reason)
        Return _lblInfo.Text
    End Function

    Friend ReadOnly Property TestDrawer As Decimal
        Get
            Return _view.ExpectedInDrawer
        End Get
    End Property

    ''' <summary>Sets the From/To window by setting its pickers then
    ''' pressing Show ([VH]) -- exercises the date-window reload (NX-1).</summary>
    Friend Sub TestSetWindow(fromDate As DateTime, toDate As DateTime)
        UiInteractable.Guard(_dtFrom, "frmCashBook.TestSetWindow(from)", False)
        UiInteractable.Guard(_dtTo, "frmCashBook.TestSetWindow(to)", False)
        UiInteractable.Guard(_btnRefresh, "frmCashBook.TestSetWindow(press Show)", False)
        _dtFrom.Value = fromDate
        _dtTo.Value = toDate
        ' The test sets both pickers and then reloads, just as pressing Show does.
        RefreshList()
    End Sub

    Friend ReadOnly Property TestRowCount As Integer
        Get
            ' The count is 0 before the first reload, when no DataTable is bound yet.
            Return If(_grid.DataSource Is Nothing, 0, DirectCast(_grid.DataSource, DataTable).Rows.Count)
        End Get
    End Property

    Friend ReadOnly Property TestDrawerText As String
        Get
            Return _lblDrawer.Text
        End Get
    End Property

    Friend ReadOnly Property TestView As CashBookView
        Get
            Return _view
        End Get
    End Property

    Friend ReadOnly Property TestIncomeEnabled As Boolean
        Get
            Return _btnIncome.Enabled
        End Get
    End Property

#End Region

End Class
