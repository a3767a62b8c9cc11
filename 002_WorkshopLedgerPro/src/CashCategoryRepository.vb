Imports System.Data

''' <summary>tblCashCategories -- the master Income / Expense category lists.</summary>
Public Class CashCategoryRepository

    ''' <summary>
    ''' Reads and writes tblCashCategories with parameterised SQL and maps each row to CashCategory
    ''' through Map. Lists put built-in categories before user ones, then sort by name. Flags are
    ''' stored as 1 and 0. Insert gets the new id by looking the row up again by type and name, so
    ''' it relies on that pair being unique, which the service checks before calling.
    ''' </summary>
    Private ReadOnly _db As IDbProvider

    Public Sub New(provider As IDbProvider)
        _db = provider
    End Sub

    ''' <summary>
    ''' Each SQL fragment ends in a space, so the optional active filter joins cleanly whether or
    ''' not it is included.
    ''' </summary>
    Public Function ListByType(categoryType As String, activeOnly As Boolean) As List(Of CashCategory)
        Dim sql As String = "SELECT CashCategoryId, CategoryType, Name, IsBuiltIn, IsActive, CreatedAt, UpdatedAt " &
                            "FROM tblCashCategories WHERE CategoryType = @a " &
                            If(activeOnly, "AND IsActive = 1 ", "") &
                            "ORDER BY IsBuiltIn DESC, Name"
        Dim dt As DataTable = _db.ExecuteQuery(sql, categoryType)
        Dim list As New List(Of CashCategory)
        For Each r As DataRow In dt.Rows
            list.Add(Map(r))
        Next
        Return list
    End Function

    ''' <summary>
    ''' Built on ListByType, so the names come in the same built-in-first, then by-name order.
    ''' </summary>
    Public Function ListNames(categoryType As String, activeOnly As Boolean) As List(Of String)
        Dim names As New List(Of String)
        For Each c As CashCategory In ListByType(categoryType, activeOnly)
            names.Add(c.Name)
        Next
        Return names
    End Function

    Public Function GetById(id As Long) As CashCategory
        Dim dt As DataTable = _db.ExecuteQuery(
            "SELECT CashCategoryId, CategoryType, Name, IsBuiltIn, IsActive, CreatedAt, UpdatedAt " &
            "FROM tblCashCategories WHERE CashCategoryId = @a", id)
        ' Returns Nothing for an unknown id; the service turns that into an error.
        If dt.Rows.Count = 0 Then Return Nothing
        Return Map(dt.Rows(0))
    End Function

    ''' <summary>
    ''' Counts inactive rows too, so a deactivated name still blocks a new category of the same type
    ''' with that name.
    ''' </summary>
    Public Function ExistsName(categoryType As String, name As String) As Boolean
        Dim cnt As Integer = Convert.ToInt32(_db.ExecuteScalar(
            "SELECT COUNT(*) FROM tblCashCategories WHERE CategoryType = @a AND Name = @b", categoryType, name))
        Return cnt > 0
    End Function

    ''' <summary>True only for an ACTIVE category of the given type -- what validates the name an
    ''' expense or income row carries.</summary>
    Public Function IsValidName(categoryType As String, name As String) As Boolean
        Dim cnt As Integer = Convert.ToInt32(_db.ExecuteScalar(
            "SELECT COUNT(*) FROM tblCashCategories WHERE CategoryType = @a AND Name = @b AND IsActive = 1",
            categoryType, name))
        Return cnt > 0
    End Function

    Public Function Insert(c As CashCategory) As Long
        _db.ExecuteNonQuery(
            "INSERT INTO tblCashCategories (CategoryType, Name, IsBuiltIn, IsActive, CreatedAt) " &
            "VALUES (@a, @b, @c, @d, @e)",
            c.CategoryType, c.Name, If(c.IsBuiltIn, 1, 0), If(c.IsActive, 1, 0), c.CreatedAt)
        ' The id is read back by the same type and name that were just inserted, not by a
        ' last-insert id.
        Return Convert.ToInt64(_db.ExecuteScalar(
            "SELECT CashCategoryId FROM tblCashCategories WHERE CategoryType = @a AND Name = @b",
            c.CategoryType, c.Name))
    End Function

    ''' <summary>
    ''' Enforces no built-in or duplicate rules; CashCategoryService applies them before calling.
    ''' </summary>
    Public Sub Rename(id As Long, newName As String, now As String)
        _db.ExecuteNonQuery(
            "UPDATE tblCashCategories SET Name = @a, UpdatedAt = @b WHERE CashCategoryId = @c",
            newName, now, id)
    End Sub

    Public Sub SetActive(id As Long, active As Boolean, now As String)
        _db.ExecuteNonQuery(
            "UPDATE tblCashCategories SET IsActive = @a, UpdatedAt = @b WHERE CashCategoryId = @c",
            If(active, 1, 0), now, id)
    End Sub

    ''' <summary>
    ''' Column names here must match the SELECT lists in ListByType and GetById.
    ''' </summary>
    Private Shared Function Map(row As DataRow) As CashCategory
        Return New CashCategory With {
            .CashCategoryId = RowMap.GetLong(row, "CashCategoryId"),
            .CategoryType = RowMap.GetString(row, "CategoryType"),
            .Name = RowMap.GetString(row, "Name"),
            .IsBuiltIn = RowMap.GetBool(row, "IsBuiltIn"),
            .IsActive = RowMap.GetBool(row, "IsActive"),
            .CreatedAt = RowMap.GetString(row, "CreatedAt"),
            .UpdatedAt = RowMap.GetString(row, "UpdatedAt")}
    End Function

End Class
