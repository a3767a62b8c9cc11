''' <summary>A customer's vehicle; one row of tblVehicles, read and written by VehicleRepository.</summary>
Public Class Vehicle
    Public Property VehicleId As Long
    Public Property CustomerId As Long
    ''' <summary>
    ''' VehicleRepository normalises the plate (spaces removed, upper case) on insert and update.
    ''' </summary>
    Public Property PlateNumber As String
    Public Property Make As String
    Public Property Model As String
    Public Property YearOfMake As String
    Public Property Colour As String
    Public Property VIN As String
    Public Property EngineNumber As String
    Public Property FuelType As String
    Public Property TransmissionType As String
    Public Property Notes As String
    ''' <summary>
    ''' Defaults to True, so a new vehicle is listed as active unless the caller says otherwise.
    ''' </summary>
    Public Property IsActive As Boolean = True
    Public Property CreatedAt As String
    Public Property UpdatedAt As String
End Class
