Imports System.Collections.Generic

''' <summary>
''' In-memory role/menu permission lookup, so the UI can ask whether a role
''' may use a menu key without a DB round-trip per call. Built from
''' <c>tblMenuPermissions</c>.
''' </summary>
Public NotInheritable Class PermissionChecker

    ''' <summary>
    ''' Keys have the "role|menukey" form built by Norm, and each value is the IsAllowed flag.
    ''' </summary>
    Private ReadOnly _rows As Dictionary(Of String, Boolean)

    ''' <summary>Constructs directly from an in-memory dictionary keyed on
    ''' "role|menuKey" returning the IsAllowed flag. Normally callers should
    ''' use <see cref="Load"/> to populate from the database.</summary>
    Public Sub New(rows As Dictionary(Of String, Boolean))
        ' The dictionary is kept as given, not copied or normalised. IsAllowed looks up lowercase
        ' Norm keys, so caller-built keys must be lowercase unless the dictionary's own comparer
        ' ignores case.
        _rows = rows
    End Sub

    Private Shared Function Norm(roleName As String, menuKey As String) As String
        ' Nothing becomes an empty string, and both parts are lowercased so matching ignores case:
        ' ("Front Desk", "JobCards.View") gives "front desk|jobcards.view".
        Return (If(roleName, "")).ToLowerInvariant() & "|" & (If(menuKey, "")).ToLowerInvariant()
    End Function

    ''' <summary>Loads every row from <c>tblMenuPermissions</c> into a checker.</summary>
    Public Shared Function Load(provider As IDbProvider) As PermissionChecker
        Dim rows As New Dictionary(Of String, Boolean)
        Dim dt = provider.ExecuteQuery(
            "SELECT RoleName, MenuKey, IsAllowed FROM tblMenuPermissions")
        For Each row As System.Data.DataRow In dt.Rows
            ' If two rows share a role and key after lowercasing, the later row overwrites the
            ' earlier one.
            rows(Norm(RowMap.GetString(row, "RoleName"), RowMap.GetString(row, "MenuKey"))) =
                RowMap.GetBool(row, "IsAllowed")
        Next
        Return New PermissionChecker(rows)
    End Function

    ''' <summary>Return True if <paramref name="roleName"/> is granted
    ''' <paramref name="menuKey"/>. Uses the umbrella catalogue for
    ''' fall-through resolution: an exact-key miss falls back to the catalogue
    ''' parent key. Absence of any matching row is denied.</summary>
    Public Function IsAllowed(roleName As String, menuKey As String) As Boolean
        Dim current As String = menuKey
        ' An explicit row ends the walk whether it allows or denies. Only a missing row falls back
        ' to the umbrella parent. Because the seeder writes a row for every key, seeded roles
        ' always stop at the exact key; for example, a Cashier asking for Invoices.Void gets its
        ' stored 0, not the Invoices.View grant.
        Do While Not String.IsNullOrEmpty(current)
            Dim allowed As Boolean
            If _rows.TryGetValue(Norm(roleName, current), allowed) Then
                Return allowed
            End If
            current = MenuCatalogue.Umbrella(current)
        Loop
        ' A denial comes back when no row matches the key or its parent, and also when menuKey is
        ' Nothing or empty, since the loop never runs.
        Return False
    End Function

End Class
