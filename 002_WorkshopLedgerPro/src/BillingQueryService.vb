''' <summary>
''' Every public call queries the database again; nothing is cached between calls.
''' </summary>
Public Class BillingQueryService
    Private ReadOnly _db As IDbProvider
    Public Sub New(provider As IDbProvider)
        _db = provider
    End Sub

    ''' <summary>
    ''' Filter the full debtor list by a single smart search term, reusing
    ''' SearchService.Classify so behaviour matches the app-wide Customers
    ''' search.  A Phone term matches the digits of the registered phone /
    ''' WhatsApp numbers; a Name filters the debtor's CustomerName
    ''' case-insensitively; any other term resolves the customers owning a
    ''' vehicle with that plate or an invoice with that number.
    ''' </summary>
    Public Function DebtorsMatching(term As String) As List(Of DebtorRow)
        ' The full debtor list is loaded first and every branch filters it in memory, so a search
        ' can only narrow the set of customers who already owe money.
        Dim all As List(Of DebtorRow) = Debtors()
        Select Case SearchService.Classify(term)
            Case SearchKind.Empty
                Return all
            Case SearchKind.Phone
                ' Both the term and the stored numbers are cut to digits. For example, "082 555"
                ' becomes "082555", which is found inside a stored "082-555-1234" (digits
                ' "0825551234").
                Dim digits As String = OnlyDigits(term.Trim())
                Return all.Where(Function(d) OnlyDigits(d.PhoneNumber).Contains(digits) OrElse
                                               OnlyDigits(d.WhatsAppNumber).Contains(digits)).ToList()
            Case SearchKind.Name
                Dim needle As String = term.Trim()
                Return all.Where(Function(d) Contains(d.CustomerName, needle)).ToList()
            Case Else  ' Every other kind falls back to a debtor's
                       ' plate / invoice number.
                Dim needle2 As String = term.Trim()
                ' Plate hits and invoice hits are merged into one set, so a debtor matching either
                ' one is returned, and only once.
                Dim ids As HashSet(Of Long) = CustomerIdsByPlate(needle2)
                ids.UnionWith(CustomerIdsByInvoiceNumber(needle2))
                Return all.Where(Function(d) ids.Contains(d.CustomerId)).ToList()
        End Select
    End Function

    ' Customers who own a vehicle whose normalised plate contains the needle.
    Private Function CustomerIdsByPlate(needle As String) As HashSet(Of Long)
        Dim ids As New HashSet(Of Long)()
        Dim n As String = NormalisePlate(needle)
        ' A needle made only of spaces or dashes normalises to empty, and it returns no customers
        ' instead of every vehicle owner.
        If n.Length = 0 Then Return ids
        ' Every vehicle row is read and the match is done in code, so differences in spacing,
        ' dashes and case between the term and the stored plate are ignored.
        For Each row As DataRow In _db.ExecuteQuery(
            "SELECT CustomerId, PlateNumber FROM tblVehicles").Rows
            If NormalisePlate(RowMap.GetString(row, "PlateNumber")).Contains(n) Then
                ids.Add(RowMap.GetLong(row, "CustomerId"))
            End If
        Next
        Return ids
    End Function

    ' Customers who own a (non-void) invoice whose number contains the needle.
    Private Function CustomerIdsByInvoiceNumber(needle As String) As HashSet(Of Long)
        Dim ids As New HashSet(Of Long)()
        ' Invoice numbers are compared as a raw, case-insensitive substring, with no plate-style
        ' stripping of spaces or dashes.
        For Each row As DataRow In _db.ExecuteQuery(
            "SELECT CustomerId, InvoiceNumber FROM tblInvoices WHERE InvoiceStatus <> 'Void'").Rows
            If Contains(RowMap.GetString(row, "InvoiceNumber"), needle) Then
                ids.Add(RowMap.GetLong(row, "CustomerId"))
            End If
        Next
        Return ids
    End Function

    ' Upper-case and strip spaces / dashes, so "AB-123 CD" matches "ab123cd".
    Private Shared Function NormalisePlate(s As String) As String
        If String.IsNullOrEmpty(s) Then Return ""
        Return s.ToUpperInvariant().Replace(" ", "").Replace("-", "")
    End Function

    ' Strip a number down to just its digits, for phone matching.
    Private Shared Function OnlyDigits(s As String) As String
        If String.IsNullOrEmpty(s) Then Return ""
        Dim b As New System.Text.StringBuilder()
        For Each ch As Char In s
            If Char.IsDigit(ch) Then b.Append(ch)
        Next
        Return b.ToString()
    End Function

    ' Case-insensitive substring test, safe over a NULL value.
    Private Shared Function Contains(haystack As String, needle As String) As Boolean
        If String.IsNullOrEmpty(haystack) Then Return False
        ' With an empty needle, IndexOf returns 0, so any non-empty haystack counts as a match.
        Return haystack.IndexOf(needle, StringComparison.OrdinalIgnoreCase) >= 0
    End Function
    ' --- slice 1: debtor report ---
    Public Function Debtors() As List(Of DebtorRow)
        ' Only Unpaid and PartPaid invoices are grouped per customer, and Outstanding sums
        ' TotalAmount minus AmountPaid across them. For example, invoices 300 (100 paid) and 50
        ' (80 paid) give 200 + (-30) = 170, so the customer is kept. HAVING drops any customer
        ' whose net is zero or below. InvoiceCount counts only these open invoices.
        Dim dt = _db.ExecuteQuery(
            "SELECT c.CustomerId AS CustomerId, c.FullName AS CustomerName, " &
            "c.PhoneNumber AS PhoneNumber, c.WhatsAppNumber AS WhatsAppNumber, " &
            "SUM(i.TotalAmount - i.AmountPaid) AS Outstanding, " &
            "COUNT(*) AS InvoiceCount, MIN(i.InvoiceDate) AS OldestInvoiceDate " &
            "FROM tblInvoices i INNER JOIN tblCustomers c ON c.CustomerId = i.CustomerId " &
            "WHERE i.InvoiceStatus IN ('Unpaid', 'PartPaid') " &
            "GROUP BY c.CustomerId, c.FullName, c.PhoneNumber, c.WhatsAppNumber " &
            "HAVING SUM(i.TotalAmount - i.AmountPaid) > 0")
        Dim list = New List(Of DebtorRow)()
        For Each row As DataRow In dt.Rows
            list.Add(New DebtorRow() With {
                .CustomerId = RowMap.GetLong(row, "CustomerId"),
                .CustomerName = RowMap.GetString(row, "CustomerName"),
                .PhoneNumber = RowMap.GetString(row, "PhoneNumber"),
                .WhatsAppNumber = RowMap.GetString(row, "WhatsAppNumber"),
                .Outstanding = RowMap.GetDecimal(row, "Outstanding"),
                .InvoiceCount = RowMap.GetInt(row, "InvoiceCount"),
                .OldestInvoiceDate = RowMap.GetString(row, "OldestInvoiceDate")})
        Next
        Return list
    End Function

    Public Function TotalOutstanding() As Decimal
        Dim v = _db.ExecuteScalar(
            "SELECT SUM(TotalAmount - AmountPaid) FROM tblInvoices " &
            "WHERE InvoiceStatus IN ('Unpaid', 'PartPaid')")
        ' The SUM is NULL when no invoice is open, and that becomes 0. This total has no
        ' per-customer filter, so a customer whose net is negative lowers it.
        If v Is Nothing OrElse Convert.IsDBNull(v) Then Return 0D
        Return Convert.ToDecimal(v)
    End Function

    ' --- slice 2: customer statement ---
    Public Function CustomerStatement(customerId As Long) As List(Of StatementLine)
        Dim lines = New List(Of StatementLine)()
        ' Void invoices are left out. Every other invoice is charged at its full TotalAmount;
        ' AmountPaid is not used here because payments appear as their own credit lines.
        Dim inv = _db.ExecuteQuery(
            "SELECT InvoiceNumber, InvoiceDate, TotalAmount FROM tblInvoices " &
            "WHERE CustomerId = @a AND InvoiceStatus <> 'Void'", customerId)
        For Each r As DataRow In inv.Rows
            lines.Add(New StatementLine() With {
                .EntryDate = RowMap.GetString(r, "InvoiceDate"),
                .DocType = "Invoice",
                .Reference = RowMap.GetString(r, "InvoiceNumber"),
                .Charge = RowMap.GetDecimal(r, "TotalAmount"),
                .Credit = 0D})
        Next
        ' Voided payments are excluded, so only live receipts reduce the balance.
        Dim pay = _db.ExecuteQuery(
            "SELECT ReceiptNumber, PaymentDate, Amount FROM tblPayments " &
            "WHERE CustomerId = @a AND IsVoided = 0", customerId)
        For Each r As DataRow In pay.Rows
            lines.Add(New StatementLine() With {
                .EntryDate = RowMap.GetString(r, "PaymentDate"),
                .DocType = "Payment",
                .Reference = RowMap.GetString(r, "ReceiptNumber"),
                .Charge = 0D,
                .Credit = RowMap.GetDecimal(r, "Amount")})
        Next
        ' Invoices and payments are merged into one list, ordered by comparing the date text
        ' character by character.
        lines.Sort(Function(a, b) String.CompareOrdinal(a.EntryDate, b.EntryDate))
        Dim running As Decimal = 0D
        ' The balance is cumulative in sorted order. For example, invoice 500, then payment 200,
        ' then invoice 100 gives balances 500, 300 and 400.
        For i As Integer = 0 To lines.Count - 1
            Dim ln = lines(i)
            running += ln.Charge - ln.Credit
            ln.Balance = running
            ' StatementLine is a structure, so ln is a copy; without writing it back, the Balance
            ' set above would be lost.
            lines(i) = ln
        Next
        Return lines
    End Function

    ''' <summary>
    ''' One row per customer with open invoices, filled column by column from the query in Debtors.
    ''' </summary>
    Public Structure DebtorRow
        Public CustomerId As Long
        Public CustomerName As String
        Public PhoneNumber As String
        Public WhatsAppNumber As String
        Public Outstanding As Decimal
        Public InvoiceCount As Integer
        Public OldestInvoiceDate As String
    End Structure

    ''' <summary>
    ''' Each line built by CustomerStatement has either a Charge or a Credit, with the other left at
    ''' zero; Balance is the running total up to and including that line.
    ''' </summary>
    Public Structure StatementLine
        Public EntryDate As String
        Public DocType As String
        Public Reference As String
        Public Charge As Decimal
        Public Credit As Decimal
        Public Balance As Decimal
    End Structure
End Class
