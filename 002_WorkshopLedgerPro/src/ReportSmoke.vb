Option Strict On
Option Explicit On

Imports System.IO
Imports System.Text
Imports QuestPDF.Fluent

''' <summary>
''' CF-12 PDF smoke test: seeds a realistic fixture (stock in, a booked
''' job with labour + parts, a partially-paid invoice), then runs the
''' ENTIRE 21-report catalogue through reports -> QuestPDF renderer,
''' writing the sample PDF of each layout to a temp folder for
''' eyeballing. Returns NON-ZERO if any report throws or renders a file
''' that is not a real PDF.
''' </summary>
Public NotInheritable Class ReportSmoke

    ''' <summary>
    ''' The constructor is private, so the class is used only through the shared Run.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Builds a throwaway database, seeds one job's activity, renders all 21 reports to PDF
    ''' files and checks each file with IsPdf. It returns 0 when every file passes and 1
    ''' otherwise, and writes the log to the console and to a log file.
    ''' </summary>
    Public Shared Function Run() As Integer
        Dim log As New StringBuilder()
        Dim allPassed As Boolean = True
        ' A new GUID per run gives each run a fresh database file, so no data from an earlier
        ' run can reach the reports.
        Dim dbPath As String = Path.Combine(Path.GetTempPath(), "WLPRpt_" & Guid.NewGuid().ToString("N") & ".db")
        ' The samples folder has a fixed name, so each run overwrites the previous run's PDF
        ' for every report key.
        Dim outDir As String = Path.Combine(Path.GetTempPath(), "WLP-Report-Samples")
        Directory.CreateDirectory(outDir)
        log.AppendLine("WorkshopLedger Pro -- report artifact test")
        log.AppendLine("Samples folder: " & outDir)
        log.AppendLine("")

        Try
            ' The provider points at the fresh path, and the migration run below builds the
            ' schema there.
            Dim provider As New SQLiteProvider(dbPath)
            Call New MigrationRunner(provider, Nothing).Run()

            Dim actorId As Long = New SecurityService(provider).CreateUser(
                "rptsmoke", "Pass-1234", "Report Smoke", "Owner", False).UserId

            Dim today As String = Date.Today.ToString("yyyy-MM-dd")
            Dim thisMonth As String = Date.Today.ToString("yyyy-MM")

            ' Stock in: one item, received at 3,000.
            Dim itemId As Long = New InventoryItemRepository(provider).Insert(
                New InventoryItem() With {.ItemName = "Brake pad", .PartCondition = "New",
                                          .UnitOfMeasure = "set", .SellingPrice = 7500D,
                                          .ReorderLevel = 5D})
            ' Four units received at 3000 each. Issuing two below leaves 2 on hand against a
            ' reorder level of 5.
            Call New InventoryService(provider).Receive(New StockReceipt() With {
                .Lines = New List(Of StockReceiptLine) From {
                    New StockReceiptLine() With {.InventoryItemId = itemId,
                                                 .Quantity = 4D, .UnitCost = 3000D}}},
                 actorId, "Storekeeper")

            ' A booked job, logged, costed, invoiced and partly paid.
            Dim custId As Long = New CustomerRepository(provider).Insert(
                New Customer() With {.FullName = "Chidi Motors", .PhoneNumber = "08031234567",
                                     .CustomerType = "Individual"})
            Dim vehicleId As Long = New VehicleRepository(provider).Insert(
                New Vehicle() With {.CustomerId = custId, .PlateNumber = "LAG123AB",
                                    .Make = "Toyota", .Model = "Corolla"})
            Dim jobId As Long = New JobCardService(provider).CreateJob(
                New JobCard() With {.CustomerId = custId, .VehicleId = vehicleId,
                                    .CustomerComplaint = "Brakes", .Priority = "Normal"},
                actorId, "Front Desk")
            ' 5000 of labour recorded against the job. No ExpenseDate is set here, unlike the
            ' fixture in ReportTest.
            Call New ExpenseService(provider).Record(New Expense() With {
                .JobCardId = jobId, .Amount = 5000D, .Category = "LabourCost",
                .Description = "labour", .PaymentMethod = "Cash",
                .PaidToName = "shop"}, actorId, "Manager")
            ' Two units issued to the job, out of the four received at 3000.
            Call New InventoryService(provider).IssueToJob(New StockIssue() With {
                .JobCardId = jobId,
                .Lines = New List(Of StockIssueLine) From {
                    New StockIssueLine() With {.InventoryItemId = itemId, .Quantity = 2D}}},
                 actorId, "Storekeeper")
            ' One labour line of 1 × 20000 makes the invoice total 20000. The 8000
            ' bank-transfer payment that follows leaves 12000 outstanding.
            Dim invId As Long = New InvoiceService(provider).CreateFromJob(New Invoice() With {
                .JobCardId = jobId, .CustomerId = custId},
                New List(Of InvoiceLine) From {
                    New InvoiceLine() With {.LineType = "Labour",
                                            .Description = "Brake overhaul",
                                            .Quantity = 1D, .UnitPrice = 20000D}}, actorId, "Manager")
            ' A reference-number tender: the exhibited receipt carries a
            ' payment reference.
            Call New PaymentService(provider).TakePayment(New Payment() With {
                .InvoiceId = invId, .Amount = 8000D,
                .PaymentMethod = "BankTransfer",
                .ReferenceNumber = "PENDING"}, actorId, "Cashier")

            ' Every report is built while the dictionary below is initialised, before any PDF
            ' is rendered. An exception from any builder therefore skips rendering entirely
            ' and lands in the Catch.
            Dim reports As New ReportService(provider)
            ' The 21 reports.
            Dim reportCatalogue As New Dictionary(Of String, ReportData) From {
                {"daily-sales", reports.DailySales(today)},
                {"cashier-closing", reports.CashierClosing(today)},
                {"payment-method-summary", reports.PaymentMethodSummary(today, today)},
                {"debtors", reports.Debtors()},
                {"open-jobs", reports.OpenJobs()},
                {"completed-jobs", reports.CompletedJobs(today, today)},
                {"job-status-board", reports.JobStatusBoard()},
                {"inventory-valuation", reports.InventoryValuation()},
                {"low-stock", reports.LowStock()},
                {"parts-issued", reports.PartsIssued(today, today)},
                {"parts-profit", reports.PartsProfit(today, today)},
                {"technician-performance", reports.TechnicianPerformance(today, today)},
                {"service-history", reports.ServiceHistory(custId)},
                {"monthly-revenue", reports.MonthlyRevenue(thisMonth)},
                {"audit-log", reports.AuditLogExtract(today, today)},
                {"cash-book", reports.CashBook(today, today)},
                {"owner-daily-closing", reports.OwnerDailyClosing(today)},
                {"wip-summary", reports.WipSummary()},
                {"wip-aging", reports.WipAging()},
                {"job-profitability", reports.JobProfitability()},
                {"write-off", reports.WriteOffReport(today, today)}
            }

            ' Each dictionary key becomes the PDF file name in the samples folder.
            For Each kv As KeyValuePair(Of String, ReportData) In reportCatalogue
                Dim pdfPath As String = Path.Combine(outDir, kv.Key & ".pdf")
                ' The renderer writes straight to pdfPath. An exception here stops the loop
                ' and is handled by the Catch below.
                Call New TabularReportDocument(kv.Value).GeneratePdf(pdfPath)
                ' allPassed stays False once any file fails the check.
                allPassed = allPassed And Check(log, IsPdf(pdfPath),
                    kv.Key & " rendered (" & SizeOf(pdfPath) & " bytes)")
            Next
            log.AppendLine("")
            log.AppendLine(reportCatalogue.Count & " report artifacts in " & outDir)
        Catch ex As Exception
            ' Any exception, whether from seeding, building or rendering, fails the whole run.
            ' Both the message and the full exception text are logged.
            allPassed = False
            log.AppendLine("  FAIL  unexpected error: " & ex.Message)
            log.AppendLine(ex.ToString())
        Finally
            ' Removes the database file and the -wal and -shm files SQLite keeps beside it in
            ' write-ahead-log mode. Each delete is tried separately and its failure ignored,
            ' so cleanup never changes the result.
            For Each suffix As String In {"", "-wal", "-shm"}
                Try
                    If File.Exists(dbPath & suffix) Then File.Delete(dbPath & suffix)
                Catch
                End Try
            Next
        End Try

        log.AppendLine("")
        log.AppendLine("REPORT TEST: " & If(allPassed, "PASS", "FAIL"))
        ' The log is printed before it is written to disk, so the console still has it if the
        ' file write fails.
        Console.WriteLine(log.ToString())
        Try
            ' Logs go under the machine-wide application data folder, and ReportTest.log is
            ' overwritten on every run.
            Dim logDir As String = Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                "WorkshopLedgerPro", "Logs")
            Directory.CreateDirectory(logDir)
            File.WriteAllText(Path.Combine(logDir, "ReportTest.log"), log.ToString())
        Catch
        End Try
        ' 0 means every report rendered and passed IsPdf; 1 means at least one failure or an
        ' exception.
        Return If(allPassed, 0, 1)
    End Function

    ''' <summary>
    ''' Appends one PASS or FAIL line and returns the condition, so the caller can fold the
    ''' result into allPassed.
    ''' </summary>
    Private Shared Function Check(log As StringBuilder, condition As Boolean,
                                  name As String) As Boolean
        log.AppendLine("  " & If(condition, "PASS", "FAIL") & "  " & name)
        Return condition
    End Function

    ''' <summary>A rendered PDF starts with the %PDF magic and is non-trivial.</summary>
    Private Shared Function IsPdf(filePath As String) As Boolean
        ' A missing file, or one shorter than 800 bytes, fails before the file is opened.
        If Not File.Exists(filePath) OrElse New FileInfo(filePath).Length < 800 Then Return False
        Dim magic As Byte() = New Byte(3) {}
        Using fs As New FileStream(filePath, FileMode.Open, FileAccess.Read)
            ' A read that returns fewer than 4 bytes fails the check.
            If fs.Read(magic, 0, 4) < 4 Then Return False
        End Using
        ' The first four bytes must equal the fixed signature the summary names.
        Return magic(0) = 37 AndAlso magic(1) = 80 AndAlso magic(2) = 68 AndAlso magic(3) = 70
    End Function

    Private Shared Function SizeOf(filePath As String) As Long
        ' Returns 0 for a missing file, so the log line can still be built.
        Return If(File.Exists(filePath), New FileInfo(filePath).Length, 0L)
    End Function
End Class
