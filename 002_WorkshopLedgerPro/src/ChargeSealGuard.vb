Option Strict On
Option Explicit On

''' <summary>
''' THE JOB CHARGE SEAL (see Docs/04-ModuleSpecification/Modules/Stores.md - WIP enhancement
''' #9, the relocated phase 8.12). A job is SEALED to new CHARGES once it has been INVOICED
''' (a non-void invoice - raised or paid, exactly as the job invoice gate declares) or sits in
''' a terminal state (Closed / Cancelled). Sealed, you can only COLLECT and CLOSE that job;
''' to charge more, VOID the invoice - voiding restores WIP (the seal lifts) - or raise a
''' separate Parts-Sale invoice. It both closes the post-invoice charging hole and enforces the
''' "no split billing" rule. This guard is the SINGLE source of truth callable from EVERY
''' charge path - parts issue, job expense, and (Option B) a tech segment, an estimate line,
''' and an invoice line - and is enforced again inside the posting transactions for the parts /
''' expense paths, so a sealed job is refused no matter which screen or service reaches it.
''' </summary>
Public NotInheritable Class ChargeSealGuard

    ''' <summary>THE single owner copy-line for a sealed-by-invoice refusal.</summary>
    Public Const SealedMessage As String = "This job has been invoiced. Void the invoice to add charges (this restores WIP), or raise a separate Parts Sale invoice."

    ''' <summary>The distinct copy-line for the Cancelled terminal state.</summary>
    Public Const CancelledMessage As String = "This job is cancelled and cannot take new charges."

    ''' <summary>
    ''' Both repositories are built from the same provider in the constructor and are only read
    ''' here; the guard itself writes nothing.
    ''' </summary>
    Private ReadOnly _invoices As InvoiceRepository
    Private ReadOnly _jobs As JobCardRepository

    Public Sub New(provider As IDbProvider)
        _invoices = New InvoiceRepository(provider)
        _jobs = New JobCardRepository(provider)
    End Sub

    ''' <summary>True when the job is sealed to new charges (invoiced or terminal). A zero or
    ''' negative job id is NOT a job - never sealed. Exposed for read-only gating (a UI lock), so a seal
    ''' is queryable, never a silent gap; <see cref="Guard"/> is the refusing enforcement.</summary>
    Public Function IsSealed(jobCardId As Long) As Boolean
        If jobCardId <= 0 Then Return False
        ' A non-void invoice seals the job (the job invoice gate's set). Otherwise fall through
        ' to the job's status.
        If _invoices.HasNonVoidInvoiceForJob(jobCardId) Then Return True
        ' Reached only when no non-void invoice exists. A job id with no row returns Nothing
        ' and is treated as open, so an unknown id is never sealed.
        Dim job = _jobs.GetById(jobCardId)
        ' Any status other than Closed or Cancelled leaves the job open, including an empty
        ' one. The comparison ignores case, so "closed" seals just as "Closed" does.
        Return job IsNot Nothing AndAlso
               (StatusIs(job, "Closed") OrElse
                StatusIs(job, "Cancelled"))
    End Function

    ''' <summary>The single refusing call every charge path uses BEFORE writing its charge.
    ''' Throws <see cref="InvalidOperationException"/> with the owner copy-line; a no-op for a
    ''' zero or negative job id, a missing job or an open job.</summary>
    Public Sub Guard(jobCardId As Long)
        ' The checks run in the same order as IsSealed, so the invoice test wins: an invoiced
        ' job that is also Cancelled gets SealedMessage, not CancelledMessage.
        If jobCardId <= 0 Then Return
        If _invoices.HasNonVoidInvoiceForJob(jobCardId) Then Throw New InvalidOperationException(SealedMessage)
        Dim job = _jobs.GetById(jobCardId)
        ' A missing job passes without an error rather than being refused, so a charge aimed
        ' at an unknown id is not stopped here.
        If job Is Nothing Then Return
        ' Closed shares the invoice copy-line and only Cancelled has its own message. The
        ' tests compare the message text exactly, so editing either constant changes what they
        ' must match.
        If StatusIs(job, "Closed") Then Throw New InvalidOperationException(SealedMessage)
        If StatusIs(job, "Cancelled") Then Throw New InvalidOperationException(CancelledMessage)
    End Sub

    ''' <summary>
    ''' The comparison is ordinal and ignores case. A null CurrentStatus never equals either
    ''' status, so it reads as open.
    ''' </summary>
    Private Shared Function StatusIs(job As JobCard, status As String) As Boolean
        Return String.Equals(job.CurrentStatus, status, StringComparison.OrdinalIgnoreCase)
    End Function

End Class
