Option Strict On
Option Explicit On

Imports System.Data

''' <summary>
''' Invoice header + line persistence.
''' Insert runs inside a transaction owned by InvoiceService.
''' AmountPaid is managed entirely by Phase 4 payment flow — do NOT set it here.
''' </summary>
Public Class InvoiceRepository

    ''' <summary>
    ''' Serves two roles. The write methods use it only to build commands on a connection and
    ''' transaction that the caller supplies. The read methods call its own ExecuteQuery and
    ''' ExecuteScalar, which take no transaction argument.
    ''' </summary>
    Private ReadOnly _db As IDbProvider

    Public Sub New(provider As IDbProvider)
        _db = provider
    End Sub

    ' ══════════════════════════════════════════════════════════════════════
    '  Write helpers (called inside transaction by InvoiceService)
    ' ══════════════════════════════════════════════════════════════════════

    Public Function InsertInvoice(conn As IDbConnection, tx As IDbTransaction,
                                  inv As Invoice) As Long
        ' The provider's LastInsertIdSql text is appended after the VALUES clause, so the one
        ' ExecuteScalar call both inserts the header and returns its new key.
        Using cmd = _db.CreateCommand(conn,
            "INSERT INTO tblInvoices " &
            "(InvoiceNumber, JobCardId, CustomerId, InvoiceDate, Subtotal, " &
            " DiscountAmount, VatAmount, TotalAmount, AmountPaid, InvoiceStatus, CreatedAt) " &
            "VALUES (@a, @b, @c, @d, @e, @f, @g, @h, @i, @j, @k)" & _db.LastInsertIdSql)
            ' Binding the caller's transaction makes the header commit or roll back together with
            ' the lines that InsertLine writes afterwards. The header has to be inserted first,
            ' because each line needs the key it returns.
            cmd.Transaction = tx
            _db.AddParam(cmd, "@a", inv.InvoiceNumber)
            ' Both branches are typed as Object, so a missing JobCardId is stored as DBNull. Such
            ' invoices are tied to no job and are never counted by HasNonVoidInvoiceForJob.
            _db.AddParam(cmd, "@b", If(inv.JobCardId.HasValue, CType(inv.JobCardId.Value, Object), DBNull.Value))
            _db.AddParam(cmd, "@c", inv.CustomerId)
            _db.AddParam(cmd, "@d", inv.InvoiceDate)
            _db.AddParam(cmd, "@e", inv.Subtotal)
            _db.AddParam(cmd, "@f", inv.DiscountAmount)
            _db.AddParam(cmd, "@g", inv.VatAmount)
            _db.AddParam(cmd, "@h", inv.TotalAmount)
            _db.AddParam(cmd, "@i", inv.AmountPaid)
            _db.AddParam(cmd, "@j", inv.InvoiceStatus)
            _db.AddParam(cmd, "@k", inv.CreatedAt)
            ' The scalar is the key produced by LastInsertIdSql. It is also written back onto inv,
            ' so the caller's object carries its new id.
            Dim raw = cmd.ExecuteScalar()
            inv.InvoiceId = Convert.ToInt64(raw)
            Return inv.InvoiceId
        End Using
    End Function

    ''' <summary>
    ''' Inserts one line under an existing header. The caller must first copy the value returned by
    ''' InsertInvoice into line.InvoiceId, since nothing here sets or checks it.
    ''' </summary>
    Public Sub InsertLine(conn As IDbConnection, tx As IDbTransaction, line As InvoiceLine)
        Using cmd = _db.CreateCommand(conn,
            "INSERT INTO tblInvoiceLines " &
            "(InvoiceId, LineType, Description, Quantity, UnitPrice, LineTotal, " &
            " InventoryItemId, IsCustomerSupplied, CreatedAt, JobSegmentId) " &
            "VALUES (@a, @b, @c, @d, @e, @f, @g, @h, @i, @j)")
            ' Running in the same transaction as the header lets the caller roll back the whole
            ' invoice if any single line fails.
            cmd.Transaction = tx
            _db.AddParam(cmd, "@a", line.InvoiceId)
            _db.AddParam(cmd, "@b", line.LineType)
            _db.AddParam(cmd, "@c", line.Description)
            _db.AddParam(cmd, "@d", line.Quantity)
            _db.AddParam(cmd, "@e", line.UnitPrice)
            _db.AddParam(cmd, "@f", line.LineTotal)
            ' Optional links to an inventory item and to a job segment are stored as DBNull when
            ' they have no value.
            _db.AddParam(cmd, "@g", If(line.InventoryItemId.HasValue, CType(line.InventoryItemId.Value, Object), DBNull.Value))
            ' The boolean is stored as 1 or 0, and GetLines reads it back through RowMap.GetBool.
            _db.AddParam(cmd, "@h", If(line.IsCustomerSupplied, 1, 0))
            _db.AddParam(cmd, "@i", line.CreatedAt)
            _db.AddParam(cmd, "@j", If(line.JobSegmentId.HasValue, CType(line.JobSegmentId.Value, Object), DBNull.Value))
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Phase 4 calls this to update AmountPaid and InvoiceStatus.</summary>
    Public Sub UpdatePaidStatus(conn As IDbConnection, tx As IDbTransaction,
                                invoiceId As Long, amountPaid As Decimal, status As String)
        ' Overwrites AmountPaid and InvoiceStatus with the values passed in, without reading the
        ' current row. The caller must derive both, for example from
        ' PaymentRepository.SumConfirmedByInvoice inside the same transaction.
        Using cmd = _db.CreateCommand(conn,
            "UPDATE tblInvoices SET AmountPaid = @a, InvoiceStatus = @b, UpdatedAt = @c " &
            "WHERE InvoiceId = @d")
            cmd.Transaction = tx
            _db.AddParam(cmd, "@a", amountPaid)
            _db.AddParam(cmd, "@b", status)
            ' UpdatedAt is stamped as a UTC ISO 8601 round-trip string, the same "o" format that
            ' the other repositories here use.
            _db.AddParam(cmd, "@c", DateTime.UtcNow.ToString("o"))
            _db.AddParam(cmd, "@d", invoiceId)
            ' The affected-row count is ignored, so an invoiceId that matches no row changes
            ' nothing and raises no error.
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' ══════════════════════════════════════════════════════════════════════
    '  Read queries
    ' ══════════════════════════════════════════════════════════════════════

    Public Function GetById(invoiceId As Long) As Invoice
        Dim t = _db.ExecuteQuery(
            "SELECT InvoiceId, InvoiceNumber, JobCardId, CustomerId, InvoiceDate, " &
            "Subtotal, DiscountAmount, VatAmount, TotalAmount, AmountPaid, " &
            "InvoiceStatus, CreatedAt, UpdatedAt " &
            "FROM tblInvoices WHERE InvoiceId = @a",
            invoiceId)
        ' A missing invoice yields Nothing rather than an exception, so callers must test the
        ' result.
        If t.Rows.Count = 0 Then Return Nothing
        Return MapInvoice(t.Rows(0))
    End Function

    ''' <summary>
    ''' Returns True if an invoice already exists for the job that is NOT void.
    ''' </summary>
    Public Function HasNonVoidInvoiceForJob(jobCardId As Long) As Boolean
        ' COUNT(*) always returns one row, so a job with no invoices gives 0 rather than no
        ' result. Example: a job with one Void invoice and one Paid invoice counts 1 and returns
        ' True. A row with a NULL status is not counted either, because <> against NULL is never
        ' true.
        Dim raw = _db.ExecuteScalar(
            "SELECT COUNT(*) FROM tblInvoices " &
            "WHERE JobCardId = @a AND InvoiceStatus <> @b",
            jobCardId, "Void")
        ' A Nothing or DBNull scalar from the provider is treated as "no invoice".
        If raw Is Nothing OrElse Convert.IsDBNull(raw) Then Return False
        Return Convert.ToInt64(raw) > 0
    End Function

    Public Function GetLines(invoiceId As Long) As List(Of InvoiceLine)
        ' Lines come back in ascending InvoiceLineId order. An invoice with no lines gives an
        ' empty list, never Nothing.
        Dim t = _db.ExecuteQuery(
            "SELECT InvoiceLineId, InvoiceId, LineType, Description, Quantity, " &
            "UnitPrice, LineTotal, InventoryItemId, IsCustomerSupplied, " &
            "JobSegmentId, CreatedAt, UpdatedAt " &
            "FROM tblInvoiceLines WHERE InvoiceId = @a ORDER BY InvoiceLineId",
            invoiceId)
        Dim result As New List(Of InvoiceLine)
        For Each r As DataRow In t.Rows
            result.Add(New InvoiceLine With {
                .InvoiceLineId = RowMap.GetLong(r, "InvoiceLineId"),
                .InvoiceId = RowMap.GetLong(r, "InvoiceId"),
                .LineType = RowMap.GetString(r, "LineType"),
                .Description = RowMap.GetString(r, "Description"),
                .Quantity = RowMap.GetDecimal(r, "Quantity"),
                .UnitPrice = RowMap.GetDecimal(r, "UnitPrice"),
                .LineTotal = RowMap.GetDecimal(r, "LineTotal"),
                .JobSegmentId = RowMap.GetNullableLong(r, "JobSegmentId"),
                .InventoryItemId = RowMap.GetNullableLong(r, "InventoryItemId"),
                .IsCustomerSupplied = RowMap.GetBool(r, "IsCustomerSupplied"),
                .CreatedAt = RowMap.GetString(r, "CreatedAt"),
                .UpdatedAt = RowMap.GetString(r, "UpdatedAt")
            })
        Next
        Return result
    End Function

    ' ══════════════════════════════════════════════════════════════════════
    '  Private mapper — shared by GetById
    ' ══════════════════════════════════════════════════════════════════════

    Private Shared Function MapInvoice(row As DataRow) As Invoice
        ' Reads by column name, so every column named here must appear in the SELECT list in
        ' GetById. JobCardId is read as nullable to match how InsertInvoice stores a missing job.
        Return New Invoice With {
            .InvoiceId = RowMap.GetLong(row, "InvoiceId"),
            .InvoiceNumber = RowMap.GetString(row, "InvoiceNumber"),
            .JobCardId = RowMap.GetNullableLong(row, "JobCardId"),
            .CustomerId = RowMap.GetLong(row, "CustomerId"),
            .InvoiceDate = RowMap.GetString(row, "InvoiceDate"),
            .Subtotal = RowMap.GetDecimal(row, "Subtotal"),
            .DiscountAmount = RowMap.GetDecimal(row, "DiscountAmount"),
            .VatAmount = RowMap.GetDecimal(row, "VatAmount"),
            .TotalAmount = RowMap.GetDecimal(row, "TotalAmount"),
            .AmountPaid = RowMap.GetDecimal(row, "AmountPaid"),
            .InvoiceStatus = RowMap.GetString(row, "InvoiceStatus"),
            .CreatedAt = RowMap.GetString(row, "CreatedAt"),
            .UpdatedAt = RowMap.GetString(row, "UpdatedAt")
        }
    End Function

End Class
