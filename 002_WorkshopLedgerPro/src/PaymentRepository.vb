Option Strict On
Option Explicit On

Imports System.Data

''' <summary>
''' Data-access for tblPayments.
''' InsertPayment runs inside a transaction owned by PaymentService.
''' </summary>
Public Class PaymentRepository

    ''' <summary>
    ''' Builds commands on caller-supplied connections for the transactional methods, and runs its
    ''' own queries for the read methods.
    ''' </summary>
    Private ReadOnly _db As IDbProvider

    Public Sub New(provider As IDbProvider)
        _db = provider
    End Sub

    ' ══════════════════════════════════════════════════════════════════════
    '  Write (called inside transaction by PaymentService)
    ' ══════════════════════════════════════════════════════════════════════

    Public Function InsertPayment(conn As IDbConnection, tx As IDbTransaction,
                                  p As Payment) As Long
        ' LastInsertIdSql is appended so that ExecuteScalar returns the new PaymentId, which is
        ' then written back onto p.
        Using cmd = _db.CreateCommand(conn,
            "INSERT INTO tblPayments " &
            "(ReceiptNumber, InvoiceId, CustomerId, PaymentDate, PaymentMethod, " &
            " Amount, ReferenceNumber, ReceivedByUserId, ReceivedByActorName, " &
            " IsVoided, CreatedAt) " &
            "VALUES (@a, @b, @c, @d, @e, @f, @g, @h, @i, @j, @k)" & _db.LastInsertIdSql)
            ' Binding the caller's transaction lets the payment and any follow-up invoice update
            ' commit or roll back as one unit.
            cmd.Transaction = tx
            _db.AddParam(cmd, "@a", p.ReceiptNumber)
            _db.AddParam(cmd, "@b", p.InvoiceId)
            _db.AddParam(cmd, "@c", p.CustomerId)
            _db.AddParam(cmd, "@d", p.PaymentDate)
            _db.AddParam(cmd, "@e", p.PaymentMethod)
            _db.AddParam(cmd, "@f", p.Amount)
            ' The If operator coalesces a Nothing string to DBNull. ReceivedByUserId is a nullable
            ' value, so it is unwrapped instead.
            _db.AddParam(cmd, "@g", If(p.ReferenceNumber, CType(DBNull.Value, Object)))
            _db.AddParam(cmd, "@h", If(p.ReceivedByUserId.HasValue, CType(p.ReceivedByUserId.Value, Object), DBNull.Value))
            _db.AddParam(cmd, "@i", If(p.ReceivedByActorName, CType(DBNull.Value, Object)))
            ' IsVoided is always stored as 0 on insert, whatever p.IsVoided holds. VoidPayment is
            ' the only method in this class that sets it to 1.
            _db.AddParam(cmd, "@j", 0)
            _db.AddParam(cmd, "@k", p.CreatedAt)
            Dim raw = cmd.ExecuteScalar()
            p.PaymentId = Convert.ToInt64(raw)
            Return p.PaymentId
        End Using
    End Function

    ''' <summary>
    ''' Sums the amounts of non-voided payments for the invoice.
    ''' Must be called inside the same transaction or on a fresh connection.
    ''' </summary>
    Public Function SumConfirmedByInvoice(conn As IDbConnection, tx As IDbTransaction,
                                          invoiceId As Long) As Decimal
        ' Only the invoice's non-voided rows are read, and they are added up in code. Example:
        ' amounts of 100, a voided 50 and 25 give 125. An invoice with no matching rows gives 0.
        Using cmd = _db.CreateCommand(conn,
            "SELECT Amount FROM tblPayments WHERE InvoiceId = @a AND IsVoided = 0")
            ' Passing the open transaction lets the total include a payment inserted or voided
            ' earlier in that same transaction, before it is committed.
            cmd.Transaction = tx
            _db.AddParam(cmd, "@a", invoiceId)
            Dim total As Decimal = 0D
            Using rdr = cmd.ExecuteReader()
                While rdr.Read()
                    ' NULL amounts are skipped rather than passed to the conversion.
                    If Not rdr.IsDBNull(0) Then
                        ' Convert.ToDecimal accepts whichever boxed numeric type the reader
                        ' returns for the stored value.
                        total += Convert.ToDecimal(rdr.GetValue(0))
                    End If
                End While
            End Using
            Return total
        End Using
    End Function

    ''' <summary>
    ''' Voiding is a soft flag: the row keeps its amount and receipt number and gains a reason and
    ''' an UpdatedAt. SumConfirmedByInvoice then leaves it out. The invoice's stored AmountPaid is
    ''' not touched here, so the caller has to recompute it within the same transaction.
    ''' </summary>
    Public Sub VoidPayment(conn As IDbConnection, tx As IDbTransaction,
                           paymentId As Long, reason As String)
        Using cmd = _db.CreateCommand(conn,
            "UPDATE tblPayments SET IsVoided = 1, VoidReason = @a, UpdatedAt = @b " &
            "WHERE PaymentId = @c")
            cmd.Transaction = tx
            _db.AddParam(cmd, "@a", reason)
            _db.AddParam(cmd, "@b", DateTime.UtcNow.ToString("o"))
            _db.AddParam(cmd, "@c", paymentId)
            ' An unknown paymentId changes nothing. Voiding a payment that is already void
            ' overwrites its reason and timestamp.
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' ══════════════════════════════════════════════════════════════════════
    '  Read queries
    ' ══════════════════════════════════════════════════════════════════════

    Private Const SelectColumns As String =
        "PaymentId, ReceiptNumber, InvoiceId, CustomerId, PaymentDate, " &
        "PaymentMethod, Amount, ReferenceNumber, ReceivedByUserId, " &
        "ReceivedByActorName, IsVoided, VoidReason, CreatedAt, UpdatedAt"

    ''' <summary>
    ''' Reads by column name, so it relies on every column listed in SelectColumns being present in
    ''' the row.
    ''' </summary>
    Private Shared Function Map(row As DataRow) As Payment
        Return New Payment With {
            .PaymentId = RowMap.GetLong(row, "PaymentId"),
            .ReceiptNumber = RowMap.GetString(row, "ReceiptNumber"),
            .InvoiceId = RowMap.GetLong(row, "InvoiceId"),
            .CustomerId = RowMap.GetLong(row, "CustomerId"),
            .PaymentDate = RowMap.GetString(row, "PaymentDate"),
            .PaymentMethod = RowMap.GetString(row, "PaymentMethod"),
            .Amount = RowMap.GetDecimal(row, "Amount"),
            .ReferenceNumber = RowMap.GetString(row, "ReferenceNumber"),
            .ReceivedByUserId = RowMap.GetNullableLong(row, "ReceivedByUserId"),
            .ReceivedByActorName = RowMap.GetString(row, "ReceivedByActorName"),
            .IsVoided = RowMap.GetBool(row, "IsVoided"),
            .VoidReason = RowMap.GetString(row, "VoidReason"),
            .CreatedAt = RowMap.GetString(row, "CreatedAt"),
            .UpdatedAt = RowMap.GetString(row, "UpdatedAt")
        }
    End Function

    Public Function GetById(paymentId As Long) As Payment
        Dim t = _db.ExecuteQuery(
            "SELECT " & SelectColumns & " FROM tblPayments WHERE PaymentId = @a",
            paymentId)
        ' Returns Nothing when no payment has this id.
        If t.Rows.Count = 0 Then Return Nothing
        Return Map(t.Rows(0))
    End Function

    Public Function ListByInvoice(invoiceId As Long) As List(Of Payment)
        ' Includes voided payments, highest PaymentId first. Callers that show only confirmed
        ' receipts must filter on IsVoided.
        Dim t = _db.ExecuteQuery(
            "SELECT " & SelectColumns & " FROM tblPayments " &
            "WHERE InvoiceId = @a ORDER BY PaymentId DESC",
            invoiceId)
        Dim result As New List(Of Payment)
        For Each r As DataRow In t.Rows
            result.Add(Map(r))
        Next
        Return result
    End Function

End Class
