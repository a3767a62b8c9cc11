''' <summary>
''' Every collaborator below is built over the same provider. Inside RunInTransaction the
''' repositories and services are handed the same conn and tx, so the steps of one invoice or
''' void run as a single unit of work.
''' </summary>
Public Class InvoiceService

    Private ReadOnly _db As IDbProvider
    Private ReadOnly _invoices As InvoiceRepository
    Private ReadOnly _cost As JobCostService
    Private ReadOnly _audit As AuditRepository
    Private ReadOnly _seq As NumberSequenceService
    Private ReadOnly _estimates As EstimateRepository
    Private ReadOnly _jobs As JobCardRepository
    Private ReadOnly _items As InventoryItemRepository
    Private ReadOnly _tax As TaxService

    ''' <summary>
    ''' These are the texts stored in InvoiceStatus, and the private constructor keeps the
    ''' holder from being instantiated. VoidInvoice and PaymentService write and compare the
    ''' same words as plain literals, so a change of spelling here has to be matched there too.
    ''' </summary>
    Public NotInheritable Class Status
        Public Const Unpaid As String = "Unpaid"
        Public Const PartPaid As String = "PartPaid"
        Public Const Paid As String = "Paid"
        Public Const Void As String = "Void"
        Private Sub New()
        End Sub
    End Class

    Public Sub New(provider As IDbProvider)
        _db = provider
        _invoices = New InvoiceRepository(provider)
        _cost = New JobCostService(provider)
        _audit = New AuditRepository(provider)
        _seq = New NumberSequenceService(provider)
        _estimates = New EstimateRepository(provider)
        _jobs = New JobCardRepository(provider)
        _items = New InventoryItemRepository(provider)
        _tax = New TaxService(provider)
    End Sub

    ''' <summary>
    ''' Issue the invoice for a customer's APPROVED estimate. Mirrors the approved
    ''' lines (labour AND parts) onto a new invoice, then reuses CreateFromJob for the
    ''' legal numbering, totalling and - for an estimate that belongs to a job card -
    ''' the cost-ledger relief. The estimate is the customer-facing proposal; its
    ''' approved lines become the invoice lines.
    ''' </summary>
    Public Function CreateFromEstimate(estimateId As Long,
                                       actorUserId As Long?, actorName As String) As Long
        ' All checks read outside any transaction. A missing or unapproved estimate therefore
        ' throws before a number is drawn or a row is written.
        Dim est = _estimates.GetById(estimateId)
        If est Is Nothing Then Throw New InvalidOperationException("Estimate not found.")
        ' The comparison ignores case. Draft, Rejected and Superseded estimates are all
        ' refused, whatever their totals.
        If Not String.Equals(est.ApprovalStatus, EstimateService.Status.Approved,
                             StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidOperationException(
                $"Only an approved estimate can be invoiced (this one is {est.ApprovalStatus}).")
        End If

        ' The invoice's customer comes from the job card rather than the estimate, so an
        ' estimate whose job card cannot be found cannot be invoiced.
        Dim jc = _jobs.GetById(est.JobCardId)
        If jc Is Nothing Then Throw New InvalidOperationException("The estimate's job card was not found.")

        ' Mirror the approved lines (labour AND parts) onto the invoice.
        Dim lines As New List(Of InvoiceLine)()
        ' Only quantities, prices and links are copied. LineTotal is left for CreateFromJob to
        ' recompute, and the estimate's stored subtotal, VAT and total are not reused. VAT is
        ' worked out afresh at the profile rate in force now.
        For Each el In _estimates.GetLines(estimateId)
            lines.Add(New InvoiceLine() With {
                .LineType = el.LineType, .Description = el.Description,
                .Quantity = el.Quantity, .UnitPrice = el.UnitPrice,
                .InventoryItemId = el.InventoryItemId,
                .IsCustomerSupplied = el.IsCustomerSupplied,
                .JobSegmentId = el.JobSegmentId})
        Next

        ' JobCardId is always set here, so an estimate's invoice always takes the job-card
        ' branch of CreateFromJob. It relieves the cost ledger and marks the job invoiced, and
        ' never decrements stock.
        Dim inv As New Invoice() With {
            .JobCardId = New Long?(est.JobCardId), .CustomerId = jc.CustomerId,
            .DiscountAmount = est.DiscountAmount}

        Return CreateFromJob(inv, lines, actorUserId, actorName)
    End Function

    ''' <summary>
    ''' Legally issue an invoice: stamp a real invoice number, persist the invoice and
    ''' each line, then — when the invoice is tied to a job card — relieve the cost
    ''' ledger by the job's outstanding balance and mark the job card invoiced.
    ''' Returns the new InvoiceId.
    ''' </summary>
    Public Function CreateFromJob(inv As Invoice, lines As List(Of InvoiceLine),
                                  actorUserId As Long?, actorName As String) As Long
        ' This check runs before the sequence is touched, so an empty invoice never draws an
        ' invoice number.
        If lines Is Nothing OrElse lines.Count = 0 Then _
            Throw New ArgumentException("An invoice needs at least one line.")

        ' One ISO 8601 round-trip UTC stamp is shared by the header and all of its lines, so
        ' they carry identical CreatedAt values.
        Dim now = DateTime.UtcNow.ToString("o")
        Dim subtotal As Decimal = 0D
        For Each ln In lines
            ' LineTotal is written onto the caller's own line objects, so the list passed in
            ' comes back with its totals filled.
            ln.LineTotal = ln.Quantity * ln.UnitPrice
            subtotal += ln.LineTotal
        Next

        inv.Subtotal = subtotal
        ' VAT is charged on the discounted amount. With a VatRate of 7.5, a subtotal of
        ' 100,000 less a discount of 10,000 gives 90,000 taxable, VAT of 6,750.00 and a total
        ' of 96,750.00. A discount at or above the subtotal leaves nothing positive to tax, so
        ' VAT is 0.
        inv.VatAmount = _tax.ComputeVat(subtotal - inv.DiscountAmount)
        inv.TotalAmount = subtotal - inv.DiscountAmount + inv.VatAmount
        ' A new invoice always starts with nothing paid. PaymentService later re-derives
        ' AmountPaid and the status from the payments recorded against it.
        inv.AmountPaid = 0D
        inv.InvoiceStatus = Status.Unpaid
        inv.CreatedAt = now
        ' A caller-supplied InvoiceDate is kept; only an empty one falls back to the creation
        ' stamp.
        If String.IsNullOrEmpty(inv.InvoiceDate) Then inv.InvoiceDate = now

        ' Assigned inside the lambda below. The audit line reads it only after
        ' RunInTransaction returns without throwing.
        Dim newId As Long = 0

        _db.RunInTransaction(
            Sub(conn, tx)
                ' A legal, gapless invoice number for this commercial document.
                inv.InvoiceNumber = _seq.NextCode(conn, tx, "Invoice")
                ' The number and the header insert use the same conn and tx, so they belong to
                ' the same unit of work.
                newId = _invoices.InsertInvoice(conn, tx, inv)

                For Each ln In lines
                    ' Lines can only be written after the header, because each needs the id
                    ' that the header insert returned.
                    ln.InvoiceId = newId
                    ln.CreatedAt = now
                    _invoices.InsertLine(conn, tx, ln)
                Next

                ' A sale off the shelf is stockable, so IT relieves stock - but only
                ' the quantity never put on a job. A product quantity worked out on
                ' this JOB was already relieved when the job consumed it, so binning
                ' it here as well would count it out of stock twice. Service lines
                ' (InventoryItemId None/0) and customer-supplied parts carry no
                ' workshop stock and are skipped.
                If Not inv.JobCardId.HasValue Then
                    ' Only an invoice with no job card reaches this loop, which is an
                    ' off-the-shelf sale.
                    For Each ln In lines
                        If Not ln.InventoryItemId.HasValue Then Continue For
                        ' Lines with no item, a zero or negative item id, or a
                        ' customer-supplied part are passed over without touching stock.
                        If ln.InventoryItemId.Value <= 0 OrElse ln.IsCustomerSupplied Then
                            Continue For
                        End If
                        ' A failed decrement throws out of the lambda. No later line is
                        ' stocked, no relief is posted and no audit row is written.
                        If Not _items.TryDecrement(conn, tx, ln.InventoryItemId.Value, ln.Quantity) Then
                            Throw New InvalidOperationException(
                                $"Not enough stock to sell '{ln.Description}'.")
                        End If
                    Next
                End If

                If inv.JobCardId.HasValue Then
                    ' Relieve at the job level by whatever balance is still on the
                    ' job's cost ledger, linked to this invoice.
                    Dim jobBalance = _cost.GetJobBalance(conn, tx, inv.JobCardId.Value)
                    ' A zero balance posts nothing. Any other balance, positive or negative,
                    ' is posted as it stands and linked to newId, which is the key VoidInvoice
                    ' later uses to reverse it.
                    If jobBalance <> 0D Then
                        _cost.PostInvoiceRelief(conn, tx, inv.JobCardId.Value,
                                                 jobBalance, New Long?(newId),
                                                 actorUserId, actorName)
                    End If

                    ' The work is now billed, so the job card is marked invoiced.
                    Dim jobs As New JobCardService(_db)
                    ' The job card is marked invoiced whether or not a relief was posted,
                    ' using the same transaction as the invoice insert.
                    jobs.MarkInvoiced(conn, tx, inv.JobCardId.Value, actorUserId, actorName)
                End If
            End Sub)

        ' This runs only once the transaction has returned without throwing, so a failed
        ' invoice leaves no audit row. The total is written with F2, not with Money.Naira.
        _audit.Write("Insert", actorName, actorUserId, "Invoice", newId,
                     $"Invoice {inv.InvoiceNumber} total {inv.TotalAmount:F2}", Nothing, Nothing)
        Return newId
    End Function

    ''' <summary>
    ''' VOID an invoice - the only way a record is un-done (nothing is ever
    ''' deleted). Marks it void and REVERSES the cost-ledger relief it posted, so the
    ''' job returns to its operative cost / un-recovered position; an off-the-shelf
    ''' sale puts back the stock it relieved. The invoice must carry no payments -
    ''' void a payment first.
    ''' </summary>
    Public Sub VoidInvoice(invoiceId As Long, reason As String,
                           actorUserId As Long?, actorName As String)
        If String.IsNullOrWhiteSpace(reason) Then _
            Throw New ArgumentException("A void requires a reason.")

        ' The invoice is read before the transaction opens. Its status and AmountPaid as read
        ' here decide whether the void may go ahead.
        Dim inv = _invoices.GetById(invoiceId)
        If inv Is Nothing Then Throw New InvalidOperationException("Invoice not found.")
        ' The literal matches Status.Void, and case is ignored. Voiding twice is refused
        ' rather than posting a second reversal.
        If String.Equals(inv.InvoiceStatus, "Void", StringComparison.OrdinalIgnoreCase) Then _
            Throw New InvalidOperationException("This invoice is already void.")
        ' Any nonzero AmountPaid blocks the void. Voiding payments through PaymentService
        ' re-derives AmountPaid from what remains, so it reaches 0 once none are confirmed.
        If inv.AmountPaid <> 0D Then _
            Throw New InvalidOperationException(
                "Void the payments on this invoice before voiding the invoice.")

        _db.RunInTransaction(
            Sub(conn, tx)
                ' One call sets AmountPaid to 0 and the status to Void; the row itself is
                ' kept.
                _invoices.UpdatePaidStatus(conn, tx, invoiceId, 0D, "Void")
                ' Undo the cost-ledger relief so the voided invoice is erased from
                ' the job's economics. The invoice itself is retained as the
                ' historical record, marked void - no physical deletion.
                If inv.JobCardId.HasValue Then
                    ' The reversal is keyed by invoiceId, the same id CreateFromJob linked to
                    ' the relief it posted. An invoice without a job card posted no relief, so
                    ' it has nothing to reverse.
                    _cost.PostInvoiceReliefReversal(
                        conn, tx, inv.JobCardId.Value, invoiceId, actorUserId, actorName)
                Else
                    ' An off-the-shelf sale took its stocked lines out of stock in CreateFromJob;
                    ' the same lines go back, skipping the same service and customer-supplied ones.
                    For Each ln In _invoices.GetLines(invoiceId)
                        If ln.InventoryItemId.GetValueOrDefault() > 0 AndAlso Not ln.IsCustomerSupplied Then
                            _items.Restock(conn, tx, ln.InventoryItemId.Value, ln.Quantity)
                        End If
                    Next
                End If
            End Sub)

        ' The reason is stored only in the audit detail, because the repository update above
        ' does not take it.
        _audit.Write("Update", actorName, actorUserId, "Invoice", invoiceId,
                     $"Voided invoice {inv.InvoiceNumber}: {reason}", Nothing, Nothing)
    End Sub

End Class
