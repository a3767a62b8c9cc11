Public Class TechnicianRepository

    Private ReadOnly _db  As IDbProvider
    ''' <summary>
    ''' Supplies the next TechnicianCode when Insert is given a technician without one.
    ''' </summary>
    Private ReadOnly _seq As NumberSequenceService

    Public Sub New(provider As IDbProvider)
        _db = provider
        _seq = New NumberSequenceService(provider)
    End Sub

    ''' <summary>
    ''' Shared by every SELECT here and read name by name in Map; keep the two in step.
    ''' </summary>
    Private Const Cols As String =
        "TechnicianId, TechnicianCode, FullName, PhoneNumber, Specialisation, " &
        "LinkedUserId, CommissionRate, IsActive, CreatedAt, UpdatedAt"

    Private Shared Function Map(row As DataRow) As Technician
        Return New Technician With {
            .TechnicianId = RowMap.GetLong(row, "TechnicianId"),
            .TechnicianCode = RowMap.GetString(row, "TechnicianCode"),
            .FullName = RowMap.GetString(row, "FullName"),
            .PhoneNumber = RowMap.GetString(row, "PhoneNumber"),
            .Specialisation = RowMap.GetString(row, "Specialisation"),
            .LinkedUserId = RowMap.GetNullableLong(row, "LinkedUserId"),
            .CommissionRate = MapNullableDecimal(row, "CommissionRate"),
            .IsActive = RowMap.GetBool(row, "IsActive"),
            .CreatedAt = RowMap.GetString(row, "CreatedAt"),
            .UpdatedAt = RowMap.GetString(row, "UpdatedAt")
        }
    End Function

    ''' <summary>
    ''' A NULL CommissionRate becomes Nothing rather than 0, so "no rate" stays distinct from a zero
    ''' rate. Convert.ToDecimal accepts whatever numeric type the column returns.
    ''' </summary>
    Private Shared Function MapNullableDecimal(row As DataRow, column As String) As Decimal?
        Dim v = row(column)
        If v Is Nothing OrElse Convert.IsDBNull(v) Then Return Nothing
        Return Convert.ToDecimal(v)
    End Function

    Public Function Insert(t As Technician) As Long
        ' Technicians are checked against the user limit, not the trial guard used for customers
        ' and vehicles. If the check throws, no code is drawn and no row is written.
        Dim limits As New UserLimitService(_db, Nothing)
        limits.EnsureCanCreateTechnician()
        ' A code the caller supplied is kept; only Nothing or an empty string draws from the
        ' "Technician" sequence.
        If String.IsNullOrEmpty(t.TechnicianCode) Then t.TechnicianCode = _seq.NextCode("Technician")
        Dim nowText = DateTime.UtcNow.ToString("o")
        ' Boxing to Object in the If calls is needed: If(HasValue, Long, Nothing) would turn
        ' Nothing into 0, but this way an empty LinkedUserId or CommissionRate is passed as
        ' Nothing.
        Dim id = _db.ExecuteInsert(
            "INSERT INTO tblTechnicians " &
            "(TechnicianCode, FullName, PhoneNumber, Specialisation, LinkedUserId, CommissionRate, IsActive, CreatedAt) " &
            "VALUES (@a, @b, @c, @d, @e, @f, @g, @h)",
            t.TechnicianCode, t.FullName, t.PhoneNumber, t.Specialisation,
            If(t.LinkedUserId.HasValue, CType(t.LinkedUserId.Value, Object), Nothing),
            If(t.CommissionRate.HasValue, CType(t.CommissionRate.Value, Object), Nothing),
            If(t.IsActive, 1, 0), nowText)
        ' Writes the new key and CreatedAt back onto the caller's object.
        t.TechnicianId = id
        t.CreatedAt = nowText
        Return id
    End Function

    Public Sub Update(t As Technician)
        ' TechnicianCode and CreatedAt are not in the SET list, so they never change here.
        ' Nullable fields are boxed the same way as in Insert so that clearing them passes
        ' Nothing, not 0.
        _db.ExecuteNonQuery(
            "UPDATE tblTechnicians SET " &
            "FullName = @a, PhoneNumber = @b, Specialisation = @c, LinkedUserId = @d, " &
            "CommissionRate = @e, IsActive = @f, UpdatedAt = @g " &
            "WHERE TechnicianId = @h",
            t.FullName, t.PhoneNumber, t.Specialisation,
            If(t.LinkedUserId.HasValue, CType(t.LinkedUserId.Value, Object), Nothing),
            If(t.CommissionRate.HasValue, CType(t.CommissionRate.Value, Object), Nothing),
            If(t.IsActive, 1, 0), DateTime.UtcNow.ToString("o"), t.TechnicianId)
    End Sub

    Public Function GetById(technicianId As Long) As Technician
        Dim dt = _db.ExecuteQuery(
            "SELECT " & Cols & " FROM tblTechnicians WHERE TechnicianId = @a", technicianId)
        ' An unknown id gives Nothing; inactive technicians are still returned.
        If dt.Rows.Count = 0 Then Return Nothing
        Return Map(dt.Rows(0))
    End Function

    Public Function List(includeInactive As Boolean) As List(Of Technician)
        ' With includeInactive False, the result is the same as ListActive. With True, IsActive
        ' DESC puts active technicians first.
        Dim where = If(includeInactive, "", "WHERE IsActive = 1 ")
        Dim dt = _db.ExecuteQuery(
            "SELECT " & Cols & " FROM tblTechnicians " & where & "ORDER BY IsActive DESC, FullName")
        Dim items As New List(Of Technician)
        For Each row As DataRow In dt.Rows
            items.Add(Map(row))
        Next
        Return items
    End Function

    ''' <summary>Active technicians only.</summary>
    Public Function ListActive() As List(Of Technician)
        ' Returns only active rows, sorted by name.
        Dim dt = _db.ExecuteQuery(
            "SELECT " & Cols & " FROM tblTechnicians WHERE IsActive = 1 ORDER BY FullName")
        Dim list As New List(Of Technician)
        For Each row As DataRow In dt.Rows
            list.Add(Map(row))
        Next
        Return list
    End Function

    Public Function CountAll() As Integer
        ' Counts every row, inactive technicians included.
        Return Convert.ToInt32(_db.ExecuteScalar("SELECT COUNT(*) FROM tblTechnicians"))
    End Function

End Class
