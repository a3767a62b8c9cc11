Imports System
Imports System.IO
Imports System.Text

''' <summary>
''' End-to-end smoke test for the billing print pipeline: builds a real
''' receipt and invoice from a part-paid job card and renders each
''' document shape to persistent PDFs an operator can open.
''' Never throws.
''' </summary>
Public NotInheritable Class ReceiptSmoke

    ''' <summary>
    ''' Private constructor, so only the shared members are used.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Seeds a fresh database, records an expense, invoice, part-payment and stock issue
    ''' against one job, renders seven PDFs, then checks each; returns 0 on pass and 1 on any
    ''' failure.
    ''' </summary>
    Public Shared Function Run() As Integer
        Dim log As New StringBuilder()
        Dim passed As Boolean = True
        ' GUID-named database so each run starts from an empty schema.
        Dim dbPath As String = Path.Combine(Path.GetTempPath(), "WLPRcpt_" & Guid.NewGuid().ToString("N") & ".db")
        ' A fixed folder rather than a per-run one, so the operator finds the samples at the
        ' same path every time.
        Dim sampleDir As String = Path.Combine(Path.GetTempPath(), "WLP-Billing-Samples")
        ' CreateDirectory does nothing when the folder already exists.
        Directory.CreateDirectory(sampleDir)
        Dim receipt58 As String = Path.Combine(sampleDir, "receipt-58mm.pdf")
        Dim receipt80 As String = Path.Combine(sampleDir, "receipt-80mm.pdf")
        Dim invoiceA4 As String = Path.Combine(sampleDir, "invoice-a4.pdf")
        Dim statementA4 As String = Path.Combine(sampleDir, "statement-a4.pdf")
        Dim issueSlip As String = Path.Combine(sampleDir, "issue-slip.pdf")
        log.AppendLine("WorkshopLedger Pro -- billing print test (58/80 mm receipt + A4 invoice)")
        log.AppendLine("Samples folder: " & sampleDir)
        log.AppendLine("")

        Try
            ' Build a real job to print.
            Dim provider As New SQLiteProvider(dbPath)
            Dim mig As New MigrationRunner(provider, Nothing)
            mig.Run()

            Dim security As New SecurityService(provider)
            ' Its id is the acting user passed to every service call below.
            Dim owner As Long = security.CreateUser("rcptactor", "Pass-1234", "Receipt Actor", "Owner", False).UserId

            Dim customerId As Long = New CustomerRepository(provider).Insert(New Customer With {
                .FullName = "Chidi Motors", .PhoneNumber = "08031234567",
                .WhatsAppNumber = "08031234567", .CustomerType = "Individual"
            })
            Dim vehicleId As Long = New VehicleRepository(provider).Insert(New Vehicle With {
                .CustomerId = customerId, .PlateNumber = "LAG123AB",
                .Make = "Toyota", .Model = "Corolla", .Colour = "Silver"
            })
            Dim jobs As New JobCardService(provider)
            Dim jobId As Long = jobs.CreateJob(New JobCard With {
                .CustomerId = customerId, .VehicleId = vehicleId,
                .CustomerComplaint = "Brake service", .Priority = "Normal"
            }, owner, "Front Desk")

            ' Charge a real expense against the job so the invoice has
            ' at least one visible cost line alongside its company charges.
            Dim expenses As New ExpenseService(provider)
            expenses.Record(New Expense With {
                .JobCardId = jobId, .Amount = 12500D, .Category = "LabourCost",
                .Description = "Brake labour", .PaymentMethod = "Cash", .PaidToName = "Workshop"
            }, owner, "Manager")

            ' Issue a part to the job before it is invoiced: an invoice seals the job to
            ' new charges (ChargeSealGuard).
            Dim partId As Long = New InventoryItemRepository(provider).Insert(New InventoryItem With {
                .ItemName = "Brake pad", .PartCondition = "New", .UnitOfMeasure = "set",
                .QuantityOnHand = 10D, .AverageCost = 3000D, .SellingPrice = 7500D
            })
            ' Issues 2 of the 10 sets on hand to the same job; the returned id is what the
            ' slip generator reads.
            Dim issueId As Long = New InventoryService(provider).IssueToJob(New StockIssue With {
                .JobCardId = jobId, .IssuedToName = "Sunday (Tech)",
                .Lines = New List(Of StockIssueLine) From {
                    New StockIssueLine With {.InventoryItemId = partId, .Quantity = 2D}
                }
            }, owner, "Storekeeper")

            ' Invoice the job with a labour line and a parts line,
            ' then take a part-payment — gives us an invoice + a payment.
            Dim invoices As New InvoiceService(provider)
            ' Line subtotal is 1 x 20000 + 2 x 7500 = 35000.
            Dim invoiceLines As New List(Of InvoiceLine) From {
                New InvoiceLine With {.LineType = "Labour", .Description = "Front brake overhaul", .Quantity = 1D, .UnitPrice = 20000D},
                New InvoiceLine With {.LineType = "Part", .Description = "Brake pads (set)", .Quantity = 2D, .UnitPrice = 7500D}
            }
            ' VatAmount 2625 equals 7.5% of the 35000 line subtotal; the invoice is tied to
            ' both the job and the customer.
            Dim invoiceId As Long = invoices.CreateFromJob(New Invoice With {
                .JobCardId = jobId, .CustomerId = customerId, .VatAmount = 2625D
            }, invoiceLines, owner, "Manager")
            ' Paying 20000 against at least 35000 of lines leaves the invoice only part-paid,
            ' with 15000 or more outstanding.
            Dim paymentId As Long = New PaymentService(provider).TakePayment(New Payment With {
                .InvoiceId = invoiceId, .Amount = 20000D,
                .PaymentMethod = "BankTransfer", .ReferenceNumber = "TRF-99213"
            }, owner, "Cashier")

            ' Render the documents to disk — billing docs AND stock slip.
            Dim billingPrint As New BillingPrintService(provider)
            ' The same payment is rendered at 58 and at 80, matching the file names' widths,
            ' so both receipt layouts are exercised.
            billingPrint.GeneratePaymentReceipt(paymentId, 58, receipt58, owner, "Receipt Actor")
            billingPrint.GeneratePaymentReceipt(paymentId, 80, receipt80, owner, "Receipt Actor")
            ' Both A4 documents read the invoice and payment created above.
            billingPrint.GenerateInvoicePdf(invoiceId, invoiceA4)
            ' Statement reuses the customer's invoice + payment history above.
            billingPrint.GenerateStatementPdf(customerId, statementA4)

            ' Render the issue slip of the part issued above — pins the issue-slip.pdf
            ' output path so an inventory reprint regression is caught here.
            ' Call lets a method on a New expression stand as a statement in Visual Basic.
            Call New InventoryPrintService(provider).GenerateIssueSlip(issueId, issueSlip)

            ' Trial seal — set the caption, render TRIAL-watermarked
            ' copies, clear it.
            Dim trialInvoice As String = Path.Combine(sampleDir, "invoice-a4-TRIAL.pdf")
            Dim trialReceipt58 As String = Path.Combine(sampleDir, "receipt-58mm-TRIAL.pdf")
            ' Caption is set through the type, so it is shared state; clearing it in Finally
            ' stops a failed trial render from leaving later documents watermarked.
            WorkshopLedgerPro.TrialWatermark.Caption = "TRIAL"
            Try
                billingPrint.GenerateInvoicePdf(invoiceId, trialInvoice)
                billingPrint.GeneratePaymentReceipt(paymentId, 58, trialReceipt58, owner, "Receipt Actor")
            Finally
                WorkshopLedgerPro.TrialWatermark.Caption = Nothing
            End Try

            ' Checks run only after all rendering, and AndAlso skips the rest once one fails,
            ' so the log lists checks only up to the first failure.
            passed = passed AndAlso Check(log, IsPdf(receipt58), "58 mm receipt rendered (" & CStr(SizeOf(receipt58)) & " bytes)  -> " & receipt58)
            passed = passed AndAlso Check(log, IsPdf(receipt80), "80 mm receipt rendered (" & CStr(SizeOf(receipt80)) & " bytes)  -> " & receipt80)
            passed = passed AndAlso Check(log, IsPdf(invoiceA4), "A4 invoice rendered (" & CStr(SizeOf(invoiceA4)) & " bytes)  -> " & invoiceA4)
            passed = passed AndAlso Check(log, IsPdf(statementA4), "A4 statement rendered (" & CStr(SizeOf(statementA4)) & " bytes)  -> " & statementA4)
            passed = passed AndAlso Check(log, IsPdf(issueSlip), "stock issue slip rendered (" & CStr(SizeOf(issueSlip)) & " bytes)  -> " & issueSlip)
            passed = passed AndAlso Check(log, IsPdf(trialInvoice), "TRIAL-watermarked invoice rendered (" & CStr(SizeOf(trialInvoice)) & " bytes)  -> " & trialInvoice)
            passed = passed AndAlso Check(log, IsPdf(trialReceipt58), "TRIAL-watermarked 58 mm receipt rendered (" & CStr(SizeOf(trialReceipt58)) & " bytes)  -> " & trialReceipt58)
        Catch ex As Exception
            ' Any exception, from seeding through rendering, fails the run; checks after the
            ' failing step are never logged.
            passed = False
            log.AppendLine("  FAIL  unexpected error: " & ex.Message)
            log.AppendLine(ex.ToString())
        Finally
            ' Deletes the database and its SQLite -wal and -shm side files, ignoring each
            ' delete failure.
            For Each suffix As String In {"", "-wal", "-shm"}
                Try
                    If File.Exists(dbPath & suffix) Then File.Delete(dbPath & suffix)
                Catch
                End Try
            Next
            ' DECISION: sample PDFs in %TEMP%\WLP-Billing-Samples are ALLOWED
            ' TO SURVIVE this run (they are the operator's inspection
            ' material), so we do NOT delete them here.
        End Try

        log.AppendLine("")
        log.AppendLine("RECEIPT TEST: " & If(passed, "PASS", "FAIL"))
        Console.WriteLine(log.ToString())
        Try
            ' The log goes under the machine-wide application data folder in
            ' WorkshopLedgerPro\Logs; a write failure is swallowed so the exit code still
            ' reflects the checks.
            Dim reportDir As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                                                 "WorkshopLedgerPro", "Logs")
            Directory.CreateDirectory(reportDir)
            ' WriteAllText without an encoding argument writes UTF-8 with no byte-order mark.
            File.WriteAllText(Path.Combine(reportDir, "ReceiptTest.log"), log.ToString())
        Catch
        End Try
        Return If(passed, 0, 1)
    End Function

    Private Shared Function Check(log As StringBuilder, condition As Boolean, name As String) As Boolean
        ' Returns the condition so each call chains into passed with AndAlso.
        log.AppendLine("  " & If(condition, "PASS", "FAIL") & "  " & name)
        Return condition
    End Function

    Private Shared Function IsPdf(path As String) As Boolean
        ' Missing or under 1000 bytes fails before the file is opened; OrElse keeps FileInfo
        ' from being built for a missing path.
        If Not File.Exists(path) OrElse New FileInfo(path).Length < 1000 Then Return False
        ' Four bytes, indices 0 to 3, compared below with the ASCII codes of %PDF.
        Dim head(3) As Byte
        Using fs As New FileStream(path, FileMode.Open, FileAccess.Read)
            ' A short read means the file cannot hold the marker.
            If fs.Read(head, 0, 4) < 4 Then Return False
        End Using
        Return head(0) = &H25 AndAlso head(1) = &H50 AndAlso head(2) = &H44 AndAlso head(3) = &H46
    End Function

    Private Shared Function SizeOf(path As String) As Long
        ' A missing file reports 0 so the log line can still be built when a render failed.
        Return If(File.Exists(path), New FileInfo(path).Length, 0L)
    End Function

End Class
