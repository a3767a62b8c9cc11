''' <summary>Div O [D-85]: the app-side <b>SQLite to SQL Server data copy</b>
''' (<see cref="DataMigrationService"/>). SQL Server is the build target, so this tool's source
''' is SQLite. The data-copy test runs only on the SQL Server backend (the target) and is skipped
''' on any other.</summary>
Public NotInheritable Class MigrationToolTest
    Inherits TestSuiteBase

    Public Overrides ReadOnly Property Name As String
        Get
            Return "MigrationTool"
        End Get
    End Property

    ''' <summary>
    ''' The provider is the copy target; the source is a throwaway SQLite file built inside this
    ''' method.
    ''' </summary>
    Protected Overrides Sub RunChecks(provider As IDbProvider)
        ' The name comparison ignores case, and any other backend skips before a file is created.
        If Not String.Equals(provider.ProviderName, "SqlServer", StringComparison.OrdinalIgnoreCase) Then
            Skip("MigrationTool is SQLite->SQL Server; runs only on the SQL Server backend (target)")
            Return
        End If

        ' Build a populated SQLite source.
        Dim src As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "WLPMig_" & Guid.NewGuid().ToString("N") & ".db")
        Try
            Dim sqlite As New SQLiteProvider(src)
            ' The source is migrated, given an Owner user and loaded with the demo scenario, so
            ' every table has rows to copy.
            Call New MigrationRunner(sqlite).Run()
            Dim actor As Long = New SecurityService(sqlite).CreateUser("migactor", "Pass-1234", "Mig Actor", "Owner", False).UserId
            Call New SampleDataService(sqlite).Load(actor, "Setup")

            ' Copies from the SQLite source into the provider's database and returns totals plus
            ' one line per validation check.
            Dim report As DataMigrationService.MigrationReport = New DataMigrationService(sqlite, provider).Migrate()

            ' The expected count is the length of TablesInFkOrder, so adding a table to that list
            ' raises the expected count automatically.
            Check(report.TablesCopied = DataMigrationService.TablesInFkOrder.Length, "migration: every table (" & report.TablesCopied & ") was copied FK-ordered")
            Check(report.RowsCopied > 0, "migration: rows were copied (" & report.RowsCopied & ")")
            Check(report.AllValid, "migration validation: ALL counts + financial/stock/WIP/debtor SUMs match source and target")

            ' The recompute proofs are present and clean.
            Check(report.Lines.Exists(Function(l) l.Check.Contains("WIP ledger") AndAlso l.Ok), "migration: the WIP ledger balance recompute matches")
            Check(report.Lines.Exists(Function(l) l.Check.Contains("Debtors") AndAlso l.Ok), "migration: the debtor recompute matches")
            ' An exact check-name match, unlike the Contains matches above.
            Check(report.Lines.Exists(Function(l) l.Check = "rows: tblCustomers" AndAlso l.Ok), "migration: customer row counts match")

        Finally
            ' Removes the database file plus any -wal and -shm side files. Each delete error is
            ' swallowed so cleanup cannot hide the test result.
            For Each suffix As String In {"", "-wal", "-shm"}
                Try
                    If System.IO.File.Exists(src & suffix) Then System.IO.File.Delete(src & suffix)
                Catch
                End Try
            Next
        End Try
    End Sub

End Class
