Imports WorkshopLedgerPro.Licensing

''' <summary>Sprint 12A r3 — Automated suite Workflow UI / Jobs via the FORMS
'''  themselves. Every state transition, segment action, write-off, close and
'''  invoice-offer is reached through <see cref="frmJobCardEdit"/> — the form
'''  carries its OWN state-based gating, so a disabled control, an inline error, or a
'''  changed status is the action under test. JOB-005's photo subtest covers the
'''  image upload + thumbnail in frmJobCardEdit.</summary>
Public NotInheritable Class WorkflowUiTest_Jobs
    Inherits TestSuiteBase

    Public Overrides ReadOnly Property Name As String
        Get
            Return "WorkflowUiJobs"
        End Get
    End Property

    Protected Overrides Sub RunChecks(provider As IDbProvider)
        ' Migrations run first so the job, expense, segment, invoice and audit tables exist
        ' before any row is seeded.
        Call New MigrationRunner(provider, Nothing).Run()
        Dim owner = New SecurityService(provider).CreateUser(
            "wfjobowner", "Pass-1234", "WF Job Owner", "Owner", False)
        ' The id is kept as a Nullable(Of Long) and passed as-is to the expense, segment-form
        ' and invoice calls. SeedJob receives ownerId.Value.
        Dim ownerId = CType(owner.UserId, System.Nullable(Of Long))
        Dim ownerName = owner.FullName
        ' One Owner-role guard, with the costing and expense features switched on, is shared
        ' by every frmJobCardEdit and frmJobs below.
        Dim guard = GuardFor(provider, "Owner")

        ' ==========================================================
        ' JOB-004 — cancel reachable through the form, the cancel reason
        '           recorded on the status history.
        ' ==========================================================
        Dim cancelJobId = SeedJob(provider, ownerId.Value, "Cancel Cust", "WFJOB04A")
        ' Each job check seeds its own customer, vehicle and job with a distinct plate, so the
        ' checks do not disturb one another.
        Dim cancelForm As New frmJobCardEdit(provider, owner, cancelJobId, 0L, 0L, guard)
        ShowHidden(cancelForm)
        Try
            ' TestMoveTo takes the target status, a note and a write-off reason. The job
            ' carries no WIP, so the reason is Nothing and the cancel should still pass with
            ' an empty TestError.
            cancelForm.TestMoveTo("Cancelled", "Customer withdrew the job", Nothing)
            Check(cancelForm.TestCurrentStatus = "Cancelled",
                  "JOB-004: the job is cancelled through the form")
            Check(cancelForm.TestError.Length = 0,
                  "JOB-004: a no-WIP cancel needs no write-off")
            ' HistoryNote reads the note stored on the status-history row for Cancelled, which
            ' must equal the reason typed above.
            Check(HistoryNote(provider, cancelJobId, "Cancelled") = "Customer withdrew the job",
                  "JOB-004: the cancel reason is recorded on the status history")
        Finally
            cancelForm.Close()
            cancelForm.Dispose()
        End Try

        ' ==========================================================
        ' WIP-002 — the write-off prompt through the form: a WIP-carrying job
        '           cannot be cancelled without a reason; with one it proceeds
        '           and the write-off relieves the WIP.
        ' ==========================================================
        Dim wipJobId = SeedJob(provider, ownerId.Value, "WIP Cust", "WFWIP02A")
        ' Recording a 12,000 labour expense against the job is what gives it a WIP balance.
        ' The balance check confirms this before the form is opened.
        Call New ExpenseService(provider).Record(New Expense With {
            .JobCardId = wipJobId, .Amount = 12000D, .Category = "LabourCost",
            .Description = "Diagnostic labour",
            .PaymentMethod = "Cash", .PaidToName = "Workshop"}, ownerId, ownerName)
        Check(New JobCostService(provider).GetJobBalance(wipJobId) = 12000D,
              "WIP-002 fixture: the job carries 12,000 of WIP")
        Dim wipForm As New frmJobCardEdit(provider, owner, wipJobId, 0L, 0L, guard)
        ShowHidden(wipForm)
        Try
            ' The first attempt gives no write-off reason. The job must stay at Opened, the
            ' status a freshly seeded job holds, and the refusal must appear in TestError.
            wipForm.TestMoveTo("Cancelled", "Abandoned", Nothing)
            Check(wipForm.TestCurrentStatus = "Opened",
                  "WIP-002: a WIP-carrying job cannot be cancelled without a write-off reason")
            Check(wipForm.TestError.Length > 0,
                  "WIP-002: the missing-write-off refusal surfaces inline")
            ' The same move with a write-off reason goes through, and the job balance must
            ' fall from 12,000 to 0.
            wipForm.TestMoveTo("Cancelled", "Abandoned", "Manager write-off: unrecoverable")
            Check(wipForm.TestCurrentStatus = "Cancelled",
                  "WIP-002: with a write-off reason the cancel proceeds")
            Check(New JobCostService(provider).GetJobBalance(wipJobId) = 0D,
                  "WIP-002: the write-off relieves the residual WIP to zero")
        Finally
            wipForm.Close()
            wipForm.Dispose()
        End Try

        ' ==========================================================
        ' JOB-005 — image upload + thumbnail on the job form.
        ' ==========================================================
        Dim photoJobId = SeedJob(provider, ownerId.Value, "Photo Cust", "WFJOB05A")
        ' The image is written before the form opens and deleted in the Finally, after the
        ' form has been disposed.
        Dim photoFile = WriteTempImage()
        Dim photoForm As New frmJobCardEdit(provider, owner, photoJobId, 0L, 0L, guard)
        ShowHidden(photoForm)
        Try
            Check(photoForm.TestPhotoCount = 0, "JOB-005: a fresh job shows no photo tiles")
            photoForm.TestAddPhoto(photoFile)
            Check(photoForm.TestPhotoCount = 1,
                  "JOB-005: an added photo appears as a thumbnail tile")
        Finally
            photoForm.Close()
            photoForm.Dispose()
            DeleteQuietly(photoFile)
        End Try

        ' ==========================================================
        ' JOB-007 — the Today's Jobs work-list: shows today's jobs by
        '           default, the status filter widens it to every job.
        ' ==========================================================
        Dim oldCustId = New CustomerRepository(provider).Insert(New Customer With {
            .FullName = "Old Cust", .PhoneNumber = "08030000009", .CustomerType = "Individual"})
        Dim oldPlate = New VehicleRepository(provider).Insert(
            New Vehicle With {.CustomerId = oldCustId, .PlateNumber = "WFOLD01A"})
        Dim jobSvc = New JobCardService(provider)
        Dim yesterday = New JobCard With {.CustomerId = oldCustId, .VehicleId = oldPlate,
                                          .CustomerComplaint = "Old job", .Priority = "Normal"}
        ' DateOpened is set to one day earlier, in round-trip "o" format, before CreateJob.
        ' This makes it the only job dated outside today in this run.
        yesterday.DateOpened = DateTime.UtcNow.AddDays(-1).ToString("o")
        jobSvc.CreateJob(yesterday, ownerId.Value, "Front Desk")

        Dim todayCount As Integer
        ' The True argument opens the Today's Jobs view. The jobs seeded earlier in this run
        ' were opened today, so at least one row is expected.
        Dim fj As New frmJobs(provider, owner, guard, True)
        ShowHidden(fj)
        Try
            fj.TestInit()
            ' todayCount keeps the today-only total for the comparison on the second form.
            todayCount = fj.TestRowCount
            Check(todayCount >= 1, "JOB-007: the Today's Jobs view lists jobs opened today")
        Finally
            fj.Close()
            fj.Dispose()
        End Try
        Dim fjAll As New frmJobs(provider, owner, guard, False)
        ShowHidden(fjAll)
        Try
            ' Switching the status filter to "(all)" must add exactly one row, the job from
            ' yesterday. For example, 5 today-only rows must become 6.
            fjAll.TestStatusFilter = "(all)"
            Check(fjAll.TestRowCount = todayCount + 1,
                  "JOB-007: dropping the today filter reveals exactly the one job opened yesterday")
        Finally
            fjAll.Close()
            fjAll.Dispose()
        End Try

        ' ==========================================================
        ' JOB-008 — segments on ONE job card: create through the form (add /
        '           complete / cancel), reason-to-cancel enforced by the form.
        ' ==========================================================
        Dim techRepo = New TechnicianRepository(provider)
        techRepo.Insert(New Technician With {.FullName = "Seg Tech A", .IsActive = True})
        ' Only Seg Tech B's id is kept, converted to Long, for assignment to the added
        ' segment.
        Dim techBId = CType(
            techRepo.Insert(New Technician With {.FullName = "Seg Tech B", .IsActive = True}), Long)

        Dim segJobId = SeedJob(provider, ownerId.Value, "Seg Cust", "WFJOB08A")
        Dim segForm As New frmJobCardEdit(provider, owner, segJobId, 0L, 0L, guard)
        ShowHidden(segForm)
        Try
            ' No segment has been added yet; the one counted here was created with the job.
            Check(segForm.TestSegmentCount = 1,
                  "JOB-008: a new job auto-creates Segment 1 (single-segment shop unchanged)")

            ' ADD through the form — the SECOND segment of the job.
            Dim sf As New frmJobSegmentEdit(provider, segJobId, 0L, ownerId, ownerName)
            ShowHidden(sf)
            Try
                sf.TestInit()
                sf.TestTitle = "AC check"
                sf.TestSetTechnician(techBId)
                Check(sf.TestSave() > 0, "JOB-008: a 2nd segment is added through the segment form")
            Finally
                sf.Close()
                sf.Dispose()
            End Try

            Check(segForm.TestSegmentCount = 2, "JOB-008: the job now has two segments")
            ' ids(0) is the segment created with the job and ids(1) is "AC check". This order
            ' is what lets the close block below name "AC check" once ids(0) has been
            ' completed.
            Dim ids = segForm.TestSegmentIds
            ' CANCEL: reason-to-cancel enforced through the form.
            Check(ThrowsAny(Sub() segForm.TestCancelSegment(ids(0), "")),
                  "JOB-008: cancelling a segment without a reason is refused")
            ' COMPLETE through the form.
            segForm.TestCompleteSegment(ids(0))
            Check(segForm.TestSegmentStatus(ids(0)) = "Completed",
                  "JOB-008: a segment completes through the form")

            ' ==========================================================
            ' JOB-009 — close reachable through the form; blocked while any
            '           segment is still non-terminal, the block naming it.
            ' ==========================================================
            ' Walk the job to Delivered THROUGH THE FORM (the transition buttons
            ' are the operator's route there).
            WalkToDelivered(segForm)
            ' Closing while ids(1) is still open must leave the job at Delivered, and the
            ' error text must contain that segment's title.
            segForm.TestMoveTo("Closed", Nothing, Nothing)
            Check(segForm.TestCurrentStatus = "Delivered",
                  "JOB-009: the job cannot close while a segment is non-terminal")
            Check(segForm.TestError.Contains("AC check"), "JOB-009: the close block NAMES the open segment")
            ' The same refused close, with WIP on the job and a write-off reason, writes nothing off.
            Dim costs As New JobCostService(provider)
            provider.RunInTransaction(Sub(conn, tx) costs.PostJobExpense(conn, tx, segJobId, 500D, Nothing, ownerId, ownerName))
            segForm.TestMoveTo("Closed", Nothing, "Goodwill")
            Check(costs.GetJobBalance(segJobId) = 500D, "JOB-009: a close refused for an open segment leaves the WIP unwritten-off")
            provider.RunInTransaction(Sub(conn, tx) costs.PostJobExpenseReversal(conn, tx, segJobId, 500D, Nothing, ownerId, ownerName))

            ' Complete the remaining segment through the form, close goes through.
            segForm.TestCompleteSegment(ids(1))
            segForm.TestMoveTo("Closed", Nothing, Nothing)
            Check(segForm.TestCurrentStatus = "Closed",
                  "JOB-008: the job closes once every segment is terminal")
        Finally
            segForm.Close()
            segForm.Dispose()
        End Try

        ' single-segment regression THROUGH THE FORM: a minimal job's segment is
        ' auto-created — no extra clicks: Delivered -> close works and
        ' auto-completes the segment.
        Dim soloJobId = SeedJob(provider, ownerId.Value, "Solo Cust", "WFJOB08B")
        Dim soloForm As New frmJobCardEdit(provider, owner, soloJobId, 0L, 0L, guard)
        ShowHidden(soloForm)
        Try
            Check(soloForm.TestSegmentCount = 1,
                  "single-segment: exactly one auto-segment, no extra UI")
            ' The job created with only its automatic segment goes through the same walk.
            ' Closing it should complete that segment without any separate segment action.
            WalkToDelivered(soloForm)
            soloForm.TestMoveTo("Closed", Nothing, Nothing)
            Check(soloForm.TestCurrentStatus = "Closed",
                  "single-segment: open->close exactly as today (zero extra clicks)")
            Check(soloForm.TestSegmentStatus(soloForm.TestSegmentIds(0)) = "Completed",
                  "single-segment: the sole segment auto-completes on close")
        Finally
            soloForm.Close()
            soloForm.Dispose()
        End Try

        ' ==========================================================
        ' JOB-010 — the completion-to-invoice TAIL is reachable through the
        '           form: reach ReadyForDelivery through the form; the invoice
        '           button enabled at ReadyForDelivery, the Invoiced status
        '           offered on no manual button; Invoiced offers Delivered and
        '           Closed; the handover through the form.
        ' ==========================================================
        Dim tailJobId = SeedJob(provider, ownerId.Value, "Tail Cust", "WFTAIL01")
        Dim tailForm As New frmJobCardEdit(provider, owner, tailJobId, 0L, 0L, guard)
        ShowHidden(tailForm)
        Try
            ' Walk to ReadyForDelivery via buttons — no seeded status.
            For Each nextStatus In {"AwaitingInspection", "InspectionInProgress",
                                    "AwaitingApproval", "AwaitingParts", "WorkInProgress",
                                    "QualityCheck", "ReadyForDelivery"}
                tailForm.TestMoveTo(nextStatus, Nothing, Nothing)
            Next
            Check(tailForm.TestCurrentStatus = "ReadyForDelivery",
                  "JOB-010: the job reaches ReadyForDelivery through the form")
            ' At ReadyForDelivery the invoice button must be enabled, while Invoiced must be
            ' absent from the transitions offered for manual moves.
            Check(tailForm.TestInvoiceEnabled,
                  "JOB-010: the 'Invoice job' button is enabled at ReadyForDelivery (the billing door the form opens)")
            Check(Not tailForm.TestOfferedTransitions.Contains("Invoiced"),
                  "JOB-010: the form never offers 'Invoiced' as a manual transition (a fact, not a choice)")
        Finally
            tailForm.Close()
            tailForm.Dispose()
        End Try

        ' Bill it through the invoice service.
        Dim tailInvId = New InvoiceService(provider).CreateFromJob(
            New Invoice With {.JobCardId = tailJobId,
                              .CustomerId = CType(
                                  (New JobCardRepository(provider)).GetById(tailJobId).CustomerId, Long),
                              .DiscountAmount = 0D, .VatAmount = 0D},
            New List(Of InvoiceLine) From {
                New InvoiceLine With {.LineType = "Labour", .Description = "Diagnostics",
                                      .Quantity = 1D, .UnitPrice = 5000D}},
            ownerId, ownerName)
        Check(tailInvId > 0, "JOB-010 fixture: the job is invoiced (now Invoiced)")

        ' A new form is opened after invoicing so it loads the job's status from the database,
        ' where the invoice left it at Invoiced.
        Dim paidForm As New frmJobCardEdit(provider, owner, tailJobId, 0L, 0L, guard)
        ShowHidden(paidForm)
        Try
            Check(paidForm.TestCurrentStatus = "Invoiced",
                  "JOB-010: creating the invoice left the job Invoiced")
            Check(paidForm.TestOfferedTransitions.Contains("Delivered") AndAlso
                  paidForm.TestOfferedTransitions.Contains("Closed"),
                  "JOB-010: at Invoiced the form offers Delivered (handover) and Closed")
            ' Pay-before-release: the handover through the form.
            paidForm.TestMoveTo("Delivered", "Customer collected", Nothing)
            Check(paidForm.TestCurrentStatus = "Delivered",
                  "JOB-010: Invoiced -> Delivered records the handover through the form (pay-before-release)")
            paidForm.TestMoveTo("Closed", Nothing, Nothing)
            Check(paidForm.TestCurrentStatus = "Closed",
                  "JOB-010: a pay-before-release job closes FROM Delivered through the form")
        Finally
            paidForm.Close()
            paidForm.Dispose()
        End Try

        ' The audit log must hold no Job.ClosedWithoutInvoice event for this job, because it
        ' was invoiced before being closed.
        Check(Convert.ToInt64(provider.ExecuteScalar(
                  "SELECT COUNT(*) FROM tblAuditLog WHERE EventType = @a AND EntityId = @b",
                  "Job.ClosedWithoutInvoice", tailJobId)) = 0,
              "JOB-010: an invoiced job closed from Delivered raises no ClosedWithoutInvoice event")

    End Sub

    Private Shared Sub WalkToDelivered(mj As frmJobCardEdit)
        ' Requests every Chain entry from index 1 to the second-to-last: the first entry and
        ' the final one are skipped. For example, with a chain of length 5 the loop moves to
        ' entries 1, 2 and 3. Callers then request Closed themselves.
        For p = 1 To JobCardService.Chain.Length - 2
            mj.TestMoveTo(JobCardService.Chain(p), Nothing, Nothing)
        Next
    End Sub

    ''' <summary>
    ''' Any exception type at all counts as a refusal. A normal return gives False.
    ''' </summary>
    Private Shared Function ThrowsAny(action As System.Action) As Boolean
        Try
            action()
            Return False
        Catch ex As Exception
            Return True
        End Try
    End Function

    Private Shared Sub ShowHidden(f As Form)
        ' Opacity 0 and no taskbar entry keep the form out of sight. Show still creates the
        ' handle and runs Load.
        f.Opacity = 0
        f.ShowInTaskbar = False
        f.Show()
        ' DoEvents processes the messages queued by Show, such as the Shown event, before the
        ' test reads or drives the form.
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Builds a licence context with four named features and SQLite deployment allowed. The
    ''' permissions for the given role are loaded from the database.
    ''' </summary>
    Private Shared Function GuardFor(provider As IDbProvider, role As String) As AccessGuard
        Dim ctx As New Syrara.Licensing.LicenseContext()
        ctx.Features.Add("EXPENSES_TRACKING")
        ctx.Features.Add("REPORTS_FINANCIAL")
        ctx.Features.Add("STOCK_ISSUE_TO_JOB")
        ctx.Features.Add("JOB_COSTING_WIP")
        ctx.Deployment("allow_sqlite") = True
        Return New AccessGuard(New Syrara.Licensing.FeatureGate(ctx), PermissionChecker.Load(provider), role)
    End Function

    Private Shared Function SeedJob(provider As IDbProvider, actorId As Long,
                                    ownerName As String, plate As String) As Long
        ' Every seeded customer gets the same phone number. Only the name and plate vary, and
        ' callers pass a distinct plate for each job.
        Dim custId = New CustomerRepository(provider).Insert(New Customer With {
            .FullName = ownerName, .PhoneNumber = "08030000000", .CustomerType = "Individual"})
        Dim vehId = New VehicleRepository(provider).Insert(
            New Vehicle With {.CustomerId = custId, .PlateNumber = plate})
        ' Returns the new job id from CreateJob, with the actor id supplied by the caller and
        ' the actor name "Front Desk".
        Return New JobCardService(provider).CreateJob(
            New JobCard With {.CustomerId = custId, .VehicleId = vehId,
                              .CustomerComplaint = "Job", .Priority = "Normal"},
            actorId, "Front Desk")
    End Function

    Private Shared Function HistoryNote(provider As IDbProvider, jobCardId As Long,
                                        toStatus As String) As String
        ' Sorting by JobStatusHistoryId descending puts the newest history row for that status
        ' first, so that row's note is the one returned.
        Dim n = provider.ExecuteScalar(
            "SELECT Note FROM tblJobStatusHistory WHERE JobCardId = @a AND ToStatus = @b " &
            "ORDER BY JobStatusHistoryId DESC", jobCardId, toStatus)
        ' No row, or a null Note, becomes an empty string, so callers can compare with =
        ' without handling Nothing.
        If n Is Nothing OrElse TypeOf n Is DBNull Then Return ""
        Return Convert.ToString(n)
    End Function

    Private Shared Function WriteTempImage() As String
        ' A GUID in "N" format gives each run its own file name in the temp folder, so
        ' repeated runs do not collide.
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "wlp_jobphoto_" & Guid.NewGuid().ToString("N") & ".png")
        ' An 8×8 blank bitmap saved as PNG gives a valid image file. The Using block disposes
        ' the bitmap once it has been saved.
        Using bmp As New System.Drawing.Bitmap(8, 8)
            bmp.Save(path, System.Drawing.Imaging.ImageFormat.Png)
        End Using
        Return path
    End Function

    Private Shared Sub DeleteQuietly(filePath As String)
        ' Deletion failures are swallowed so that cleanup in a Finally cannot replace the
        ' outcome of the checks.
        Try
            IO.File.Delete(filePath)
        Catch
            ' best-effort cleanup
        End Try
    End Sub

End Class
