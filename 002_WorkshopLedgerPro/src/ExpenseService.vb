''' <summary>
''' Records and voids expenses. Recording an expense does TWO linked things
''' in one transaction: it writes the expense row itself (to the company
''' book) and, when the expense is tagged to a job, it posts a
''' cost-increasing ledger entry against the job's pot (DebtorId = Nothing)
''' so the job's figures can reconcile in real time.
''' </summary>
Public Class ExpenseService

    ''' <summary>
    ''' Every repository and service below is built from this one provider, so the conn and tx
    ''' that RunInTransaction hands them belong to the same database.
    ''' </summary>
    Private ReadOnly _db As IDbProvider
    Private ReadOnly _expenses As ExpenseRepository
    Private ReadOnly _cost As JobCostService
    Private ReadOnly _audit As AuditRepository
    Private ReadOnly _seq As NumberSequenceService

    Public Sub New(provider As IDbProvider)
        _db = provider
        _expenses = New ExpenseRepository(provider)
        _cost = New JobCostService(provider)
        _audit = New AuditRepository(provider)
        _seq = New NumberSequenceService(provider)
    End Sub

    ''' <summary>
    ''' Records an expense: stamps payer actor identity and, when tagged to
    ''' a job, posts the job-pot posting.
    ''' </summary>
    Public Function Record(e As Expense, actorUserId As Long?,
                           actorName As String) As Long
        ' Zero and negative amounts are refused before any lookup; for example 0 or -50
        ' throws, while 0.01 passes.
        If e.Amount <= 0D Then
            Throw New ArgumentException("An expense amount must be greater than zero.")
        End If
        ' W-5/D1: the category must exist in the category list and be
        ' ACTIVE -- a deactivated category takes no new activity.
        If Not New CashCategoryRepository(_db).IsValidName("Expense", e.Category) Then
            ' The same message is used whether the name is missing or deactivated.
            ' Convert.ToString lets the message be built even when Category is Nothing.
            Throw New ArgumentException(
                "Unknown or inactive expense category: " & Convert.ToString(e.Category))
        End If
        ' Guard: once the job card is sealed its figures are frozen.
        If e.JobCardId.HasValue Then
            ' The seal check runs before any write, so an expense against a sealed job card is
            ' stopped before a transaction starts; expenses with no job card skip it.
            Call New ChargeSealGuard(_db).Guard(e.JobCardId.Value)
        End If
        Dim nowIso = DateTime.UtcNow.ToString("o")
        ' A caller-supplied ExpenseDate is kept, and only an empty or Nothing one becomes the
        ' current UTC time. CreatedAt and the payer fields are always overwritten on the
        ' passed object.
        If String.IsNullOrEmpty(e.ExpenseDate) Then e.ExpenseDate = nowIso
        e.CreatedAt = nowIso
        e.PaidByUserId = actorUserId
        e.PaidByActorName = actorName

        ' newId is set inside the lambda and read after RunInTransaction returns, both for the
        ' audit entry and as the result.
        Dim newId As Long = 0
        _db.RunInTransaction(
            Sub(conn, tx)
                ' A PER-ENTITY expense number from the sequence, taken
                ' inside this transaction (never two expenses sharing one).
                e.ExpenseNumber = _seq.NextCode(conn, tx, "Expense")
                newId = _expenses.InsertExpense(conn, tx, e)
                ' A job expense hits the job's pot (DebtorId = Nothing) so
                ' the job's figures update in real time.
                If e.JobCardId.HasValue Then
                    ' The posting carries the new expense id, the link that Void's reversal
                    ' later uses; running on the same tx ties it to the expense row.
                    Call _cost.PostJobExpense(conn, tx, e.JobCardId.Value,
                             e.Amount, newId, actorUserId, actorName)
                End If
            End Sub)
        ' The audit entry is written after the transaction, outside it, with text such as
        ' "Expense <number> Rent 100.00" (the amount to two decimals).
        Call _audit.Write("Insert", actorName, actorUserId, "Expense",
            newId, "Expense " & e.ExpenseNumber & " " & e.Category & " " &
            e.Amount.ToString("F2"), Nothing, Nothing)
        Return newId
    End Function

    ''' <summary>
    ''' Voids a previously recorded expense: marks it voided and posts the
    ''' equal-and-opposite reversal on the job's pot (free-form A4), so the
    ''' job's figures come back down. The pot posting is REVERSED, never
    ''' deleted (void, never delete).
    ''' </summary>
    Public Sub Void(expenseId As Long, reason As String,
                    actorUserId As Long?, actorName As String)
        ' A blank or whitespace-only reason is refused before the expense is even looked up.
        If String.IsNullOrWhiteSpace(reason) Then
            Throw New ArgumentException("A void requires a reason.")
        End If
        Dim existing = _expenses.GetById(expenseId)
        If existing Is Nothing Then
            Throw New InvalidOperationException("Expense not found.")
        End If
        ' This is checked before the transaction, so a second void throws and never posts a
        ' second reversal.
        If existing.IsVoided Then
            Throw New InvalidOperationException("This expense is already voided.")
        End If
        _db.RunInTransaction(
            Sub(conn, tx)
                ' Only a row still live is voided, so when two voids both passed the check
                ' above, the later one changes nothing and throws before a second reversal.
                If Not _expenses.VoidExpense(conn, tx, expenseId, reason) Then _
                    Throw New InvalidOperationException("This expense is already voided.")
                ' Reverse the job-posting the expense originally produced,
                ' so the job's figures come back down (free-form A4).
                If existing.JobCardId.HasValue Then
                    ' The reversal uses the stored JobCardId and Amount from the row as it was
                    ' read, so it mirrors the original posting and not any caller input.
                    Call _cost.PostJobExpenseReversal(conn, tx, existing.JobCardId.Value,
                             existing.Amount, expenseId, actorUserId, actorName)
                End If
            End Sub)
        ' The audit entry is written outside the transaction and appends the caller's reason
        ' after the expense number.
        Call _audit.Write("Update", actorName, actorUserId, "Expense",
            expenseId, "Voided expense " & existing.ExpenseNumber & ": " & reason, Nothing, Nothing)
    End Sub
End Class
