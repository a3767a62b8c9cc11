''' <summary>One operation within a job card; one row of tblJobSegments, read and written by JobSegmentRepository.</summary>
Public Class JobSegment
    Public Property JobSegmentId As Long
    Public Property JobCardId As Long
    Public Property SegmentNumber As Integer
    Public Property Title As String
    Public Property JobCategory As String
    Public Property Description As String
    Public Property AssignedTechnicianId As Long?
    ''' <summary>
    ''' Kept as text beside the id, so the segment still names its technician when no id is set.
    ''' </summary>
    Public Property AssignedTechnicianName As String
    Public Property SegmentStatus As String
    Public Property DateOpened As String
    Public Property DateCompleted As String
    Public Property CancelReason As String
    Public Property Notes As String
    Public Property CreatedAt As String
    Public Property UpdatedAt As String
End Class
