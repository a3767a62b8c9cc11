Option Strict On
Option Explicit On

Imports System.IO

''' <summary>
''' Runs ordered <see cref="MigrationCatalogue.All"/> steps that have not yet been
''' applied, tracking progress in a simple <c>tblSchemaVersion</c> table created via
''' the plain provider on first run.
'''
''' BOTH PROVIDERS: the <c>tblSchemaVersion</c> bootstrap uses
''' <c>INTEGER PRIMARY KEY AUTOINCREMENT</c> for SQLite and
''' <c>BIGINT IDENTITY(1,1)</c> for any other provider, and only runs when
''' <c>tblSchemaVersion</c> itself does not yet exist.
''' </summary>
Public NotInheritable Class MigrationRunner

    ''' <summary>
    ''' One provider serves the bootstrap, the version reads and writes, and every migration's
    ''' Apply, so all of them act on the same database.
    ''' </summary>
    Private ReadOnly _provider As IDbProvider
    ''' <summary>Filesystem path to the SQLite database file, used only for
    ''' the pre-migration backup step. Pass Nothing when running against
    ''' SQL Server or any caller that does not want a backup - the runner
    ''' will skip the backup step in that case.</summary>
    Private ReadOnly _sqliteDbPath As String

    Public Sub New(provider As IDbProvider, Optional sqliteDbPath As String = Nothing)
        _provider = provider
        _sqliteDbPath = sqliteDbPath
    End Sub

    ''' <summary>
    ''' The order is: ensure the version table exists, read the highest recorded version, pick
    ''' the higher catalogue entries, back up if the database already has a version, then apply
    ''' and record each entry. For example, recorded maximum 3 and catalogue versions 1 to 5
    ''' means 4 then 5 are applied.
    ''' </summary>
    Public Sub Run()
        EnsureSchemaVersionTable()
        Dim current = CurrentVersion()
        ' Only versions strictly above the recorded maximum are pending, and Order By sorts
        ' them ascending whatever order the catalogue returns them in.
        Dim pending = (From m In MigrationCatalogue.All() Where m.Version > current Order By m.Version).ToList()
        If pending.Count = 0 Then
            Log("Up to date at version " & current & "; nothing to apply.")
            Return
        End If

        ' Backup BEFORE the first migration that touches an existing database.
        ' A fresh install (current=0) does not need one because there is
        ' nothing precious to roll back to yet.
        If current > 0 Then BackupBeforeMigrate()

        ' Each step is recorded as soon as it applies, so if version 5 throws after 4
        ' succeeded, 4 stays recorded and the next Run starts again at 5. The rethrow stops
        ' the loop, so later steps are not attempted.
        For Each m In pending
            Try
                m.Apply(_provider)
                RecordVersion(m)
                Log("Applied migration " & m.Version & " - " & m.Description)
            Catch ex As Exception
                Log("FAILED migration " & m.Version & " - " & m.Description & ": " & ex.Message)
                Throw
            End Try
        Next
    End Sub

    Private Sub EnsureSchemaVersionTable()
        ' The table is created only once; if it already exists its layout is left as it is.
        If _provider.TableExists("tblSchemaVersion") Then Return
        ' The provider name must equal "SQLite" exactly; any other name gets the IDENTITY
        ' column syntax.
        Dim idType As String = If(_provider.ProviderName = "SQLite",
                                  "INTEGER PRIMARY KEY AUTOINCREMENT",
                                  "BIGINT IDENTITY(1,1) PRIMARY KEY")
        _provider.ExecuteNonQuery("CREATE TABLE tblSchemaVersion (" &
            " VersionId " & idType & ", " &
            " VersionNumber INT NOT NULL, " &
            " Description NVARCHAR(400) NULL, " &
            " AppliedAt NVARCHAR(40) NOT NULL)")
    End Sub

    Private Function CurrentVersion() As Integer
        ' MAX over an empty table returns NULL, which is mapped to 0 here; Run treats 0 as a
        ' fresh install and takes no backup.
        Dim maxV = _provider.ExecuteScalar("SELECT MAX(VersionNumber) FROM tblSchemaVersion")
        If maxV Is Nothing OrElse Convert.IsDBNull(maxV) Then Return 0
        Return Convert.ToInt32(maxV)
    End Function

    Private Sub RecordVersion(migration As IMigration)
        ' The three values follow @a, @b, @c in order; AppliedAt is UTC round-trip ("o") text,
        ' which fits the NVARCHAR(40) column.
        _provider.ExecuteNonQuery(
            "INSERT INTO tblSchemaVersion (VersionNumber, Description, AppliedAt) VALUES (@a, @b, @c)",
            migration.Version, migration.Description, DateTime.UtcNow.ToString("o"))
    End Sub

    ''' <summary> Files a timestamped copy of the live SQLite database
    ''' under <see cref="AppPaths.PreMigrationBackupsFolder"/> before
    ''' the first pending migration mutates it.</summary>
    Private Sub BackupBeforeMigrate()
        ' The backup is skipped both when no path was given and when the file is not on disk,
        ' and the same message is logged in either case.
        If String.IsNullOrEmpty(_sqliteDbPath) OrElse Not File.Exists(_sqliteDbPath) Then
            Log("Pre-migration backup skipped (not a local SQLite database).")
            Return
        End If
        Try
            AppPaths.EnsureAllFolders()
            ' The name carries local time to the second, so two backups in the same second
            ' share one name and overwrite:=True lets the second replace the first.
            Dim fileName = "WorkshopLedgerPro_PreMigration_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".db"
            Dim destPath = Path.Combine(AppPaths.PreMigrationBackupsFolder, fileName)
            File.Copy(_sqliteDbPath, destPath, overwrite:=True)
            Log("Pre-migration backup written: " & destPath)
        Catch ex As Exception
            Log("Pre-migration backup FAILED: " & ex.Message)
            ' The rethrow means a failed backup ends Run before any migration is applied.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Lines are appended to Migration.log in LogsFolder; every logging error is swallowed, so
    ''' logging never changes the outcome of Run.
    ''' </summary>
    Private Shared Sub Log(message As String)
        Try
            AppPaths.EnsureAllFolders()
            Dim line = DateTime.Now.ToString("o") & "  " & message & Environment.NewLine
            File.AppendAllText(Path.Combine(AppPaths.LogsFolder, "Migration.log"), line)
        Catch
        End Try
    End Sub

End Class
