Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic

''' <summary>
''' Business rules for the non-job cash-IN register (the sibling of
''' <see cref="OtherExpenseService"/>). The controller knows the
''' money did not come from a job -- a scrap sale, a small sundry
''' sale, an owner topping the till up -- and must still reconcile it
''' in, with the person who received it and from whom on record.
''' <para>The vocabulary is DERIVED, never hard-coded: whatever the
''' controller has added under the 'Income' cash-category family is
''' valid, so a new kind of receipt is a data change, not a release.</para>
''' </summary>
Public Class OtherIncomeService

    ''' <summary>
    ''' _income owns reads, inserts and voids, while _seq issues each IncomeNumber inside the
    ''' insert transaction.
    ''' </summary>
    Private ReadOnly _db As IDbProvider
    Private ReadOnly _income As OtherIncomeRepository
    Private ReadOnly _audit As AuditRepository
    Private ReadOnly _seq As NumberSequenceService

    ''' <summary>Fallback list for the UI before reference data loads.</summary>
    Public Shared ReadOnly Categories As String() = {"ScrapSale", "MiscellaneousIncome",
        "OwnerContribution", "Other"}

    ''' <summary>Checks a name against the fallback category list
    ''' (case-insensitive). The authoritative check against the LIVE
    ''' category table happens at record time
    ''' (<see cref="CashCategoryRepository"/>).</summary>
    Public Shared Function IsValidCategory(category As String) As Boolean
        ' Only the fixed array is consulted, so a category the controller added as data is
        ' rejected here even though Record would accept it; a null name matches nothing.
        For Each c As String In Categories
            If String.Equals(c, category, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    Public Sub New(provider As IDbProvider)
        _db = provider
        _income = New OtherIncomeRepository(provider)
        _audit = New AuditRepository(provider)
        _seq = New NumberSequenceService(provider)
    End Sub

    ''' <summary>Records one receipt. The receiving actor is mandatory:
    ''' like every cash movement, the roster must be able to say who
    ''' pocketed the money.</summary>
    Public Function Record(i As OtherIncome, actorUserId As Long?,
                           actorName As String) As Long
        ' Checks run in the order amount, category, actor, and nothing is written if any of
        ' them fails. Both 0.00 and -5 are rejected, while 0.01 passes.
        If i.Amount <= 0D Then
            Throw New ArgumentException("An income amount must be greater than zero.")
        End If
        ' The live table decides through the Income family, not the Categories array;
        ' Convert.ToString turns a null category into empty text in the message.
        If Not New CashCategoryRepository(_db).IsValidName("Income", i.Category) Then
            Throw New ArgumentException("Unknown or inactive income category: " & Convert.ToString(i.Category))
        End If
        If String.IsNullOrWhiteSpace(actorName) Then
            Throw New ArgumentException("Recording income must name who received it.")
        End If
        ' One UTC timestamp in round-trip "o" format serves both fields so they agree. A
        ' caller-supplied IncomeDate is kept, while CreatedAt is always replaced.
        Dim stamp As String = DateTime.UtcNow.ToString("o")
        If String.IsNullOrEmpty(i.IncomeDate) Then
            i.IncomeDate = stamp
        End If
        i.CreatedAt = stamp
        ' The receiver fields are always overwritten from the actor arguments, so any values
        ' the caller set on the object are discarded.
        i.ReceivedByUserId = actorUserId
        i.ReceivedByActorName = actorName
        ' A blank payer or description gets filler text, so neither is stored empty; the
        ' description defaults to the category name.
        If String.IsNullOrWhiteSpace(i.ReceivedFromName) Then
            i.ReceivedFromName = "(not stated)"
        End If
        If String.IsNullOrWhiteSpace(i.Description) Then
            i.Description = i.Category
        End If
        Dim newId As Long = 0
        ' The number is drawn on the same connection and transaction as the insert. The lambda
        ' writes IncomeNumber onto i and sets newId, so the caller's object carries the number
        ' afterwards.
        _db.RunInTransaction(Sub(conn, tx)
                                 i.IncomeNumber = _seq.NextCode(conn, tx, "OtherIncome")
                                 newId = _income.InsertIncome(conn, tx, i)
                             End Sub)
        ' The audit entry follows the transaction and quotes the number, category and amount
        ' to two decimals.
        _audit.Write("Insert", actorName, actorUserId, "OtherIncome", newId,
                     "Income " & i.IncomeNumber & " " & i.Category & " " & i.Amount.ToString("F2"),
                     Nothing, Nothing)
        Return newId
    End Function

    ''' <summary>Voids a receipt -- a reason is mandatory and the void
    ''' keeps the row visible (nothing is deleted).</summary>
    Public Sub Void(otherIncomeId As Long, reason As String,
                    actorUserId As Long?, actorName As String)
        ' The reason is checked before any read. The record must then exist and not already be
        ' voided, so a second void fails instead of adding another audit entry.
        If String.IsNullOrWhiteSpace(reason) Then
            Throw New ArgumentException("A void requires a reason.")
        End If
        Dim existing As OtherIncome = _income.GetById(otherIncomeId)
        If existing Is Nothing Then
            Throw New InvalidOperationException("Income record not found.")
        End If
        If existing.IsVoided Then
            Throw New InvalidOperationException("This income record is already voided.")
        End If
        ' Only the void runs in the transaction; the audit text uses the number read before
        ' the void.
        _db.RunInTransaction(Sub(conn, tx)
                                 _income.VoidIncome(conn, tx, otherIncomeId, reason)
                             End Sub)
        _audit.Write("Update", actorName, actorUserId, "OtherIncome", otherIncomeId,
                     "Voided income " & existing.IncomeNumber & ": " & reason, Nothing, Nothing)
    End Sub

    ''' <summary>Non-voided receipts inside a date window --
    ''' the roster session grid reads exactly this.</summary>
    Public Function ListInWindow(fromYmd As String, toExclusiveYmd As String) As List(Of OtherIncome)
        ' The call goes straight to the repository; the parameter name marks the upper date
        ' bound as exclusive.
        Return _income.ListInWindow(fromYmd, toExclusiveYmd)
    End Function

End Class

''' <summary>One line of the Cash Book statement (RPT-CASH-BOOK). A
''' POSITIVE movement (intake: an opening seed, the sanctioned
''' pool-draw replenishment, income) fills <see cref="AmountIn"/>; a
''' NEGATIVE movement (an outbound cash expense) fills
''' <see cref="AmountOut"/> -- the out amount is returned POSITIVE so a
''' statement column reads naturally. <see cref="RunningBalance"/> is
''' the balance carried down the lines so the page subtotals and
''' carries forward.</summary>
Public NotInheritable Class CashBookEntry
    ''' <summary>yyyy-MM-dd date of the movement.</summary>
    Public Property EntryDate As String
    ''' <summary>Movement kind -- 'OpeningBalance', 'Replenishment' or
    ''' 'Expense'.</summary>
    Public Property Kind As String
    ''' <summary>The source-row id the movement came from (seed / expense).</summary>
    Public Property SourceId As Long
    ''' <summary>Human reference -- the expense number or a seed note.</summary>
    Public Property Reference As String
    ''' <summary>Method label -- Cash, or the card type for card-funded spend.</summary>
    Public Property Method As String
    ''' <summary>Amount drawn IN (positive movements); 0 for an outflow line.</summary>
    Public Property AmountIn As Decimal
    ''' <summary>Amount paid OUT, returned POSITIVE (outflow lines); 0 for an
    ''' intake line.</summary>
    Public Property AmountOut As Decimal
    ''' <summary>Running balance down the statement view -- opening + the
    ''' movements at or before this line.</summary>
    Public Property RunningBalance As Decimal
End Class
