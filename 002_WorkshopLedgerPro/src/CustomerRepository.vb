Public Class CustomerRepository

    Private ReadOnly _db As IDbProvider
    ''' <summary>
    ''' Supplies the next CustomerCode when Insert is given a customer without one.
    ''' </summary>
    Private ReadOnly _seq As NumberSequenceService

    Public Sub New(provider As IDbProvider)
        _db = provider
        _seq = New NumberSequenceService(provider)
    End Sub

    ''' <summary>
    ''' Shared by every SELECT here, and Map reads exactly these names, so a column added here must
    ''' also be read in Map, and the other way round.
    ''' </summary>
    Private Const Cols As String =
        "CustomerId, CustomerCode, FullName, PhoneNumber, WhatsAppNumber, EmailAddress, " &
        "Address, CustomerType, Notes, IsActive, CreatedAt, UpdatedAt"

    ''' <summary>
    ''' Turns one result row into a Customer by column name, so the row must come from a query that
    ''' selected Cols.
    ''' </summary>
    Private Shared Function Map(row As DataRow) As Customer
        Return New Customer With {
            .CustomerId = RowMap.GetLong(row, "CustomerId"),
            .CustomerCode = RowMap.GetString(row, "CustomerCode"),
            .FullName = RowMap.GetString(row, "FullName"),
            .PhoneNumber = RowMap.GetString(row, "PhoneNumber"),
            .WhatsAppNumber = RowMap.GetString(row, "WhatsAppNumber"),
            .EmailAddress = RowMap.GetString(row, "EmailAddress"),
            .Address = RowMap.GetString(row, "Address"),
            .CustomerType = RowMap.GetString(row, "CustomerType"),
            .Notes = RowMap.GetString(row, "Notes"),
            .IsActive = RowMap.GetBool(row, "IsActive"),
            .CreatedAt = RowMap.GetString(row, "CreatedAt"),
            .UpdatedAt = RowMap.GetString(row, "UpdatedAt")
        }
    End Function

    Public Function Insert(c As Customer) As Long
        ' Runs before a code is drawn or a row is written, so if it throws, no sequence number is
        ' used up and nothing is stored.
        Call New TrialGuardService(_db, Nothing).EnsureCanCreateCustomer()
        ' A code the caller supplied is kept as is; only Nothing or an empty string draws a new
        ' one from the "Customer" sequence.
        If String.IsNullOrEmpty(c.CustomerCode) Then c.CustomerCode = _seq.NextCode("Customer")
        ' A UTC round-trip timestamp with fixed width, the same format used for UpdatedAt, so
        ' these strings sort in time order as plain text.
        Dim nowText = DateTime.UtcNow.ToString("o")
        Dim id = _db.ExecuteInsert(
            "INSERT INTO tblCustomers " &
            "(CustomerCode, FullName, PhoneNumber, WhatsAppNumber, EmailAddress, Address, CustomerType, Notes, IsActive, CreatedAt) " &
            "VALUES (@a, @b, @c, @d, @e, @f, @g, @h, @i, @j)",
            c.CustomerCode, c.FullName, c.PhoneNumber, c.WhatsAppNumber, c.EmailAddress,
            c.Address, c.CustomerType, c.Notes, If(c.IsActive, 1, 0), nowText)
        ' Writes the new key and CreatedAt back onto the caller's object so it matches the stored
        ' row; UpdatedAt stays unset after an insert.
        c.CustomerId = id
        c.CreatedAt = nowText
        Return id
    End Function

    ''' <summary>
    ''' Overwrites every editable column of the row with c.CustomerId. CustomerCode and CreatedAt
    ''' are not in the SET list, so they never change here. The new UpdatedAt is stored only in the
    ''' database, and c.UpdatedAt keeps its old value.
    ''' </summary>
    Public Sub Update(c As Customer)
        _db.ExecuteNonQuery(
            "UPDATE tblCustomers SET " &
            "FullName = @a, PhoneNumber = @b, WhatsAppNumber = @c, EmailAddress = @d, Address = @e, " &
            "CustomerType = @f, Notes = @g, IsActive = @h, UpdatedAt = @i " &
            "WHERE CustomerId = @j",
            c.FullName, c.PhoneNumber, c.WhatsAppNumber, c.EmailAddress, c.Address,
            c.CustomerType, c.Notes, If(c.IsActive, 1, 0), DateTime.UtcNow.ToString("o"), c.CustomerId)
    End Sub

    Public Function GetById(customerId As Long) As Customer
        Dim dt = _db.ExecuteQuery(
            "SELECT " & Cols & " FROM tblCustomers WHERE CustomerId = @a", customerId)
        ' An unknown id gives Nothing; inactive customers are still returned.
        If dt.Rows.Count = 0 Then Return Nothing
        Return Map(dt.Rows(0))
    End Function

    Public Function SearchByName(term As String) As List(Of Customer)
        Return SearchByName(term, includeInactive:=False)
    End Function

    Public Function SearchByName(term As String, includeInactive As Boolean) As List(Of Customer)
        ' The trailing space keeps the filter apart from the ORDER BY that follows it.
        Dim activeFilter = If(includeInactive, "", "AND IsActive = 1 ")
        ' The term is wrapped in % for a substring match: "ann" finds "Joanne". An empty or
        ' Nothing term becomes "%%" and matches every non-null name. IsActive DESC lists active
        ' customers first when inactive ones are included.
        Dim dt = _db.ExecuteQuery(
            "SELECT " & Cols &
            " FROM tblCustomers WHERE FullName LIKE @a " & activeFilter &
            "ORDER BY IsActive DESC, FullName",
            "%" & term & "%")
        Return MapAll(dt)
    End Function

    Public Function SearchByPhone(digits As String) As List(Of Customer)
        Return SearchByPhone(digits, includeInactive:=False)
    End Function

    Public Function SearchByPhone(digits As String, includeInactive As Boolean) As List(Of Customer)
        Dim activeFilter = If(includeInactive, "", "AND IsActive = 1 ")
        ' Matches against PhoneNumber exactly as stored, with no separators removed: "1234" finds
        ' "555-1234", but "5551234" does not.
        Dim dt = _db.ExecuteQuery(
            "SELECT " & Cols &
            " FROM tblCustomers WHERE PhoneNumber LIKE @a " & activeFilter &
            "ORDER BY IsActive DESC, FullName",
            "%" & digits & "%")
        Return MapAll(dt)
    End Function

    Public Function CountAll() As Integer
        ' Counts every row, inactive customers included.
        Return Convert.ToInt32(_db.ExecuteScalar("SELECT COUNT(*) FROM tblCustomers"))
    End Function

    ''' <summary>
    ''' Keeps the row order of the query, so callers see the SQL ORDER BY.
    ''' </summary>
    Private Shared Function MapAll(dt As DataTable) As List(Of Customer)
        Dim list As New List(Of Customer)
        For Each row As DataRow In dt.Rows
            list.Add(Map(row))
        Next
        Return list
    End Function

End Class
