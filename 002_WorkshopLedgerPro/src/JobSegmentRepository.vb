Imports System.Collections.Generic

''' <summary>
''' CRUD layer for tblJobSegments (provider-aware).
''' </summary>
Public Class JobSegmentRepository

    ''' <summary>
    ''' Provider used for every segment query and transaction.
    ''' </summary>
    Private ReadOnly _db As IDbProvider

    ''' <summary>
    ''' Column list read by Map. Keep the two in step.
    ''' </summary>
    Private Const Cols As String =
        "JobSegmentId, JobCardId, SegmentNumber, Title, JobCategory, Description, " &
        "AssignedTechnicianId, AssignedTechnicianName, SegmentStatus, DateOpened, " &
        "DateCompleted, CancelReason, Notes, CreatedAt, UpdatedAt"

    Public Sub New(provider As IDbProvider)
        _db = provider
    End Sub

    ''' <summary>
    ''' Runs the transactional overload in its own transaction. The lambda captures that overload's
    ''' return value in newId so it can be returned after the commit.
    ''' </summary>
    Public Function Insert(seg As JobSegment) As Long
        Dim newId As Long = 0
        _db.RunInTransaction(Sub(conn, tx)
                                 newId = Insert(conn, tx, seg)
                             End Sub)
        Return newId
    End Function

    ''' <summary>
    ''' Inserts a segment on the caller's transaction. The caller must supply SegmentNumber, usually
    ''' from NextSegmentNumber, because this method does not number segments itself. The new key is
    ''' written back onto seg.
    ''' </summary>
    Public Function Insert(conn As Data.IDbConnection, tx As Data.IDbTransaction, seg As JobSegment) As Long
        Dim now As String = DateTime.UtcNow.ToString("o")
        ' Unlike job cards, a CreatedAt or DateOpened already set on the segment is kept. Only an
        ' empty value is filled with the current UTC time, which also updates seg itself.
        If String.IsNullOrEmpty(seg.CreatedAt) Then seg.CreatedAt = now
        If String.IsNullOrEmpty(seg.DateOpened) Then seg.DateOpened = now
        Using cmd = _db.CreateCommand(conn,
            "INSERT INTO tblJobSegments (JobCardId, SegmentNumber, Title, JobCategory, Description, " &
            "AssignedTechnicianId, AssignedTechnicianName, SegmentStatus, DateOpened, DateCompleted, " &
            "CancelReason, Notes, CreatedAt) " &
            "VALUES (@a, @b, @c, @d, @e, @f, @g, @h, @i, @j, @k, @l, @m)" & _db.LastInsertIdSql)
            ' Enlists the insert in the caller's transaction so it commits or rolls back with that
            ' work.
            cmd.Transaction = tx
            _db.AddParam(cmd, "@a", seg.JobCardId)
            _db.AddParam(cmd, "@b", seg.SegmentNumber)
            _db.AddParam(cmd, "@c", seg.Title)
            ' Optional fields are stored as NULL when they are Nothing. Title and SegmentStatus
            ' are sent exactly as they are.
            _db.AddParam(cmd, "@d", If(CObj(seg.JobCategory), DBNull.Value))
            _db.AddParam(cmd, "@e", If(CObj(seg.Description), DBNull.Value))
            _db.AddParam(cmd, "@f", If(seg.AssignedTechnicianId.HasValue, CObj(seg.AssignedTechnicianId.Value), DBNull.Value))
            _db.AddParam(cmd, "@g", If(CObj(seg.AssignedTechnicianName), DBNull.Value))
            _db.AddParam(cmd, "@h", seg.SegmentStatus)
            _db.AddParam(cmd, "@i", seg.DateOpened)
            _db.AddParam(cmd, "@j", If(CObj(seg.DateCompleted), DBNull.Value))
            _db.AddParam(cmd, "@k", If(CObj(seg.CancelReason), DBNull.Value))
            _db.AddParam(cmd, "@l", If(CObj(seg.Notes), DBNull.Value))
            _db.AddParam(cmd, "@m", seg.CreatedAt)
            seg.JobSegmentId = Convert.ToInt64(cmd.ExecuteScalar())
            Return seg.JobSegmentId
        End Using
    End Function

    ''' <summary>
    ''' Overwrites every editable column from seg, so fields the caller leaves as Nothing are
    ''' cleared to NULL. JobCardId, SegmentNumber, DateOpened and CreatedAt are never changed here,
    ''' and UpdatedAt is stamped with the current UTC time.
    ''' </summary>
    Public Sub Update(seg As JobSegment)
        _db.ExecuteNonQuery(
            "UPDATE tblJobSegments SET Title = @a, JobCategory = @b, Description = @c, " &
            "AssignedTechnicianId = @d, AssignedTechnicianName = @e, SegmentStatus = @f, " &
            "DateCompleted = @g, CancelReason = @h, Notes = @i, UpdatedAt = @j " &
            "WHERE JobSegmentId = @k",
            seg.Title, If(CObj(seg.JobCategory), DBNull.Value), If(CObj(seg.Description), DBNull.Value),
            If(seg.AssignedTechnicianId.HasValue, CObj(seg.AssignedTechnicianId.Value), DBNull.Value),
            If(CObj(seg.AssignedTechnicianName), DBNull.Value),
            seg.SegmentStatus,
            If(CObj(seg.DateCompleted), DBNull.Value),
            If(CObj(seg.CancelReason), DBNull.Value),
            If(CObj(seg.Notes), DBNull.Value),
            DateTime.UtcNow.ToString("o"),
            seg.JobSegmentId)
    End Sub

    ''' <summary>
    ''' Returns Nothing when no segment has this id.
    ''' </summary>
    Public Function GetById(jobSegmentId As Long) As JobSegment
        Dim dt = _db.ExecuteQuery("SELECT " & Cols & " FROM tblJobSegments WHERE JobSegmentId = @a", jobSegmentId)
        If dt.Rows.Count = 0 Then Return Nothing
        Return Map(dt.Rows(0))
    End Function

    Public Function ListByJob(jobCardId As Long) As List(Of JobSegment)
        ' Segments come back in SegmentNumber order, and both Progress and ListNonTerminal depend
        ' on this list.
        Dim dt = _db.ExecuteQuery("SELECT " & Cols & " FROM tblJobSegments WHERE JobCardId = @a ORDER BY SegmentNumber", jobCardId)
        Dim result As New List(Of JobSegment)
        For Each row As Data.DataRow In dt.Rows
            result.Add(Map(row))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Filters ListByJob in memory with IsTerminal, keeping segments that are neither Completed nor
    ''' Cancelled and preserving their number order.
    ''' </summary>
    Public Function ListNonTerminal(jobCardId As Long) As List(Of JobSegment)
        Dim result As New List(Of JobSegment)
        For Each s In ListByJob(jobCardId)
            If Not IsTerminal(s.SegmentStatus) Then result.Add(s)
        Next
        Return result
    End Function

    Public Function NextSegmentNumber(jobCardId As Long) As Integer
        ' MAX returns NULL when the job has no segments yet, so the first number is 1. Otherwise
        ' numbering continues after the highest number used so far; for example, numbers 1, 2 and
        ' 5 give 6, and gaps are not reused.
        Dim scalar = _db.ExecuteScalar("SELECT MAX(SegmentNumber) FROM tblJobSegments WHERE JobCardId = @a", jobCardId)
        If scalar Is Nothing OrElse Convert.IsDBNull(scalar) Then Return 1
        Return Convert.ToInt32(scalar) + 1
    End Function

    Public Function CountByJob(jobCardId As Long) As Integer
        Return Convert.ToInt32(_db.ExecuteScalar("SELECT COUNT(*) FROM tblJobSegments WHERE JobCardId = @a", jobCardId))
    End Function

    ''' <summary>
    ''' Builds the "done/total" text shown for a job. For example, three segments with one
    ''' Completed, one Cancelled and one open give "2/3".
    ''' </summary>
    Public Function Progress(jobCardId As Long) As String
        Dim segs = ListByJob(jobCardId)
        ' A job with zero segments or a single segment gets an empty string instead of a count.
        If segs.Count <= 1 Then Return ""
        Dim terminal = 0
        For Each s In segs
            If IsTerminal(s.SegmentStatus) Then terminal += 1
        Next
        Return terminal & "/" & segs.Count
    End Function

    ''' <summary>
    ''' A status is terminal when it equals Completed or Cancelled, ignoring case. A Nothing or
    ''' unknown status counts as not terminal.
    ''' </summary>
    Public Shared Function IsTerminal(status As String) As Boolean
        Return String.Equals(status, "Completed", StringComparison.OrdinalIgnoreCase) _
            OrElse String.Equals(status, "Cancelled", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function Map(row As Data.DataRow) As JobSegment
        Dim s As New JobSegment With {
            .JobSegmentId = RowMap.GetLong(row, "JobSegmentId"),
            .JobCardId = RowMap.GetLong(row, "JobCardId"),
            .SegmentNumber = CInt(RowMap.GetLong(row, "SegmentNumber")),
            .Title = RowMap.GetString(row, "Title"),
            .JobCategory = RowMap.GetString(row, "JobCategory"),
            .Description = RowMap.GetString(row, "Description"),
            .AssignedTechnicianId = If(row.IsNull("AssignedTechnicianId"), CType(Nothing, Long?), CType(RowMap.GetLong(row, "AssignedTechnicianId"), Long?)),
            .AssignedTechnicianName = RowMap.GetString(row, "AssignedTechnicianName"),
            .SegmentStatus = RowMap.GetString(row, "SegmentStatus"),
            .DateOpened = RowMap.GetString(row, "DateOpened"),
            .DateCompleted = RowMap.GetString(row, "DateCompleted"),
            .CancelReason = RowMap.GetString(row, "CancelReason"),
            .Notes = RowMap.GetString(row, "Notes"),
            .CreatedAt = RowMap.GetString(row, "CreatedAt"),
            .UpdatedAt = RowMap.GetString(row, "UpdatedAt")
        }
        Return s
    End Function

End Class
