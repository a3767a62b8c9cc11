Imports System.Data
Imports System.IO
Imports System.Text

''' <summary>
''' Central CSV exports for the key registers (Gate 12.9). Builds RFC-4180
''' text — fields quoted when they contain a comma, double quote or newline,
''' embedded quotes doubled — and writes UTF-8 with a BOM so it opens cleanly
''' in Excel. One shared encoder so every export behaves identically.
''' Independent from the day-book: answers "open this list in a spreadsheet",
''' not "record this day".
''' </summary>
Public Class CsvExportService
    Private ReadOnly _db As IDbProvider

    Public Sub New(provider As IDbProvider)
        _db = provider
    End Sub

    ''' <summary>All customers.</summary>
    Public Function ExportCustomers() As String
        ' Header labels and column names are separate arrays, so CSV headings can differ from
        ' database names. The two arrays must keep the same length and order.
        Return Build(
            {"Code", "Name", "Phone", "WhatsApp", "Email", "Type"},
            _db.ExecuteQuery("SELECT CustomerCode, FullName, PhoneNumber, WhatsAppNumber, " &
                             "EmailAddress, CustomerType FROM tblCustomers ORDER BY FullName"),
            {"CustomerCode", "FullName", "PhoneNumber", "WhatsAppNumber", "EmailAddress", "CustomerType"})
    End Function

    ''' <summary>Active inventory items.</summary>
    Public Function ExportInventory() As String
        Return Build(
            {"Code", "Item", "Category", "Condition", "QoH", "Reorder", "AvgCost", "Sell"},
            _db.ExecuteQuery("SELECT ItemCode, ItemName, Category, PartCondition, QuantityOnHand, " &
                             "ReorderLevel, AverageCost, SellingPrice FROM tblInventoryItems " &
                             "WHERE IsActive = 1 ORDER BY ItemName"),
            {"ItemCode", "ItemName", "Category", "PartCondition", "QuantityOnHand",
             "ReorderLevel", "AverageCost", "SellingPrice"})
    End Function

    ''' <summary>All payments (ISO dates).</summary>
    Public Function ExportPayments() As String
        ' Sorted by descending PaymentId, so the most recently inserted payments come first.
        Return Build(
            {"Receipt", "Date (ISO-8601)", "Method", "Amount", "Reference", "Voided"},
            _db.ExecuteQuery("SELECT ReceiptNumber, PaymentDate, PaymentMethod, Amount, " &
                             "ReferenceNumber, IsVoided FROM tblPayments ORDER BY PaymentId DESC"),
            {"ReceiptNumber", "PaymentDate", "PaymentMethod", "Amount", "ReferenceNumber", "IsVoided"})
    End Function

    ''' <summary>The debtors listing, reusing the same query as the UI.</summary>
    Public Function ExportDebtors() As String
        ' Written by hand rather than through Build because the debtor rows arrive as objects, not
        ' a DataTable.
        Dim sb As New StringBuilder()
        sb.AppendLine(String.Join(",", {"Customer", "Phone", "Invoices", "Oldest (ISO-8601)", "Outstanding"}))
        For Each r In New BillingQueryService(_db).Debtors()
            ' Text fields go through Esc. The invoice count and the amount are written as
            ' formatted numbers, with the amount fixed to two decimals.
            sb.AppendLine(String.Join(",", {Esc(r.CustomerName), Esc(r.PhoneNumber),
                r.InvoiceCount.ToString(), Esc(r.OldestInvoiceDate), r.Outstanding.ToString("0.00")}))
        Next
        Return sb.ToString()
    End Function

    ''' <summary>Writes the CSV text to disk as UTF-8 (BOM). Pure primitive so
    ''' the write is testable without the UI.</summary>
    Public Sub WriteToFile(csv As String, path As String)
        ' The encoder flag writes a byte-order mark at the start of the file, which is what lets
        ' Excel detect UTF-8. An existing file at the path is overwritten.
        File.WriteAllText(path, csv, New UTF8Encoding(encoderShouldEmitUTF8Identifier:=True))
    End Sub

    Private Function Build(headers As String(), table As DataTable, columns As String()) As String
        Dim sb As New StringBuilder()
        ' Headers are escaped too, so the first line follows the same quoting rules as the data.
        sb.AppendLine(String.Join(",", Array.ConvertAll(Of String, String)(headers, AddressOf Esc)))
        For Each row As DataRow In table.Rows
            ' Cells are picked by column name, not position, so the SQL's column order does not
            ' matter. A name missing from the result throws.
            Dim cells = New String(columns.Length - 1) {}
            For c = 0 To columns.Length - 1
                ' Convert.ToString turns DBNull into an empty string, so null values become empty
                ' cells.
                cells(c) = Esc(Convert.ToString(row(columns(c))))
            Next
            sb.AppendLine(String.Join(",", cells))
        Next
        Return sb.ToString()
    End Function

    ''' <summary>RFC-4180 escaping.</summary>
    Private Shared Function Esc(value As String) As String
        ' Nothing is treated as an empty field.
        Dim v = If(value, "")
        ' Only a comma, a quote, CR or LF forces quoting; anything else passes through unchanged.
        ' Example: He said "hi", ok becomes "He said ""hi"", ok".
        If v.IndexOf(","c) >= 0 OrElse v.IndexOf(""""c) >= 0 OrElse v.IndexOf(vbCr) >= 0 OrElse v.IndexOf(vbLf) >= 0 Then
            Return """" & v.Replace("""", """""") & """"
        End If
        Return v
    End Function
End Class
