' ══════════════════════════════════════════════════════════════════════════════
' RegisteredWorkstation — Phase 3 §3.4.
'   One row per (WorkstationName + hashed machine fingerprint) pair observed
'   by the seat-bind logic. The fingerprint is the SHA-256 hex digest of
'   (machine name + CPU id) — never the raw identifier, so a stolen DB cannot
'   be replayed on another machine. IsActive=False retires a seat without
'   deleting the audit trail that references its FK.
' ══════════════════════════════════════════════════════════════════════════════
Public Class RegisteredWorkstation
    Public Property WorkstationId As Long
    ''' <summary>
    ''' Together with MachineFingerprintHash this identifies the row, so the same name seen with a
    ''' different fingerprint becomes a separate row.
    ''' </summary>
    Public Property WorkstationName As String
    ''' <summary>
    ''' Holds the digest text and never the raw identifier, so matching compares one hash with
    ''' another.
    ''' </summary>
    Public Property MachineFingerprintHash As String
    Public Property FirstSeenAt As String
    Public Property LastSeenAt As String
    ''' <summary>
    ''' Defaults to True, so a newly built seat counts as active until it is retired.
    ''' </summary>
    Public Property IsActive As Boolean = True
    Public Property CreatedAt As String
    Public Property UpdatedAt As String
End Class
