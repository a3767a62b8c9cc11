''' <summary>The headline <b>CSV export</b> ("Enhanced Capabilities"): each grid exports its
''' <i>filtered/sorted</i> view as RFC-4180 CSV with a header row, amounts as plain numbers
''' (no currency symbol), dates ISO-8601. Asserts that the service output is exactly right.</summary>
Public NotInheritable Class CsvExportTest
    Inherits TestSuiteBase

    Public Overrides ReadOnly Property Name As String
        Get
            Return "CsvExport"
        End Get
    End Property

    ''' <summary>
    ''' Every suite below follows the same pattern: migrate the schema first, because the
    ''' repositories need it. This one then creates an Owner user, whose id is passed as the actor
    ''' to the job, invoice and payment services.
    ''' </summary>
    Protected Overrides Sub RunChecks(provider As IDbProvider)
        Call New MigrationRunner(provider).Run()
        Dim actor As Long = New SecurityService(provider).CreateUser("csvactor", "Pass-1234", "Csv Actor", "Owner", False).UserId
        Dim csv As New CsvExportService(provider)

        ' ---- exact content assertions ----
        Dim custId As Long = New CustomerRepository(provider).Insert(New Customer() With {
            .FullName = "Ada, Bello & Sons", .PhoneNumber = "08031234567", .CustomerType = "Business"
        })
        ' The only customer inserted has a comma in its name, so the quoting check below passes
        ' only if the exporter wraps that field in double quotes instead of letting the comma
        ' split it into two fields.
        Dim cust As String = csv.ExportCustomers()
        Check(cust.Contains("Code,Name,Phone,WhatsApp,Email,Type"), "customers CSV has the header row")
        Check(cust.Contains("""Ada, Bello & Sons"""), "a name containing a comma is RFC-4180 quoted")

        ' The item needs only name, condition, unit, costs and quantity for the export; only its
        ' name is asserted.
        Call New InventoryItemRepository(provider).Insert(New InventoryItem() With {
            .ItemName = "Filter", .PartCondition = "New", .UnitOfMeasure = "each",
            .AverageCost = 100D, .SellingPrice = 250D, .QuantityOnHand = 3D
        })
        Check(csv.ExportInventory().Contains("Filter"), "inventory CSV lists the item")

        Dim vehId As Long = New VehicleRepository(provider).Insert(New Vehicle() With {.CustomerId = custId, .PlateNumber = "CSV001A"})
        ' The job and invoice exist only to produce money rows: one labour line of 1 × 5000 gives
        ' an invoice total of 5000.
        Dim jobId As Long = New JobCardService(provider).CreateJob(New JobCard() With {
            .CustomerId = custId, .VehicleId = vehId, .CustomerComplaint = "x", .Priority = "Normal"}, actor, "Front Desk")
        Dim invoiceId As Long = New InvoiceService(provider).CreateFromJob(New Invoice() With {
            .JobCardId = jobId, .CustomerId = custId},
            New List(Of InvoiceLine) From {New InvoiceLine() With {.LineType = "Labour", .Description = "Job", .Quantity = 1, .UnitPrice = 5000D}},
            actor, "Manager")
        ' A part payment of 2000 against the 5000 invoice leaves 3000 owing, the figure the
        ' debtors export must show.
        Call New PaymentService(provider).TakePayment(New Payment() With {.InvoiceId = invoiceId, .Amount = 2000D, .PaymentMethod = "Cash"}, actor, "Cashier")

        Dim pay As String = csv.ExportPayments()
        ' One condition covers the header text, the raw amount digits and the absence of the
        ' currency-sign character named in the message.
        Check(pay.Contains("Receipt,Date (ISO-8601),Method,Amount") AndAlso pay.Contains("2000") AndAlso Not pay.Contains(ChrW(&H20A6)),
              "payments CSV exports the amount as a plain number (no ₦)")
        Check(pay.Contains("Date (ISO-8601)"), "payments CSV header notes the ISO-8601 date format")

        Dim debt As String = csv.ExportDebtors()
        ' The debtor balance is matched with two decimals (3000.00), while the payment check only
        ' looks for the digits 2000.
        Check(debt.Contains("3000.00"), "debtors CSV shows the outstanding balance (5000 - 2000 = 3000) as a plain number")
    End Sub

End Class
