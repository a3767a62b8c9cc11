''' <summary>
''' Payments are never edited or deleted. Taking one inserts a row and voiding one flags it.
''' Either way, the invoice's AmountPaid and status are recomputed from the sum of confirmed
''' payments rather than adjusted by a single amount.
''' </summary>
Public Class PaymentService

    Private ReadOnly _db As IDbProvider
    Private ReadOnly _payments As PaymentRepository
    Private ReadOnly _invoices As InvoiceRepository
    Private ReadOnly _audit As AuditRepository
    Private ReadOnly _seq As NumberSequenceService

    Public Sub New(provider As IDbProvider)
        _db = provider
        _payments = New PaymentRepository(provider)
        _invoices = New InvoiceRepository(provider)
        _audit = New AuditRepository(provider)
        _seq = New NumberSequenceService(provider)
    End Sub

    ''' <summary>
    ''' Take a customer payment against an invoice. Stamps a legal receipt number, then
    ''' recomputes the invoice's paid-through status so the payment shows on the
    ''' customer ledger and drops off the outstanding/AR figures. Returns the new
    ''' PaymentId.
    ''' </summary>
    Public Function TakePayment(p As Payment,
                                actorUserId As Long?, actorName As String) As Long
        ' Zero and negative amounts are refused. There is no upper bound here, so a payment
        ' above the balance is accepted and simply leaves the invoice Paid.
        If p.Amount <= 0D Then _
            Throw New ArgumentException("A payment amount must be greater than zero.")
        Dim inv = _invoices.GetById(p.InvoiceId)
        If inv Is Nothing Then Throw New InvalidOperationException("Invoice not found.")
        ' Only a void invoice is refused; an invoice already Paid still accepts further
        ' payments.
        If String.Equals(inv.InvoiceStatus, "Void", StringComparison.OrdinalIgnoreCase) Then _
            Throw New InvalidOperationException(
                "This invoice is void; it cannot take a payment.")

        Dim now = DateTime.UtcNow.ToString("o")
        If String.IsNullOrEmpty(p.PaymentDate) Then p.PaymentDate = now
        p.CreatedAt = now
        ' Carry the invoice's customer so the ledger query is straightforward.
        p.CustomerId = inv.CustomerId
        ' Stamp the cashier who took the payment.
        p.ReceivedByUserId = actorUserId
        p.ReceivedByActorName = actorName

        Dim newId As Long = 0

        _db.RunInTransaction(
            Sub(conn, tx)
                ' The receipt number, the payment row and the invoice update all share one
                ' transaction.
                p.ReceiptNumber = _seq.NextCode(conn, tx, "Receipt")
                newId = _payments.InsertPayment(conn, tx, p)

                ' Re-derive the invoice's paid total / status from its confirmed
                ' payments so partial payments and full settlement reconcile correctly.
                Dim paid = _payments.SumConfirmedByInvoice(conn, tx, p.InvoiceId)
                ' StatusFor is measured against the TotalAmount read before the transaction
                ' opened, while the paid figure is summed inside it.
                _invoices.UpdatePaidStatus(conn, tx, p.InvoiceId, paid,
                                           StatusFor(paid, inv.TotalAmount))
            End Sub)

        ' The audit row is written only after the transaction returns without throwing, so a
        ' failed payment is not logged.
        _audit.Write("Insert", actorName, actorUserId, "Payment", newId,
                     $"Payment {p.ReceiptNumber} {p.Amount:F2} ({p.PaymentMethod})", Nothing, Nothing)
        Return newId
    End Function

    ''' <summary>
    ''' Compute the payment status of an invoice from the cash received against
    ''' its total. Used by TakePayment and VoidPayment.
    ''' </summary>
    Public Shared Function StatusFor(amountPaid As Decimal, total As Decimal) As String
        ' Example for a total of 96,750: paid 0 gives Unpaid, 40,000 gives PartPaid, and
        ' 96,750 or 100,000 gives Paid. With a zero or negative total, any positive payment
        ' counts as Paid.
        If amountPaid <= 0D Then Return "Unpaid"
        If amountPaid < total Then Return "PartPaid"
        Return "Paid"
    End Function

    ''' <summary>
    ''' VOID a payment - the only way a payment is un-done (nothing is ever
    ''' deleted). The payment is marked void and the invoice's paid status is
    ''' re-derived so it falls due again. Requires a reason.
    ''' </summary>
    Public Sub VoidPayment(paymentId As Long, reason As String,
                           actorUserId As Long?, actorName As String)
        If String.IsNullOrWhiteSpace(reason) Then _
            Throw New ArgumentException("A void requires a reason.")

        Dim p = _payments.GetById(paymentId)
        If p Is Nothing Then Throw New InvalidOperationException("Payment not found.")
        ' A payment already flagged void is refused, so a second void cannot rewrite the
        ' invoice again.
        If p.IsVoided Then Throw New InvalidOperationException("This payment is already voided.")
        ' A missing invoice is tolerated. The total then falls back to 0, so any remaining
        ' confirmed payment reports Paid, and none reports Unpaid.
        Dim inv = _invoices.GetById(p.InvoiceId)

        _db.RunInTransaction(
            Sub(conn, tx)
                ' The payment is flagged before the sum, on the same connection and
                ' transaction, so the sum is taken after the void.
                _payments.VoidPayment(conn, tx, paymentId, reason)
                Dim paid = _payments.SumConfirmedByInvoice(conn, tx, p.InvoiceId)
                Dim total = If(inv Is Nothing, 0D, inv.TotalAmount)
                ' A void invoice stays out of every bucket regardless of payments left.
                Dim newStatus = If(inv IsNot Nothing AndAlso
                                   String.Equals(inv.InvoiceStatus, "Void",
                                                 StringComparison.OrdinalIgnoreCase),
                                   "Void", StatusFor(paid, total))
                ' A void invoice keeps its Void status; only its paid total is refreshed.
                _invoices.UpdatePaidStatus(conn, tx, p.InvoiceId, paid, newStatus)
            End Sub)

        ' The reason goes to both the payment row and the audit detail, after the transaction
        ' has returned.
        _audit.Write("Update", actorName, actorUserId, "Payment", paymentId,
                     $"Voided payment {p.ReceiptNumber}: {reason}", Nothing, Nothing)
    End Sub

End Class
