''' <summary>
''' Migration 009's deploy backfill -- the first workflow unit's on-upgrade
''' requirement (STR Appendix B): every EXISTING job becomes exactly one
''' segment mapping the job's own status, so no job ever loses its lifecycle
''' when the segment-keyed workflow lands. Migrations 1-8 are applied, pre-segment
''' jobs are seeded directly here, then the segment unit is applied and the
''' backfill is asserted (one segment per job).
''' </summary>
Public NotInheritable Class MigrationBackfillTest
    Inherits TestSuiteBase

    Public Overrides ReadOnly Property Name As String
        Get
            Return "MigrationBackfill"
        End Get
    End Property

    ''' <summary>
    ''' The order is required. Migrations up to version 8 run first, jobs are inserted next, and
    ''' migration 009 runs last. If 009 ran before the inserts, the backfill would find no jobs
    ''' and the checks would prove nothing.
    ''' </summary>
    Protected Overrides Sub RunChecks(provider As IDbProvider)

        ' Start from the real-world upgrade state: every migration up to and
        ' including the last pre-segment one, with jobs already in place.
        For Each m In MigrationCatalogue.All()
            ' Only migrations with Version ≤ 8 are applied, leaving the database without the
            ' segment schema.
            If m.Version <= 8 Then m.Apply(provider)
        Next

        Dim customerId = New CustomerRepository(provider).Insert(New Customer() With {.FullName = "Backfill Cust", .PhoneNumber = "08031234567", .CustomerType = "Individual"})
        Dim vehicleId = New VehicleRepository(provider).Insert(New Vehicle() With {.CustomerId = customerId, .PlateNumber = "BKF-001-AA"})

        Dim jobRepo As New JobCardRepository(provider)
        ' One timestamp is used for every date, so the fixture does not depend on timing
        ' between inserts.
        Dim nowText = DateTime.UtcNow.ToString("o")
        ' The three jobs cover three status mappings: Closed → Completed, Cancelled →
        ' Cancelled and WorkInProgress → InProgress. The cancelled job has no JobCategory and
        ' no cancel reason of its own.
        Dim closedId = jobRepo.Insert(New JobCard() With {.CustomerId = customerId, .VehicleId = vehicleId, .CustomerComplaint = "Closed job", .Priority = "Normal", .JobCategory = "Battery", .CurrentStatus = "Closed", .DateOpened = nowText, .DateClosed = nowText})
        Dim cancelledId = jobRepo.Insert(New JobCard() With {.CustomerId = customerId, .VehicleId = vehicleId, .CustomerComplaint = "Cancelled job", .Priority = "Normal", .CurrentStatus = "Cancelled", .DateOpened = nowText})
        Dim liveId = jobRepo.Insert(New JobCard() With {.CustomerId = customerId, .VehicleId = vehicleId, .CustomerComplaint = "Live job", .Priority = "Normal", .JobCategory = "Diagnostics", .CurrentStatus = "WorkInProgress", .DateOpened = nowText})

        ' Confirms the fixture before the backfill, so the later count of 3 can only come from
        ' the backfill.
        Check(Convert.ToInt32(provider.ExecuteScalar("SELECT COUNT(*) FROM tblJobCards")) = 3, "backfill fixture: 3 pre-segment jobs exist")

        ' Apply the segment unit: schema (migration 009) + the deploy backfill.
        Call New Migration009_JobSegments().Apply(provider)

        Dim segRepo As New JobSegmentRepository(provider)
        ' A total of 3 segments for 3 jobs, together with one segment per job below, leaves no
        ' room for duplicates.
        Check(Convert.ToInt32(provider.ExecuteScalar("SELECT COUNT(*) FROM tblJobSegments")) = 3, "backfill: exactly one segment per existing job (3)")

        Dim closedSegs = segRepo.ListByJob(closedId)
        ' Each job's single segment must be numbered 1.
        Check(closedSegs.Count = 1 AndAlso closedSegs(0).SegmentNumber = 1, "backfill: the closed job gets Segment 1")
        Check(closedSegs(0).SegmentStatus = "Completed", "backfill: a Closed job maps to a Completed segment")
        Check(closedSegs(0).Title = "Battery", "backfill: the segment title comes from the job category")

        Dim cancelledSegs = segRepo.ListByJob(cancelledId)
        Check(cancelledSegs(0).SegmentStatus = "Cancelled", "backfill: a Cancelled job maps to a Cancelled segment")
        ' The job supplied no reason, so any non-empty reason here was filled in during the
        ' backfill.
        Check(Not String.IsNullOrEmpty(cancelledSegs(0).CancelReason), "backfill: a cancelled backfilled segment carries a reason")

        Dim liveSegs = segRepo.ListByJob(liveId)
        Check(liveSegs(0).SegmentStatus = "InProgress", "backfill: a live job maps to an InProgress segment")
        Check(liveSegs(0).Title = "Diagnostics", "backfill: the live segment title comes from the job category")

        'No dangling segment -> job reference, and no duplicates.
        Check(Convert.ToInt32(provider.ExecuteScalar("SELECT COUNT(*) FROM tblJobSegments s WHERE NOT EXISTS (SELECT 1 FROM tblJobCards j WHERE j.JobCardId = s.JobCardId)")) = 0, "backfill: no dangling segment -> job FK")

    End Sub

End Class
