''' <summary>
''' Loads a small, realistic demo dataset into an (ideally fresh) workshop so
''' a new user immediately sees a populated, non-threatening install: stocked
''' parts, customers, vehicles, an open job with expenses and a part issue, a
''' paid sale, and an open debtor balance. Uses the normal domain services so
''' every FK, the stock ledger and the money maths behave exactly as in live
''' use. Meant to run once on a fresh install; intended for demo /
''' training use only (it would junk a live workshop's books).
''' </summary>
Public Class SampleDataService
    ''' <summary>
    ''' Every repository and service that Load creates shares this provider, so all demo rows go to
    ''' the same database.
    ''' </summary>
    Private ReadOnly _db As IDbProvider

    Public Sub New(provider As IDbProvider)
        _db = provider
    End Sub

    ''' <summary>
    ''' Inserts run in dependency order: supplier, parts, stock receipt, customers, vehicles, then
    ''' jobs with their expenses, issues, invoices and payments. Each step uses IDs returned by
    ''' earlier ones. Nothing checks for existing data, so a second call adds a second full set.
    ''' Exceptions from the services propagate, and Load opens no transaction of its own around the
    ''' steps.
    ''' </summary>
    Public Function Load(actorUserId As Long?, actorName As String) As String
        Dim customers As New CustomerRepository(_db)
        Dim vehicles As New VehicleRepository(_db)
        Dim items As New InventoryItemRepository(_db)
        Dim suppliers As New SupplierRepository(_db)
        Dim inventory As New InventoryService(_db)
        Dim jobs As New JobCardService(_db)
        Dim expenses As New ExpenseService(_db)
        Dim invoices As New InvoiceService(_db)
        Dim payments As New PaymentService(_db)

        ' ---- Suppliers ------------------------------------------------------
        Dim supplierId = suppliers.Insert(New Supplier With {
            .SupplierName = "Ladipo Auto Parts", .Market = "Ladipo", .PhoneNumber = "08033000001"})

        ' ---- Stocked parts (received + on hand at decent prices) -----------
        Dim idBrakePad = items.Insert(New InventoryItem With {
            .ItemName = "Brake pad set", .PartCondition = "Tokunbo", .PartSource = "Ladipo",
            .UnitOfMeasure = "set", .SellingPrice = 12000, .ReorderLevel = 4,
            .DefaultSupplierId = supplierId})
        ' No quantity is set on the items here. Stock arrives only through the receipt below, and
        ' each item is linked to the supplier inserted above.
        Dim idAlternator = items.Insert(New InventoryItem With {
            .ItemName = "Alternator", .PartCondition = "Tokunbo", .PartSource = "Ladipo",
            .UnitOfMeasure = "each", .SellingPrice = 45000, .ReorderLevel = 2,
            .DefaultSupplierId = supplierId})
        Dim idOilFilter = items.Insert(New InventoryItem With {
            .ItemName = "Oil filter", .PartCondition = "New", .PartSource = "ASPMDA",
            .UnitOfMeasure = "each", .SellingPrice = 3500, .ReorderLevel = 6,
            .DefaultSupplierId = supplierId})

        ' Stock is received through the inventory service, so it goes through the same path as a
        ' live receipt. Example: value received is 10×7000 + 5×28000 + 3×2000 = 216000, for 10
        ' brake pad sets, 5 alternators and 3 oil filters.
        inventory.Receive(New StockReceipt With {
            .SupplierId = supplierId,
            .Lines = New List(Of StockReceiptLine) From {
                New StockReceiptLine With {.InventoryItemId = idBrakePad, .Quantity = 10, .UnitCost = 7000},
                New StockReceiptLine With {.InventoryItemId = idAlternator, .Quantity = 5, .UnitCost = 28000},
                New StockReceiptLine With {.InventoryItemId = idOilFilter, .Quantity = 3, .UnitCost = 2000}}},
            actorUserId, actorName)

        ' ---- Customers ------------------------------------------------------
        Dim cidChidi = InsertCust(customers, "Chidi Okafor", "08031234567")
        ' The returned IDs are kept for vehicle owners and invoices. The fourth customer is
        ' inserted with no vehicle or job.
        Dim cidAisha = InsertCust(customers, "Aisha Bello", "07069988776")
        Dim cidEmeka = InsertCust(customers, "Emeka Nwosu", "08059900112")
        InsertCust(customers, "Ngozi Eze", "09012345678")

        ' ---- Vehicles -------------------------------------------------------
        Dim vidCorolla = vehicles.Insert(New Vehicle With {
            .CustomerId = cidChidi, .PlateNumber = "LAG123AB", .Make = "Toyota", .Model = "Corolla", .Colour = "Silver"})
        ' Each vehicle is owned by the customer ID it is given. Each job below pairs that same
        ' customer with that vehicle.
        Dim vidAccord = vehicles.Insert(New Vehicle With {
            .CustomerId = cidAisha, .PlateNumber = "ABC456KJ", .Make = "Honda", .Model = "Accord", .Colour = "Black"})
        Dim vidRx330 = vehicles.Insert(New Vehicle With {
            .CustomerId = cidEmeka, .PlateNumber = "KJA789LM", .Make = "Lexus", .Model = "RX330", .Colour = "White"})

        ' ---- Open job: brakes, with labour, a stocked part and a fuel spend
        Dim jobBrake = jobs.CreateJob(New JobCard With {
            .CustomerId = cidChidi, .VehicleId = vidCorolla,
            .CustomerComplaint = "Brake noise + service", .Priority = "Normal",
            .JobCategory = "Brakes"}, actorUserId, actorName)
        ' Tied to the brake job through JobCardId, so the expense is recorded against that job.
        expenses.Record(New Expense With {
            .JobCardId = jobBrake, .Amount = 8000, .Category = "LabourCost",
            .Description = "Brake labour", .PaymentMethod = "Cash", .PaidToName = "Workshop"}, actorUserId, actorName)
        ' Draws on the stock received above. If the service deducts the quantities as given, 10
        ' brake pad sets become 9 and 3 oil filters become 2.
        inventory.IssueToJob(New StockIssue With {
            .JobCardId = jobBrake, .IssuedToName = "Sunday (Tech)",
            .Lines = New List(Of StockIssueLine) From {
                New StockIssueLine With {.InventoryItemId = idBrakePad, .Quantity = 1},
                New StockIssueLine With {.InventoryItemId = idOilFilter, .Quantity = 1}}},
            actorUserId, actorName)

        ' ---- Open job: alternator -> invoiced + part-paid (debtor) ----------
        Dim jobAlt = jobs.CreateJob(New JobCard With {
            .CustomerId = cidAisha, .VehicleId = vidAccord,
            .CustomerComplaint = "Alternator replacement", .Priority = "High",
            .JobCategory = "Electrical"}, actorUserId, actorName)
        ' The lines come to 1×45000 + 1×10000 = 55000.
        Dim invAlt = invoices.CreateFromJob(New Invoice With {.JobCardId = jobAlt, .CustomerId = cidAisha},
            New List(Of InvoiceLine) From {
                New InvoiceLine With {.LineType = "Part", .Description = "Alternator (Tokunbo)", .Quantity = 1, .UnitPrice = 45000},
                New InvoiceLine With {.LineType = "Labour", .Description = "Fitting", .Quantity = 1, .UnitPrice = 10000}},
            actorUserId, actorName)
        ' Paying 30000 of 55000 leaves 25000 owing, which is the demo debtor balance named in the
        ' return message.
        payments.TakePayment(New Payment With {
            .InvoiceId = invAlt, .Amount = 30000, .PaymentMethod = "BankTransfer",
            .ReferenceNumber = "TRF-88213"}, actorUserId, actorName)

        ' ---- Open job: oil service -> invoiced + paid in full ---------------
        Dim jobService = jobs.CreateJob(New JobCard With {
            .CustomerId = cidEmeka, .VehicleId = vidRx330,
            .CustomerComplaint = "Routine service", .Priority = "Normal"}, actorUserId, actorName)
        ' The lines come to 1×3500 + 1×15000 = 18500.
        Dim invSvc = invoices.CreateFromJob(New Invoice With {.JobCardId = jobService, .CustomerId = cidEmeka},
            New List(Of InvoiceLine) From {
                New InvoiceLine With {.LineType = "Part", .Description = "Oil filter", .Quantity = 1, .UnitPrice = 3500},
                New InvoiceLine With {.LineType = "Labour", .Description = "Service labour", .Quantity = 1, .UnitPrice = 15000}},
            actorUserId, actorName)
        ' The amount equals the 18500 line total, so this invoice is fully settled.
        payments.TakePayment(New Payment With {.InvoiceId = invSvc, .Amount = 18500, .PaymentMethod = "Cash"}, actorUserId, actorName)

        ' The counts in this message are fixed text that matches the inserts above. They are not
        ' queried.
        Return "Demo data loaded: 4 customers, 3 vehicles, 3 stocked parts, an open WIP job, a debtor, " &
               "and paid sales."
    End Function

    ''' <summary>
    ''' Uses the same number for phone and WhatsApp and marks every demo customer as an individual.
    ''' </summary>
    Private Shared Function InsertCust(repo As CustomerRepository, name As String, phone As String) As Long
        Return repo.Insert(New Customer With {.FullName = name, .PhoneNumber = phone,
                                              .WhatsAppNumber = phone, .CustomerType = "Individual"})
    End Function
End Class
