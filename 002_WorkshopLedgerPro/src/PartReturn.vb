' ══════════════════════════════════════════════════════════════════════════════
' PartReturn — Phase 3 §3.6.
'   The unconsumed-parts return loop: parts issued to a job but not used.
'   Disposition is one of:
'     - "Restock"       → write a positive StockTransaction (Restock) and
'                         emit a negative JobCostLedger correction so value
'                         returns to inventory and off the job.
'     - "WriteOff"      → no stock movement; ledger correction only.
'     - "DefectReturn"  → same as WriteOff, but reason MUST cite a defective
'                         stock-received row (validated by the form).
'
'   RestockToInventory is denormalised from ReturnType so reports can answer
'   "how much came back physically" without parsing free-text reasons.
' ══════════════════════════════════════════════════════════════════════════════
Public Class PartReturn
    Public Property PartReturnId As Long
    Public Property StockIssueLineId As Long
    Public Property InventoryItemId As Long
    ''' <summary>
    ''' Nullable, unlike JobCardId on JobStatusHistory and JobPhoto, so a return row does not have
    ''' to name a job.
    ''' </summary>
    Public Property JobCardId As Long?
    ''' <summary>
    ''' Decimal, so fractional quantities such as 0.5 are held exactly rather than rounded to whole
    ''' units.
    ''' </summary>
    Public Property Quantity As Decimal
    Public Property ReturnType As String
    Public Property ReturnReason As String
    ''' <summary>
    ''' Defaults to True, so a new instance reads as a physical restock until it is changed. Nothing
    ''' in this class keeps it in step with ReturnType, so WriteOff and DefectReturn rows must set
    ''' it to False themselves.
    ''' </summary>
    Public Property RestockToInventory As Boolean = True
    Public Property ReturnedByUserId As Long?
    ''' <summary>
    ''' The name is kept as text beside the nullable user id, so the row still says who returned the
    ''' parts when no id is recorded.
    ''' </summary>
    Public Property ReturnedByActorName As String
    Public Property ReturnDate As String
    Public Property CreatedAt As String
    Public Property UpdatedAt As String
End Class
