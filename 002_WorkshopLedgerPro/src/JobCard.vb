''' <summary>A job card, the workshop's record of one visit; one row of tblJobCards, read and written by JobCardRepository.</summary>
Public Class JobCard
    Public Property JobCardId As Long
    ''' <summary>
    ''' Left empty, JobCardRepository.Insert draws the next number from the JobCard sequence inside
    ''' the insert's transaction.
    ''' </summary>
    Public Property JobCardNumber As String
    Public Property CustomerId As Long
    Public Property VehicleId As Long
    Public Property DateOpened As String
    Public Property ExpectedCompletionDate As String
    Public Property DateClosed As String
    Public Property CurrentStatus As String
    ''' <summary>
    ''' Nothing when no reading was taken; stored as NULL.
    ''' </summary>
    Public Property OdometerReading As Long?
    Public Property FuelLevel As String
    Public Property CustomerComplaint As String
    Public Property DiagnosisSummary As String
    Public Property AssignedTechnicianId As Long?
    Public Property JobCategory As String
    ''' <summary>
    ''' One of JobCardService.Priorities; JobCardService refuses any other value.
    ''' </summary>
    Public Property Priority As String
    Public Property CreatedAt As String
    Public Property UpdatedAt As String
End Class
