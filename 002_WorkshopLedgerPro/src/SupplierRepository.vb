Public Class SupplierRepository

    Private ReadOnly _db As IDbProvider
    ''' <summary>
    ''' The sequence service is built over the same provider in the constructor, so code generation
    ''' and supplier writes go through one data source.
    ''' </summary>
    Private ReadOnly _seq As NumberSequenceService

    ''' <summary>
    ''' One shared column list keeps GetActive and GetById selecting exactly the columns MapAll
    ''' reads by name.
    ''' </summary>
    Private Const Cols As String =
        "SupplierId, SupplierCode, SupplierName, ContactPerson, PhoneNumber, " &
        "WhatsAppNumber, EmailAddress, Address, Market, Notes, IsActive, CreatedAt, UpdatedAt"

    Public Sub New(provider As IDbProvider)
        _db = provider
        _seq = New NumberSequenceService(provider)
    End Sub

    Public Function Insert(sup As Supplier) As Long
        ' A null or empty code is replaced by the next "Supplier" code from the sequence before
        ' the insert and written back onto sup. A non-empty code is kept as given.
        If String.IsNullOrEmpty(sup.SupplierCode) Then
            sup.SupplierCode = _seq.NextCode("Supplier")
        End If
        ' The same timestamp goes into the row and back onto sup.CreatedAt, so the object matches
        ' the stored value. UpdatedAt is left unset on insert.
        Dim now As String = DateTime.UtcNow.ToString("o")
        Dim newId As Long = _db.ExecuteInsert(
            "INSERT INTO tblSuppliers (SupplierCode, SupplierName, ContactPerson, " &
            "PhoneNumber, WhatsAppNumber, EmailAddress, Address, Market, Notes, " &
            "IsActive, CreatedAt) " &
            "VALUES (@a, @b, @c, @d, @e, @f, @g, @h, @i, @j, @k)",
            sup.SupplierCode, sup.SupplierName,
            If(sup.ContactPerson, CObj(DBNull.Value)),
            If(sup.PhoneNumber, CObj(DBNull.Value)),
            If(sup.WhatsAppNumber, CObj(DBNull.Value)),
            If(sup.EmailAddress, CObj(DBNull.Value)),
            If(sup.Address, CObj(DBNull.Value)),
            If(sup.Market, CObj(DBNull.Value)),
            If(sup.Notes, CObj(DBNull.Value)),
            If(sup.IsActive, 1, 0), now)
        sup.SupplierId = newId
        sup.CreatedAt = now
        Return newId
    End Function

    ''' <summary>
    ''' SupplierCode and CreatedAt are not in the SET list, so they never change after insert.
    ''' IsActive can be switched either way here, whereas Deactivate only clears it.
    ''' </summary>
    Public Sub Update(sup As Supplier)
        _db.ExecuteNonQuery(
            "UPDATE tblSuppliers " &
            "SET SupplierName = @a, ContactPerson = @b, PhoneNumber = @c, " &
            "WhatsAppNumber = @d, EmailAddress = @e, Address = @f, Market = @g, " &
            "Notes = @h, IsActive = @i, UpdatedAt = @j " &
            "WHERE SupplierId = @k",
            sup.SupplierName,
            If(sup.ContactPerson, CObj(DBNull.Value)),
            If(sup.PhoneNumber, CObj(DBNull.Value)),
            If(sup.WhatsAppNumber, CObj(DBNull.Value)),
            If(sup.EmailAddress, CObj(DBNull.Value)),
            If(sup.Address, CObj(DBNull.Value)),
            If(sup.Market, CObj(DBNull.Value)),
            If(sup.Notes, CObj(DBNull.Value)),
            If(sup.IsActive, 1, 0),
            DateTime.UtcNow.ToString("o"),
            sup.SupplierId)
    End Sub

    ''' <summary>
    ''' Deactivation only clears IsActive: the row stays, GetById still returns it, and only
    ''' GetActive leaves it out.
    ''' </summary>
    Public Sub Deactivate(ByVal supplierId As Long)
        _db.ExecuteNonQuery(
            "UPDATE tblSuppliers SET IsActive = 0, UpdatedAt = @a " &
            "WHERE SupplierId = @b",
            DateTime.UtcNow.ToString("o"), supplierId)
    End Sub

    Public Function GetActive() As List(Of Supplier)
        ' Inactive suppliers are filtered out, and the rest come back sorted by SupplierName.
        Return MapAll(_db.ExecuteQuery(
            "SELECT " & Cols & " FROM tblSuppliers WHERE IsActive = 1 ORDER BY SupplierName"))
    End Function

    Public Function GetById(ByVal supplierId As Long) As Supplier
        Dim rows = MapAll(_db.ExecuteQuery(
            "SELECT " & Cols & " FROM tblSuppliers WHERE SupplierId = @a", supplierId))
        ' Only the first mapped row is returned, and Nothing when no supplier has that id.
        Return If(rows.Count > 0, rows(0), Nothing)
    End Function

    ''' <summary>
    ''' An empty table gives an empty list, never Nothing, which GetById relies on for its Count
    ''' check.
    ''' </summary>
    Private Shared Function MapAll(ByVal t As DataTable) As List(Of Supplier)
        Dim list As New List(Of Supplier)
        For Each r As DataRow In t.Rows
            list.Add(New Supplier With {
                .SupplierId = RowMap.GetLong(r, "SupplierId"),
                .SupplierCode = RowMap.GetString(r, "SupplierCode"),
                .SupplierName = RowMap.GetString(r, "SupplierName"),
                .ContactPerson = RowMap.GetString(r, "ContactPerson"),
                .PhoneNumber = RowMap.GetString(r, "PhoneNumber"),
                .WhatsAppNumber = RowMap.GetString(r, "WhatsAppNumber"),
                .EmailAddress = RowMap.GetString(r, "EmailAddress"),
                .Address = RowMap.GetString(r, "Address"),
                .Market = RowMap.GetString(r, "Market"),
                .Notes = RowMap.GetString(r, "Notes"),
                .IsActive = RowMap.GetBool(r, "IsActive"),
                .CreatedAt = RowMap.GetString(r, "CreatedAt"),
                .UpdatedAt = RowMap.GetString(r, "UpdatedAt")
            })
        Next
        Return list
    End Function

End Class
