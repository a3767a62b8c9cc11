Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.IO

''' <summary>
''' Creates disposable, isolated databases for the regression suite, so the same suite
''' can run once per backend.
'''
''' SQLite is always tested: it needs no server, creates its file fresh in the temp
''' folder, and disposes by deleting it. SQL Server is tested only when the
''' <c>WLP_TEST_SQLSERVER_CS</c> environment variable points at a server: a throwaway
''' database is created per run and dropped afterwards.
''' </summary>
Public NotInheritable Class TestDb

    ''' <summary>
    ''' The private constructor means the class is only ever used through its shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' IsSqlServer chooses the branch in both CreateFresh and Cleanup, so the same Backend instance
    ''' must be passed to both; Name is only printed in the report heading.
    ''' </summary>
    Public Class Backend
        Public Property Name As String
        Public Property IsSqlServer As Boolean
    End Class

    ''' <summary>The backends this machine can actually exercise.</summary>
    Public Shared Function Backends() As List(Of Backend)
        ' SQLite is always first in the list, so in the report every SQLite result comes before
        ' any SQL Server result.
        Dim list As New List(Of Backend) From {
            New Backend With {.Name = "SQLite", .IsSqlServer = False}
        }

        Dim cs As String = Environment.GetEnvironmentVariable("WLP_TEST_SQLSERVER_CS")
        ' An empty value counts the same as an unset one, so no SQL Server backend is added.
        If Not String.IsNullOrEmpty(cs) Then
            list.Add(New Backend With {.Name = "SqlServer", .IsSqlServer = True})
        End If
        Return list
    End Function

    ''' <summary>A brand-new, empty database for one suite. Never touches the live data.</summary>
    Public Shared Function CreateFresh(ByVal backend As Backend, ByRef token As String) As IDbProvider
        ' The ByRef token is assigned only after the database name or file path is fixed, so a
        ' caller that starts with Nothing and cleans up in a Finally drops nothing when CREATE
        ' DATABASE itself fails.
        If backend.IsSqlServer Then
            Dim baseCs As String = Environment.GetEnvironmentVariable("WLP_TEST_SQLSERVER_CS")
            ' The "N" format gives 32 hex digits without hyphens, so every call gets a new name
            ' that also fits inside the square brackets below.
            Dim dbName As String = "WLPTest_" & Guid.NewGuid().ToString("N")

            ' The new database does not exist yet, so the connection goes to master; the builder
            ' keeps the server and credentials from the variable and only swaps the catalog.
            Dim masterCs As New SqlConnectionStringBuilder(baseCs) With {.InitialCatalog = "master"}
            Using conn As New SqlConnection(masterCs.ConnectionString)
                conn.Open()
                Using cmd As New SqlCommand("CREATE DATABASE [" & dbName & "]", conn)
                    cmd.ExecuteNonQuery()
                End Using
            End Using

            token = dbName
            Dim testCs As New SqlConnectionStringBuilder(baseCs) With {.InitialCatalog = dbName}
            Return New SqlServerProvider(testCs.ConnectionString)
        Else
            Dim dbPath As String = Path.Combine(Path.GetTempPath(), "WLPTest_" & Guid.NewGuid().ToString("N") & ".db")
            ' The token is set before the provider is constructed, so Cleanup still runs on this
            ' path if the constructor throws, and missing files are skipped there.
            token = dbPath
            Return New SQLiteProvider(dbPath)
        End If
    End Function

    ''' <summary>Drops whatever <see cref="CreateFresh"/> created.</summary>
    Public Shared Sub Cleanup(ByVal backend As Backend, ByVal token As String)
        Try
            If backend.IsSqlServer Then
                Dim baseCs As String = Environment.GetEnvironmentVariable("WLP_TEST_SQLSERVER_CS")
                Dim masterCs As New SqlConnectionStringBuilder(baseCs) With {.InitialCatalog = "master"}
                Using conn As New SqlConnection(masterCs.ConnectionString)
                    conn.Open()
                    ' SINGLE_USER WITH ROLLBACK IMMEDIATE disconnects any sessions still open on
                    ' the test database and rolls back their work, because DROP DATABASE fails
                    ' while the database is in use.
                    Using cmd As New SqlCommand("ALTER DATABASE [" & token & "] SET SINGLE_USER WITH ROLLBACK IMMEDIATE; DROP DATABASE [" & token & "]", conn)
                        cmd.ExecuteNonQuery()
                    End Using
                End Using
                ' The SQL Server token is a database name, not a file path, so the file deletion
                ' below must not run for it.
                Return
            End If

            Dim path As String = token
            ' SQLite in WAL mode can leave -wal/-shm sidecar files next to the database.
            For Each candidate As String In {path, path & "-wal", path & "-shm"}
                If File.Exists(candidate) Then File.Delete(candidate)
            Next
        Catch
            ' A test database that would not delete is not a test failure.
        End Try
    End Sub

    ''' <summary>One raw-count helper so individual suites do not each re-learn the
    ''' per-engine catalog query.</summary>
    Public Shared Function CountTables(ByVal provider As IDbProvider) As Integer
        ' Any provider not named exactly "SQLite" gets the sys.tables query, and the tbl prefix
        ' keeps SQLite's own sqlite_sequence table, created by AUTOINCREMENT, out of the count.
        Dim sql As String = If(provider.ProviderName = "SQLite",
            "SELECT COUNT(*) FROM sqlite_master WHERE type = 'table' AND name LIKE 'tbl%'",
            "SELECT COUNT(*) FROM sys.tables WHERE name LIKE 'tbl%'")
        ' Convert.ToInt32 accepts both scalar types, since SQLite returns COUNT(*) as a 64-bit
        ' integer and SQL Server returns it as int.
        Return Convert.ToInt32(provider.ExecuteScalar(sql))
    End Function
End Class
