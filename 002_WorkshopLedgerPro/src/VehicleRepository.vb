Public Class VehicleRepository

    Private ReadOnly _db As IDbProvider

    Public Sub New(provider As IDbProvider)
        _db = provider
    End Sub

    ''' <summary>
    ''' Shared by every SELECT here and read name by name in Map; keep the two in step.
    ''' </summary>
    Private Const Cols As String =
        "VehicleId, CustomerId, PlateNumber, Make, Model, YearOfMake, Colour, " &
        "VIN, EngineNumber, FuelType, TransmissionType, Notes, IsActive, " &
        "CreatedAt, UpdatedAt"

    ''' <summary>
    ''' Normalise a plate number so that "CAB 123" and "cab 123" are the same.
    ''' Strips spaces, uppercases, trims.
    ''' </summary>
    Public Shared Function NormalizePlate(plate As String) As String
        If plate Is Nothing Then Return Nothing
        ' Only space characters are removed. " cab 123 " becomes "CAB123", but "CAB-123" keeps its
        ' hyphen and so stays different from "CAB123".
        Return plate.Trim().ToUpperInvariant().Replace(" ", "")
    End Function

    Private Shared Function Map(row As DataRow) As Vehicle
        Return New Vehicle With {
            .VehicleId = RowMap.GetLong(row, "VehicleId"),
            .CustomerId = RowMap.GetLong(row, "CustomerId"),
            .PlateNumber = RowMap.GetString(row, "PlateNumber"),
            .Make = RowMap.GetString(row, "Make"),
            .Model = RowMap.GetString(row, "Model"),
            .YearOfMake = RowMap.GetString(row, "YearOfMake"),
            .Colour = RowMap.GetString(row, "Colour"),
            .VIN = RowMap.GetString(row, "VIN"),
            .EngineNumber = RowMap.GetString(row, "EngineNumber"),
            .FuelType = RowMap.GetString(row, "FuelType"),
            .TransmissionType = RowMap.GetString(row, "TransmissionType"),
            .Notes = RowMap.GetString(row, "Notes"),
            .IsActive = RowMap.GetBool(row, "IsActive"),
            .CreatedAt = RowMap.GetString(row, "CreatedAt"),
            .UpdatedAt = RowMap.GetString(row, "UpdatedAt")
        }
    End Function

    Public Function Insert(v As Vehicle) As Long
        ' Runs before anything is written, so if it throws, no row is stored. Vehicles draw no
        ' sequence code, unlike customers and technicians.
        Call New TrialGuardService(_db, Nothing).EnsureCanCreateVehicle()
        ' Changes the caller's object as well as the stored value, so the plate the caller holds
        ' afterwards is the normalized one.
        v.PlateNumber = NormalizePlate(v.PlateNumber)
        Dim nowText = DateTime.UtcNow.ToString("o")
        Dim id = _db.ExecuteInsert(
            "INSERT INTO tblVehicles " &
            "(CustomerId, PlateNumber, Make, Model, YearOfMake, Colour, VIN, EngineNumber, " &
            "FuelType, TransmissionType, Notes, IsActive, CreatedAt) " &
            "VALUES (@a, @b, @c, @d, @e, @f, @g, @h, @i, @j, @k, @l, @m)",
            v.CustomerId, v.PlateNumber, v.Make, v.Model, v.YearOfMake, v.Colour, v.VIN, v.EngineNumber,
            v.FuelType, v.TransmissionType, v.Notes, If(v.IsActive, 1, 0), nowText)
        ' Writes the new key and CreatedAt back onto the caller's object; UpdatedAt stays unset
        ' after an insert.
        v.VehicleId = id
        v.CreatedAt = nowText
        Return id
    End Function

    ''' <summary>
    ''' Normalizes the plate again so that edited plates stay in the same form SearchByPlate
    ''' expects. CustomerId is in the SET list, so an update can move a vehicle to another customer.
    ''' CreatedAt is never touched, and the new UpdatedAt is stored only in the database.
    ''' </summary>
    Public Sub Update(v As Vehicle)
        v.PlateNumber = NormalizePlate(v.PlateNumber)
        _db.ExecuteNonQuery(
            "UPDATE tblVehicles SET " &
            "CustomerId = @a, PlateNumber = @b, Make = @c, Model = @d, YearOfMake = @e, " &
            "Colour = @f, VIN = @g, EngineNumber = @h, FuelType = @i, TransmissionType = @j, " &
            "Notes = @k, IsActive = @l, UpdatedAt = @m " &
            "WHERE VehicleId = @n",
            v.CustomerId, v.PlateNumber, v.Make, v.Model, v.YearOfMake, v.Colour, v.VIN, v.EngineNumber,
            v.FuelType, v.TransmissionType, v.Notes, If(v.IsActive, 1, 0), DateTime.UtcNow.ToString("o"), v.VehicleId)
    End Sub

    Public Function GetById(vehicleId As Long) As Vehicle
        Dim dt = _db.ExecuteQuery(
            "SELECT " & Cols & " FROM tblVehicles WHERE VehicleId = @a", vehicleId)
        ' An unknown id gives Nothing; inactive vehicles are still returned.
        If dt.Rows.Count = 0 Then Return Nothing
        Return Map(dt.Rows(0))
    End Function

    ''' <summary>
    ''' Returns only the customer's active vehicles, ordered by plate. An unknown customer gives an
    ''' empty list.
    ''' </summary>
    Public Function ListByCustomer(customerId As Long) As List(Of Vehicle)
        Dim dt = _db.ExecuteQuery(
            "SELECT " & Cols &
            " FROM tblVehicles WHERE CustomerId = @a AND IsActive = 1 ORDER BY PlateNumber",
            customerId)
        Return MapAll(dt)
    End Function

    Public Function SearchByPlate(term As String) As List(Of Vehicle)
        ' The term gets the same normalization as stored plates, so "cab 1" becomes "CAB1" and
        ' matches "CAB123". A Nothing term becomes "%%" and returns every active vehicle.
        Dim normalized = NormalizePlate(term)
        Dim dt = _db.ExecuteQuery(
            "SELECT " & Cols &
            " FROM tblVehicles WHERE PlateNumber LIKE @a AND IsActive = 1 ORDER BY PlateNumber",
            "%" & normalized & "%")
        Return MapAll(dt)
    End Function

    Public Function CountAll() As Integer
        ' Counts every row, inactive vehicles included.
        Return Convert.ToInt32(_db.ExecuteScalar("SELECT COUNT(*) FROM tblVehicles"))
    End Function

    ''' <summary>
    ''' Keeps the row order of the query.
    ''' </summary>
    Private Shared Function MapAll(dt As DataTable) As List(Of Vehicle)
        Dim list As New List(Of Vehicle)
        For Each row As DataRow In dt.Rows
            list.Add(Map(row))
        Next
        Return list
    End Function

End Class
