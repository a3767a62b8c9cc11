Imports System
Imports System.IO
Imports System.Text

''' <summary>
''' Standalone QuestPDF native print smoke-test. Self-contained:
''' creates its own database and writes a plain-text log to
''' <c>Logs\PrintTest.log</c>. Returns the exit code: <c>0</c> on pass,
''' <c>1</c> on any failure. Never throws.
''' </summary>
Public NotInheritable Class PrintSmoke

    ''' <summary>
    ''' Private constructor, so only the shared members are ever used.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Every step, pass or fail, is appended to one log, which is written to file and console
    ''' after cleanup; the result comes back as an exit code.
    ''' </summary>
    Public Shared Function Run() As Integer
        Dim log As New StringBuilder()
        Dim passed As Boolean = True
        ' GUID-named files keep this run's database and PDF from clashing with a previous or
        ' parallel run.
        Dim dbPath As String = Path.Combine(Path.GetTempPath(), "WLPPrint_" & Guid.NewGuid().ToString("N") & ".db")
        Dim pdfPath As String = Path.Combine(Path.GetTempPath(), "WLPPrint_" & Guid.NewGuid().ToString("N") & ".pdf")
        log.AppendLine("WorkshopLedger Pro -- QuestPDF native print test")
        log.AppendLine("Account: " & Environment.UserName & "   Machine: " & Environment.MachineName)
        ' Logged so a failing run's report shows the account and elevation it ran under.
        log.AppendLine("Running as administrator: " & IsAdministrator().ToString())
        log.AppendLine("")

        Try
            ' ----- Seed the minimum workflow: db init, a user, a
            ' customer, a vehicle, a job past the front-desk gate so
            ' the printer has something to dress up. -----
            Dim provider As New SQLiteProvider(dbPath)
            ' A fresh file database, so migrations build the whole schema from empty.
            Dim mig As New MigrationRunner(provider, Nothing)
            mig.Run()

            Dim security As New SecurityService(provider)
            ' The new user's id is the acting user passed to CreateJob and ChangeStatus below.
            Dim owner As Long = security.CreateUser("printactor", "Pass-1234", "Print Actor", "Owner", False).UserId

            Dim customerId As Long = New CustomerRepository(provider).Insert(New Customer With {
                .FullName = "Print Test Customer",
                .PhoneNumber = "08030000001",
                .CustomerType = "Individual"
            })
            Dim vehicleId As Long = New VehicleRepository(provider).Insert(New Vehicle With {
                .CustomerId = customerId,
                .PlateNumber = "PRT100ZZ",
                .Make = "Toyota",
                .Model = "Hilux",
                .Colour = "White"
            })
            Dim jobs As New JobCardService(provider)
            Dim jobId As Long = jobs.CreateJob(New JobCard With {
                .CustomerId = customerId,
                .VehicleId = vehicleId,
                .CustomerComplaint = "Print pipeline smoke test",
                .Priority = "Normal",
                .JobCategory = "Diagnostics"
            }, owner, "Print Actor")
            jobs.ChangeStatus(jobId, "AwaitingInspection", owner, "Print Actor", "Moving for the printout", Nothing)

            ' Drive the render path through the real print pipeline.
            Dim docs As New JobCardPrintService(provider)
            ' Writes to pdfPath; the three checks below inspect only that file.
            docs.GeneratePdf(jobId, pdfPath)

            ' AndAlso short-circuits: once one check fails, passed is False and later Check
            ' calls are neither run nor logged.
            passed = passed AndAlso Check(log, File.Exists(pdfPath), "PDF file was created")
            ' A missing file gives length 0, so the size check fails instead of FileInfo being
            ' read.
            Dim pdfLen As Long = If(File.Exists(pdfPath), New FileInfo(pdfPath).Length, 0)
            ' Anything of 1000 bytes or less counts as a trivial output and fails.
            passed = passed AndAlso Check(log, pdfLen > 1000, "PDF is non-trivial (" & CStr(pdfLen) & " bytes)")
            passed = passed AndAlso Check(log, HasPdfHeader(pdfPath), "output begins with the %PDF marker")
        Catch ex As Exception
            ' Any exception, from seeding or rendering, fails the run and logs both the
            ' message and the full stack trace.
            passed = False
            log.AppendLine("  FAIL  unexpected error: " & ex.Message)
            log.AppendLine(ex.ToString())
        Finally
            ' Runs on pass or fail; this PDF is temporary, unlike the samples the receipt run
            ' keeps.
            TryDelete(pdfPath)
            ' SQLite can leave -wal and -shm files beside the database, so each is deleted too
            ' when present.
            For Each suffix As String In {"", "-wal", "-shm"}
                TryDelete(dbPath & suffix)
            Next
        End Try

        log.AppendLine("")
        log.AppendLine("PRINT TEST: " & If(passed, "PASS", "FAIL"))

        Dim report As String = log.ToString()
        Try
            ' Folders are created before writing the log, and any write failure is ignored so
            ' the exit code still reflects the checks.
            AppPaths.EnsureAllFolders()
            ' UTF8Encoding(False) writes the log without a byte-order mark.
            File.WriteAllText(Path.Combine(AppPaths.LogsFolder, "PrintTest.log"), report, New System.Text.UTF8Encoding(False))
        Catch
        End Try
        ' Console output is wrapped too, so a missing or closed console cannot make Run throw.
        Try : Console.WriteLine(report) : Catch : End Try
        Return If(passed, 0, 1)
    End Function

    ' Every check records pass/fail into the log for the per-step trail.
    Private Shared Function Check(log As StringBuilder, condition As Boolean, name As String) As Boolean
        ' Returns the condition unchanged so callers can chain it into passed with AndAlso.
        log.AppendLine((If(condition, "  PASS  ", "  FAIL  ")) & name)
        Return condition
    End Function

    ' '%PDF' = 25 50 44 46.
    Private Shared Function HasPdfHeader(path As String) As Boolean
        ' A missing file is a failed check, not an exception.
        If Not File.Exists(path) Then Return False
        ' Dim head(3) declares four bytes, indices 0 to 3.
        Dim head(3) As Byte
        Using fs As New FileStream(path, FileMode.Open, FileAccess.Read)
            ' Fewer than four bytes read means the file cannot hold the marker.
            If fs.Read(head, 0, 4) < 4 Then Return False
        End Using
        Return head(0) = &H25 AndAlso head(1) = &H50 AndAlso head(2) = &H44 AndAlso head(3) = &H46
    End Function

    Private Shared Function IsAdministrator() As Boolean
        ' Any failure querying the Windows identity is reported as not administrator rather
        ' than aborting the run.
        Try
            Dim id = System.Security.Principal.WindowsIdentity.GetCurrent()
            Return New System.Security.Principal.WindowsPrincipal(id).IsInRole(
                System.Security.Principal.WindowsBuiltInRole.Administrator)
        Catch
            Return False
        End Try
    End Function

    Private Shared Sub TryDelete(path As String)
        Try
            ' Delete failures, such as a file still held open, are ignored so cleanup never
            ' changes the result.
            If File.Exists(path) Then File.Delete(path)
        Catch
        End Try
    End Sub

End Class
