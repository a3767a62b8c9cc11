Imports System.Data

''' <summary>
''' The shop's single physical money account -- income and expense booked to Cash, plus
''' payments received in cash. EVERY other method is a separate account and stays its own
''' running line; only <see cref="CashMethod"/> rolls up into the one physical cash book
''' the owner reads daily.
''' </summary>
Public Class CashBookService

    ''' <summary>
    ''' Builds the Cash Book by reading the non-voided payments, expenses and other income whose
    ''' dates fall in a half-open range. Each row becomes an entry with money either in or out.
    ''' Entries are then sorted by date, kind and reference, and one pass keeps a running balance
    ''' for each payment method. Every balance starts from zero at the range start, with no opening
    ''' balance carried in from earlier rows. The drawer figure is the balance built up under this
    ''' method. Matching is case-insensitive, so a method stored as "cash" also counts toward the
    ''' drawer.
    ''' </summary>
    Public Const CashMethod As String = "Cash"

    Private ReadOnly _db As IDbProvider

    Public Sub New(provider As IDbProvider)
        _db = provider
    End Sub

    ''' <summary>Builds the Cash Book for a date range. <paramref name="toExclusiveYmd"/> is the
    ''' first day AFTER the range. Running balance is per-method; the drawer figure is the
    ''' Cash method's own.</summary>
    Public Function Build(fromYmd As String, toExclusiveYmd As String) As CashBookView
        Dim entries As New List(Of CashBookEntry)

        ' The filter is fromYmd <= date < toExclusiveYmd, so a caller that passes the last wanted
        ' day as toExclusiveYmd loses that whole day. Dates compare as stored strings, so both
        ' bounds need the same format as the columns.
        Dim p As DataTable = _db.ExecuteQuery(
            "SELECT PaymentId, PaymentDate, PaymentMethod, Amount, ReceiptNumber " &
            "FROM tblPayments WHERE IsVoided = 0 AND PaymentDate >= @a AND PaymentDate < @b", fromYmd, toExclusiveYmd)
        For Each r As DataRow In p.Rows
            entries.Add(New CashBookEntry With {
                .EntryDate = RowMap.GetString(r, "PaymentDate"),
                .Kind = "Payment",
                .SourceId = RowMap.GetLong(r, "PaymentId"),
                .Reference = RowMap.GetString(r, "ReceiptNumber"),
                .Method = RowMap.GetString(r, "PaymentMethod"),
                .AmountIn = RowMap.GetDecimal(r, "Amount"),
                .AmountOut = 0D})
        Next

        ' Expenses are the only source booked as money out; their Amount goes to AmountOut and
        ' AmountIn stays zero.
        Dim ex As DataTable = _db.ExecuteQuery(
            "SELECT ExpenseId, ExpenseDate, PaymentMethod, Amount, ExpenseNumber " &
            "FROM tblExpenses WHERE IsVoided = 0 AND ExpenseDate >= @a AND ExpenseDate < @b", fromYmd, toExclusiveYmd)
        For Each r As DataRow In ex.Rows
            entries.Add(New CashBookEntry With {
                .EntryDate = RowMap.GetString(r, "ExpenseDate"),
                .Kind = "Expense",
                .SourceId = RowMap.GetLong(r, "ExpenseId"),
                .Reference = RowMap.GetString(r, "ExpenseNumber"),
                .Method = RowMap.GetString(r, "PaymentMethod"),
                .AmountIn = 0D,
                .AmountOut = RowMap.GetDecimal(r, "Amount")})
        Next

        Dim o As DataTable = _db.ExecuteQuery(
            "SELECT OtherIncomeId, IncomeDate, PaymentMethod, Amount, IncomeNumber " &
            "FROM tblOtherIncome WHERE IsVoided = 0 AND IncomeDate >= @a AND IncomeDate < @b", fromYmd, toExclusiveYmd)
        For Each r As DataRow In o.Rows
            entries.Add(New CashBookEntry With {
                .EntryDate = RowMap.GetString(r, "IncomeDate"),
                .Kind = "Income",
                .SourceId = RowMap.GetLong(r, "OtherIncomeId"),
                .Reference = RowMap.GetString(r, "IncomeNumber"),
                .Method = RowMap.GetString(r, "PaymentMethod"),
                .AmountIn = RowMap.GetDecimal(r, "Amount"),
                .AmountOut = 0D})
        Next

        ' Ordinal order puts "Expense" before "Income" before "Payment" on the same date.
        ' List.Sort is not stable, so entries equal on all three keys may come out in any order.
        ' That order changes the running balances shown on those rows, but not the final
        ' per-method balances.
        entries.Sort(Function(a, b)
                         Dim c As Integer = String.CompareOrdinal(a.EntryDate, b.EntryDate)
                         If c <> 0 Then Return c
                         c = String.CompareOrdinal(a.Kind, b.Kind)
                         If c <> 0 Then Return c
                         Return String.CompareOrdinal(If(a.Reference, ""), If(b.Reference, ""))
                     End Function)

        ' Keys ignore case, so "Card" and "card" share one running line and one closing balance.
        Dim running As New Dictionary(Of String, Decimal)(StringComparer.OrdinalIgnoreCase)
        Dim totalIn As Decimal = 0D, totalOut As Decimal = 0D
        For Each e As CashBookEntry In entries
            ' A blank method is grouped under "(unspecified)". The bucket name is written back to
            ' the entry so the displayed row matches its balance line.
            Dim method As String = If(String.IsNullOrWhiteSpace(e.Method), "(unspecified)", e.Method)
            e.Method = method

            ' A method seen for the first time starts at zero. Example: a Cash payment of 100 then
            ' a Cash expense of 30 show running balances of 100 and then 70.
            Dim bal As Decimal = 0D
            running.TryGetValue(method, bal)
            bal += e.AmountIn - e.AmountOut
            running(method) = bal
            e.RunningBalance = bal
            totalIn += e.AmountIn
            totalOut += e.AmountOut
        Next

        ' Stays zero when the range has no Cash entries at all.
        Dim drawer As Decimal = 0D
        running.TryGetValue(CashMethod, drawer)

        ' BalanceByMethod is the same dictionary used for the running totals, so it holds each
        ' method's balance after the last entry.
        Return New CashBookView With {
            .Entries = entries,
            .BalanceByMethod = running,
            .TotalIn = totalIn,
            .TotalOut = totalOut,
            .ExpectedInDrawer = drawer
        }
    End Function

    ''' <summary>
    ''' Example: any day in February of a leap year gives the 1st and the 29th, with the time
    ''' dropped. lastDay is inclusive, so Build's matching exclusive bound is lastDay.AddDays(1).
    ''' </summary>
    Public Shared Sub MonthDates(anyDayInMonth As Date, ByRef firstDay As Date, ByRef lastDay As Date)
        firstDay = New Date(anyDayInMonth.Year, anyDayInMonth.Month, 1)
        lastDay = firstDay.AddMonths(1).AddDays(-1)
    End Sub

End Class
