''' <summary>
''' The master lists the expense and income screens pick their category from. Small tables,
''' so rename and de-activate instead of delete -- a category already saved against a
''' transaction must keep resolving.
''' </summary>
Public Class CashCategoryService

    ''' <summary>
    ''' Manages the Income and Expense category lists on top of CashCategoryRepository and checks
    ''' input before each write. The type is normalised to exactly "Income" or "Expense" on add,
    ''' names are trimmed, and a duplicate name within a type is refused. Built-in categories can be
    ''' neither renamed nor deactivated, though reactivating one is allowed. Each change writes to
    ''' the repository first and then audits it, with a missing actor name recorded as "system".
    ''' </summary>
    Private ReadOnly _repo As CashCategoryRepository
    Private ReadOnly _audit As AuditRepository

    Public Sub New(provider As IDbProvider)
        _repo = New CashCategoryRepository(provider)
        _audit = New AuditRepository(provider)
    End Sub

    ''' <summary>
    ''' Unlike Add, this passes categoryType through without normalising it.
    ''' </summary>
    Public Function List(categoryType As String, activeOnly As Boolean) As List(Of CashCategory)
        Return _repo.ListByType(categoryType, activeOnly)
    End Function

    Public Function ActiveNames(categoryType As String) As List(Of String)
        Return _repo.ListNames(categoryType, True)
    End Function

    Public Function Add(categoryType As String, name As String, actorUserId As Long?, actorName As String) As Long
        Dim type As String = NormalizeType(categoryType)
        ' A null name is treated as empty and then rejected like a blank one.
        Dim clean As String = (If(name, "")).Trim()
        If clean.Length = 0 Then Throw New InvalidOperationException("A category needs a name.")
        If _repo.ExistsName(type, clean) Then
            Throw New InvalidOperationException("A " & type & " category named '" & clean & "' already exists.")
        End If

        ' Timestamps are UTC round-trip ("o") strings, the same form Rename and SetActive write to
        ' UpdatedAt.
        Dim newId As Long = _repo.Insert(New CashCategory With {
            .CategoryType = type, .Name = clean, .IsBuiltIn = False, .IsActive = True,
            .CreatedAt = DateTime.UtcNow.ToString("o")})
        _audit.Write("Insert", If(actorName, "system"), actorUserId, "CashCategory", newId,
                     "Added " & type & " category '" & clean & "'", Nothing, Nothing)
        Return newId
    End Function

    Public Sub Rename(id As Long, newName As String, actorUserId As Long?, actorName As String)
        Dim c As CashCategory = Require(id)
        If c.IsBuiltIn Then
            Throw New InvalidOperationException("A built-in category cannot be renamed -- reports and WIP booking depend on its name.")
        End If

        Dim clean As String = (If(newName, "")).Trim()
        If clean.Length = 0 Then Throw New InvalidOperationException("A category needs a name.")
        ' The duplicate check is skipped when only the case changes: renaming "Fuel" to "fuel" is
        ' allowed even though ExistsName would find the category itself.
        If Not String.Equals(clean, c.Name, StringComparison.OrdinalIgnoreCase) AndAlso
           _repo.ExistsName(c.CategoryType, clean) Then
            Throw New InvalidOperationException("A " & c.CategoryType & " category named '" & clean & "' already exists.")
        End If

        _repo.Rename(id, clean, DateTime.UtcNow.ToString("o"))
        _audit.Write("Update", If(actorName, "system"), actorUserId, "CashCategory", id, "Renamed category to '" & clean & "'", Nothing, Nothing)
    End Sub

    Public Sub SetActive(id As Long, active As Boolean, actorUserId As Long?, actorName As String)
        Dim c As CashCategory = Require(id)
        ' Only deactivation is blocked for built-ins; SetActive with True still runs for them.
        If c.IsBuiltIn AndAlso Not active Then
            Throw New InvalidOperationException("A built-in category cannot be deactivated.")
        End If
        _repo.SetActive(id, active, DateTime.UtcNow.ToString("o"))
        ' c was read before the update, so the audit text carries the category's current name.
        _audit.Write("Update", If(actorName, "system"), actorUserId, "CashCategory", id,
                     If(active, "Reactivated", "Deactivated") & " category '" & c.Name & "'", Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Turns an unknown id into an error so Rename and SetActive never act on a missing row.
    ''' </summary>
    Private Function Require(id As Long) As CashCategory
        Dim c As CashCategory = _repo.GetById(id)
        If c Is Nothing Then Throw New InvalidOperationException("Category not found.")
        Return c
    End Function

    ''' <summary>
    ''' Example: "income" becomes "Income". Null, blank or any other text throws, so only the two
    ''' canonical values ever reach the table.
    ''' </summary>
    Private Shared Function NormalizeType(categoryType As String) As String
        If String.Equals(categoryType, "Income", StringComparison.OrdinalIgnoreCase) Then Return "Income"
        If String.Equals(categoryType, "Expense", StringComparison.OrdinalIgnoreCase) Then Return "Expense"
        Throw New InvalidOperationException("Category type must be Income or Expense.")
    End Function

End Class
