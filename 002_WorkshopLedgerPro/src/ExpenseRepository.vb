Option Strict On
Option Explicit On

Imports System.Data

''' <summary>
''' Data-access for tblExpenses.
''' Insert runs inside a transaction owned by ExpenseService.
''' </summary>
Public Class ExpenseRepository

    ''' <summary>
    ''' Builds commands on caller-supplied connections for InsertExpense and VoidExpense, and runs
    ''' standalone queries for the sums and lists.
    ''' </summary>
    Private ReadOnly _db As IDbProvider

    Public Sub New(provider As IDbProvider)
        _db = provider
    End Sub

    Public Function InsertExpense(conn As IDbConnection, tx As IDbTransaction,
                                  e As Expense) As Long
        ' LastInsertIdSql is appended so that ExecuteScalar returns the new ExpenseId, which is
        ' also written back onto e.
        Using cmd = _db.CreateCommand(conn,
            "INSERT INTO tblExpenses " &
            "(ExpenseNumber, ExpenseDate, Category, Description, Amount, " &
            " PaymentMethod, PaidToName, SupplierId, JobCardId, " &
            " PaidByUserId, PaidByActorName, IsVoided, CreatedAt) " &
            "VALUES (@a, @b, @c, @d, @e, @f, @g, @h, @i, @j, @k, @l, @m)" & _db.LastInsertIdSql)
            cmd.Transaction = tx
            ' ExpenseNumber may be Nothing and is then stored as DBNull. Unlike the service
            ' catalogue, no number is generated here.
            _db.AddParam(cmd, "@a", If(e.ExpenseNumber, CType(DBNull.Value, Object)))
            _db.AddParam(cmd, "@b", e.ExpenseDate)
            _db.AddParam(cmd, "@c", e.Category)
            _db.AddParam(cmd, "@d", e.Description)
            _db.AddParam(cmd, "@e", e.Amount)
            _db.AddParam(cmd, "@f", e.PaymentMethod)
            _db.AddParam(cmd, "@g", e.PaidToName)
            ' SupplierId, JobCardId and PaidByUserId are optional links stored as DBNull when
            ' absent. An expense with no JobCardId is never picked up by SumUnvoidedByJob or
            ' ListNonVoidByJob.
            _db.AddParam(cmd, "@h", If(e.SupplierId.HasValue, CType(e.SupplierId.Value, Object), DBNull.Value))
            _db.AddParam(cmd, "@i", If(e.JobCardId.HasValue, CType(e.JobCardId.Value, Object), DBNull.Value))
            _db.AddParam(cmd, "@j", If(e.PaidByUserId.HasValue, CType(e.PaidByUserId.Value, Object), DBNull.Value))
            _db.AddParam(cmd, "@k", e.PaidByActorName)
            ' New expenses always start as not voided. VoidExpense is the only method here that
            ' sets the flag.
            _db.AddParam(cmd, "@l", 0)
            _db.AddParam(cmd, "@m", e.CreatedAt)
            Dim raw = cmd.ExecuteScalar()
            e.ExpenseId = Convert.ToInt64(raw)
            Return e.ExpenseId
        End Using
    End Function

    ''' <summary>
    ''' A soft void: the row and its amount remain, and only IsVoided, VoidReason and UpdatedAt
    ''' change, so the per-job sum and list stop counting it. An unknown expenseId updates nothing
    ''' and raises no error.
    ''' </summary>
    ''' <returns>False when no live row matched (unknown or already voided).</returns>
    Public Function VoidExpense(conn As IDbConnection, tx As IDbTransaction,
                                expenseId As Long, reason As String) As Boolean
        Using cmd = _db.CreateCommand(conn,
            "UPDATE tblExpenses SET IsVoided = 1, VoidReason = @a, UpdatedAt = @b " &
            "WHERE ExpenseId = @c AND IsVoided = 0")
            cmd.Transaction = tx
            _db.AddParam(cmd, "@a", reason)
            _db.AddParam(cmd, "@b", DateTime.UtcNow.ToString("o"))
            _db.AddParam(cmd, "@c", expenseId)
            Return cmd.ExecuteNonQuery() > 0
        End Using
    End Function

    ''' <summary>Sums non-void expenses for a given job. Outside a transaction.</summary>
    Public Function SumUnvoidedByJob(jobCardId As Long) As Decimal
        ' Adds up, in code, the non-voided amounts recorded against the job and skips NULL
        ' amounts. Example: expenses of 40, 60 and a voided 15 give 100. A job with no expenses
        ' gives 0.
        Dim total As Decimal = 0D
        For Each r As DataRow In _db.ExecuteQuery(
            "SELECT Amount FROM tblExpenses WHERE JobCardId = @a AND IsVoided = 0",
            jobCardId).Rows
            If Not Convert.IsDBNull(r(0)) Then
                total += Convert.ToDecimal(r(0))
            End If
        Next
        Return total
    End Function

    ' ══════════════════════════════════════════════════════════════════════
    '  Read queries
    ' ══════════════════════════════════════════════════════════════════════

    Private Const SelectColumns As String =
        "ExpenseId, ExpenseNumber, ExpenseDate, Category, Description, Amount, " &
        "PaymentMethod, PaidToName, SupplierId, JobCardId, " &
        "PaidByUserId, PaidByActorName, IsVoided, VoidReason, CreatedAt, UpdatedAt"

    ''' <summary>
    ''' Shared by GetById, ListRecent and ListNonVoidByJob. It reads by column name, so
    ''' SelectColumns must include every column named here.
    ''' </summary>
    Private Shared Function Map(row As DataRow) As Expense
        Return New Expense With {
            .ExpenseId = RowMap.GetLong(row, "ExpenseId"),
            .ExpenseNumber = RowMap.GetString(row, "ExpenseNumber"),
            .ExpenseDate = RowMap.GetString(row, "ExpenseDate"),
            .Category = RowMap.GetString(row, "Category"),
            .Description = RowMap.GetString(row, "Description"),
            .Amount = RowMap.GetDecimal(row, "Amount"),
            .PaymentMethod = RowMap.GetString(row, "PaymentMethod"),
            .PaidToName = RowMap.GetString(row, "PaidToName"),
            .SupplierId = RowMap.GetNullableLong(row, "SupplierId"),
            .JobCardId = RowMap.GetNullableLong(row, "JobCardId"),
            .PaidByUserId = RowMap.GetNullableLong(row, "PaidByUserId"),
            .PaidByActorName = RowMap.GetString(row, "PaidByActorName"),
            .IsVoided = RowMap.GetBool(row, "IsVoided"),
            .VoidReason = RowMap.GetString(row, "VoidReason"),
            .CreatedAt = RowMap.GetString(row, "CreatedAt"),
            .UpdatedAt = RowMap.GetString(row, "UpdatedAt")
        }
    End Function

    Public Function GetById(expenseId As Long) As Expense
        Dim t = _db.ExecuteQuery(
            "SELECT " & SelectColumns & " FROM tblExpenses WHERE ExpenseId = @a",
            expenseId)
        ' Returns Nothing when no expense has this id.
        If t.Rows.Count = 0 Then Return Nothing
        Return Map(t.Rows(0))
    End Function

    ''' <summary>
    ''' The query has no row limit, so every expense is loaded, highest ExpenseId first, with voided
    ''' ones included. The list is then cut once it holds maxRows items.
    ''' </summary>
    Public Function ListRecent(maxRows As Integer) As List(Of Expense)
        Dim t = _db.ExecuteQuery(
            "SELECT " & SelectColumns & " FROM tblExpenses " &
            "ORDER BY ExpenseId DESC")
        Dim result As New List(Of Expense)
        For Each r As DataRow In t.Rows
            result.Add(Map(r))
            ' The check runs after each add. The list therefore stops at exactly maxRows when
            ' there are enough rows, and holds every row when there are fewer.
            If result.Count >= maxRows Then Exit For
        Next
        Return result
    End Function

    Public Function ListNonVoidByJob(jobCardId As Long) As List(Of Expense)
        ' Uses the same filter as SumUnvoidedByJob, so it lists the rows that method adds up,
        ' highest ExpenseId first.
        Dim t = _db.ExecuteQuery(
            "SELECT " & SelectColumns & " FROM tblExpenses " &
            "WHERE JobCardId = @a AND IsVoided = 0 ORDER BY ExpenseId DESC",
            jobCardId)
        Dim result As New List(Of Expense)
        For Each r As DataRow In t.Rows
            result.Add(Map(r))
        Next
        Return result
    End Function

End Class
