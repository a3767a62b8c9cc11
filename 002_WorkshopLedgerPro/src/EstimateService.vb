''' <summary>
''' An estimate is born Draft in BuildFromJob or Supersede. AddLine, Approve and Reject all go
''' through GuardDraft, so only a Draft can gain lines or change status. Supersede is how any
''' estimate that is not already superseded gets changed. It writes a new Draft and marks the
''' old one Superseded. An Approved estimate is what InvoiceService.CreateFromEstimate accepts.
''' </summary>
Public Class EstimateService

    Private ReadOnly _db As IDbProvider
    Private ReadOnly _estimates As EstimateRepository
    Private ReadOnly _catalogue As ServiceCatalogueRepository
    Private ReadOnly _profiles As WorkshopProfileRepository
    Private ReadOnly _audit As AuditRepository
    Private ReadOnly _seq As NumberSequenceService

    ''' <summary>How a customer approval was obtained (dropdown list, no free text).</summary>
    Public Shared ReadOnly Channels As String() =
        {"WhatsApp", "Phone", "InPerson", "Email"}

    ''' <summary>
    ''' These texts are written to ApprovalStatus. Every check against them in this class and in
    ''' InvoiceService ignores case.
    ''' </summary>
    Public NotInheritable Class Status
        Public Const Draft As String = "Draft"
        Public Const Approved As String = "Approved"
        Public Const Rejected As String = "Rejected"
        Public Const Superseded As String = "Superseded"
        Private Sub New()
        End Sub
    End Class

    Public Sub New(provider As IDbProvider)
        _db = provider
        _estimates = New EstimateRepository(provider)
        _catalogue = New ServiceCatalogueRepository(provider)
        _profiles = New WorkshopProfileRepository(provider)
        _audit = New AuditRepository(provider)
        _seq = New NumberSequenceService(provider)
    End Sub

    ''' <summary>Seed an estimate line from the service price book (labour).</summary>
    Public Function LineFromService(serviceCatalogueId As Long, quantity As Decimal) As EstimateLine
        ' The line is only built, not saved; the caller passes it to BuildFromJob or AddLine.
        ' It is priced at the catalogue's StandardLabourPrice and carries no InventoryItemId,
        ' so it never decrements stock.
        Dim svc = _catalogue.GetById(serviceCatalogueId)
        If svc Is Nothing Then Throw New InvalidOperationException("Service not found in the price book.")
        Return New EstimateLine() With {
            .LineType = "Labour", .Description = svc.ServiceName,
            .Quantity = quantity, .UnitPrice = svc.StandardLabourPrice}
    End Function

    ''' <summary>Seed an estimate line from inventory (a part), quoted at selling price.</summary>
    Public Function LineFromInventory(inventoryItemId As Long, quantity As Decimal) As EstimateLine
        ' The item is read straight from tblInventoryItems, with the id bound to @a.
        ' SellingPrice is copied into the line, so a later price change does not alter this
        ' quote.
        Dim dt = _db.ExecuteQuery(
            "SELECT ItemName, SellingPrice FROM tblInventoryItems WHERE InventoryItemId = @a",
            inventoryItemId)
        If dt.Rows.Count = 0 Then Throw New InvalidOperationException("Inventory item not found.")
        Return New EstimateLine() With {
            .LineType = "Part", .Description = RowMap.GetString(dt.Rows(0), "ItemName"),
            .Quantity = quantity, .UnitPrice = RowMap.GetDecimal(dt.Rows(0), "SellingPrice"),
            .InventoryItemId = New Long?(inventoryItemId)}
    End Function

    ''' <summary>
    ''' Build and save an estimate (with optional labour + parts lines) in Draft. Totals
    ''' are computed from the lines: Subtotal less Discount plus ComputeVat - the SINGLE
    ''' VAT SOURCE OF TRUTH (TaxService.ComputeVat), which is included ONLY when VAT is
    ''' ON and is the VAT ON THE DISCOUNTED AMOUNT (never taken straight off the
    ''' subtotal). ComputeVat returns 0 when VAT is OFF. Returns the new EstimateId.
    ''' </summary>
    Public Function BuildFromJob(est As Estimate, lines As List(Of EstimateLine),
                                 actorUserId As Long?, actorName As String,
                                 Optional guard As Licensing.AccessGuard = Nothing) As Long
        ' The line check comes before the permission check and the numbering, so an empty
        ' estimate neither needs a permission nor consumes a number.
        If lines Is Nothing OrElse lines.Count = 0 Then _
            Throw New ArgumentException("An estimate needs at least one line.")
        ' Only a positive DiscountAmount calls for the permission; with no discount, no guard
        ' is needed.
        If est.DiscountAmount > 0D Then RequireDiscountPermission(guard)

        Dim now = DateTime.UtcNow.ToString("o")
        Dim subtotal As Decimal = 0D
        For Each ln In lines
            ln.LineTotal = ln.Quantity * ln.UnitPrice
            subtotal += ln.LineTotal
        Next

        ' VAT is ZERO for a no-VAT workshop: ComputeVat is the single source of the
        ' current VAT figure, so the persisted total matches the quote exactly.
        est.Subtotal = subtotal
        ' As on an invoice, a VatRate of 7.5 with a subtotal of 100,000 and a discount of
        ' 10,000 gives VAT of 6,750.00 and a total of 96,750.00. With VAT off, the total is
        ' just 90,000.
        est.VatAmount = ComputeVat(subtotal - est.DiscountAmount)
        est.TotalAmount = subtotal - est.DiscountAmount + est.VatAmount
        ' Whatever status the caller set on est is overwritten, so a new estimate is always a
        ' Draft.
        est.ApprovalStatus = Status.Draft
        est.CreatedAt = now
        If String.IsNullOrEmpty(est.EstimateDate) Then est.EstimateDate = now

        Dim newId As Long = 0

        _db.RunInTransaction(
            Sub(conn, tx)
                ' A legal, gapless estimate number for this commercial document.
                est.EstimateNumber = _seq.NextCode(conn, tx, "Estimate")
                ' The number is assigned just before the insert on the same tx, so the saved
                ' row carries it.
                newId = _estimates.InsertEstimate(conn, tx, est)
                For Each ln In lines
                    ln.EstimateId = newId
                    ln.CreatedAt = now
                    _estimates.InsertLine(conn, tx, ln)
                Next
            End Sub)

        ' Written only after the transaction returns without throwing. The total is formatted
        ' in Naira here, unlike the F2 used for invoices.
        _audit.Write("Insert", actorName, actorUserId, "Estimate", newId,
                     $"Estimate {est.EstimateNumber} {Money.Naira(est.TotalAmount)}", Nothing, Nothing)
        Return newId
    End Function

    ''' <summary>Add one more line to a Draft estimate and refresh its subtotal, VAT and
    ''' total (VAT on the discounted subtotal, as in BuildFromJob).</summary>
    Public Sub AddLine(estimateId As Long, line As EstimateLine,
                       actorUserId As Long?, actorName As String)
        ' The Draft check runs first, so a locked estimate throws before the job's charge seal
        ' is consulted.
        Dim est = GuardDraft(estimateId)

        ' Once the job's charge is sealed, a later line cannot change it.
        Call New ChargeSealGuard(_db).Guard(est.JobCardId)

        Dim now = DateTime.UtcNow.ToString("o")
        line.EstimateId = estimateId
        ' The line must already hold Quantity and UnitPrice, because its LineTotal is fixed
        ' here before the insert.
        line.LineTotal = line.Quantity * line.UnitPrice
        line.CreatedAt = now

        _db.RunInTransaction(
            Sub(conn, tx)
                _estimates.InsertLine(conn, tx, line)
                ' The subtotal is re-summed from every stored line, including the one just
                ' inserted, within the same transaction. Example: a subtotal of 90,000 and a
                ' discount of 10,000 at a VatRate of 7.5, plus a 20,000 line, give a subtotal
                ' of 110,000, VAT of 7,500.00 and a total of 107,500.00.
                Dim [sub] = _estimates.SumLines(conn, tx, estimateId)
                Dim vat = ComputeVat([sub] - est.DiscountAmount)
                _estimates.UpdateTotals(conn, tx, estimateId, [sub], vat,
                                        [sub] - est.DiscountAmount + vat)
            End Sub)
    End Sub

    Public Sub Approve(estimateId As Long, approverName As String, channel As String,
                       actorUserId As Long?, actorName As String)
        ' Approval is refused for anything that is not a Draft, so an estimate is approved at
        ' most once.
        Dim est = GuardDraft(estimateId)
        If String.IsNullOrWhiteSpace(approverName) Then _
            Throw New ArgumentException("Approval requires the approver's name.")
        ' Array.IndexOf uses exact, case-sensitive equality, so "whatsapp" or a blank channel
        ' is refused.
        If Array.IndexOf(Channels, channel) < 0 Then _
            Throw New ArgumentException($"Approval channel must be one of: {String.Join(", ", Channels)}.")
        ' The approval time is stamped in UTC and stored with the approver's name and channel
        ' in one update.
        Dim stamp = DateTime.UtcNow.ToString("o")
        _db.RunInTransaction(
            Sub(conn, tx) _estimates.UpdateApproval(conn, tx, estimateId,
                                                    Status.Approved, approverName,
                                                    stamp, channel))
        _audit.Write("Update", actorName, actorUserId, "Estimate", estimateId,
                     $"Approved estimate {est.EstimateNumber} by {approverName} via {channel}", Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Rejection needs no reason or approver, only a Draft estimate; afterwards it can still be
    ''' revised with Supersede.
    ''' </summary>
    Public Sub Reject(estimateId As Long, actorUserId As Long?, actorName As String)
        Dim est = GuardDraft(estimateId)
        _db.RunInTransaction(
            Sub(conn, tx) _estimates.UpdateStatus(conn, tx, estimateId, Status.Rejected))
        _audit.Write("Update", actorName, actorUserId, "Estimate", estimateId,
                     $"Rejected estimate {est.EstimateNumber}", Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Supersede / revise an estimate: the old one is marked Superseded (kept as a
    ''' historical record) and a NEW Draft revision is created carrying the new lines,
    ''' totals, VAT (on the discounted subtotal) and the original discount. Documents
    ''' are never silently edited after approval - this is how a change is recorded.
    ''' </summary>
    Public Function Supersede(oldEstimateId As Long, newLines As List(Of EstimateLine),
                              actorUserId As Long?, actorName As String) As Long
        ' Supersede does not use GuardDraft. Draft, Approved and Rejected estimates can all be
        ' revised; only one already Superseded is refused.
        Dim old = _estimates.GetById(oldEstimateId)
        If old Is Nothing Then Throw New InvalidOperationException("Estimate not found.")
        If String.Equals(old.ApprovalStatus, Status.Superseded, StringComparison.OrdinalIgnoreCase) Then _
            Throw New InvalidOperationException("This estimate has already been superseded.")
        If newLines Is Nothing OrElse newLines.Count = 0 Then _
            Throw New ArgumentException("A revision needs at least one line.")

        Dim now = DateTime.UtcNow.ToString("o")
        Dim subtotal As Decimal = 0D
        ' Each revised line gets its LineTotal recomputed, overwriting any value carried over
        ' from the old estimate's lines.
        For Each ln In newLines
            ln.LineTotal = ln.Quantity * ln.UnitPrice
            subtotal += ln.LineTotal
        Next
        ' VAT for a no-VAT workshop stays ZERO (ComputeVat is the single source).
        Dim vat = ComputeVat(subtotal - old.DiscountAmount)

        ' The revision keeps the old job card, discount and notes, but no approval fields. It
        ' has to be approved again before CreateFromEstimate will invoice it.
        Dim revised As New Estimate() With {
            .JobCardId = old.JobCardId, .EstimateDate = now,
            .Subtotal = subtotal, .DiscountAmount = old.DiscountAmount,
            .VatAmount = vat,
            .TotalAmount = subtotal - old.DiscountAmount + vat,
            .ApprovalStatus = Status.Draft, .Notes = old.Notes, .CreatedAt = now}

        Dim newId As Long = 0

        _db.RunInTransaction(
            Sub(conn, tx)
                ' The revision is its own commercial instrument - it gets a fresh, legal
                ' number; the superseded estimate keeps its original number as a record.
                revised.EstimateNumber = _seq.NextCode(conn, tx, "Estimate")
                ' The new estimate is inserted before the old one is marked, so that
                ' SetSuperseded can link the old row to the new id.
                newId = _estimates.InsertEstimate(conn, tx, revised)
                For Each ln In newLines
                    ln.EstimateId = newId
                    ln.CreatedAt = now
                    _estimates.InsertLine(conn, tx, ln)
                Next
                ' Marking the old estimate shares the transaction with the new inserts, so
                ' both steps run as one unit.
                _estimates.SetSuperseded(conn, tx, oldEstimateId, newId, Status.Superseded)
            End Sub)

        ' The audit row is filed under the old estimate's id and names both numbers.
        _audit.Write("Update", actorName, actorUserId, "Estimate", oldEstimateId,
                     $"Superseded estimate {old.EstimateNumber} -> {revised.EstimateNumber}", Nothing, Nothing)
        Return newId
    End Function

    ''' <summary>
    ''' Read an estimate by id through this service - the facade between the UI and the
    ''' underlying repository. Used to seed a Supersede/revision with the prior quote's
    ''' lines (an approved/locked estimate cannot be amended in place, so it is revised).
    ''' </summary>
    Public Function GetById(estimateId As Long) As Estimate
        ' No status check is made here; a caller gets Draft, locked and superseded estimates
        ' alike, or whatever the repository returns for an unknown id.
        Return _estimates.GetById(estimateId)
    End Function

    ''' <summary>
    ''' The SINGLE source of the current VAT figure - delegates to TaxService.ComputeVat,
    ''' which applies VatRate to the taxable amount and returns 0 when VAT is OFF
    ''' (WorkshopProfile.VatEnabled).
    ''' </summary>
    Private Function ComputeVat(taxableAmount As Decimal) As Decimal
        ' A fresh TaxService is built on every call, so the workshop profile is read again
        ' each time.
        Return New TaxService(_db).ComputeVat(taxableAmount)
    End Function

    ''' <summary>A discount is a price reduction - only Owner/Manager (Estimates.Discount)
    ''' may apply it. Without a guard a discount is refused.</summary>
    Private Shared Sub RequireDiscountPermission(guard As Licensing.AccessGuard)
        ' A missing guard is treated the same as one that lacks Estimates.Discount.
        If guard Is Nothing OrElse Not guard.CanAccess("Estimates.Discount") Then
            Throw New InvalidOperationException(
                "A discount requires the Estimates.Discount permission (Owner/Manager only).")
        End If
    End Sub

    ''' <summary>Resolve an estimate and require it to still be a Draft.</summary>
    Private Function GuardDraft(estimateId As Long) As Estimate
        Dim est = _estimates.GetById(estimateId)
        If est Is Nothing Then Throw New InvalidOperationException("Estimate not found.")
        ' The comparison ignores case; any status other than Draft locks the estimate, and the
        ' message points to Supersede.
        If Not String.Equals(est.ApprovalStatus, Status.Draft,
                             StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidOperationException(
                $"Estimate {est.EstimateNumber} is {est.ApprovalStatus} and locked. Create a revision (supersede) instead of editing it.")
        End If
        Return est
    End Function

End Class
