Imports System.Data

''' <summary>
''' Segments — the child operations of a job card. Every segment has its own
''' title, assigned technician, status and dates; a job card starts with exactly
''' one initial segment, and more can be added later.
'''
''' A segment's status moves forward through Open → InProgress →
''' Completed (terminal) / Cancelled (terminal-with-reason) and never leaves a
''' terminal state. Every segment write is audited.
'''
''' Invoicing stays at job-card level: one job card, however many segments it
''' has, produces one invoice.
''' </summary>
Public NotInheritable Class JobSegmentService
    ''' <summary>
    ''' Statuses lists these in chain order. Completed and Cancelled are the end states that
    ''' SetStatus will not move a segment out of.
    ''' </summary>
    Public Const Open As String = "Open"
    Public Const InProgress As String = "InProgress"
    Public Const Completed As String = "Completed"
    Public Const Cancelled As String = "Cancelled"

    Public Shared ReadOnly Statuses As String() = {Open, InProgress, Completed, Cancelled}

    ''' <summary>
    ''' _db is used only to build the ChargeSealGuard in AddSegment.
    ''' </summary>
    Private ReadOnly _db As IDbProvider
    Private ReadOnly _segments As JobSegmentRepository
    Private ReadOnly _audit As AuditRepository

    Public Sub New(provider As IDbProvider)
        _db = provider
        _segments = New JobSegmentRepository(provider)
        _audit = New AuditRepository(provider)
    End Sub

    ''' <summary>Creates the job card's INITIAL segment inside the job-card insert transaction
    ''' — every job card starts with exactly one segment.
    ''' Derived from the job row: Title from the job category (fallback
    ''' "General"), Description from the complaint, assigned technician and
    ''' date opened copied over, status Open. Returns the new
    ''' JobSegmentId. Called by <see cref="JobCardService.CreateJob"/>.</summary>
    Public Function CreateInitialSegment(conn As IDbConnection, tx As IDbTransaction,
                                         jobCardId As Long, job As JobCard,
                                         technicianName As String) As Long
        ' SegmentNumber is always 1 here. The segment copies the job's DateOpened instead of
        ' taking a new timestamp, so the two open dates match.
        Dim seg As New JobSegment() With {
            .JobCardId = jobCardId,
            .SegmentNumber = 1,
            .Title = If(String.IsNullOrWhiteSpace(job.JobCategory), "General", job.JobCategory),
            .JobCategory = job.JobCategory,
            .Description = job.CustomerComplaint,
            .AssignedTechnicianId = job.AssignedTechnicianId,
            .AssignedTechnicianName = technicianName,
            .SegmentStatus = Open,
            .DateOpened = job.DateOpened
        }
        ' Uses the caller's conn and tx, so the segment is written or rolled back with the
        ' job. No audit row is written here.
        Return _segments.Insert(conn, tx, seg)
    End Function

    ''' <summary>Adds an ADDITIONAL segment to an existing job card — a free-form title, optional
    ''' assigned technician. A sealed job card is refused before anything is
    ''' written, so the rule holds even if the view's gate is missed.
    ''' Returns the new JobSegmentId.</summary>
    Public Function AddSegment(jobCardId As Long, title As String, category As String,
                               technicianId As Long?, technicianName As String,
                               description As String,
                               actorUserId As Long?, actorName As String) As Long
        ' The title is checked before the seal guard, so a blank title fails first even on a
        ' sealed job.
        If String.IsNullOrWhiteSpace(title) Then _
            Throw New InvalidOperationException("A segment needs a title (the operation).")

        ' A sealed job card takes no new segment.
        Call New ChargeSealGuard(_db).Guard(jobCardId)

        ' The number comes from NextSegmentNumber and DateOpened is the current UTC time, not
        ' the job's. The title is trimmed, but category and description are stored as given.
        Dim seg As New JobSegment() With {
            .JobCardId = jobCardId,
            .SegmentNumber = _segments.NextSegmentNumber(jobCardId),
            .Title = title.Trim(),
            .JobCategory = category,
            .Description = description,
            .AssignedTechnicianId = technicianId,
            .AssignedTechnicianName = technicianName,
            .SegmentStatus = Open,
            .DateOpened = DateTime.UtcNow.ToString("o")
        }
        ' Unlike the initial segment, this insert runs on its own outside any job-card
        ' transaction and gets its own audit row.
        Dim newId = _segments.Insert(seg)
        _audit.Write("Insert", actorName, actorUserId, "JobSegment", newId,
                     "Segment " & seg.SegmentNumber & " '" & seg.Title & "' added to job #" & jobCardId,
                     Nothing, Nothing)
        Return newId
    End Function

    ''' <summary>Advances a segment's status, enforcing the chain Open →
    ''' InProgress → Completed/Cancelled and refusing any regression or move
    ''' out of a terminal state. A Cancel records <paramref name="cancelReason"/>
    ''' as the segment's <c>CancelReason</c>.</summary>
    Public Sub SetStatus(jobSegmentId As Long, toStatus As String,
                         cancelReason As String,
                         actorUserId As Long?, actorName As String)
        Dim seg = _segments.GetById(jobSegmentId)
        If seg Is Nothing Then Throw New InvalidOperationException("Segment not found.")

        ' Example: Open to InProgress and Open to Completed pass. InProgress to InProgress,
        ' any move back to Open, and any move out of a terminal state fail.
        If Not CanSegmentTransition(seg.SegmentStatus, toStatus) Then
            Throw New InvalidOperationException(
                "Cannot move segment '" & seg.Title & "' from " & seg.SegmentStatus &
                " to " & toStatus & ".")
        End If

        ' Only a cancel needs a reason. CascadeCancel always supplies one, and
        ' CompleteSingleSegment passes Nothing for a completion.
        If String.Equals(toStatus, Cancelled, StringComparison.OrdinalIgnoreCase) AndAlso
           String.IsNullOrWhiteSpace(cancelReason) Then
            Throw New InvalidOperationException("Cancelling a segment requires a reason.")
        End If

        ' The in-memory segment is changed first, then saved whole by Update.
        ApplyStatus(seg, toStatus, cancelReason)
        _segments.Update(seg)
        ' Example audit text: "Brakes: segment -> Cancelled (Job cancelled)"; with no reason
        ' the bracketed part is omitted.
        _audit.Write("Update", actorName, actorUserId, "JobSegment", jobSegmentId,
                     seg.Title & ": segment -> " & toStatus &
                     If(String.IsNullOrWhiteSpace(cancelReason), "", " (" & cancelReason & ")"),
                     Nothing, Nothing)
    End Sub

    ''' <summary>Assigns or re-assigns (a "handover" — pass Nothing to
    ''' unassign) a segment's technician, and audits the change.</summary>
    Public Sub Reassign(jobSegmentId As Long, technicianId As Long?, technicianName As String,
                        actorUserId As Long?, actorName As String)
        ' Reassignment works in any segment status, terminal ones included. The name is taken
        ' from the caller, not looked up from the Id.
        Dim seg = _segments.GetById(jobSegmentId)
        If seg Is Nothing Then Throw New InvalidOperationException("Segment not found.")
        seg.AssignedTechnicianId = technicianId
        seg.AssignedTechnicianName = technicianName
        _segments.Update(seg)
        ' A null or empty name is logged as "(unassigned)", even when a technician Id was
        ' passed.
        _audit.Write("Update", actorName, actorUserId, "JobSegment", jobSegmentId,
                     seg.Title & ": technician -> " &
                     If(String.IsNullOrEmpty(technicianName), "(unassigned)", technicianName),
                     Nothing, Nothing)
    End Sub

    ''' <summary>Edits a segment's facts — title/category/description/notes.</summary>
    Public Sub UpdateDetails(jobSegmentId As Long, title As String, category As String,
                             description As String, notes As String,
                             actorUserId As Long?, actorName As String)
        Dim seg = _segments.GetById(jobSegmentId)
        If seg Is Nothing Then Throw New InvalidOperationException("Segment not found.")
        ' Only the title is validated. Category, description and notes are overwritten with
        ' whatever is passed, Nothing included.
        If String.IsNullOrWhiteSpace(title) Then _
            Throw New InvalidOperationException("A segment needs a title.")
        seg.Title = title.Trim()
        seg.JobCategory = category
        seg.Description = description
        seg.Notes = notes
        _segments.Update(seg)
        _audit.Write("Update", actorName, actorUserId, "JobSegment", jobSegmentId,
                     seg.Title & ": segment details edited", Nothing, Nothing)
    End Sub

    ''' <summary>The titles of the NON-TERMINAL segments — what still holds a
    ''' parent-level Close / Complete back. Empty -> every segment is completed or
    ''' cancelled.</summary>
    Public Function NonTerminalTitles(jobCardId As Long) As List(Of String)
        ' Titles keep the order ListNonTerminal returns. ChangeStatus joins them into its
        ' refusal message.
        Dim titles As New List(Of String)
        For Each s In _segments.ListNonTerminal(jobCardId)
            titles.Add(s.Title)
        Next
        Return titles
    End Function


    ''' <summary>Completes the job card's single still-open segment with it — called by
    ''' <see cref="JobCardService.ChangeStatus"/> when the job reaches Closed or
    ''' Completed. Does nothing unless exactly one segment is still open.</summary>
    Public Sub CompleteSingleSegment(jobCardId As Long,
                                     actorUserId As Long?, actorName As String)
        ' With zero open segments, or two or more, nothing happens. ChangeStatus's gate means
        ' a job with several segments only reaches here when none are open.
        Dim openSegments = _segments.ListNonTerminal(jobCardId)
        ' Completion goes through SetStatus, so the transition rule is checked and an audit
        ' row is written.
        If openSegments.Count = 1 Then SetStatus(openSegments(0).JobSegmentId, Completed, Nothing, actorUserId, actorName)
    End Sub

    ''' <summary>Cancels EVERY non-terminal segment of a job card with it — the cascade
    ''' called by <see cref="JobCardService.ChangeStatus"/> when the job is
    ''' cancelled. The job's cancel
    ''' reason seeds each segment's <c>CancelReason</c> (falling back to "Job cancelled").</summary>
    Public Sub CascadeCancel(jobCardId As Long, reason As String,
                             actorUserId As Long?, actorName As String)
        ' The fallback keeps SetStatus's rule that a cancel needs a non-blank reason
        ' satisfied, so the cascade never fails for lack of one.
        Dim r As String = If(String.IsNullOrWhiteSpace(reason), "Job cancelled", reason)
        ' Each segment gets its own SetStatus call, saved and audited separately. A job with
        ' no open segment writes nothing.
        For Each s In _segments.ListNonTerminal(jobCardId)
            SetStatus(s.JobSegmentId, Cancelled, r, actorUserId, actorName)
        Next
    End Sub

    ''' <summary>Number of segments the job card currently has.</summary>
    Public Function SegmentCount(jobCardId As Long) As Integer
        ' Counts every segment, terminal ones included; ChangeStatus compares this count with
        ' the number of open titles.
        Return _segments.CountByJob(jobCardId)
    End Function

    ' ---- lifecycle rules --------------------------------------------------

    ''' The forward-only segment chain. Terminal states reject every move.
    Private Shared Function CanSegmentTransition(fromStatus As String, toStatus As String) As Boolean
        ' Terminal here means whatever JobSegmentRepository.IsTerminal reports for the current
        ' status.
        If JobSegmentRepository.IsTerminal(fromStatus) Then Return False
        ' Completed and Cancelled are reachable from any non-terminal status, so Open may skip
        ' InProgress. Open as a target falls to Case Else and is refused.
        Select Case toStatus
            Case InProgress : Return String.Equals(fromStatus, Open, StringComparison.OrdinalIgnoreCase)
            Case Completed : Return True
            Case Cancelled : Return True
            Case Else : Return False
        End Select
    End Function

    ''' Applies a status move to the in-memory segment, stamping dates and the
    ''' cancel reason.
    Private Shared Sub ApplyStatus(seg As JobSegment, toStatus As String, cancelReason As String)
        ' A move to InProgress changes only the status. Completed and Cancelled both stamp
        ' DateCompleted with the current UTC time.
        seg.SegmentStatus = toStatus
        If String.Equals(toStatus, Completed, StringComparison.OrdinalIgnoreCase) Then
            seg.DateCompleted = DateTime.UtcNow.ToString("o")
        ElseIf String.Equals(toStatus, Cancelled, StringComparison.OrdinalIgnoreCase) Then
            seg.DateCompleted = DateTime.UtcNow.ToString("o")
            ' The reason is stored only on a cancel; a completion leaves any existing
            ' CancelReason unchanged.
            seg.CancelReason = cancelReason
        End If
    End Sub

End Class
