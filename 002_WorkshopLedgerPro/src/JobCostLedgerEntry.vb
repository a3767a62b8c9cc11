''' <summary>One movement of the append-only job WIP ledger; one row of tblJobCostLedger, read and written by JobCostLedgerRepository.</summary>
Public Class JobCostLedgerEntry
    Public Property JobCostLedgerId As Long
    Public Property JobCardId As Long
    ''' <summary>
    ''' One of the JobCostService.MovementType constants.
    ''' </summary>
    Public Property MovementType As String
    ''' <summary>
    ''' Signed; JobCostLedgerRepository quantizes it before the row is written.
    ''' </summary>
    Public Property Amount As Decimal
    ''' <summary>
    ''' One of the JobCostService.SourceType constants, with SourceId naming the source row.
    ''' </summary>
    Public Property SourceType As String
    Public Property SourceId As Long?
    Public Property Reason As String
    Public Property MovementAt As String
    Public Property UserId As Long?
    Public Property ActorName As String
    Public Property CreatedAt As String
End Class
