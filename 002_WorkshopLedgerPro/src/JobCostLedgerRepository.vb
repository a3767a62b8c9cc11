Imports System.Data

' ══════════════════════════════════════════════════════════════════════════════
' JobCostLedgerRepository — Phase 3 §3.3.
'   Folds every financial movement on a job into one append-only table. The
'   aggregate totals (TotalPartsCost / LabourCost / etc.) on tblJobCards stay
'   as denormalised fast-path caches; the JobCosting suite recomputes them
'   transactionally on every post / reverse.
'
'   Amount is signed: positive for charges (IssueToJob, LabourPost, ExternalPost,
'   GoodsInLanded for capitalised inventory), negative for reversals
'   (Reversal, GoodsInLanded unwound on PO void, Scrap-off-job). This lets us
'   answer "what is the net cost?" with a single SUM over the job.
'
'   Quantize (4dp, MidpointRounding.AwayFromZero, matching the existing
'   Permitted-Overrun convention) is applied to every Insert so subsequent
'   SUMs are exact — we never accumulate float drift.
' ══════════════════════════════════════════════════════════════════════════════
Public Class JobCostLedgerRepository

    ''' <summary>
    ''' The provider supplies the non-transactional queries and builds commands for the
    ''' transactional ones.
    ''' </summary>
    Private ReadOnly _db As IDbProvider

    Public Sub New(provider As IDbProvider)
        _db = provider
    End Sub

    ' 4dp banker's avoidance — same convention as RejectionLifecycle and
    ' PermittedOverrunPolicy. Use everywhere this class touches money.
    Public Shared Function Quantize(amount As Decimal) As Decimal
        ' Worked example: 1.23445 becomes 1.2345 here, where banker's rounding would give 1.2344;
        ' -1.23445 becomes -1.2345, so signs round symmetrically.
        Return Math.Round(amount, 4, MidpointRounding.AwayFromZero)
    End Function

    ''' <summary>
    ''' Runs on the caller's connection and transaction, so the row commits or rolls back with the
    ''' caller's other writes. Amount is rounded in place on the caller's entry, and no id is
    ''' written back.
    ''' </summary>
    Public Sub Insert(conn As IDbConnection,
                      tx As IDbTransaction,
                      entry As JobCostLedgerEntry)
        entry.Amount = Quantize(entry.Amount)
        Using cmd = _db.CreateCommand(conn,
            "INSERT INTO tblJobCostLedger " &
            "(JobCardId, MovementType, Amount, SourceType, SourceId, " &
            " Reason, MovementAt, UserId, ActorName, CreatedAt) " &
            "VALUES (@a, @b, @c, @d, @e, @f, @g, @h, @i, @j)")
            ' Microsoft.Data.Sqlite rejects a command on a connection with an open transaction
            ' unless its Transaction is set to that transaction.
            cmd.Transaction = tx
            _db.AddParam(cmd, "@a", entry.JobCardId)
            _db.AddParam(cmd, "@b", entry.MovementType)
            _db.AddParam(cmd, "@c", entry.Amount)
            ' A Nothing string is swapped for DBNull so the column stores NULL; the same pattern
            ' is used for Reason and ActorName.
            _db.AddParam(cmd, "@d", If(entry.SourceType, CType(DBNull.Value, Object)))
            ' Nullable ids are boxed when present and DBNull otherwise; without the cast to
            ' Object, the If would not compile to a single type.
            _db.AddParam(cmd, "@e", If(entry.SourceId.HasValue,
                                        CType(entry.SourceId.Value, Object),
                                        DBNull.Value))
            _db.AddParam(cmd, "@f", If(entry.Reason, CType(DBNull.Value, Object)))
            ' MovementAt and CreatedAt come from the entry and are not generated here, so the
            ' caller must fill both.
            _db.AddParam(cmd, "@g", entry.MovementAt)
            _db.AddParam(cmd, "@h", If(entry.UserId.HasValue,
                                        CType(entry.UserId.Value, Object),
                                        DBNull.Value))
            _db.AddParam(cmd, "@i", If(entry.ActorName, CType(DBNull.Value, Object)))
            _db.AddParam(cmd, "@j", entry.CreatedAt)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Reads each Amount and adds them as Decimal in .NET rather than with SQL SUM. Rows 10.5 and
    ''' -2.25 give 8.25 exactly, and a job with no rows gives 0.
    ''' </summary>
    Public Function SumByJob(jobCardId As Long) As Decimal
        Return SumRows(_db.ExecuteQuery(
            "SELECT Amount FROM tblJobCostLedger WHERE JobCardId = @a",
            jobCardId))
    End Function

    ''' <summary>
    ''' Unlike the other sums, this one adds inside SQLite, whose SUM yields an integer or a
    ''' floating-point value, and then converts the result to Decimal.
    ''' </summary>
    Public Function SumAll() As Decimal
        Return ToDecimal(_db.ExecuteScalar(
            "SELECT SUM(Amount) FROM tblJobCostLedger"))
    End Function

    ''' <summary>
    ''' Same as SumByJob, but only for one movement type; no matching rows gives 0.
    ''' </summary>
    Public Function SumByMovement(jobCardId As Long, movementType As String) As Decimal
        Return SumRows(_db.ExecuteQuery(
            "SELECT Amount FROM tblJobCostLedger " &
            "WHERE JobCardId = @a AND MovementType = @b",
            jobCardId, movementType))
    End Function

    ''' <summary>
    ''' Because it runs on the caller's transaction, the total includes rows already inserted
    ''' earlier in that same transaction.
    ''' </summary>
    Public Function SumByJob(conn As IDbConnection, tx As IDbTransaction,
                             jobCardId As Long) As Decimal
        Using cmd = _db.CreateCommand(conn,
            "SELECT Amount FROM tblJobCostLedger WHERE JobCardId = @a")
            cmd.Transaction = tx
            _db.AddParam(cmd, "@a", jobCardId)
            Return SumReader(cmd)
        End Using
    End Function

    Public Function SumMovementBySource(conn As IDbConnection, tx As IDbTransaction,
                                        jobCardId As Long, movementType As String,
                                        sourceId As Long) As Decimal
        Using cmd = _db.CreateCommand(conn,
            "SELECT Amount FROM tblJobCostLedger " &
            "WHERE JobCardId = @a AND MovementType = @b AND SourceId = @c")
            cmd.Transaction = tx
            _db.AddParam(cmd, "@a", jobCardId)
            _db.AddParam(cmd, "@b", movementType)
            _db.AddParam(cmd, "@c", sourceId)
            Return SumReader(cmd)
        End Using
    End Function

    ''' <summary>
    ''' Only column 0 is read, so the query must select Amount first. NULL amounts are skipped, not
    ''' counted as zero.
    ''' </summary>
    Private Shared Function SumRows(table As DataTable) As Decimal
        Dim total As Decimal = 0D
        For Each row As DataRow In table.Rows
            If Not Convert.IsDBNull(row(0)) Then
                total += Convert.ToDecimal(row(0))
            End If
        Next
        Return total
    End Function

    ''' <summary>
    ''' The reader is disposed before returning, so the command can be reused or disposed by the
    ''' caller.
    ''' </summary>
    Private Shared Function SumReader(cmd As IDbCommand) As Decimal
        Dim total As Decimal = 0D
        Using r As IDataReader = cmd.ExecuteReader()
            While r.Read()
                If Not r.IsDBNull(0) Then total += Convert.ToDecimal(r.GetValue(0))
            End While
        End Using
        Return total
    End Function

    ''' <summary>
    ''' Ordered by JobCostLedgerId, which is insertion order, so entries come back in the order they
    ''' were posted.
    ''' </summary>
    Public Function GetByJob(jobCardId As Long) As List(Of JobCostLedgerEntry)
        Dim dt As DataTable = _db.ExecuteQuery(
            "SELECT JobCostLedgerId, JobCardId, MovementType, Amount, " &
            "       SourceType, SourceId, Reason, MovementAt, UserId, " &
            "       ActorName, CreatedAt " &
            "FROM tblJobCostLedger WHERE JobCardId = @a " &
            "ORDER BY JobCostLedgerId",
            jobCardId)
        Dim result As New List(Of JobCostLedgerEntry)
        For Each row As DataRow In dt.Rows
            result.Add(New JobCostLedgerEntry With {
                .JobCostLedgerId = RowMap.GetLong(row, "JobCostLedgerId"),
                .JobCardId = RowMap.GetLong(row, "JobCardId"),
                .MovementType = RowMap.GetString(row, "MovementType"),
                .Amount = RowMap.GetDecimal(row, "Amount"),
                .SourceType = RowMap.GetString(row, "SourceType"),
                .SourceId = RowMap.GetNullableLong(row, "SourceId"),
                .Reason = RowMap.GetString(row, "Reason"),
                .MovementAt = RowMap.GetString(row, "MovementAt"),
                .UserId = RowMap.GetNullableLong(row, "UserId"),
                .ActorName = RowMap.GetString(row, "ActorName"),
                .CreatedAt = RowMap.GetString(row, "CreatedAt")
            })
        Next
        Return result
    End Function

    ' Converter used by SumAll.
    Private Shared Function ToDecimal(scalar As Object) As Decimal
        ' SUM over an empty table returns NULL, which becomes 0 here.
        If scalar Is Nothing OrElse Convert.IsDBNull(scalar) Then Return 0D
        Return Convert.ToDecimal(scalar)
    End Function

End Class
