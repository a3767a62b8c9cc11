''' <summary>
''' WorkshopLedger Pro -- Migration 001: Initial Schema (33 tables).
'''
''' Creates the complete v1.0 schema via the IDbProvider abstraction so it runs
''' identically on SQL Server and SQLite. Conventions (per the codebase):
'''   - Every table: an IDENTITY/AUTOINCREMENT primary key + CreatedAt/UpdatedAt.
'''   - Rows are never hard-deleted -- lifecycle flags (IsActive / IsVoided) used.
'''   - Money = DECIMAL, on-hand quantities = DECIMAL(18,4).
'''   - DateTimes are stored as ISO-8601 NVARCHAR(40) for provider parity.
'''   - Short text NVARCHAR(len); long text NVARCHAR(MAX).
'''
''' Table creation order respects foreign-key dependencies (parents first), so
''' FKs can be declared in-table without a second ALTER pass.
'''
''' Every statement is additive (CREATE TABLE / CREATE INDEX and seed INSERTs
''' only -- no DROP or ALTER).
''' </summary>
Public Class Migration001_InitialSchema
    Implements IMigration

    ''' <summary>
    ''' Always 1; this is the version number the migration reports through IMigration.
    ''' </summary>
    Public ReadOnly Property Version As Integer Implements IMigration.Version
        Get
            Return 1
        End Get
    End Property

    ''' <summary>
    ''' Free text reported through IMigration alongside the version; nothing in this class reads it
    ''' back.
    ''' </summary>
    Public ReadOnly Property Description As String Implements IMigration.Description
        Get
            Return "Initial WorkshopLedger Pro v1.0 schema (34 tables) + seeds"
        End Get
    End Property

    ''' <summary>
    ''' Builds the whole schema on one provider in a fixed order: tables parents-first, then
    ''' indexes, then seed rows. Every statement is a plain CREATE or INSERT with no existence
    ''' check, so it expects a database where none of these tables, indexes or seed keys exist yet.
    ''' A second run would hit existing objects or the unique seed keys. The steps run in sequence
    ''' with no error handling here, so any rollback after a failed statement is up to the caller.
    ''' </summary>
    Public Sub Apply(provider As IDbProvider) Implements IMigration.Apply
        ' Fetched once and passed to every table builder. It is concatenated straight after each
        ' key column name, so it must carry the full column definition the provider uses for an
        ' auto-numbered primary key, not just a type name.
        Dim pk As String = provider.IdentityPkType

        ' ---- Layer 1: Configuration & System ----
        CreateConfiguration(provider, pk)
        ' ---- Security & Users ----
        CreateSecurity(provider, pk)
        ' ---- Customers, Vehicles, Suppliers ----
        CreateParties(provider, pk)
        ' ---- Items, Technicians, Service Catalogue ----
        CreateInventory(provider, pk)
        ' ---- Job Cards, status history, photos, notes ----
        CreateJobs(provider, pk)
        ' ---- Estimates ----
        CreateEstimates(provider, pk)
        ' ---- Stock movements: receipts, issues, adjustments, returns ----
        CreateStock(provider, pk)
        ' ---- Invoices, line items, payments ----
        CreateBilling(provider, pk)
        ' ---- Expenses, rework ----
        CreateExpenses(provider, pk)
        ' ---- Messaging: templates, log, reminders ----
        CreateMessaging(provider, pk)

        ' ---- Indexes for hot lookups ----
        CreateIndexes(provider)

        ' ---- Seed data ----
        SeedSequences(provider)
        ' All seeding comes after every table exists. The seeds do not depend on each other's
        ' rows, only on their tables.
        SeedRoles(provider)
        ' TemplateKey is unique in tblMessageTemplates, so the eight seeded keys must not already
        ' be present.
        SeedMessageTemplates(provider)
        ' Runs last, after tblMenuPermissions and the seeded roles are in place, and receives the
        ' same provider as every other step.
        PermissionSeeder.SeedInto(provider)
    End Sub

#Region "Layer fragments"

    ''' <summary>
    ''' Creates the workshop profile, settings and numbering tables. None of them declares a foreign
    ''' key, so they can be created before anything else.
    ''' </summary>
    Private Shared Sub CreateConfiguration(p As IDbProvider, pk As String)
        ' The VAT flag and rate are both NOT NULL with defaults, so an insert that names neither
        ' still gets VatEnabled 0 and VatRate 7.5. The rate uses DECIMAL(18,4) like the money
        ' columns.
        p.ExecuteNonQuery(
            "CREATE TABLE tblWorkshopProfile (" &
            " WorkshopId " & pk & "," &
            " WorkshopName NVARCHAR(200) NOT NULL," &
            " Address " & p.TextMaxType & " NULL," &
            " Phone1 NVARCHAR(30) NULL," &
            " Phone2 NVARCHAR(30) NULL," &
            " WhatsAppNumber NVARCHAR(30) NULL," &
            " Email NVARCHAR(200) NULL," &
            " RcNumber NVARCHAR(40) NULL," &
            " TinNumber NVARCHAR(40) NULL," &
            " LogoPath NVARCHAR(400) NULL," &
            " VatEnabled BIT NOT NULL DEFAULT 0," &
            " VatRate DECIMAL(18,4) NOT NULL DEFAULT 7.5," &
            " CreatedAt NVARCHAR(40) NOT NULL," &
            " UpdatedAt NVARCHAR(40) NULL)")

        ' Key/value store. The UNIQUE constraint on SettingKey allows at most one row per key, so
        ' writers must update an existing key rather than insert a second row for it.
        p.ExecuteNonQuery(
            "CREATE TABLE tblSettings (" &
            " SettingId " & pk & "," &
            " SettingKey NVARCHAR(80) NOT NULL," &
            " SettingValue " & p.TextMaxType & " NULL," &
            " CreatedAt NVARCHAR(40) NOT NULL," &
            " UpdatedAt NVARCHAR(40) NULL," &
            " CONSTRAINT uq_settings_key UNIQUE (SettingKey))")

        ' One row per document series. SequenceName is unique, so each series has a single
        ' counter. NextNumber is BIGINT and starts at 1, and PadWidth is stored beside it for each
        ' series.
        p.ExecuteNonQuery(
            "CREATE TABLE tblNumberSequences (" &
            " SequenceId " & pk & "," &
            " SequenceName NVARCHAR(40) NOT NULL," &
            " Prefix NVARCHAR(20) NOT NULL," &
            " NextNumber BIGINT NOT NULL DEFAULT 1," &
            " PadWidth INT NOT NULL DEFAULT 6," &
            " CreatedAt NVARCHAR(40) NOT NULL," &
            " UpdatedAt NVARCHAR(40) NULL," &
            " CONSTRAINT uq_sequences_name UNIQUE (SequenceName))")
    End Sub

    ''' <summary>
    ''' Creates roles, users, menu permissions and the audit log. Users and permissions refer to
    ''' roles by the RoleName text only, and no table in this group declares a foreign key.
    ''' </summary>
    Private Shared Sub CreateSecurity(p As IDbProvider, pk As String)
        ' IsSystem is set to 1 on every row that SeedRoles inserts. Rows are retired through
        ' IsActive instead of being deleted.
        p.ExecuteNonQuery(
            "CREATE TABLE tblRoles (" &
            " RoleId " & pk & "," &
            " RoleName NVARCHAR(40) NOT NULL," &
            " Description NVARCHAR(400) NULL," &
            " IsSystem BIT NOT NULL DEFAULT 0," &
            " IsActive BIT NOT NULL DEFAULT 1," &
            " CreatedAt NVARCHAR(40) NOT NULL," &
            " UpdatedAt NVARCHAR(40) NULL," &
            " CONSTRAINT uq_roles_name UNIQUE (RoleName))")

        ' Salt, iteration count and hash sit together on each user row, so each row carries what
        ' is needed to recompute its own hash. HashIterations defaults to 100000 when an insert
        ' leaves it out. RoleName is free text matched to tblRoles by value. FailedLoginCount and
        ' LockedUntil hold lockout state as a count and an ISO timestamp.
        p.ExecuteNonQuery(
            "CREATE TABLE tblUsers (" &
            " UserId " & pk & "," &
            " Username NVARCHAR(60) NOT NULL," &
            " PasswordHash NVARCHAR(400) NOT NULL," &
            " PasswordSalt NVARCHAR(200) NOT NULL," &
            " HashIterations INT NOT NULL DEFAULT 100000," &
            " FullName NVARCHAR(200) NOT NULL," &
            " RoleName NVARCHAR(40) NOT NULL," &
            " IsActive BIT NOT NULL DEFAULT 1," &
            " LastLoginAt NVARCHAR(40) NULL," &
            " FailedLoginCount INT NOT NULL DEFAULT 0," &
            " LockedUntil NVARCHAR(40) NULL," &
            " MustChangePassword BIT NOT NULL DEFAULT 0," &
            " CreatedAt NVARCHAR(40) NOT NULL," &
            " UpdatedAt NVARCHAR(40) NULL," &
            " CONSTRAINT uq_users_username UNIQUE (Username))")

        ' Holds one allow/deny flag per role and menu key. The composite UNIQUE (RoleName,
        ' MenuKey) blocks two rows for the same pair. IsAllowed defaults to 0, so a row inserted
        ' without a flag denies access.
        p.ExecuteNonQuery(
            "CREATE TABLE tblMenuPermissions (" &
            " PermissionId " & pk & "," &
            " RoleName NVARCHAR(40) NOT NULL," &
            " MenuKey NVARCHAR(80) NOT NULL," &
            " IsAllowed BIT NOT NULL DEFAULT 0," &
            " CreatedAt NVARCHAR(40) NOT NULL," &
            " UpdatedAt NVARCHAR(40) NULL," &
            " CONSTRAINT uq_perm_role_key UNIQUE (RoleName, MenuKey))")

        ' UserId has no foreign key and ActorName is kept as text, so an audit row still names who
        ' acted even when the user id is null. Old and new values use the long-text type. EventAt
        ' and EventType get indexes later in CreateIndexes.
        p.ExecuteNonQuery(
            "CREATE TABLE tblAuditLog (" &
            " AuditLogId " & pk & "," &
            " EventAt NVARCHAR(40) NOT NULL," &
            " UserId BIGINT NULL," &
            " ActorName NVARCHAR(200) NULL," &
            " EventType NVARCHAR(60) NOT NULL," &
            " EntityName NVARCHAR(60) NULL," &
            " EntityId BIGINT NULL," &
            " Summary NVARCHAR(400) NULL," &
            " OldValue " & p.TextMaxType & " NULL," &
            " NewValue " & p.TextMaxType & " NULL," &
            " WorkstationName NVARCHAR(100) NULL," &
            " CreatedAt NVARCHAR(40) NOT NULL," &
            " UpdatedAt NVARCHAR(40) NULL)")
    End Sub

    ''' <summary>
    ''' Customers must come before vehicles because tblVehicles declares a foreign key to
    ''' tblCustomers. Suppliers are created here so that the inventory items built in the next step
    ''' can reference them.
    ''' </summary>
    Private Shared Sub CreateParties(p As IDbProvider, pk As String)
        ' Only FullName, PhoneNumber and CustomerType are required. CustomerCode is nullable but
        ' unique, so a customer row can be inserted before any code is assigned to it.
        p.ExecuteNonQuery(
            "CREATE TABLE tblCustomers (" &
            " CustomerId " & pk & "," &
            " CustomerCode NVARCHAR(20) NULL," &
            " FullName NVARCHAR(200) NOT NULL," &
            " PhoneNumber NVARCHAR(30) NOT NULL," &
            " WhatsAppNumber NVARCHAR(30) NULL," &
            " EmailAddress NVARCHAR(200) NULL," &
            " Address " & p.TextMaxType & " NULL," &
            " CustomerType NVARCHAR(20) NOT NULL," &
            " Notes " & p.TextMaxType & " NULL," &
            " IsActive BIT NOT NULL DEFAULT 1," &
            " CreatedAt NVARCHAR(40) NOT NULL," &
            " UpdatedAt NVARCHAR(40) NULL," &
            " CONSTRAINT uq_customers_code UNIQUE (CustomerCode))")

        ' Every vehicle belongs to one customer through a required CustomerId. PlateNumber is
        ' required but not unique, so the same plate can appear on more than one row. Lookups by
        ' plate use ix_vehicles_plate.
        p.ExecuteNonQuery(
            "CREATE TABLE tblVehicles (" &
            " VehicleId " & pk & "," &
            " CustomerId BIGINT NOT NULL," &
            " PlateNumber NVARCHAR(20) NOT NULL," &
            " Make NVARCHAR(60) NULL," &
            " Model NVARCHAR(60) NULL," &
            " YearOfMake NVARCHAR(10) NULL," &
            " Colour NVARCHAR(40) NULL," &
            " VIN NVARCHAR(30) NULL," &
            " EngineNumber NVARCHAR(40) NULL," &
            " FuelType NVARCHAR(20) NULL," &
            " TransmissionType NVARCHAR(20) NULL," &
            " Notes " & p.TextMaxType & " NULL," &
            " IsActive BIT NOT NULL DEFAULT 1," &
            " CreatedAt NVARCHAR(40) NOT NULL," &
            " UpdatedAt NVARCHAR(40) NULL," &
            " CONSTRAINT fk_vehicles_customer FOREIGN KEY (CustomerId) REFERENCES tblCustomers(CustomerId))")

        ' Only SupplierName is required. SupplierCode follows the same nullable-but-unique pattern
        ' as customer codes.
        p.ExecuteNonQuery(
            "CREATE TABLE tblSuppliers (" &
            " SupplierId " & pk & "," &
            " SupplierCode NVARCHAR(20) NULL," &
            " SupplierName NVARCHAR(200) NOT NULL," &
            " ContactPerson NVARCHAR(200) NULL," &
            " PhoneNumber NVARCHAR(30) NULL," &
            " WhatsAppNumber NVARCHAR(30) NULL," &
            " EmailAddress NVARCHAR(200) NULL," &
            " Address " & p.TextMaxType & " NULL," &
            " Market NVARCHAR(40) NULL," &
            " Notes " & p.TextMaxType & " NULL," &
            " IsActive BIT NOT NULL DEFAULT 1," &
            " CreatedAt NVARCHAR(40) NOT NULL," &
            " UpdatedAt NVARCHAR(40) NULL," &
            " CONSTRAINT uq_suppliers_code UNIQUE (SupplierCode))")
    End Sub

    ''' <summary>
    ''' Must run after CreateParties and CreateSecurity, because items reference tblSuppliers and
    ''' technicians reference tblUsers. The service catalogue has no foreign keys.
    ''' </summary>
    Private Shared Sub CreateInventory(p As IDbProvider, pk As String)
        ' Quantities and money both use DECIMAL(18,4), which allows up to 14 digits before the
        ' point and 4 after, so fractional stock such as 0.25 of a unit can be stored.
        ' DefaultSupplierId is optional. PartCondition and UnitOfMeasure are required and have no
        ' defaults, so every insert must supply them.
        p.ExecuteNonQuery(
            "CREATE TABLE tblInventoryItems (" &
            " InventoryItemId " & pk & "," &
            " ItemCode NVARCHAR(30) NULL," &
            " ItemName NVARCHAR(200) NOT NULL," &
            " Category NVARCHAR(60) NULL," &
            " Brand NVARCHAR(60) NULL," &
            " PartCondition NVARCHAR(20) NOT NULL," &
            " PartSource NVARCHAR(40) NULL," &
            " VehicleCompatibility NVARCHAR(400) NULL," &
            " UnitOfMeasure NVARCHAR(20) NOT NULL," &
            " QuantityOnHand DECIMAL(18,4) NOT NULL DEFAULT 0," &
            " ReorderLevel DECIMAL(18,4) NOT NULL DEFAULT 0," &
            " AverageCost DECIMAL(18,4) NOT NULL DEFAULT 0," &
            " SellingPrice DECIMAL(18,4) NOT NULL DEFAULT 0," &
            " DefaultSupplierId BIGINT NULL," &
            " WarrantyDays INT NOT NULL DEFAULT 0," &
            " IsActive BIT NOT NULL DEFAULT 1," &
            " CreatedAt NVARCHAR(40) NOT NULL," &
            " UpdatedAt NVARCHAR(40) NULL," &
            " CONSTRAINT uq_items_code UNIQUE (ItemCode)," &
            " CONSTRAINT fk_items_supplier FOREIGN KEY (DefaultSupplierId) REFERENCES tblSuppliers(SupplierId))")

        ' LinkedUserId is nullable, so a technician may or may not be tied to a login account.
        ' CommissionRate is also nullable, unlike the money columns elsewhere, which default to 0.
        p.ExecuteNonQuery(
            "CREATE TABLE tblTechnicians (" &
            " TechnicianId " & pk & "," &
            " TechnicianCode NVARCHAR(20) NULL," &
            " FullName NVARCHAR(200) NOT NULL," &
            " PhoneNumber NVARCHAR(30) NULL," &
            " Specialisation NVARCHAR(200) NULL," &
            " LinkedUserId BIGINT NULL," &
            " CommissionRate DECIMAL(18,4) NULL," &
            " IsActive BIT NOT NULL DEFAULT 1," &
            " CreatedAt NVARCHAR(40) NOT NULL," &
            " UpdatedAt NVARCHAR(40) NULL," &
            " CONSTRAINT uq_technicians_code UNIQUE (TechnicianCode)," &
            " CONSTRAINT fk_technicians_user FOREIGN KEY (LinkedUserId) REFERENCES tblUsers(UserId))")

        ' StandardLabourPrice defaults to 0 and EstimatedHours may be null, so a service entry can
        ' exist before it is priced or timed.
        p.ExecuteNonQuery(
            "CREATE TABLE tblServiceCatalogue (" &
            " ServiceCatalogueId " & pk & "," &
            " ServiceCode NVARCHAR(30) NULL," &
            " ServiceName NVARCHAR(200) NOT NULL," &
            " Category NVARCHAR(40) NULL," &
            " StandardLabourPrice DECIMAL(18,4) NOT NULL DEFAULT 0," &
            " EstimatedHours DECIMAL(18,4) NULL," &
            " Description " & p.TextMaxType & " NULL," &
            " IsActive BIT NOT NULL DEFAULT 1," &
            " CreatedAt NVARCHAR(40) NOT NULL," &
            " UpdatedAt NVARCHAR(40) NULL," &
            " CONSTRAINT uq_service_code UNIQUE (ServiceCode))")
    End Sub

    ''' <summary>
    ''' Job cards are created first in this group because status history, photos and notes all
    ''' reference tblJobCards. Job cards in turn need the customers, vehicles, technicians and users
    ''' created in earlier steps.
    ''' </summary>
    Private Shared Sub CreateJobs(p As IDbProvider, pk As String)
        ' A job card stores CustomerId and VehicleId as two separate foreign keys. No constraint
        ' links them, so writers must keep the vehicle consistent with the customer.
        ' CustomerComplaint is required long text. CurrentStatus is free text and is indexed later
        ' for filtering by status.
        p.ExecuteNonQuery(
            "CREATE TABLE tblJobCards (" &
            " JobCardId " & pk & "," &
            " JobCardNumber NVARCHAR(20) NULL," &
            " CustomerId BIGINT NOT NULL," &
            " VehicleId BIGINT NOT NULL," &
            " DateOpened NVARCHAR(40) NOT NULL," &
            " ExpectedCompletionDate NVARCHAR(40) NULL," &
            " DateClosed NVARCHAR(40) NULL," &
            " CurrentStatus NVARCHAR(30) NOT NULL," &
            " OdometerReading BIGINT NULL," &
            " FuelLevel NVARCHAR(20) NULL," &
            " CustomerComplaint " & p.TextMaxType & " NOT NULL," &
            " DiagnosisSummary " & p.TextMaxType & " NULL," &
            " AssignedTechnicianId BIGINT NULL," &
            " JobCategory NVARCHAR(40) NULL," &
            " Priority NVARCHAR(10) NOT NULL," &
            " CreatedAt NVARCHAR(40) NOT NULL," &
            " UpdatedAt NVARCHAR(40) NULL," &
            " CONSTRAINT uq_jobcards_number UNIQUE (JobCardNumber)," &
            " CONSTRAINT fk_jobcards_customer FOREIGN KEY (CustomerId) REFERENCES tblCustomers(CustomerId)," &
            " CONSTRAINT fk_jobcards_vehicle FOREIGN KEY (VehicleId) REFERENCES tblVehicles(VehicleId)," &
            " CONSTRAINT fk_jobcards_technician FOREIGN KEY (AssignedTechnicianId) REFERENCES tblTechnicians(TechnicianId))")

        ' Records each status move for a job. FromStatus is nullable so that the first entry,
        ' which has no prior status, can be stored, while ToStatus is required. ChangedByUserId is
        ' optional, and the actor's name is kept as text.
        p.ExecuteNonQuery(
            "CREATE TABLE tblJobStatusHistory (" &
            " JobStatusHistoryId " & pk & "," &
            " JobCardId BIGINT NOT NULL," &
            " FromStatus NVARCHAR(30) NULL," &
            " ToStatus NVARCHAR(30) NOT NULL," &
            " ChangedAt NVARCHAR(40) NOT NULL," &
            " ChangedByUserId BIGINT NULL," &
            " ActorName NVARCHAR(200) NULL," &
            " Note " & p.TextMaxType & " NULL," &
            " CreatedAt NVARCHAR(40) NOT NULL," &
            " UpdatedAt NVARCHAR(40) NULL," &
            " CONSTRAINT fk_jobstatus_job FOREIGN KEY (JobCardId) REFERENCES tblJobCards(JobCardId)," &
            " CONSTRAINT fk_jobstatus_user FOREIGN KEY (ChangedByUserId) REFERENCES tblUsers(UserId))")

        ' Photos are stored as file paths of up to 400 characters, not as image data. CapturedAt
        ' is required and kept separate from CreatedAt.
        p.ExecuteNonQuery(
            "CREATE TABLE tblJobPhotos (" &
            " JobPhotoId " & pk & "," &
            " JobCardId BIGINT NOT NULL," &
            " FilePath NVARCHAR(400) NOT NULL," &
            " Caption NVARCHAR(400) NULL," &
            " PhotoType NVARCHAR(20) NULL," &
            " CapturedAt NVARCHAR(40) NOT NULL," &
            " CreatedAt NVARCHAR(40) NOT NULL," &
            " UpdatedAt NVARCHAR(40) NULL," &
            " CONSTRAINT fk_jobphotos_job FOREIGN KEY (JobCardId) REFERENCES tblJobCards(JobCardId))")

        ' Free-form notes per job. NoteText is required, and the author is recorded as an optional
        ' user id plus a name.
        p.ExecuteNonQuery(
            "CREATE TABLE tblJobNotes (" &
            " JobNoteId " & pk & "," &
            " JobCardId BIGINT NOT NULL," &
            " NoteText " & p.TextMaxType & " NOT NULL," &
            " NoteType NVARCHAR(20) NULL," &
            " CreatedByUserId BIGINT NULL," &
            " ActorName NVARCHAR(200) NULL," &
            " CreatedAt NVARCHAR(40) NOT NULL," &
            " UpdatedAt NVARCHAR(40) NULL," &
            " CONSTRAINT fk_jobnotes_job FOREIGN KEY (JobCardId) REFERENCES tblJobCards(JobCardId)," &
            " CONSTRAINT fk_jobnotes_user FOREIGN KEY (CreatedByUserId) REFERENCES tblUsers(UserId))")
    End Sub

    ''' <summary>
    ''' Estimates need tblJobCards, and estimate lines need both tblEstimates and tblInventoryItems,
    ''' so this step must follow CreateJobs and CreateInventory.
    ''' </summary>
    Private Shared Sub CreateEstimates(p As IDbProvider, pk As String)
        ' JobCardId is NOT NULL, so an estimate always belongs to a job card. Subtotal, discount,
        ' VAT and total are plain stored columns with no formula in the schema, so the writer must
        ' set all four together. ApprovalStatus is required, while approver name, time and channel
        ' stay null until they are filled.
        p.ExecuteNonQuery(
            "CREATE TABLE tblEstimates (" &
            " EstimateId " & pk & "," &
            " EstimateNumber NVARCHAR(20) NULL," &
            " JobCardId BIGINT NOT NULL," &
            " EstimateDate NVARCHAR(40) NOT NULL," &
            " Subtotal DECIMAL(18,4) NOT NULL DEFAULT 0," &
            " DiscountAmount DECIMAL(18,4) NOT NULL DEFAULT 0," &
            " VatAmount DECIMAL(18,4) NOT NULL DEFAULT 0," &
            " TotalAmount DECIMAL(18,4) NOT NULL DEFAULT 0," &
            " ApprovalStatus NVARCHAR(20) NOT NULL," &
            " ApprovedByCustomerName NVARCHAR(200) NULL," &
            " ApprovedAt NVARCHAR(40) NULL," &
            " ApprovalChannel NVARCHAR(20) NULL," &
            " Notes " & p.TextMaxType & " NULL," &
            " CreatedAt NVARCHAR(40) NOT NULL," &
            " UpdatedAt NVARCHAR(40) NULL," &
            " CONSTRAINT uq_estimates_number UNIQUE (EstimateNumber)," &
            " CONSTRAINT fk_estimates_job FOREIGN KEY (JobCardId) REFERENCES tblJobCards(JobCardId))")

        ' InventoryItemId is only a nullable link, so a line can exist without a stock item.
        ' LineTotal is stored, not computed; for example, Quantity 2 at UnitPrice 15 needs a
        ' LineTotal of 30 written by the caller.
        p.ExecuteNonQuery(
            "CREATE TABLE tblEstimateLines (" &
            " EstimateLineId " & pk & "," &
            " EstimateId BIGINT NOT NULL," &
            " LineType NVARCHAR(20) NOT NULL," &
            " Description NVARCHAR(400) NOT NULL," &
            " Quantity DECIMAL(18,4) NOT NULL DEFAULT 1," &
            " UnitPrice DECIMAL(18,4) NOT NULL DEFAULT 0," &
            " LineTotal DECIMAL(18,4) NOT NULL DEFAULT 0," &
            " InventoryItemId BIGINT NULL," &
            " IsCustomerSupplied BIT NOT NULL DEFAULT 0," &
            " CreatedAt NVARCHAR(40) NOT NULL," &
            " UpdatedAt NVARCHAR(40) NULL," &
            " CONSTRAINT fk_estlines_estimate FOREIGN KEY (EstimateId) REFERENCES tblEstimates(EstimateId)," &
            " CONSTRAINT fk_estlines_item FOREIGN KEY (InventoryItemId) REFERENCES tblInventoryItems(InventoryItemId))")
    End Sub

    ''' <summary>
    ''' Builds receipts, issues, adjustments and returns in dependency order. Each header table is
    ''' created before its lines, and issue lines are created before part returns, which reference
    ''' them.
    ''' </summary>
    Private Shared Sub CreateStock(p As IDbProvider, pk As String)
        ' -- Stock receiving --
        p.ExecuteNonQuery(
            "CREATE TABLE tblStockReceipts (" &
            " StockReceiptId " & pk & "," &
            " ReceiptNumber NVARCHAR(20) NULL," &
            " SupplierId BIGINT NULL," &
            " ReceiptDate NVARCHAR(40) NOT NULL," &
            " ReferenceNumber NVARCHAR(60) NULL," &
            " ReceivedByUserId BIGINT NULL," &
            " ReceivedByActorName NVARCHAR(200) NULL," &
            " TotalCost DECIMAL(18,4) NOT NULL DEFAULT 0," &
            " Notes " & p.TextMaxType & " NULL," &
            " CreatedAt NVARCHAR(40) NOT NULL," &
            " UpdatedAt NVARCHAR(40) NULL," &
            " CONSTRAINT uq_receipts_number UNIQUE (ReceiptNumber)," &
            " CONSTRAINT fk_receipts_supplier FOREIGN KEY (SupplierId) REFERENCES tblSuppliers(SupplierId)," &
            " CONSTRAINT fk_receipts_user FOREIGN KEY (ReceivedByUserId) REFERENCES tblUsers(UserId))")

        ' Each receipt line ties one inventory item to one receipt, with quantity, unit cost and a
        ' stored LineTotal. The item link is required here, unlike on estimate and invoice lines.
        p.ExecuteNonQuery(
            "CREATE TABLE tblStockReceiptLines (" &
            " StockReceiptLineId " & pk & "," &
            " StockReceiptId BIGINT NOT NULL," &
            " InventoryItemId BIGINT NOT NULL," &
            " Quantity DECIMAL(18,4) NOT NULL DEFAULT 0," &
            " UnitCost DECIMAL(18,4) NOT NULL DEFAULT 0," &
            " LineTotal DECIMAL(18,4) NOT NULL DEFAULT 0," &
            " CreatedAt NVARCHAR(40) NOT NULL," &
            " UpdatedAt NVARCHAR(40) NULL," &
            " CONSTRAINT fk_reclines_receipt FOREIGN KEY (StockReceiptId) REFERENCES tblStockReceipts(StockReceiptId)," &
            " CONSTRAINT fk_reclines_item FOREIGN KEY (InventoryItemId) REFERENCES tblInventoryItems(InventoryItemId))")

        ' -- Stock issuing (parts to jobs) --
        p.ExecuteNonQuery(
            "CREATE TABLE tblStockIssues (" &
            " StockIssueId " & pk & "," &
            " IssueNumber NVARCHAR(20) NULL," &
            " JobCardId BIGINT NOT NULL," &
            " IssuedToTechnicianId BIGINT NULL," &
            " IssuedToName NVARCHAR(200) NULL," &
            " IssuedByUserId BIGINT NULL," &
            " IssuedByActorName NVARCHAR(200) NULL," &
            " IssueDate NVARCHAR(40) NOT NULL," &
            " Notes " & p.TextMaxType & " NULL," &
            " CreatedAt NVARCHAR(40) NOT NULL," &
            " UpdatedAt NVARCHAR(40) NULL," &
            " CONSTRAINT uq_issues_number UNIQUE (IssueNumber)," &
            " CONSTRAINT fk_issues_job FOREIGN KEY (JobCardId) REFERENCES tblJobCards(JobCardId)," &
            " CONSTRAINT fk_issues_tech FOREIGN KEY (IssuedToTechnicianId) REFERENCES tblTechnicians(TechnicianId)," &
            " CONSTRAINT fk_issues_user FOREIGN KEY (IssuedByUserId) REFERENCES tblUsers(UserId))")

        ' Cost and price are columns on the issue line itself, so they keep the values written at
        ' issue time regardless of later changes to the item's AverageCost or SellingPrice.
        ' ReturnStatus is nullable.
        p.ExecuteNonQuery(
            "CREATE TABLE tblStockIssueLines (" &
            " StockIssueLineId " & pk & "," &
            " StockIssueId BIGINT NOT NULL," &
            " InventoryItemId BIGINT NOT NULL," &
            " Quantity DECIMAL(18,4) NOT NULL DEFAULT 0," &
            " UnitCostAtIssue DECIMAL(18,4) NOT NULL DEFAULT 0," &
            " UnitPriceAtIssue DECIMAL(18,4) NOT NULL DEFAULT 0," &
            " IsCustomerSupplied BIT NOT NULL DEFAULT 0," &
            " ReturnStatus NVARCHAR(20) NULL," &
            " CreatedAt NVARCHAR(40) NOT NULL," &
            " UpdatedAt NVARCHAR(40) NULL," &
            " CONSTRAINT fk_isslines_issue FOREIGN KEY (StockIssueId) REFERENCES tblStockIssues(StockIssueId)," &
            " CONSTRAINT fk_isslines_item FOREIGN KEY (InventoryItemId) REFERENCES tblInventoryItems(InventoryItemId))")

        ' Stores the quantity before, the change and the quantity after side by side. No CHECK
        ' ties them together, so writers must keep them in step; for example, 10 before with a
        ' change of -2 gives 8 after.
        p.ExecuteNonQuery(
            "CREATE TABLE tblStockAdjustments (" &
            " StockAdjustmentId " & pk & "," &
            " InventoryItemId BIGINT NOT NULL," &
            " AdjustmentType NVARCHAR(20) NOT NULL," &
            " QuantityBefore DECIMAL(18,4) NOT NULL DEFAULT 0," &
            " QuantityChange DECIMAL(18,4) NOT NULL DEFAULT 0," &
            " QuantityAfter DECIMAL(18,4) NOT NULL DEFAULT 0," &
            " Reason NVARCHAR(400) NULL," &
            " AdjustedByUserId BIGINT NULL," &
            " AdjustedByActorName NVARCHAR(200) NULL," &
            " AdjustmentDate NVARCHAR(40) NOT NULL," &
            " CreatedAt NVARCHAR(40) NOT NULL," &
            " UpdatedAt NVARCHAR(40) NULL," &
            " CONSTRAINT fk_adjust_item FOREIGN KEY (InventoryItemId) REFERENCES tblInventoryItems(InventoryItemId)," &
            " CONSTRAINT fk_adjust_user FOREIGN KEY (AdjustedByUserId) REFERENCES tblUsers(UserId))")

        ' A return must point at both the issue line it comes from and the item. JobCardId is
        ' nullable. RestockToInventory defaults to 1 when an insert omits it.
        p.ExecuteNonQuery(
            "CREATE TABLE tblPartReturns (" &
            " PartReturnId " & pk & "," &
            " StockIssueLineId BIGINT NOT NULL," &
            " InventoryItemId BIGINT NOT NULL," &
            " JobCardId BIGINT NULL," &
            " Quantity DECIMAL(18,4) NOT NULL DEFAULT 0," &
            " ReturnType NVARCHAR(20) NOT NULL," &
            " ReturnReason NVARCHAR(400) NULL," &
            " RestockToInventory BIT NOT NULL DEFAULT 1," &
            " ReturnedByUserId BIGINT NULL," &
            " ReturnedByActorName NVARCHAR(200) NULL," &
            " ReturnDate NVARCHAR(40) NOT NULL," &
            " CreatedAt NVARCHAR(40) NOT NULL," &
            " UpdatedAt NVARCHAR(40) NULL," &
            " CONSTRAINT fk_returns_issline FOREIGN KEY (StockIssueLineId) REFERENCES tblStockIssueLines(StockIssueLineId)," &
            " CONSTRAINT fk_returns_item FOREIGN KEY (InventoryItemId) REFERENCES tblInventoryItems(InventoryItemId)," &
            " CONSTRAINT fk_returns_job FOREIGN KEY (JobCardId) REFERENCES tblJobCards(JobCardId)," &
            " CONSTRAINT fk_returns_user FOREIGN KEY (ReturnedByUserId) REFERENCES tblUsers(UserId))")
    End Sub

    ''' <summary>
    ''' Invoices need job cards and customers, lines need invoices and items, and payments need
    ''' invoices, customers and users, which fixes the order of creation here.
    ''' </summary>
    Private Shared Sub CreateBilling(p As IDbProvider, pk As String)
        ' JobCardId is nullable while CustomerId is required, so an invoice can exist without a
        ' job but never without a customer. AmountPaid sits beside TotalAmount and there is no
        ' balance column. Readers derive the balance; for example, a total of 500 with 200 paid
        ' leaves 300 outstanding.
        p.ExecuteNonQuery(
            "CREATE TABLE tblInvoices (" &
            " InvoiceId " & pk & "," &
            " InvoiceNumber NVARCHAR(20) NULL," &
            " JobCardId BIGINT NULL," &
            " CustomerId BIGINT NOT NULL," &
            " InvoiceDate NVARCHAR(40) NOT NULL," &
            " Subtotal DECIMAL(18,4) NOT NULL DEFAULT 0," &
            " DiscountAmount DECIMAL(18,4) NOT NULL DEFAULT 0," &
            " VatAmount DECIMAL(18,4) NOT NULL DEFAULT 0," &
            " TotalAmount DECIMAL(18,4) NOT NULL DEFAULT 0," &
            " AmountPaid DECIMAL(18,4) NOT NULL DEFAULT 0," &
            " InvoiceStatus NVARCHAR(20) NOT NULL," &
            " CreatedAt NVARCHAR(40) NOT NULL," &
            " UpdatedAt NVARCHAR(40) NULL," &
            " CONSTRAINT uq_invoices_number UNIQUE (InvoiceNumber)," &
            " CONSTRAINT fk_invoices_job FOREIGN KEY (JobCardId) REFERENCES tblJobCards(JobCardId)," &
            " CONSTRAINT fk_invoices_customer FOREIGN KEY (CustomerId) REFERENCES tblCustomers(CustomerId))")

        ' Apart from the parent key, the columns match tblEstimateLines one for one, including the
        ' nullable item link and the stored LineTotal.
        p.ExecuteNonQuery(
            "CREATE TABLE tblInvoiceLines (" &
            " InvoiceLineId " & pk & "," &
            " InvoiceId BIGINT NOT NULL," &
            " LineType NVARCHAR(20) NOT NULL," &
            " Description NVARCHAR(400) NOT NULL," &
            " Quantity DECIMAL(18,4) NOT NULL DEFAULT 1," &
            " UnitPrice DECIMAL(18,4) NOT NULL DEFAULT 0," &
            " LineTotal DECIMAL(18,4) NOT NULL DEFAULT 0," &
            " InventoryItemId BIGINT NULL," &
            " IsCustomerSupplied BIT NOT NULL DEFAULT 0," &
            " CreatedAt NVARCHAR(40) NOT NULL," &
            " UpdatedAt NVARCHAR(40) NULL," &
            " CONSTRAINT fk_invlines_invoice FOREIGN KEY (InvoiceId) REFERENCES tblInvoices(InvoiceId)," &
            " CONSTRAINT fk_invlines_item FOREIGN KEY (InventoryItemId) REFERENCES tblInventoryItems(InventoryItemId))")

        ' Each payment names both its invoice and its customer. ReceiptNumber is nullable but
        ' unique. A payment is cancelled by setting IsVoided with a VoidReason, so any sum over
        ' payments must leave out voided rows.
        p.ExecuteNonQuery(
            "CREATE TABLE tblPayments (" &
            " PaymentId " & pk & "," &
            " ReceiptNumber NVARCHAR(20) NULL," &
            " InvoiceId BIGINT NOT NULL," &
            " CustomerId BIGINT NOT NULL," &
            " PaymentDate NVARCHAR(40) NOT NULL," &
            " PaymentMethod NVARCHAR(20) NOT NULL," &
            " Amount DECIMAL(18,4) NOT NULL DEFAULT 0," &
            " ReferenceNumber NVARCHAR(60) NULL," &
            " ReceivedByUserId BIGINT NULL," &
            " ReceivedByActorName NVARCHAR(200) NULL," &
            " IsVoided BIT NOT NULL DEFAULT 0," &
            " VoidReason NVARCHAR(400) NULL," &
            " CreatedAt NVARCHAR(40) NOT NULL," &
            " UpdatedAt NVARCHAR(40) NULL," &
            " CONSTRAINT uq_payments_receipt UNIQUE (ReceiptNumber)," &
            " CONSTRAINT fk_payments_invoice FOREIGN KEY (InvoiceId) REFERENCES tblInvoices(InvoiceId)," &
            " CONSTRAINT fk_payments_customer FOREIGN KEY (CustomerId) REFERENCES tblCustomers(CustomerId)," &
            " CONSTRAINT fk_payments_user FOREIGN KEY (ReceivedByUserId) REFERENCES tblUsers(UserId))")
    End Sub

    ''' <summary>
    ''' Expenses reference suppliers, job cards and users, and rework records reference job cards,
    ''' technicians and users, so both tables must follow CreateJobs.
    ''' </summary>
    Private Shared Sub CreateExpenses(p As IDbProvider, pk As String)
        ' PaidToName and PaidByActorName are required text, while SupplierId, JobCardId and
        ' PaidByUserId are optional links. This means an expense can record a payee that exists in
        ' no table. Expenses are voided through IsVoided and VoidReason, in the same way as
        ' payments.
        p.ExecuteNonQuery(
            "CREATE TABLE tblExpenses (" &
            " ExpenseId " & pk & "," &
            " ExpenseNumber NVARCHAR(20) NULL," &
            " ExpenseDate NVARCHAR(40) NOT NULL," &
            " Category NVARCHAR(40) NOT NULL," &
            " Description NVARCHAR(400) NOT NULL," &
            " Amount DECIMAL(18,4) NOT NULL DEFAULT 0," &
            " PaymentMethod NVARCHAR(20) NOT NULL," &
            " PaidToName NVARCHAR(200) NOT NULL," &
            " SupplierId BIGINT NULL," &
            " JobCardId BIGINT NULL," &
            " PaidByUserId BIGINT NULL," &
            " PaidByActorName NVARCHAR(200) NOT NULL," &
            " IsVoided BIT NOT NULL DEFAULT 0," &
            " VoidReason NVARCHAR(400) NULL," &
            " CreatedAt NVARCHAR(40) NOT NULL," &
            " UpdatedAt NVARCHAR(40) NULL," &
            " CONSTRAINT uq_expenses_number UNIQUE (ExpenseNumber)," &
            " CONSTRAINT fk_expenses_supplier FOREIGN KEY (SupplierId) REFERENCES tblSuppliers(SupplierId)," &
            " CONSTRAINT fk_expenses_jobcard FOREIGN KEY (JobCardId) REFERENCES tblJobCards(JobCardId)," &
            " CONSTRAINT fk_expenses_user FOREIGN KEY (PaidByUserId) REFERENCES tblUsers(UserId))")

        ' Rework is logged against a required job card, with an optional technician and reporter.
        ' ReworkReason is mandatory.
        p.ExecuteNonQuery(
            "CREATE TABLE tblReworkRecords (" &
            " ReworkRecordId " & pk & "," &
            " JobCardId BIGINT NOT NULL," &
            " TechnicianId BIGINT NULL," &
            " ReworkReason NVARCHAR(400) NOT NULL," &
            " ReportedByUserId BIGINT NULL," &
            " ReportedByActorName NVARCHAR(200) NULL," &
            " ReworkDate NVARCHAR(40) NOT NULL," &
            " CreatedAt NVARCHAR(40) NOT NULL," &
            " UpdatedAt NVARCHAR(40) NULL," &
            " CONSTRAINT fk_rework_job FOREIGN KEY (JobCardId) REFERENCES tblJobCards(JobCardId)," &
            " CONSTRAINT fk_rework_tech FOREIGN KEY (TechnicianId) REFERENCES tblTechnicians(TechnicianId)," &
            " CONSTRAINT fk_rework_user FOREIGN KEY (ReportedByUserId) REFERENCES tblUsers(UserId))")
    End Sub

    ''' <summary>
    ''' Templates have no foreign keys. The message log and the reminders reference customers, job
    ''' cards, vehicles and users, so they come last among the tables.
    ''' </summary>
    Private Shared Sub CreateMessaging(p As IDbProvider, pk As String)
        ' TemplateKey is the unique handle for a template. BodyText is required long text and
        ' holds the brace placeholders that SeedMessageTemplates writes.
        p.ExecuteNonQuery(
            "CREATE TABLE tblMessageTemplates (" &
            " MessageTemplateId " & pk & "," &
            " TemplateKey NVARCHAR(40) NOT NULL," &
            " TemplateName NVARCHAR(120) NOT NULL," &
            " Channel NVARCHAR(20) NOT NULL," &
            " BodyText " & p.TextMaxType & " NOT NULL," &
            " IsActive BIT NOT NULL DEFAULT 1," &
            " IsSystem BIT NOT NULL DEFAULT 0," &
            " CreatedAt NVARCHAR(40) NOT NULL," &
            " UpdatedAt NVARCHAR(40) NULL," &
            " CONSTRAINT uq_templates_key UNIQUE (TemplateKey))")

        ' TemplateKey here is plain text with no foreign key to tblMessageTemplates, and
        ' RenderedBody keeps a rendered copy of the body on each row. The customer and job links
        ' are optional. SentAt is required and indexed.
        p.ExecuteNonQuery(
            "CREATE TABLE tblMessageLog (" &
            " MessageLogId " & pk & "," &
            " TemplateKey NVARCHAR(40) NULL," &
            " Channel NVARCHAR(20) NOT NULL," &
            " CustomerId BIGINT NULL," &
            " JobCardId BIGINT NULL," &
            " ToNumber NVARCHAR(30) NULL," &
            " RenderedBody " & p.TextMaxType & " NULL," &
            " Action NVARCHAR(20) NULL," &
            " SentByUserId BIGINT NULL," &
            " SentByActorName NVARCHAR(200) NULL," &
            " SentAt NVARCHAR(40) NOT NULL," &
            " CreatedAt NVARCHAR(40) NOT NULL," &
            " UpdatedAt NVARCHAR(40) NULL," &
            " CONSTRAINT fk_msglog_customer FOREIGN KEY (CustomerId) REFERENCES tblCustomers(CustomerId)," &
            " CONSTRAINT fk_msglog_job FOREIGN KEY (JobCardId) REFERENCES tblJobCards(JobCardId)," &
            " CONSTRAINT fk_msglog_user FOREIGN KEY (SentByUserId) REFERENCES tblUsers(UserId))")

        ' A reminder requires both a customer and a vehicle, and may link to a job card. DueDate
        ' is required ISO text like the other timestamps.
        p.ExecuteNonQuery(
            "CREATE TABLE tblServiceReminders (" &
            " ServiceReminderId " & pk & "," &
            " CustomerId BIGINT NOT NULL," &
            " VehicleId BIGINT NOT NULL," &
            " JobCardId BIGINT NULL," &
            " DueDate NVARCHAR(40) NOT NULL," &
            " ReminderType NVARCHAR(20) NOT NULL," &
            " Status NVARCHAR(20) NOT NULL," &
            " Notes " & p.TextMaxType & " NULL," &
            " CreatedAt NVARCHAR(40) NOT NULL," &
            " UpdatedAt NVARCHAR(40) NULL," &
            " CONSTRAINT fk_reminders_customer FOREIGN KEY (CustomerId) REFERENCES tblCustomers(CustomerId)," &
            " CONSTRAINT fk_reminders_vehicle FOREIGN KEY (VehicleId) REFERENCES tblVehicles(VehicleId)," &
            " CONSTRAINT fk_reminders_job FOREIGN KEY (JobCardId) REFERENCES tblJobCards(JobCardId))")
    End Sub

#End Region

#Region "Indexes"

    ''' <summary>
    ''' Must run after every table exists, since each statement names a table created above. The
    ''' date columns indexed here hold ISO-8601 text. Such strings in one uniform UTC format sort in
    ''' time order, so a range scan on the index returns rows in date order.
    ''' </summary>
    Private Shared Sub CreateIndexes(p As IDbProvider)
        ' Plain CREATE INDEX -- runs on both providers (no filtered indexes).
        Dim idx As String() = {
            "CREATE INDEX ix_customers_phone ON tblCustomers(PhoneNumber)",
            "CREATE INDEX ix_customers_name ON tblCustomers(FullName)",
            "CREATE INDEX ix_vehicles_plate ON tblVehicles(PlateNumber)",
            "CREATE INDEX ix_jobcards_status ON tblJobCards(CurrentStatus)",
            "CREATE INDEX ix_payments_date ON tblPayments(PaymentDate)",
            "CREATE INDEX ix_expenses_date ON tblExpenses(ExpenseDate)",
            "CREATE INDEX ix_items_name ON tblInventoryItems(ItemName)",
            "CREATE INDEX ix_suppliers_name ON tblSuppliers(SupplierName)",
            "CREATE INDEX ix_auditlog_eventat ON tblAuditLog(EventAt)",
            "CREATE INDEX ix_auditlog_eventtype ON tblAuditLog(EventType)",
            "CREATE INDEX ix_messagelog_sentat ON tblMessageLog(SentAt)"}
        For Each s As String In idx
            p.ExecuteNonQuery(s)
        Next
    End Sub

#End Region

#Region "Seed data"

    ''' <summary>
    ''' Inserts one counter row per document series, each starting at NextNumber 1 with PadWidth 6.
    ''' SequenceName is unique, so this fails on the constraint if those names are already present.
    ''' If a number is padded to width 6 after the longest prefix here, which is eight characters,
    ''' the result is 14 characters, within the NVARCHAR(20) columns that hold document numbers.
    ''' </summary>
    Private Shared Sub SeedSequences(p As IDbProvider)
        ' 11 number sequences with their business prefixes -- a fresh install is
        ' immediately usable for issuing document numbers.
        Dim pairs As String()() = {
            New String() {"Customer", "CUS-"},
            New String() {"Vehicle", "VEH-"},
            New String() {"JobCard", "WLP-JC-"},
            New String() {"Estimate", "WLP-EST-"},
            New String() {"Invoice", "WLP-INV-"},
            New String() {"Receipt", "WLP-RCP-"},
            New String() {"StockReceipt", "WLP-SR-"},
            New String() {"StockIssue", "WLP-SI-"},
            New String() {"Supplier", "SUP-"},
            New String() {"Technician", "TEC-"},
            New String() {"Expense", "WLP-EXP-"}}

        ' Taken once before the loop so that every seeded row gets an identical CreatedAt. The
        ' round-trip "o" format of a UTC time gives a 28-character ISO-8601 string ending in Z,
        ' which fits the NVARCHAR(40) timestamp columns.
        Dim now As String = System.DateTime.UtcNow.ToString("o")
        For Each pr As String() In pairs
            ' The trailing arguments supply @a, @b and @c in order: series name, prefix and the
            ' shared timestamp. NextNumber and PadWidth are literals inside the SQL.
            p.ExecuteNonQuery(
                "INSERT INTO tblNumberSequences (SequenceName, Prefix, NextNumber, PadWidth, CreatedAt) " &
                "VALUES (@a, @b, 1, 6, @c)", pr(0), pr(1), now)
        Next
    End Sub

    ''' <summary>
    ''' Inserts the seven built-in roles with IsSystem and IsActive both set to 1. These names must
    ''' stay in step with the RoleName text used in tblUsers and tblMenuPermissions, since those
    ''' tables match roles by name.
    ''' </summary>
    Private Shared Sub SeedRoles(p As IDbProvider)
        ' The seven role definitions.
        Dim roles As String()() = {
            New String() {"Owner", "Full access -- financials, debtors, profit, users, settings, audit."},
            New String() {"Manager", "Jobs, customers, estimates, reports; approves discounts and voids; runs backups."},
            New String() {"Front Desk", "Registers customers/vehicles, opens jobs, invoices, takes payments, sends WhatsApp."},
            New String() {"Cashier", "Records payments and petty-cash expenses, receipts, debtors, closing report."},
            New String() {"Storekeeper", "Inventory, receiving, part issue, suppliers, returns, low stock."},
            New String() {"Technician", "Views own assigned jobs, updates diagnosis/progress, requests parts. No money."},
            New String() {"Administrator", "System: settings, database connection, backup/restore, migrations, licence."}}

        ' Uses the same single shared timestamp pattern as SeedSequences.
        Dim now As String = System.DateTime.UtcNow.ToString("o")
        For Each r As String() In roles
            ' The name goes into @a and the description into @b. The longest name, Administrator,
            ' is 13 characters against a limit of 40, and every description is well under 400.
            p.ExecuteNonQuery(
                "INSERT INTO tblRoles (RoleName, Description, IsSystem, IsActive, CreatedAt) " &
                "VALUES (@a, @b, 1, 1, @c)", r(0), r(1), now)
        Next
    End Sub

    ''' <summary>
    ''' Placeholders such as {CustomerName} or {BalanceDue} are stored as literal text; nothing in
    ''' this class substitutes them. TemplateKey is the first element of each triple and must be
    ''' unique across the set.
    ''' </summary>
    Private Shared Sub SeedMessageTemplates(p As IDbProvider)
        ' The eight WhatsApp message templates as editable system templates.
        Dim templates As String()() = {
            New String() {"EstimateApproval", "Estimate for approval",
                "Hello {CustomerName}, your estimate {JobCardNumber} for {VehicleDesc} ({PlateNumber}) totals {EstimateTotal}. Reply YES to approve. - {WorkshopName}"},
            New String() {"ApprovalReminder", "Approval reminder",
                "Hello {CustomerName}, gentle reminder to approve estimate {JobCardNumber} ({EstimateTotal}) for {PlateNumber}. - {WorkshopName}"},
            New String() {"JobStarted", "Job started",
                "Hello {CustomerName}, work has started on your {VehicleDesc} ({PlateNumber}), job {JobCardNumber}. Expected: {ExpectedDate}. - {WorkshopName}"},
            New String() {"PartsNeeded", "Parts needed",
                "Hello {CustomerName}, your {PlateNumber} needs parts to proceed on job {JobCardNumber}. Please call {WorkshopPhone}. - {WorkshopName}"},
            New String() {"JobCompleted", "Job completed / ready",
                "Hello {CustomerName}, your {VehicleDesc} ({PlateNumber}) is ready for pickup. Job {JobCardNumber}, total {InvoiceTotal}. - {WorkshopName}"},
            New String() {"PaymentReceived", "Payment receipt",
                "Hello {CustomerName}, we received {AmountPaid} for job {JobCardNumber}. Balance: {BalanceDue}. Thank you. - {WorkshopName}"},
            New String() {"BalanceDue", "Balance due reminder",
                "Hello {CustomerName}, your balance on job {JobCardNumber} is {BalanceDue}. Kindly complete payment. - {WorkshopName}"},
            New String() {"ServiceReminder", "Next-service reminder",
                "Hello {CustomerName}, your {VehicleDesc} ({PlateNumber}) is due for service. Book with us on {WorkshopPhone}. - {WorkshopName}"}}

        ' As in the other seeders, one timestamp is shared by all rows.
        Dim now As String = System.DateTime.UtcNow.ToString("o")
        For Each t As String() In templates
            ' The channel is a SQL literal, not a parameter, so all eight rows get the same
            ' channel. The four arguments fill @a through @d in order: key, display name, body and
            ' timestamp.
            p.ExecuteNonQuery(
                "INSERT INTO tblMessageTemplates (TemplateKey, TemplateName, Channel, BodyText, IsActive, IsSystem, CreatedAt) " &
                "VALUES (@a, @b, 'WhatsApp', @c, 1, 1, @d)", t(0), t(1), t(2), now)
        Next
    End Sub

#End Region
End Class
