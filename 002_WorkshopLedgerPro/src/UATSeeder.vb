''' <summary>
''' Seeds ONE fresh database with a realistic baseline for workshop-manager UAT, so a
''' tester can lifecycle real-looking jobs end-to-end without hand-keying hundreds of rows.
'''
''' The seeder is dual-mode. One profile drives TWO lanes:
'''  * BULK lane:    most profile jobs - labour expense + JobExpense cost-ledger, part
'''                  stock-issue + PartIssue COGS, invoice + payments, VOID ladders and
'''                  WriteOff - scribed by raw SQL in batched transactions for speed
'''                  (<see cref="StockIssueLine"/>, <see cref="JobCostLedgerEntry"/>).
'''  * SERVICE lane: about a tenth of the jobs (at most one batch) run through the REAL
'''                  EstimateService / JobCardService / InvoiceService / PaymentService
'''                  / InventoryService / ExpenseService, cycling through eight lifecycle
'''                  and financial scenarios.
'''
''' Every financial artefact is created together with its cost-ledger counterpart.
''' Seeding is test data, never customer activity - <see cref="UatRandom"/> timestamps
''' are back-dated. Seeding refuses to stack onto (or run over) a real workshop.
''' </summary>
Public NotInheritable Class UatSeeder

    ''' <summary>The workshop-profile marker that tags a database as an UAT seed.</summary>
    Public Const SentinelWorkshopName As String = "UAT SEED - NOT REAL DATA (do not use)"

    Private Const ActorName As String = "UAT Seeder"
    Private Const BatchSize As Integer = 1000

    Private ReadOnly _db As IDbProvider
    Private ReadOnly _rng As UatRandom
    Private ReadOnly _out As New UatSeedOutcome()

    ' Generated reference pools (bulk-lane entities, inserted raw for throughput).
    Private _actorUserId As Long
    Private _supplierIds As New List(Of Long)()
    Private _technicianIds As New List(Of Long)()
    Private _customerIds As New List(Of Long)()
    Private _vehicleIds As New List(Of Long)()          ' parallel with _vehOwner
    Private _vehOwner As New List(Of Long)()
    Private _itemIds As New List(Of Long)()
    Private ReadOnly _usedPlates As New HashSet(Of String)()

    ' Per-item running average cost (to price issues/refs) and selling price.
    Private _itemCost As New Dictionary(Of Long, Decimal)()
    Private _itemPrice As New Dictionary(Of Long, Decimal)()

    ' Repositories and services the raw lane writes through.
    Private ReadOnly _invRepo As InvoiceRepository
    Private ReadOnly _payRepo As PaymentRepository
    Private ReadOnly _expRepo As ExpenseRepository
    Private ReadOnly _stockRepo As StockRepository
    Private ReadOnly _itemRepo As InventoryItemRepository
    Private ReadOnly _ledgerRepo As JobCostLedgerRepository
    Private ReadOnly _seq As NumberSequenceService

    ' The fixed price book: service name, category, standard labour price.
    Private Shared ReadOnly PriceBookLines As Object()() = {
        New Object() {"Full injector service (4-cyl)", "Injector Service", 25000D},
        New Object() {"Injector nozzle replacement (each)", "Injector Service", 9000D},
        New Object() {"Computer engine diagnostics", "Diagnostics", 8000D},
        New Object() {"ECU reprogramming", "Diagnostics", 16000D},
        New Object() {"Battery replacement labour", "Battery", 3000D},
        New Object() {"Charging system test", "Battery", 4500D},
        New Object() {"Wheel alignment (4-wheel)", "Tyres", 7000D},
        New Object() {"Wheel balancing (per wheel)", "Tyres", 2000D},
        New Object() {"Tyre rotation", "Tyres", 4000D},
        New Object() {"Fleet routine service (minor)", "Fleet Maintenance", 22000D},
        New Object() {"Fleet routine service (major)", "Fleet Maintenance", 45000D},
        New Object() {"Brake pad replacement (axle)", "General Repair", 12000D},
        New Object() {"Engine oil & filter change", "General Repair", 6000D},
        New Object() {"AC regas & service", "General Repair", 18000D},
        New Object() {"Suspension check & repair", "General Repair", 20000D},
        New Object() {"Alternator replacement labour", "General Repair", 15000D},
        New Object() {"Clutch replacement labour", "General Repair", 35000D},
        New Object() {"Timing belt replacement", "General Repair", 40000D},
        New Object() {"Radiator flush & refill", "General Repair", 9000D},
        New Object() {"General inspection", "Other", 2500D}}

    Public Sub New(ByVal provider As IDbProvider, ByVal seed As Integer)
        _db = provider
        _rng = New UatRandom(seed)
        _invRepo = New InvoiceRepository(provider)
        _payRepo = New PaymentRepository(provider)
        _expRepo = New ExpenseRepository(provider)
        _stockRepo = New StockRepository(provider)
        _itemRepo = New InventoryItemRepository(provider)
        _ledgerRepo = New JobCostLedgerRepository(provider)
        _seq = New NumberSequenceService(provider)
    End Sub

    Public ReadOnly Property Outcome As UatSeedOutcome
        Get
            Return _out
        End Get
    End Property

    ''' <summary>Seed the whole model, in dependency order, in batched transactions.
    ''' Refuses to run over a real workshop. Returns the outcome report.</summary>
    Public Function Seed(ByVal profile As UatProfile, ByVal log As Action(Of String)) As UatSeedOutcome
        ' Bring the schema up first: a fresh database may have no schema yet, so
        ' bootstrap it here. MUST run before GuardTargetIsNotReal reads a table.
        Dim runner As New MigrationRunner(_db, Nothing)
        runner.Run()

        ' The guard has to read the workshop profile before WriteSentinelProfile replaces its
        ' name. The guard lets a sentinel-named profile through, so stamping first would make any
        ' database pass the check.
        GuardTargetIsNotReal()
        WriteSentinelProfile()

        log.Invoke("  base: users / suppliers / technicians / items + stock receipts ...")
        ' The actor comes first because SeedItemsAndStock stamps its id on every opening receipt.
        ' Suppliers come before items because each receipt picks a supplier from _supplierIds.
        SeedActor()
        SeedSuppliers(profile.Suppliers)
        SeedTechnicians(profile.Technicians)
        SeedServiceCatalogue()
        SeedItemsAndStock(profile.Items)

        log.Invoke("  pool: " & profile.Customers & " customers / " & profile.Vehicles & " vehicles ...")
        ' Customers must exist before vehicles, since each vehicle's owner is drawn from
        ' _customerIds. Vehicles must exist before either job lane, because both lanes pick a
        ' vehicle and its owner by index.
        SeedCustomers(profile.Customers)
        SeedVehicles(profile.Vehicles)

        ' The service lane gets a tenth of the jobs, with a floor of one and a ceiling of
        ' BatchSize. For example, Jobs = 25000 gives CInt(2500) = 2500, which is capped to 1000.
        ' Jobs = 5 gives CInt(0.5) = 0, because CInt rounds half to even, and the floor then
        ' raises it to 1.
        Dim serviceLaneJobs As Integer = Math.Min(Math.Max(1, CInt(profile.Jobs * 0.1)), BatchSize)
        ' The bulk lane takes the remainder. With Jobs = 25000 that is 24000 bulk jobs alongside
        ' 1000 service-lane jobs.
        Dim bulkJobs As Integer = profile.Jobs - serviceLaneJobs

        log.Invoke("  bulk lane: " & bulkJobs & " jobs (batched " & BatchSize & "/tx) ...")
        SeedBulkJobs(bulkJobs, log)

        log.Invoke("  service lane: " & serviceLaneJobs & " jobs (real services end-to-end) ...")
        SeedServiceJobs(serviceLaneJobs, log)

        ' ServiceLaneJobs records how many scenarios were attempted, not how many succeeded.
        ' SeedServiceJobs only logs a scenario that throws and moves on.
        _out.ServiceLaneJobs = serviceLaneJobs
        _out.BulkLaneJobs = bulkJobs
        Return _out
    End Function

    ''' <summary>Append <paramref name="count"/> coherent NEW open (no-invoice) jobs into an
    ''' EXISTING workshop, in one transaction. Additive only: it reloads the pre-existing
    ''' actor/technician/vehicle ref pools and never re-seeds the firm profile or the item
    ''' catalogue. Returns the number of jobs appended.</summary>
    Public Function AppendOpenJobs(ByVal count As Integer, ByVal log As Action(Of String)) As Integer
        ' LoadExistingRefs only appends to the in-memory pools. The jobs added here therefore bind
        ' to whatever users, technicians and vehicles the database already holds.
        LoadExistingRefs()
        ' AppendOneOpenJob indexes the vehicle pool and picks from the technician pool. Either
        ' pool being empty would leave it with nothing to draw, so the method stops before opening
        ' a transaction.
        If _vehicleIds.Count = 0 OrElse _technicianIds.Count = 0 Then
            Throw New InvalidOperationException("AppendOpenJobs: the target has no vehicles/technicians to attach to.")
        End If
        Dim appended As Integer = 0
        ' Every appended job is written inside the single transaction that RunInTransaction hands
        ' to the callback. Job numbers, expenses and ledger rows all share that one connection.
        _db.RunInTransaction(
            Sub(conn, tx)
                For i As Integer = 1 To count
                    AppendOneOpenJob(conn, tx)
                    ' The counter is incremented inside the callback, one step per job written.
                    ' Its value is read only after RunInTransaction returns.
                    appended += 1
                Next
            End Sub)
        log.Invoke("  appended " & appended & " coherent Open jobs (job + segment + Opened history + labour expense + JobExpense WIP), new binding")
        Return appended
    End Function

    ''' <summary>Re-hydrate the in-memory binding pools of a pre-existing workshop (the actor
    ''' user, its technician ids and its vehicle/owner ids) that an in-place append may bind
    ''' a new job against. Reads existing records, creates none.</summary>
    Private Sub LoadExistingRefs()
        ' The lowest existing UserId becomes the actor whose id is stamped on the appended
        ' expenses, status history and ledger rows.
        _actorUserId = Convert.ToInt64(_db.ExecuteScalar("SELECT MIN(UserId) FROM tblUsers"))
        For Each row As DataRow In _db.ExecuteQuery("SELECT TechnicianId FROM tblTechnicians").Rows
            _technicianIds.Add(Convert.ToInt64(row(0)))
        Next
        ' Vehicle and owner are read from the same row and added in the same step, so the
        ' parallel-index pairing of _vehicleIds and _vehOwner holds for appended jobs too.
        For Each row As DataRow In _db.ExecuteQuery("SELECT VehicleId, CustomerId FROM tblVehicles").Rows
            _vehicleIds.Add(Convert.ToInt64(row(0)))
            _vehOwner.Add(Convert.ToInt64(row(1)))
        Next
    End Sub

    ''' <summary>One coherent append row: a genuinely-Open job (CurrentStatus='Opened' + its
    ''' segment(s) + DateClosed NULL), its single Opened status-history seed, and its accrued
    ''' labour cost as both the LabourCost Expense and the matching JobExpense cost-ledger
    ''' entry. There is NO invoice (the job is still open) and so NO parts COGS; the customer
    ''' is left untouched.</summary>
    Private Sub AppendOneOpenJob(ByVal conn As IDbConnection, ByVal tx As IDbTransaction)
        ' A single index selects both the vehicle and its owner, so the job is always raised for
        ' the customer who owns that vehicle.
        Dim vIdx As Integer = _rng.NextInt(0, _vehicleIds.Count)
        Dim vehId As Long = _vehicleIds(vIdx)
        Dim ownerCust As Long = _vehOwner(vIdx)

        ' The opening instant comes from the same OpenedInstant(False, 30) draw used for seeded
        ' jobs, so appended jobs are back-dated like the rest of the seed.
        Dim opened As Date = _rng.OpenedInstant(False, 30)
        ' Status='Opened' from day one: a never-worked, never-closed job.
        Dim target As String = "Opened"

        ' The job number is drawn from the sequence on the open connection and transaction, so the
        ' number and the job row go through the same transaction.
        Dim jobNo As String = _seq.NextCode(conn, tx, "JobCard")
        Dim category As String = UatRandom.JobCategories(_rng.WeightedIndex(New List(Of Integer)(UatRandom.JobCategoryWeights)))
        Dim complaint As String = ComplaintFor()
        Dim techId As Long = _rng.Pick(_technicianIds)

        ' DateClosed is Nothing, which InsertJobCardTx turns into DBNull. The job row therefore
        ' has no close date, matching CurrentStatus = Opened.
        Dim jobId As Long = InsertJobCardTx(conn, tx, New JobCard() With {
            .JobCardNumber = jobNo, .CustomerId = ownerCust, .VehicleId = vehId,
            .DateOpened = opened.ToString("o"), .DateClosed = Nothing,
            .CurrentStatus = target, .CustomerComplaint = complaint,
            .AssignedTechnicianId = techId, .JobCategory = category,
            .Priority = _rng.Pick(New List(Of String)(JobCardService.Priorities)),
            .CreatedAt = opened.ToString("o")})
        ' With the target set to Opened, WriteStatusChain writes only the initial "Job opened"
        ' history row and returns.
        WriteStatusChain(conn, tx, jobId, target, opened)
        ' CoherentSegStatus("Opened") makes segment 1 Open. Any extra segments on this still-live
        ' job come out Open or InProgress.
        InsertSegmentsTx(conn, tx, jobId, category, complaint, techId, target, opened)  ' open job => open segment

        ' Accrued labour WIP: the Expense + its JobExpense ledger entry, identical amount on
        ' both. NO parts stock-issue is cascaded onto an open job, so there is no PartIssue
        ' WIP and no parts COGS at all.
        Dim laterAt As Date = _rng.AdvanceHours(opened, 1.0, 30.0)
        ' The WIP is a whole amount plus a four-place fraction. For example, draws of 12000 and
        ' 2500 give 12000 + 2500/10000 = 12000.25.
        Dim wip As Decimal = Decimal.Add(New Decimal(_rng.NextInt(3000, 60000)), Decimal.Divide(New Decimal(_rng.NextInt(1, 9999)), 10000D))
        ' The expense is dated at laterAt, a moment after opening, so the labour cost follows the
        ' job's opening instant.
        Dim expId As Long = InsertExpenseTx(conn, tx, jobId, wip, "LabourCost", laterAt)
        ' The ledger entry reuses the expense id as its SourceId and carries the identical amount.
        ' The JobExpense row and its Expense therefore match one to one.
        _ledgerRepo.Insert(conn, tx, LedgerRow(jobId, "JobExpense", wip, "Expense", expId, Nothing, laterAt))
    End Sub

    ' =========================================================================
    '  Guards + sentinel
    ' =========================================================================

    ''' <summary>Refuse to run over a real workshop (or a non-fresh database).</summary>
    Private Sub GuardTargetIsNotReal()
        ' The profile is read through the repository before any seeding. It may be Nothing on a
        ' database whose profile has never been saved.
        Dim existingProfile As WorkshopProfile = New WorkshopProfileRepository(_db).GetProfile()
        ' The first refusal fires when a profile carries a non-empty name other than the exact
        ' sentinel, compared ordinally and case-sensitively. A differently-cased sentinel
        ' therefore counts as a real workshop.
        If existingProfile IsNot Nothing AndAlso Not String.IsNullOrEmpty(existingProfile.WorkshopName) AndAlso
           Not String.Equals(existingProfile.WorkshopName, SentinelWorkshopName, StringComparison.Ordinal) Then
            Throw New InvalidOperationException(
                "UATSeeder refuses to run: the target already holds a real workshop profile (""" & existingProfile.WorkshopName &
                """). Seed only into a fresh throwaway database.")
        End If
        ' The second refusal covers databases with customers but no sentinel, meaning the profile
        ' is missing or its name is blank or different. For example, a blank-named profile with 5
        ' customers throws. A sentinel-named profile with 5 customers passes.
        Dim existing As Long = CountOf("tblCustomers")
        If existing > 0 AndAlso (existingProfile Is Nothing OrElse
                                 Not String.Equals(existingProfile.WorkshopName, SentinelWorkshopName, StringComparison.Ordinal)) Then
            Throw New InvalidOperationException(
                "UATSeeder refuses to run: the target already contains " & existing & " customers and no seed marker.")
        End If
    End Sub

    ''' <summary>Stamp the sentinel workshop profile that marks the database as a seed.</summary>
    Private Sub WriteSentinelProfile()
        Dim repo As New WorkshopProfileRepository(_db)
        Dim p As WorkshopProfile = repo.GetProfile()
        ' An existing profile row is reused rather than replaced, so Save writes over it. Only the
        ' name, address, phone and VAT flag are set here.
        If p Is Nothing Then p = New WorkshopProfile()
        p.WorkshopName = SentinelWorkshopName
        p.Address = "Plot 1, Test Layout, Lagos"
        p.Phone1 = "08030000000"
        ' VAT is turned off on the seeded profile, in line with the bulk lane, whose invoices are
        ' written with a zero VatAmount.
        p.VatEnabled = False
        repo.Save(p)
    End Sub

    ' =========================================================================
    '  Base reference data
    ' =========================================================================

    Private Sub SeedActor()
        ' The user is created through SecurityService with the Owner role. Its UserId becomes
        ' _actorUserId, which every later receipt, issue, expense, payment, history row and
        ' service call carries.
        Dim security As New SecurityService(_db)
        _actorUserId = security.CreateUser("uatseeder", "Pass-1234", ActorName, "Owner", False).UserId
    End Sub

    Private Sub SeedSuppliers(ByVal n As Integer)
        Dim repo As New SupplierRepository(_db)
        For i As Integer = 1 To n
            ' Supplier names combine a picked surname with a fixed suffix, so two suppliers may
            ' share a name. Each inserted id goes into _supplierIds for the receipts to pick from.
            _supplierIds.Add(repo.Insert(New Supplier() With {
                .SupplierName = _rng.Pick(UatRandom.LastNames) & " Auto Parts",
                .Market = _rng.Pick(UatRandom.Markets), .PhoneNumber = _rng.Phone(), .IsActive = True}))
        Next
    End Sub

    Private Sub SeedTechnicians(ByVal n As Integer)
        Dim repo As New TechnicianRepository(_db)
        For i As Integer = 1 To n
            ' Each technician's specialisation is drawn from the same JobCategories list that jobs
            ' use for their category.
            _technicianIds.Add(repo.Insert(New Technician() With {
                .FullName = _rng.FullName(), .PhoneNumber = _rng.Phone(),
                .Specialisation = _rng.Pick(UatRandom.JobCategories), .IsActive = True}))
        Next
    End Sub

    ''' <summary>ALL Service Catalogue rates, fixed by the price-book lines - never
    ''' invented by the seeder. Most entries are active, a few inactive.</summary>
    Private Sub SeedServiceCatalogue()
        Dim repo As New ServiceCatalogueRepository(_db)
        ' One catalogue entry is written per price-book line, and only the price-book figures are
        ' used for rates. Each entry has a 0.9 chance of being active, so an inactive count varies
        ' with the seed.
        For Each line As Object() In PriceBookLines
            repo.Insert(New ServiceCatalogueItem() With {
                .ServiceName = Convert.ToString(line(0)), .Category = Convert.ToString(line(1)),
                .StandardLabourPrice = CDec(line(2)), .IsActive = _rng.Chance(0.9)})
        Next
    End Sub

    Private Sub SeedItemsAndStock(ByVal n As Integer)
        Dim inventory As New InventoryService(_db)
        Dim itemRepo As New InventoryItemRepository(_db)
        ' The brand list only forms the prefix of SupplierPartNumber, followed by a six-digit
        ' number. It has no other use here.
        Dim brands As String() = {"BOSCH", "DENSO", "NGK", "VALEO", "MAHLE", "GATES", "SKF", "FEBI", "MANN", "LUK"}

        For i As Integer = 1 To n
            ' The condition index is drawn by weight and then used to read PartConditions.
            ' ConditionWeights and PartConditions are therefore indexed in step.
            Dim cIdx As Integer = _rng.WeightedIndex(New List(Of Integer)(UatRandom.ConditionWeights))
            ' The selling price is a rounded amount between 2500 and 90000 in steps of 500. The
            ' opening receipts derive their unit costs from it.
            Dim sell As Decimal = _rng.NextRoundMoney(2500D, 90000D, 500D)
            Dim itemId As Long = itemRepo.Insert(New InventoryItem() With {
                .ItemName = _rng.Pick(UatRandom.PartNames),
                .PartCondition = UatRandom.PartConditions(cIdx),
                .PartSource = _rng.Pick(UatRandom.PartSources),
                .SupplierPartNumber = _rng.Pick(brands) & " " & _rng.NextInt(100000, 999999).ToString(),
                .UnitOfMeasure = "each", .SellingPrice = sell,
                .ReorderLevel = New Decimal(_rng.NextInt(2, 10)),
                .WarrantyDays = _rng.Pick(New Integer() {0, 30, 90, 180, 365}), .IsActive = True})
            ' _itemCost starts at zero for each new item. The opening receipts below replace it
            ' with a moving average. An item that somehow got no receipt would be issued at zero
            ' cost, and SeedOneBulkJob writes no PartIssue ledger row for zero COGS.
            _itemIds.Add(itemId)
            _itemPrice(itemId) = sell
            _itemCost(itemId) = 0D
        Next

        ' Opening stock: a few receipts per item establish a non-zero running average
        ' cost. Batched so one slow disk commit amortises across a chunk of items.
        Dim batch As New List(Of Long)()
        Dim idx As Integer = 0
        ' Items are processed in chunks of at most BatchSize, one transaction per chunk. For
        ' example, 2500 items run as 1000, 1000 and 500.
        While idx < _itemIds.Count
            batch = New List(Of Long)()
            While batch.Count < BatchSize AndAlso idx < _itemIds.Count
                batch.Add(_itemIds(idx))
                idx += 1
            End While
            _db.RunInTransaction(
                Sub(conn, tx)
                    For Each itemId As Long In batch
                        ' Each item gets a small random number of receipts, so its average cost is
                        ' blended from several unit costs.
                        Dim units As Integer = _rng.NextInt(1, 5)
                        For u As Integer = 1 To units
                            Dim qty As Decimal = New Decimal(_rng.NextInt(20, 200))
                            ' Unit cost is 60–80% of the selling price, rounded to 2 places. For
                            ' example, a selling price of 10000 with a factor of 0.7 gives a cost
                            ' of 7000.00, and 50 units give a TotalCost of 350000.00.
                            Dim unitCost As Decimal = Math.Round(_itemPrice(itemId) * CDec(0.6 + _rng.NextDouble() * 0.2), 2)
                            Dim rcpt As New StockReceipt() With {
                                .SupplierId = _rng.Pick(_supplierIds), .ReceivedByUserId = _actorUserId,
                                .ReceivedByActorName = ActorName, .TotalCost = qty * unitCost}
                            ' Each receipt draws its own back-dated instant, so receipt dates for
                            ' one item are not ordered by insertion.
                            Dim at As Date = _rng.OpenedInstant(False, 30)
                            rcpt.ReceiptDate = at.ToString("o") : rcpt.CreatedAt = at.ToString("o")
                            ' The receipt number comes from the sequence within the chunk's
                            ' transaction, the same one the receipt header and line are written
                            ' in.
                            rcpt.ReceiptNumber = _seq.NextCode(conn, tx, "StockReceipt")
                            Dim rid As Long = _stockRepo.InsertReceipt(conn, tx, rcpt)
                            _stockRepo.InsertReceiptLine(conn, tx, New StockReceiptLine() With {
                                .StockReceiptId = rid, .InventoryItemId = itemId, .Quantity = qty,
                                .UnitCost = unitCost, .LineTotal = qty * unitCost, .CreatedAt = at.ToString("o")})
                            ' The item is re-read within the transaction so that QuantityOnHand
                            ' and AverageCost include receipts written earlier in the same chunk.
                            Dim item As InventoryItem = _itemRepo.GetForUpdate(conn, tx, itemId)
                            Dim newAvg As Decimal = InventoryService.MovingAverage(
                                item.QuantityOnHand, item.AverageCost, qty, unitCost)
                            _itemRepo.ApplyReceipt(conn, tx, itemId, qty, newAvg)
                            ' The cache mirrors the average just applied to the item row. Bulk
                            ' issues read UnitCostAtIssue from this cache rather than from the
                            ' database.
                            _itemCost(itemId) = newAvg
                        Next
                    Next
                End Sub)
        End While
    End Sub

    ''' <summary>The billed customer pool - each customer's phone number doubles as the
    ''' WhatsApp number.</summary>
    Private Sub SeedCustomers(ByVal n As Integer)
        ' Customers are inserted in transactions of up to BatchSize. For example, 2500 customers
        ' commit as 1000, 1000 and 500.
        Dim b As Integer = 0
        While b < n
            Dim bn As Integer = Math.Min(BatchSize, n - b)
            _db.RunInTransaction(
                Sub(conn, tx)
                    For i As Integer = 1 To bn
                        Dim cAt As Date = _rng.OpenedInstant(False, 30)
                        ' One generated number fills both PhoneNumber and WhatsAppNumber.
                        Dim phone As String = _rng.Phone()
                        Dim custId As Long = InsertCustomerTx(conn, tx, New Customer() With {
                            .CustomerCode = _seq.NextCode(conn, tx, "Customer"),
                            .FullName = _rng.FullName(), .PhoneNumber = phone,
                            .WhatsAppNumber = phone, .CustomerType = "Individual",
                            .IsActive = True, .CreatedAt = cAt.ToString("o")})
                        ' The pool is filled only here. SeedVehicles picks owners from it, and no
                        ' job code reads it directly.
                        _customerIds.Add(custId)
                    Next
                End Sub)
            b += bn
        End While
    End Sub

    Private Sub SeedVehicles(ByVal n As Integer)
        Dim b As Integer = 0
        While b < n
            Dim bn As Integer = Math.Min(BatchSize, n - b)
            _db.RunInTransaction(
                Sub(conn, tx)
                    For i As Integer = 1 To bn
                        ' The owner is picked at random from _customerIds, so one customer may own
                        ' several vehicles while another owns none.
                        Dim cust As Long = _rng.Pick(_customerIds)
                        ' The make is drawn by weight, and the model is then picked from
                        ' ModelsByMake(make). That keeps every model consistent with its make.
                        Dim make As String = UatRandom.Makes(_rng.WeightedIndex(New List(Of Integer)(UatRandom.MakeWeights)))
                        Dim vAt As Date = _rng.OpenedInstant(False, 30)
                        ' The plate comes from UniquePlate, so no two vehicles seeded in this run
                        ' share a normalised plate.
                        Dim vehId As Long = InsertVehicleTx(conn, tx, New Vehicle() With {
                            .CustomerId = cust, .PlateNumber = UniquePlate(), .Make = make,
                            .Model = _rng.Pick(UatRandom.ModelsByMake(make)), .YearOfMake = _rng.VehicleYear(),
                            .Colour = _rng.Pick(UatRandom.Colours), .FuelType = "Petrol",
                            .TransmissionType = If(_rng.Chance(0.85), "Automatic", "Manual"),
                            .IsActive = True, .CreatedAt = vAt.ToString("o")})
                        ' Vehicle and owner are added together at the same index, which keeps the
                        ' parallel-list pairing that job seeding relies on.
                        _vehicleIds.Add(vehId)
                        _vehOwner.Add(cust)
                    Next
                End Sub)
            b += bn
        End While
    End Sub

    ' =========================================================================
    '  BULK lane - raw-SQL, structurally faithful bulk rows
    ' =========================================================================

    Private Sub SeedBulkJobs(ByVal n As Integer, ByVal log As Action(Of String))
        ' The loop runs the same batching as the base data, with up to BatchSize jobs per
        ' transaction. A negative or zero count runs no batch at all.
        Dim b As Integer = 0
        While b < n
            Dim bn As Integer = Math.Min(BatchSize, n - b)
            _db.RunInTransaction(
                Sub(conn, tx)
                    For i As Integer = 1 To bn
                        SeedOneBulkJob(conn, tx)
                    Next
                End Sub)
            b += bn
            ' Progress is logged only when the running total lands on a multiple of 10000. A final
            ' partial batch is logged only if it happens to land on one.
            If b Mod 10000 = 0 Then log.Invoke("    ... " & b & " / " & n & " bulk jobs")
        End While
    End Sub

    ''' <summary>ONE structurally honest bulk job: job + status chain + segment(s) +
    ''' labour expense + JobExpense ledger + (likely) parts stock-issue + PartIssue
    ''' ledger + for invoiceable statuses an invoice + payments with the void ladder,
    ''' and cancelled-with-WIP jobs carrying WriteOff to zero.</summary>
    Private Sub SeedOneBulkJob(ByVal conn As IDbConnection, ByVal tx As IDbTransaction)
        ' Vehicle/owner come from the in-memory pool, NOT a customer re-read.
        Dim vIdx As Integer = _rng.NextInt(0, _vehicleIds.Count)
        ' A single index gives both the vehicle and its owner from the in-memory pools, with no
        ' customer read from the database.
        Dim vehId As Long = _vehicleIds(vIdx)
        Dim ownerCust As Long = _vehOwner(vIdx)

        ' The status is counted in StatusCounts before the job is written, so every bulk job
        ' appears once in the status mix.
        Dim target As String = PickStatus()
        _out.Bump(_out.StatusCounts, target)

        Dim opened As Date = _rng.OpenedInstant(False, 30)
        Dim jobNo As String = _seq.NextCode(conn, tx, "JobCard")
        Dim category As String = UatRandom.JobCategories(_rng.WeightedIndex(New List(Of Integer)(UatRandom.JobCategoryWeights)))
        Dim complaint As String = ComplaintFor()
        Dim techId As Long = _rng.Pick(_technicianIds)

        ' Only Closed jobs get a DateClosed, a few days after opening. Every other status,
        ' Delivered included, is written with a null close date.
        Dim jobId As Long = InsertJobCardTx(conn, tx, New JobCard() With {
            .JobCardNumber = jobNo, .CustomerId = ownerCust, .VehicleId = vehId,
            .DateOpened = opened.ToString("o"),
            .DateClosed = If(target = "Closed", opened.AddDays(_rng.NextInt(1, 6)).ToString("o"), Nothing),
            .CurrentStatus = target, .CustomerComplaint = complaint,
            .AssignedTechnicianId = techId, .JobCategory = category,
            .Priority = _rng.Pick(New List(Of String)(JobCardService.Priorities)),
            .CreatedAt = opened.ToString("o")})
        ' The status history and the segments both derive from the same target and opening
        ' instant, so history, segment state and CurrentStatus agree.
        WriteStatusChain(conn, tx, jobId, target, opened)
        InsertSegmentsTx(conn, tx, jobId, category, complaint, techId, target, opened)

        ' wipBalance is the running sum of this job's debits to the cost ledger. An invoice
        ' relieves exactly this figure and a cancellation writes off exactly this figure.
        Dim wipBalance As Decimal = 0D
        Dim at As Date = opened

        ' --- labour: expense + JobExpense ledger ---
        If _rng.Chance(0.9) Then
            ' at only ever moves forward, so labour, parts issue, invoice and write-off timestamps
            ' follow each other in that order.
            at = _rng.AdvanceHours(opened, 1.0, 30.0)
            Dim labour As Decimal = _rng.NextRoundMoney(3000D, 60000D, 500D)
            Dim expId As Long = InsertExpenseTx(conn, tx, jobId, labour, "LabourCost", at)
            _ledgerRepo.Insert(conn, tx, LedgerRow(jobId, "JobExpense", labour, "Expense", expId, Nothing, at))
            ' The sum uses Quantize'd amounts, so the later InvoiceRelief or WriteOff negates the
            ' same quantised total.
            wipBalance += JobCostLedgerRepository.Quantize(labour)
        End If

        ' --- parts: stock-issue + PartIssue ledger, decrement stock, priced sales ref ---
        Dim partsPrice As Decimal = 0D
        ' Parts are issued on about 65% of jobs, and only when an item pool exists. The issue
        ' header is written before any line is known to succeed.
        If _rng.Chance(0.65) AndAlso _itemIds.Count > 0 Then
            at = _rng.AdvanceHours(at, 1.0, 30.0)
            Dim issue As New StockIssue() With {.JobCardId = jobId, .IssuedToName = ActorName,
                                                .IssuedByUserId = _actorUserId, .IssuedByActorName = ActorName,
                                                .IssueDate = at.ToString("o"), .CreatedAt = at.ToString("o")}
            ' The issue number is drawn inside the batch transaction, together with the header
            ' insert.
            issue.IssueNumber = _seq.NextCode(conn, tx, "StockIssue")
            Dim issueId As Long = _stockRepo.InsertIssue(conn, tx, issue)
            Dim lineCount As Integer = _rng.NextInt(1, 4)
            For l As Integer = 1 To lineCount
                Dim itemStockId As Long = _rng.Pick(_itemIds)
                Dim qty As Decimal = New Decimal(_rng.NextInt(1, 4))
                ' A line is written only when TryDecrement reports success. A failed decrement
                ' adds no issue line, no COGS and no parts price.
                If _itemRepo.TryDecrement(conn, tx, itemStockId, qty) Then
                    Dim unitCost As Decimal = _itemCost(itemStockId)
                    Dim unitPrice As Decimal = _itemPrice(itemStockId)
                    Dim lid As Long = _stockRepo.InsertIssueLine(conn, tx, New StockIssueLine() With {
                        .StockIssueId = issueId, .InventoryItemId = itemStockId, .Quantity = qty,
                        .UnitCostAtIssue = unitCost, .UnitPriceAtIssue = unitPrice,
                        .IsCustomerSupplied = False, .ReturnStatus = "None", .CreatedAt = at.ToString("o")})
                    ' COGS is the cached average cost times the quantity issued. For example, 2
                    ' units at an average of 700.00 give 1400.00 of COGS and, at a selling price
                    ' of 1000, a parts price of 2000.
                    Dim cogs As Decimal = unitCost * qty
                    ' A zero-cost item produces no PartIssue ledger row and adds nothing to
                    ' wipBalance.
                    If cogs > 0 Then
                        _ledgerRepo.Insert(conn, tx, LedgerRow(jobId, "PartIssue", cogs, "StockIssue", lid, Nothing, at))
                        wipBalance += JobCostLedgerRepository.Quantize(cogs)
                    End If
                    ' partsPrice accumulates selling price times quantity over every successful
                    ' line. It becomes the invoice's single "Parts fitted" line.
                    partsPrice += unitPrice * qty
                End If
            Next
        End If

        ' --- invoice + payments for completed work ---
        If IsInvoiceable(target) Then
            ' The invoice is dated after the last cost movement, so WIP relief follows the debits
            ' it relieves.
            at = _rng.AdvanceHours(at, 2.0, 72.0)
            BuildInvoiceAndPayments(conn, tx, jobId, ownerCust, wipBalance, partsPrice, at)
            ' The early return keeps invoiced jobs away from the cancellation branch. Statuses
            ' that are neither invoiceable nor Cancelled keep their WIP open.
            Return
        End If

        ' --- cancelled with accrued WIP -> WriteOff to zero ---
        If target = "Cancelled" AndAlso wipBalance <> 0D Then
            ' The write-off is the negative of the accrued WIP, so the job's ledger nets to zero.
            ' For example, labour 12000 plus COGS 1400 gives a WriteOff of -13400.
            _ledgerRepo.Insert(conn, tx, LedgerRow(jobId, "WriteOff", -wipBalance, "Manual",
                               Nothing, "Cancelled job - WIP written off", _rng.AdvanceHours(at, 1.0, 12.0)))
            _out.WriteOffs += 1
        End If
    End Sub

    ''' <summary>Build a workshop invoice (labour + parts lines) for a completed bulk job,
    ''' relieve its WIP, generate the status mix (Paid / PartPaid / Unpaid / Void), set
    ''' the paid state via <see cref="PaymentService"/>.StatusFor, and exercise the void
    ''' ladder (split payments, voided payments, a VOID invoice).</summary>
    Private Sub BuildInvoiceAndPayments(ByVal conn As IDbConnection, ByVal tx As IDbTransaction,
                                        ByVal jobId As Long, ByVal customerId As Long,
                                        ByVal wipBalance As Decimal, ByVal partsPrice As Decimal, ByVal at As Date)
        ' The labour price billed is drawn independently of the labour cost recorded earlier, so
        ' invoice and cost can differ freely.
        Dim labourPrice As Decimal = _rng.NextRoundMoney(5000D, 80000D, 500D)
        Dim subtotal As Decimal = labourPrice + partsPrice
        ' This fallback only applies when labour plus parts comes to zero or less, so an invoice
        ' never carries a non-positive subtotal.
        If subtotal <= 0 Then subtotal = _rng.NextRoundMoney(5000D, 40000D, 500D)
        ' The total equals the subtotal: discount and VAT are both written as zero.
        Dim total As Decimal = subtotal

        Dim invNo As String = _seq.NextCode(conn, tx, "Invoice")
        Dim target As String = PickInvoiceStatus()
        ' The invoice starts as Unpaid with AmountPaid 0. UpdatePaidStatus later sets the real
        ' paid amount and status.
        Dim inv As New Invoice() With {
            .InvoiceNumber = invNo, .JobCardId = jobId, .CustomerId = customerId,
            .InvoiceDate = at.ToString("o"), .Subtotal = subtotal, .DiscountAmount = 0D,
            .VatAmount = 0D, .TotalAmount = total, .AmountPaid = 0D, .InvoiceStatus = "Unpaid",
            .CreatedAt = at.ToString("o")}
        ' The returned InvoiceId links both invoice lines and the InvoiceRelief ledger rows to
        ' this invoice.
        Dim invId As Long = _invRepo.InsertInvoice(conn, tx, inv)
        _invRepo.InsertLine(conn, tx, New InvoiceLine() With {
            .InvoiceId = invId, .LineType = "Labour", .Description = "Workshop labour",
            .Quantity = 1D, .UnitPrice = labourPrice, .LineTotal = labourPrice, .CreatedAt = at.ToString("o")})
        ' A parts line is added only when at least one issue line succeeded. Jobs without parts
        ' get a labour-only invoice.
        If partsPrice > 0 Then
            _invRepo.InsertLine(conn, tx, New InvoiceLine() With {
                .InvoiceId = invId, .LineType = "Part", .Description = "Parts fitted",
                .Quantity = 1D, .UnitPrice = partsPrice, .LineTotal = partsPrice, .CreatedAt = at.ToString("o")})
        End If
        ' Invoicing relieves the job's WIP bridge down to zero.
        If wipBalance <> 0D Then
            ' The relief is the negative of wipBalance, so the job's ledger sums to zero once
            ' invoiced. A job with no cost movements gets no relief row.
            _ledgerRepo.Insert(conn, tx, LedgerRow(jobId, "InvoiceRelief", -wipBalance, "Invoice",
                               invId, Nothing, at))
        End If

        ' --- VOID invoice in the status mix: no payments, the WIP relief is reversed and
        ' the invoice is marked Void with nothing paid. ---
        If target = "Void" Then
            ' The reversal adds wipBalance back under the same invoice. A voided invoice therefore
            ' leaves the job carrying its WIP again.
            If wipBalance <> 0D Then
                _ledgerRepo.Insert(conn, tx, LedgerRow(jobId, "InvoiceRelief", wipBalance, "Invoice",
                                   invId, "void reversal", _rng.AdvanceHours(at, 1.0, 6.0)))
            End If
            ' A voided invoice is stored with 0 paid and status Void, and the method returns
            ' before any payment is taken.
            _invRepo.UpdatePaidStatus(conn, tx, invId, 0D, "Void")
            _out.Bump(_out.InvoiceStatusCounts, "Void")
            Return
        End If

        ' paid tracks only genuine payments. An Unpaid target takes none, so paid stays 0.
        Dim paid As Decimal = 0D
        ' The first payment falls some hours to days after the invoice date.
        Dim payAt As Date = _rng.AdvanceHours(at, 1.0, 240.0)

        If target = "Paid" Then
            If _rng.Chance(0.25) Then
                ' SPLIT PAYMENTS across several payments
                Dim pays As Integer = _rng.NextInt(2, 5)
                Dim remaining As Decimal = total
                For p As Integer = 1 To pays
                    ' Each part is the remaining total divided by the payments left, and the final
                    ' payment takes whatever remains, so the parts always sum to the total. For
                    ' example, 10000 over 3 payments gives 3333.33, then 3333.34, then 3333.33.
                    Dim part As Decimal = If(p = pays, remaining, Math.Round(remaining / (pays - p + 1), 2))
                    remaining -= part
                    InsertPaymentTx(conn, tx, invId, customerId, part, payAt)
                    paid += part
                    payAt = _rng.AdvanceHours(payAt, 12.0, 240.0)
                Next
                _out.SplitPaymentInvoices += 1
            Else
                ' A single payment for the full total settles the invoice.
                InsertPaymentTx(conn, tx, invId, customerId, total, payAt)
                paid = total
            End If
        ElseIf target = "PartPaid" Then
            ' A part payment is 30–70% of the total, rounded to 2 places. For example, 0.45 of
            ' 20000 gives 9000.00.
            Dim [partial] As Decimal = Math.Round(total * CDec(0.3 + _rng.NextDouble() * 0.4), 2)
            InsertPaymentTx(conn, tx, invId, customerId, [partial], payAt)
            paid = [partial]
        End If

        ' --- void ladder: a stray wrong payment that is VOIDED ---
        If paid > 0 AndAlso _rng.Chance(0.02) Then
            ' The stray payment is 15–25% of the total. It is inserted and then voided, and it is
            ' never added to paid, so the final status comes only from the genuine payments.
            Dim wrong As Decimal = Math.Round(total * CDec(0.15 + _rng.NextDouble() * 0.1), 2)
            Dim wrongId As Long = InsertPaymentTx(conn, tx, invId, customerId, wrong, _rng.AdvanceHours(payAt, 1.0, 48.0))
            _payRepo.VoidPayment(conn, tx, wrongId, "keyed in error")
            _out.VoidedPayments += 1
        End If

        ' The final status comes from PaymentService.StatusFor on the genuine amount paid against
        ' the total.
        Dim newStatus As String = PaymentService.StatusFor(paid, total)
        _invRepo.UpdatePaidStatus(conn, tx, invId, paid, newStatus)
        ' The counter records the status StatusFor returned, not the target that was drawn.
        _out.Bump(_out.InvoiceStatusCounts, newStatus)
    End Sub

    ' =========================================================================
    '  SERVICE lane - real services sweep every lifecycle + financial scenario
    ' =========================================================================

    Private Sub SeedServiceJobs(ByVal n As Integer, ByVal log As Action(Of String))
        ' The real services are built once and shared by every scenario in the sweep.
        Dim jobs As New JobCardService(_db)
        Dim estimates As New EstimateService(_db)
        Dim invoices As New InvoiceService(_db)
        Dim payments As New PaymentService(_db)
        Dim expenses As New ExpenseService(_db)
        Dim inventory As New InventoryService(_db)
        For i As Integer = 0 To n - 1
            ' The scenario index rotates through eight cases, with 7 handled by Case Else. For
            ' example, 1000 jobs give each scenario 125 runs.
            Dim scenario As Integer = i Mod 8
            Try
                ' A scenario that throws is logged and skipped. The loop moves on to the next
                ' index, so the rotation of the remaining scenarios is unchanged.
                RunServiceScenario(scenario, jobs, estimates, invoices, payments, expenses, inventory)
            Catch ex As Exception
                ' one un-sweepable scenario must not sink the whole base
                log.Invoke("    service-lane scenario " & scenario & " skipped: " & ex.Message)
            End Try
            ' Progress is logged after every 500th service-lane job.
            If (i + 1) Mod 500 = 0 Then log.Invoke("    ... " & (i + 1) & " / " & n & " service jobs")
        Next
    End Sub

    ''' <summary>ONE real job for one scenario of the lifecycle/financial sweep. Every
    ''' branch goes through the REAL services so multi-table writes and every invariant
    ''' engage exactly as live usage.</summary>
    Private Sub RunServiceScenario(ByVal scenario As Integer, ByVal jobs As JobCardService,
                                   ByVal estimates As EstimateService, ByVal invoices As InvoiceService,
                                   ByVal payments As PaymentService, ByVal expenses As ExpenseService,
                                   ByVal inventory As InventoryService)
        ' One index picks both the vehicle and its owner, as in the bulk lane.
        Dim vIdx As Integer = _rng.NextInt(0, _vehicleIds.Count)
        Dim vehId As Long = _vehicleIds(vIdx)
        Dim ownerCust As Long = _vehOwner(vIdx)

        ' Real job containers: every service-lane job is created by the service and is
        ' walked from there by the scenario itself.
        Dim jobId As Long = jobs.CreateJob(New JobCard() With {
            .CustomerId = ownerCust, .VehicleId = vehId, .CustomerComplaint = ComplaintFor(),
            .Priority = _rng.Pick(New List(Of String)(JobCardService.Priorities)),
            .JobCategory = _rng.Pick(UatRandom.JobCategories)}, _actorUserId, ActorName)
        ' The labour expense goes through ExpenseService.Record, so the expense and its ledger
        ' side are written by the live service rather than by raw SQL.
        expenses.Record(New Expense() With {.JobCardId = jobId, .Amount = _rng.NextRoundMoney(4000D, 50000D, 500D),
                        .Category = "LabourCost", .Description = "Labour", .PaymentMethod = "Cash", .PaidToName = ActorName}, _actorUserId, ActorName)

        ' parts: stock the item then issue a couple to the job
        Dim itemId As Long
        ' Parts are handled only when items exist. The item is first stocked with 10 units and
        ' then 2 units are issued, so the issue cannot run short of stock.
        If _itemIds.Count > 0 Then
            itemId = _rng.Pick(_itemIds)
            ' The unit cost is floored at 1 so that a receipt never carries a zero cost, even when
            ' the cached average is 0.
            inventory.Receive(New StockReceipt() With {
                .SupplierId = _rng.Pick(_supplierIds), .Lines = New List(Of StockReceiptLine) From {
                    New StockReceiptLine() With {.InventoryItemId = itemId, .Quantity = 10D,
                                                 .UnitCost = Math.Max(1D, _itemCost(itemId))}}}, _actorUserId, ActorName)
            inventory.IssueToJob(New StockIssue() With {.JobCardId = jobId, .IssuedToName = ActorName,
                .Lines = New List(Of StockIssueLine) From {New StockIssueLine() With {
                    .InventoryItemId = itemId, .Quantity = 2D}}}, _actorUserId, ActorName)
        End If

        Select Case scenario
            ' Scenario 0 runs the estimate path: BuildFromJob, Approve and CreateFromEstimate,
            ' then a full payment, then WalkToClosed.
            Case 0 ' estimate -> approve -> invoice -> pay in full (then walk out to Closed)
                Dim eid As Long = estimates.BuildFromJob(New Estimate() With {.JobCardId = jobId}, LabourAndPartLines(), _actorUserId, ActorName, Nothing)
                estimates.Approve(eid, _rng.FullName(), _rng.Pick(New List(Of String)(EstimateService.Channels)), _actorUserId, ActorName)
                Dim invId As Long = invoices.CreateFromEstimate(eid, _actorUserId, ActorName)
                PayInFull(payments, invId)
                WalkToClosed(jobs, jobId)

            ' Scenario 1 pays in three payments of 40%, 35% and the remainder, so the three always
            ' sum to the total. For example, a total of 10000 is paid as 4000 by POS, 3500 by
            ' transfer and 2500 in cash.
            Case 1 ' direct invoice paid over MULTIPLE mixed-method payments
                Dim invId As Long = invoices.CreateFromJob(BasicInvoice(jobId, ownerCust), LabourAndPartInvoiceLines(), _actorUserId, ActorName)
                Dim total As Decimal = InvoiceTotal(invId)
                payments.TakePayment(New Payment() With {.InvoiceId = invId, .CustomerId = ownerCust,
                                     .Amount = Math.Round(total * 0.4D, 2), .PaymentMethod = "POS"}, _actorUserId, ActorName)
                payments.TakePayment(New Payment() With {.InvoiceId = invId, .CustomerId = ownerCust,
                                     .Amount = Math.Round(total * 0.35D, 2), .PaymentMethod = "BankTransfer"}, _actorUserId, ActorName)
                payments.TakePayment(New Payment() With {.InvoiceId = invId, .CustomerId = ownerCust,
                                     .Amount = total - Math.Round(total * 0.4D, 2) - Math.Round(total * 0.35D, 2), .PaymentMethod = "Cash"}, _actorUserId, ActorName)
                WalkToClosed(jobs, jobId)
                _out.SplitPaymentInvoices += 1

            ' Scenario 2 returns a part before the job reaches ReadyForDelivery, then invoices and
            ' pays it in full. The job is not walked on to Closed.
            Case 2 ' return a part (sometimes defective) -> ReadyForDelivery -> invoice -> pay
                ReturnSomeParts(inventory, jobId)
                WalkTo(jobs, jobId, "ReadyForDelivery")
                Dim invId As Long = invoices.CreateFromJob(BasicInvoice(jobId, ownerCust), LabourAndPartInvoiceLines(), _actorUserId, ActorName)
                PayInFull(payments, invId)

            ' Scenario 3 takes a payment of the full total, voids it, and then takes the full
            ' total again. The voided payment is counted in VoidedPayments.
            Case 3 ' VOID a mistaken payment then re-key correctly
                Dim invId As Long = invoices.CreateFromJob(BasicInvoice(jobId, ownerCust), LabourAndPartInvoiceLines(), _actorUserId, ActorName)
                Dim total As Decimal = InvoiceTotal(invId)
                Dim wrongId As Long = payments.TakePayment(New Payment() With {.InvoiceId = invId, .CustomerId = ownerCust,
                                      .Amount = total, .PaymentMethod = "Cash"}, _actorUserId, ActorName)
                payments.VoidPayment(wrongId, "wrong invoice", _actorUserId, ActorName)
                _out.VoidedPayments += 1
                payments.TakePayment(New Payment() With {.InvoiceId = invId, .CustomerId = ownerCust,
                                     .Amount = total, .PaymentMethod = "BankTransfer"}, _actorUserId, ActorName)

            ' Scenario 4 first moves the job to AwaitingInspection directly and then hands over to
            ' CloseWithWriteOff. No invoice is raised, so the job closes with its WIP written off.
            Case 4 ' walk to delivery, then close with a residual-WIP write-off
                jobs.ChangeStatus(jobId, "AwaitingInspection", _actorUserId, ActorName, Nothing, Nothing)
                CloseWithWriteOff(jobs, jobId)
                _out.WriteOffs += 1

            ' Scenario 5 builds estimate v1, supersedes it with v2, and approves only v2. The
            ' invoice comes from v2 and is half paid by PayPartial.
            Case 5 ' REVISION: build v1 -> supersede with v2 -> approve -> invoice -> pay part
                Dim v1 As Long = estimates.BuildFromJob(New Estimate() With {.JobCardId = jobId}, LabourAndPartLines(), _actorUserId, ActorName, Nothing)
                Dim v2 As Long = estimates.Supersede(v1, LabourAndPartLines(), _actorUserId, ActorName)
                estimates.Approve(v2, _rng.FullName(), "Phone", _actorUserId, ActorName)
                _out.SupersededEstimates += 1
                Dim invId As Long = invoices.CreateFromEstimate(v2, _actorUserId, ActorName)
                PayPartial(payments, invId)

            ' Scenario 6 applies a negative adjustment of a few units, tagged Recount or Damage
            ' with even odds. It may hit any item, not the one issued to this job.
            Case 6 ' stock ADJUSTMENT (count/damage) on an item then a normal job lifecycle
                inventory.Adjust(New StockAdjustment() With {
                    .InventoryItemId = _rng.Pick(_itemIds), .AdjustmentType = If(_rng.Chance(0.5), "Recount", "Damage"),
                    .QuantityChange = -CDec(_rng.NextInt(1, 4)), .Reason = "Cycle count variance",
                    .AdjustedByUserId = _actorUserId, .AdjustedByActorName = ActorName}, _actorUserId, ActorName)
                _out.StockAdjustments += 1
                Dim invId As Long = invoices.CreateFromJob(BasicInvoice(jobId, ownerCust), LabourAndPartInvoiceLines(), _actorUserId, ActorName)
                PayInFull(payments, invId)
                WalkToClosed(jobs, jobId)

            ' Case Else (scenario 7) records a ShopSupplies expense and voids it. The labour
            ' expense recorded earlier stays, and the job is walked to Completed.
            Case Else ' VOID an expense entered in error, then Completed
                Dim badId As Long = expenses.Record(New Expense() With {.JobCardId = jobId,
                                    .Amount = _rng.NextRoundMoney(3000D, 20000D, 500D), .Category = "ShopSupplies",
                                    .Description = "Supplies", .PaymentMethod = "Cash", .PaidToName = ActorName}, _actorUserId, ActorName)
                expenses.Void(badId, "duplicate entry", _actorUserId, ActorName)
                _out.VoidedExpenses += 1
                WalkTo(jobs, jobId, "Completed")
        End Select

        ' segments: some jobs carry more than the opening segment
        MaybeAddSegments(jobId)
    End Sub

    ''' <summary>Sometimes add 1-3 extra segments (with end-states) to a real job, so the
    ''' multi-segment data shape is present for the segment lifecycle tests.</summary>
    Private Sub MaybeAddSegments(ByVal jobId As Long)
        ' Only about 30% of service-lane jobs get extra segments.
        If Not _rng.Chance(0.3) Then Return
        ' The status is read back from the database after the scenario has run, so the extra
        ' segments reflect wherever the scenario actually left the job.
        Dim cur As String = Convert.ToString(_db.ExecuteScalar("SELECT CurrentStatus FROM tblJobCards WHERE JobCardId = @a", jobId))
        ' Cancelled, Closed and Delivered count as finished jobs, which receive only terminal
        ' segments.
        Dim closed As Boolean = String.Equals(cur, "Cancelled", StringComparison.OrdinalIgnoreCase) OrElse
                                String.Equals(cur, "Closed", StringComparison.OrdinalIgnoreCase) OrElse
                                String.Equals(cur, "Delivered", StringComparison.OrdinalIgnoreCase)
        Dim cancelled As Boolean = String.Equals(cur, "Cancelled", StringComparison.OrdinalIgnoreCase)
        ' Unlike the bulk lane, these segments are stamped with the current UTC time rather than a
        ' back-dated instant.
        Dim nowIso As String = Date.UtcNow.ToString("o")
        Dim segRepo As New JobSegmentRepository(_db)
        ' Numbering continues from NextSegmentNumber, so new segments follow the job's existing
        ' ones.
        Dim nextNum As Integer = segRepo.NextSegmentNumber(jobId)
        For s As Integer = 0 To _rng.NextInt(1, 4) - 1
            Dim st As String
            If closed Then
                st = If(cancelled, "Cancelled", "Completed")
            Else
                st = If(_rng.Chance(0.5), "Open", "InProgress")
            End If
            Dim isCompleted As Boolean = (st = "Completed" OrElse st = "Cancelled")
            Dim tech As Long = _rng.Pick(_technicianIds)
            ' The insert goes through the repository overload without a connection or transaction,
            ' outside any batch.
            segRepo.Insert(New JobSegment() With {.JobCardId = jobId, .SegmentNumber = nextNum + s,
                .Title = _rng.Pick(UatRandom.JobCategories), .JobCategory = _rng.Pick(UatRandom.JobCategories),
                .AssignedTechnicianId = tech, .SegmentStatus = st, .DateOpened = nowIso,
                .DateCompleted = If(isCompleted, nowIso, Nothing),
                .CancelReason = If(st = "Cancelled", "Seeded cancellation", Nothing)})
        Next
    End Sub

    ' =========================================================================
    '  Segment, money and batch-tx raw insert helpers
    ' =========================================================================

    ''' <summary>Compose the opening segment PLUS occasionally a few more. Segments mirror
    ''' the job lifecycle: a cancelled job's segments are Cancelled, a Closed/Delivered
    ''' job's are Completed, and a live job's are Open or InProgress.</summary>
    Private Sub InsertSegmentsTx(ByVal conn As IDbConnection, ByVal tx As IDbTransaction,
                                 ByVal jobId As Long, ByVal category As String, ByVal complaint As String,
                                 ByVal techId As Long, ByVal status As String, ByVal opened As Date)
        ' The repository is used only through its connection-and-transaction Insert overload, so
        ' every segment joins the caller's batch transaction.
        Dim segRepo As New JobSegmentRepository(_db)
        Dim jobCancelled As Boolean = String.Equals(status, "Cancelled", StringComparison.OrdinalIgnoreCase)
        Dim jobComplete As Boolean = jobCancelled OrElse String.Equals(status, "Closed", StringComparison.OrdinalIgnoreCase) OrElse
                                     String.Equals(status, "Delivered", StringComparison.OrdinalIgnoreCase)

        ' Segment 1 always exists and takes the state CoherentSegStatus derives from the job
        ' status. It carries the job's category and complaint.
        InsertOneSegmentTx(segRepo, conn, tx, jobId, 1, category, complaint, techId, CoherentSegStatus(status), opened)

        ' About 30% of jobs get between one and three extra segments, numbered 2 onwards. These
        ' carry no description and a freshly picked category and technician.
        If _rng.Chance(0.3) Then
            Dim extra As Integer = _rng.NextInt(1, 4)
            For s As Integer = 2 To 1 + extra
                Dim segStatus As String
                ' Extra segments on a finished job copy the terminal state: Cancelled for a
                ' cancelled job, Completed otherwise. Live jobs get Open or InProgress at random.
                If jobComplete Then
                    segStatus = If(jobCancelled, "Cancelled", "Completed")
                Else
                    segStatus = If(_rng.Chance(0.5), "Open", "InProgress")
                End If
                InsertOneSegmentTx(segRepo, conn, tx, jobId, s, _rng.Pick(UatRandom.JobCategories), Nothing, _rng.Pick(_technicianIds), segStatus, opened)
            Next
        End If
    End Sub

    Private Shared Sub InsertOneSegmentTx(ByVal segRepo As JobSegmentRepository, ByVal conn As IDbConnection,
                                          ByVal tx As IDbTransaction, ByVal jobId As Long, ByVal n As Integer,
                                          ByVal category As String, ByVal complaint As String, ByVal techId As Long,
                                          ByVal segStatus As String, ByVal opened As Date)
        ' Completed and Cancelled segments get a DateCompleted equal to the opening instant. Only
        ' Cancelled segments get a CancelReason.
        Dim isCompleted As Boolean = (segStatus = "Completed" OrElse segStatus = "Cancelled")
        ' A blank category falls back to the title "General", while JobCategory itself is stored
        ' as given.
        segRepo.Insert(conn, tx, New JobSegment() With {.JobCardId = jobId, .SegmentNumber = n,
            .Title = If(String.IsNullOrWhiteSpace(category), "General", category), .JobCategory = category,
            .Description = complaint, .AssignedTechnicianId = techId, .SegmentStatus = segStatus,
            .DateOpened = opened.ToString("o"), .DateCompleted = If(isCompleted, opened.ToString("o"), Nothing),
            .CancelReason = If(segStatus = "Cancelled", "Seeded cancellation", Nothing)})
    End Sub

    ''' <summary>The COHERENT segment state a seeded job's lifecycle state admits:
    ''' a Cancelled job holds a Cancelled segment, a Closed/Delivered job holds a
    ''' Completed one, an Opened job an Open one, and any other live job an InProgress one.</summary>
    Private Shared Function CoherentSegStatus(ByVal jobStatus As String) As String
        ' Comparisons ignore case. For example, "closed" maps to Completed, and "AwaitingParts"
        ' falls through to InProgress.
        If String.Equals(jobStatus, "Cancelled", StringComparison.OrdinalIgnoreCase) Then Return "Cancelled"
        If String.Equals(jobStatus, "Closed", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(jobStatus, "Delivered", StringComparison.OrdinalIgnoreCase) Then Return "Completed"
        If String.Equals(jobStatus, "Opened", StringComparison.OrdinalIgnoreCase) Then Return "Open"
        Return "InProgress" ' every live interim status ("WorkInProgress" included)
    End Function

    ''' <summary>Return one unit from the job's first issued part line through the live
    ''' inventory service: a defective return is not restocked, an unused one is.
    ''' Nothing to return on a job with no part issue.</summary>
    Private Sub ReturnSomeParts(ByVal inventory As InventoryService, ByVal jobId As Long)
        ' The query finds every issue line booked to the job. Only the first row returned is used.
        Dim dt As DataTable = _db.ExecuteQuery(
            "SELECT l.StockIssueLineId, l.Quantity FROM tblStockIssueLines l " &
            "JOIN tblStockIssues i ON i.StockIssueId = l.StockIssueId WHERE i.JobCardId = @a", jobId)
        ' A job with no issued part line returns immediately, and no return is counted.
        If dt.Rows.Count = 0 Then Return
        Dim lineId As Long = Convert.ToInt64(dt.Rows(0)("StockIssueLineId"))
        Dim lineQty As Decimal = Convert.ToDecimal(dt.Rows(0)("Quantity"))
        ' About one return in ten is defective, and a defective return sets RestockToInventory to
        ' False.
        Dim defective As Boolean = _rng.Chance(0.1)
        ' One unit is returned against the chosen issue line through InventoryService.ReturnPart.
        inventory.ReturnPart(New PartReturn() With {
            .StockIssueLineId = lineId, .JobCardId = jobId, .Quantity = 1D,
            .ReturnType = If(defective, "Defective", "Unused"),
            .ReturnReason = If(defective, "Faulty part", "Not needed"),
            .RestockToInventory = Not defective, .ReturnedByUserId = _actorUserId, .ReturnedByActorName = ActorName}, _actorUserId, ActorName)
        ' PartReturns counts every return, and DefectiveReturns counts the defective ones among
        ' them.
        _out.PartReturns += 1
        If defective Then _out.DefectiveReturns += 1
    End Sub

    ''' <summary>
    ''' The estimate lines are one labour line of 6000–60000 and one part line of 4000–45000, each
    ''' with quantity 1.
    ''' </summary>
    Private Function LabourAndPartLines() As List(Of EstimateLine)
        Return New List(Of EstimateLine) From {
            New EstimateLine() With {.LineType = "Labour", .Description = "Labour", .Quantity = 1D, .UnitPrice = _rng.NextRoundMoney(6000D, 60000D, 500D)},
            New EstimateLine() With {.LineType = "Part", .Description = _rng.Pick(UatRandom.PartNames), .Quantity = 1D, .UnitPrice = _rng.NextRoundMoney(4000D, 45000D, 500D)}}
    End Function

    ''' <summary>
    ''' The invoice lines use the same labour and part price ranges as the estimate lines, for
    ''' invoices created directly from a job.
    ''' </summary>
    Private Function LabourAndPartInvoiceLines() As List(Of InvoiceLine)
        Return New List(Of InvoiceLine) From {
            New InvoiceLine() With {.LineType = "Labour", .Description = "Labour", .Quantity = 1D, .UnitPrice = _rng.NextRoundMoney(6000D, 60000D, 500D)},
            New InvoiceLine() With {.LineType = "Part", .Description = _rng.Pick(UatRandom.PartNames), .Quantity = 1D, .UnitPrice = _rng.NextRoundMoney(4000D, 45000D, 500D)}}
    End Function

    ''' <summary>
    ''' BasicInvoice sets only the job and customer. The other invoice fields are left unset here.
    ''' </summary>
    Private Function BasicInvoice(ByVal jobId As Long, ByVal customerId As Long) As Invoice
        Return New Invoice() With {.JobCardId = jobId, .CustomerId = customerId}
    End Function

    ''' <summary>
    ''' The total is read back from the stored invoice, so payments match whatever total the live
    ''' service computed.
    ''' </summary>
    Private Function InvoiceTotal(ByVal invoiceId As Long) As Decimal
        Return Convert.ToDecimal(_db.ExecuteScalar("SELECT TotalAmount FROM tblInvoices WHERE InvoiceId = @a", invoiceId))
    End Function

    Private Sub PayInFull(ByVal payments As PaymentService, ByVal invoiceId As Long)
        Dim amount As Decimal = InvoiceTotal(invoiceId)
        ' The customer is taken from the invoice row rather than passed in, so the payment always
        ' names the invoice's customer.
        Dim cust As Long = Convert.ToInt64(_db.ExecuteScalar("SELECT CustomerId FROM tblInvoices WHERE InvoiceId = @a", invoiceId))
        payments.TakePayment(New Payment() With {.InvoiceId = invoiceId, .CustomerId = cust,
                             .Amount = amount, .PaymentMethod = _rng.Pick(New List(Of String)(New String() {"Cash", "BankTransfer", "POS"}))},
                             _actorUserId, ActorName)
    End Sub

    ''' <summary>
    ''' A partial payment is half of the stored total, rounded to 2 places. For example, a total of
    ''' 15001 is paid as 7500.50.
    ''' </summary>
    Private Sub PayPartial(ByVal payments As PaymentService, ByVal invoiceId As Long)
        Dim total As Decimal = InvoiceTotal(invoiceId)
        Dim cust As Long = Convert.ToInt64(_db.ExecuteScalar("SELECT CustomerId FROM tblInvoices WHERE InvoiceId = @a", invoiceId))
        payments.TakePayment(New Payment() With {.InvoiceId = invoiceId, .CustomerId = cust,
                             .Amount = Math.Round(total * 0.5D, 2), .PaymentMethod = "Cash"}, _actorUserId, ActorName)
    End Sub

    ''' <summary>
    ''' The method makes up to 12 attempts with plain generated plates. Uniqueness is judged on
    ''' VehicleService.NormalisePlate of each candidate, while the plate is returned as generated.
    ''' </summary>
    Private Function UniquePlate() As String
        For attempt As Integer = 1 To 12
            Dim p As String = _rng.Plate()
            If _usedPlates.Add(VehicleService.NormalisePlate(p)) Then Return p
        Next
        ' After 12 collisions, a numeric suffix is added, starting from the current size of the
        ' used set and counting up until a normalised plate is new.
        Dim i As Integer = _usedPlates.Count
        Do
            Dim p As String = _rng.Plate() & "-" & i.ToString()
            If _usedPlates.Add(VehicleService.NormalisePlate(p)) Then Return p
            i += 1
        Loop
    End Function

    ''' <summary>Walk an open job through the forward chain to Closed, writing off any
    ''' residual WIP at close.</summary>
    Private Sub WalkToClosed(ByVal jobs As JobCardService, ByVal jobId As Long)
        ' Closing goes through WalkTo, so any refused close is retried with a residual-WIP
        ' write-off.
        WalkTo(jobs, jobId, "Closed")
    End Sub

    ''' <summary>Walk the job forward to <paramref name="target"/> via the live write
    ''' service (at most 20 steps). The cancel branch is never taken on the forward leg;
    ''' a closing step that is refused is retried with an explicit residual-WIP
    ''' write-off, exactly as a real closure does.</summary>
    Private Sub WalkTo(ByVal jobs As JobCardService, ByVal jobId As Long, ByVal target As String)
        ' The status is re-read on each iteration, and the walk stops at the target, when no
        ' forward transition exists, or after 20 steps.
        For guard As Integer = 0 To 19
            Dim cur As String = Convert.ToString(_db.ExecuteScalar("SELECT CurrentStatus FROM tblJobCards WHERE JobCardId = @a", jobId))
            If String.Equals(cur, target, StringComparison.OrdinalIgnoreCase) Then Exit For
            ' NextTowardTarget ignores the target and returns the first non-cancel transition. The
            ' walk reaches the target only if it lies on that first-choice path.
            Dim nextStatus As String = NextTowardTarget(cur, target)
            If nextStatus Is Nothing Then Exit For
            ' Only Closed and Cancelled steps get the write-off retry. An exception on any other
            ' step propagates to the scenario's catch.
            Dim terminal As Boolean = String.Equals(nextStatus, "Closed", StringComparison.Ordinal) OrElse
                                      String.Equals(nextStatus, "Cancelled", StringComparison.Ordinal)
            Try
                jobs.ChangeStatus(jobId, nextStatus, _actorUserId, ActorName, Nothing, Nothing)
            Catch ex As InvalidOperationException When terminal
                ' residual WIP blocks the closure: zero it via the WriteOff close
                jobs.ChangeStatus(jobId, nextStatus, _actorUserId, ActorName, Nothing,
                                  "Residual WIP written off at close (UAT)")
                _out.WriteOffs += 1
            End Try
        Next
    End Sub

    ''' <summary>The first non-cancel status allowed from <paramref name="current"/> -
    ''' the cancel branch is never taken on the forward leg.</summary>
    Private Shared Function NextTowardTarget(ByVal current As String, ByVal target As String) As String
        ' Transitions are tried in the order AllowedTransitions returns them, skipping Cancelled
        ' in any case.
        For Each nx As String In JobCardService.AllowedTransitions(current)
            If Not String.Equals(nx, "Cancelled", StringComparison.OrdinalIgnoreCase) Then Return nx
        Next
        Return Nothing ' terminal | none
    End Function

    Private Sub CloseWithWriteOff(ByVal jobs As JobCardService, ByVal jobId As Long)
        ' CloseWithWriteOff walks to ReadyForDelivery and then steps explicitly to Delivered and
        ' Closed. The closing step always carries a write-off reason.
        WalkTo(jobs, jobId, "ReadyForDelivery")
        jobs.ChangeStatus(jobId, "Delivered", _actorUserId, ActorName, Nothing, Nothing)
        jobs.ChangeStatus(jobId, "Closed", _actorUserId, ActorName, Nothing, "Residual WIP written off at close")
    End Sub

    ' =========================================================================
    '  Weighted mix + shape helpers
    ' =========================================================================

    Private Function PickStatus() As String
        ' The weights total 100. Closed takes 60 and Delivered 8. WorkInProgress and AwaitingParts
        ' share 15. AwaitingApproval takes 7 and Cancelled 5, and the last 5 is spread over the
        ' remaining interim statuses.
        Select Case _rng.WeightedIndex(New List(Of Integer)(New Integer() {60, 8, 15, 7, 5, 5}))
            Case 0 : Return "Closed"
            Case 1 : Return "Delivered"
            Case 2 : Return If(_rng.Chance(0.5), "WorkInProgress", "AwaitingParts")
            Case 3 : Return "AwaitingApproval"
            Case 4 : Return "Cancelled"
            Case Else : Return _rng.Pick(New List(Of String)(New String() {"Opened", "AwaitingInspection", "InspectionInProgress", "QualityCheck", "ReadyForDelivery"}))
        End Select
    End Function

    Private Function PickInvoiceStatus() As String
        ' The invoice mix weights are 65 Paid, 20 PartPaid, 12 Unpaid and 3 Void, out of 100.
        Select Case _rng.WeightedIndex(New List(Of Integer)(New Integer() {65, 20, 12, 3}))
            Case 0 : Return "Paid"
            Case 1 : Return "PartPaid"
            Case 2 : Return "Unpaid"
            Case Else : Return "Void"
        End Select
    End Function

    ''' <summary>
    ''' Only these three statuses get an invoice. Comparison is exact and case-sensitive, which
    ''' matches the literals PickStatus returns.
    ''' </summary>
    Private Shared Function IsInvoiceable(ByVal status As String) As Boolean
        Return status = "Closed" OrElse
               status = "Delivered" OrElse
               status = "ReadyForDelivery"
    End Function

    ''' <summary>
    ''' The complaint is picked from a fixed list. The same text becomes the job's CustomerComplaint
    ''' and segment 1's description.
    ''' </summary>
    Private Function ComplaintFor() As String
        Return _rng.Pick(New List(Of String)(New String() {"Brake noise", "AC not cooling", "Engine warning light",
            "Won't start", "Overheating", "Vibration at speed", "Oil leak", "Routine service",
            "Suspension knock", "Battery drains"}))
    End Function

    Private Function PickPaymentMethod() As String
        ' The payment method mix is 45 Cash, 35 BankTransfer, 15 POS and 5 Cheque. Only the
        ' raw-SQL payments use it.
        Select Case _rng.WeightedIndex(New List(Of Integer)(New Integer() {45, 35, 15, 5}))
            Case 0 : Return "Cash"
            Case 1 : Return "BankTransfer"
            Case 2 : Return "POS"
            Case Else : Return "Cheque"
        End Select
    End Function

    Private Function LedgerRow(ByVal jobId As Long, ByVal movement As String, ByVal amount As Decimal,
                               ByVal source As String, ByVal sourceId As Long?, ByVal reason As String,
                               ByVal at As Date) As JobCostLedgerEntry
        ' SourceId is nullable, so manual write-offs pass Nothing. MovementAt and CreatedAt share
        ' the seeded instant, keeping ledger history back-dated.
        Return New JobCostLedgerEntry() With {
            .JobCardId = jobId, .MovementType = movement, .Amount = amount,
            .SourceType = source, .SourceId = sourceId, .Reason = reason,
            .MovementAt = at.ToString("o"), .UserId = _actorUserId,
            .ActorName = ActorName, .CreatedAt = at.ToString("o")}
    End Function

    ' ----- raw-SQL batch-tx inserts (history columns set explicitly to the seeded,
    ' back-dated instant) -----

    Private Function InsertCustomerTx(ByVal conn As IDbConnection, ByVal tx As IDbTransaction,
                                      ByVal c As Customer) As Long
        ' LastInsertIdSql is appended to the INSERT, so ExecuteScalar returns the new row's id.
        Using cmd As IDbCommand = _db.CreateCommand(conn,
            "INSERT INTO tblCustomers (CustomerCode, FullName, PhoneNumber, WhatsAppNumber, EmailAddress, " &
            "Address, CustomerType, Notes, IsActive, CreatedAt) VALUES " &
            "(@a, @b, @c, @d, @e, @f, @g, @h, @i, @j)" & _db.LastInsertIdSql)
            cmd.Transaction = tx
            _db.AddParam(cmd, "@a", c.CustomerCode) : _db.AddParam(cmd, "@b", c.FullName)
            ' Null optional strings are written as DBNull through If(value, DBNull). IsActive is
            ' stored as 1 or 0.
            _db.AddParam(cmd, "@c", c.PhoneNumber) : _db.AddParam(cmd, "@d", If(c.WhatsAppNumber, CObj(DBNull.Value)))
            _db.AddParam(cmd, "@e", If(c.EmailAddress, CObj(DBNull.Value))) : _db.AddParam(cmd, "@f", If(c.Address, CObj(DBNull.Value)))
            _db.AddParam(cmd, "@g", c.CustomerType) : _db.AddParam(cmd, "@h", If(c.Notes, CObj(DBNull.Value)))
            _db.AddParam(cmd, "@i", If(c.IsActive, 1, 0)) : _db.AddParam(cmd, "@j", c.CreatedAt)
            Return Convert.ToInt64(cmd.ExecuteScalar())
        End Using
    End Function

    Private Function InsertVehicleTx(ByVal conn As IDbConnection, ByVal tx As IDbTransaction,
                                     ByVal v As Vehicle) As Long
        ' The same insert-then-return-id pattern is used as for customers. VIN, engine number and
        ' notes stay null for seeded vehicles.
        Using cmd As IDbCommand = _db.CreateCommand(conn,
            "INSERT INTO tblVehicles (CustomerId, PlateNumber, Make, Model, YearOfMake, Colour, VIN, " &
            "EngineNumber, FuelType, TransmissionType, Notes, IsActive, CreatedAt) VALUES " &
            "(@a, @b, @c, @d, @e, @f, @g, @h, @i, @j, @k, @l, @m)" & _db.LastInsertIdSql)
            cmd.Transaction = tx
            _db.AddParam(cmd, "@a", v.CustomerId) : _db.AddParam(cmd, "@b", v.PlateNumber)
            _db.AddParam(cmd, "@c", v.Make) : _db.AddParam(cmd, "@d", v.Model)
            _db.AddParam(cmd, "@e", If(v.YearOfMake, CObj(DBNull.Value))) : _db.AddParam(cmd, "@f", If(v.Colour, CObj(DBNull.Value)))
            _db.AddParam(cmd, "@g", If(v.VIN, CObj(DBNull.Value))) : _db.AddParam(cmd, "@h", If(v.EngineNumber, CObj(DBNull.Value)))
            _db.AddParam(cmd, "@i", If(v.FuelType, CObj(DBNull.Value))) : _db.AddParam(cmd, "@j", If(v.TransmissionType, CObj(DBNull.Value)))
            _db.AddParam(cmd, "@k", If(v.Notes, CObj(DBNull.Value))) : _db.AddParam(cmd, "@l", If(v.IsActive, 1, 0))
            _db.AddParam(cmd, "@m", v.CreatedAt)
            Return Convert.ToInt64(cmd.ExecuteScalar())
        End Using
    End Function

    Private Function InsertJobCardTx(ByVal conn As IDbConnection, ByVal tx As IDbTransaction,
                                     ByVal j As JobCard) As Long
        Using cmd As IDbCommand = _db.CreateCommand(conn,
            "INSERT INTO tblJobCards (JobCardNumber, CustomerId, VehicleId, DateOpened, ExpectedCompletionDate, " &
            "DateClosed, CurrentStatus, OdometerReading, FuelLevel, CustomerComplaint, DiagnosisSummary, " &
            "AssignedTechnicianId, JobCategory, Priority, CreatedAt) VALUES " &
            "(@a, @b, @c, @d, @e, @f, @g, @h, @i, @j, @k, @l, @m, @n, @o)" & _db.LastInsertIdSql)
            cmd.Transaction = tx
            _db.AddParam(cmd, "@a", j.JobCardNumber) : _db.AddParam(cmd, "@b", j.CustomerId)
            _db.AddParam(cmd, "@c", j.VehicleId) : _db.AddParam(cmd, "@d", j.DateOpened)
            _db.AddParam(cmd, "@e", If(j.ExpectedCompletionDate, CObj(DBNull.Value))) : _db.AddParam(cmd, "@f", If(j.DateClosed, CObj(DBNull.Value)))
            _db.AddParam(cmd, "@g", j.CurrentStatus)
            ' Nullable numerics use HasValue checks rather than the If-coalesce used for strings.
            ' A missing value becomes DBNull.
            _db.AddParam(cmd, "@h", If(j.OdometerReading.HasValue, CObj(j.OdometerReading.Value), DBNull.Value))
            _db.AddParam(cmd, "@i", If(j.FuelLevel, CObj(DBNull.Value))) : _db.AddParam(cmd, "@j", j.CustomerComplaint)
            _db.AddParam(cmd, "@k", If(j.DiagnosisSummary, CObj(DBNull.Value)))
            _db.AddParam(cmd, "@l", If(j.AssignedTechnicianId.HasValue, CObj(j.AssignedTechnicianId.Value), DBNull.Value))
            _db.AddParam(cmd, "@m", If(j.JobCategory, CObj(DBNull.Value))) : _db.AddParam(cmd, "@n", j.Priority)
            _db.AddParam(cmd, "@o", j.CreatedAt)
            ' The returned JobCardId links the status history, segments, expenses, issues,
            ' invoices and ledger rows.
            Return Convert.ToInt64(cmd.ExecuteScalar())
        End Using
    End Function

    Private Sub InsertStatusHistoryTx(ByVal conn As IDbConnection, ByVal tx As IDbTransaction,
                                      ByVal h As JobStatusHistory)
        ' A history row returns no id, so ExecuteNonQuery is used and nothing is appended to the
        ' SQL.
        Using cmd As IDbCommand = _db.CreateCommand(conn,
            "INSERT INTO tblJobStatusHistory (JobCardId, FromStatus, ToStatus, ChangedAt, ChangedByUserId, " &
            "ActorName, Note, CreatedAt) VALUES (@a, @b, @c, @d, @e, @f, @g, @h)")
            cmd.Transaction = tx
            _db.AddParam(cmd, "@a", h.JobCardId) : _db.AddParam(cmd, "@b", If(h.FromStatus, CObj(DBNull.Value)))
            _db.AddParam(cmd, "@c", h.ToStatus) : _db.AddParam(cmd, "@d", h.ChangedAt)
            _db.AddParam(cmd, "@e", If(h.ChangedByUserId.HasValue, CObj(h.ChangedByUserId.Value), DBNull.Value))
            _db.AddParam(cmd, "@f", h.ActorName) : _db.AddParam(cmd, "@g", If(h.Note, CObj(DBNull.Value)))
            _db.AddParam(cmd, "@h", h.CreatedAt)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Function InsertExpenseTx(ByVal conn As IDbConnection, ByVal tx As IDbTransaction,
                                     ByVal jobId As Long, ByVal amount As Decimal, ByVal category As String,
                                     ByVal at As Date) As Long
        ' The expense number is drawn inside the caller's transaction. The category doubles as the
        ' description, and every expense is written as a cash payment to the actor.
        Dim e As New Expense() With {
            .ExpenseNumber = _seq.NextCode(conn, tx, "Expense"), .ExpenseDate = at.ToString("o"),
            .Category = category, .Description = category, .Amount = amount,
            .PaymentMethod = "Cash", .PaidToName = ActorName, .JobCardId = jobId,
            .PaidByUserId = _actorUserId, .PaidByActorName = ActorName, .IsVoided = False, .CreatedAt = at.ToString("o")}
        Return _expRepo.InsertExpense(conn, tx, e)
    End Function

    Private Function InsertPaymentTx(ByVal conn As IDbConnection, ByVal tx As IDbTransaction,
                                     ByVal invoiceId As Long, ByVal customerId As Long,
                                     ByVal amount As Decimal, ByVal at As Date) As Long
        ' The method is drawn per payment, including voided ones, and each draw is counted in
        ' PaymentMethodCounts.
        Dim method As String = PickPaymentMethod()
        _out.Bump(_out.PaymentMethodCounts, method)
        Dim p As New Payment() With {
            .ReceiptNumber = _seq.NextCode(conn, tx, "Receipt"), .InvoiceId = invoiceId,
            .CustomerId = customerId, .PaymentDate = at.ToString("o"), .PaymentMethod = method,
            .Amount = amount, .ReceivedByUserId = _actorUserId, .ReceivedByActorName = ActorName,
            .IsVoided = False, .CreatedAt = at.ToString("o")}
        Return _payRepo.InsertPayment(conn, tx, p)
    End Function

    ''' <summary>Realistic status history chain for a seeded target status: Opened, then
    ''' advance at random intervals along the forward chain to the target (a direct Cancel
    ''' step for cancelled jobs), with explicit timestamps from DateOpened onwards.</summary>
    Private Sub WriteStatusChain(ByVal conn As IDbConnection, ByVal tx As IDbTransaction,
                                 ByVal jobId As Long, ByVal target As String, ByVal opened As Date)
        ' Every chain starts with an "Opened" row that has a null FromStatus, stamped at the job's
        ' opening instant.
        Dim at As Date = opened
        InsertStatusHistoryTx(conn, tx, New JobStatusHistory() With {
            .JobCardId = jobId, .FromStatus = Nothing, .ToStatus = "Opened",
            .ChangedAt = at.ToString("o"), .ChangedByUserId = _actorUserId,
            .ActorName = ActorName, .Note = "Job opened", .CreatedAt = at.ToString("o")})
        If String.Equals(target, "Opened", StringComparison.Ordinal) Then Return
        ' Cancelled jobs get one direct Opened-to-Cancelled row, never any intermediate steps.
        If String.Equals(target, "Cancelled", StringComparison.Ordinal) Then
            at = _rng.AdvanceHours(at, 1.0, 48.0)
            InsertStatusHistoryTx(conn, tx, New JobStatusHistory() With {
                .JobCardId = jobId, .FromStatus = "Opened", .ToStatus = "Cancelled",
                .ChangedAt = at.ToString("o"), .ChangedByUserId = _actorUserId,
                .ActorName = ActorName, .Note = "Cancelled", .CreatedAt = at.ToString("o")})
            Return
        End If
        Dim prev As String = "Opened"
        ' The walk starts at index 1, past the opening entry, and writes one row per step with
        ' increasing timestamps. It stops at the first entry equal to target under an ordinal
        ' comparison. If no entry matches, it runs to the end of the chain.
        For idx As Integer = 1 To JobCardService.Chain.Length - 1
            Dim s As String = JobCardService.Chain(idx)
            at = _rng.AdvanceHours(at, 1.0, 36.0)
            InsertStatusHistoryTx(conn, tx, New JobStatusHistory() With {
                .JobCardId = jobId, .FromStatus = prev, .ToStatus = s,
                .ChangedAt = at.ToString("o"), .ChangedByUserId = _actorUserId,
                .ActorName = ActorName, .Note = Nothing, .CreatedAt = at.ToString("o")})
            prev = s
            If String.Equals(s, target, StringComparison.Ordinal) Then Exit For
        Next
    End Sub

    ' =========================================================================
    '  Counting helper
    ' =========================================================================

    Private Function CountOf(ByVal table As String) As Long
        ' The table name is joined straight into the SQL text. A null or DBNull result counts as
        ' zero rows.
        Dim v As Object = _db.ExecuteScalar("SELECT COUNT(*) FROM " & table)
        If v Is Nothing OrElse Convert.IsDBNull(v) Then Return 0L
        Return Convert.ToInt64(v)
    End Function

End Class
