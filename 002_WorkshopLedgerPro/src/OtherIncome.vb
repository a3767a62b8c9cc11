''' <summary>Non-job-card revenue [W-1]; persisted to tblOtherIncome.</summary>
Public Class OtherIncome
    ''' <summary>
    ''' Plain data holder for one income record outside job cards; InsertIncome fills OtherIncomeId
    ''' from the generated key, and dates and timestamps are kept as strings.
    ''' </summary>
    Public Property OtherIncomeId As Long
    Public Property IncomeNumber As String
    Public Property IncomeDate As String
    Public Property Category As String
    Public Property Description As String
    Public Property Amount As Decimal
    Public Property PaymentMethod As String
    Public Property ReceivedFromName As String
    ''' <summary>
    ''' Nothing when no user is linked, and stored as NULL in that case.
    ''' </summary>
    Public Property ReceivedByUserId As Long?
    Public Property ReceivedByActorName As String
    Public Property IsVoided As Boolean
    Public Property VoidReason As String
    Public Property CreatedAt As String
    Public Property UpdatedAt As String
End Class
