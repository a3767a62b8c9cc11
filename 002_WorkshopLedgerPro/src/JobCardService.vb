Imports System.Data

''' <summary>
''' The only legitimate way to move a job card through its lifecycle. A raw
''' UPDATE on the status column can skip stages; this enforces the allowed
''' moves and writes a status-history row for every transition.
'''
''' Status enumeration (the string constants below are the canonical values):
'''
'''   Opened ──► AwaitingInspection ──► InspectionInProgress ──► AwaitingApproval
'''          ──► AwaitingParts ──► WorkInProgress ──► QualityCheck
'''          ──► ReadyForDelivery ──► Delivered ──► Completed ──► Invoiced ──► Closed
'''
''' "Invoiced" is reached automatically, not by a status change: when an
''' invoice is issued from a job card (<see cref="CanInvoiceFrom"/> lists the
''' source states) <see cref="MarkInvoiced"/> advances it to Invoiced inside the
''' same transaction. A move to "Closed" or "Cancelled" is refused while the job
''' still has uninvoiced work-in-progress, unless it is written off with a reason.
''' Any status before "Delivered" may move to "Cancelled".
'''
''' Every child segment moves Open → InProgress → Completed (terminal) /
''' Cancelled (terminal-with-reason). <see cref="JobSegmentService.CompleteSingleSegment"/> /
''' <see cref="JobSegmentService.CascadeCancel"/> keep the segments in step with the
''' parent job (segments complete with their job / get cancelled with it).
''' </summary>
Public Class JobCardService
    ''' <summary>
    ''' The status strings below are compared through Same or an ordinal ignore-case equals
    ''' everywhere in this class, so letter case never decides a match.
    ''' </summary>
    Public Const Opened As String = "Opened"
    Public Const AwaitingInspection As String = "AwaitingInspection"
    Public Const InspectionInProgress As String = "InspectionInProgress"
    Public Const AwaitingApproval As String = "AwaitingApproval"
    Public Const AwaitingParts As String = "AwaitingParts"
    Public Const WorkInProgress As String = "WorkInProgress"
    Public Const QualityCheck As String = "QualityCheck"
    Public Const ReadyForDelivery As String = "ReadyForDelivery"
    Public Const Delivered As String = "Delivered"
    Public Const Completed As String = "Completed"
    Public Const Invoiced As String = "Invoiced"
    Public Const Closed As String = "Closed"
    ''' <summary>
    ''' Cancelled is not in Chain, so IndexInChain returns -1 for it and AllowedTransitions
    ''' gives a cancelled job no moves at all.
    ''' </summary>
    Public Const Cancelled As String = "Cancelled"

    ''' <summary>
    ''' _db runs the multi-row writes as one unit: the new job with its first history row and
    ''' initial segment, and the WIP write-off posted by ChangeStatus.
    ''' </summary>
    Private ReadOnly _db As IDbProvider
    Private ReadOnly _jobs As JobCardRepository
    Private ReadOnly _audit As AuditRepository
    ''' <summary>
    ''' _cost supplies the job's uninvoiced balance and posts the write-off used by the
    ''' close/cancel gate in ChangeStatus.
    ''' </summary>
    Private ReadOnly _cost As JobCostService
    Private ReadOnly _segments As JobSegmentService
    Private ReadOnly _techs As TechnicianRepository
    ''' <summary>
    ''' _invoices is consulted only to decide whether a move to Closed is recorded as a close
    ''' without an invoice.
    ''' </summary>
    Private ReadOnly _invoices As InvoiceRepository

    ''' <summary>
    ''' Audit event written when a job is closed while it has no non-void
    ''' invoice. The row records the WIP balance at close and any write-off reason.
    ''' </summary>
    Public Const ClosedWithoutInvoiceEvent As String = "Job.ClosedWithoutInvoice"

    ''' Canonical status values in chain order (see the lifecycle diagram in the
    ''' class remarks). The single source of truth — no UI should hand-roll these.
    Public Shared ReadOnly Chain As String() = {
        Opened, AwaitingInspection, InspectionInProgress, AwaitingApproval, AwaitingParts,
        WorkInProgress, QualityCheck, ReadyForDelivery, Delivered, Completed, Invoiced, Closed}

    ''' <summary>
    ''' CreateJob matches against this list with Array.IndexOf, an exact case-sensitive
    ''' comparison, so "normal" or a null priority is rejected.
    ''' </summary>
    Public Shared ReadOnly Priorities As String() = {"Low", "Normal", "High", "Urgent"}

    ''' <summary>
    ''' The canonical move authority: the set of statuses a job with this
    ''' current status may move to. Empty for a status outside the chain
    ''' (such as <see cref="Cancelled"/>) and for <see cref="Closed"/>.
    '''
    ''' <para>Forward from each status:
    ''' <list type="bullet">
    ''' <item><see cref="ReadyForDelivery"/>: <see cref="Delivered"/>.</item>
    ''' <item><see cref="Delivered"/>: <see cref="Completed"/> or <see cref="Closed"/>.</item>
    ''' <item><see cref="Completed"/>: <see cref="Closed"/>.</item>
    ''' <item><see cref="Invoiced"/>: <see cref="Delivered"/> or <see cref="Closed"/>.</item>
    ''' <item><see cref="Closed"/>: none.</item>
    ''' <item>Any other status: the next status in the chain.</item>
    ''' </list>
    ''' Every status before <see cref="Delivered"/> may also move to <see cref="Cancelled"/>.</para>
    ''' </summary>
    Public Shared Function AllowedTransitions(fromStatus As String) As List(Of String)
        ' A new list is built on every call, so a caller may change the result without
        ' affecting later calls.
        Dim targets As New List(Of String)
        ' i is the status's position in Chain. Example: AwaitingParts gives 4, so the last
        ' branch adds Chain(5), WorkInProgress, and because 4 is below Delivered's index 8,
        ' Cancelled is added too.
        Dim i As Integer = IndexInChain(fromStatus)
        ' Any status outside the chain ends here with no targets: Cancelled, null or a
        ' misspelling.
        If i < 0 Then Return targets

        If Same(fromStatus, ReadyForDelivery) Then
            ' A ready vehicle can only be handed over.
            targets.Add(Delivered)
        ElseIf Same(fromStatus, Delivered) Then
            targets.Add(Completed)
            targets.Add(Closed)
        ElseIf Same(fromStatus, Completed) Then
            targets.Add(Closed)
        ElseIf Same(fromStatus, Invoiced) Then
            ' An invoiced job may go back to Delivered or be closed.
            targets.Add(Delivered)
            targets.Add(Closed)
        ElseIf Not Same(fromStatus, Closed) AndAlso i < Chain.Length - 1 Then
            ' Every other status: the next step in the chain.
            targets.Add(Chain(i + 1))
        End If

        ' Cancelling is allowed from every status before Delivered.
        If i < IndexInChain(Delivered) Then targets.Add(Cancelled)

        ' Full results: ReadyForDelivery (index 7) gives Delivered and Cancelled; Delivered
        ' (8) gives Completed and Closed with no Cancelled; Closed (11) gives an empty list.
        Return targets
    End Function

    ''' <summary>An invoice may only be raised from a job that is
    ''' <see cref="ReadyForDelivery"/>, <see cref="Delivered"/> or
    ''' <see cref="Completed"/>.</summary>
    Public Shared Function CanInvoiceFrom(fromStatus As String) As Boolean
        ' Only these three statuses qualify, so MarkInvoiced does nothing for a job that is
        ' already Invoiced, Closed, or earlier in the chain.
        Return Same(fromStatus, ReadyForDelivery) OrElse
               Same(fromStatus, Delivered) OrElse
               Same(fromStatus, Completed)
    End Function

    ''' <summary>
    ''' A null argument equals only another null, so a null status never matches any constant.
    ''' </summary>
    Private Shared Function Same(a As String, b As String) As Boolean
        Return String.Equals(a, b, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>Boolean convenience over <see cref="AllowedTransitions"/>.</summary>
    Public Shared Function CanTransition(fromStatus As String, toStatus As String) As Boolean
        ' The allowed list is rebuilt on each call and the first case-insensitive match
        ' returns True, so an unknown fromStatus always yields False.
        For Each target In AllowedTransitions(fromStatus)
            If String.Equals(target, toStatus, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Linear scan of the twelve-entry chain; AllowedTransitions treats -1 as "no moves".
    ''' </summary>
    Private Shared Function IndexInChain(status As String) As Integer
        For i As Integer = 0 To Chain.Length - 1
            If String.Equals(Chain(i), status, StringComparison.OrdinalIgnoreCase) Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Every repository and service here is built on the same provider, so they all read and
    ''' write the same database.
    ''' </summary>
    Public Sub New(provider As IDbProvider)
        _db = provider
        _jobs = New JobCardRepository(provider)
        _audit = New AuditRepository(provider)
        _cost = New JobCostService(provider)
        _segments = New JobSegmentService(provider)
        _techs = New TechnicianRepository(provider)
        _invoices = New InvoiceRepository(provider)
    End Sub

    ''' <summary>Opens a new job card. Validation — a required complaint and a
    ''' known priority — lives here, not in the view. The job is inserted with
    ''' <see cref="Opened"/>, the open date stamped if not supplied, and an initial
    ''' status-history row and the initial segment are written.
    ''' <see cref="JobCard.CurrentStatus"/>, <see cref="JobCard.DateOpened"/> and
    ''' <see cref="JobCard.DateClosed"/> are filled here; the other fields are the
    ''' caller's. Returns the new Id.</summary>
    Public Function CreateJob(job As JobCard, actorUserId As Long?, actorName As String) As Long
        ' Trial limit: TrialGuardService refuses a new job card once the
        ' trial's limit is reached. Licensed workshops are unaffected.
        Dim trial As New TrialGuardService(_db, Nothing)
        ' The trial check runs before any validation, so a blocked trial refuses even a
        ' well-formed job and nothing is written.
        trial.EnsureCanCreateJobCard()

        ' The IsNullOrWhiteSpace check rejects a whitespace-only complaint as well as a
        ' missing one.
        If String.IsNullOrWhiteSpace(job.CustomerComplaint) Then _
            Throw New InvalidOperationException("A job card requires the customer's complaint.")

        If Array.IndexOf(Priorities, job.Priority) < 0 Then _
            Throw New InvalidOperationException(
                "Priority must be one of: " & String.Join(", ", Priorities) & ".")

        ' These three fields are set on the caller's object, so afterwards the passed JobCard
        ' shows Opened, its open date and no closed date.
        job.CurrentStatus = Opened
        ' A supplied DateOpened is kept as given; only a null or empty one becomes the current
        ' UTC time in round-trip "o" format.
        If String.IsNullOrEmpty(job.DateOpened) Then job.DateOpened = DateTime.UtcNow.ToString("o")
        job.DateClosed = Nothing

        ' The initial segment carries the assigned technician's name (if assigned).
        Dim firstTechName As String = Nothing
        ' The lookup runs before the transaction. An Id with no matching technician leaves the
        ' name Nothing, but the segment still gets the Id.
        If job.AssignedTechnicianId.HasValue Then
            Dim firstTech = _techs.GetById(job.AssignedTechnicianId.Value)
            If firstTech IsNot Nothing Then firstTechName = firstTech.FullName
        End If

        Dim newId As Long
        ' The job row, its first history row and the initial segment share one transaction, so
        ' either all three are written or none are.
        _db.RunInTransaction(
            Sub(conn As IDbConnection, tx As IDbTransaction)
                ' newId is assigned inside the lambda and read after RunInTransaction returns.
                newId = _jobs.Insert(conn, tx, job)
                _jobs.InsertHistory(conn, tx, New JobStatusHistory() With {
                    .JobCardId = newId, .FromStatus = Nothing, .ToStatus = Opened,
                    .ChangedAt = DateTime.UtcNow.ToString("o"),
                    .ChangedByUserId = actorUserId, .ActorName = actorName,
                    .Note = "Job opened"})
                ' Every job card starts with one initial segment, seeded here
                ' with the job's assigned technician.
                _segments.CreateInitialSegment(conn, tx, newId, job, firstTechName)
            End Sub)

        ' The audit row is written after the transaction has finished, not inside it.
        _audit.Write("Insert", actorName, actorUserId, "JobCard", newId,
                     "Opened job " & job.JobCardNumber, Nothing, Nothing)
        Return newId
    End Function

    ''' <summary>Advances a job to <paramref name="toStatus"/>, enforcing the
    ''' allowed-transition rule. A move to <see cref="Closed"/> or
    ''' <see cref="Cancelled"/> is refused while the job has uninvoiced
    ''' work-in-progress, unless <paramref name="wipWriteOffReason"/> is given, in
    ''' which case the balance is written off first. A move to <see cref="Closed"/>
    ''' or <see cref="Completed"/> is refused while more than one segment exists and
    ''' any is still open; otherwise the single still-open segment is completed with
    ''' the job. When the job is <see cref="Cancelled"/> every non-terminal segment
    ''' is cancelled with it, with <paramref name="note"/> as the reason (falling
    ''' back to "Job cancelled").</summary>
    Public Sub ChangeStatus(jobCardId As Long, toStatus As String,
                            actorUserId As Long?, actorName As String,
                            Optional note As String = Nothing,
                            Optional wipWriteOffReason As String = Nothing)
        ' The job is read fresh, so fromStatus is what is stored now, not what the caller last
        ' displayed.
        Dim job = _jobs.GetById(jobCardId)
        If job Is Nothing Then Throw New InvalidOperationException("Job card not found.")

        ' Invoiced is system-reached (MarkInvoiced), never a status change —
        ' a job cannot be flipped to Invoiced without a real invoice behind it.
        If Same(toStatus, Invoiced) Then
            Throw New InvalidOperationException(
                "A job becomes Invoiced by creating its invoice, not by a status change. " &
                "Create the invoice from job " & job.JobCardNumber &
                " and the status follows automatically.")
        End If

        ' fromStatus is captured before any write and reused in the error text, the history
        ' row and the audit description.
        Dim fromStatus = job.CurrentStatus

        ' Example: a WorkInProgress job asked to go to Delivered fails here, and the message
        ' lists "QualityCheck, Cancelled" as the allowed moves.
        If Not CanTransition(fromStatus, toStatus) Then
            Dim allowed = AllowedTransitions(fromStatus)
            ' The allowed list is empty for Closed, Cancelled or an unknown stored status,
            ' hence the "final state" wording.
            Dim allowedText = If(allowed.Count = 0,
                                 "none (this job is in a final state)",
                                 String.Join(", ", allowed))
            Throw New InvalidOperationException(
                "Cannot move job " & job.JobCardNumber & " from '" & fromStatus &
                "' to '" & toStatus & "'. Allowed next: " & allowedText & ".")
        End If

        ' Close / Complete is segment-gated: a parent with more than one segment
        ' cannot become Completed / Closed while any segment is still open or in
        ' progress. Cancel is NOT gated: all non-terminal segments are cancelled
        ' with it via CascadeCancel below.
        If Same(toStatus, Closed) OrElse Same(toStatus, Completed) Then
            ' NonTerminalTitles lists only segments that are neither completed nor cancelled,
            ' while SegmentCount counts every segment, terminal ones included.
            Dim openTitles = _segments.NonTerminalTitles(jobCardId)
            Dim segCount = _segments.SegmentCount(jobCardId)
            ' Example: three segments with one still open throws "1 of 3 segments still open:
            ' …". A single-segment job with its one segment open passes, because
            ' CompleteSingleSegment completes that segment after the status is written.
            If openTitles.Count > 0 AndAlso segCount > 1 Then
                Throw New InvalidOperationException(
                    "Job " & job.JobCardNumber & " cannot move to " & toStatus & ": " &
                    CStr(openTitles.Count) & " of " & CStr(segCount) &
                    " segments still open: " & String.Join(", ", openTitles) & ".")
            End If
        End If

        ' THE GATE: a job being put into Closed/Cancelled may not still carry
        ' uninvoiced work-in-progress. It must be invoiced out via Create Invoice
        ' (which relieves it), or written off with a reason (audited PostWriteOff
        ' before the status moves).
        If Same(toStatus, Closed) OrElse Same(toStatus, Cancelled) Then
            ' Any non-zero balance trips the gate, negative as well as positive.
            Dim uninvoiced As Decimal = _cost.GetJobBalance(jobCardId)
            ' Example: a balance of 120.5 with no reason throws a message showing "120.50".
            ' With a reason, a write-off of exactly 120.5 is posted before the status moves.
            If uninvoiced <> 0D Then
                If String.IsNullOrWhiteSpace(wipWriteOffReason) Then
                    Throw New InvalidOperationException(
                        "Job " & job.JobCardNumber &
                        " still has uninvoiced work-in-progress of " & uninvoiced.ToString("F2") &
                        ". Invoice the job (which relieves WIP), or a manager must write it off with a reason before " & toStatus.ToLowerInvariant() & ".")
                End If
                ' The write-off commits in its own transaction, ahead of the status update,
                ' history row and audit rows below, which are separate calls.
                _db.RunInTransaction(
                    Sub(conn As IDbConnection, tx As IDbTransaction)
                        _cost.PostWriteOff(conn, tx, jobCardId, uninvoiced,
                                        wipWriteOffReason, actorUserId, actorName)
                    End Sub)
                _audit.Write("Update", actorName, actorUserId, "JobCard", jobCardId,
                             job.JobCardNumber & ": WIP write-off " & uninvoiced.ToString("F2") &
                             " on " & toStatus & " -- " & wipWriteOffReason, Nothing, Nothing)
            End If
        End If

        ' Decided before the status update, from the invoices as they stand at close; only a
        ' move to Closed can set it.
        Dim isForcedClose As Boolean = False
        If Same(toStatus, Closed) Then
            If Not _invoices.HasNonVoidInvoiceForJob(jobCardId) Then
                isForcedClose = True
            End If
        End If

        ' Closing stamps the closed date; every other move keeps the existing one.
        Dim closedDate = If(Same(toStatus, Closed), DateTime.UtcNow.ToString("o"), job.DateClosed)
        ' For every target other than Closed, the job's existing DateClosed is written back
        ' unchanged, so completing or cancelling neither sets nor clears it.
        _jobs.UpdateStatus(jobCardId, toStatus, closedDate)
        ' The caller's note goes onto the history row as given, possibly Nothing; on a cancel
        ' the same note also seeds the segments' cancel reasons below.
        WriteHistory(jobCardId, fromStatus, toStatus, actorUserId, actorName, note)
        _audit.Write("Update", actorName, actorUserId, "JobCard", jobCardId,
                     job.JobCardNumber & ": " & fromStatus & " -> " & toStatus, Nothing, Nothing)

        ' A job closed with no non-void invoice gets a dedicated audit row
        ' recording the WIP balance at close and any write-off reason.
        If isForcedClose Then
            ' The balance is read again after any write-off posted above, so this row reflects
            ' the balance once that write-off is applied.
            Dim postCloseBalance As Decimal = _cost.GetJobBalance(jobCardId)
            _audit.Write(ClosedWithoutInvoiceEvent, actorName, actorUserId,
                         "JobCard", jobCardId,
                         job.JobCardNumber &
                         " closed with NO invoice; WIP balance at close " &
                         postCloseBalance.ToString("F2") &
                         If(String.IsNullOrWhiteSpace(wipWriteOffReason), "",
                         " (after write-off: " & wipWriteOffReason & ")"), Nothing, Nothing)
        End If

        ' Closed / Completed completes the single remaining open segment.
        If Same(toStatus, Closed) OrElse Same(toStatus, Completed) Then
            ' This runs after the job's status is written. Because of the segment gate above,
            ' the job here either has no open segment or has exactly one segment, which this
            ' call completes.
            _segments.CompleteSingleSegment(jobCardId, actorUserId, actorName)
        ElseIf Same(toStatus, Cancelled) Then
            ' Cascade Cancel — no segment survives a cancelled job. (The job's
            ' cancel note seeds each segment's CancelReason.)
            _segments.CascadeCancel(jobCardId, note, actorUserId, actorName)
        End If
    End Sub

    ''' <summary>Marks a job invoiced (<see cref="Invoiced"/>) because its
    ''' invoice was just created. Runs inside the caller's transaction (given its
    ''' connection/transaction) and directly on <see cref="JobCardRepository"/>;
    ''' it writes a status-history row but no audit row. The job's
    ''' <see cref="JobCard.DateClosed"/> is untouched. A no-op if the job is not
    ''' in a status an invoice may be raised from, so a retried/racing invoice
    ''' cannot rewrite history.</summary>
    Friend Sub MarkInvoiced(conn As IDbConnection, tx As IDbTransaction,
                            jobCardId As Long, actorUserId As Long?, actorName As String)
        Dim job = _jobs.GetById(jobCardId)
        If job Is Nothing Then Throw New InvalidOperationException("Job card not found.")
        ' Example: a Delivered job moves to Invoiced, with a history row from Delivered to
        ' Invoiced. A job already Invoiced, or still in WorkInProgress, is left as it is and
        ' nothing is written.
        If CanInvoiceFrom(job.CurrentStatus) Then
            ' The closed date is kept as it is.
            _jobs.UpdateStatus(conn, tx, jobCardId, Invoiced, job.DateClosed)
            ' The history row uses the caller's conn and tx, so it commits or rolls back
            ' together with the invoice.
            _jobs.InsertHistory(conn, tx, New JobStatusHistory() With {
                .JobCardId = jobCardId, .FromStatus = job.CurrentStatus, .ToStatus = Invoiced,
                .ChangedAt = DateTime.UtcNow.ToString("o"),
                .ChangedByUserId = actorUserId, .ActorName = actorName,
                .Note = "Invoice created from job"})
        End If
    End Sub

    ''' <summary>Assigns a technician to a job card — or clears the assignment by
    ''' passing Nothing — and writes an audit row. The job's segments are not
    ''' changed here.</summary>
    Public Sub AssignTechnician(jobCardId As Long, technicianId As Long?,
                                actorUserId As Long?, actorName As String)
        ' The assignment is written whatever the job's current status, and the audit row
        ' follows the repository write.
        _jobs.UpdateAssignedTechnician(jobCardId, technicianId)

        ' Example: technicianId 7 gives "Assigned technician #7"; Nothing gives "Cleared
        ' technician assignment".
        Dim desc As String = If(technicianId.HasValue,
                         "Assigned technician #" & technicianId.Value,
                         "Cleared technician assignment")
        _audit.Write("Update", actorName, actorUserId, "JobCard", jobCardId, desc, Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' Uses the repository overload without a connection or transaction, unlike CreateJob and
    ''' MarkInvoiced, which pass the caller's.
    ''' </summary>
    Private Sub WriteHistory(jobCardId As Long, fromStatus As String, toStatus As String,
                             actorUserId As Long?, actorName As String, note As String)
        _jobs.InsertHistory(New JobStatusHistory() With {
            .JobCardId = jobCardId, .FromStatus = fromStatus, .ToStatus = toStatus,
            .ChangedAt = DateTime.UtcNow.ToString("o"),
            .ChangedByUserId = actorUserId, .ActorName = actorName, .Note = note})
    End Sub
End Class

''' <summary>
''' Workshop price-book business logic (Add / Edit / Deactivate / Reactivate;
''' never a hard delete) for the Price Book, owning validation, writes, and audit.
''' </summary>
Public NotInheritable Class PriceBookService
    Private ReadOnly _repo As ServiceCatalogueRepository
    Private ReadOnly _audit As AuditRepository

    Public Sub New(provider As IDbProvider)
        _repo = New ServiceCatalogueRepository(provider)
        _audit = New AuditRepository(provider)
    End Sub

    ''' <summary>Adds (Id = 0) or edits (Id &lt;&gt; 0) a price-book
    ''' entry after checking that it has a name and a non-negative price.
    ''' Returns the Id.</summary>
    Public Function Save(item As ServiceCatalogueItem,
                         actorUserId As Long?, actorName As String) As Long
        ' A whitespace-only name counts as missing.
        If String.IsNullOrWhiteSpace(item.ServiceName) Then _
            Throw New InvalidOperationException("A price-book entry needs a description.")
        ' A price of exactly zero passes; only a negative price is refused.
        If item.StandardLabourPrice < 0D Then _
            Throw New InvalidOperationException("The default price cannot be negative.")

        ' The Id alone decides insert versus update: any non-zero Id goes to Update.
        Dim isNew = (item.ServiceCatalogueId = 0)
        If isNew Then
            ' The new Id is written back onto the caller's item, so saving the same object
            ' again is treated as an edit.
            item.ServiceCatalogueId = _repo.Insert(item)
        Else
            _repo.Update(item)
        End If
        ' Example description: "Price book added: Oil change @ 45.00", with the price always
        ' shown to two decimals.
        _audit.Write(If(isNew, "Insert", "Update"), actorName, actorUserId,
                     "ServiceCatalogue", item.ServiceCatalogueId,
                     "Price book " & If(isNew, "added", "edited") & ": " & item.ServiceName &
                     " @ " & item.StandardLabourPrice.ToString("F2"), Nothing, Nothing)
        Return item.ServiceCatalogueId
    End Function

    Public Sub Deactivate(serviceCatalogueId As Long,
                          actorUserId As Long?, actorName As String)
        ' The audit row is written after the repository call, with a fixed description that
        ' names no service.
        _repo.Deactivate(serviceCatalogueId)
        _audit.Write("Update", actorName, actorUserId, "ServiceCatalogue", serviceCatalogueId,
                     "Price book entry deactivated", Nothing, Nothing)
    End Sub

    Public Sub Reactivate(serviceCatalogueId As Long,
                          actorUserId As Long?, actorName As String)
        ' Mirrors Deactivate: the repository call first, then an audit row with a fixed
        ' description.
        _repo.Reactivate(serviceCatalogueId)
        _audit.Write("Update", actorName, actorUserId, "ServiceCatalogue", serviceCatalogueId,
                     "Price book entry reactivated", Nothing, Nothing)
    End Sub

End Class
