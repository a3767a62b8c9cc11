''' <summary>
''' Volume targets per UAT seed profile. Standard is the week(s)-long
''' clerk-UAT scale; tiny is the CI smoke scale where every scenario row
''' still exists, just in minimum quantity; full hits the performance
''' scale (100k jobs) for the full-profile-only large-volume test.
''' </summary>
Public NotInheritable Class UatProfile
    ''' <summary>
    ''' Holds the canonical lowercase profile name, so for unrecognised input it reads
    ''' "standard" rather than what was passed in.
    ''' </summary>
    Public Property Name As String
    Public Property Customers As Integer
    Public Property Vehicles As Integer
    Public Property Jobs As Integer
    Public Property Items As Integer
    Public Property Suppliers As Integer
    Public Property Technicians As Integer

    Public Shared Function Resolve(profileName As String) As UatProfile
        ' Nothing becomes an empty string before the trim and case fold, so " Tiny " matches
        ' tiny. Null, empty or unknown names all fall through to standard. Each call returns a
        ' new instance, so a caller may change its counts without affecting later calls.
        Select Case (If(profileName, "").Trim().ToLowerInvariant())
            Case "tiny"
                Return New UatProfile With {.Name = "tiny", .Customers = 60, .Vehicles = 120, .Jobs = 300, .Items = 30, .Suppliers = 5, .Technicians = 5}
            Case "smoke"
                ' Across these profiles there are always two vehicles per customer. Jobs run
                ' at ten per customer, except tiny, which uses five.
                Return New UatProfile With {.Name = "smoke", .Customers = 500, .Vehicles = 1000, .Jobs = 5000, .Items = 120, .Suppliers = 12, .Technicians = 10}
            Case "full"
                Return New UatProfile With {.Name = "full", .Customers = 10000, .Vehicles = 20000, .Jobs = 100000, .Items = 2000, .Suppliers = 60, .Technicians = 40}
            Case Else
                Return New UatProfile With {.Name = "standard", .Customers = 2500, .Vehicles = 5000, .Jobs = 25000, .Items = 600, .Suppliers = 30, .Technicians = 20}
        End Select
    End Function
End Class
