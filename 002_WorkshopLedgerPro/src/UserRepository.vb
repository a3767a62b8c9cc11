Imports System.Data

Public Class UserRepository

    ''' <summary>
    ''' Every query and update in this class goes through this provider; the class holds no other
    ''' state.
    ''' </summary>
    Private ReadOnly _db As IDbProvider

    ''' <summary>
    ''' Map reads each of these names, so a column added to Map must also be added here, or the
    ''' SELECTs will not return it.
    ''' </summary>
    Private Const SelectColumns As String =
        "UserId, Username, PasswordHash, PasswordSalt, HashIterations, " &
        "FullName, RoleName, IsActive, LastLoginAt, FailedLoginCount, " &
        "LockedUntil, MustChangePassword, CreatedAt, UpdatedAt"

    Public Sub New(provider As IDbProvider)
        _db = provider
    End Sub

    ''' <summary>
    ''' IsActive and MustChangePassword are stored as 1/0 (see Insert) and read back into Booleans
    ''' through GetBool.
    ''' </summary>
    Private Shared Function Map(row As DataRow) As AppUser
        Return New AppUser With {
            .UserId = RowMap.GetLong(row, "UserId"),
            .Username = RowMap.GetString(row, "Username"),
            .PasswordHash = RowMap.GetString(row, "PasswordHash"),
            .PasswordSalt = RowMap.GetString(row, "PasswordSalt"),
            .HashIterations = RowMap.GetInt(row, "HashIterations"),
            .FullName = RowMap.GetString(row, "FullName"),
            .RoleName = RowMap.GetString(row, "RoleName"),
            .IsActive = RowMap.GetBool(row, "IsActive"),
            .LastLoginAt = RowMap.GetString(row, "LastLoginAt"),
            .FailedLoginCount = RowMap.GetInt(row, "FailedLoginCount"),
            .LockedUntil = RowMap.GetString(row, "LockedUntil"),
            .MustChangePassword = RowMap.GetBool(row, "MustChangePassword"),
            .CreatedAt = RowMap.GetString(row, "CreatedAt"),
            .UpdatedAt = RowMap.GetString(row, "UpdatedAt")
        }
    End Function

    Public Function Insert(user As AppUser) As Long
        ' A single UTC round-trip timestamp is used for the CreatedAt column and is copied onto
        ' the object. UpdatedAt is not set on insert.
        Dim now As String = DateTime.UtcNow.ToString("o")
        ' Parameters bind by position, @a through @l, in the order of the column list. Booleans
        ' are written as 1 or 0.
        Dim id As Long = _db.ExecuteInsert(
            "INSERT INTO tblUsers (Username, PasswordHash, PasswordSalt, " &
            "HashIterations, FullName, RoleName, IsActive, LastLoginAt, " &
            "FailedLoginCount, LockedUntil, MustChangePassword, CreatedAt) " &
            "VALUES (@a, @b, @c, @d, @e, @f, @g, @h, @i, @j, @k, @l)",
            user.Username, user.PasswordHash, user.PasswordSalt,
            user.HashIterations, user.FullName, user.RoleName,
            If(user.IsActive, 1, 0), user.LastLoginAt,
            user.FailedLoginCount, user.LockedUntil,
            If(user.MustChangePassword, 1, 0), now)
        ' The caller's object is changed in place, so after the insert it carries its new UserId
        ' and CreatedAt.
        user.UserId = id
        user.CreatedAt = now
        Return id
    End Function

    Public Function GetByUsername(username As String) As AppUser
        ' A Nothing username returns Nothing without touching the database.
        If username Is Nothing Then Return Nothing
        ' Loads every user and compares in memory, ignoring case, so "Admin" and "admin" find the
        ' same row. The SELECT has no ORDER BY, so if two names differ only by case, whichever row
        ' comes first wins. Inactive users are returned as well.
        Dim dt As DataTable = _db.ExecuteQuery(
            "SELECT " & SelectColumns & " FROM tblUsers")
        For Each row As DataRow In dt.Rows
            If String.Equals(RowMap.GetString(row, "Username"),
                             username, StringComparison.OrdinalIgnoreCase) Then
                Return Map(row)
            End If
        Next
        Return Nothing
    End Function

    Public Function GetById(userId As Long) As AppUser
        Dim dt As DataTable = _db.ExecuteQuery(
            "SELECT " & SelectColumns & " FROM tblUsers WHERE UserId = @a",
            userId)
        ' An unknown id gives Nothing instead of an exception.
        If dt.Rows.Count = 0 Then Return Nothing
        Return Map(dt.Rows(0))
    End Function

    Public Function ListActive() As List(Of AppUser)
        Dim dt As DataTable = _db.ExecuteQuery(
            "SELECT " & SelectColumns & " FROM tblUsers " &
            "WHERE IsActive = 1 ORDER BY Username")
        Dim result As New List(Of AppUser)
        For Each row As DataRow In dt.Rows
            result.Add(Map(row))
        Next
        Return result
    End Function

    Public Function ListAll() As List(Of AppUser)
        Dim dt As DataTable = _db.ExecuteQuery(
            "SELECT " & SelectColumns & " FROM tblUsers ORDER BY Username")
        Dim result As New List(Of AppUser)
        For Each row As DataRow In dt.Rows
            result.Add(Map(row))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Counts every row, inactive users included.
    ''' </summary>
    Public Function CountUsers() As Integer
        Return Convert.ToInt32(_db.ExecuteScalar(
            "SELECT COUNT(*) FROM tblUsers"))
    End Function

    ''' <summary>
    ''' Clears the failure count and any lock. LastLoginAt takes the time the caller supplies, while
    ''' UpdatedAt is always the current UTC time.
    ''' </summary>
    Public Sub RecordSuccessfulLogin(userId As Long, loginAt As String)
        _db.ExecuteNonQuery(
            "UPDATE tblUsers SET FailedLoginCount = 0, LockedUntil = NULL, " &
            "LastLoginAt = @a, UpdatedAt = @b WHERE UserId = @c",
            loginAt, DateTime.UtcNow.ToString("o"), userId)
    End Sub

    ''' <summary>
    ''' The caller works out the new count and the lock expiry; this only stores them as given and
    ''' does not add one to the stored count.
    ''' </summary>
    Public Sub RecordFailedLogin(userId As Long, failedCount As Integer, lockedUntilOrNull As String)
        _db.ExecuteNonQuery(
            "UPDATE tblUsers SET FailedLoginCount = @a, LockedUntil = @b, " &
            "UpdatedAt = @c WHERE UserId = @d",
            failedCount, lockedUntilOrNull,
            DateTime.UtcNow.ToString("o"), userId)
    End Sub

    ''' <summary>
    ''' Hash, salt and iteration count are written together so they always match one another. The
    ''' failure count and lock are also reset, so setting a password unlocks the account.
    ''' </summary>
    Public Sub UpdatePassword(userId As Long, passwordHash As String,
                              passwordSalt As String, iterations As Integer,
                              mustChange As Boolean)
        _db.ExecuteNonQuery(
            "UPDATE tblUsers SET PasswordHash = @a, PasswordSalt = @b, " &
            "HashIterations = @c, MustChangePassword = @d, " &
            "FailedLoginCount = 0, LockedUntil = NULL, UpdatedAt = @e " &
            "WHERE UserId = @f",
            passwordHash, passwordSalt, iterations,
            If(mustChange, 1, 0), DateTime.UtcNow.ToString("o"), userId)
    End Sub

    ''' <summary>
    ''' Leaves password and lockout fields untouched. Setting isActive to False removes the user
    ''' from ListActive, but GetByUsername still finds them.
    ''' </summary>
    Public Sub UpdateProfile(userId As Long, fullName As String,
                             roleName As String, isActive As Boolean)
        _db.ExecuteNonQuery(
            "UPDATE tblUsers SET FullName = @a, RoleName = @b, " &
            "IsActive = @c, UpdatedAt = @d WHERE UserId = @e",
            fullName, roleName, If(isActive, 1, 0),
            DateTime.UtcNow.ToString("o"), userId)
    End Sub

    ''' <summary>
    ''' Same reset as RecordSuccessfulLogin, except LastLoginAt is left as it was.
    ''' </summary>
    Public Sub Unlock(userId As Long)
        _db.ExecuteNonQuery(
            "UPDATE tblUsers SET FailedLoginCount = 0, LockedUntil = NULL, " &
            "UpdatedAt = @a WHERE UserId = @b",
            DateTime.UtcNow.ToString("o"), userId)
    End Sub

End Class
