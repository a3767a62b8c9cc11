''' <summary>
''' tblOtherIncome persistence [W-1]. Writes run on the caller's connection
''' and transaction; SELECTs use _db directly.
''' </summary>
Public Class OtherIncomeRepository

    ''' <summary>
    ''' Reads and writes income records in tblOtherIncome. InsertIncome and VoidIncome take the
    ''' caller's connection and transaction, so they commit or roll back with the surrounding work,
    ''' while GetById and ListInWindow query through the provider and convert rows with Map. Records
    ''' are never deleted: voiding sets a flag and a reason, and ListInWindow leaves voided rows
    ''' out. The provider held here builds the commands and parameters for both paths.
    ''' </summary>
    Private ReadOnly _db As IDbProvider

    Public Sub New(provider As IDbProvider)
        _db = provider
    End Sub

    Public Function InsertIncome(conn As IDbConnection, tx As IDbTransaction, i As OtherIncome) As Long
        ' LastInsertIdSql is appended to the INSERT so that one ExecuteScalar both inserts the row
        ' and returns the new id. IsVoided is written as 0; VoidReason and UpdatedAt are left
        ' unset.
        Using cmd As IDbCommand = _db.CreateCommand(conn,
            "INSERT INTO tblOtherIncome (IncomeNumber, IncomeDate, Category, Description, Amount, PaymentMethod, ReceivedFromName, ReceivedByUserId, ReceivedByActorName, IsVoided, CreatedAt) " &
            "VALUES (@a, @b, @c, @d, @e, @f, @g, @h, @i, 0, @j)" & _db.LastInsertIdSql)
            ' The command must join any pending transaction on the caller's connection, so tx is
            ' attached here.
            cmd.Transaction = tx
            _db.AddParam(cmd, "@a", i.IncomeNumber)
            _db.AddParam(cmd, "@b", i.IncomeDate)
            _db.AddParam(cmd, "@c", i.Category)
            _db.AddParam(cmd, "@d", i.Description)
            _db.AddParam(cmd, "@e", i.Amount)
            _db.AddParam(cmd, "@f", i.PaymentMethod)
            _db.AddParam(cmd, "@g", i.ReceivedFromName)
            ' An empty ReceivedByUserId goes in as DBNull, so the column stores NULL.
            _db.AddParam(cmd, "@h", If(i.ReceivedByUserId.HasValue, CObj(i.ReceivedByUserId.Value), DBNull.Value))
            _db.AddParam(cmd, "@i", i.ReceivedByActorName)
            _db.AddParam(cmd, "@j", i.CreatedAt)
            ' The generated id is written back onto the passed object as well as returned.
            i.OtherIncomeId = Convert.ToInt64(cmd.ExecuteScalar())
            Return i.OtherIncomeId
        End Using
    End Function

    ''' <summary>
    ''' An unknown id matches no row, and the call returns without error; voiding again replaces
    ''' VoidReason and UpdatedAt.
    ''' </summary>
    Public Sub VoidIncome(conn As IDbConnection, tx As IDbTransaction, otherIncomeId As Long, reason As String)
        Using cmd As IDbCommand = _db.CreateCommand(conn,
            "UPDATE tblOtherIncome SET IsVoided = 1, VoidReason = @a, UpdatedAt = @b WHERE OtherIncomeId = @c")
            cmd.Transaction = tx
            _db.AddParam(cmd, "@a", reason)
            _db.AddParam(cmd, "@b", DateTime.UtcNow.ToString("o"))
            _db.AddParam(cmd, "@c", otherIncomeId)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Function GetById(otherIncomeId As Long) As OtherIncome
        Dim t = _db.ExecuteQuery(
            "SELECT OtherIncomeId, IncomeNumber, IncomeDate, Category, Description, Amount, PaymentMethod, ReceivedFromName, ReceivedByUserId, ReceivedByActorName, IsVoided, VoidReason, CreatedAt, UpdatedAt " &
            "FROM tblOtherIncome WHERE OtherIncomeId = @a", otherIncomeId)
        ' Returns Nothing when no row has the id.
        If t.Rows.Count = 0 Then Return Nothing
        Return Map(t.Rows(0))
    End Function

    ''' <summary>Active (non-voided) other-income rows posted within
    ''' [fromYmd, toExclusiveYmd), oldest-first — the P&amp;L window query.</summary>
    Public Function ListInWindow(fromYmd As String, toExclusiveYmd As String) As List(Of OtherIncome)
        ' IncomeDate is compared as text, so the window is only correct when dates and bounds
        ' share one fixed-width year-month-day text form. The upper bound is exclusive, so
        ' back-to-back windows never count a row twice.
        Dim result As New List(Of OtherIncome)()
        For Each row As DataRow In _db.ExecuteQuery(
            "SELECT OtherIncomeId, IncomeNumber, IncomeDate, Category, Description, Amount, PaymentMethod, ReceivedFromName, ReceivedByUserId, ReceivedByActorName, IsVoided, VoidReason, CreatedAt, UpdatedAt " &
            "FROM tblOtherIncome WHERE IsVoided = 0 AND IncomeDate >= @a AND IncomeDate < @b ORDER BY IncomeDate, OtherIncomeId",
            fromYmd, toExclusiveYmd).Rows
            result.Add(Map(row))
        Next
        Return result
    End Function

    ''' <summary>
    ''' ReceivedByUserId is handled inline so that a NULL comes back as Nothing rather than a
    ''' number; the other columns go through RowMap.
    ''' </summary>
    Private Shared Function Map(row As DataRow) As OtherIncome
        Return New OtherIncome With {
            .OtherIncomeId = RowMap.GetLong(row, "OtherIncomeId"),
            .IncomeNumber = RowMap.GetString(row, "IncomeNumber"),
            .IncomeDate = RowMap.GetString(row, "IncomeDate"),
            .Category = RowMap.GetString(row, "Category"),
            .Description = RowMap.GetString(row, "Description"),
            .Amount = RowMap.GetDecimal(row, "Amount"),
            .PaymentMethod = RowMap.GetString(row, "PaymentMethod"),
            .ReceivedFromName = RowMap.GetString(row, "ReceivedFromName"),
            .ReceivedByUserId = If(Convert.IsDBNull(row("ReceivedByUserId")), CType(Nothing, Long?), Convert.ToInt64(row("ReceivedByUserId"))),
            .ReceivedByActorName = RowMap.GetString(row, "ReceivedByActorName"),
            .IsVoided = RowMap.GetBool(row, "IsVoided"),
            .VoidReason = RowMap.GetString(row, "VoidReason"),
            .CreatedAt = RowMap.GetString(row, "CreatedAt"),
            .UpdatedAt = RowMap.GetString(row, "UpdatedAt")}
    End Function

End Class
