Imports System.IO
Imports QuestPDF.Fluent

''' <summary>
''' Browse and run the reports the app computes: choose a report and a
''' date range, render it as a PDF (or export a branded master list to
''' CSV). Each report is gated by its @permission key.
''' </summary>
Public Class frmReports
    Inherits ThemedForm

    ''' <summary>
    ''' Every report run, CSV export and email send builds a fresh ReportService, CsvExportService
    ''' or EmailDispatchService over this same provider.
    ''' </summary>
    Private ReadOnly _provider As IDbProvider
    ''' <summary>
    ''' When this is Nothing, every CanAccess check below is skipped and all reports, including
    ''' sending, are open to the user.
    ''' </summary>
    Private ReadOnly _guard As Licensing.AccessGuard

    ''' <summary>
    ''' Items hold only report titles, added in the same order as _reports, so SelectedIndex doubles
    ''' as the index into _reports.
    ''' </summary>
    Private _list As ListBox
    Private _dtFrom, _dtTo As DateTimePicker
    Private _txtEmailTo As TextBox
    Private _btnEmailReport As Button
    ''' <summary>
    ''' The single feedback line for this window: it shows success text, permission refusals,
    ''' validation messages and exception messages.
    ''' </summary>
    Private _lblInfo As Label

    ''' <summary>
    ''' The constructor only builds the controls; the report list stays empty until the Load handler
    ''' fills _reports.
    ''' </summary>
    Public Sub New(ByVal provider As IDbProvider, ByVal guard As Licensing.AccessGuard)
        _provider = provider : _guard = guard
        ' Until Load runs, the list has no items, so SelectedIndex is -1 and the bound checks in
        ' RunSelected and EmailSelectedReport return before they touch _reports.
        BuildUi()
    End Sub

    Private Sub BuildUi()
        Text = "Reports" : StartPosition = FormStartPosition.CenterParent
        ClientSize = New Drawing.Size(600, 460) : Font = UiTheme.BaseFont

        _list = New ListBox() With {.Dock = DockStyle.Fill}
        ' Double-clicking a title and pressing Run report both take the same RunSelected path.
        AddHandler _list.DoubleClick, Sub(s, e) RunSelected()
        Dim host = New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(8)}
        host.Controls.Add(_list)
        ' The Fill host is added before the Bottom row, so WinForms docks the row first and the
        ' list fills only the space left above it.
        Controls.Add(host)

        Dim row = New Panel With {.Dock = DockStyle.Bottom, .AutoSize = True,
                                  .AutoSizeMode = AutoSizeMode.GrowAndShrink,
                                  .Padding = New Padding(0, 4, 0, 12)}
        row.Controls.Add(New Label With {.Text = "From", .Location = New Drawing.Point(10, 12), .AutoSize = True})
        ' Short format shows only the date; the time part never reaches the reports, because both
        ' pickers are formatted as yyyy-MM-dd strings before use.
        _dtFrom = New DateTimePicker With {.Location = New Drawing.Point(62, 10), .Width = 116, .Format = DateTimePickerFormat.Short}
        row.Controls.Add(New Label With {.Text = "To", .Location = New Drawing.Point(186, 12), .AutoSize = True})
        _dtTo = New DateTimePicker With {.Location = New Drawing.Point(210, 10), .Width = 120, .Format = DateTimePickerFormat.Short}
        Dim btnRun = New Button With {.Text = "Run report", .Location = New Drawing.Point(346, 8), .Size = New Drawing.Size(110, 28)}
        AddHandler btnRun.Click, Sub(s, e) RunSelected()
        ' Sits at y 44 so that the CSV grid, which starts at y 66, clears it.
        _lblInfo = New Label With {.Location = New Drawing.Point(10, 44), .Size = New Drawing.Size(540, 20),
                                   .ForeColor = Drawing.Color.DimGray}
        row.Controls.AddRange(New Control() {_dtFrom, _dtTo, btnRun, _lblInfo})

        ' Master-list CSV exports. AutoSize stack keeps the buttons clear of the info line.
        Dim csvGrid = New TableLayoutPanel With {.Location = New Drawing.Point(10, 66), .AutoSize = True,
                                                 .AutoSizeMode = AutoSizeMode.GrowAndShrink,
                                                 .ColumnCount = 2, .RowCount = 2, .Margin = New Padding(0)}
        Dim bCust = New Button With {.Text = "Export Customers…", .AutoSize = True,
                                     .AutoSizeMode = AutoSizeMode.GrowAndShrink,
                                     .Padding = New Padding(8, 2, 8, 2),
                                     .Margin = New Padding(0, 0, 8, 6), .Anchor = AnchorStyles.Left}
        ' These kind strings must match the Select Case in ExportCsv; any unmatched kind falls
        ' through to the payments export.
        AddHandler bCust.Click, Sub(s, e) ExportCsv("customers")
        Dim bDebt = New Button With {.Text = "Export Debtors…", .AutoSize = True,
                                     .AutoSizeMode = AutoSizeMode.GrowAndShrink,
                                     .Padding = New Padding(8, 2, 8, 2),
                                     .Margin = New Padding(0, 0, 8, 6), .Anchor = AnchorStyles.Left}
        AddHandler bDebt.Click, Sub(s, e) ExportCsv("debtors")
        Dim bInv = New Button With {.Text = "Export Inventory…", .AutoSize = True,
                                    .AutoSizeMode = AutoSizeMode.GrowAndShrink,
                                    .Padding = New Padding(8, 2, 8, 2),
                                    .Margin = New Padding(0, 0, 8, 6), .Anchor = AnchorStyles.Left}
        AddHandler bInv.Click, Sub(s, e) ExportCsv("inventory")
        Dim bPay = New Button With {.Text = "Export Payments…", .AutoSize = True,
                                    .AutoSizeMode = AutoSizeMode.GrowAndShrink,
                                    .Padding = New Padding(8, 2, 8, 2),
                                    .Margin = New Padding(0, 0, 8, 6), .Anchor = AnchorStyles.Left}
        AddHandler bPay.Click, Sub(s, e) ExportCsv("payments")
        ' The 2×2 layout puts Customers and Debtors in the top row and Inventory and Payments in
        ' the bottom row.
        csvGrid.Controls.Add(bCust, 0, 0) : csvGrid.Controls.Add(bDebt, 1, 0)
        csvGrid.Controls.Add(bInv, 0, 1) : csvGrid.Controls.Add(bPay, 1, 1)
        row.Controls.Add(csvGrid)

        ' The email row is placed at a fixed y, so the auto-sized CSV grid above it must stay
        ' within the space from y 66 to about y 154 or the two would overlap.
        row.Controls.Add(New Label With {.Text = "Email to", .Location = New Drawing.Point(10, 158),
                                         .Size = New Drawing.Size(90, 22)})
        _txtEmailTo = New TextBox With {.Location = New Drawing.Point(110, 156), .Width = 240}
        _btnEmailReport = New Button With {.Text = "Email report",
                                           .Location = New Drawing.Point(360, 154),
                                           .Size = New Drawing.Size(140, 28)}
        ' The click lambda discards the returned SendResult; only the tests read it, through
        ' TestEmailReport.
        AddHandler _btnEmailReport.Click, Sub(s, e) EmailSelectedReport()
        row.Controls.AddRange(New Control() {_txtEmailTo, _btnEmailReport})
        Controls.Add(row)
    End Sub

    ''' <summary>
    ''' Parallel to _list.Items by position; this is Nothing before Load.
    ''' </summary>
    Private _reports As List(Of ReportDef)

    Private Sub frmReports_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' Both pickers start at today, so the default range is a single day.
        _dtFrom.Value = Date.Today : _dtTo.Value = Date.Today
        _reports = New List(Of ReportDef)()
        ' Each builder receives the service plus the From and To dates as yyyy-MM-dd strings, and
        ' uses only the arguments its report needs: Daily Sales reads only From, while Debtors
        ' reads neither.
        _reports.Add(Def("Daily Sales", "Reports.View", Function(s, f, t) s.DailySales(f)))
        _reports.Add(Def("Cashier Closing", "Reports.CashBook", Function(s, f, t) s.CashierClosing(f)))
        _reports.Add(Def("Payment-Method Summary", "Reports.View", Function(s, f, t) s.PaymentMethodSummary(f, t)))
        _reports.Add(Def("Debtors", "Reports.View", Function(s, f, t) s.Debtors()))
        _reports.Add(Def("Open Jobs", "Reports.View", Function(s, f, t) s.OpenJobs()))
        _reports.Add(Def("Completed Jobs", "Reports.View", Function(s, f, t) s.CompletedJobs(f, t)))
        _reports.Add(Def("Job Status Board", "Reports.View", Function(s, f, t) s.JobStatusBoard()))
        ' Inventory valuation and profit figures need the separate Reports.Financial.View key
        ' rather than plain Reports.View.
        _reports.Add(Def("Inventory Valuation", "Reports.Financial.View", Function(s, f, t) s.InventoryValuation()))
        _reports.Add(Def("Low Stock", "Reports.View", Function(s, f, t) s.LowStock()))
        _reports.Add(Def("Parts Issued", "Reports.View", Function(s, f, t) s.PartsIssued(f, t)))
        _reports.Add(Def("Parts Profit", "Reports.Financial.View", Function(s, f, t) s.PartsProfit(f, t)))
        _reports.Add(Def("Technician Performance", "Reports.View", Function(s, f, t) s.TechnicianPerformance(f, t)))
        ' Substring(0, 7) of a yyyy-MM-dd string keeps the yyyy-MM part, so the report covers the
        ' From date's whole month and the To date is ignored.
        _reports.Add(Def("Monthly Revenue", "Reports.Financial.View", Function(s, f, t) s.MonthlyRevenue(f.Substring(0, 7))))
        ' This report is gated by the audit-log key, not by a Reports key.
        _reports.Add(Def("Audit Log Extract", "AuditLog.View", Function(s, f, t) s.AuditLogExtract(f, t)))
        ' From the bible's Financial and Owner Views reports and WIP analysis.
        _reports.Add(Def("Cash Book", "Reports.CashBook",
            Function(s, f, t) s.CashBook(f, t)))
        ' Uses only the From date, as a single day.
        _reports.Add(Def("Owner's Daily Closing", "Reports.Owner",
            Function(s, f, t) s.OwnerDailyClosing(f)))
        ' The WIP reports share one key and, apart from Write-off Report, take no dates.
        _reports.Add(Def("WIP Summary", "Reports.Wip",
            Function(s, f, t) s.WipSummary()))
        _reports.Add(Def("WIP Aging", "Reports.Wip",
            Function(s, f, t) s.WipAging()))
        _reports.Add(Def("Job Profitability", "Reports.Wip",
            Function(s, f, t) s.JobProfitability()))
        _reports.Add(Def("Write-off Report", "Reports.Wip",
            Function(s, f, t) s.WriteOffReport(f, t)))

        ' Titles are added in list order, which keeps each row's position equal to its _reports
        ' index; inserting into only one of the two would make every run use the wrong builder.
        For Each d In _reports : _list.Items.Add(d.Title) : Next
        ' Pre-selecting the first report lets Run report work without first clicking a title.
        If _list.Items.Count > 0 Then _list.SelectedIndex = 0
    End Sub

    Private Function Def(ByVal title As String, ByVal key As String,
                         ByVal builder As Func(Of ReportService, String, String, ReportData)) As ReportDef
        Return New ReportDef With {.Title = title, .Key = key, .Builder = builder}
    End Function

    ''' <summary>
    ''' Flow: bounds check, permission check, build the data, render the PDF, open it, and report
    ''' the outcome on the info label.
    ''' </summary>
    Private Sub RunSelected()
        If _list.SelectedIndex < 0 OrElse _list.SelectedIndex >= _reports.Count Then Return
        Dim report = _reports(_list.SelectedIndex)
        ' A denied permission only sets the label; nothing is built and no file is created.
        If _guard IsNot Nothing AndAlso Not _guard.CanAccess(report.Key) Then
            _lblInfo.Text = "You do not have permission for this report (" & report.Key & ")." : Return
        End If
        ' Render to a per-run temp file and hand it to the OS default viewer.
        Dim target = Path.Combine(Path.GetTempPath(),
                                  "WLP-report-" & Guid.NewGuid().ToString("N").Substring(0, 8) & ".pdf")
        ' The name takes the first 8 of the 32 hex digits of a GUID in "N" format, so repeated
        ' runs get distinct files; RunSelected never deletes them.
        Try
            ' A new ReportService is created for each run, so every run queries the data afresh.
            Dim data = report.Builder(New ReportService(_provider), _dtFrom.Value.ToString("yyyy-MM-dd"), _dtTo.Value.ToString("yyyy-MM-dd"))
            Dim doc = New TabularReportDocument(data)
            doc.GeneratePdf(target)
            ' Shell execution opens the file in whatever application Windows associates with .pdf.
            Process.Start(New ProcessStartInfo(target) With {.UseShellExecute = True})
            _lblInfo.Text = report.Title & " -> " & target
        Catch ex As Exception
            _lblInfo.Text = "Could not create or open the report PDF at " & target & " — " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' E.14 / A.5.2: re-render the selected report and email it as a PDF
    ''' attachment to the address in the Email-to box. Gated by
    ''' @Messaging.Send. Returns the dispatch outcome (and writes a
    ''' friendly line to the info label).
    ''' </summary>
    Private Function EmailSelectedReport() As SendResult
        ' These early returns and the permission refusals below show their message on the info
        ' label and also report it through the returned SendResult.
        If _list.SelectedIndex < 0 OrElse _list.SelectedIndex >= _reports.Count Then
            _lblInfo.Text = "Select a report first."
            Return SendResult.Failed(_lblInfo.Text)
        End If
        Dim report = _reports(_list.SelectedIndex)

        ' Sending needs both the report's own key and Messaging.Send; either refusal stops before
        ' any PDF is rendered.
        If _guard IsNot Nothing AndAlso Not _guard.CanAccess(report.Key) Then
            _lblInfo.Text = "You do not have permission for this report (" & report.Key & ")."
            Return SendResult.Failed(_lblInfo.Text)
        End If
        If _guard IsNot Nothing AndAlso Not _guard.CanAccess("Messaging.Send") Then
            _lblInfo.Text = "You do not have permission to send messages."
            Return SendResult.Failed(_lblInfo.Text)
        End If
        ' The address is trimmed before validation, so stray spaces around a valid address still
        ' pass.
        Dim toAddr = _txtEmailTo.Text.Trim()
        If Not InputRules.IsEmail(toAddr) Then
            _lblInfo.Text = "Enter a valid email address to send the report to."
            Return SendResult.Failed("No valid recipient address.")
        End If

        Dim target = Path.Combine(Path.GetTempPath(),
                                  "WLP-report-" & Guid.NewGuid().ToString("N").Substring(0, 8) & ".pdf")
        ' The PDF is rendered to its own temp file first, and that path is later passed to
        ' SendDirect as the attachment.
        Try
            Dim data = report.Builder(New ReportService(_provider), _dtFrom.Value.ToString("yyyy-MM-dd"), _dtTo.Value.ToString("yyyy-MM-dd"))
            Dim doc = New TabularReportDocument(data)
            doc.GeneratePdf(target)
        Catch ex As Exception
            ' Only a rendering failure ends here; send failures come back as a result from
            ' SendDirect instead.
            Dim f = SendResult.Failed("Could not create the report PDF — " & ex.Message)
            _lblInfo.Text = f.ErrorDetail
            Return f
        End Try

        ' The subject always names both dates, even for reports whose builder ignores them.
        Dim subject = report.Title & " — " & _dtFrom.Value.ToString("yyyy-MM-dd") & " to " & _dtTo.Value.ToString("yyyy-MM-dd")
        Dim body = "Please find attached the " & report.Title & " report from WorkshopLedger Pro."
        ' Configuration is loaded afresh on every send, so settings changed elsewhere apply
        ' without reopening this window.
        Dim result = New EmailDispatchService(_provider, ConfigService.Load()).SendDirect(
            toAddr, subject, body, target, Nothing, Nothing, Nothing, Nothing)
        ' The label is set from result.Ok, and the same result object is returned to the caller.
        _lblInfo.Text = If(result.Ok, report.Title & " emailed to " & toAddr & ".",
                                      "Email failed: " & result.ErrorDetail)
        Return result
    End Function

    Private Sub ExportCsv(ByVal kind As String)
        Using sfd = New SaveFileDialog()
            sfd.Filter = "CSV (*.csv)|*.csv"
            sfd.FileName = "WLP-" & kind & ".csv"
            ' A cancelled dialog exits before any export service is created or any data is
            ' queried.
            If sfd.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            Try
                Dim exportService = New CsvExportService(_provider)
                Dim csv As String
                Select Case kind
                    Case "customers" : csv = exportService.ExportCustomers()
                    Case "debtors" : csv = exportService.ExportDebtors()
                    Case "inventory" : csv = exportService.ExportInventory()
                    ' Case Else covers "payments" and also any unrecognised kind.
                    Case Else : csv = exportService.ExportPayments()
                End Select
                ' The CSV text is built fully in memory and then written to the chosen path.
                exportService.WriteToFile(csv, sfd.FileName)
                _lblInfo.Text = "Exported: " & sfd.FileName
            Catch ex As Exception
                ' Only the exception message is shown; the label does not say which export failed.
                _lblInfo.Text = ex.Message
            End Try
        End Using
    End Sub

    ''' <summary>Test seam: run the window's load logic.</summary>
    Friend Sub TestInit()
        ' Calls the Load handler directly, so tests get _reports and the list filled without
        ' showing the form.
        frmReports_Load(Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Test seam: select a report in the list and render it through the
    ''' exact builder code path the run button uses, returning the
    ''' <see cref="ReportData"/> WITHOUT opening the OS PDF viewer. Used by
    ''' the Phase-G report tests to verify each bible report computes and
    ''' populates rows; the UI path of opening the PDF stays untested
    ''' automation-wise (tested manually).
    ''' </summary>
    Friend Function TestRenderReport(ByVal reportTitle As String) As ReportData
        UiInteractable.Guard(_list, "frmReports.TestRenderReport(select)", False)
        ' Titles match exactly and case-sensitively; an unknown title throws instead of silently
        ' running whichever report is selected.
        Dim idx = _reports.FindIndex(Function(x) String.Equals(x.Title, reportTitle, StringComparison.Ordinal))
        If idx < 0 Then Throw New InvalidOperationException("Report not found: " & reportTitle)
        Dim report = _reports(idx)
        ' Also selects the matching list row, so the form's state matches what a user would see;
        ' the loop stops at the first match.
        For i As Integer = 0 To _list.Items.Count - 1
            If String.Equals(Convert.ToString(_list.Items(i)), reportTitle, StringComparison.Ordinal) Then
                _list.SelectedIndex = i : Exit For
            End If
        Next
        ' Runs the builder directly with the pickers' dates; no CanAccess check applies on this
        ' path.
        Dim data = report.Builder(New ReportService(_provider),
                                  _dtFrom.Value.ToString("yyyy-MM-dd"),
                                  _dtTo.Value.ToString("yyyy-MM-dd"))
        ' The same builder + renderer RunSelected uses, rendered to a throwaway
        ' temp file that is cleaned up - proving the PDF generates.
        Dim target = Path.Combine(Path.GetTempPath(),
                                  "WLP-test-" & Guid.NewGuid().ToString("N").Substring(0, 8) & ".pdf")
        Dim doc = New TabularReportDocument(data)
        ' Rendering errors are not caught, so they reach the test as exceptions.
        doc.GeneratePdf(target)
        ' A failed delete is ignored, so a temp file left in use does not fail the test.
        Try
            IO.File.Delete(target)
        Catch
        End Try
        Return data
    End Function

    ''' <summary>
    ''' Test seam: select a report in the list, set the Email-to address,
    ''' and run the EXACT handler code of the Email-report button.
    ''' </summary>
    Friend Function TestEmailReport(ByVal reportTitle As String, ByVal toAddr As String) As SendResult
        UiInteractable.Guard(_list, "frmReports.TestEmailReport(select)", False)
        UiInteractable.Guard(_txtEmailTo, "frmReports.TestEmailReport(address)", False)
        UiInteractable.Guard(_btnEmailReport, "frmReports.TestEmailReport(press Email report)", False)
        ' This loop has no Exit For, so the last matching row wins; if no title matches, the
        ' current selection stays and EmailSelectedReport sends that report.
        For i As Integer = 0 To _list.Items.Count - 1
            If String.Equals(Convert.ToString(_list.Items(i)), reportTitle, StringComparison.Ordinal) Then
                _list.SelectedIndex = i
            End If
        Next
        ' EmailSelectedReport reads and trims this text box exactly as it would after a user typed
        ' the address.
        _txtEmailTo.Text = toAddr
        Return EmailSelectedReport()
    End Function

    ''' <summary>
    ''' Key is the permission string passed to CanAccess, and Builder produces the ReportData that
    ''' TabularReportDocument renders.
    ''' </summary>
    Private Structure ReportDef
        Public Title, Key As String
        Public Builder As Func(Of ReportService, String, String, ReportData)
    End Structure
End Class
