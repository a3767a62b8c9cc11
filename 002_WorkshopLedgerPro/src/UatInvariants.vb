''' <summary>
''' A5 UAT invariant verifications (plan §7.3 / §9). A programmatic, repeatable battery that
''' asserts the ledger is internally coherent: every figure the app reports can be re-derived
''' from its source rows, so any drift introduced by a later phase is caught here.
'''
''' This is the automated mirror of the manual checklist; every item passing = A5 done.
''' It is READ-ONLY: it issues SELECTs only and must never write to the database. Plain
''' count/aggregate queries keep it running the same way on SQLite and SQL Server.
''' </summary>
Public NotInheritable Class UatInvariants

    ''' <summary>
    ''' The one data source for every check. Every query goes through ExecuteQuery or
    ''' ExecuteScalar on this provider, and nothing in the class calls anything else on it.
    ''' </summary>
    Private ReadOnly _db As IDbProvider

    ''' <summary>Number of invariants this battery performs (kept in step with <c>Verify</c>).</summary>
    Public Const Count As Integer = 10

    ''' <summary>
    ''' Only stores the provider. No query runs until Verify is called.
    ''' </summary>
    Public Sub New(provider As IDbProvider)
        _db = provider
    End Sub

    ''' <summary>Run every invariant and return one result per check.</summary>
    Public Function Verify() As List(Of InvariantResult)
        ' Runs the ten checks in the order listed, which matches Count. Each check does its
        ' own reads and records a failure in its result instead of stopping the others. An
        ' exception from any query still propagates out of Verify, and no partial list is
        ' returned. The returned list keeps this order.
        Return New List(Of InvariantResult) From {
            CheckWipIntegrity(),
            CheckInvoicePayments(),
            CheckStockOnHand(),
            CheckDebtors(),
            CheckDenseSequences(),
            CheckNoDanglingForeignKeys(),
            CheckActorNames(),
            CheckNoCaseCollidingUsernames(),
            CheckJobSegments(),
            CheckNoDuplicatePlates()
        }
    End Function

    ''' <summary>A normalized plate identifies one car — two vehicles must never carry the same plate.</summary>
    Private Function CheckNoDuplicatePlates() As InvariantResult
        ' Maps each normalized plate to the first VehicleId that carried it. Rows arrive
        ' ordered by VehicleId, so the stored id is always the lowest one for that plate.
        Dim seen As New Dictionary(Of String, Long)
        Dim dupes = 0
        Dim firstDupe = ""
        For Each r As DataRow In _db.ExecuteQuery("SELECT VehicleId, PlateNumber FROM tblVehicles ORDER BY VehicleId").Rows
            Dim plate = VehicleService.NormalisePlate(Convert.ToString(r("PlateNumber")))
            ' Plates that normalize to an empty string are skipped, so several vehicles
            ' without a plate never count as duplicates of each other.
            If plate.Length = 0 Then Continue For
            ' Example: vehicles #3, #7 and #9 normalize to the same plate. #3 is stored, then
            ' #7 and #9 each add one, giving dupes = 2, and the detail names #3 and #7.
            If seen.ContainsKey(plate) Then
                dupes += 1
                ' Only the first collision is described. Later ones only raise the count.
                If firstDupe.Length = 0 Then firstDupe = plate & " (vehicles #" & seen(plate) & " and #" & Convert.ToInt64(r("VehicleId")) & ")"
            Else
                seen(plate) = Convert.ToInt64(r("VehicleId"))
            End If
        Next
        ' seen holds first occurrences only, so on a pass its count equals the number of
        ' distinct non-blank plates.
        Return New InvariantResult("No duplicate normalized plates (a plate identifies one car)", dupes = 0,
            If(dupes = 0, seen.Count & " distinct plates", dupes & " duplicate(s); first: " & firstDupe))
    End Function

    ''' <summary>True when every invariant in <paramref name="results"/> passed.</summary>
    Public Shared Function AllPass(results As List(Of InvariantResult)) As Boolean
        ' TrueForAll returns True for an empty list, so an empty result list counts as all
        ' passing.
        Return results.TrueForAll(Function(x) x.Ok)
    End Function

    ' --- A5.3 WIP integrity -------------------------------------------------------
    ' The JobCostLedger row is the per-job WIP truth. For every job, the stored balance must
    ' equal the re-derived sum of its source rows: ledger movements (incl. the open-stock
    ' InvoiceRelief / WriteOff) + voided-excluded expenses + stock issues (cost captured at
    ' issue) − returns. Independent sources make this a genuine check, not a tautology.
    Private Function CheckWipIntegrity() As InvariantResult
        ' stored sums every ledger movement per job. relief and writeOff re-read two of those
        ' movement types so they can be added to the recompute. The check therefore holds
        ' exactly when the remaining ledger movements equal expenses plus issues minus
        ' returns, which come from independent tables.
        Dim stored = SumAmount("SELECT JobCardId, Amount FROM tblJobCostLedger")
        Dim relief = SumAmount("SELECT JobCardId, Amount FROM tblJobCostLedger WHERE MovementType = 'InvoiceRelief'")
        Dim writeOff = SumAmount("SELECT JobCardId, Amount FROM tblJobCostLedger WHERE MovementType = 'WriteOff'")
        ' Voided expenses and expenses with no job are excluded. SumAmount would also drop any
        ' row whose JobCardId is NULL.
        Dim expenses = SumAmount("SELECT JobCardId, Amount FROM tblExpenses WHERE JobCardId IS NOT NULL AND IsVoided = 0")
        ' Issues are valued at UnitCostAtIssue times the line quantity, so a later change to
        ' an item's cost does not move a job's recomputed WIP.
        Dim issues = SumProduct(
            "SELECT i.JobCardId, l.UnitCostAtIssue, l.Quantity " &
            "FROM tblStockIssueLines l INNER JOIN tblStockIssues i ON i.StockIssueId = l.StockIssueId")
        ' Each return is priced at the unit cost of the issue line it reverses, and reaches
        ' its job through that line's issue header. A full return therefore cancels exactly
        ' that line's issue value.
        Dim returns = SumProduct(
            "SELECT i.JobCardId, l.UnitCostAtIssue, pr.Quantity " &
            "FROM tblPartReturns pr INNER JOIN tblStockIssueLines l ON l.StockIssueLineId = pr.StockIssueLineId " &
            "INNER JOIN tblStockIssues i ON i.StockIssueId = l.StockIssueId")

        ' Builds the union of jobs that have a stored balance, an expense or an issue. Any
        ' source missing for a job contributes zero through ValueOrZero.
        Dim jobs As New HashSet(Of Long)
        For Each k In stored.Keys : jobs.Add(k) : Next
        For Each k In expenses.Keys : jobs.Add(k) : Next
        For Each k In issues.Keys : jobs.Add(k) : Next

        Dim mismatches = 0
        Dim firstBad As Long = 0
        For Each jobId In jobs
            Dim storedBal = ValueOrZero(stored, jobId)
            Dim recomputed = ValueOrZero(expenses, jobId) + ValueOrZero(issues, jobId) - ValueOrZero(returns, jobId) +
                             ValueOrZero(relief, jobId) + ValueOrZero(writeOff, jobId)
            ' Both sides are rounded to four places before comparing. Example: expenses 100,
            ' issues 60, returns 10, relief 0 and write-off 0 recompute to 150, so a stored
            ' 150 passes and a stored 140 fails.
            If Math.Round(storedBal, 4) <> Math.Round(recomputed, 4) Then
                mismatches += 1
                ' Zero means no mismatch recorded yet, so only the first mismatched job is
                ' named in the detail.
                If firstBad = 0 Then firstBad = jobId
            End If
        Next

        Return New InvariantResult("A5.3 WIP integrity: ledger balance == source recompute for every job",
            mismatches = 0,
            If(mismatches = 0, jobs.Count & " jobs reconciled", mismatches & " job(s) mismatched (first JobCardId " & firstBad & ")"))
    End Function

    ' --- Invoice AmountPaid coherence + status re-derivation ----------------------
    Private Function CheckInvoicePayments() As InvariantResult
        ' Sums non-void payments per invoice. An invoice with no payments resolves to zero
        ' through ValueOrZero.
        Dim paid = SumAmount("SELECT InvoiceId, Amount FROM tblPayments WHERE IsVoided = 0")
        ' Every invoice is read, Void ones included, so each stored AmountPaid is reconciled.
        Dim invoices = _db.ExecuteQuery("SELECT InvoiceId, AmountPaid, TotalAmount, InvoiceStatus FROM tblInvoices")

        Dim paidMismatch = 0
        Dim statusMismatch = 0
        Dim firstBad As Long = 0
        Dim firstDetail = ""
        For Each r As DataRow In invoices.Rows
            Dim invoiceId = Convert.ToInt64(r("InvoiceId"))
            Dim amountPaid = Convert.ToDecimal(r("AmountPaid"))
            Dim total = Convert.ToDecimal(r("TotalAmount"))
            Dim status = Convert.ToString(r("InvoiceStatus"))
            Dim sumPaid = ValueOrZero(paid, invoiceId)

            ' Example: payments of 40 and 60 where the 60 is voided sum to 40. A stored
            ' AmountPaid of 100 is then a paid mismatch.
            If Math.Round(amountPaid, 4) <> Math.Round(sumPaid, 4) Then
                paidMismatch += 1
                ' The bracketed detail is only captured when a paid mismatch is the first
                ' failure. If a status mismatch came first, firstBad is already set and no
                ' detail is added.
                If firstBad = 0 Then
                    firstBad = invoiceId
                    firstDetail = " [" & status & " stored=" & amountPaid.ToString("F2") & " sum=" & sumPaid.ToString("F2") &
                                  " total=" & total.ToString("F2") & "]"
                End If
            End If
            ' Void invoices skip the status comparison, although their AmountPaid was still
            ' checked above.
            If Not String.Equals(status, "Void", StringComparison.Ordinal) Then
                ' The expected status comes from the recomputed payment sum rather than the
                ' stored AmountPaid, so a drifted stored figure cannot hide a wrong status.
                Dim expected = PaymentService.StatusFor(sumPaid, total)
                If Not String.Equals(status, expected, StringComparison.Ordinal) Then
                    statusMismatch += 1
                    If firstBad = 0 Then firstBad = invoiceId
                End If
            End If
        Next

        ' Either kind of mismatch fails the check. The detail reports both counts.
        Dim ok = paidMismatch = 0 AndAlso statusMismatch = 0
        Return New InvariantResult("Invoice AmountPaid == Σ non-void payments; status re-derivation matches",
            ok,
            If(ok, invoices.Rows.Count & " invoices reconciled",
               paidMismatch & " paid + " & statusMismatch & " status mismatch (first InvoiceId " & firstBad & ")" & firstDetail))
    End Function

    ' --- QuantityOnHand == receipts − issues + restocked returns ± adjustments ----
    ' The always-true unit-level proof. Restocked returns ADD stock; customer-supplied issues are
    ' excluded; every legitimate delta that changes stock carries a journal.
    Private Function CheckStockOnHand() As InvariantResult
        ' Each source is summed per item independently. Only issue lines with
        ' IsCustomerSupplied = 0 reduce stock, and only returns with RestockToInventory = 1
        ' add it back.
        Dim received = SumAmount("SELECT InventoryItemId, Quantity FROM tblStockReceiptLines")
        Dim issued = SumAmount("SELECT InventoryItemId, Quantity FROM tblStockIssueLines WHERE IsCustomerSupplied = 0")
        Dim restocked = SumAmount("SELECT InventoryItemId, Quantity FROM tblPartReturns WHERE RestockToInventory = 1")
        ' QuantityChange is signed, so one adjustment row can add or remove stock.
        Dim adjusted = SumAmount("SELECT InventoryItemId, QuantityChange FROM tblStockAdjustments")
        Dim items = _db.ExecuteQuery("SELECT InventoryItemId, QuantityOnHand FROM tblInventoryItems")

        Dim mismatches = 0
        Dim negatives = 0
        Dim firstBad As Long = 0
        For Each r As DataRow In items.Rows
            Dim itemId = Convert.ToInt64(r("InventoryItemId"))
            Dim onHand = Convert.ToDecimal(r("QuantityOnHand"))
            ' Example: received 20, issued 8, restocked 1 and adjusted −2 give an expected 11
            ' on hand.
            Dim expected = ValueOrZero(received, itemId) - ValueOrZero(issued, itemId) + ValueOrZero(restocked, itemId) + ValueOrZero(adjusted, itemId)
            If Math.Round(onHand, 4) <> Math.Round(expected, 4) Then
                mismatches += 1
                If firstBad = 0 Then firstBad = itemId
            End If
            ' Counted separately from reconciliation. An item whose sources net below zero
            ' matches here yet still fails the check.
            If onHand < 0 Then negatives += 1
        Next

        Dim ok = mismatches = 0 AndAlso negatives = 0
        Return New InvariantResult("QuantityOnHand == receipts − issues + restocked returns ± adjustments; never negative",
            ok,
            If(ok, items.Rows.Count & " items reconciled, none negative",
               mismatches & " mismatch, " & negatives & " negative (first InventoryItemId " & firstBad & ")"))
    End Function

    ' --- Debtors coherence (receivables are always derived) -----------------------
    ' Open invoices must carry a positive balance and paid invoices a zero balance. The
    ' headline receivables total is reported for the record.
    Private Function CheckDebtors() As InvariantResult
        ' Counts open invoices whose outstanding balance is zero or less. The arithmetic
        ' happens in SQL, so no rounding applies.
        Dim openNonPositive = Convert.ToInt64(_db.ExecuteScalar(
            "SELECT COUNT(*) FROM tblInvoices WHERE InvoiceStatus IN ('Unpaid','PartPaid') AND (TotalAmount - AmountPaid) <= 0"))
        ' A Paid invoice fails on any nonzero balance, whether overpaid or underpaid.
        Dim paidHasBalance = Convert.ToInt64(_db.ExecuteScalar(
            "SELECT COUNT(*) FROM tblInvoices WHERE InvoiceStatus = 'Paid' AND (TotalAmount - AmountPaid) <> 0"))
        ' SUM over no open invoices yields NULL, which ScalarDec turns into zero, so an empty
        ' debtor book reports 0.00.
        Dim receivables = ScalarDec(
            "SELECT SUM(TotalAmount - AmountPaid) FROM tblInvoices WHERE InvoiceStatus IN ('Unpaid','PartPaid')")

        ' The failure detail gives only the two counts and omits the receivables total.
        Dim ok = openNonPositive = 0 AndAlso paidHasBalance = 0 AndAlso receivables >= 0D
        Return New InvariantResult("Debtors derive coherently (open invoices carry a positive balance; paid carry zero)",
            ok,
            If(ok, "receivables total " & receivables.ToString("F2"),
               openNonPositive & " open-with-nonpositive + " & paidHasBalance & " paid-with-balance"))
    End Function

    ' --- Document-number denseness per prefix -------------------------------------
    ' A prefix is dense when its sequence was consumed exactly once per row it minted.
    ' tblNumberSequences.NextNumber is the next UNASSIGNED value, so dense ⇔ NextNumber == count + 1.
    Private Function CheckDenseSequences() As InvariantResult
        ' Each pair links a SequenceName in tblNumberSequences to the table whose rows consume
        ' it.
        Dim pairs As New List(Of String())
        pairs.Add(New String() {"Customer", "tblCustomers"})
        pairs.Add(New String() {"JobCard", "tblJobCards"})
        pairs.Add(New String() {"Invoice", "tblInvoices"})
        pairs.Add(New String() {"Receipt", "tblPayments"})
        pairs.Add(New String() {"Expense", "tblExpenses"})
        pairs.Add(New String() {"StockReceipt", "tblStockReceipts"})
        pairs.Add(New String() {"StockIssue", "tblStockIssues"})
        pairs.Add(New String() {"Estimate", "tblEstimates"})

        Dim gaps As New List(Of String)
        For Each pair In pairs
            ' The sequence name is passed as the @a parameter.
            Dim nextValue = _db.ExecuteScalar("SELECT NextNumber FROM tblNumberSequences WHERE SequenceName = @a", pair(0))
            ' A missing sequence row or a NULL NextNumber skips that prefix instead of
            ' recording a gap.
            If nextValue Is Nothing OrElse IsDBNull(nextValue) Then Continue For
            ' NextNumber is the next unassigned value. Example: NextNumber 26 means 25
            ' consumed, which is dense with 25 rows and a gap with 24 rows.
            Dim assigned = Convert.ToInt64(nextValue) - 1L
            ' The table name comes from the fixed list above and is concatenated, since
            ' identifiers cannot be bound as parameters.
            Dim rowCount = Convert.ToInt64(_db.ExecuteScalar("SELECT COUNT(*) FROM " & pair(1)))
            If assigned <> rowCount Then
                gaps.Add(pair(0) & " (consumed " & assigned & " vs " & rowCount & " rows)")
            End If
        Next

        Return New InvariantResult("Document numbers dense per prefix (sequence consumed == rows; no gaps)",
            gaps.Count = 0,
            If(gaps.Count = 0, pairs.Count & " sequences dense", String.Join("; ", gaps)))
    End Function

    ' --- Zero dangling foreign keys -----------------------------------------------
    ' Purely structural: every non-null child FK must resolve to its parent.
    Private Function CheckNoDanglingForeignKeys() As InvariantResult
        ' Each entry is child table, child column, parent table and parent key, in that order.
        ' The SQL below indexes them by position.
        Dim fks As New List(Of String())
        fks.Add(New String() {"tblVehicles", "CustomerId", "tblCustomers", "CustomerId"})
        fks.Add(New String() {"tblJobCards", "CustomerId", "tblCustomers", "CustomerId"})
        fks.Add(New String() {"tblJobCards", "VehicleId", "tblVehicles", "VehicleId"})
        fks.Add(New String() {"tblJobCards", "AssignedTechnicianId", "tblTechnicians", "TechnicianId"})
        fks.Add(New String() {"tblInvoices", "CustomerId", "tblCustomers", "CustomerId"})
        fks.Add(New String() {"tblInvoices", "JobCardId", "tblJobCards", "JobCardId"})
        fks.Add(New String() {"tblInvoiceLines", "InvoiceId", "tblInvoices", "InvoiceId"})
        fks.Add(New String() {"tblPayments", "InvoiceId", "tblInvoices", "InvoiceId"})
        fks.Add(New String() {"tblPayments", "CustomerId", "tblCustomers", "CustomerId"})
        fks.Add(New String() {"tblExpenses", "JobCardId", "tblJobCards", "JobCardId"})
        fks.Add(New String() {"tblExpenses", "SupplierId", "tblSuppliers", "SupplierId"})
        fks.Add(New String() {"tblStockIssues", "JobCardId", "tblJobCards", "JobCardId"})
        fks.Add(New String() {"tblStockIssueLines", "StockIssueId", "tblStockIssues", "StockIssueId"})
        fks.Add(New String() {"tblStockIssueLines", "InventoryItemId", "tblInventoryItems", "InventoryItemId"})
        fks.Add(New String() {"tblStockReceipts", "SupplierId", "tblSuppliers", "SupplierId"})
        fks.Add(New String() {"tblStockReceiptLines", "StockReceiptId", "tblStockReceipts", "StockReceiptId"})
        fks.Add(New String() {"tblStockReceiptLines", "InventoryItemId", "tblInventoryItems", "InventoryItemId"})
        fks.Add(New String() {"tblPartReturns", "StockIssueLineId", "tblStockIssueLines", "StockIssueLineId"})
        fks.Add(New String() {"tblPartReturns", "JobCardId", "tblJobCards", "JobCardId"})
        fks.Add(New String() {"tblStockAdjustments", "InventoryItemId", "tblInventoryItems", "InventoryItemId"})
        fks.Add(New String() {"tblJobCostLedger", "JobCardId", "tblJobCards", "JobCardId"})
        fks.Add(New String() {"tblJobStatusHistory", "JobCardId", "tblJobCards", "JobCardId"})
        fks.Add(New String() {"tblEstimates", "JobCardId", "tblJobCards", "JobCardId"})
        fks.Add(New String() {"tblEstimateLines", "EstimateId", "tblEstimates", "EstimateId"})
        fks.Add(New String() {"tblJobSegments", "JobCardId", "tblJobCards", "JobCardId"})
        fks.Add(New String() {"tblJobSegments", "AssignedTechnicianId", "tblTechnicians", "TechnicianId"})

        Dim dangling As New List(Of String)
        For Each fk In fks
            ' The LEFT JOIN keeps every child row. A non-null child value with no matching
            ' parent leaves the parent key NULL and counts as an orphan. A NULL child value is
            ' treated as an absent link and is never counted.
            Dim sql = "SELECT COUNT(*) FROM " & fk(0) & " c LEFT JOIN " & fk(2) & " p ON c." & fk(1) &
                      " = p." & fk(3) & " WHERE c." & fk(1) & " IS NOT NULL AND p." & fk(3) & " IS NULL"
            Dim orphans = Convert.ToInt64(_db.ExecuteScalar(sql))
            ' Each failing relationship is listed with its orphan count, so the detail shows
            ' every dangling FK and not just the first.
            If orphans > 0 Then dangling.Add(fk(0) & "." & fk(1) & " -> " & fk(2) & " (" & orphans & ")")
        Next

        Return New InvariantResult("Zero dangling foreign keys (" & fks.Count & " FK pairs queried)",
            dangling.Count = 0,
            If(dangling.Count = 0, "all FKs resolve", String.Join("; ", dangling)))
    End Function

    ' --- Every attribution ActorName populated ------------------------------------
    Private Function CheckActorNames() As InvariantResult
        ' Each entry is a table and its attribution column, concatenated into the count query
        ' below.
        Dim cols As New List(Of String())
        cols.Add(New String() {"tblJobStatusHistory", "ActorName"})
        cols.Add(New String() {"tblJobCostLedger", "ActorName"})
        cols.Add(New String() {"tblPayments", "ReceivedByActorName"})
        cols.Add(New String() {"tblExpenses", "PaidByActorName"})
        cols.Add(New String() {"tblStockIssues", "IssuedByActorName"})
        cols.Add(New String() {"tblStockReceipts", "ReceivedByActorName"})
        cols.Add(New String() {"tblAuditLog", "ActorName"})

        Dim blanks As New List(Of String)
        For Each col In cols
            ' NULL and the empty string both count as blank. A whitespace-only name is not
            ' caught by this test.
            Dim n = Convert.ToInt64(_db.ExecuteScalar("SELECT COUNT(*) FROM " & col(0) & " WHERE " & col(1) & " IS NULL OR " & col(1) & " = ''"))
            If n > 0 Then blanks.Add(col(0) & "." & col(1) & " (" & n & ")")
        Next

        Return New InvariantResult("Every attribution ActorName populated (" & cols.Count & " columns)",
            blanks.Count = 0,
            If(blanks.Count = 0, "all populated", String.Join("; ", blanks)))
    End Function

    ' --- Job segments: >=1 per job; a terminal job has all segments terminal ------
    Private Function CheckJobSegments() As InvariantResult
        ' Counts jobs with no segment row at all.
        Dim unsegmented = Convert.ToInt64(_db.ExecuteScalar(
            "SELECT COUNT(*) FROM tblJobCards j WHERE NOT EXISTS " &
            "(SELECT 1 FROM tblJobSegments s WHERE s.JobCardId = j.JobCardId)"))
        ' Counts segments, not jobs, so one Closed job with two open segments adds 2.
        Dim openSegmentsOnTerminal = Convert.ToInt64(_db.ExecuteScalar(
            "SELECT COUNT(*) FROM tblJobSegments s INNER JOIN tblJobCards j ON j.JobCardId = s.JobCardId " &
            "WHERE j.CurrentStatus IN ('Closed','Cancelled') AND s.SegmentStatus NOT IN ('Completed','Cancelled')"))
        ' The total segment count is used only in the passing detail.
        Dim totalSegments = Convert.ToInt64(_db.ExecuteScalar("SELECT COUNT(*) FROM tblJobSegments"))

        Dim ok = unsegmented = 0 AndAlso openSegmentsOnTerminal = 0
        Return New InvariantResult("Job segments: every job has >=1; a terminal job has all segments terminal",
            ok,
            If(ok, totalSegments & " segments coherent",
               unsegmented & " job(s) with no segment + " & openSegmentsOnTerminal & " open segment(s) on a terminal job"))
    End Function

    ' --- Usernames unique case-insensitively --------------------------------------
    ' SQLite's COLLATE NOCASE does not fold non-ASCII; SQL Server's CI_AS collation does. On a
    ' SQLite->SQL Server cut-over a case-colliding pair that was legal in SQLite would clash.
    ' Flag any pair that collides under ordinal case-insensitive comparison so the conversion
    ' can be rehearsed before production.
    Private Function CheckNoCaseCollidingUsernames() As InvariantResult
        ' The OrdinalIgnoreCase comparer makes names that differ only in case share a key. The
        ' stored value keeps the spelling seen first, for the message.
        Dim seen As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim collision As String = Nothing
        For Each r As DataRow In _db.ExecuteQuery("SELECT Username FROM tblUsers").Rows
            ' NULL usernames are skipped and never collide.
            If IsDBNull(r(0)) Then Continue For
            Dim name = Convert.ToString(r(0))
            Dim prior As String = Nothing
            ' Stops at the first collision, so only one pair is reported. On failure
            ' seen.Count would be partial, which is why it appears only in the passing detail.
            If seen.TryGetValue(name, prior) Then
                collision = "'" & prior & "' vs '" & name & "'"
                Exit For
            End If
            seen(name) = name
        Next

        Return New InvariantResult("Usernames unique case-insensitively (no SQLite->SQL Server cut-over clash)",
            collision Is Nothing,
            If(collision Is Nothing, seen.Count & " usernames, no case collision", "collision: " & collision))
    End Function

    ' --- helpers ----------------------------------------------------------------

    ' Group-sum a (key, amount) query: Σ Amount per key. NULL amounts count as zero.
    Private Function SumAmount(sql As String) As Dictionary(Of Long, Decimal)
        ' Columns are read by position: the key must be selected first and the amount second.
        ' Rows with a NULL key are dropped, and a NULL amount adds zero. Example: rows (5,
        ' 10), (5, 2.5) and (6, NULL) give {5: 12.5, 6: 0}.
        Dim result As New Dictionary(Of Long, Decimal)
        Dim table = _db.ExecuteQuery(sql)
        For Each r As DataRow In table.Rows
            If IsDBNull(r(0)) Then Continue For
            Dim key = Convert.ToInt64(r(0))
            Dim value As Decimal = If(IsDBNull(r(1)), 0D, Convert.ToDecimal(r(1)))
            Dim existing As Decimal = 0D
            ' When the key is missing, TryGetValue leaves existing at zero, so the first row
            ' for a key starts its total.
            result.TryGetValue(key, existing)
            result(key) = existing + value
        Next
        Return result
    End Function

    ' Group-sum a (key, unitCost, quantity) query: Σ UnitCost * Quantity per key.
    Private Function SumProduct(sql As String) As Dictionary(Of Long, Decimal)
        ' Columns are read by position as key, unit cost, then quantity. A NULL cost or
        ' quantity makes that row add zero. Example: rows (5, 12.50, 2) and (5, 3, 4) give {5:
        ' 37}.
        Dim result As New Dictionary(Of Long, Decimal)
        Dim table = _db.ExecuteQuery(sql)
        For Each r As DataRow In table.Rows
            If IsDBNull(r(0)) Then Continue For
            Dim key = Convert.ToInt64(r(0))
            Dim cost As Decimal = If(IsDBNull(r(1)), 0D, Convert.ToDecimal(r(1)))
            Dim qty As Decimal = If(IsDBNull(r(2)), 0D, Convert.ToDecimal(r(2)))
            Dim existing As Decimal = 0D
            result.TryGetValue(key, existing)
            result(key) = existing + (cost * qty)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns zero for an absent key, so a source with no rows for a job or item contributes
    ''' nothing to a recompute.
    ''' </summary>
    Private Shared Function ValueOrZero(map As Dictionary(Of Long, Decimal), key As Long) As Decimal
        Dim value As Decimal = 0D
        map.TryGetValue(key, value)
        Return value
    End Function

    ''' <summary>
    ''' Turns a NULL or missing scalar, such as SUM over no rows, into zero before converting.
    ''' </summary>
    Private Function ScalarDec(sql As String) As Decimal
        Dim scalar = _db.ExecuteScalar(sql)
        If scalar Is Nothing OrElse IsDBNull(scalar) Then Return 0D
        Return Convert.ToDecimal(scalar)
    End Function

End Class

''' <summary>One invariant assertion and its outcome.</summary>
Public NotInheritable Class InvariantResult
    ''' <summary>
    ''' The human-readable label of the check, fixed per check method.
    ''' </summary>
    Public Property Name As String
    ''' <summary>
    ''' Whether the check passed. AllPass combines these.
    ''' </summary>
    Public Property Ok As Boolean
    ''' <summary>
    ''' On a pass this is a summary count, and on a failure the counts plus the first offending
    ''' key or a list of offenders.
    ''' </summary>
    Public Property Detail As String

    ''' <summary>
    ''' Values are stored as given. Every check builds exactly one result through this
    ''' constructor.
    ''' </summary>
    Public Sub New(name As String, ok As Boolean, detail As String)
        Me.Name = name
        Me.Ok = ok
        Me.Detail = detail
    End Sub
End Class
