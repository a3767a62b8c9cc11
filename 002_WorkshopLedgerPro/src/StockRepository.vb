''' <summary>
''' Puts every stock-movement table behind one IDbProvider. The Insert and Set methods take the
''' caller's connection and transaction, so a receipt, issue or return can be written together with
''' its lines as one unit. The reporting queries go through the provider on their own, with no
''' caller transaction.
''' </summary>
Public Class StockRepository
    ''' <summary>
    ''' Every method uses this provider. It builds the commands, binds the parameters and supplies
    ''' the LastInsertIdSql suffix for the inserts that return a key.
    ''' </summary>
    Private ReadOnly _db As IDbProvider

    Public Sub New(provider As IDbProvider)
        _db = provider
    End Sub

    ' ----- Receipts -----

    Public Function InsertReceipt(conn As IDbConnection, tx As IDbTransaction, r As StockReceipt) As Long
        ' LastInsertIdSql is appended so that one ExecuteScalar call both inserts the row and
        ' yields the new key. That key is written back onto r as well as returned, so the caller
        ' can stamp it on each receipt line.
        Using cmd = _db.CreateCommand(conn, "INSERT INTO tblStockReceipts (ReceiptNumber, SupplierId, ReceiptDate, ReferenceNumber, ReceivedByUserId, ReceivedByActorName, TotalCost, Notes, CreatedAt) VALUES (@a, @b, @c, @d, @e, @f, @g, @h, @i)" & _db.LastInsertIdSql)
            ' Binding tx puts this insert in the caller's transaction, so a later failure can roll
            ' the header back together with its lines.
            cmd.Transaction = tx
            _db.AddParam(cmd, "@a", r.ReceiptNumber)
            ' An empty nullable id is stored as DBNull. CObj makes both branches of If type
            ' Object, so the value and DBNull fit in one expression.
            _db.AddParam(cmd, "@b", If(r.SupplierId.HasValue, CObj(r.SupplierId.Value), DBNull.Value))
            _db.AddParam(cmd, "@c", r.ReceiptDate)
            ' A Nothing string is stored as NULL, but an empty string is stored as an empty value.
            _db.AddParam(cmd, "@d", If(r.ReferenceNumber, DirectCast(DBNull.Value, Object)))
            _db.AddParam(cmd, "@e", If(r.ReceivedByUserId.HasValue, CObj(r.ReceivedByUserId.Value), DBNull.Value))
            _db.AddParam(cmd, "@f", If(r.ReceivedByActorName, DirectCast(DBNull.Value, Object)))
            ' TotalCost is written as supplied; this method does not compute it from the receipt
            ' lines.
            _db.AddParam(cmd, "@g", r.TotalCost)
            _db.AddParam(cmd, "@h", If(r.Notes, DirectCast(DBNull.Value, Object)))
            _db.AddParam(cmd, "@i", r.CreatedAt)
            r.StockReceiptId = CLng(cmd.ExecuteScalar())
            Return r.StockReceiptId
        End Using
    End Function

    ''' <summary>
    ''' ln.StockReceiptId must already hold the key that InsertReceipt returned in the same
    ''' transaction. No key is read back for receipt lines.
    ''' </summary>
    Public Sub InsertReceiptLine(conn As IDbConnection, tx As IDbTransaction, ln As StockReceiptLine)
        Using cmd = _db.CreateCommand(conn, "INSERT INTO tblStockReceiptLines (StockReceiptId, InventoryItemId, Quantity, UnitCost, LineTotal, CreatedAt) VALUES (@a, @b, @c, @d, @e, @f)")
            cmd.Transaction = tx
            _db.AddParam(cmd, "@a", ln.StockReceiptId)
            _db.AddParam(cmd, "@b", ln.InventoryItemId)
            _db.AddParam(cmd, "@c", ln.Quantity)
            _db.AddParam(cmd, "@d", ln.UnitCost)
            _db.AddParam(cmd, "@e", ln.LineTotal)
            _db.AddParam(cmd, "@f", ln.CreatedAt)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' ----- Issues -----

    Public Function InsertIssue(conn As IDbConnection, tx As IDbTransaction, i As StockIssue) As Long
        ' JobCardId is always bound. The technician, issuer and JobSegmentId are optional and are
        ' stored as NULL when absent; the segment id later appears in BillableIssuedLinesByJob.
        Using cmd = _db.CreateCommand(conn, "INSERT INTO tblStockIssues (IssueNumber, JobCardId, IssuedToTechnicianId, IssuedToName, IssuedByUserId, IssuedByActorName, IssueDate, Notes, CreatedAt, JobSegmentId) VALUES (@a, @b, @c, @d, @e, @f, @g, @h, @i, @j)" & _db.LastInsertIdSql)
            cmd.Transaction = tx
            _db.AddParam(cmd, "@a", i.IssueNumber)
            _db.AddParam(cmd, "@b", i.JobCardId)
            _db.AddParam(cmd, "@c", If(i.IssuedToTechnicianId.HasValue, CObj(i.IssuedToTechnicianId.Value), DBNull.Value))
            _db.AddParam(cmd, "@d", If(i.IssuedToName, DirectCast(DBNull.Value, Object)))
            _db.AddParam(cmd, "@e", If(i.IssuedByUserId.HasValue, CObj(i.IssuedByUserId.Value), DBNull.Value))
            _db.AddParam(cmd, "@f", If(i.IssuedByActorName, DirectCast(DBNull.Value, Object)))
            _db.AddParam(cmd, "@g", i.IssueDate)
            _db.AddParam(cmd, "@h", If(i.Notes, DirectCast(DBNull.Value, Object)))
            _db.AddParam(cmd, "@i", i.CreatedAt)
            _db.AddParam(cmd, "@j", If(i.JobSegmentId.HasValue, CObj(i.JobSegmentId.Value), DBNull.Value))
            i.StockIssueId = CLng(cmd.ExecuteScalar())
            Return i.StockIssueId
        End Using
    End Function

    ''' <summary>
    ''' Returns the new line key, which part returns later reference through StockIssueLineId.
    ''' </summary>
    Public Function InsertIssueLine(conn As IDbConnection, tx As IDbTransaction, ln As StockIssueLine) As Long
        Using cmd = _db.CreateCommand(conn, "INSERT INTO tblStockIssueLines (StockIssueId, InventoryItemId, Quantity, UnitCostAtIssue, UnitPriceAtIssue, IsCustomerSupplied, ReturnStatus, CreatedAt) VALUES (@a, @b, @c, @d, @e, @f, @g, @h)" & _db.LastInsertIdSql)
            cmd.Transaction = tx
            _db.AddParam(cmd, "@a", ln.StockIssueId)
            _db.AddParam(cmd, "@b", ln.InventoryItemId)
            _db.AddParam(cmd, "@c", ln.Quantity)
            ' Cost and price are frozen on the line at issue time, so every job cost and price
            ' total in this class uses these values rather than current item prices.
            _db.AddParam(cmd, "@d", ln.UnitCostAtIssue)
            _db.AddParam(cmd, "@e", ln.UnitPriceAtIssue)
            ' Stored as 1 or 0, which is what BillableIssuedLinesByJob filters on with
            ' IsCustomerSupplied = 0.
            _db.AddParam(cmd, "@f", If(ln.IsCustomerSupplied, 1, 0))
            ' A Nothing status is stored as "None".
            _db.AddParam(cmd, "@g", If(ln.ReturnStatus, "None"))
            _db.AddParam(cmd, "@h", ln.CreatedAt)
            ln.StockIssueLineId = CLng(cmd.ExecuteScalar())
            Return ln.StockIssueLineId
        End Using
    End Function

    ''' <summary>
    ''' Reads one issue line by key without any transaction and returns Nothing when no row matches.
    ''' </summary>
    Public Function GetIssueLineById(lineId As Long) As StockIssueLine
        Dim dt = _db.ExecuteQuery("SELECT StockIssueLineId, StockIssueId, InventoryItemId, Quantity, UnitCostAtIssue, UnitPriceAtIssue, IsCustomerSupplied, ReturnStatus, CreatedAt FROM tblStockIssueLines WHERE StockIssueLineId = @a", lineId)
        If dt.Rows.Count = 0 Then Return Nothing
        Dim row = dt.Rows(0)
        Return New StockIssueLine With {
            .StockIssueLineId = RowMap.GetLong(row, "StockIssueLineId"),
            .StockIssueId = RowMap.GetLong(row, "StockIssueId"),
            .InventoryItemId = RowMap.GetLong(row, "InventoryItemId"),
            .Quantity = RowMap.GetDecimal(row, "Quantity"),
            .UnitCostAtIssue = RowMap.GetDecimal(row, "UnitCostAtIssue"),
            .UnitPriceAtIssue = RowMap.GetDecimal(row, "UnitPriceAtIssue"),
            .IsCustomerSupplied = RowMap.GetBool(row, "IsCustomerSupplied"),
            .ReturnStatus = RowMap.GetString(row, "ReturnStatus"),
            .CreatedAt = RowMap.GetString(row, "CreatedAt")
        }
    End Function

    ''' <summary>Issued lines for a job with net remaining quantity (issued - returned).</summary>
    Public Function IssuedLinesByJob(jobCardId As Long) As DataTable
        ' The subquery sums returns per issue line before the join, so several returns against one
        ' line collapse into one total. For example, 5 issued with returns of 2 and 1 gives
        ' ReturnedQty 3 and NetQty 2. A line with no returns gets 0 through COALESCE.
        Return _db.ExecuteQuery("SELECT l.StockIssueLineId AS LineId, i.ItemName AS ItemName, l.Quantity AS IssuedQty, COALESCE(r.ReturnedQty, 0) AS ReturnedQty, l.Quantity - COALESCE(r.ReturnedQty, 0) AS NetQty, l.ReturnStatus AS ReturnStatus, l.IsCustomerSupplied AS Cust FROM tblStockIssues s INNER JOIN tblStockIssueLines l ON l.StockIssueId = s.StockIssueId INNER JOIN tblInventoryItems i ON i.InventoryItemId = l.InventoryItemId LEFT JOIN (SELECT StockIssueLineId, SUM(Quantity) AS ReturnedQty FROM tblPartReturns            GROUP BY StockIssueLineId) r ON r.StockIssueLineId = l.StockIssueLineId WHERE s.JobCardId = @a ORDER BY l.StockIssueLineId",
            jobCardId)
    End Function

    ''' <summary>
    ''' Issued stock for a job that is billable to the customer,
    ''' excluding customer-supplied stock. Net qty = issued - returned.
    ''' </summary>
    Public Function BillableIssuedLinesByJob(jobCardId As Long) As DataTable
        ' Nets quantities the same way as IssuedLinesByJob but keeps only lines the customer did
        ' not supply whose net quantity is still above zero. A line issued 4 and returned 4 drops
        ' out. UnitPriceAtIssue is returned so the caller can price the net quantity.
        Return _db.ExecuteQuery("SELECT l.StockIssueLineId AS LineId, i.ItemName AS ItemName, l.InventoryItemId AS InventoryItemId, l.Quantity - COALESCE(r.ReturnedQty, 0) AS NetQty, l.UnitPriceAtIssue AS UnitPriceAtIssue, s.JobSegmentId AS JobSegmentId FROM tblStockIssues s INNER JOIN tblStockIssueLines l ON l.StockIssueId = s.StockIssueId INNER JOIN tblInventoryItems i ON i.InventoryItemId = l.InventoryItemId LEFT JOIN (SELECT StockIssueLineId, SUM(Quantity) AS ReturnedQty FROM tblPartReturns            GROUP BY StockIssueLineId) r ON r.StockIssueLineId = l.StockIssueLineId WHERE s.JobCardId = @a AND l.IsCustomerSupplied = 0   AND l.Quantity - COALESCE(r.ReturnedQty, 0) > 0 ORDER BY l.StockIssueLineId",
            jobCardId)
    End Function

    Public Sub SetLineReturnStatus(conn As IDbConnection, tx As IDbTransaction, lineId As Long, status As String)
        ' status is written exactly as given, with no check against allowed values. UpdatedAt is
        ' stamped in UTC round-trip format.
        Using cmd = _db.CreateCommand(conn, "UPDATE tblStockIssueLines SET ReturnStatus = @a, UpdatedAt = @b WHERE StockIssueLineId = @c")
            cmd.Transaction = tx
            _db.AddParam(cmd, "@a", status)
            _db.AddParam(cmd, "@b", DateTime.UtcNow.ToString("o"))
            _db.AddParam(cmd, "@c", lineId)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Runs on the caller's connection and transaction, so returns inserted earlier in that same
    ''' transaction are counted.
    ''' </summary>
    Public Function SumReturnedQtyByLine(conn As IDbConnection, tx As IDbTransaction, lineId As Long) As Decimal
        Using cmd = _db.CreateCommand(conn, "SELECT SUM(Quantity) FROM tblPartReturns WHERE StockIssueLineId = @a")
            cmd.Transaction = tx
            _db.AddParam(cmd, "@a", lineId)
            Dim value = cmd.ExecuteScalar()
            ' SUM over no matching rows yields NULL, which is reported as 0.
            If value Is Nothing OrElse Convert.IsDBNull(value) Then Return 0D
            Return Convert.ToDecimal(value)
        End Using
    End Function

    ' ----- Adjustments -----

    Public Sub InsertAdjustment(conn As IDbConnection, tx As IDbTransaction, a As StockAdjustment)
        ' QuantityBefore, QuantityChange and QuantityAfter are stored as given. Nothing here
        ' checks that before plus change equals after, and nothing here changes the item's stock
        ' level.
        Using cmd = _db.CreateCommand(conn, "INSERT INTO tblStockAdjustments (InventoryItemId, AdjustmentType, QuantityBefore, QuantityChange, QuantityAfter, Reason, AdjustedByUserId, AdjustedByActorName, AdjustmentDate, CreatedAt) VALUES (@a, @b, @c, @d, @e, @f, @g, @h, @i, @j)")
            cmd.Transaction = tx
            _db.AddParam(cmd, "@a", a.InventoryItemId)
            _db.AddParam(cmd, "@b", a.AdjustmentType)
            _db.AddParam(cmd, "@c", a.QuantityBefore)
            _db.AddParam(cmd, "@d", a.QuantityChange)
            _db.AddParam(cmd, "@e", a.QuantityAfter)
            _db.AddParam(cmd, "@f", If(a.Reason, DirectCast(DBNull.Value, Object)))
            _db.AddParam(cmd, "@g", If(a.AdjustedByUserId.HasValue, CObj(a.AdjustedByUserId.Value), DBNull.Value))
            _db.AddParam(cmd, "@h", If(a.AdjustedByActorName, DirectCast(DBNull.Value, Object)))
            _db.AddParam(cmd, "@i", a.AdjustmentDate)
            _db.AddParam(cmd, "@j", a.CreatedAt)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' ----- Returns -----

    Public Function InsertReturn(conn As IDbConnection, tx As IDbTransaction, r As PartReturn) As Long
        ' JobCardId is optional here, unlike on issues. RestockToInventory is stored as 1 or 0,
        ' and the new return key is written back onto r.
        Using cmd = _db.CreateCommand(conn, "INSERT INTO tblPartReturns (StockIssueLineId, InventoryItemId, JobCardId, Quantity, ReturnType, ReturnReason, RestockToInventory, ReturnedByUserId, ReturnedByActorName, ReturnDate, CreatedAt) VALUES (@a, @b, @c, @d, @e, @f, @g, @h, @i, @j, @k)" & _db.LastInsertIdSql)
            cmd.Transaction = tx
            _db.AddParam(cmd, "@a", r.StockIssueLineId)
            _db.AddParam(cmd, "@b", r.InventoryItemId)
            _db.AddParam(cmd, "@c", If(r.JobCardId.HasValue, CObj(r.JobCardId.Value), DBNull.Value))
            _db.AddParam(cmd, "@d", r.Quantity)
            _db.AddParam(cmd, "@e", r.ReturnType)
            _db.AddParam(cmd, "@f", If(r.ReturnReason, DirectCast(DBNull.Value, Object)))
            _db.AddParam(cmd, "@g", If(r.RestockToInventory, 1, 0))
            _db.AddParam(cmd, "@h", If(r.ReturnedByUserId.HasValue, CObj(r.ReturnedByUserId.Value), DBNull.Value))
            _db.AddParam(cmd, "@i", If(r.ReturnedByActorName, DirectCast(DBNull.Value, Object)))
            _db.AddParam(cmd, "@j", r.ReturnDate)
            _db.AddParam(cmd, "@k", r.CreatedAt)
            r.PartReturnId = CLng(cmd.ExecuteScalar())
            Return r.PartReturnId
        End Using
    End Function

    ' ----- Job parts snapshot metrics -----

    Public Function IssuedCostByJob(jobCardId As Long) As Decimal
        ' Totals issue-time unit cost times issued quantity over every issue line of the job,
        ' including customer-supplied lines.
        Return SumProductQuantized("SELECT l.UnitCostAtIssue, l.Quantity FROM tblStockIssueLines l INNER JOIN tblStockIssues i ON i.StockIssueId = l.StockIssueId WHERE i.JobCardId = @a", jobCardId)
    End Function

    Public Function ReturnedCostByJob(jobCardId As Long) As Decimal
        ' Returned quantities are costed at the unit cost of the issue line they came from. For
        ' example, 1 returned from a line costed at 10.00 each adds 10.00, whatever the item costs
        ' now.
        Return SumProductQuantized("SELECT l.UnitCostAtIssue, pr.Quantity FROM tblPartReturns pr INNER JOIN tblStockIssueLines l ON l.StockIssueLineId = pr.StockIssueLineId INNER JOIN tblStockIssues i ON i.StockIssueId = l.StockIssueId WHERE i.JobCardId = @a", jobCardId)
    End Function

    ' quantity * unit cost per row, quantized then summed.
    Private Function SumProductQuantized(sql As String, ParamArray params As Object()) As Decimal
        ' Each row's product is quantized before it is added, so the result is the sum of
        ' quantized line amounts rather than one quantized overall sum.
        Dim total As Decimal = 0D
        For Each row As DataRow In _db.ExecuteQuery(sql, params).Rows
            ' A row with NULL in either column adds nothing to the total.
            If Not Convert.IsDBNull(row(0)) AndAlso Not Convert.IsDBNull(row(1)) Then
                total += JobCostLedgerRepository.Quantize(
                    Convert.ToDecimal(row(0)) * Convert.ToDecimal(row(1)))
            End If
        Next
        Return total
    End Function

    ''' <summary>
    ''' SQL sums the price totals without any per-row quantization, unlike the cost totals.
    ''' Customer-supplied lines are included.
    ''' </summary>
    Public Function IssuedPriceByJob(jobCardId As Long) As Decimal
        Return Scalar("SELECT SUM(l.UnitPriceAtIssue * l.Quantity) FROM tblStockIssueLines l INNER JOIN tblStockIssues i ON i.StockIssueId = l.StockIssueId WHERE i.JobCardId = @a", jobCardId)
    End Function

    Public Function ReturnedPriceByJob(jobCardId As Long) As Decimal
        ' Multiplies returned quantity by the issue line's UnitPriceAtIssue. When the job has no
        ' returns, SUM is NULL and Scalar turns it into 0.
        Return Scalar("SELECT SUM(pr.Quantity * l.UnitPriceAtIssue) FROM tblPartReturns pr INNER JOIN tblStockIssueLines l ON l.StockIssueLineId = pr.StockIssueLineId INNER JOIN tblStockIssues i ON i.StockIssueId = l.StockIssueId WHERE i.JobCardId = @a", jobCardId)
    End Function

    ''' <summary>
    ''' Serves both price totals: Nothing or NULL from an empty SUM becomes 0.
    ''' </summary>
    Private Function Scalar(sql As String, ParamArray params As Object()) As Decimal
        Dim value = _db.ExecuteScalar(sql, params)
        If value Is Nothing OrElse Convert.IsDBNull(value) Then Return 0D
        Return Convert.ToDecimal(value)
    End Function
End Class
