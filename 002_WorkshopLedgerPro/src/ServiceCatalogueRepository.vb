Option Strict On
Imports System.Data

''' <summary>
''' Repository for common workshop services catalogue
''' (oil change, brake service, tyre fitment, etc.).
''' </summary>
Public Class ServiceCatalogueRepository

    Private ReadOnly _db As IDbProvider
    ''' <summary>
    ''' Supplies generated service codes. It is built from the same provider in the constructor
    ''' rather than passed in.
    ''' </summary>
    Private ReadOnly _seq As NumberSequenceService

    Public Sub New(provider As IDbProvider)
        _db = provider
        _seq = New NumberSequenceService(provider)
    End Sub

    ''' <summary>
    ''' When no code is given, one is drawn from the "Service" sequence before the insert. The
    ''' generated code, the new id and CreatedAt are all written back, so the caller's item matches
    ''' the stored row.
    ''' </summary>
    Public Function Insert(item As ServiceCatalogueItem) As Long
        If String.IsNullOrEmpty(item.ServiceCode) Then
            item.ServiceCode = _seq.NextCode("Service")
        End If
        ' One timestamp serves both the stored CreatedAt and the item's CreatedAt, so the two are
        ' identical.
        Dim nowStr = DateTime.UtcNow.ToString("o")
        ' Values follow the order of the @a to @h placeholders. Missing Category, Description and
        ' EstimatedHours become DBNull, and IsActive is stored as 1 or 0.
        Dim newId As Long = _db.ExecuteInsert(
            "INSERT INTO tblServiceCatalogue " &
            "(ServiceCode, ServiceName, Category, StandardLabourPrice, EstimatedHours, " &
            " Description, IsActive, CreatedAt) " &
            "VALUES (@a, @b, @c, @d, @e, @f, @g, @h)",
            If(item.ServiceCode, CType(DBNull.Value, Object)), item.ServiceName,
            If(item.Category, CType(DBNull.Value, Object)),
            item.StandardLabourPrice,
            If(item.EstimatedHours.HasValue, CType(item.EstimatedHours.Value, Object), DBNull.Value),
            If(item.Description, CType(DBNull.Value, Object)),
            If(item.IsActive, 1, 0), nowStr)
        item.ServiceCatalogueId = newId
        item.CreatedAt = nowStr
        Return newId
    End Function

    ''' <summary>
    ''' Rewrites every editable column from the item, so fields the caller left as Nothing become
    ''' NULL. Unlike Insert, an empty ServiceCode is not replaced by a generated one, and CreatedAt
    ''' is left as it was.
    ''' </summary>
    Public Sub Update(item As ServiceCatalogueItem)
        _db.ExecuteNonQuery(
            "UPDATE tblServiceCatalogue SET " &
            "ServiceCode = @a, ServiceName = @b, Category = @c, " &
            "StandardLabourPrice = @d, EstimatedHours = @e, Description = @f, " &
            "IsActive = @g, UpdatedAt = @h WHERE ServiceCatalogueId = @i",
            If(item.ServiceCode, CType(DBNull.Value, Object)), item.ServiceName,
            If(item.Category, CType(DBNull.Value, Object)),
            item.StandardLabourPrice,
            If(item.EstimatedHours.HasValue, CType(item.EstimatedHours.Value, Object), DBNull.Value),
            If(item.Description, CType(DBNull.Value, Object)),
            If(item.IsActive, 1, 0),
            DateTime.UtcNow.ToString("o"), item.ServiceCatalogueId)
    End Sub

    ''' <summary>
    ''' A soft delete: the row is kept, but GetActive no longer returns it. Reactivate sets the flag
    ''' back to 1.
    ''' </summary>
    Public Sub Deactivate(serviceCatalogueId As Long)
        _db.ExecuteNonQuery(
            "UPDATE tblServiceCatalogue SET IsActive = 0, UpdatedAt = @a " &
            "WHERE ServiceCatalogueId = @b",
            DateTime.UtcNow.ToString("o"), serviceCatalogueId)
    End Sub

    Public Function GetActive() As List(Of ServiceCatalogueItem)
        Dim t = _db.ExecuteQuery(
            "SELECT ServiceCatalogueId, ServiceCode, ServiceName, Category, " &
            "StandardLabourPrice, EstimatedHours, Description, " &
            "IsActive, CreatedAt, UpdatedAt FROM tblServiceCatalogue " &
            "WHERE IsActive = 1 ORDER BY ServiceName")
        Return MapAll(t)
    End Function

    Public Function GetAll() As List(Of ServiceCatalogueItem)
        ' IsActive DESC lists active services (1) before inactive ones (0), each group sorted by
        ' ServiceName.
        Dim t = _db.ExecuteQuery(
            "SELECT ServiceCatalogueId, ServiceCode, ServiceName, Category, " &
            "StandardLabourPrice, EstimatedHours, Description, " &
            "IsActive, CreatedAt, UpdatedAt FROM tblServiceCatalogue " &
            "ORDER BY IsActive DESC, ServiceName")
        Return MapAll(t)
    End Function

    Public Sub Reactivate(serviceCatalogueId As Long)
        _db.ExecuteNonQuery(
            "UPDATE tblServiceCatalogue SET IsActive = 1, UpdatedAt = @a " &
            "WHERE ServiceCatalogueId = @b",
            DateTime.UtcNow.ToString("o"), serviceCatalogueId)
    End Sub

    Public Function GetById(id As Long) As ServiceCatalogueItem
        ' Reuses MapAll and takes the first row. An unknown id gives Nothing.
        Dim list = MapAll(_db.ExecuteQuery(
            "SELECT ServiceCatalogueId, ServiceCode, ServiceName, Category, " &
            "StandardLabourPrice, EstimatedHours, Description, " &
            "IsActive, CreatedAt, UpdatedAt FROM tblServiceCatalogue " &
            "WHERE ServiceCatalogueId = @a", id))
        Return If(list.Count > 0, list(0), Nothing)
    End Function

    ''' <summary>
    ''' The single mapper for every read here, so each SELECT in this class must list the same ten
    ''' columns.
    ''' </summary>
    Private Shared Function MapAll(t As DataTable) As List(Of ServiceCatalogueItem)
        Dim result As New List(Of ServiceCatalogueItem)
        For Each row As DataRow In t.Rows
            result.Add(New ServiceCatalogueItem With {
                .ServiceCatalogueId = RowMap.GetLong(row, "ServiceCatalogueId"),
                .ServiceCode = RowMap.GetString(row, "ServiceCode"),
                .ServiceName = RowMap.GetString(row, "ServiceName"),
                .Category = RowMap.GetString(row, "Category"),
                .StandardLabourPrice = RowMap.GetDecimal(row, "StandardLabourPrice"),
                .EstimatedHours = MapNullableDecimal(row, "EstimatedHours"),
                .Description = RowMap.GetString(row, "Description"),
                .IsActive = RowMap.GetBool(row, "IsActive"),
                .CreatedAt = RowMap.GetString(row, "CreatedAt"),
                .UpdatedAt = RowMap.GetString(row, "UpdatedAt")
            })
        Next
        Return result
    End Function

    Private Shared Function MapNullableDecimal(row As DataRow, column As String) As Nullable(Of Decimal)
        Dim v = row(column)
        ' EstimatedHours is optional, so a NULL column maps to an empty Nullable rather than to
        ' zero. Any stored numeric value is converted to Decimal.
        If v Is Nothing OrElse Convert.IsDBNull(v) Then Return Nothing
        Return Convert.ToDecimal(v)
    End Function

End Class
