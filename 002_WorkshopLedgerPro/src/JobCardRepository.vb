Imports System.Collections.Generic

''' <summary>
''' CRUD layer for tblJobCards and tblJobStatusHistory (provider-aware).
''' </summary>
Public Class JobCardRepository

    ''' <summary>
    ''' Provider shared by every query here; it supplies commands, parameters, transactions and the
    ''' SQL suffix that returns a new row's key.
    ''' </summary>
    Private ReadOnly _db As IDbProvider
    ''' <summary>
    ''' Hands out job card numbers. It is built on the same provider, so a number is drawn on the
    ''' connection and transaction of the insert that uses it.
    ''' </summary>
    Private ReadOnly _seq As NumberSequenceService

    ''' <summary>
    ''' Column list shared by GetById and the List methods, and it must name every column that Map
    ''' reads. Adding a field means changing this list and Map together, or Map will look up a
    ''' column the query did not return.
    ''' </summary>
    Private Const Cols As String =
        "JobCardId, JobCardNumber, CustomerId, VehicleId, DateOpened, " &
        "ExpectedCompletionDate, DateClosed, CurrentStatus, OdometerReading, FuelLevel, " &
        "CustomerComplaint, DiagnosisSummary, AssignedTechnicianId, JobCategory, Priority, " &
        "CreatedAt, UpdatedAt"

    Public Sub New(provider As IDbProvider)
        _db = provider
        ' The sequence service gets the same provider instance, so it runs against the same
        ' database as the repository.
        _seq = New NumberSequenceService(provider)
    End Sub

    ''' <summary>
    ''' Turns one tblJobCards row into a JobCard. Dates and timestamps stay as stored strings, and
    ''' the two nullable ids come back as Nothing when the column is NULL.
    ''' </summary>
    Private Shared Function Map(row As Data.DataRow) As JobCard
        Return New JobCard With {
            .JobCardId = RowMap.GetLong(row, "JobCardId"),
            .JobCardNumber = RowMap.GetString(row, "JobCardNumber"),
            .CustomerId = RowMap.GetLong(row, "CustomerId"),
            .VehicleId = RowMap.GetLong(row, "VehicleId"),
            .DateOpened = RowMap.GetString(row, "DateOpened"),
            .ExpectedCompletionDate = RowMap.GetString(row, "ExpectedCompletionDate"),
            .DateClosed = RowMap.GetString(row, "DateClosed"),
            .CurrentStatus = RowMap.GetString(row, "CurrentStatus"),
            .OdometerReading = RowMap.GetNullableLong(row, "OdometerReading"),
            .FuelLevel = RowMap.GetString(row, "FuelLevel"),
            .CustomerComplaint = RowMap.GetString(row, "CustomerComplaint"),
            .DiagnosisSummary = RowMap.GetString(row, "DiagnosisSummary"),
            .AssignedTechnicianId = RowMap.GetNullableLong(row, "AssignedTechnicianId"),
            .JobCategory = RowMap.GetString(row, "JobCategory"),
            .Priority = RowMap.GetString(row, "Priority"),
            .CreatedAt = RowMap.GetString(row, "CreatedAt"),
            .UpdatedAt = RowMap.GetString(row, "UpdatedAt")
        }
    End Function

#Region "JobCard"

    ''' <summary>
    ''' Stand-alone insert that runs the transactional overload inside its own transaction. That
    ''' overload writes the new key into j, and this method returns it from there. The job card
    ''' number and the row are therefore committed or rolled back together.
    ''' </summary>
    Public Function Insert(j As JobCard) As Long
        _db.RunInTransaction(Sub(conn, tx)
                                 Insert(conn, tx, j)
                             End Sub)
        Return j.JobCardId
    End Function

    ''' <summary>
    ''' Transactional insert for callers that already hold a connection and transaction, for example
    ''' to write a job card and its first status history row as one unit. The new key and CreatedAt
    ''' are written back onto j.
    ''' </summary>
    Public Function Insert(conn As Data.IDbConnection, tx As Data.IDbTransaction, j As JobCard) As Long
        ' A card with no number, either Nothing or empty, gets the next "JobCard" code inside the
        ' caller's transaction. A number the caller already set is kept as given.
        If String.IsNullOrEmpty(j.JobCardNumber) Then
            j.JobCardNumber = _seq.NextCode(conn, tx, "JobCard")
        End If
        ' One UTC round-trip timestamp is used both for the stored CreatedAt and for the value
        ' copied back onto j, so the object and the row match exactly. UpdatedAt is left unset on
        ' insert.
        Dim now As String = DateTime.UtcNow.ToString("o")
        ' The provider's LastInsertIdSql is appended to the INSERT, so the ExecuteScalar call
        ' below returns the key the database assigned to the new row.
        Using cmd = _db.CreateCommand(conn,
            "INSERT INTO tblJobCards (JobCardNumber, CustomerId, VehicleId, DateOpened, " &
            "ExpectedCompletionDate, DateClosed, CurrentStatus, OdometerReading, FuelLevel, " &
            "CustomerComplaint, DiagnosisSummary, AssignedTechnicianId, JobCategory, Priority, CreatedAt) " &
            "VALUES (@a, @b, @c, @d, @e, @f, @g, @h, @i, @j, @k, @l, @m, @n, @o)" & _db.LastInsertIdSql)
            ' Enlists the command in the caller's transaction, so the insert commits or rolls back
            ' together with the rest of that work.
            cmd.Transaction = tx
            _db.AddParam(cmd, "@a", j.JobCardNumber)
            _db.AddParam(cmd, "@b", j.CustomerId)
            _db.AddParam(cmd, "@c", j.VehicleId)
            _db.AddParam(cmd, "@d", j.DateOpened)
            ' Optional text fields that are Nothing are sent as DBNull so the column stores NULL.
            ' JobCardNumber, DateOpened, CurrentStatus, CustomerComplaint and Priority are passed
            ' exactly as they are.
            _db.AddParam(cmd, "@e", If(CObj(j.ExpectedCompletionDate), DBNull.Value))
            _db.AddParam(cmd, "@f", If(CObj(j.DateClosed), DBNull.Value))
            _db.AddParam(cmd, "@g", j.CurrentStatus)
            ' Nullable numbers are unwrapped when they have a value and sent as DBNull when they
            ' do not.
            _db.AddParam(cmd, "@h", If(j.OdometerReading.HasValue, CObj(j.OdometerReading.Value), DBNull.Value))
            _db.AddParam(cmd, "@i", If(CObj(j.FuelLevel), DBNull.Value))
            _db.AddParam(cmd, "@j", j.CustomerComplaint)
            _db.AddParam(cmd, "@k", If(CObj(j.DiagnosisSummary), DBNull.Value))
            _db.AddParam(cmd, "@l", If(j.AssignedTechnicianId.HasValue, CObj(j.AssignedTechnicianId.Value), DBNull.Value))
            _db.AddParam(cmd, "@m", If(CObj(j.JobCategory), DBNull.Value))
            _db.AddParam(cmd, "@n", j.Priority)
            _db.AddParam(cmd, "@o", now)
            ' The scalar comes from the appended LastInsertIdSql and is converted to Int64 to
            ' become the card's key.
            j.JobCardId = Convert.ToInt64(cmd.ExecuteScalar())
        End Using
        j.CreatedAt = now
        Return j.JobCardId
    End Function

    ''' <summary>
    ''' Returns Nothing when no card has this id, so callers must check before using the result.
    ''' </summary>
    Public Function GetById(jobCardId As Long) As JobCard
        Dim dt = _db.ExecuteQuery("SELECT " & Cols & " FROM tblJobCards WHERE JobCardId = @a", jobCardId)
        If dt.Rows.Count = 0 Then Return Nothing
        Return Map(dt.Rows(0))
    End Function

    ''' <summary>Updates only the status/closing columns.</summary>
    Public Sub UpdateStatus(jobCardId As Long, newStatus As String, dateClosedOrNull As String)
        ' Stamps UpdatedAt with the current UTC time and leaves every other column untouched.
        _db.ExecuteNonQuery(
            "UPDATE tblJobCards SET CurrentStatus = @a, DateClosed = @b, UpdatedAt = @c " &
            "WHERE JobCardId = @d",
            newStatus, dateClosedOrNull, DateTime.UtcNow.ToString("o"), jobCardId)
    End Sub

    ''' <summary>Transactional variant.</summary>
    Public Sub UpdateStatus(conn As Data.IDbConnection, tx As Data.IDbTransaction,
                            jobCardId As Long, newStatus As String, dateClosedOrNull As String)
        ' Same update as the overload above, but it runs on the caller's connection and
        ' transaction. A status change can then be committed atomically with its history row from
        ' InsertHistory.
        Using cmd = _db.CreateCommand(conn,
            "UPDATE tblJobCards SET CurrentStatus = @a, DateClosed = @b, UpdatedAt = @c " &
            "WHERE JobCardId = @d")
            cmd.Transaction = tx
            _db.AddParam(cmd, "@a", newStatus)
            ' A Nothing closing date becomes DBNull, which sets DateClosed to NULL. Use this to
            ' reopen a card.
            _db.AddParam(cmd, "@b", If(CObj(dateClosedOrNull), DBNull.Value))
            _db.AddParam(cmd, "@c", DateTime.UtcNow.ToString("o"))
            _db.AddParam(cmd, "@d", jobCardId)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Passing Nothing as the id clears the assignment, and UpdatedAt is stamped either way.
    ''' </summary>
    Public Sub UpdateAssignedTechnician(jobCardId As Long, technicianIdOrNull As Long?)
        _db.ExecuteNonQuery(
            "UPDATE tblJobCards SET AssignedTechnicianId = @a, UpdatedAt = @b WHERE JobCardId = @c",
            If(technicianIdOrNull.HasValue, CObj(technicianIdOrNull.Value), Nothing),
            DateTime.UtcNow.ToString("o"), jobCardId)
    End Sub

    Public Sub UpdateDiagnosis(jobCardId As Long, diagnosisSummary As String)
        _db.ExecuteNonQuery(
            "UPDATE tblJobCards SET DiagnosisSummary = @a, UpdatedAt = @b WHERE JobCardId = @c",
            diagnosisSummary, DateTime.UtcNow.ToString("o"), jobCardId)
    End Sub

    Public Function ListByStatus(status As String) As List(Of JobCard)
        ' Newest first. The order follows the stored DateOpened text.
        Dim dt = _db.ExecuteQuery("SELECT " & Cols & " FROM tblJobCards WHERE CurrentStatus = @a ORDER BY DateOpened DESC", status)
        Dim result As New List(Of JobCard)
        For Each row As Data.DataRow In dt.Rows
            result.Add(Map(row))
        Next
        Return result
    End Function

    Public Function ListAll() As List(Of JobCard)
        Dim dt = _db.ExecuteQuery("SELECT " & Cols & " FROM tblJobCards ORDER BY DateOpened DESC")
        Dim result As New List(Of JobCard)
        For Each row As Data.DataRow In dt.Rows
            result.Add(Map(row))
        Next
        Return result
    End Function

    Public Function ListByVehicle(vehicleId As Long) As List(Of JobCard)
        Dim dt = _db.ExecuteQuery("SELECT " & Cols & " FROM tblJobCards WHERE VehicleId = @a ORDER BY DateOpened DESC", vehicleId)
        Dim result As New List(Of JobCard)
        For Each row As Data.DataRow In dt.Rows
            result.Add(Map(row))
        Next
        Return result
    End Function

    Public Function CountAll() As Integer
        ' COUNT(*) may come back as a 64-bit value depending on the provider, so it is converted
        ' to Integer here.
        Return Convert.ToInt32(_db.ExecuteScalar("SELECT COUNT(*) FROM tblJobCards"))
    End Function

#End Region

#Region "Status history"

    ''' <summary>
    ''' Stand-alone wrapper for InsertHistory that opens its own transaction and returns the key
    ''' written back onto h.
    ''' </summary>
    Public Function InsertHistory(h As JobStatusHistory) As Long
        _db.RunInTransaction(Sub(conn, tx)
                                 InsertHistory(conn, tx, h)
                             End Sub)
        Return h.JobStatusHistoryId
    End Function

    ''' <summary>
    ''' Inserts one status transition, taking FromStatus and ToStatus as given. ChangedAt is
    ''' supplied by the caller and CreatedAt is stamped here. Use it together with the transactional
    ''' UpdateStatus so the card and its history never disagree.
    ''' </summary>
    Public Function InsertHistory(conn As Data.IDbConnection, tx As Data.IDbTransaction, h As JobStatusHistory) As Long
        Dim now As String = DateTime.UtcNow.ToString("o")
        Using cmd = _db.CreateCommand(conn,
            "INSERT INTO tblJobStatusHistory (JobCardId, FromStatus, ToStatus, ChangedAt, " &
            "ChangedByUserId, ActorName, Note, CreatedAt) " &
            "VALUES (@a, @b, @c, @d, @e, @f, @g, @h)" & _db.LastInsertIdSql)
            cmd.Transaction = tx
            _db.AddParam(cmd, "@a", h.JobCardId)
            ' A Nothing FromStatus is stored as NULL.
            _db.AddParam(cmd, "@b", If(CObj(h.FromStatus), DBNull.Value))
            _db.AddParam(cmd, "@c", h.ToStatus)
            _db.AddParam(cmd, "@d", h.ChangedAt)
            _db.AddParam(cmd, "@e", If(h.ChangedByUserId.HasValue, CObj(h.ChangedByUserId.Value), DBNull.Value))
            _db.AddParam(cmd, "@f", If(CObj(h.ActorName), DBNull.Value))
            _db.AddParam(cmd, "@g", If(CObj(h.Note), DBNull.Value))
            _db.AddParam(cmd, "@h", now)
            ' The key comes back through the appended LastInsertIdSql and is written onto h.
            h.JobStatusHistoryId = Convert.ToInt64(cmd.ExecuteScalar())
        End Using
        h.CreatedAt = now
        Return h.JobStatusHistoryId
    End Function

    ''' <summary>
    ''' Returns the card's transitions ordered by their keys, so they come back in the order the
    ''' rows were inserted. If the card has no history, the list is empty rather than Nothing.
    ''' </summary>
    Public Function ListHistory(jobCardId As Long) As List(Of JobStatusHistory)
        Dim dt = _db.ExecuteQuery(
            "SELECT JobStatusHistoryId, JobCardId, FromStatus, ToStatus, ChangedAt, " &
            "ChangedByUserId, ActorName, Note, CreatedAt, UpdatedAt " &
            "FROM tblJobStatusHistory WHERE JobCardId = @a ORDER BY JobStatusHistoryId", jobCardId)
        Dim result As New List(Of JobStatusHistory)
        For Each row As Data.DataRow In dt.Rows
            result.Add(New JobStatusHistory With {
                .JobStatusHistoryId = RowMap.GetLong(row, "JobStatusHistoryId"),
                .JobCardId = RowMap.GetLong(row, "JobCardId"),
                .FromStatus = RowMap.GetString(row, "FromStatus"),
                .ToStatus = RowMap.GetString(row, "ToStatus"),
                .ChangedAt = RowMap.GetString(row, "ChangedAt"),
                .ChangedByUserId = RowMap.GetNullableLong(row, "ChangedByUserId"),
                .ActorName = RowMap.GetString(row, "ActorName"),
                .Note = RowMap.GetString(row, "Note"),
                .CreatedAt = RowMap.GetString(row, "CreatedAt"),
                .UpdatedAt = RowMap.GetString(row, "UpdatedAt")
            })
        Next
        Return result
    End Function

#End Region

End Class
