' ══════════════════════════════════════════════════════════════════════════════
' JobStatusHistory — Phase 3 §3.2.
'   Append-only audit stream for every change to tblJobCards.Status.
'   The workstation fills ChangedAt; the actor fields anchor accountability
'   even if the user is later renamed or deactivated. Note carries the
'   user-entered "why" (mandatory at DB level for Closed/Voided).
' ══════════════════════════════════════════════════════════════════════════════
Public Class JobStatusHistory
    Public Property JobStatusHistoryId As Long
    Public Property JobCardId As Long
    ''' <summary>
    ''' Both statuses are plain strings with no check in this class, so any value the caller passes
    ''' is stored as given.
    ''' </summary>
    Public Property FromStatus As String
    Public Property ToStatus As String
    Public Property ChangedAt As String
    ''' <summary>
    ''' The user id is nullable while ActorName is plain text, so the row keeps a readable actor
    ''' even when no id is recorded.
    ''' </summary>
    Public Property ChangedByUserId As Long?
    Public Property ActorName As String
    Public Property Note As String
    Public Property CreatedAt As String
    Public Property UpdatedAt As String
End Class
