Imports System.Data

Public Class AuditRepository

    ''' <summary>
    ''' These strings go into the EventType column, and CountByEventType matches them exactly, so
    ''' changing one splits the counts between old and new rows.
    ''' </summary>
    Public Const EventLoginSuccess As String = "Login.Success"
    Public Const EventLoginFailure As String = "Login.Failure"
    Public Const EventLoginLockout As String = "Login.Lockout"
    Public Const EventLoginLogout As String = "Login.Logout"

    Private ReadOnly _db As IDbProvider

    Public Sub New(provider As IDbProvider)
        _db = provider
    End Sub

    ''' <summary>
    ''' One UTC timestamp fills both EventAt and CreatedAt. WorkstationName is the name of the
    ''' machine that writes the row. Returns the new AuditLogId.
    ''' </summary>
    Public Function Write(eventType As String,
                          actorName As String,
                          Optional userId As Long? = Nothing,
                          Optional entityName As String = Nothing,
                          Optional entityId As Long? = Nothing,
                          Optional summary As String = Nothing,
                          Optional oldValue As String = Nothing,
                          Optional newValue As String = Nothing) As Long
        Dim now As String = DateTime.UtcNow.ToString("o")
        Return _db.ExecuteInsert(
            "INSERT INTO tblAuditLog " &
            "(EventAt, UserId, ActorName, EventType, EntityName, EntityId, " &
            " Summary, OldValue, NewValue, WorkstationName, CreatedAt) " &
            "VALUES (@a, @b, @c, @d, @e, @f, @g, @h, @i, @j, @k)",
            now,
            If(userId.HasValue, CType(userId.Value, Object), Nothing),
            actorName,
            eventType,
            entityName,
            If(entityId.HasValue, CType(entityId.Value, Object), Nothing),
            summary, oldValue, newValue,
            Environment.MachineName,
            now)
    End Function

    Public Sub LogLoginSuccess(userId As Long, username As String)
        ' All session events use entity "Session" with no entity id and no old or new values, so
        ' only the event type and summary tell them apart.
        Write(EventLoginSuccess, username, userId, "Session", Nothing, "Signed in")
    End Sub

    ''' <summary>
    ''' The user id is optional, so a failure can be logged with only the name that was typed.
    ''' </summary>
    Public Sub LogLoginFailure(username As String, Optional userId As Long? = Nothing)
        Write(EventLoginFailure, username, userId, "Session", Nothing, "Failed sign-in")
    End Sub

    Public Sub LogLoginLockout(userId As Long, username As String)
        Write(EventLoginLockout, username, userId, "Session", Nothing, "Account locked after repeated failures")
    End Sub

    Public Sub LogLogout(userId As Long, username As String)
        Write(EventLoginLogout, username, userId, "Session", Nothing, "Signed out")
    End Sub

    ''' <summary>
    ''' Newest first by AuditLogId, not EventAt; maxRows = 50 gives the 50 most recently inserted
    ''' rows. OldValue and NewValue are not selected.
    ''' </summary>
    Public Function Recent(maxRows As Integer) As DataTable
        Return _db.ExecuteQuery(
            "SELECT AuditLogId, EventAt, UserId, ActorName, EventType, " &
            "       EntityName, EntityId, Summary, WorkstationName " &
            "FROM tblAuditLog ORDER BY AuditLogId DESC LIMIT @a",
            maxRows)
    End Function

    Public Function CountByEventType(eventType As String) As Integer
        Return Convert.ToInt32(_db.ExecuteScalar(
            "SELECT COUNT(*) FROM tblAuditLog WHERE EventType = @a",
            eventType))
    End Function

End Class
