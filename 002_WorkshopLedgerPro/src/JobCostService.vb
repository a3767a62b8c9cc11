''' <summary>
''' Writes signed entries to the job cost ledger and reads their sums. Charges (job expense,
''' part issue) are positive, while relief, write-off and part return rows are negative, and a
''' job's WIP balance is just the sum of its rows. Every Post method takes the caller's
''' connection and transaction, so the ledger row commits or rolls back together with the
''' business write that caused it.
''' </summary>
Public Class JobCostService

    ''' <summary>
    ''' These strings are stored in each ledger row and matched by the sum queries, so renaming
    ''' a value would stop existing rows from being counted under it.
    ''' </summary>
    Public NotInheritable Class MovementType
        Private Sub New()
        End Sub
        Public Const JobExpense As String = "JobExpense"
        Public Const InvoiceRelief As String = "InvoiceRelief"
        Public Const WriteOff As String = "WriteOff"
        Public Const PartIssue As String = "PartIssue"
        Public Const PartReturn As String = "PartReturn"
    End Class

    ''' <summary>
    ''' Stored with each entry next to the source id, so a row can be traced back to the
    ''' expense, invoice, stock issue line or part return it came from. Manual rows carry no
    ''' source id.
    ''' </summary>
    Public NotInheritable Class SourceType
        Private Sub New()
        End Sub
        Public Const Expense As String = "Expense"
        Public Const Invoice As String = "Invoice"
        Public Const Manual As String = "Manual"
        Public Const StockIssue As String = "StockIssue"
        Public Const PartReturn As String = "PartReturn"
    End Class

    Private ReadOnly _db As IDbProvider
    ''' <summary>
    ''' The ledger is the cached side of the reconciliation; the expense and stock repositories
    ''' supply the source side that RecomputeFromSources compares against it.
    ''' </summary>
    Private ReadOnly _ledger As JobCostLedgerRepository
    Private ReadOnly _expenses As ExpenseRepository
    Private ReadOnly _stock As StockRepository

    Public Sub New(provider As IDbProvider)
        _db = provider
        _ledger = New JobCostLedgerRepository(provider)
        _expenses = New ExpenseRepository(provider)
        _stock = New StockRepository(provider)
    End Sub

    ' ============================================================
    ' Reads - the cached balance straight off the ledger sum.
    ' ============================================================

    ''' <summary>The cached, displayed WIP balance for a job.</summary>
    Public Function GetJobBalance(jobCardId As Long) As Decimal
        ' Sums every ledger row for the job, outside any transaction. Example: a 500 expense
        ' and a 2000 part issue give 2500, and after an invoice relief of -2500 the balance is
        ' 0.
        Return _ledger.SumByJob(jobCardId)
    End Function

    ''' <summary>The cached WIP balance for a job, read inside a transaction.</summary>
    Public Function GetJobBalance(conn As IDbConnection, tx As IDbTransaction, jobCardId As Long) As Decimal
        ' The same sum on the caller's connection and transaction, so rows already appended in
        ' that transaction are counted. The invoice path needs this to capture the exact
        ' balance it then relieves.
        Return _ledger.SumByJob(conn, tx, jobCardId)
    End Function

    ''' <summary>The all-jobs WIP total - the Stores-tile WIP figure (phase 8.14).</summary>
    Public Function GetTotalWip() As Decimal
        Return _ledger.SumAll()
    End Function

    ' ============================================================
    ' Append entries -
    ' ============================================================

    ''' <summary>Appends a positive JobExpense entry for a job expense - the expense service calls
    ''' this inside its own recording transaction (JobExpense is indexable, no backfill).</summary>
    Public Sub PostJobExpense(conn As IDbConnection, tx As IDbTransaction, jobCardId As Long,
                              amount As Decimal, expenseId As Long?, userId As Long?, actorName As String)
        If amount <= 0D Then Throw New ArgumentException("A job-expense WIP movement must be a positive amount.")
        Append(conn, tx, jobCardId, MovementType.JobExpense, amount, SourceType.Expense, expenseId, Nothing, userId, actorName)
    End Sub

    ''' <summary>Appends the negative InvoiceRelief entry that zeroes the cached WIP at invoice
    ''' time, `balanceAtInstant` being the live balance captured INSIDE the invoice transaction -
    ''' the caller reads it and passes it here, the relief a snapshot (arch spec 05 Invoice;
    ''' amends 2026-07-27).</summary>
    Public Sub PostInvoiceRelief(conn As IDbConnection, tx As IDbTransaction, jobCardId As Long,
                                 balanceAtInstant As Decimal, invoiceId As Long?, userId As Long?, actorName As String)
        ' The balance is negated, so the relief cancels exactly what was there: 2500 becomes
        ' -2500 and the job sums to 0. A negative balance gives a positive row, and a zero
        ' balance still appends a zero-amount row.
        Append(conn, tx, jobCardId, MovementType.InvoiceRelief, -balanceAtInstant, SourceType.Invoice, invoiceId, Nothing, userId, actorName)
    End Sub

    ''' <summary>Appends a negative WriteOff entry that removes an un-invoiced residual (Admin,
    ''' reason required); the cached WIP falls by the amount. Zeroing an orphaned charge is the
    ''' corrective-contra tool for WIP-leak findings.</summary>
    Public Sub PostWriteOff(conn As IDbConnection, tx As IDbTransaction, jobCardId As Long,
                            amount As Decimal, reason As String, userId As Long?, actorName As String)
        If String.IsNullOrWhiteSpace(reason) Then Throw New ArgumentException("A WIP write-off requires a reason.")
        ' The amount is negated on write, so a write-off of 3000 is stored as -3000 and lowers
        ' the balance by 3000. The reason text is kept on the row.
        Append(conn, tx, jobCardId, MovementType.WriteOff, -amount, SourceType.Manual, Nothing, reason, userId, actorName)
    End Sub

    ''' <summary>Appends a positive PartIssue entry for a stock issue - the issue path calls this
    ''' inside its issuing transaction (the parts-on-job hole-close; PartIssue is indexable, no
    ''' backfill).</summary>
    Public Sub PostPartIssue(conn As IDbConnection, tx As IDbTransaction, jobCardId As Long,
                             cost As Decimal, stockIssueLineId As Long?, userId As Long?, actorName As String)
        If cost <= 0D Then Throw New ArgumentException("A part-issue WIP movement must be a positive cost.")
        ' The stock issue line id is stored as the source id, linking this charge to the issue
        ' that produced it.
        Append(conn, tx, jobCardId, MovementType.PartIssue, cost, SourceType.StockIssue, stockIssueLineId, Nothing, userId, actorName)
    End Sub

    ''' <summary>Appends the negative PartReturn entry that un-charges a direct-issue return
    ''' (cost = qty x the line's own issue-time unit cost) and removes the returned part's cost
    ''' from the job (the dispute-resolver return path calls this inside its transaction).</summary>
    Public Sub PostPartReturn(conn As IDbConnection, tx As IDbTransaction, jobCardId As Long,
                              cost As Decimal, partReturnId As Long?, userId As Long?, actorName As String)
        If cost <= 0D Then Throw New ArgumentException("A part-return WIP movement must be a positive cost.")
        ' The cost is passed in positive and stored negative. Returning 2 units at an
        ' issue-time unit cost of 1000 means a cost of 2000 and a -2000 row.
        Append(conn, tx, jobCardId, MovementType.PartReturn, -cost, SourceType.PartReturn, partReturnId, Nothing, userId, actorName)
    End Sub

    ''' <summary>An append-form reversal of a voided JobExpense - a negative JobExpense entry the
    ''' expense service's void calls inside its own transaction (history preserved, phase 8.13).</summary>
    Public Sub PostJobExpenseReversal(conn As IDbConnection, tx As IDbTransaction, jobCardId As Long,
                                      amount As Decimal, expenseId As Long?, userId As Long?, actorName As String)
        ' Reuses the JobExpense movement and the Expense source with the amount negated. A
        ' voided 500 expense therefore leaves +500 and -500 rows that net to 0, which matches
        ' the unvoided-expense sum the reconciliation uses.
        Append(conn, tx, jobCardId, MovementType.JobExpense, -amount, SourceType.Expense, expenseId, "void reversal", userId, actorName)
    End Sub

    ' ============================================================
    ' RE-INVOICE / RE-BILL RULE.
    ' ============================================================

    ''' <summary>Reverses the InvoiceRelief written against this invoice (a negative entry,
    ''' history preserved): a re-bill restores WIP for the lines not re-charged (arch spec 05
    ''' Invoice; amends 2026-07-27). Zero is a no-op under both the old and the snapshot design
    ''' - a re-billed job keeps its real remaining WIP.</summary>
    Public Sub PostInvoiceReliefReversal(conn As IDbConnection, tx As IDbTransaction, jobCardId As Long,
                                         invoiceId As Long, userId As Long?, actorName As String)
        ' Sums every InvoiceRelief row for this invoice, including earlier reversals, because
        ' reversals use the same movement and source id. Example: a relief of -2500 produces a
        ' +2500 reversal; a second call then finds 0 and does nothing, so repeated calls do
        ' not restore WIP twice.
        Dim relief As Decimal = _ledger.SumMovementBySource(conn, tx, jobCardId,
                                                            MovementType.InvoiceRelief, invoiceId)
        If relief = 0D Then Return
        Append(conn, tx, jobCardId, MovementType.InvoiceRelief, -relief, SourceType.Invoice, invoiceId, "void reversal", userId, actorName)
    End Sub

    ' ============================================================
    ' Internals + the expense-only reconciliation.
    ' ============================================================

    Private Sub Append(conn As IDbConnection, tx As IDbTransaction, jobCardId As Long, movement As String,
                       amount As Decimal, source As String, sourceId As Long?, reason As String,
                       userId As Long?, actorName As String)
        ' One UTC round-trip ISO 8601 timestamp fills both MovementAt and CreatedAt, so the
        ' two fields always match for a row.
        Dim at As String = DateTime.UtcNow.ToString("o")
        _ledger.Insert(conn, tx, New JobCostLedgerEntry() With {
            .JobCardId = jobCardId, .MovementType = movement, .Amount = amount,
            .SourceType = source, .SourceId = sourceId, .Reason = reason,
            .MovementAt = at, .UserId = userId, .ActorName = actorName, .CreatedAt = at})
    End Sub

    ''' <summary>The charge-source reconciliation number for a job - unvoided job expenses plus
    ''' issued net of returned, the CURRENT-state sources (series headline 8.14; GENERALISED
    ''' 2026-07-17). A live, ALWAYS-ACTIVE check: the ledger sum (<see cref="GetJobBalance"/>)
    ''' should equal this when the job is balanced. PartIssue and PartReturn entries are written
    ''' (the phase 8.14 hole-close and the returns-un-charge) but DELIBERATELY never summed here
    ''' (the transaction item is the regression pin): 8.14 live stock has no charge record
    ''' (StockMovements carries no customer, no reference, never returns - so PartReturn IS
    ''' traceable now but still need not enter this measurable expense arithmetic); an
    ''' invoice's own stock lines reach the ledger ONLY through InvoiceRelief at calc time. A
    ''' balanced job therefore reconciles at phase 8.14 - which is why the RecomputeWip repair
    ''' cannot balance a parts-only job, and why nothing auto-triggers.</summary>
    Public Function RecomputeFromSources(jobCardId As Long) As Decimal
        ' Expenses and stock costs come from their own tables, while relief and write-off come
        ' from the ledger, so those two appear on both sides of the comparison and cancel out.
        ' The check therefore passes when the ledger's JobExpense, PartIssue and PartReturn
        ' rows net to unvoided expenses plus issued minus returned stock cost. Example:
        ' expense 500, issued 2000, returned 0 and relief -2500 give 0.
        Return _expenses.SumUnvoidedByJob(jobCardId) +
               (_stock.IssuedCostByJob(jobCardId) - _stock.ReturnedCostByJob(jobCardId)) +
               _ledger.SumByMovement(jobCardId, MovementType.InvoiceRelief) +
               _ledger.SumByMovement(jobCardId, MovementType.WriteOff)
    End Function

    ''' <summary>True when the job balances: the cached WIP equals the current-state sum of its
    ''' charge sources. Live: ANY un-zeroed residual post-relief charge makes it false, and it is
    ''' an arithmetic every job balances (trivially, for a parts-only job) with the rule's
    ''' stated invariant (arch spec 05 JobCostService; amends 2026-07-26). Zero-residual write-offs
    ''' and PartReturns are part of the equation (net, per the reconciliation fix 2026-07-26).</summary>
    Public Function IsJobConsistent(jobCardId As Long) As Boolean
        ' Uses exact decimal equality with no tolerance. A ledger-only PartIssue of 3000 with
        ' no stock issue behind it makes the balance 3000 higher than the sources, so this
        ' returns False.
        Return GetJobBalance(jobCardId) = RecomputeFromSources(jobCardId)
    End Function

End Class
