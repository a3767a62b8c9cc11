Imports System.Data

''' <summary>
''' One-way SQLite → SQL Server data migration (Gate 9.3).
''' Copies all rows, table by table (parents before children), preserving
''' every primary key via IDENTITY_INSERT, each table inside a transaction.
''' Later tables reference earlier ones, so the listed FK order is the
''' correct insert order.
''' </summary>
Public Class DataMigrationService

    ''' <summary>
    ''' Source provider. This class only reads from it through queries and never writes to it.
    ''' </summary>
    Private ReadOnly _source As IDbProvider
    ''' <summary>
    ''' Target provider. It receives the schema run, the clear, every insert and the identity
    ''' reseed, and validation queries it with the same SQL used on the source.
    ''' </summary>
    Private ReadOnly _target As IDbProvider

    ''' <summary>
    ''' Only stores both providers. Nothing touches either database until Migrate runs.
    ''' </summary>
    Public Sub New(source As IDbProvider, target As IDbProvider)
        _source = source
        _target = target
    End Sub

    ' ------------------------------------------------------------------ copy

    ''' <summary>
    ''' Every tbl* table in FK-dependency order (parents first), so rows land
    ''' parent-first and every foreign key resolves on insert. Keep this in
    ''' lock-step with any new table's position in the schema.
    ''' </summary>
    Public Shared ReadOnly TablesInFkOrder As String() = { ' Reference / codebooks
        "tblSettings", "tblNumberSequences", "tblRoles", "tblMenuPermissions",
        "tblMessageTemplates", "tblWorkshopProfile", "tblServiceCatalogue", ' Core entities (parents)
        "tblUsers", "tblAuditLog", "tblCustomers", "tblSuppliers",
        "tblInventoryItems", "tblTechnicians", "tblVehicles", ' Operations
        "tblJobCards", "tblReworkRecords", "tblServiceReminders",
        "tblJobStatusHistory", "tblJobPhotos", "tblJobNotes",
        "tblEstimates", "tblEstimateLines",
        "tblStockReceipts", "tblStockReceiptLines", "tblStockIssues",
        "tblStockIssueLines", "tblStockAdjustments", "tblPartReturns",
        "tblInvoices", "tblInvoiceLines", "tblPayments", "tblExpenses",
        "tblMessageLog", ' Licensing singletons (FK-free)
        "tblAppLicence", "tblRegisteredWorkstations", "tblLicenceEvents", ' Gate 10.2 job WIP ledger (child of tblJobCards)
        "tblJobCostLedger"
    }

    ''' <summary>
    ''' The steps run in a fixed order: username preflight, target schema update, clear,
    ''' table-by-table copy, then reconciliation. An exception in any step propagates out before
    ''' Validate runs, so no report comes back. Validate itself never throws on a mismatch, so the
    ''' caller has to read the report's AllValid before cutting over.
    ''' </summary>
    Public Function Migrate() As MigrationReport
        ' Abort before we touch the target schema: a source-side username
        ' collision would otherwise only surface (as an opaque SqlException)
        ' at the target's unique index. Fail fast with a clear reason instead.
        PreflightUsernameCollisions()
        ' Ensure the target schema is current before copying.
        Dim runner As New MigrationRunner(_target, Nothing) : runner.Run()

        ' The clear follows the schema run so the tables exist. It must come before the copy
        ' because the inserts carry the source's own keys, which would clash with any rows already
        ' in the target.
        ClearTarget()

        ' TablesCopied counts empty tables too. CopyTable returns 0 for them, but the increment
        ' still runs, so it always ends equal to the list length.
        Dim report As New MigrationReport()
        ' The list order matters here. A child table copied before its parent would fail its
        ' foreign key on insert.
        For Each tbl In TablesInFkOrder
            report.RowsCopied += CopyTable(tbl)
            report.TablesCopied += 1
        Next

        ' Gate 9.3 part B — reconcile + integrity validation.
        Validate(report)
        ' Validation only appends lines to the report. A mismatch is reported, not raised.
        Return report
    End Function

    ''' <summary>
    ''' Gate 10.4 — front-load the case-insensitive-username hazard. If the
    ''' source already contains two usernames that differ only by case
    ''' (e.g. "john" and "John"), the target SQL Server unique index would
    ''' reject one. Check here and throw clearly BEFORE touching the target schema.
    ''' </summary>
    Private Sub PreflightUsernameCollisions()
        ' Keys compare ignoring case, but each stored value keeps the first spelling seen, so the
        ' error can quote both forms. Example: after "john", the row "John" finds key "john" and
        ' reports prior "john" and raw "John".
        Dim seen As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each r As DataRow In _source.ExecuteQuery("SELECT Username FROM tblUsers").Rows
            ' Null usernames are skipped, so any number of them pass the check.
            If Convert.IsDBNull(r(0)) Then Continue For
            Dim raw As String = Convert.ToString(r(0))
            Dim prior As String = Nothing
            If seen.TryGetValue(raw, prior) Then
                Throw New InvalidOperationException(
                    "Migration aborted: source has case-insensitively colliding usernames '" &
                    prior & "' and '" & raw & "'. SQL Server's case-insensitive unique index " &
                    "would reject one at cut-over. Resolve before migrating.")
            End If
            ' This is reached only when no case-insensitive match was found, so it always adds a
            ' new key.
            seen(raw) = raw
        Next
    End Sub

    ''' <summary>Empties the target children-first (reverse FK order),
    ''' tolerating tables that fail to clear.</summary>
    Private Sub ClearTarget()
        ' Walks the list backwards so child rows are deleted before the parent rows they
        ' reference.
        For i = TablesInFkOrder.Length - 1 To 0 Step -1
            ' A failed DELETE is swallowed and the loop moves on to the next table.
            Try : _target.ExecuteNonQuery("DELETE FROM " & TablesInFkOrder(i)) : Catch : End Try
        Next
    End Sub

    ''' <summary>Reads the whole source table then re-inserts inside one
    ''' transaction with IDENTITY_INSERT on, preserving every primary key.
    ''' Returns the row count. Streaming is unnecessary at workshop scale.</summary>
    Private Function CopyTable(tableName As String) As Long
        ' Loads the whole table into memory. An empty table returns 0 before any transaction or
        ' reseed is attempted for it.
        Dim src As DataTable = _source.ExecuteQuery("SELECT * FROM " & tableName)
        If src.Rows.Count = 0 Then Return 0

        ' Column names come from the source result, so the target needs columns with the same
        ' names. Parameter positions follow colList's order. Example: columns A, B, C give "INSERT
        ' INTO t (A, B, C) VALUES (@p0, @p1, @p2)".
        Dim cols As New List(Of String)
        For Each c As DataColumn In src.Columns : cols.Add(c.ColumnName) : Next
        Dim colList = String.Join(", ", cols)
        Dim paramList As New List(Of String)
        For i = 0 To cols.Count - 1 : paramList.Add("@p" & i) : Next
        Dim insertSql = "INSERT INTO " & tableName & " (" & colList & ") VALUES (" & String.Join(", ", paramList) & ")"

        ' All of this table's inserts share one connection and transaction supplied by the target
        ' provider.
        _target.RunInTransaction(Sub(conn, tx)
                                     ' Without IDENTITY_INSERT ON, SQL Server rejects explicit
                                     ' values for an identity column. Switching it on keeps every
                                     ' source key, so foreign keys in later tables still point at
                                     ' the right parents.
                                     Exec(conn, tx, "SET IDENTITY_INSERT " & tableName & " ON")
                                     For Each row As DataRow In src.Rows
                                         ' A new command is built per row with the same SQL; only
                                         ' the parameter values change.
                                         Using cmd As IDbCommand = _target.CreateCommand(conn, insertSql)
                                             ' The command must be enlisted in the open
                                             ' transaction to run on that connection.
                                             cmd.Transaction = tx
                                             For i = 0 To cols.Count - 1
                                                 ' The value is read by index i, which matches both
                                                 ' @p i and the column order in colList.
                                                 Dim v = row(i)
                                                 ' Both Nothing and DBNull become DBNull.Value, so
                                                 ' the target stores SQL NULL.
                                                 _target.AddParam(cmd, "@p" & i,
                                                    If(v Is Nothing OrElse Convert.IsDBNull(v), DBNull.Value, v))
                                             Next
                                             cmd.ExecuteNonQuery()
                                         End Using
                                     Next
                                     ' Switched off inside the same transaction because SQL Server
                                     ' allows IDENTITY_INSERT on for only one table per session at
                                     ' a time, and the next table needs it.
                                     Exec(conn, tx, "SET IDENTITY_INSERT " & tableName & " OFF")
                                 End Sub)

        ' Re-seed the IDENTITY counter from the largest migrated key so the
        ' next workshop INSERT cannot collide.
        Try
            ' RESEED with no explicit value resets the identity counter from the current maximum
            ' key. It runs after the copy transaction, on its own command.
            _target.ExecuteNonQuery($"DBCC CHECKIDENT ('{tableName}', RESEED)")
        Catch
            ' Tables without an IDENTITY column are tolerated.
        End Try

        ' This is the number of rows read from the source, not rows confirmed in the target. The
        ' target side is checked later by CompareCount.
        Return src.Rows.Count
    End Function

    ' ------------------------------------------- tiny transactional helper

    Private Sub Exec(conn As IDbConnection, tx As IDbTransaction, sql As String)
        ' Enlisting in the given transaction keeps the SET statements in the same session as the
        ' inserts they govern.
        Using cmd = _target.CreateCommand(conn, sql) : cmd.Transaction = tx : cmd.ExecuteNonQuery() : End Using
    End Sub

    ' ------------------------------------------------- reconcile + validate

    ''' <summary>
    ''' Per-table row counts plus the key money totals, computed with the same
    ''' SQL on both ends (both providers implement <see cref="IDbProvider"/>).
    ''' </summary>
    Private Sub Validate(report As MigrationReport)
        ' One count line per table, in the same order as the copy loop.
        For Each tbl In TablesInFkOrder
            CompareCount(report, tbl)
        Next

        ' The financial truths — the totals an inspector checks first.
        CompareMoney(report, "Invoices total (TotalAmount)",
            "SELECT TotalAmount FROM tblInvoices", False)
        ' Voided payments are excluded on both sides, so the totals compare only payments still in
        ' force.
        CompareMoney(report, "Payments total (Amount, non-void)",
            "SELECT Amount FROM tblPayments WHERE IsVoided = 0", False)
        ' This sums quantities, not money. It goes through SumMoney anyway, whose Decimal
        ' conversion handles any numeric column.
        CompareMoney(report, "Stock on hand (QuantityOnHand)",
            "SELECT QuantityOnHand FROM tblInventoryItems", False)
        CompareMoney(report, "WIP ledger balance (Amount)",
            "SELECT Amount FROM tblJobCostLedger", False)
        ' With subtract set, each row contributes column 0 minus column 1. Example: an invoice of
        ' 55000 with 30000 paid adds 25000.
        CompareMoney(report, "Debtors (TotalAmount - AmountPaid)",
            "SELECT TotalAmount, AmountPaid FROM tblInvoices WHERE InvoiceStatus IN ('Unpaid', 'PartPaid')",
            True)
    End Sub

    ''' <summary>COUNT(*) of each source table against its target twin —
    ''' a line per table so the printed report exactly mirrors the copy loop.</summary>
    Private Sub CompareCount(report As MigrationReport, tableName As String)
        ' Counts are converted to Decimal so they share AddLine's formatting and comparison with
        ' the money totals.
        Dim s As Decimal = CountScalar(_source, "SELECT COUNT(*) FROM " & tableName)
        Dim t As Decimal = CountScalar(_target, "SELECT COUNT(*) FROM " & tableName)
        AddLine(report, "rows: " & tableName, s, t)
    End Sub

    Private Sub CompareMoney(report As MigrationReport, label As String, rowSql As String,
                             subtract As Boolean)
        ' The same SQL runs against both providers, so any difference comes from the data rather
        ' than the query.
        AddLine(report, label, SumMoney(_source, rowSql, subtract), SumMoney(_target, rowSql, subtract))
    End Sub

    Private Sub AddLine(report As MigrationReport, label As String, s As Decimal, t As Decimal)
        ' Both sides are rounded to four decimals before comparing, which matches the "0.####"
        ' display. Example: 100.00004 and 100 both show and compare as 100.
        report.Lines.Add(New ValidationLine With {
            .Check = label,
            .Source = s.ToString("0.####"),
            .Target = t.ToString("0.####"),
            .Ok = (Math.Round(s, 4) = Math.Round(t, 4))})
    End Sub

    ''' <summary>Sums a single money column (or a pair, subtracted) from a
    ''' provider-agnostic SELECT, converting per row before totalling.
    ''' Returns 0 if the query fails.</summary>
    Private Shared Function SumMoney(provider As IDbProvider, rowSql As String,
                                     subtract As Boolean) As Decimal
        ' Totals are summed per row in .NET Decimal rather than with SQL SUM, so both engines are
        ' added up the same way.
        Try
            Dim total As Decimal = 0
            For Each r As DataRow In provider.ExecuteQuery(rowSql).Rows
                ' A null first column counts as zero.
                Dim a As Decimal = If(Convert.IsDBNull(r(0)), 0D, Convert.ToDecimal(r(0)))
                ' When subtracting, a null second column is treated as nothing paid, so the row
                ' keeps its full first value.
                If subtract AndAlso Not Convert.IsDBNull(r(1)) Then a -= Convert.ToDecimal(r(1))
                total += a
            Next
            Return total
        Catch
            ' Any failure, such as a missing table or column, gives 0 instead of stopping the
            ' validation.
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Follows the same failure rule as SumMoney: an error, Nothing or DBNull all give 0.
    ''' </summary>
    Private Shared Function CountScalar(provider As IDbProvider, sql As String) As Decimal
        Try
            Dim v As Object = provider.ExecuteScalar(sql)
            If v Is Nothing OrElse Convert.IsDBNull(v) Then Return 0
            Return Convert.ToDecimal(v)
        Catch
            Return 0
        End Try
    End Function

    ' ---------------------------------------------------------------- report

    Public Class ValidationLine
        Public Property Check As String
        Public Property Source As String
        Public Property Target As String
        Public Property Ok As Boolean
    End Class

    ''' <summary>
    ''' Migrate fills this in two stages: the copy counters during the copy loop, and Lines during
    ''' Validate.
    ''' </summary>
    Public Class MigrationReport
        Public Property Lines As New List(Of ValidationLine)
        Public Property TablesCopied As Integer
        Public Property RowsCopied As Long
        ''' <summary>Every reconciliation line passed — safe to cut over.</summary>
        Public ReadOnly Property AllValid As Boolean
            Get
                ' TrueForAll returns True for an empty list, so a report with no lines counts as
                ' valid.
                Return Lines.TrueForAll(Function(l) l.Ok)
            End Get
        End Property

        ''' <summary>
        ''' Builds four columns with one row per check. The subtitle and totals row both repeat the
        ''' overall verdict taken from AllValid.
        ''' </summary>
        Public Function ToReportData(workshopName As String, generatedAt As String) As ReportData
            Dim rd As New ReportData With {
                .Title = "Data Migration — Validation Report",
                .Subtitle = "SQLite → SQL Server  ·  " & TablesCopied & " tables, " &
                            RowsCopied & " rows copied  ·  " &
                            If(AllValid, "ALL CHECKS PASSED", "MISMATCH — DO NOT CUT OVER"),
                .WorkshopName = workshopName,
                .GeneratedAt = generatedAt
            }
            rd.AddColumn("Check", False)
            rd.AddColumn("Source", True)
            rd.AddColumn("Target", True)
            rd.AddColumn("Result", True)
            For Each l In Lines
                rd.AddRow({l.Check, l.Source, l.Target, If(l.Ok, "OK", "MISMATCH")})
            Next
            rd.TotalsLabel = If(AllValid, "ALL VALID", "VALIDATION FAILED")
            ' One cell per column. Only the last cell carries the overall result.
            rd.Totals = {"", "", "", If(AllValid, "OK", "MISMATCH")}
            Return rd
        End Function
    End Class
End Class
