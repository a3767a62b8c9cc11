''' <summary>A workshop technician; one row of tblTechnicians, read and written by TechnicianRepository.</summary>
Public Class Technician
    Public Property TechnicianId As Long
    ''' <summary>
    ''' Left empty, TechnicianRepository.Insert draws the next "TEC-" code from the Technician
    ''' sequence.
    ''' </summary>
    Public Property TechnicianCode As String
    Public Property FullName As String
    Public Property PhoneNumber As String
    Public Property Specialisation As String
    ''' <summary>
    ''' Nothing when the technician has no login of their own; stored as NULL.
    ''' </summary>
    Public Property LinkedUserId As Long?
    ''' <summary>
    ''' Nothing means no rate is set, which is kept apart from a rate of zero.
    ''' </summary>
    Public Property CommissionRate As Decimal?
    ''' <summary>
    ''' Defaults to True, so a new technician is listed as active unless the caller says otherwise.
    ''' </summary>
    Public Property IsActive As Boolean = True
    Public Property CreatedAt As String
    Public Property UpdatedAt As String
End Class
