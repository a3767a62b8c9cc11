''' <summary>
''' The inventory lifecycle: items, receipts, issues (+job cost),
''' returns, adjustments. Every stock mutation runs through here; issues
''' and returns post JobCostEntry rows so the job cost stays in one place.
'''
''' Everything is a thin wrapper over the Phase-1 repositories +
''' IDbProvider. No database or WinForms code here beyond IDbProvider.
''' </summary>
Public Class InventoryService
    ''' <summary>
    ''' The provider is kept only to open transactions with RunInTransaction and to build the seal
    ''' guard. Every repository and service below is built on the same provider, and inside those
    ''' blocks they are handed the block's conn and tx.
    ''' </summary>
    Private ReadOnly _db As IDbProvider
    Private ReadOnly _items As InventoryItemRepository
    Private ReadOnly _stock As StockRepository
    Private ReadOnly _cost As JobCostService
    Private ReadOnly _audit As AuditRepository
    Private ReadOnly _seq As NumberSequenceService

    Public Sub New(provider As IDbProvider)
        _db = provider
        _items = New InventoryItemRepository(provider)
        _stock = New StockRepository(provider)
        _cost = New JobCostService(provider)
        _audit = New AuditRepository(provider)
        _seq = New NumberSequenceService(provider)
    End Sub

    ' ---------------- Helpers ----------------

    ''' <summary>Moving-average cost after a receipt.</summary>
    Public Shared Function MovingAverage(oldQty As Decimal, oldAvg As Decimal, addQty As Decimal, addUnitCost As Decimal) As Decimal
        ' Weighted mean of the stock held and the new lot. For example, 10 on hand at 100 plus 5
        ' received at 130 gives (1000 + 650) / 15 = 110, rounded to four decimal places with
        ' midpoint values rounded away from zero.
        Dim newQty As Decimal = oldQty + addQty
        ' When the combined quantity is zero or negative there is nothing to weight, so the old
        ' average is returned instead of dividing by that total.
        If newQty <= 0 Then Return oldAvg
        Return Math.Round((oldQty * oldAvg + addQty * addUnitCost) / newQty, 4, MidpointRounding.AwayFromZero)
    End Function

    ' ---------------- Item ----------------

    Public Function SaveItem(item As InventoryItem, actorUserId As Long?, actorName As String) As Long
        ' Code uniqueness is case-insensitive (FR2.2). SQLite is
        ' case-sensitive by default, so enforce it here — FindByCode
        ' matches regardless of case.
        If Not String.IsNullOrWhiteSpace(item.ItemCode) Then
            ' Trimming before both the lookup and the save means a padded code matches its
            ' unpadded twin, and the stored code carries no surrounding spaces.
            item.ItemCode = item.ItemCode.Trim()
            Dim clash As InventoryItem = _items.FindByCode(item.ItemCode)
            ' A match on the item's own id is not a clash, so re-saving an item under its current
            ' code, or a case change of it, passes. A blank code skips the check entirely.
            If clash IsNot Nothing AndAlso clash.InventoryItemId <> item.InventoryItemId Then
                Throw New InvalidOperationException(
                    "Item code '" & clash.ItemCode & "' is already used by '" & clash.ItemName &
                    "' (codes are case-insensitive). Choose a different code.")
            End If
        End If

        ' An id of zero marks a new item, which takes its id from Insert. An existing item is
        ' updated in place and keeps its id. Both paths write an audit row with the trimmed code.
        If item.InventoryItemId = 0 Then
            Dim newId As Long = _items.Insert(item)
            _audit.Write("Insert", actorName, actorUserId, "InventoryItem", newId, "Created item " & item.ItemCode & " " & item.ItemName, Nothing, Nothing)
            Return newId
        End If
        _items.Update(item)
        _audit.Write("Update", actorName, actorUserId, "InventoryItem", item.InventoryItemId, "Updated item " & item.ItemCode & " " & item.ItemName, Nothing, Nothing)
        Return item.InventoryItemId
    End Function

    ' ---------------- Receipt (FR3) ----------------

    ''' <summary>Post a goods receipt. Increases quantity and re-averages
    ''' the cost. One transaction.</summary>
    Public Function Receive(receipt As StockReceipt, actorUserId As Long?, actorName As String) As Long
        ' A null and an empty line list are both rejected before anything is stamped or written.
        If receipt.Lines Is Nothing OrElse receipt.Lines.Count = 0 Then
            Throw New ArgumentException("A receipt needs at least one line.")
        End If
        ' One UTC round-trip ("o") timestamp stamps the header and every line, while a
        ' caller-supplied ReceiptDate is kept.
        Dim nowIso As String = DateTime.UtcNow.ToString("o")
        receipt.CreatedAt = nowIso
        If String.IsNullOrEmpty(receipt.ReceiptDate) Then receipt.ReceiptDate = nowIso
        receipt.ReceivedByUserId = actorUserId
        receipt.ReceivedByActorName = actorName

        Dim grand As Decimal = 0D
        ' Totals are worked out before the transaction so the header row carries TotalCost when it
        ' is inserted. For example, 4 × 25.50 plus 2 × 10 gives 122.
        For Each l In receipt.Lines
            l.LineTotal = l.Quantity * l.UnitCost
            grand += l.LineTotal
        Next
        receipt.TotalCost = grand

        Dim newId As Long = 0
        _db.RunInTransaction(Sub(conn, tx)
            ' The receipt number is drawn with the block's conn and tx, in the same block as the
            ' inserts that use it.
            receipt.ReceiptNumber = _seq.NextCode(conn, tx, "StockReceipt")
            newId = _stock.InsertReceipt(conn, tx, receipt)
            For Each l In receipt.Lines
                ' Each line needs the header's id, which is why the header insert comes first.
                l.StockReceiptId = newId
                l.CreatedAt = nowIso
                _stock.InsertReceiptLine(conn, tx, l)

                ' Move the average cost first (uses old qty + old avg).
                Dim item As InventoryItem = _items.GetForUpdate(conn, tx, l.InventoryItemId)
                ' An unknown item id throws inside the block, so the receipt does not complete and
                ' no audit entry follows.
                If item Is Nothing Then Throw New InvalidOperationException(
                    "Inventory item not found: " & l.InventoryItemId)
                ' The item is read before ApplyReceipt changes it, so the average weights the
                ' pre-receipt quantity. Reading it afterwards would count the new lot twice.
                Dim newAvg As Decimal = MovingAverage(item.QuantityOnHand, item.AverageCost,
                                                      l.Quantity, l.UnitCost)
                _items.ApplyReceipt(conn, tx, l.InventoryItemId, l.Quantity, newAvg)
            Next
        End Sub)

        ' The audit entry is written only after the transaction block returns, with the total
        ' formatted by Money.Naira.
        _audit.Write("Insert", actorName, actorUserId, "StockReceipt", newId, "Receipt " & receipt.ReceiptNumber & " " & Money.Naira(grand), Nothing, Nothing)
        Return newId
    End Function

    ' ---------------- Issue (FR4) ----------------

    ''' <summary>Issue parts against a job card. Decrements stock and posts
    ''' a cost entry for each costed part (PartIssued -> chargeable). One
    ''' transaction. A customer-supplied part is issued at zero cost/price —
    ''' no inventory movement, no cost.</summary>
    Public Function IssueToJob(issue As StockIssue, actorUserId As Long?, actorName As String) As Long
        ' The job-card seal check and this line check both run before any stamping or transaction.
        If issue.Lines Is Nothing OrElse issue.Lines.Count = 0 Then
            Throw New ArgumentException("An issue needs at least one line.")
        End If
        ' Never issue parts against a sealed (invoiced) job.
        Call New ChargeSealGuard(_db).Guard(issue.JobCardId)
        Dim nowIso As String = DateTime.UtcNow.ToString("o")
        issue.CreatedAt = nowIso
        If String.IsNullOrEmpty(issue.IssueDate) Then issue.IssueDate = nowIso
        issue.IssuedByUserId = actorUserId
        issue.IssuedByActorName = actorName

        Dim newId As Long = 0
        _db.RunInTransaction(Sub(conn, tx)
            issue.IssueNumber = _seq.NextCode(conn, tx, "StockIssue")
            newId = _stock.InsertIssue(conn, tx, issue)
            For Each l In issue.Lines
                l.StockIssueId = newId
                l.CreatedAt = nowIso
                ' Every new line starts at "None". ReturnPart later moves it to "Partial" or
                ' "Full".
                l.ReturnStatus = "None"
                ' The item is fetched even for customer-supplied lines, so an unknown item id
                ' fails either way.
                Dim item As InventoryItem = _items.GetForUpdate(conn, tx, l.InventoryItemId)
                If item Is Nothing Then Throw New InvalidOperationException(
                    "Inventory item not found: " & l.InventoryItemId)

                If l.IsCustomerSupplied Then
                    ' The customer provides this part: no stock is held, no
                    ' cost is incurred. Snapshot zero so the slip/estimate
                    ' total never counts it, and skip the inventory decrement.
                    l.UnitCostAtIssue = 0D
                    l.UnitPriceAtIssue = 0D
                Else
                    ' Cost and price are copied onto the line at issue time. Later receipts that
                    ' move the average, or price edits, do not change what this job was charged,
                    ' and ReturnPart credits at this same UnitCostAtIssue.
                    l.UnitCostAtIssue = item.AverageCost
                    l.UnitPriceAtIssue = item.SellingPrice
                    ' A False result throws and ends the whole issue. The message quotes the
                    ' on-hand quantity read earlier by GetForUpdate.
                    If Not _items.TryDecrement(conn, tx, l.InventoryItemId, l.Quantity) Then
                        Throw New InvalidOperationException(
                            "Insufficient stock for " & item.InventoryItemId &
                            " (need " & l.Quantity & ", on hand " & item.QuantityOnHand & ").")
                    End If
                End If
                ' The line is inserted after the cost and price are copied onto it, so the stored
                ' row holds them, and the returned id links the cost entry to it.
                Dim lineId As Long = _stock.InsertIssueLine(conn, tx, l)

                Dim lineCost As Decimal = l.UnitCostAtIssue * l.Quantity
                ' Only a positive cost posts. A customer-supplied line, or an item whose average
                ' is zero, leaves no job cost entry. For example, 3 at an average of 42.5 posts
                ' 127.5.
                If lineCost > 0 Then
                    _cost.PostPartIssue(conn, tx, issue.JobCardId, lineCost, lineId,
                                        actorUserId, actorName)
                End If
            Next
        End Sub)

        _audit.Write("Insert", actorName, actorUserId, "StockIssue", newId, "Issue " & issue.IssueNumber & " to job #" & CStr(issue.JobCardId), Nothing, Nothing)
        Return newId
    End Function

    ' ---------------- Return (FR5) ----------------

    Public Function ReturnPart(ret As PartReturn, actorUserId As Long?, actorName As String) As Long
        ' Zero and negative quantities are rejected before any lookup.
        If ret.Quantity <= 0 Then Throw New ArgumentException("A return quantity must be greater than zero.")

        ' Look up the original issue line for its unit cost + item.
        Dim origLine As StockIssueLine = _stock.GetIssueLineById(ret.StockIssueLineId)
        ' The original line supplies the item, the issued quantity and the unit cost used for the
        ' credit.
        If origLine Is Nothing Then Throw New InvalidOperationException("Issue line not found.")
        ' Never post a return credit against a sealed (invoiced) job.
        If ret.JobCardId.HasValue Then Call New ChargeSealGuard(_db).Guard(ret.JobCardId.Value)

        Dim nowIso As String = DateTime.UtcNow.ToString("o")
        ret.CreatedAt = nowIso
        If String.IsNullOrEmpty(ret.ReturnDate) Then ret.ReturnDate = nowIso
        ' The item always comes from the original issue line, overriding any value the caller set.
        ret.InventoryItemId = origLine.InventoryItemId
        ret.ReturnedByUserId = actorUserId
        ret.ReturnedByActorName = actorName

        Dim newId As Long = 0
        _db.RunInTransaction(Sub(conn, tx)
            ' Guard: cannot return more than was issued.
            Dim alreadyReturned As Decimal = _stock.SumReturnedQtyByLine(conn, tx, ret.StockIssueLineId)
            ' Earlier returns are summed inside the block. For example, with 5 issued and 3
            ' already returned, returning 3 gives 6 > 5 and throws, while returning 2 reaches
            ' exactly 5 and is allowed.
            If alreadyReturned + ret.Quantity > origLine.Quantity Then
                Throw New InvalidOperationException(
                    "Return exceeds the issued quantity (issued " & origLine.Quantity &
                    ", already returned " & alreadyReturned & ").")
            End If

            newId = _stock.InsertReturn(conn, tx, ret)

            ' Restock only when flagged and the part was taken from stock.
            If ret.RestockToInventory AndAlso Not origLine.IsCustomerSupplied Then
                ' Without the flag, for instance for a defective part that is not put back on the
                ' shelf, the return is still recorded and still credits the job. Only the quantity
                ' on hand stays unchanged.
                _items.Restock(conn, tx, origLine.InventoryItemId, ret.Quantity)
            End If

            ' Maintain the issue-line summary.
            Dim newReturned As Decimal = alreadyReturned + ret.Quantity
            ' Continuing the example, 3 + 2 = 5 ≥ 5 gives "Full", while returning 1 would give 4
            ' and "Partial".
            Dim status As String = If(newReturned >= origLine.Quantity, "Full", "Partial")
            _stock.SetLineReturnStatus(conn, tx, ret.StockIssueLineId, status)

            ' Post an offsetting cost entry.
            Dim credit As Decimal = origLine.UnitCostAtIssue * ret.Quantity
            ' The credit uses the issue-time cost, so 2 returned at 42.5 credits 85. Nothing posts
            ' when that cost is zero, as for customer-supplied lines, or when the return carries
            ' no JobCardId.
            If credit > 0 AndAlso ret.JobCardId.HasValue Then
                _cost.PostPartReturn(conn, tx, ret.JobCardId.Value, credit, newId,
                                     actorUserId, actorName)
            End If
        End Sub)

        _audit.Write("Insert", actorName, actorUserId, "PartReturn", newId,
            "Return " & ret.Quantity & " of item #" & origLine.InventoryItemId &
            " (" & ret.ReturnType & ")", Nothing, Nothing)
        Return newId
    End Function

    ' ---------------- Adjustment (FR6) ----------------

    Public Sub Adjust(adjustment As StockAdjustment, actorUserId As Long?, actorName As String)
        ' A whitespace-only reason counts as missing.
        If String.IsNullOrWhiteSpace(adjustment.Reason) Then
            Throw New ArgumentException("A stock adjustment requires a reason.")
        End If
        Dim nowIso As String = DateTime.UtcNow.ToString("o")
        adjustment.CreatedAt = nowIso
        If String.IsNullOrEmpty(adjustment.AdjustmentDate) Then adjustment.AdjustmentDate = nowIso
        adjustment.AdjustedByUserId = actorUserId
        adjustment.AdjustedByActorName = actorName

        _db.RunInTransaction(Sub(conn, tx)
            Dim item As InventoryItem = _items.GetForUpdate(conn, tx, adjustment.InventoryItemId)
            If item Is Nothing Then Throw New InvalidOperationException("Inventory item not found.")
            ' QuantityChange is signed and applied the same way for every AdjustmentType. For
            ' example, on hand 4 with a change of −6 gives −2 and throws, while +3 gives 7.
            Dim newQty As Decimal = item.QuantityOnHand + adjustment.QuantityChange
            If newQty < 0 Then Throw New InvalidOperationException(
                "An adjustment cannot drive stock negative (on hand " & item.QuantityOnHand &
                ", change " & adjustment.QuantityChange & ").")
            ' Before and after are filled in before InsertAdjustment so the stored row records
            ' both.
            adjustment.QuantityBefore = item.QuantityOnHand
            adjustment.QuantityAfter = newQty

            ' The absolute computed quantity is written, not a delta.
            _items.SetQuantity(conn, tx, adjustment.InventoryItemId, newQty)
            _stock.InsertAdjustment(conn, tx, adjustment)
        End Sub)

        ' The audit row uses the item id as its entity id and is written after the transaction
        ' block returns.
        _audit.Write("Update", actorName, actorUserId, "StockAdjustment", adjustment.InventoryItemId,
            "Adjust item #" & adjustment.InventoryItemId & " " & adjustment.QuantityChange &
            " (" & adjustment.AdjustmentType & "): " & adjustment.Reason, Nothing, Nothing)
    End Sub

    ' ---------------- Lookup constants ----------------

    Public NotInheritable Class ReturnType
        ''' <summary>
        ''' ReturnPart only copies ReturnType into the audit text, and nothing in this class checks
        ''' a return against these values.
        ''' </summary>
        Public Const Good As String = "Good"
        Public Const Defective As String = "Defective"
        Public Const Warranty As String = "Warranty"
        ''' <summary>
        ''' The private constructor leaves this class as a holder of constants only.
        ''' </summary>
        Private Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' The adjustment type is stored and shown in the audit text, while the stock arithmetic in
    ''' Adjust depends only on the sign of QuantityChange.
    ''' </summary>
    Public NotInheritable Class AdjustmentType
        Public Const Increase As String = "Increase"
        Public Const Decrease As String = "Decrease"
        Public Const Recount As String = "Recount"
        Public Const Damage As String = "Damage"
        Private Sub New()
        End Sub
    End Class
End Class
