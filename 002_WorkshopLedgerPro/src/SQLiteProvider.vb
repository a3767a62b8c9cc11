Imports System.IO
Imports System.Threading
Imports Microsoft.Data.Sqlite

''' <summary>
''' Opens the SQLite file, keyed when a passphrase is given and with foreign keys enforced. Opens
''' are retried while the file is busy, and the base class's parameter and identity hooks map onto
''' Microsoft.Data.Sqlite.
''' </summary>
Public Class SQLiteProvider
    Inherits DbProviderBase

    ' Pin the shared cipher profile once, before any connection is opened.
    Shared Sub New()
        Syrara.DataProtection.CipherProfile.EnsureProviderAndPin()
    End Sub

    ' True once the cipher default-profile pin has run. Delegates to the
    ' shared CipherProfile.
    Public Shared ReadOnly Property CipherDefaultsPinned As Boolean
        Get
            Return Syrara.DataProtection.CipherProfile.DefaultsPinned
        End Get
    End Property

    Private ReadOnly _connectionString As String
    Private ReadOnly _hasKey As Boolean
    Private ReadOnly _isReadOnly As Boolean
    ''' <summary>
    ''' Shared across all instances, so the version check runs on the first successful open in the
    ''' process and is skipped afterwards.
    ''' </summary>
    Private Shared _versionVerified As Boolean

    Public Sub New(databasePath As String, passphrase As String)
        Me.New(databasePath, passphrase, False)
    End Sub

    ' openReadOnly opens the database in SQLite read-only mode. Deliberately
    ' does NOT enable WAL on open, so a read-only open is not a write.
    Public Sub New(databasePath As String, passphrase As String, openReadOnly As Boolean)
        ' Runs before anything else, so a provider is never constructed for a network path.
        GuardNotNetworkPath(databasePath)
        Dim builder As New SqliteConnectionStringBuilder()
        builder.DataSource = databasePath
        ' Foreign keys are enforced on every connection opened from this string.
        builder.ForeignKeys = True
        If openReadOnly Then
            builder.Mode = SqliteOpenMode.ReadOnly
        End If
        _isReadOnly = openReadOnly
        ' With no passphrase the file opens unkeyed and _hasKey stays False, so the not-a-database
        ' mapping in OpenConnection applies only to keyed opens.
        If Not String.IsNullOrEmpty(passphrase) Then
            builder.Password = passphrase
            _hasKey = True
        End If
        _connectionString = builder.ConnectionString
    End Sub

    Public Sub New(databasePath As String)
        Me.New(databasePath, Nothing, False)
    End Sub

    Public ReadOnly Property IsReadOnly As Boolean
        Get
            Return _isReadOnly
        End Get
    End Property

    Public Overrides Function OpenConnection() As IDbConnection
        ' The engine reports "busy"/"locked" when another writer holds the
        ' file briefly. Retry up to six times with a growing delay.
        Dim lastEx As Exception = Nothing

        ' Six attempts. The delay after each busy failure grows from 100 to 200 and on up to 600
        ' ms, about 2.1 seconds in total before the final error.
        For attempt = 0 To 5
            Try
                Dim conn As New SqliteConnection(_connectionString)
                conn.Open()
                ' A too-old engine throws InvalidOperationException, which the SqliteException
                ' filters below don't catch, so it surfaces at once without retries.
                Try
                    If Not _versionVerified Then VerifySqliteVersion(conn)
                Catch
                    conn.Dispose()
                    Throw
                End Try
                ' Write-ahead logging + busy timeout, both best-effort.
                Try
                    If Not _isReadOnly Then ApplyPragma(conn, "PRAGMA journal_mode=WAL;")
                    ' busy_timeout makes later statements on this connection wait up to 5000 ms
                    ' for a lock instead of failing at once; a failure here still returns the open
                    ' connection.
                    ApplyPragma(conn, "PRAGMA busy_timeout=5000;")
                Catch ex As Exception
                End Try
                Return conn
            Catch ex As SqliteException When ex.SqliteErrorCode = 5 OrElse ex.SqliteErrorCode = 6
                ' 5 = SQLITE_BUSY, 6 = SQLITE_LOCKED.
                lastEx = ex
                System.Threading.Thread.Sleep(100 * (attempt + 1))
            Catch ex As SqliteException When _hasKey AndAlso Syrara.DataProtection.CipherProfile.IsNotADatabase(ex)
                ' The file is not a readable database under our pinned cipher
                ' profile and key. Surface a recoverable message rather than a
                ' raw engine error.
                Throw New InvalidOperationException("This database can't be opened with the key on this machine. If you have moved to a new PC or the key store was lost, restore using your printed Recovery Key.", ex)
            End Try
        Next
        ' Reached only after all six attempts failed with busy or locked; lastEx carries the last
        ' engine error.
        Throw New InvalidOperationException("The SQLite database is busy or locked after several retries.", lastEx)
    End Function

    ' Open the database keyed. Delegates to the shared
    ' Syrara.DataProtection.CipherProfile.
    Public Shared Function OpenKeyed(databasePath As String, passphrase As String) As SqliteConnection
        Return Syrara.DataProtection.CipherProfile.OpenKeyed(databasePath, passphrase)
    End Function

    ' Fail fast if the engine is too old.
    Private Shared Sub VerifySqliteVersion(conn As SqliteConnection)
        Dim version As String
        Using cmd = conn.CreateCommand()
            cmd.CommandText = "SELECT sqlite_version()"
            version = Convert.ToString(cmd.ExecuteScalar())
        End Using
        ' 3.35 is the first SQLite release with RETURNING, which LastInsertIdSql relies on.
        If CompareVersion(version, 3, 35, 0) < 0 Then
            Throw New InvalidOperationException(
                "WorkshopLedger Pro needs SQLite 3.35 or newer (the SQLCipher bundle provides it); this build reports " & version & ". The bundled database engine is too old to run this version.")
        End If
        _versionVerified = True
    End Sub

    ' Numeric compare of a dotted version string against a minimum.
    Private Shared Function CompareVersion(version As String, major As Integer, minor As Integer, patch As Integer) As Integer
        ' Missing or non-numeric parts count as 0, and Nothing compares as 0.0.0. Example:
        ' "3.34.1" gives 3, 34, 1; the majors match and 34 < 35, so the result is -1 and the check
        ' throws. "3.46" gives 3, 46, 0 and passes.
        Dim parts = If(version, "0").Split("."c)
        Dim vals = New Integer(2) {}
        For i = 0 To 2
            If i < parts.Length Then Integer.TryParse(parts(i), vals(i))
        Next
        If vals(0) <> major Then Return vals(0).CompareTo(major)
        If vals(1) <> minor Then Return vals(1).CompareTo(minor)
        Return vals(2).CompareTo(patch)
    End Function

    Private Shared Sub ApplyPragma(conn As SqliteConnection, sql As String)
        Using cmd = conn.CreateCommand()
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Overrides Function CreateCommand(conn As IDbConnection, sql As String) As IDbCommand
        Return New SqliteCommand(sql, CType(conn, SqliteConnection))
    End Function

    Public Overrides Sub AddParam(cmd As IDbCommand, name As String, value As Object)
        Dim p As New SqliteParameter() With {.ParameterName = name}
        ' Decimal values are bound as REAL doubles; every other value keeps its runtime type, and
        ' Nothing becomes NULL.
        If TypeOf value Is Decimal Then
            p.SqliteType = SqliteType.Real
            p.Value = CType(CType(value, Decimal), Double)
        Else
            p.Value = If(value Is Nothing, CType(DBNull.Value, Object), value)
            ' SqliteParameter auto-detects type from a non-null runtime value.
        End If
        cmd.Parameters.Add(p)
    End Sub

    Public Overrides Sub AddBinaryParam(cmd As IDbCommand, name As String, bytesOrNull As Byte())
        Dim p As New SqliteParameter() With {.ParameterName = name}
        ' The explicit Blob type keeps the parameter typed even when its value is NULL.
        p.SqliteType = SqliteType.Blob
        p.Value = If(bytesOrNull Is Nothing, CType(DBNull.Value, Object), bytesOrNull)
        cmd.Parameters.Add(p)
    End Sub

    Public Overrides ReadOnly Property ProviderName As String
        Get
            Return "SQLite"
        End Get
    End Property

    ' SQLite returns the new row id through a RETURNING clause.
    Public Overrides ReadOnly Property LastInsertIdSql As String
        Get
            ' Appended straight after the caller's INSERT, hence the leading space; the statement
            ' then yields the new rowid as its scalar result.
            Return " RETURNING rowid"
        End Get
    End Property

    Public Overrides Function TableExists(name As String) As Boolean
        ' Matches tables only, not views or indexes, by the exact name bound as @a.
        Return Convert.ToInt64(ExecuteScalar(
        "SELECT COUNT(*) FROM sqlite_master WHERE type = 'table' AND name = @a",
        name)) > 0
    End Function

    Public Shared Sub ClearConnectionPools()
        ' Clears every pooled SqliteConnection in the process, not only this provider's.
        SqliteConnection.ClearAllPools()
    End Sub

    ' Shared SQLite corrupts under multiple writers over a network share.
    ' Refuse to run from a \\server\ path OR any mounted network drive.
    Private Shared Sub GuardNotNetworkPath(databasePath As String)
        ' Relative paths resolve against the current directory before the check; a path starting
        ' with \\ as given or once resolved counts as network. The path as given is tested too:
        ' where \ is no separator (Mono), GetFullPath puts \\server\share under the current folder.
        Dim full = Path.GetFullPath(databasePath)
        Dim unc = databasePath.StartsWith("\\", StringComparison.Ordinal) OrElse full.StartsWith("\\", StringComparison.Ordinal)
        If Not unc Then
            Try
                Dim root = Path.GetPathRoot(full)
                ' Only drive-letter roots such as "Z:\" are checked; if the drive lookup throws,
                ' the path is treated as local.
                If root IsNot Nothing AndAlso root.Length >= 2 AndAlso root(1) = ":"c Then
                    unc = New DriveInfo(root).DriveType = DriveType.Network
                End If
            Catch
                unc = False
            End Try
        End If
        If unc Then
            Throw New InvalidOperationException("WorkshopLedger Pro cannot run its SQLite database from a network share -- shared SQLite corrupts under multiple writers. Move the database to a local disk on this PC, or use SQL Server mode for multi-computer use.")
        End If
    End Sub
End Class
