Imports System.Data

''' <summary>tblJobCategories -- the master list of job types. Rename / deactivate, never
''' delete: a category already attached to a job must keep resolving.</summary>
Public Class JobCategoryRepository

    ''' <summary>
    ''' Reads and writes tblJobCategories with parameterised SQL and maps rows through Map. Lists
    ''' put built-in categories first, then sort by name, with an option to return only active ones.
    ''' Insert recovers the new id by selecting on the name, which depends on names staying unique,
    ''' as the service checks before inserting.
    ''' </summary>
    Private ReadOnly _db As IDbProvider

    Public Sub New(provider As IDbProvider)
        _db = provider
    End Sub

    Public Function List(activeOnly As Boolean) As List(Of JobCategory)
        ' The trailing space keeps the SQL valid when this fragment is joined to the ORDER BY.
        Dim where As String = If(activeOnly, "WHERE IsActive = 1 ", "")
        Dim dt As DataTable = _db.ExecuteQuery(
            "SELECT JobCategoryId, Name, IsBuiltIn, IsActive, CreatedAt, UpdatedAt " &
            "FROM tblJobCategories " & where & "ORDER BY IsBuiltIn DESC, Name")
        Dim result As New List(Of JobCategory)
        For Each r As DataRow In dt.Rows
            result.Add(Map(r))
        Next
        Return result
    End Function

    Public Function ListNames(activeOnly As Boolean) As List(Of String)
        Dim names As New List(Of String)
        For Each c As JobCategory In List(activeOnly)
            names.Add(c.Name)
        Next
        Return names
    End Function

    Public Function GetById(id As Long) As JobCategory
        Dim dt As DataTable = _db.ExecuteQuery(
            "SELECT JobCategoryId, Name, IsBuiltIn, IsActive, CreatedAt, UpdatedAt " &
            "FROM tblJobCategories WHERE JobCategoryId = @a", id)
        If dt.Rows.Count = 0 Then Return Nothing
        Return Map(dt.Rows(0))
    End Function

    ''' <summary>
    ''' Counts active and inactive rows alike; only IsValidName restricts to active ones.
    ''' </summary>
    Public Function ExistsName(name As String) As Boolean
        Return Convert.ToInt32(_db.ExecuteScalar(
            "SELECT COUNT(*) FROM tblJobCategories WHERE Name = @a", name)) > 0
    End Function

    ''' <summary>True only for an ACTIVE category -- what the job form validates against.</summary>
    Public Function IsValidName(name As String) As Boolean
        Return Convert.ToInt32(_db.ExecuteScalar(
            "SELECT COUNT(*) FROM tblJobCategories WHERE Name = @a AND IsActive = 1", name)) > 0
    End Function

    Public Function Insert(c As JobCategory) As Long
        _db.ExecuteNonQuery(
            "INSERT INTO tblJobCategories (Name, IsBuiltIn, IsActive, CreatedAt) VALUES (@a, @b, @c, @d)",
            c.Name, If(c.IsBuiltIn, 1, 0), If(c.IsActive, 1, 0), c.CreatedAt)
        ' Reads the id back by the name just inserted.
        Return Convert.ToInt64(_db.ExecuteScalar(
            "SELECT JobCategoryId FROM tblJobCategories WHERE Name = @a", c.Name))
    End Function

    ''' <summary>
    ''' No built-in or duplicate checks happen here; JobCategoryService makes them first.
    ''' </summary>
    Public Sub Rename(id As Long, newName As String, now As String)
        _db.ExecuteNonQuery(
            "UPDATE tblJobCategories SET Name = @a, UpdatedAt = @b WHERE JobCategoryId = @c",
            newName, now, id)
    End Sub

    Public Sub SetActive(id As Long, active As Boolean, now As String)
        _db.ExecuteNonQuery(
            "UPDATE tblJobCategories SET IsActive = @a, UpdatedAt = @b WHERE JobCategoryId = @c",
            If(active, 1, 0), now, id)
    End Sub

    Private Shared Function Map(row As DataRow) As JobCategory
        Return New JobCategory With {
            .JobCategoryId = RowMap.GetLong(row, "JobCategoryId"),
            .Name = RowMap.GetString(row, "Name"),
            .IsBuiltIn = RowMap.GetBool(row, "IsBuiltIn"),
            .IsActive = RowMap.GetBool(row, "IsActive"),
            .CreatedAt = RowMap.GetString(row, "CreatedAt"),
            .UpdatedAt = RowMap.GetString(row, "UpdatedAt")}
    End Function

End Class
