Imports System.IO
Imports System.Text

''' <summary>
''' Runs every regression suite against a throwaway database, per backend, and writes a
''' single report, <c>Regression.log</c>, to the logs folder.
'''
''' Every suite gets its own isolated database through <see cref="TestDb"/> and never
''' opens the live one. The return value is non-zero on a RED result.
''' </summary>
Public NotInheritable Class RegressionRunner

    ''' <summary>
    ''' The private constructor leaves RunAll as the only entry point.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The array order is the run order within each backend, and every call builds new instances,
    ''' so no suite object is shared between backends.
    ''' </summary>
    Private Shared Function Suites() As TestSuiteBase()
        Return {
            New ProviderSmokeTest(),
            New ProviderParitySuite(),
            New EncryptionTest(),
            New VerifyToolReadOnlyTest(),
            New DateBasisTest(),
            New MessagingSchemaTest(),
            New MigrationTest(),
            New SecurityTest(),
            New PermissionTest(),
            New LicensingTest(),
            New AuditTest(),
            New BackupTest(),
            New SetupTest(),
            New WorkshopCoreTest(),
            New JobWorkflowTest(),
            New JobCostingTest(),
            New BillingTest(),
            New EstimateTest(),
            New MessagingTest(),
            New NumberSequenceConcurrencyTest(),
            New InventoryTest(),
            New StockRaceTest(),
            New WorkstationTest(),
            New ReportTest(),
            New CsvExportTest(),
            New TrialTest(),
            New ActivationTest(),
            New SampleDataTest(),
            New MigrationToolTest(),
            New UatSeederTest(),
            New WipCloseRoundingTest(),
            New ShellNavigationTest(),
            New UsersAdminTest(),
            New LogoutTest(),
            New WorkflowUiTest_Estimates(),
            New WorkflowUiTest_Inventory(),
            New WorkflowUiTest_Billing(),
            New WorkflowUiTest_Expenses(),
            New WorkflowUiTest_Jobs(),
            New WorkflowUiTest_Customers(),
            New WorkflowUiTest_Licensing(),
            New OutputPathCollisionTest(),
            New WorkflowUiTest_Documentation(),
            New ChargeSealTest(),
            New CashCategoryTest(),
            New JobCategoryTest(),
            New WindowStateTest(),
            New WorkflowUiTest_Security(),
            New WorkflowUiTest_Backup(),
            New WorkflowUiTest_Wizard(),
            New WorkflowUiTest_Nav(),
            New MigrationBackfillTest(),
            New LayoutSanityTest(),
            New EntryGridSanityTest(),
            New LoginCaseTest(),
            New SearchTest(),
            New PhotoTest(),
            New UiDateFormatTest(),
            New UncoveredJobsTest(),
            New ScreenshotRegistryTest()}
    End Function

    ''' <summary>Runs every suite on every backend this machine can exercise. Returns 0
    ''' when everything passed, 1 otherwise.</summary>
    Public Shared Function RunAll() As Integer
        ' The whole report is buffered here and written only after every suite on every backend
        ' has finished.
        Dim log As New StringBuilder
        Dim emit As Action(Of String) = Sub(s) log.AppendLine(s)
        Dim allPassed As Boolean = True

        For Each backend As TestDb.Backend In TestDb.Backends()
            emit("========== Provider: " & backend.Name & " ==========")

            For Each suite As TestSuiteBase In Suites()
                ' The token and provider are reset on every iteration, so the Finally below cleans
                ' up only what this suite's CreateFresh created.
                Dim token As String = Nothing
                Dim provider As IDbProvider = Nothing
                Dim passed As Boolean

                Try
                    ' If CreateFresh throws, no suite header is emitted; for SQL Server the token
                    ' is still Nothing, so nothing is dropped, while a SQLite path is already set
                    ' and its cleanup still runs.
                    provider = TestDb.CreateFresh(backend, token)
                    emit("--- " & suite.Name & " ---")
                    ' Run catches exceptions from the suite's own checks, so this Catch mostly
                    ' sees failures to create or open the test database.
                    passed = suite.Run(provider, emit)
                Catch ex As Exception
                    emit("  FAIL  " & suite.Name & " could not run: " & ex.Message)
                    passed = False
                Finally
                    ' Cleanup runs whether the suite passed, failed or could not start, and it
                    ' handles its own errors, so this Finally does not throw from there.
                    If token IsNot Nothing Then TestDb.Cleanup(backend, token)
                End Try

                emit("RESULT: " & suite.Name & " = " & If(passed, "PASS", "FAIL"))
                emit("")
                ' One failing suite on any backend turns the overall result RED, but the remaining
                ' suites still run and are reported.
                allPassed = allPassed AndAlso passed
            Next
        Next

        emit("OVERALL: " & If(allPassed, "GREEN", "RED"))

        ' The report goes to the log file and to the console.
        Dim report As String = log.ToString()

        Try
            AppPaths.EnsureAllFolders()
            ' UTF8Encoding(False) writes no byte-order mark, and WriteAllText replaces the report
            ' from any earlier run.
            File.WriteAllText(Path.Combine(AppPaths.LogsFolder, "Regression.log"),
                              report, New UTF8Encoding(False))
        Catch
            ' The return code is what matters; the file is only the record.
        End Try

        Try
            Console.WriteLine(report)
        Catch
            ' A redirected or absent host console must not error the run.
        End Try

        ' This value is the process exit code, so a script can tell a GREEN run (0) from a RED one
        ' (1) without reading the log.
        Return If(allPassed, 0, 1)
    End Function
End Class
