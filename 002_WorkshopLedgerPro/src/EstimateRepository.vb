''' <summary>
''' DAL for Estimate and EstimateLine. Provider-abstracted. All writes accept an
''' IDbConnection and IDbTransaction from SafeExecuteInTransaction.
''' </summary>
Public Class EstimateRepository

    ''' <summary>
    ''' The provider builds commands, binds parameters and supplies dialect SQL such as
    ''' LastInsertIdSql. This repository never opens, commits or rolls back anything, so the
    ''' transaction belongs to the caller.
    ''' </summary>
    Private ReadOnly _db As IDbProvider

    Public Sub New(provider As IDbProvider)
        _db = provider
    End Sub


    ' ==================== Inserts ====================

    ''' <summary>
    ''' Inserts the Estimate header inside a transaction and returns
    ''' the new EstimateId.
    ''' </summary>
    Public Function InsertEstimate(conn As IDbConnection, tx As IDbTransaction,
                                   ByVal est As Estimate) As Long
        ' The provider's LastInsertIdSql is appended after the INSERT so that the same command
        ' yields a scalar, which is read below as the new key. Without it, ExecuteScalar would
        ' return nothing usable for the conversion.
        Using cmd As IDbCommand = _db.CreateCommand(conn,
                "INSERT INTO tblEstimates (EstimateNumber, JobCardId, EstimateDate, " &
                "Subtotal, DiscountAmount, VatAmount, TotalAmount, " &
                "ApprovalStatus, Notes, CreatedAt) " &
                "VALUES (@a, @b, @c, @d, @e, @f, @g, @h, @i, @j)" & _db.LastInsertIdSql)
            cmd.Transaction = tx
            _db.AddParam(cmd, "@a", est.EstimateNumber)
            _db.AddParam(cmd, "@b", est.JobCardId)
            _db.AddParam(cmd, "@c", est.EstimateDate)
            _db.AddParam(cmd, "@d", est.Subtotal)
            _db.AddParam(cmd, "@e", est.DiscountAmount)
            _db.AddParam(cmd, "@f", est.VatAmount)
            _db.AddParam(cmd, "@g", est.TotalAmount)
            _db.AddParam(cmd, "@h", est.ApprovalStatus)
            ' A Nothing Notes is stored as NULL. The other fields are bound as they are, so
            ' ApprovalStatus, EstimateDate and CreatedAt must already be set on est by the caller.
            _db.AddParam(cmd, "@i", If(CObj(est.Notes), DBNull.Value))
            _db.AddParam(cmd, "@j", est.CreatedAt)

            ' The key is written back onto est as well as returned, so lines built afterwards in
            ' the same transaction can take est.EstimateId as their parent.
            est.EstimateId = Convert.ToInt64(cmd.ExecuteScalar())
            Return est.EstimateId
        End Using
    End Function

    ''' <summary>
    ''' Lines must be inserted after their header, in the same transaction, because EstimateId comes
    ''' from InsertEstimate. The new line's key is not read back, so callers that need it reload
    ''' through GetLines.
    ''' </summary>
    Public Sub InsertLine(conn As IDbConnection, tx As IDbTransaction,
                          ByVal line As EstimateLine)
        Using cmd As IDbCommand = _db.CreateCommand(conn,
                "INSERT INTO tblEstimateLines (EstimateId, LineType, Description, " &
                "Quantity, UnitPrice, LineTotal, InventoryItemId, " &
                "IsCustomerSupplied, CreatedAt, JobSegmentId) " &
                "VALUES (@a, @b, @c, @d, @e, @f, @g, @h, @i, @j)")
            cmd.Transaction = tx
            _db.AddParam(cmd, "@a", line.EstimateId)
            _db.AddParam(cmd, "@b", line.LineType)
            _db.AddParam(cmd, "@c", line.Description)
            _db.AddParam(cmd, "@d", line.Quantity)
            _db.AddParam(cmd, "@e", line.UnitPrice)
            _db.AddParam(cmd, "@f", line.LineTotal)
            ' Empty nullable ids are written as NULL rather than zero, so a line with no stock
            ' item or job segment stays distinct from one pointing at key 0.
            _db.AddParam(cmd, "@g", If(line.InventoryItemId.HasValue,
                                      CObj(line.InventoryItemId.Value),
                                      DBNull.Value))
            ' The flag is stored as the integer 1 or 0, not as a Boolean value.
            _db.AddParam(cmd, "@h", If(line.IsCustomerSupplied, 1, 0))
            _db.AddParam(cmd, "@i", line.CreatedAt)
            _db.AddParam(cmd, "@j", If(line.JobSegmentId.HasValue,
                                      CObj(line.JobSegmentId.Value),
                                      DBNull.Value))
            cmd.ExecuteNonQuery()
        End Using
    End Sub


    ' ==================== Updates ====================

    ''' <summary>
    ''' Updates the approval fields on the Estimate header.
    ''' </summary>
    Public Sub UpdateApproval(conn As IDbConnection, tx As IDbTransaction,
                              ByVal estimateId As Long,
                              ByVal status As String,
                              ByVal approverName As String,
                              ByVal approvedAt As String,
                              ByVal channel As String)
        ' Every approval column is overwritten, so passing Nothing for approverName, approvedAt or
        ' channel clears a value set earlier. approvedAt is stored exactly as the caller formats
        ' it, while UpdatedAt is stamped here.
        Using cmd As IDbCommand = _db.CreateCommand(conn,
                "UPDATE tblEstimates " &
                "SET ApprovalStatus = @a, " &
                "ApprovedByCustomerName = @b, " &
                "ApprovedAt = @c, " &
                "ApprovalChannel = @d, " &
                "UpdatedAt = @e " &
                "WHERE EstimateId = @f")
            cmd.Transaction = tx
            _db.AddParam(cmd, "@a", status)
            _db.AddParam(cmd, "@b", If(approverName, CObj(DBNull.Value)))
            _db.AddParam(cmd, "@c", If(approvedAt, CObj(DBNull.Value)))
            _db.AddParam(cmd, "@d", If(channel, CObj(DBNull.Value)))
            ' The round-trip "o" format in UTC keeps UpdatedAt in one consistent text form across
            ' all the update methods in this class.
            _db.AddParam(cmd, "@e", DateTime.UtcNow.ToString("o"))
            _db.AddParam(cmd, "@f", estimateId)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Sets the SupersededByEstimateId link when a newer estimate replaces this one.
    ''' </summary>
    Public Sub SetSuperseded(conn As IDbConnection, tx As IDbTransaction,
                             ByVal oldEstimateId As Long,
                             ByVal newEstimateId As Long,
                             ByVal status As String)
        ' Only the old estimate's row changes: it gets the caller's status and a pointer to
        ' newEstimateId. The newer estimate carries no back-link, so finding a replacement means
        ' following SupersededByEstimateId forward from the old row.
        Using cmd As IDbCommand = _db.CreateCommand(conn,
                "UPDATE tblEstimates " &
                "SET ApprovalStatus = @a, " &
                "SupersededByEstimateId = @b, " &
                "UpdatedAt = @c " &
                "WHERE EstimateId = @d")
            cmd.Transaction = tx
            _db.AddParam(cmd, "@a", status)
            _db.AddParam(cmd, "@b", newEstimateId)
            _db.AddParam(cmd, "@c", DateTime.UtcNow.ToString("o"))
            _db.AddParam(cmd, "@d", oldEstimateId)
            cmd.ExecuteNonQuery()
        End Using
    End Sub


    ' ==================== Subtotal / totals ====================

    Public Function SumLines(conn As IDbConnection, tx As IDbTransaction,
                             ByVal estimateId As Long) As Decimal
        ' The read runs on the caller's connection and transaction, so lines inserted earlier in
        ' the same uncommitted transaction are counted.
        Using cmd As IDbCommand = _db.CreateCommand(conn,
                "SELECT LineTotal FROM tblEstimateLines WHERE EstimateId = @a")
            cmd.Transaction = tx
            _db.AddParam(cmd, "@a", estimateId)
            Dim total As Decimal = 0D
            Using reader As IDataReader = cmd.ExecuteReader()
                While reader.Read()
                    ' NULL totals are skipped, and an estimate with no rows gives 0. For lines of
                    ' 100.00, NULL and 25.50 the result is 125.50.
                    If Not reader.IsDBNull(0) Then total += Convert.ToDecimal(reader.GetValue(0))
                End While
            End Using
            Return total
        End Using
    End Function

    ''' <summary>
    ''' Subtotal, VatAmount and TotalAmount are rewritten; DiscountAmount stays as stored.
    ''' The total passed in must therefore already account for it, typically computed from
    ''' SumLines in the same transaction.
    ''' </summary>
    Public Sub UpdateTotals(conn As IDbConnection, tx As IDbTransaction,
                            ByVal estimateId As Long,
                            ByVal subtotal As Decimal,
                            ByVal vat As Decimal,
                            ByVal total As Decimal)
        Using cmd As IDbCommand = _db.CreateCommand(conn,
                "UPDATE tblEstimates " &
                "SET Subtotal = @a, VatAmount = @e, TotalAmount = @b, UpdatedAt = @c " &
                "WHERE EstimateId = @d")
            cmd.Transaction = tx
            _db.AddParam(cmd, "@a", subtotal)
            _db.AddParam(cmd, "@b", total)
            _db.AddParam(cmd, "@c", DateTime.UtcNow.ToString("o"))
            _db.AddParam(cmd, "@d", estimateId)
            _db.AddParam(cmd, "@e", vat)
            cmd.ExecuteNonQuery()
        End Using
    End Sub


    ' ==================== Status ====================

    Public Sub UpdateStatus(conn As IDbConnection, tx As IDbTransaction,
                            ByVal estimateId As Long,
                            ByVal status As String)
        ' Only the status and UpdatedAt change; approval and supersede fields are left as they
        ' were. An id that matches no row updates nothing and raises no error.
        Using cmd As IDbCommand = _db.CreateCommand(conn,
                "UPDATE tblEstimates SET ApprovalStatus = @a, UpdatedAt = @b " &
                "WHERE EstimateId = @c")
            cmd.Transaction = tx
            _db.AddParam(cmd, "@a", status)
            _db.AddParam(cmd, "@b", DateTime.UtcNow.ToString("o"))
            _db.AddParam(cmd, "@c", estimateId)
            cmd.ExecuteNonQuery()
        End Using
    End Sub


    ' ==================== Reads ====================

    Public Function GetById(ByVal estimateId As Long) As Estimate
        ' Unlike the write methods, this takes no connection or transaction. estimateId is bound
        ' positionally to @a.
        Dim t As DataTable = _db.ExecuteQuery(
            "SELECT EstimateId, EstimateNumber, JobCardId, EstimateDate, " &
            "Subtotal, DiscountAmount, VatAmount, TotalAmount, " &
            "ApprovalStatus, ApprovedByCustomerName, ApprovedAt, ApprovalChannel, " &
            "Notes, SupersededByEstimateId, CreatedAt, UpdatedAt " &
            "FROM tblEstimates WHERE EstimateId = @a",
            estimateId)
        ' A missing estimate returns Nothing rather than throwing, so callers must check before
        ' use.
        If t.Rows.Count = 0 Then Return Nothing
        Dim r As DataRow = t.Rows(0)

        Return New Estimate With {
            .EstimateId = RowMap.GetLong(r, "EstimateId"),
            .EstimateNumber = RowMap.GetString(r, "EstimateNumber"),
            .JobCardId = RowMap.GetLong(r, "JobCardId"),
            .EstimateDate = RowMap.GetString(r, "EstimateDate"),
            .Subtotal = RowMap.GetDecimal(r, "Subtotal"),
            .DiscountAmount = RowMap.GetDecimal(r, "DiscountAmount"),
            .VatAmount = RowMap.GetDecimal(r, "VatAmount"),
            .TotalAmount = RowMap.GetDecimal(r, "TotalAmount"),
            .ApprovalStatus = RowMap.GetString(r, "ApprovalStatus"),
            .ApprovedByCustomerName = RowMap.GetString(r, "ApprovedByCustomerName"),
            .ApprovedAt = RowMap.GetString(r, "ApprovedAt"),
            .ApprovalChannel = RowMap.GetString(r, "ApprovalChannel"),
            .Notes = RowMap.GetString(r, "Notes"),
            .SupersededByEstimateId = RowMap.GetNullableLong(r, "SupersededByEstimateId"),
            .CreatedAt = RowMap.GetString(r, "CreatedAt"),
            .UpdatedAt = RowMap.GetString(r, "UpdatedAt")
        }
    End Function

    Public Function GetLines(ByVal estimateId As Long) As List(Of EstimateLine)
        ' Rows are ordered by EstimateLineId so that the list comes back in the same order on
        ' every call.
        Dim t As DataTable = _db.ExecuteQuery(
            "SELECT EstimateLineId, EstimateId, LineType, Description, " &
            "Quantity, UnitPrice, LineTotal, InventoryItemId, " &
            "IsCustomerSupplied, JobSegmentId, CreatedAt, UpdatedAt " &
            "FROM tblEstimateLines WHERE EstimateId = @a ORDER BY EstimateLineId",
            estimateId)
        ' The list is always created, so an estimate with no lines yields an empty list, never
        ' Nothing.
        Dim list As New List(Of EstimateLine)
        For Each r As DataRow In t.Rows
            list.Add(New EstimateLine With {
                .EstimateLineId = RowMap.GetLong(r, "EstimateLineId"),
                .EstimateId = RowMap.GetLong(r, "EstimateId"),
                .LineType = RowMap.GetString(r, "LineType"),
                .Description = RowMap.GetString(r, "Description"),
                .Quantity = RowMap.GetDecimal(r, "Quantity"),
                .UnitPrice = RowMap.GetDecimal(r, "UnitPrice"),
                .LineTotal = RowMap.GetDecimal(r, "LineTotal"),
                .InventoryItemId = RowMap.GetNullableLong(r, "InventoryItemId"),
                .IsCustomerSupplied = RowMap.GetBool(r, "IsCustomerSupplied"),
                .JobSegmentId = RowMap.GetNullableLong(r, "JobSegmentId"),
                .CreatedAt = RowMap.GetString(r, "CreatedAt"),
                .UpdatedAt = RowMap.GetString(r, "UpdatedAt")
            })
        Next
        Return list
    End Function

End Class
