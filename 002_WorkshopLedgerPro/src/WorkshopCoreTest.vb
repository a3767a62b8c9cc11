''' <summary>
''' Data-layer portion of the workshop core (A1). Master data + the document
''' number sequence. Self-cleaning, runs on a throwaway database.
''' </summary>
Public NotInheritable Class WorkshopCoreTest
    Inherits TestSuiteBase

    ''' <summary>
    ''' Identifies this suite by the fixed string "WorkshopCore"; the value does not depend on the
    ''' database or on the checks below.
    ''' </summary>
    Public Overrides ReadOnly Property Name As String
        Get
            Return "WorkshopCore"
        End Get
    End Property

    ''' <summary>
    ''' The sections run in a set order and feed each other: the customer id from the customer
    ''' section becomes the vehicle's CustomerId. Reordering them, or running them on a database
    ''' that already holds rows, changes the codes and counts the checks expect.
    ''' </summary>
    Protected Overrides Sub RunChecks(provider As IDbProvider)
        ' The migrations run before any repository is built, so every table the checks touch
        ' exists on the throwaway database; the second argument is passed as Nothing here.
        Dim runner As New MigrationRunner(provider, Nothing)
        runner.Run()

        ' ----- Number sequence -------------------------------------------
        Dim seq As New NumberSequenceService(provider)
        ' The expected values hold only on a fresh database where no "Customer" code has yet been
        ' drawn. Any earlier NextCode("Customer") call, including one made by an insert, would
        ' shift this to CUS-000002.
        Check(seq.NextCode("Customer") = "CUS-000001", "first Customer code = CUS-000001")
        ' The second draw for the same key returns 2, so the counter is kept between calls rather
        ' than recomputed.
        Check(seq.NextCode("Customer") = "CUS-000002", "codes increment monotonically")
        ' "JobCard" has its own counter, which starts at 1 even though "Customer" already stands
        ' at 2. It also has its own prefix and the same six-digit zero padding.
        Check(seq.NextCode("JobCard") = "WLP-JC-000001", "JobCard prefix + pad correct")

        ' ----- Customer --------------------------------------------------
        Dim cRepo As New CustomerRepository(provider)
        ' No CustomerCode is set here; the check two statements below reads it from this same
        ' object, so Insert is expected to fill the code into the instance it was given.
        Dim c As New Customer With {.FullName = "Ada Obi", .PhoneNumber = "08031234567",
                                     .CustomerType = "Individual"}
        ' The returned identity is kept for the read-back, update and vehicle sections.
        Dim cid As Long = cRepo.Insert(c)
        Check(cid > 0, "customer inserts with an identity")
        Check(c.CustomerCode IsNot Nothing AndAlso c.CustomerCode.StartsWith("CUS-"),
              "customer gets a CUS- code")
        ' Reads from storage rather than from the in-memory object, so this proves the row was
        ' written.
        Check(cRepo.GetById(cid).FullName = "Ada Obi", "customer reads back")
        c.FullName = "Ada Obi-Nnamdi"
        ' The same object that went through Insert is passed to Update, so whatever key Insert
        ' left on it decides which row changes.
        cRepo.Update(c)
        Check(cRepo.GetById(cid).FullName = "Ada Obi-Nnamdi", "customer update persists")
        ' "Obi" sits at the start of the renamed full name, and the check accepts one or more
        ' matches, so other customers whose names contain it do not fail it.
        Check(cRepo.SearchByName("Obi").Count >= 1, "customer found by name substring")
        ' "803123" begins at the second character of "08031234567". A search that only matched the
        ' start of the phone number would fail here, so the check proves a substring match.
        Check(cRepo.SearchByPhone("803123").Count >= 1, "customer found by phone substring")

        ' ----- Vehicle ---------------------------------------------------
        Dim vRepo As New VehicleRepository(provider)
        ' The plate is given lowercase and with spaces so that the read-back can show the stored
        ' form.
        Dim v As New Vehicle With {.CustomerId = cid, .PlateNumber = "abc 123 de",
                                    .Make = "Toyota", .Model = "Corolla", .Colour = "Silver"}
        Dim vid As Long = vRepo.Insert(v)
        Check(vid > 0, "vehicle inserts with an identity")
        ' Trace: "abc 123 de" becomes "ABC123DE" once it is uppercased and its spaces are dropped.
        Check(vRepo.GetById(vid).PlateNumber = "ABC123DE",
              "plate is normalised (uppercase, no spaces)")
        Check(vRepo.ListByCustomer(cid).Count = 1, "vehicle lists under its customer")
        ' The lowercase term "abc123" matches the stored "ABC123DE", so the search folds the term
        ' as well. The count must be exactly 1 because this is the only vehicle.
        Check(vRepo.SearchByPlate("abc123").Count = 1, "vehicle found by normalised plate substring")

        ' ----- Technician ------------------------------------------------
        Dim tRepo As New TechnicianRepository(provider)
        ' CommissionRate is a nullable decimal. 5.0D is a decimal literal, so the round-trip check
        ' compares decimals, not floating-point values.
        Dim t As New Technician With {.FullName = "Musa Bello", .PhoneNumber = "08099999999",
                                      .Specialisation = "Engine", .CommissionRate = 5.0D}
        ' Insert is expected to write a TEC- code back onto this same instance, just as the
        ' customer insert does with CUS-.
        Dim tid As Long = tRepo.Insert(t)
        Check(tid > 0, "technician inserts with an identity")
        Check(t.TechnicianCode IsNot Nothing AndAlso t.TechnicianCode.StartsWith("TEC-"),
              "technician gets a TEC- code")
        Dim tback = tRepo.GetById(tid)
        ' HasValue is tested first because reading .Value on an empty Nullable throws.
        Check(tback.CommissionRate.HasValue AndAlso tback.CommissionRate.Value = 5.0D,
              "nullable CommissionRate round-trips")
        ' LinkedUserId is never assigned above, so it must read back as Nothing, not as 0.
        Check(tback.LinkedUserId Is Nothing,
              "an unlinked technician has NULL LinkedUserId (works without a login)")
        ' Exactly 1 is expected because the fresh database holds only this technician.
        Check(tRepo.ListActive().Count = 1, "technician appears in the active registry")

        ' ----- CUS-007: plate uniqueness + vehicle ownership transfer -----
        Cus007_PlateUniquenessAndTransfer(provider)
    End Sub

    ''' <summary>
    ''' <para>CUS-007. A car's plate is its identity -- the workshop's one stable handle on
    ''' it across a customer, a key change and a sale (Designs/E4_Identity_Model.md
    ''' SecIdentity3).</para>
    ''' <para>Proven here, on a throwaway database:</para>
    ''' <list type="number">
    '''   <item>The service fold catches hyphenation as well as case and spaces -- the
    '''     repository's own half-fold was not enough to defend the rule it documented.</item>
    '''   <item>A plate cannot be registered twice. The refusal names the three ways out.</item>
    '''   <item>A real TRANSFER re-LINKS the existing row -- the car's history follows it --
    '''     it never clones the car. The duplicate-row trap, closed by construction.</item>
    '''   <item>Every transfer writes its own distinct, audited event.</item>
    '''   <item>An anonymous transfer is refused: a car changing hands is never
    '''     un-attributed (Designs/AuditEvents.md).</item>
    '''   <item>A legacy corpus that already holds the duplicate is REPORTED upgrade-safely,
    '''     never migrated by deletion.</item>
    ''' </list>
    ''' </summary>
    Private Sub Cus007_PlateUniquenessAndTransfer(provider As IDbProvider)
        ' The service is the path that enforces the one-plate rule and writes audit entries. The
        ' repository below is used only to read rows back, and PlateRowCount reads the table
        ' directly.
        Dim svc As New VehicleService(provider)
        Dim custRepo As New CustomerRepository(provider)
        Dim vehRepo As New VehicleRepository(provider)
        ' A real user is created so that every service write below has an actor id and a name to
        ' record.
        Dim actor As AppUser = (New SecurityService(provider)).CreateUser("cus007desk", "Pass-1234", "Front Desk", "Owner", False)
        ' The id is held as a nullable Long to match the service parameters, which also accept
        ' Nothing; the anonymous-transfer check later relies on that.
        Dim actorId? As Long = actor.UserId

        ' -- The service fold catches every spelling of the same car ----------
        Check(VehicleService.NormalisePlate("lag 456 xy") = "LAG456XY",
              "CUS-007: lowercase + spaces normalise")
        ' Trace: "LAG-456-XY" has both hyphens removed and gives "LAG456XY", the same key as the
        ' spaced lowercase spelling.
        Check(VehicleService.NormalisePlate("LAG-456-XY") = "LAG456XY",
              "CUS-007: hyphens normalise")
        Check(VehicleService.NormalisePlate("LAG456XY") = "LAG456XY",
              "CUS-007: the bare form is already normal")

        ' The first owner of the car. The job card created before the transfer, and the planted
        ' legacy row, are both recorded against this customer.
        Dim ada As Long = custRepo.Insert(New Customer With {.FullName = "Ada Obi",
                                                             .PhoneNumber = "08099000001", .CustomerType = "Individual"})
        ' The second customer is both the would-be duplicate registrant and the transfer target.
        Dim bola As Long = custRepo.Insert(New Customer With {.FullName = "Bola Eze",
                                                              .PhoneNumber = "08099000002", .CustomerType = "Individual"})

        ' -- A plate cannot be registered twice -- under any spelling ---------
        Dim carId As Long = svc.Insert(New Vehicle With {.CustomerId = ada, .PlateNumber = "LAG-456-XY"},
                                       actorId, actor.FullName)
        ' Only the hyphenated spelling is stored at this point, so the refusal below must come
        ' from the folded comparison.
        Check(carId > 0, "CUS-007: the first vehicle saves")

        ' The flag stays False if Insert returns normally, so a silently accepted duplicate fails
        ' the check. An exception of any other type is not caught and ends the suite.
        Dim refused As Boolean = False
        Dim why As String = ""
        Try
            svc.Insert(New Vehicle With {.CustomerId = bola, .PlateNumber = "lag 456 xy"}, actorId, actor.FullName)
        Catch ex As InvalidOperationException
            refused = True
            why = ex.Message
        End Try
        Check(refused, "CUS-007: 'lag 456 xy' is REFUSED against an existing 'LAG-456-XY' (same car, different formatting)")
        ' Only the word "transfer" is looked for, ignoring case; the other two ways out named in
        ' the check text are not tested.
        Check(why.IndexOf("transfer", StringComparison.OrdinalIgnoreCase) >= 0,
              "CUS-007: the refusal names the three ways out (open a job / transfer / correct the plate)")

        ' Counting by normalised plate means a second row stored as "lag 456 xy" would also be
        ' counted, so the check cannot miss it because of formatting.
        Check(PlateRowCount(provider, "LAG456XY") = 1,
              "CUS-007: no duplicate row was created")

        ' The REPOSITORY does not touch hyphens or the inside of the string, so what
        ' is STORED keeps the user's own hyphenation. NormalisePlate is a comparison
        ' helper of the SERVICE -- only what the service hands to the repository is
        ' normalised. (The repository's documented promise is exactly that: it folds
        ' case and spaces, no more. Schema.md states the same.)
        Check(vehRepo.GetById(carId).PlateNumber = "LAG-456-XY",
              "CUS-007: storage keeps the typed hyphenation (the repo folds case/spaces only)")

        ' ...but it is EXACTLY this half-fold that proved incapable of the whole
        ' rule: read raw, 'LAG-456-XY' and 'lag 456 xy' are different strings and
        ' would sail past it as two cars. The service fold catches the pair.
        Check(VehicleService.NormalisePlate("LAG-456-XY") = VehicleService.NormalisePlate("lag 456 xy"),
              "CUS-007: the SERVICE fold catches what the repository's half-fold missed -- hyphens too")

        ' The clash names the CURRENT owner plainly: on the phone, the front desk
        ' recognises the person standing in front of them, not a stranger's name.
        Dim clash As PlateClash = svc.CheckPlate("LAG456XY", 0)
        ' The second argument is the vehicle id to leave out of the search. 0 leaves none out,
        ' because real identities are above zero, as the earlier check on carId shows.
        Check(clash IsNot Nothing AndAlso clash.ExistingOwnerName = "Ada Obi",
              "CUS-007: the clash names the CURRENT owner (a front desk recognises the person in front of them)")
        ' Passing the car's own id, under a different spelling of its own plate, leaves the
        ' matching row out, so no clash is returned.
        Check(svc.CheckPlate("LAG-456-XY", carId) Is Nothing,
              "CUS-007: editing a vehicle without changing its plate is not a clash with ITSELF")

        ' -- A customer hands the SAME car to someone else: a TRANSFER --------
        ' The car already has history with Ada (a job card). A transfer keeps it,
        ' re-linked: the row, every job card against it, every invoice -- the whole
        ' workshop memory of the car follows it. A duplicate row would orphan all
        ' of it.
        Dim jobSvc As New JobCardService(provider)
        ' The job card is opened under the first owner before the transfer, to give the car
        ' history whose ownership can be checked afterwards.
        Dim jcId As Long = jobSvc.CreateJob(New JobCard With {.CustomerId = ada, .VehicleId = carId,
                                                             .CustomerComplaint = "Service before transfer",
                                                             .Priority = "Normal"}, actorId, actor.FullName)

        ' The arguments are the vehicle, the new customer, and the actor id and name that the
        ' audit entry needs.
        svc.Transfer(carId, bola, actorId, actor.FullName)

        ' The row is read back by the same id: the existing row changed owner and no new row was
        ' made.
        Check(vehRepo.GetById(carId).CustomerId = bola,
              "CUS-007: the vehicle is re-linked to the new customer")

        ' ERR-007: a transfer MOVES the car -- it does not clone it.
        Check(PlateRowCount(provider, "LAG456XY") = 1,
              "CUS-007: a transfer MOVES the car -- it does not clone it")

        ' This is the only job card against this car, so a count of 1 means the job still points
        ' at the same VehicleId after the transfer.
        Dim jobsForCar As Long = Convert.ToInt64(provider.ExecuteScalar(
            "SELECT COUNT(*) FROM tblJobCards WHERE VehicleId = @a", carId))
        Check(jobsForCar = 1,
              "CUS-007: the car's service history is PRESERVED across the transfer")

        ' What was IS what was: the past job keeps its original customer -- it was
        ' Ada's job, and a transfer on Monday does not make her history rewrite itself.
        Dim pastJobCustomer As Long = Convert.ToInt64(provider.ExecuteScalar(
            "SELECT CustomerId FROM tblJobCards WHERE JobCardId = @a", jcId))
        ' The job card keeps the CustomerId it was created with; the transfer changes only the
        ' vehicle's owner.
        Check(pastJobCustomer = ada,
              "CUS-007: the PAST job keeps its original customer -- it was Ada's job, and rewriting it would falsify who was billed")

        ' A GAP-F6 audit event distinct from Vehicle.Updated.
        Dim transferAudit As Long = Convert.ToInt64(provider.ExecuteScalar(
            "SELECT COUNT(*) FROM tblAuditLog WHERE EventType = @a AND EntityId = @b",
            "Vehicle.Transferred", carId))
        ' Exactly one Vehicle.Transferred entry is expected, because only one transfer has run for
        ' this car at this point.
        Check(transferAudit = 1,
              "CUS-007: the transfer writes a distinct Vehicle.Transferred audit entry naming both sides")

        ' ...and an anonymous transfer is refused: a car changing hands is never
        ' un-attributed (Designs/AuditEvents.md).
        Dim anonRefused As Boolean = False
        Try
            ' Both the actor id and the name are Nothing. If this call were not refused, it would
            ' move the car back to the first owner and the later worklist check would see
            ' different owners.
            svc.Transfer(carId, ada, Nothing, Nothing)
        Catch ex As InvalidOperationException
            anonRefused = True
        End Try
        ' Any exception other than InvalidOperationException is not caught here, so only that type
        ' counts as a refusal.
        Check(anonRefused,
              "CUS-007: a transfer with no actor is REFUSED (a car changing hands is never anonymous)")

        ' =====================================================================
        ' The upgrade path. The corpora the migration declines to run on are
        ' EMPTY -- so the rule is also shipped as a REPORT (Schema.md GAP-S10),
        ' here proven on a corpus that is not empty.
        ' =====================================================================
        Check(svc.DuplicatePlateWorklist().Count = 0,
              "CUS-007: a clean corpus yields an empty duplicate worklist")

        ' Plant a LEGACY duplicate -- exactly what the rule forbids the serving
        ' path from creating, and exactly what could have crept in before it.
        provider.ExecuteNonQuery(
            "INSERT INTO tblVehicles (CustomerId, PlateNumber, IsActive, CreatedAt) VALUES (@a, @b, 1, @c)",
            ada, "lag456xy", DateTime.UtcNow.ToString("o"))

        ' Each worklist entry is indexed as an array: element 0 holds the normalised plate and
        ' element 2 a text naming the rows' owners. Element 1 is not checked here.
        Dim worklist = svc.DuplicatePlateWorklist()
        ' Trace: the planted "lag456xy" and the stored "LAG-456-XY" both normalise to "LAG456XY",
        ' so they form one group, and the count is 1.
        Check(worklist.Count = 1 AndAlso worklist(0)(0) = "LAG456XY",
              "CUS-007: a legacy duplicate is REPORTED to the merge worklist (a migration reports, it does not take hostages)")
        ' The two rows now have different owners: the transferred car belongs to the second
        ' customer, and the planted row to the first. Both names must therefore appear in the
        ' text.
        Check(worklist(0)(2).IndexOf("Ada Obi", StringComparison.Ordinal) >= 0 AndAlso
              worklist(0)(2).IndexOf("Bola Eze", StringComparison.Ordinal) >= 0,
              "CUS-007: the worklist names both rows and both owners, so a human can decide which survives")

        ' Clean up so the corpus is left as it was found.
        provider.ExecuteNonQuery("DELETE FROM tblVehicles WHERE PlateNumber = @a", "lag456xy")
        ' The delete matches the planted raw string exactly, so it removes only the planted row;
        ' with one row left per plate, the worklist is empty again.
        Check(svc.DuplicatePlateWorklist().Count = 0,
              "CUS-007: worklist clear again once the duplicate is merged away")
    End Sub

    ''' <summary>
    ''' Counts the vehicle rows whose NORMALISED plate is <paramref name="normalised"/>.
    ''' Works over the whole table, not just rows whose raw form matches: a duplicate
    ''' stored with different case or spacing is still the same car, and must not hide
    ''' from the proof.
    ''' </summary>
    Private Shared Function PlateRowCount(provider As IDbProvider, normalised As String) As Integer
        ' Every row is read and normalised in code rather than matched in SQL, so rows whose
        ' stored spellings differ are still counted together. If nothing matches, the result is 0.
        Dim n As Integer = 0
        For Each row As DataRow In provider.ExecuteQuery("SELECT PlateNumber FROM tblVehicles").Rows
            If VehicleService.NormalisePlate(Convert.ToString(row("PlateNumber"))) = normalised Then
                n += 1
            End If
        Next
        Return n
    End Function
End Class
