Public Class frmDebtors
    Inherits ThemedForm

    ''' <summary>
    ''' Database access shared by every query, repository and service this form creates; each action
    ''' builds fresh service objects over it instead of keeping them.
    ''' </summary>
    Private ReadOnly _provider As IDbProvider
    ''' <summary>
    ''' Permission gate; when it is Nothing the Messaging.Send checks in EmailStatementCore and
    ''' OnRemind are skipped and sending goes ahead.
    ''' </summary>
    Private ReadOnly _guard As WorkshopLedgerPro.Licensing.AccessGuard
    ''' <summary>
    ''' Acting user handed with _actorName to the email and WhatsApp services; it may be Nothing.
    ''' </summary>
    Private ReadOnly _actorUserId As Long?
    Private ReadOnly _actorName As String

    Private _grid As DataGridView
    ''' <summary>
    ''' Debtor rows currently shown, in the same order as the grid rows, so a grid row index picks
    ''' its DebtorRow by position; only Render sets it, and it is Nothing until the form has loaded.
    ''' </summary>
    Private _rows As List(Of BillingQueryService.DebtorRow)
    Private _lblTotal As Label
    Private _txtSearch As TextBox
    Private _btnEmailStatement As Button
    ''' <summary>
    ''' Shows the filter summary, but OnEmailStatement also writes its send status here, and the
    ''' next Render replaces that text.
    ''' </summary>
    Private _lblFilter As Label

    Public Sub New(provider As IDbProvider, guard As WorkshopLedgerPro.Licensing.AccessGuard, _
                   actorUserId As Long?, actorName As String)
        _provider = provider
        _guard = guard
        _actorUserId = actorUserId
        _actorName = actorName
        ' Builds the controls only; the grid stays empty until the Load handler calls Render.
        BuildUi()
    End Sub

    Private Sub BuildUi()
        Me.Text = "Debtors"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(880, 460)
        Me.Font = UiTheme.BaseFont

        Dim body As New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(0, 8, 0, 0)}
        _grid = New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, _
                                       .RowHeadersVisible = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, _
                                       .MultiSelect = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        AddHandler _grid.CellFormatting, AddressOf OnCellFormatting
        body.Controls.Add(_grid)
        Me.Controls.Add(body)

        Dim actions As New Panel With {.Dock = DockStyle.Top, .Height = 44, .BackColor = Color.FromArgb(37, 47, 63)}
        _lblTotal = New Label With {.Dock = DockStyle.Left, .Width = 380, .ForeColor = Color.White, .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(10, 0, 0, 0)}
        Dim btnRemind As New Button With {.Text = "WhatsApp reminder", .Dock = DockStyle.Right, .Width = 170, .FlatStyle = FlatStyle.Flat, .ForeColor = Color.White, .BackColor = Color.FromArgb(52, 66, 88)}
        btnRemind.FlatAppearance.BorderSize = 0
        AddHandler btnRemind.Click, AddressOf OnRemind
        Dim btnStmt As New Button With {.Text = "Print statement", .Dock = DockStyle.Right, .Width = 150, .FlatStyle = FlatStyle.Flat, .ForeColor = Color.White, .BackColor = Color.FromArgb(52, 66, 88)}
        btnStmt.FlatAppearance.BorderSize = 0
        AddHandler btnStmt.Click, AddressOf OnStatement
        _btnEmailStatement = New Button With {.Text = "Email statement", .Dock = DockStyle.Right, .Width = 150, .FlatStyle = FlatStyle.Flat, .ForeColor = Color.White, .BackColor = Color.FromArgb(52, 66, 88)}
        _btnEmailStatement.FlatAppearance.BorderSize = 0
        AddHandler _btnEmailStatement.Click, AddressOf OnEmailStatement
        actions.Controls.Add(_lblTotal)
        actions.Controls.Add(btnStmt)
        actions.Controls.Add(_btnEmailStatement)
        actions.Controls.Add(btnRemind)
        Me.Controls.Add(actions)

        ' Search filter — a thin screen-level control over the shared query.
        ' BillingQueryService.DebtorsMatching does the matching itself; this
        ' code only collects the term, hands it over, applies the returned
        ' subset to the grid, and labels that subset so the user always
        ' knows when a filter is active.
        Dim filterStrip As New Panel With {.Dock = DockStyle.Top, .Height = 40}
        Dim lblSearch As New Label With {.Text = "Search", .Location = New Point(10, 10), .AutoSize = True}
        filterStrip.Controls.Add(lblSearch)
        _txtSearch = New TextBox With {.Location = New Point(70, 8), .Width = 260}
        ' Every keystroke re-queries through ApplyFilter, so the grid, totals and filter label
        ' refresh as the user types; setting Text from code, as TestSearch does, takes the same
        ' path.
        AddHandler _txtSearch.TextChanged, Sub(s, e) ApplyFilter()
        _lblFilter = New Label With {.Location = New Point(340, 10), .Size = New Size(360, 22), .ForeColor = Color.DimGray}
        filterStrip.Controls.AddRange(New Control() {_txtSearch, _lblFilter})
        Me.Controls.Add(filterStrip)
    End Sub

    Private Sub ApplyFilter()
        ' Passes the raw text, empty or whitespace included, straight to DebtorsMatching, which
        ' decides what such a term matches; Render then blanks the filter label for it.
        Render(New BillingQueryService(_provider).DebtorsMatching(_txtSearch.Text))
    End Sub

    ' Outstanding amount reads as a debt at a glance; make it red and bold.
    Private Sub OnCellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs)
        ' A negative column index means a row-header cell, which has no column to look up.
        If e.ColumnIndex < 0 Then Return
        ' Matches the DataTable column name set in Render; the value is already a Money.Naira
        ' string, so only the style changes here.
        If _grid.Columns(e.ColumnIndex).Name = "Outstanding" Then
            e.CellStyle.ForeColor = UiTheme.DebtRed
            e.CellStyle.Font = UiTheme.BoldFont
            e.CellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        End If
    End Sub

    ''' <summary>The _rows index of the current grid row, or -1 when none. The table's own row
    ''' index is used, since sorting the grid by a column reorders the view but not the table.</summary>
    Private Function SelectedRowIndex() As Integer
        If _grid.CurrentRow Is Nothing Then Return -1
        Dim view = TryCast(_grid.CurrentRow.DataBoundItem, DataRowView)
        Return If(view Is Nothing, _grid.CurrentRow.Index, view.Row.Table.Rows.IndexOf(view.Row))
    End Function

    Private Sub OnStatement(sender As Object, e As EventArgs)
        ' Returns when nothing is selected or the grid row has no counterpart in _rows.
        Dim i As Integer = SelectedRowIndex()
        If i < 0 OrElse i >= _rows.Count Then Return
        Try
            Dim path As String = StatementCore(_rows(i).CustomerId)
            ' UseShellExecute hands the PDF to whatever program Windows has registered for PDF
            ' files.
            Process.Start(New ProcessStartInfo(path) With {.UseShellExecute = True})
        Catch ex As Exception
            MessageBox.Show(Me, "The statement could not be produced: " & ex.Message)
        End Try
    End Sub

    ' UI wrapper: delegates to EmailStatementCore and shows an inline status
    ' message instead of a modal dialog.
    Private Sub OnEmailStatement(sender As Object, e As EventArgs)
        Dim i As Integer = SelectedRowIndex()
        If i < 0 OrElse i >= _rows.Count Then Return
        ' Customer id comes from the selected row; the balance quoted in the email is read from
        ' the same _rows entry.
        Dim res As SendResult = EmailStatementCore(_rows(i).CustomerId)
        If _lblFilter IsNot Nothing Then _lblFilter.Text = If(res.Ok, "Statement emailed.", "Email failed: " & res.ErrorDetail)
    End Sub

    ' Pure-send logic: no UI object is touched. Permission → customer row
    ' (name, email) → statement PDF → the same money figure the screen's
    ' grid shows (this customer's Outstanding in _rows) → the BalanceDue
    ' template through EmailDispatchService.SendTemplated.
    Private Function EmailStatementCore(customerId As Long) As SendResult
        ' Checked first so no PDF is generated and nothing is sent without permission.
        If _guard IsNot Nothing AndAlso Not _guard.CanAccess("Messaging.Send") Then
            Return SendResult.Failed("You do not have permission to send messages.")
        End If
        Dim cust As Customer = New CustomerRepository(_provider).GetById(customerId)
        If cust Is Nothing Then Return SendResult.Failed("Customer not found.")
        If Not InputRules.IsEmail(cust.EmailAddress) Then
            Return SendResult.Failed("This customer has no valid email address on file.")
        End If
        Dim pdfPath As String
        ' PDF generation errors come back as a failed SendResult carrying the message, not as an
        ' exception.
        Try
            pdfPath = StatementCore(customerId)
        Catch ex As Exception
            Return SendResult.Failed("Could not create the statement PDF — " & ex.Message)
        End Try

        ' The balance comes from _rows, not a new query, so the email matches the grid; a customer
        ' absent from the current, possibly filtered, _rows is quoted as 0, for example
        ' TestEmailStatement with an id the search has hidden.
        Dim balance As Decimal = 0D
        For Each d As BillingQueryService.DebtorRow In _rows
            If d.CustomerId = customerId Then balance = d.Outstanding
        Next
        ' Keys fill the BalanceDue template placeholders; JobCardNumber gets the fixed word
        ' "statement" because a statement covers no single job card.
        Dim replacements As New Dictionary(Of String, String) From {
            {"CustomerName", cust.FullName},
            {"JobCardNumber", "statement"},
            {"BalanceDue", Money.Naira(balance)},
            {"WorkshopName", WorkshopName()}
        }
        ' The SendResult from SendTemplated is returned unchanged; the PDF path, customer id and
        ' actor travel with the send.
        Return New EmailDispatchService(_provider, ConfigService.Load()).SendTemplated(
            "BalanceDue", cust.EmailAddress, "Statement of account — " & WorkshopName(),
            replacements, pdfPath, customerId, Nothing, _actorUserId, _actorName)
    End Function

    ' Pure-generate logic: temp PDF path for the customer's balance
    ' statement, no UI object touched.
    Private Function StatementCore(customerId As Long) As String
        ' One fixed name per customer in the temp folder, e.g. customer 42 gives
        ' WLP-statement-42.pdf, so printing and emailing the same customer target the same path
        ' each time.
        Dim path As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "WLP-statement-" & customerId & ".pdf")
        ' Generation exceptions propagate; OnStatement shows them in a dialog and
        ' EmailStatementCore turns them into a failed result.
        Call New BillingPrintService(_provider).GenerateStatementPdf(customerId, path)
        Return path
    End Function

    ' --- Test hooks ---
    Friend Sub TestInit()
        ' Runs the Load handler directly so tests get a populated grid without showing the form.
        frmDebtors_Load(Nothing, EventArgs.Empty)
    End Sub
    Friend Function TestEmailStatement(customerId As Long) As SendResult
        Return EmailStatementCore(customerId)
    End Function
    Friend Function TestPrintStatement(customerId As Long) As String
        Return StatementCore(customerId)
    End Function
    Friend Sub TestSearch(term As String)
        UiInteractable.Guard(_txtSearch, "frmDebtors.TestSearch", False)
        ' Assigning Text raises TextChanged, which runs ApplyFilter and Render just as typing
        ' would.
        _txtSearch.Text = term
    End Sub
    Friend ReadOnly Property TestShownNames As List(Of String)
        Get
            ' Names in _rows order, which is the order the grid shows; empty before the first
            ' Render.
            Dim r As New List(Of String)
            If _rows IsNot Nothing Then
                For Each d As BillingQueryService.DebtorRow In _rows
                    r.Add(d.CustomerName)
                Next
            End If
            Return r
        End Get
    End Property
    Friend ReadOnly Property TestTotalText As String
        Get
            Return _lblTotal.Text
        End Get
    End Property
    Friend ReadOnly Property TestDebtorCount As Integer
        Get
            ' Zero when nothing has been rendered yet.
            Return If(_rows Is Nothing, 0, _rows.Count)
        End Get
    End Property
    Private Sub frmDebtors_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The first load shows the full, unfiltered debtor list.
        Render(New BillingQueryService(_provider).Debtors())
    End Sub

    Private Sub Render(rows As List(Of BillingQueryService.DebtorRow))
        Dim svc As New BillingQueryService(_provider)
        _rows = rows
        ' Money values become formatted strings here, so the grid holds text; that is why
        ' OnCellFormatting only styles the Outstanding column.
        Dim dt As New DataTable()
        dt.Columns.Add("Customer", GetType(String))
        dt.Columns.Add("Phone", GetType(String))
        dt.Columns.Add("Outstanding", GetType(String))
        dt.Columns.Add("Invoices", GetType(Integer))
        dt.Columns.Add("Since", GetType(String))
        For Each d As BillingQueryService.DebtorRow In _rows
            ' Rows are added in _rows order; the selection handlers rely on this to map a table row
            ' index to its DebtorRow.
            dt.Rows.Add(d.CustomerName, d.PhoneNumber, Money.Naira(d.Outstanding), d.InvoiceCount, ShortDate(d.OldestInvoiceDate))
        Next
        _grid.DataSource = dt
        ' The total line always describes all debtors: it asks the service for TotalOutstanding
        ' and the full Debtors list, not the rows passed in, so it stays the same while a filter
        ' is active.
        _lblTotal.Text = "Total outstanding: " & Money.Naira(svc.TotalOutstanding()) & _
                         "   (" & svc.Debtors().Count & " debtor(s))"
        ' Filter status: when there's a term, label the visible subset so
        ' the user always sees clearly that they're looking at a
        ' filtered view.
        If _lblFilter IsNot Nothing Then
            ' An empty search blanks the label, which also removes any earlier email status text.
            If String.IsNullOrWhiteSpace(_txtSearch.Text) Then
                _lblFilter.Text = ""
            Else
                ' Sums only the shown subset, e.g. two matches owing 15,000 and 5,000 show
                ' "Showing 2 match(es)" with 20,000 formatted by Money.Naira.
                Dim shown As Decimal = 0D
                For Each d As BillingQueryService.DebtorRow In _rows
                    shown += d.Outstanding
                Next
                _lblFilter.Text = "Showing " & _rows.Count & " match(es) — " & Money.Naira(shown)
            End If
        End If
    End Sub

    ' Opens WhatsApp with the BalanceDue template pre-filled. Requires the
    ' Messaging.Send permission. The reminder text is also copied to the clipboard.
    Private Sub OnRemind(sender As Object, e As EventArgs)
        ' Permission is checked before the selection, so a user without it gets the message even
        ' with no row selected.
        If _guard IsNot Nothing AndAlso Not _guard.CanAccess("Messaging.Send") Then
            MessageBox.Show(Me, "You do not have permission to send messages.")
            Return
        End If
        Dim i As Integer = SelectedRowIndex()
        If i < 0 OrElse i >= _rows.Count Then Return

        Dim d As BillingQueryService.DebtorRow = _rows(i)
        ' The WhatsApp number is preferred; when it is null or empty the ordinary phone number is
        ' used.
        Dim phone As String = If(String.IsNullOrEmpty(d.WhatsAppNumber), d.PhoneNumber, d.WhatsAppNumber)
        If String.IsNullOrWhiteSpace(phone) Then
            MessageBox.Show(Me, "This customer has no phone number on file.")
            Return
        End If

        Try
            ' Template text from the database, or the built-in fallback when none is stored.
            Dim template As String = TemplateBody("BalanceDue")
            Dim workshop As String = WorkshopName()
            ' JobCardNumber is empty because a balance reminder refers to no job card.
            Dim replacements As New Dictionary(Of String, String) From {
                {"CustomerName", d.CustomerName},
                {"BalanceDue", Money.Naira(d.Outstanding)},
                {"JobCardNumber", ""},
                {"WorkshopName", workshop}
            }
            ' WhatsAppComposer takes the raw template, target number and replacements and returns
            ' the finished body and the wa.me URL; customer and actor ids go along with them.
            Dim composed As WhatsAppComposer.Composed = New WhatsAppComposer(_provider).Compose( _
                "BalanceDue", template, phone, replacements, d.CustomerId, Nothing, _actorUserId, _actorName)
            ' Copied before launching so the text is on the clipboard whatever the launch result.
            Syrara.Messaging.MessageLauncher.CopyToClipboard(composed.Body)
            ' Any result other than Launched counts as failure, and the user is told to paste the
            ' copied text instead.
            If Syrara.Messaging.MessageLauncher.LaunchWaMe(composed.Url) <> Syrara.Messaging.LaunchResult.Launched Then
                MessageBox.Show(Me, "WhatsApp could not be opened; the reminder text was copied to the clipboard.")
            End If
        Catch ex As Exception
            MessageBox.Show(Me, "The WhatsApp reminder could not be composed: " & ex.Message)
        End Try
    End Sub

    Private Function TemplateBody(key As String) As String
        ' Looks up the body by TemplateKey; no value or a NULL body falls back to the built-in
        ' text below.
        Dim found As Object = _provider.ExecuteScalar("SELECT BodyText FROM tblMessageTemplates WHERE TemplateKey = @a", key)
        If found IsNot Nothing AndAlso Not Convert.IsDBNull(found) Then Return Convert.ToString(found)
        ' The fallback uses the same brace placeholders that both callers supply as replacements.
        Return "Hello {CustomerName}, your balance is {BalanceDue}. - {WorkshopName}"
    End Function

    Private Function WorkshopName() As String
        ' The query has no WHERE clause on tblWorkshopProfile; no value or NULL gives "Our
        ' workshop".
        Dim found As Object = _provider.ExecuteScalar("SELECT WorkshopName FROM tblWorkshopProfile")
        If found IsNot Nothing AndAlso Not Convert.IsDBNull(found) Then Return Convert.ToString(found)
        Return "Our workshop"
    End Function

    Private Shared Function ShortDate(iso As String) As String
        ' Date strings from DebtorRow are shown date-only through UiTheme.FriendlyDateOnly.
        Return UiTheme.FriendlyDateOnly(iso)
    End Function
End Class
