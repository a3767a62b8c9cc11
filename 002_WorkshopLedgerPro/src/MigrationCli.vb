Option Strict On
Option Explicit On

Imports System.IO
Imports System.Text

Imports Syrara.DataProtection
Imports QuestPDF.Fluent

''' <summary>
''' The operator entry point for the cutover: copies every table from an existing SQLite
''' store into a SQL Server database, validates it (<see cref="DataMigrationService"/>),
''' prints one legible report and writes the log + validation PDF to the existing
''' Logs/Reports folders.
''' </summary>
Public NotInheritable Class MigrationCli

    Private Sub New()
    End Sub

    ''' <summary>Runs the data migration for the given command-line arguments.
    ''' Returns a process exit code: 0 = migrated and fully validated (safe to cut over),
    ''' 1 = ran but validation failed (DO NOT cut over), 2 = usage / pre-flight error.</summary>
    Public Shared Function Run(args As String()) As Integer
        ' Both flags are required. ArgValue returns Nothing when a flag is absent or is the last
        ' argument with no value after it, which lands in the usage branch with exit code 2 before
        ' anything is opened.
        Dim fromPath As String = ArgValue(args, "--from")
        Dim toConn As String = ArgValue(args, "--to")
        If String.IsNullOrWhiteSpace(fromPath) OrElse String.IsNullOrWhiteSpace(toConn) Then
            Console.WriteLine("usage: WorkshopLedgerPro.exe --migrate --from ""<sqlite .db path>"" --to ""<sql server connection string>""")
            Return 2
        End If
        ' The existence check runs before the plaintext test and the key lookup, so a mistyped
        ' path is reported as not found.
        If Not File.Exists(fromPath) Then
            Console.WriteLine("error: source SQLite database not found: " & fromPath)
            Return 2
        End If

        ' The source may be keyed. Acquire its app key the same way the app does — a
        ' usable Local keystore entry or an explicit recovery-key argument — so the tool
        ' works both ON the original machine and ON a new one (recovery bundle).
        ' A key is never printed.
        Dim passphrase As String = Nothing
        ' A plaintext source leaves passphrase as Nothing, and SQLiteProvider receives that
        ' Nothing. Only a non-plaintext file triggers key resolution, and a failed resolution
        ' stops with exit code 2.
        If Not EncryptionUpgradeService.IsPlaintextSqlite(fromPath) Then
            passphrase = ResolveSourceKey(args, fromPath)
            If String.IsNullOrEmpty(passphrase) Then
                Console.WriteLine("error: the source database is encrypted and no usable key was found. " &
                    "Run on the original machine (local keystore), or pass --recovery-key <code> with the recovery bundle available.")
                Return 2
            End If
        End If

        Dim report As DataMigrationService.MigrationReport
        Try
            ' The target catalog is created first if it is missing, so a connection string can
            ' name a new database. Any exception from creating it, opening the source or copying
            ' lands in the catch below. That path returns 2, not 1, because no complete report
            ' exists to judge.
            EnsureTargetDatabase(toConn)
            Dim source As New SQLiteProvider(fromPath, passphrase)
            Dim target As IDbProvider = New SqlServerProvider(toConn)
            report = New DataMigrationService(source, target).Migrate()
        Catch ex As Exception
            Console.WriteLine("error: migration failed before completion -- " & ex.Message)
            Console.WriteLine("(the target may be partially written; drop/recreate it before retrying)")
            Return 2
        End Try

        ' The stamp is read once, so the log and PDF names carry the same yyyyMMdd-HHmmss suffix
        ' and pair up across the two folders. The When line reads the clock again, in round-trip
        ' format.
        Dim stamp As String = DateTime.Now.ToString("yyyyMMdd-HHmmss")
        Dim log As New StringBuilder()
        log.AppendLine("WorkshopLedger Pro - data migration (SQLite -> SQL Server)")
        log.AppendLine("From : " & fromPath)
        log.AppendLine("To   : " & Redact(toConn))
        log.AppendLine("When : " & DateTime.Now.ToString("o"))
        log.AppendLine("Copied: " & report.TablesCopied & " tables, " & report.RowsCopied & " rows")
        log.AppendLine("Result: " & If(report.AllValid, "ALL VALID - safe to cut over", "MISMATCH - DO NOT cut over"))
        log.AppendLine("")
        ' Columns are 52, 18 and 18 characters wide and their cells are cut to 50, 16 and 16, so
        ' at least two spaces always separate columns. The 96-dash rule covers those 88 characters
        ' plus room for the result word.
        log.AppendLine("Check".PadRight(52) & "Source".PadRight(18) & "Target".PadRight(18) & "Result")
        log.AppendLine(New String("-"c, 96))
        For Each l As DataMigrationService.ValidationLine In report.Lines
            log.AppendLine(Trunc(l.Check, 50).PadRight(52) & Trunc(l.Source, 16).PadRight(18) &
                Trunc(l.Target, 16).PadRight(18) & If(l.Ok, "OK", "MISMATCH"))
        Next

        Dim logPath As String = Nothing
        Dim pdfPath As String = Nothing
        ' Writing the artifacts is best effort. A failure only prints a warning and never changes
        ' the exit code, which comes from validation alone.
        Try
            AppPaths.EnsureAllFolders()
            logPath = Path.Combine(AppPaths.LogsFolder, "Migration-" & stamp & ".log")
            File.WriteAllText(logPath, log.ToString(), New UTF8Encoding(False))
            pdfPath = Path.Combine(AppPaths.ReportsFolder, "Migration-Validation-" & stamp & ".pdf")
            GenerateExtensions.GeneratePdf(New TabularReportDocument(report.ToReportData("WorkshopLedger Pro", DateTime.Now.ToString("dd MMM yyyy HH:mm"))), pdfPath)
        Catch ex As Exception
            Console.WriteLine("warning: could not write an artifact -- " & ex.Message)
        End Try

        Console.WriteLine(log.ToString())
        If pdfPath IsNot Nothing Then Console.WriteLine("Validation report: " & pdfPath)
        If logPath IsNot Nothing Then Console.WriteLine("Log             : " & logPath)
        ' Returns 0 only when every validation line passed. A completed copy with any mismatch
        ' returns 1.
        Return If(report.AllValid, 0, 1)
    End Function

    ''' <summary>If the target catalog is missing, create it — over the master catalog of
    ''' the same server/credentials.</summary>
    Private Shared Sub EnsureTargetDatabase(cs As String)
        Dim csb As New System.Data.SqlClient.SqlConnectionStringBuilder(cs)
        Dim catalog As String = csb.InitialCatalog
        ' With no catalog, or master itself, there is nothing to create. Otherwise the same server
        ' and credentials are reused with the catalog switched to master, because the target
        ' cannot be connected to before it exists.
        If String.IsNullOrWhiteSpace(catalog) OrElse String.Equals(catalog, "master", StringComparison.OrdinalIgnoreCase) Then Return
        csb.InitialCatalog = "master"
        Using conn As New System.Data.SqlClient.SqlConnection(csb.ConnectionString)
            conn.Open()
            Using cmd = conn.CreateCommand()
                ' CREATE DATABASE cannot take a parameter as its name, so the name arrives as @n,
                ' is wrapped by QUOTENAME into an identifier and is run through EXEC. The DB_ID
                ' test makes the statement do nothing when the database already exists.
                cmd.CommandText = "IF DB_ID(@n) IS NULL BEGIN DECLARE @sql nvarchar(300) = N'CREATE DATABASE ' + QUOTENAME(@n); EXEC(@sql); END"
                cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@n", catalog))
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>Resolves the key for an encrypted source: an explicit recovery bundle +
    ''' code given as <c>--recovery-key</c>, else the local keystore. Returns Nothing when
    ''' neither is usable; never logs the value.</summary>
    Private Shared Function ResolveSourceKey(args As String(), fromPath As String) As String
        ' An explicit recovery key takes precedence. When it is given but the bundle is missing or
        ' rejected, the method returns Nothing and does not fall back to the local keystore.
        Dim recoveryKey As String = ArgValue(args, "--recovery-key")
        If Not String.IsNullOrEmpty(recoveryKey) Then
            Dim bundle As Byte() = FindRecoveryBundle(fromPath)
            If bundle Is Nothing Then
                Console.WriteLine("error: --recovery-key given but no recovery bundle (recovery.wlpkey) was found beside the DB, in Config, or in Backups.")
                Return Nothing
            End If
            Try
                Return RecoveryBundle.Import(bundle, recoveryKey).DatabasePassphrase
            Catch ex As Exception
                Console.WriteLine("error: the recovery key/bundle could not be used -- " & ex.Message)
                Return Nothing
            End Try
        End If
        Try
            ' Any keystore failure is printed as a note and yields Nothing, which Run turns into
            ' the encrypted-source error.
            Return KeyStore.Acquire(AppPaths.ConfigFolder, True).DatabasePassphrase
        Catch ex As Exception
            Console.WriteLine("note: local keystore unavailable -- " & ex.Message)
            Return Nothing
        End Try
    End Function

    Private Shared Function FindRecoveryBundle(fromPath As String) As Byte()
        ' Candidates are tried in order: beside the source file, then Config, then Backups. The
        ' first file that exists and can be read wins. If the source path cannot be resolved to a
        ' directory, that candidate is simply skipped.
        Dim candidates As New List(Of String)
        Try : candidates.Add(Path.Combine(Path.GetDirectoryName(Path.GetFullPath(fromPath)), "recovery.wlpkey")) : Catch : End Try
        candidates.Add(Path.Combine(AppPaths.ConfigFolder, "recovery.wlpkey"))
        candidates.Add(Path.Combine(AppPaths.BackupsFolder, "recovery.wlpkey"))
        For Each p In candidates
            Try
                If File.Exists(p) Then Return File.ReadAllBytes(p)
            Catch : End Try
        Next
        Return Nothing   ' unreadable/unreachable counts as not found
    End Function

    Private Shared Function ArgValue(args As String(), flag As String) As String
        ' The loop stops at the second-to-last element, so args(i + 1) always exists. Matching
        ' ignores case and the first occurrence wins, e.g. --from a --FROM b yields a.
        For i = 0 To args.Length - 2
            If String.Equals(args(i), flag, StringComparison.OrdinalIgnoreCase) Then Return args(i + 1)
        Next
        Return Nothing
    End Function

    ' The password must never leak into a log or a pager.
    Private Shared Function Redact(cs As String) As String
        ' Only a non-empty password is masked. A string the builder cannot parse is returned
        ' unchanged.
        Try
            Dim b As New System.Data.SqlClient.SqlConnectionStringBuilder(cs)
            If Not String.IsNullOrEmpty(b.Password) Then b.Password = "***"
            Return b.ConnectionString
        Catch
            Return cs
        End Try
    End Function

    ''' <summary>
    ''' Returns at most n characters and ends with an ellipsis when it cuts: Trunc("abcdef", 4)
    ''' gives "abc…". Nothing becomes an empty string.
    ''' </summary>
    Private Shared Function Trunc(s As String, n As Integer) As String
        If s Is Nothing Then Return ""
        Return If(s.Length <= n, s, s.Substring(0, n - 1) & "…")
    End Function
End Class
