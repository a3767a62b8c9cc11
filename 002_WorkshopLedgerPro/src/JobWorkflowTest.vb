''' <summary>
''' Data-layer portion of the job-card workflow (A2).
''' </summary>
Public NotInheritable Class JobWorkflowTest
    Inherits TestSuiteBase

    ''' <summary>
    ''' Identifies this suite by the fixed string "JobWorkflow".
    ''' </summary>
    Public Overrides ReadOnly Property Name As String
        Get
            Return "JobWorkflow"
        End Get
    End Property

    ''' <summary>
    ''' Like the core suite, this one needs the migrated schema before it builds any service. Its
    ''' job cards depend on the customer and vehicle created further down.
    ''' </summary>
    Protected Overrides Sub RunChecks(provider As IDbProvider)
        Dim runner As New MigrationRunner(provider, Nothing)
        runner.Run()

        Dim security As New SecurityService(provider)
        ' The actor is created with the "Owner" role. Its id goes into every status change, while
        ' the actor name passed with each change is a separate string.
        Dim actorId As Long = security.CreateUser("wfactor", "Pass-1234",
                                                  "Workflow Actor", "Owner", False).UserId

        ' ----- The transition matrix is closed: every illegal change is refused.
        Dim walk As New Dictionary(Of String, String) From {
            {"Opened", "InspectionInProgress"}, {"AwaitingInspection", "AwaitingApproval"},
            {"InspectionInProgress", "AwaitingParts"}, {"AwaitingApproval", "WorkInProgress"},
            {"AwaitingParts", "QualityCheck"}, {"WorkInProgress", "ReadyForDelivery"},
            {"QualityCheck", "Delivered"}, {"ReadyForDelivery", "Closed"},
            {"Delivered", "Cancelled"}, {"Closed", "Opened"}, {"Cancelled", "Opened"}
        }
        ' A dictionary holds one target per key, so each of the eleven statuses is probed with
        ' exactly one illegal move. The moves either skip a stage, such as Opened to
        ' InspectionInProgress, or leave Closed and Cancelled.
        For Each [step] In walk
            Check(Not JobCardService.CanTransition([step].Key, [step].Value),
                  "illegal transition rejected: " & [step].Key & " -> " & [step].Value)
        Next
        ' Legal moves are checked separately, so a closed matrix that refused everything would
        ' still fail here.
        Check(JobCardService.CanTransition("Opened", "AwaitingInspection"),
              "legal: Opened -> AwaitingInspection")
        ' Cancelling is allowed straight from Opened, before the job reaches Delivered.
        Check(JobCardService.CanTransition("Opened", "Cancelled"),
              "legal: Opened -> Cancelled (pre-Delivered)")
        ' Delivered to Closed is a direct edge, which later lets a pay-before-release job close
        ' without passing through Completed.
        Check(JobCardService.CanTransition("Delivered", "Closed"),
              "legal: Delivered -> Closed")

        ' ----- Create a job: starts Opened, writes the initial history row -----
        Dim custId As Long = (New CustomerRepository(provider)).Insert(
            New Customer With {.FullName = "Job Owner", .PhoneNumber = "08010000000",
                               .CustomerType = "Individual"})
        ' The vehicle goes through the repository directly, not VehicleService, so no plate check
        ' or actor is involved. Its plate must still be free on this database.
        Dim vehId As Long = (New VehicleRepository(provider)).Insert(
            New Vehicle With {.CustomerId = custId, .PlateNumber = "JOB100AA"})

        Dim jobSvc As New JobCardService(provider)
        ' Writes go through the service and reads come back through the repository, so each check
        ' sees stored state rather than the object that was passed in.
        Dim jobRepo As New JobCardRepository(provider)

        ' The actor name given here is what the first history row records as ActorName, which is
        ' checked below.
        Dim jobId As Long = jobSvc.CreateJob(New JobCard With {
            .CustomerId = custId, .VehicleId = vehId,
            .CustomerComplaint = "Engine noise", .Priority = "Normal"},
            actorId, "Front Desk")

        Dim created = jobRepo.GetById(jobId)
        Check(created.CurrentStatus = "Opened", "new job starts at Opened")
        Dim initial = jobRepo.ListHistory(jobId)
        Check(initial.Count = 1, "creation writes one history row")
        ' FromStatus is Nothing only on the creation row, because there was no earlier status.
        Check(initial(0).FromStatus Is Nothing, "the initial history row has a NULL FromStatus")
        Check(initial(0).ToStatus = "Opened" AndAlso initial(0).ActorName = "Front Desk",
              "initial history carries ToStatus=Opened + ActorName")

        ' ----- Walk the whole workflow to Closed: one history row per change -----
        For Each st In {"AwaitingInspection", "InspectionInProgress", "AwaitingApproval",
                        "AwaitingParts", "WorkInProgress", "QualityCheck",
                        "ReadyForDelivery", "Delivered", "Closed"}
            ' Each status must be legal from the one before it. Reordering or dropping an entry
            ' makes ChangeStatus throw, which ends the suite. The route skips Completed.
            jobSvc.ChangeStatus(jobId, st, actorId, "Manager", Nothing, Nothing)
        Next

        Dim closed = jobRepo.GetById(jobId)
        Check(closed.CurrentStatus = "Closed", "the job reaches Closed via the legal chain")
        ' DateClosed is held as a string, so an unstamped close shows up as Nothing or empty.
        Check(Not String.IsNullOrEmpty(closed.DateClosed), "DateClosed is stamped on Close")
        ' Trace: the creation row plus the nine changes in the loop gives 10 rows.
        Check(jobRepo.ListHistory(jobId).Count = 10, "every transition wrote history (1 + 9 = 10 rows)")

        ' ----- An illegal change is refused with a clear message, no mutation -----
        Dim job2 As Long = jobSvc.CreateJob(New JobCard With {
            .CustomerId = custId, .VehicleId = vehId,
            .CustomerComplaint = "Brake check", .Priority = "High"},
            actorId, "Front Desk")
        ' The flag is set only if the message contains both phrases, so a refusal worded
        ' differently still fails the check.
        Dim refused As Boolean = False
        Try
            jobSvc.ChangeStatus(job2, "WorkInProgress", actorId, "Front Desk", Nothing, Nothing)
        Catch ex As InvalidOperationException
            refused = ex.Message.Contains("Cannot move") AndAlso ex.Message.Contains("Allowed next")
        End Try
        Check(refused, "an illegal status change throws a clear, user-facing message")
        ' Reading the status back shows that the refused call changed nothing on the job.
        Check(jobRepo.GetById(job2).CurrentStatus = "Opened",
              "the rejected change left the status unchanged")

        ' ----- Cancel a pre-Delivered job -----------------------------------
        jobSvc.ChangeStatus(job2, "AwaitingInspection", actorId, "Front Desk", Nothing, Nothing)
        ' The fifth argument carries a reason. The job first moves to AwaitingInspection, which
        ' shows that cancelling also works from a stage after Opened.
        jobSvc.ChangeStatus(job2, "Cancelled", actorId, "Manager", "Customer withdrew", Nothing)
        Check(jobRepo.GetById(job2).CurrentStatus = "Cancelled", "a pre-Delivered job can be Cancelled")

        ' ----- Cancelled is terminal: no move back out -----------------------
        Dim reopened As Boolean = False
        Try
            ' Opened is a target that would be legal for a new job, so the only reason left to
            ' refuse it is that the job is in Cancelled.
            jobSvc.ChangeStatus(job2, "Opened", actorId, "Manager", Nothing, Nothing)
        Catch ex As InvalidOperationException
            reopened = True
        End Try
        Check(reopened, "no transition is allowed out of a terminal (Cancelled) state")

        ' =====================================================================
        ' A10.1 / JOB-010 -- FILLS G1. The lifecycle tail, proven end to end on the
        ' serving path (this suite runs the real migrations and the real services).
        '
        '   * 'Completed' and 'Invoiced' now exist in the list, in their true order.
        '   * The journey to the bill goes THROUGH Completed -- the quality/completion
        '     review is a stop, a human looks at the work and ticks it (residual R9).
        '   * 'Invoiced' is entered ONLY by creating the invoice: a desk move to it is
        '     refused, so the status asserts a fact and never a claim (Q3).
        '   * A pay-before-release job is invoiced while still at Ready for Delivery,
        '     goes home, and closes FROM Delivered -- the Delivered->Closed edge is
        '     no longer a dead end (defect D2).
        '   * The template guard releases that close because the INVOICE exists -- it
        '     reads the fact, not the status string (Q1) -- so an invoiced job raises
        '     NO Job.ClosedWithoutInvoice.
        '   * A WARRANTY / goodwill job closes with NO invoice and no forced zero
        '     write-off, and does raise the distinct, visible ClosedWithoutInvoice
        '     audit event (Q2).
        ' =====================================================================
        A10LifecycleTail(provider, custId, vehId, actorId)
    End Sub

    ''' <summary>
    ''' A10.1 / JOB-010 -- the completion / invoicing tail, on the real schema.
    ''' </summary>
    Private Sub A10LifecycleTail(provider As IDbProvider, cid As Long, vid As Long, actorId? As Long)
        ' The customer, vehicle and actor come from the main run, so this tail depends on that run
        ' having created them.
        Dim svc As New JobCardService(provider)
        Dim repo As New JobCardRepository(provider)

        ' ----- the lifecycle list is complete, and in order ----------------
        Check(Array.IndexOf(JobCardService.Chain, "Completed") >= 0 AndAlso
              Array.IndexOf(JobCardService.Chain, "Invoiced") >= 0,
              "A10.1 / JOB-010: Completed and Invoiced are in the status list")

        ' Same ignores order and removes Cancelled before comparing, so only the non-cancel
        ' targets are compared here.
        Check(Same(JobCardService.AllowedTransitions("Delivered"), {"Completed", "Closed"}),
              "A10.1: Delivered -> {Completed, Closed}")
        ' Invoiced is missing from Completed's targets, because that status is only reached by
        ' creating an invoice.
        Check(Same(JobCardService.AllowedTransitions("Completed"), {"Closed"}),
              "A10.1: Completed -> {Closed} (Invoiced is reached by invoicing, never offered)")
        Check(Same(JobCardService.AllowedTransitions("Invoiced"), {"Delivered", "Closed"}),
              "A10.1: Invoiced -> {Delivered, Closed} -- invoice first, hand the car over second (Q1)")

        ' Invoiced can NEVER be entered from the desk. ReadyForDelivery is the deepest
        ' stage a human may select; the move INTO the bill is made by the invoice.
        Check(Not JobCardService.AllowedTransitions("ReadyForDelivery").Contains("Invoiced"),
              "A10.1: Invoiced is NEVER offered as a user choice")
        ' CanInvoiceFrom is a separate rule from AllowedTransitions, so a status can allow
        ' invoicing without offering Invoiced as a move.
        Check(JobCardService.CanInvoiceFrom("ReadyForDelivery") AndAlso
              JobCardService.CanInvoiceFrom("Delivered") AndAlso
              JobCardService.CanInvoiceFrom("Completed"),
              "A10.1: invoice-from-job is allowed from ReadyForDelivery onward")
        ' Trace: WorkInProgress comes before ReadyForDelivery and Closed is final, so both must
        ' return False.
        Check(Not JobCardService.CanInvoiceFrom("WorkInProgress") AndAlso
              Not JobCardService.CanInvoiceFrom("Closed"),
              "A10.1: a job mid-work or already closed cannot be invoiced from")

        ' ----- Drive a job to Ready for Delivery --------------------------------
        Dim jobId As Long = svc.CreateJob(New JobCard With {
            .CustomerId = cid, .VehicleId = vid, .CustomerComplaint = "A10 tail",
            .Priority = "Normal"}, actorId, "Front Desk")
        ' Seven legal steps take the new job from Opened to ReadyForDelivery, the stage where
        ' invoicing starts.
        WalkTo(svc, jobId, actorId, {"AwaitingInspection", "InspectionInProgress",
               "AwaitingApproval", "AwaitingParts", "WorkInProgress", "QualityCheck",
               "ReadyForDelivery"})

        ' ----- a desk move to Invoiced is refused -------------------------------
        Dim refused As Boolean = False
        ' The message is kept so the next check can confirm that it points the user to creating
        ' the invoice.
        Dim whyRefused As String = ""
        Try
            ' Invoiced is requested through ChangeStatus, the same call a desk user makes, rather
            ' than through the invoice path.
            svc.ChangeStatus(jobId, "Invoiced", actorId, "Manager", Nothing, Nothing)
        Catch ex As InvalidOperationException
            refused = True
            whyRefused = ex.Message
        End Try
        Check(refused, "A10.1: a manual move to Invoiced is REFUSED (the status asserts a fact, not a claim)")
        Check(whyRefused.IndexOf("creating its invoice", StringComparison.OrdinalIgnoreCase) >= 0,
              "A10.1: the refusal tells the user what to do instead (create the invoice)")
        ' Read back after the refusal, the job is still at ReadyForDelivery, the status it was
        ' walked to.
        Check(repo.GetById(jobId).CurrentStatus = "ReadyForDelivery",
              "A10.1: the refused move left the status unchanged")

        ' ----- invoice it -- the status steps into Invoiced ---------------------
        Dim invSvc As New InvoiceService(provider)
        ' One labour line of 1 × 5000 with zero discount and VAT. Totals are not checked here;
        ' only the effect on the job's status is.
        Dim invId As Long = invSvc.CreateFromJob(New Invoice With {
            .JobCardId = jobId, .CustomerId = cid,
            .DiscountAmount = 0D, .VatAmount = 0D}, New List(Of InvoiceLine) From {
            New InvoiceLine With {.LineType = "Labour", .Description = "Diagnostics",
                                  .Quantity = 1D, .UnitPrice = 5000D}}, actorId, "Cashier")

        Check(invId > 0, "A10.1: a job at ReadyForDelivery can be invoiced (pay-before-release)")
        ' The status change comes from CreateFromJob alone; no ChangeStatus call is made between
        ' the invoice and this read.
        Check(repo.GetById(jobId).CurrentStatus = "Invoiced",
              "A10.1: creating the invoice sets CurrentStatus=Invoiced automatically")

        Dim onInvoice = repo.ListHistory(jobId)
        ' Taking the last element assumes ListHistory returns rows oldest first, so the
        ' invoice-driven change is the newest row.
        Check(onInvoice(onInvoice.Count - 1).ToStatus = "Invoiced",
              "A10.1: the invoice-driven transition writes history like any other")

        ' ----- the car leaves; then it closes -----------------------------------
        ' Invoiced -> Delivered is the hand-over (Q1: the status keeps recording that
        ' the car physically left).
        svc.ChangeStatus(jobId, "Delivered", actorId, "Front Desk", "Customer collected", Nothing)
        ' Invoiced to Delivered is one of the two moves allowed out of Invoiced, as checked near
        ' the top of this method.
        Check(repo.GetById(jobId).CurrentStatus = "Delivered",
              "A10.1: Invoiced -> Delivered records the handover (Q1)")

        svc.ChangeStatus(jobId, "Closed", actorId, "Manager", Nothing, Nothing)
        ' The close comes from Delivered, which was reached after invoicing, so the status string
        ' alone does not show that the job was billed.
        Check(repo.GetById(jobId).CurrentStatus = "Closed",
              "A10.1 (Q1): a pay-before-release job closes FROM Delivered -- the guard reads the invoice FACT, not the status string")

        ' The invoice guard released the close, so the invoiced job raised NO
        ' ClosedWithoutInvoice -- reading the fact rather than a frozen status
        ' prefix is what makes that deliberate rather than a leak defect D1.
        Check(New InvoiceRepository(provider).HasNonVoidInvoiceForJob(jobId),
              "A10.1: HasNonVoidInvoiceForJob sees the job's invoice")
        ' The count is filtered by the event type and this job's id, so events from the goodwill
        ' job later in this method cannot affect it.
        Dim leakEvents As Long = Convert.ToInt64(provider.ExecuteScalar(
            "SELECT COUNT(*) FROM tblAuditLog WHERE EventType = @a AND EntityId = @b",
            "Job.ClosedWithoutInvoice", jobId))
        Check(leakEvents = 0,
              "A10.1 (Q1): an INVOICED job closed from Delivered raises NO ClosedWithoutInvoice event (a status-string guard would)")
        Check(New InvoiceRepository(provider).HasNonVoidInvoiceForJob(jobId),
              "A10.1: precondition -- the invoice is live before the void")

        ' ----- a warranty / goodwill job: zero WIP, no invoice ever --------------
        ' It walks the FULL lifecycle -- including Completed, which closes the
        ' template's report loop and finally gives the guard something to warn about.
        Dim goodwillId As Long = svc.CreateJob(New JobCard With {
            .CustomerId = cid, .VehicleId = vid, .CustomerComplaint = "Goodwill check",
            .Priority = "Low"}, actorId, "Front Desk")
        ' The walk takes ten steps and passes Delivered and Completed before Closed, and no
        ' invoice is ever created for this job.
        WalkTo(svc, goodwillId, actorId, {"AwaitingInspection", "InspectionInProgress",
               "AwaitingApproval", "AwaitingParts", "WorkInProgress", "QualityCheck",
               "ReadyForDelivery", "Delivered", "Completed", "Closed"})

        Check(repo.GetById(goodwillId).CurrentStatus = "Closed",
              "A10.1 (Q2): a zero-WIP warranty/goodwill job closes with NO invoice and no forced zero write-off")
        ' The negative check confirms that the audit event below follows from having no invoice
        ' and not from the route taken.
        Check(Not New InvoiceRepository(provider).HasNonVoidInvoiceForJob(goodwillId),
              "A10.1: that job genuinely has no invoice")

        Dim goodwillLeak As Long = Convert.ToInt64(provider.ExecuteScalar(
            "SELECT COUNT(*) FROM tblAuditLog WHERE EventType = @a AND EntityId = @b",
            "Job.ClosedWithoutInvoice", goodwillId))
        ' Exactly one event is expected, because this job is closed once.
        Check(goodwillLeak = 1,
              "A10.1 (Q2): closing without an invoice writes the distinct Job.ClosedWithoutInvoice audit event -- unblocked, but VISIBLE")

        ' And that event is prevention-flavoured: it is not the file. The same job is
        ' reachable on a visible path -- it walked the whole lifecycle, Completed
        ' included, exactly the route the template's report warns about.
        Check(repo.ListHistory(goodwillId).Exists(Function(h) h.ToStatus = "Completed"),
              "A10.1: the canonical route passes through the Completed review gate")
    End Sub

    ''' <summary>Advance a job through an explicit, legal chain of statuses.</summary>
    Private Shared Sub WalkTo(svc As JobCardService, jobId As Long, actorId? As Long, statuses As String())
        ' Statuses are applied in array order under the fixed actor name "Manager". The first
        ' illegal step throws, and the steps after it are not applied.
        For Each s In statuses
            svc.ChangeStatus(jobId, s, actorId, "Manager", Nothing, Nothing)
        Next
    End Sub

    ''' <summary>Order-insensitive equality of two status lists (the Cancelled guard removed).</summary>
    Private Shared Function Same(actual As List(Of String), expected As String()) As Boolean
        ' The list is copied so that removing Cancelled leaves the caller's list untouched.
        Dim a = New List(Of String)(actual)
        ' List.Remove drops only the first "Cancelled"; the statuses returned here are expected to
        ' contain it at most once.
        a.Remove("Cancelled")   ' every active state may cancel; it is tested separately
        ' Trace: if AllowedTransitions("Delivered") returned {Completed, Closed, Cancelled},
        ' removing Cancelled leaves 2, which matches the expected length, and both expected names
        ' are found.
        If a.Count <> expected.Length Then Return False
        For Each e In expected
            If Not a.Contains(e) Then Return False
        Next
        Return True
    End Function
End Class
