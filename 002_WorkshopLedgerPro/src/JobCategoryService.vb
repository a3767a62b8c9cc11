''' <summary>
''' The master list of job types the technician classifies every job under.
''' </summary>
Public Class JobCategoryService

    ''' <summary>
    ''' Manages the job category list on top of JobCategoryRepository. It trims and checks names,
    ''' refuses duplicates, and writes an audit record after each change. Built-in categories cannot
    ''' be renamed or deactivated, though they can be reactivated. A missing actor name is audited
    ''' as "system".
    ''' </summary>
    Private ReadOnly _repo As JobCategoryRepository
    Private ReadOnly _audit As AuditRepository

    Public Sub New(provider As IDbProvider)
        _repo = New JobCategoryRepository(provider)
        _audit = New AuditRepository(provider)
    End Sub

    Public Function List(activeOnly As Boolean) As List(Of JobCategory)
        Return _repo.List(activeOnly)
    End Function

    Public Function ActiveNames() As List(Of String)
        Return _repo.ListNames(True)
    End Function

    Public Function Add(name As String, actorUserId As Long?, actorName As String) As Long
        ' A null name is treated as empty and then rejected.
        Dim clean As String = (If(name, "")).Trim()
        If clean.Length = 0 Then Throw New InvalidOperationException("A category needs a name.")
        ' ExistsName also counts inactive categories, so a deactivated name cannot be added again
        ' as a new row.
        If _repo.ExistsName(clean) Then Throw New InvalidOperationException("A job category named '" & clean & "' already exists.")

        Dim newId As Long = _repo.Insert(New JobCategory With {
            .Name = clean, .IsBuiltIn = False, .IsActive = True, .CreatedAt = DateTime.UtcNow.ToString("o")})
        _audit.Write("Insert", If(actorName, "system"), actorUserId, "JobCategory", newId, "Added job category '" & clean & "'", Nothing, Nothing)
        Return newId
    End Function

    Public Sub Rename(id As Long, newName As String, actorUserId As Long?, actorName As String)
        Dim c As JobCategory = Require(id)
        If c.IsBuiltIn Then Throw New InvalidOperationException("A built-in category cannot be renamed -- reports depend on its name.")

        Dim clean As String = (If(newName, "")).Trim()
        If clean.Length = 0 Then Throw New InvalidOperationException("A category needs a name.")
        ' Example: changing "Servicing" to "servicing" skips the duplicate check, which would
        ' otherwise match the category itself.
        If Not String.Equals(clean, c.Name, StringComparison.OrdinalIgnoreCase) AndAlso _repo.ExistsName(clean) Then
            Throw New InvalidOperationException("A job category named '" & clean & "' already exists.")
        End If

        _repo.Rename(id, clean, DateTime.UtcNow.ToString("o"))
        _audit.Write("Update", If(actorName, "system"), actorUserId, "JobCategory", id, "Renamed job category to '" & clean & "'", Nothing, Nothing)
    End Sub

    Public Sub SetActive(id As Long, active As Boolean, actorUserId As Long?, actorName As String)
        Dim c As JobCategory = Require(id)
        ' Only turning a built-in off is refused; reactivating one passes.
        If c.IsBuiltIn AndAlso Not active Then Throw New InvalidOperationException("A built-in category cannot be deactivated.")
        _repo.SetActive(id, active, DateTime.UtcNow.ToString("o"))
        _audit.Write("Update", If(actorName, "system"), actorUserId, "JobCategory", id,
                     If(active, "Reactivated", "Deactivated") & " job category '" & c.Name & "'", Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Throws for an unknown id so callers never update or audit a row that does not exist.
    ''' </summary>
    Private Function Require(id As Long) As JobCategory
        Dim c As JobCategory = _repo.GetById(id)
        If c Is Nothing Then Throw New InvalidOperationException("Category not found.")
        Return c
    End Function

End Class
