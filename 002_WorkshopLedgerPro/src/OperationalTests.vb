Option Strict On
Option Explicit On

Imports System.Threading

''' <summary>CF-11 operational-readiness tests.</summary>
Public NotInheritable Class StockRaceTest
    Inherits TestSuiteBase

    Public Overrides ReadOnly Property Name As String
        Get
            Return "StockRace"
        End Get
    End Property

    ''' <summary>
    ''' Starting stock for the race. The item insert below seeds the same 20 as a literal, so
    ''' the two must change together. The 10 refusals expected later equal 2 × PerThread −
    ''' StartQty.
    ''' </summary>
    Private Const StartQty As Integer = 20
    ''' <summary>
    ''' Each of the two threads attempts this many single-unit issues, 30 in all. That is more
    ''' than StartQty, so at least 10 attempts must be refused.
    ''' </summary>
    Private Const PerThread As Integer = 15

    Protected Overrides Sub RunChecks(provider As IDbProvider)
        ' Migrations run first so that every table the services below touch exists on this
        ' provider.
        Call New MigrationRunner(provider, Nothing).Run()

        ' 1) One actor for the audit trail.
        Dim security As New SecurityService(provider)
        ' An Owner-role user whose id is passed as the actor on every issue call, so each
        ' stock movement has an author.
        Dim actorId As Long = security.CreateUser("raceactor", "Pass-1234", "Race Actor", "Owner", False).UserId

        ' 2) An item with exactly StartQty on hand, and an open job to
        '    issue against.
        Dim itemRepo As New InventoryItemRepository(provider)
        Dim itemId As Long = itemRepo.Insert(New InventoryItem() With {
            .ItemName = "Race widget", .PartCondition = "New", .UnitOfMeasure = "each",
            .QuantityOnHand = 20D, .AverageCost = 10D, .SellingPrice = 20D})
        ' The job card the race issues against. SeedJob creates its customer and vehicle
        ' first, because the job references both.
        Dim jobId As Long = SeedJob(provider, actorId)

        ' 3) Two workers race to issue one unit each, PerThread times apiece.
        Dim gate As Object = New Object(), issued As Integer = 0, refused As Integer = 0
        ' The error list and both counters are written only inside the SyncLock below, because
        ' List(Of T).Add and Integer += are not atomic across threads.
        Dim errors As New List(Of String)()
        ' Both threads run this same delegate. Each builds its own InventoryService, so the
        ' two workers never share a service instance.
        Dim worker As ThreadStart = Sub()
                                        Dim svc As New InventoryService(provider)
                                        For i As Integer = 1 To PerThread
                                            Dim outcome As Integer = IssueOne(svc, jobId, itemId, actorId)
                                            ' Tallies are updated under the shared gate only
                                            ' after the issue call returns. The lock therefore
                                            ' covers the counting and never the database work
                                            ' being raced.
                                            SyncLock gate
                                                If outcome = 1 Then
                                                    issued += 1
                                                ElseIf outcome = 0 Then
                                                    refused += 1
                                                Else
                                                    ' Reached only for -1, which IssueOne returns after
                                                    ' it has used up its retries on exceptions other
                                                    ' than the stock refusal.
                                                    errors.Add("unexpected error")
                                                End If
                                            End SyncLock
                                        Next
                                    End Sub
        Dim t1 As New Thread(worker), t2 As New Thread(worker)
        ' Both threads are started before either is joined, so their issue loops overlap.
        t1.Start() : t2.Start()
        ' Joining both threads ensures every tally is final before the checks read them.
        t1.Join() : t2.Join()

        Check(errors.Count = 0, "both threads issued without unexpected error")
        ' With 20 in stock and 30 attempts, any count above 20 would mean stock was issued
        ' that did not exist.
        Check(issued = StartQty, "EXACTLY " & StartQty & " single-unit issues succeeded (stock-bound, no oversell)")
        ' Expected refusals are 30 attempts − 20 successes = 10. Because errors must be zero,
        ' issued + refused must account for all 30 attempts.
        Check(refused = 10, "the remaining " & 10 & " issues were refused by the negative-stock guard")
        Dim finalQty As Decimal = itemRepo.GetById(itemId).QuantityOnHand
        ' Reads the stored quantity back instead of trusting the tallies. A lost update that
        ' raised no error would still fail here.
        Check(finalQty = 0D, "final QoH is exactly 0 -- stock never went negative under the two-connection race")
    End Sub

    ''' <summary>Issue one unit, retrying on any other failure.
    ''' 1 = issued, 0 = refused by the insufficient-stock guard, -1 = error.</summary>
    Private Shared Function IssueOne(svc As InventoryService, jobId As Long,
                                     itemId As Long, actorId As Long) As Integer
        ' Up to 50 attempts. An attempt that throws anything other than the insufficient-stock
        ' refusal is swallowed and the same single-unit issue is simply tried again.
        For attempt As Integer = 1 To 50
            Try
                svc.IssueToJob(New StockIssue() With {.JobCardId = jobId,
                    .Lines = New List(Of StockIssueLine) From {
                        New StockIssueLine() With {.InventoryItemId = itemId, .Quantity = 1D}}},
                    actorId, "Storekeeper")
                Return 1
            Catch ex As InvalidOperationException When ex.Message.IndexOf(
                    "Insufficient stock", StringComparison.OrdinalIgnoreCase) >= 0
                ' The exception filter matches only an InvalidOperationException whose message
                ' contains the phrase, ignoring case. That refusal is final and is not
                ' retried.
                Return 0
            Catch ex As Exception
            End Try
        Next
        ' Fifty consecutive failures that are not stock refusals give up with -1, which the
        ' worker records as an error.
        Return -1
    End Function

    ''' <summary>
    ''' Creates a customer, then a vehicle owned by that customer, then a job referencing both,
    ''' and returns the new job card id.
    ''' </summary>
    Private Shared Function SeedJob(provider As IDbProvider, actorId As Long) As Long
        Dim custId As Long = New CustomerRepository(provider).Insert(
            New Customer() With {.FullName = "Race Owner", .PhoneNumber = "08050000000", .CustomerType = "Individual"})
        Dim vehicleId As Long = New VehicleRepository(provider).Insert(
            New Vehicle() With {.CustomerId = custId, .PlateNumber = "RACE01AA"})
        Return New JobCardService(provider).CreateJob(
            New JobCard() With {.CustomerId = custId, .VehicleId = vehicleId,
                                .CustomerComplaint = "Race", .Priority = "Normal"},
            actorId, "Front Desk")
    End Function
End Class

''' <summary>CF-11 workstation-limit + shared licence store tests.</summary>
Public NotInheritable Class WorkstationTest
    Inherits TestSuiteBase

    Public Overrides ReadOnly Property Name As String
        Get
            Return "Workstation"
        End Get
    End Property

    Protected Overrides Sub RunChecks(provider As IDbProvider)
        ' Migrations must run before the registration service or the licence repository touch
        ' their tables.
        Call New MigrationRunner(provider, Nothing).Run()

        ' 1) Register + enforce the cap (max = 3).
        Dim ws As New WorkstationRegistrationService(provider)
        ' Each Register call passes the cap of 3 explicitly. Three distinct fingerprints fill
        ' it exactly.
        Check(ws.Register("FP-1", "Front desk PC", 3).Registered, "register machine 1 of 3")
        Check(ws.Register("FP-2", "Cashier PC", 3).Registered, "register machine 2 of 3")
        Check(ws.Register("FP-3", "Manager PC", 3).Registered, "register machine 3 of 3")
        Check(ws.ActiveCount() = 3, "three active workstations at the cap")

        ' A fourth distinct fingerprint at the cap must come back with Registered false and
        ' the limit error code. The test reads the result's fields, so it expects a returned
        ' result rather than an exception.
        Dim refused = ws.Register("FP-4", "Extra PC", 3)
        Check(Not refused.Registered AndAlso refused.ErrorCode = "WORKSTATION_LIMIT_REACHED",
              "a 4th distinct machine is REFUSED at the cap (WORKSTATION_LIMIT_REACHED)")
        ' Confirms that the refusal left nothing counted as active.
        Check(ws.ActiveCount() = 3, "the refused registration did not add a slot")

        ' Idempotent re-register of an active machine is allowed at the cap.
        Check(ws.Register("FP-1", "Front desk PC", 3).Registered,
              "re-registering the SAME fingerprint is idempotent")
        Check(ws.ActiveCount() = 3, "idempotent re-register did NOT create a new slot (still 3)")

        ' Release frees a slot; the next distinct machine then fits.
        ws.Release("FP-2")
        ' Releasing FP-2 drops the active count from 3 to 2, which is what lets FP-4 in a few
        ' checks below.
        Check(ws.ActiveCount() = 2, "releasing a machine frees a slot (2 active)")
        ' Verify answers from the fingerprint alone, and a released fingerprint must report
        ' False.
        Check(Not ws.Verify("FP-2"), "a released machine no longer verifies")
        Check(ws.Register("FP-4", "Extra PC", 3).Registered,
              "a new machine registers into the freed slot")
        Check(ws.ActiveCount() = 3, "back to 3 active after filling the freed slot")
        Check(ws.Verify("FP-1"), "an active machine verifies")
        Check(Not ws.Verify("FP-NEVER"), "an unknown machine does not verify")

        ' Unlimited cap: max <= 0 always registers.
        Check(ws.Register("FP-UNLTD", "PC", 0).Registered,
              "max_workstations = 0 (unlimited) never refuses")

        ' 2) tblAppLicence shared store.
        Dim lr As New AppLicenceRepository(provider)
        ' First save under this licence number. The JSON text is the payload that LoadText
        ' must later return verbatim.
        lr.Save("WLP-LIC-2026-001", "PROFESSIONAL", "{""header"":{""product_code"":""WORKSHOPLEDGER_PRO""}}", "fp-hash", Nothing, "Owner")
        Check(lr.Exists(), "tblAppLicence shared store: a licence row exists after Save")
        Check(lr.LoadText() = "{""header"":{""product_code"":""WORKSHOPLEDGER_PRO""}}",
              "tblAppLicence shared store: LoadText round-trips the signed package")
        ' The second save reuses the licence number with a different tier, package text and
        ' fingerprint, so LoadText must now return the newer text.
        lr.Save("WLP-LIC-2026-001", "ENTERPRISE", "{""v"":2}", "fp2", Nothing, "Owner")
        Check(lr.LoadText() = "{""v"":2}",
              "tblAppLicence shared store: re-import upserts by LicenceNumber (no duplicate row)")
        ' Counts rows in the table directly, with the licence number bound to @a. An upsert
        ' that appended a second row would fail here even if LoadText looked correct.
        Check(Convert.ToInt32(provider.ExecuteScalar(
                  "SELECT COUNT(*) FROM tblAppLicence WHERE LicenceNumber = @a",
                  "WLP-LIC-2026-001")) = 1,
              "the shared store keeps ONE row per licence number")
    End Sub
End Class
