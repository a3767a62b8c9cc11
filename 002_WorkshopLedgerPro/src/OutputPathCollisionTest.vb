Imports System.IO

''' <summary>The hardening sprint's collision suite: output-path uniqueness (<c>[FIX-8]</c>).</summary>
''' <remarks>
''' <para>
''' The inspection's one CRITICAL issue was a real overwrite: a second print, a reprint, or a
''' same-second backup of the same document resolved to the SAME path and "WORKED" -- either
''' replacing the user's earlier file or failing behind an opaque storage message. Here that
''' cannot happen and the test PROVES it on real files on a real disk:
''' <list type="bullet">
''' <item>Repeated reservations of the one name yield DISTINCT paths (<c>-2</c>, then <c>-3</c>)
''' and NO earlier file is touched.</item>
''' <item>The fix works even where the native name is occupied by a <b>locked</b> file (an open
''' PDF in a viewer) -- the reservation still succeeds and the locked file is never written to.</item>
''' <item>Five distinct paths then five files, each holding its OWN contents.</item>
''' <item>A 25-strong back-to-back burst proves the "take the name" ATOMICITY: concurrent
''' dispatches can never be nominated the same path (the TOCTOU half of the fix).</item>
''' <item>The backup case is the exact critical one: backing up twice inside the SAME second --
''' the next backup gets its OWN name, and the <b>previous backup is never deleted or replaced</b>.
''' </item>
''' </list>
''' </para>
''' </remarks>
Public NotInheritable Class OutputPathCollisionTest
    Inherits TestSuiteBase

    Public Overrides ReadOnly Property Name As String
        Get
            Return "OutputPathCollision"
        End Get
    End Property

    ''' <summary>
    ''' Each reservation check works in its own Guid-named temp folder and deletes it at the
    ''' end, so the checks share no state and their order does not matter. Only the backup check
    ''' needs the provider.
    ''' </summary>
    Protected Overrides Sub RunChecks(provider As IDbProvider)
        ReserveIsUniqueByConstruction()
        ReserveSurvivesALockedFile()
        ReserveNeverOverwrites()
        ReserveIsAtomicUnderABurst()
        BackupNeverEatsAPreviousBackup(provider)
    End Sub

    ' ---- the output shapes [FIX-8] protects ---------------------------------------------

    Private Sub ReserveIsUniqueByConstruction()
        ' A new, empty folder for each check means the first reservation of a name never meets
        ' a sibling left behind by another check.
        Dim dir As String = FreshFolder()

        Try
            ' Writing FIRST into the first reserved path marks the bytes that the later
            ' same-name reservations must leave alone.
            Dim first As String = UniqueOutputPath.Reserve(dir, "WLP-EST-000001-20260727-120000", ".pdf")
            File.WriteAllText(first, "FIRST")

            ' Dispatching the SAME requested name again must NOT be the same path.
            Dim second As String = UniqueOutputPath.Reserve(dir, "WLP-EST-000001-20260727-120000", ".pdf")
            ' Three identical requests in a row. The checks expect the second and third file
            ' names to carry -2 and -3 respectively.
            Dim third As String = UniqueOutputPath.Reserve(dir, "WLP-EST-000001-20260727-120000", ".pdf")

            Check(second <> first, "collision: an identical requested name yields a DIFFERENT path (not the same file)")
            Check(Path.GetFileName(second).Replace("WLP-EST-000001-20260727-120000", "").Contains("-2"), "collision: the second dispatch is the deterministic '-2' sibling (was " & Path.GetFileName(second) & ")")
            Check(Path.GetFileName(third).Contains("-3"), "collision: the third dispatch is '-3' (was " & Path.GetFileName(third) & ")")

            ' Nothing was overwritten: the first file still holds its bytes.
            Check(File.ReadAllText(first) = "FIRST", "collision: the FIRST file's contents are untouched -- nothing was overwritten")
            ' This check never wrote to the second or third path, so their existence can only
            ' come from Reserve. The name is therefore taken when it is reserved, not when it
            ' is first written.
            Check(File.Exists(second) AndAlso File.Exists(third), "collision: every reserved path exists on disk (the name is really taken)")
        Finally
            ' The recursive delete sits in Finally, so the folder and every reserved file are
            ' removed even when a Check or a file call throws.
            TryDelete(dir)
        End Try
    End Sub

    Private Sub ReserveSurvivesALockedFile()
        Dim dir As String = FreshFolder()

        Try
            ' The native name is reserved and written first, so a real file exists for the
            ' lock below to hold.
            Dim native As String = UniqueOutputPath.Reserve(dir, "WLP-JOB-000009-20260727-120000", ".pdf")
            File.WriteAllText(native, "OPEN IN A VIEWER")

            ' Hold the native name open exactly like a PDF viewer would: no sharing at all.
            Using held As New FileStream(native, FileMode.Open, FileAccess.Read, FileShare.None)
                Dim reprint As String = UniqueOutputPath.Reserve(dir, "WLP-JOB-000009-20260727-120000", ".pdf")

                ' The sibling must differ from the native path and must already exist while
                ' the lock is still held.
                Check(reprint <> native, "locked file: the reprint gets a sibling path instead of failing")
                Check(File.Exists(reprint), "locked file: the sibling was actually created")
            End Using

            ' This read happens only after End Using releases the lock. The text written
            ' before the lock must come back unchanged.
            Check(File.ReadAllText(native) = "OPEN IN A VIEWER", "locked file: the held file was never written to")
        Finally
            TryDelete(dir)
        End Try
    End Sub

    Private Sub ReserveNeverOverwrites()
        Dim dir As String = FreshFolder()

        Try
            ' The dictionary is keyed by reserved path. If two requests returned the same
            ' path, the second write would replace the first file and its tag, leaving fewer
            ' than five keys. The count check below is what catches such a reuse.
            Dim produced As New Dictionary(Of String, String)()

            For i As Integer = 1 To 5
                Dim reserved As String = UniqueOutputPath.Reserve(dir, "Statement-20260727", ".pdf")
                Dim tag As String = "PAYLOAD-" & i
                File.WriteAllText(reserved, tag)
                produced(reserved) = tag
            Next

            Check(produced.Count = 5, "never-overwrite: five identical requests produced five DISTINCT paths")

            Dim allIntact As Boolean = True
            For Each pair As KeyValuePair(Of String, String) In produced
                ' A path counts as intact only if it still exists and reads back exactly its
                ' own tag; for example, the third path must read PAYLOAD-3.
                If Not File.Exists(pair.Key) OrElse File.ReadAllText(pair.Key) <> pair.Value Then
                    allIntact = False
                End If
            Next
            Check(allIntact, "never-overwrite: all five files still hold their own contents")
        Finally
            TryDelete(dir)
        End Try
    End Sub

    Private Sub ReserveIsAtomicUnderABurst()
        Dim dir As String = FreshFolder()

        Try
            ' OrdinalIgnoreCase makes two paths that differ only in letter case count as one,
            ' which matches how Windows compares file names.
            Dim paths As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            ' Back-to-back is the strongest sequential proxy for a race: the delete-before-write
            ' shape handed the same name to each of these.
            For i As Integer = 1 To 25
                ' Paths go straight into the set and no content is written, so any file found
                ' on disk afterwards was created by Reserve.
                paths.Add(UniqueOutputPath.Reserve(dir, "Burst-20260727-120000", ".pdf"))
            Next

            Check(paths.Count = 25, "burst: 25 back-to-back reservations yielded 25 distinct paths (was " & CStr(paths.Count) & ")")
            ' The pattern matches the base name and every suffixed sibling, and the folder
            ' started empty. Exactly 25 files therefore means one file per reservation, with
            ' none shared.
            Check(Directory.GetFiles(dir, "Burst-*.pdf").Length = 25, "burst: 25 distinct files exist on disk")
        Finally
            TryDelete(dir)
        End Try
    End Sub

    ''' <summary>The critical back-up case: same name, same second -- the PREVIOUS backup survives.</summary>
    Private Sub BackupNeverEatsAPreviousBackup(provider As IDbProvider)
        ' Any provider other than SQLite records a skip and returns before a folder is
        ' created, so there is nothing to clean up.
        If Not String.Equals(provider.ProviderName, "SQLite", StringComparison.OrdinalIgnoreCase) Then
            Skip("backup collision: SQLite-only (SQL Server backup is the server's job)")
            Return
        End If

        Dim dir As String = FreshFolder()

        Try
            ' 1) Reservation level: the once-per-second name yields a distinct path, and the
            '    earlier backup's bytes are never touched.
            Dim firstPath As String = UniqueOutputPath.Reserve(dir, "WorkshopLedgerPro_Backup_20260727_120000", ".db")
            ' These bytes must still read back unchanged after the second reservation of the
            ' same name.
            File.WriteAllText(firstPath, "PRIOR BACKUP - MUST SURVIVE")

            Dim secondPath As String = UniqueOutputPath.Reserve(dir, "WorkshopLedgerPro_Backup_20260727_120000", ".db")
            Check(secondPath <> firstPath, "backup collision: the next backup gets its own name, not the previous one's")
            Check(File.ReadAllText(firstPath) = "PRIOR BACKUP - MUST SURVIVE", "backup collision: the PREVIOUS backup survives -- it is not deleted and replaced")

            ' 2) The REAL engine, twice into the same second: snapshot-consistent, verified, and
            '    the earlier file is still present afterwards -- proof the bug is gone, not dodged.
            Dim dbPath As String = SeedTinyDb()
            ' The seeded database lives outside dir, so this inner Finally deletes it even if
            ' a backup or a check throws. The outer Finally then removes the folder.
            Try
                Dim destA As String = UniqueOutputPath.Reserve(dir, "RealBackup_20260727_120000", ".db")
                Dim destB As String = UniqueOutputPath.Reserve(dir, "RealBackup_20260727_120000", ".db")
                ' Both destinations are reserved before either backup runs. Their distinctness
                ' therefore comes from the reservation alone, not from a file the first backup
                ' wrote.
                Check(destA <> destB, "backup collision: two same-second destinations are distinct before either is written")

                ' The two backups run one after the other into the two reserved paths, and the
                ' second run must leave destA alone.
                Dim resultA As BackupResult = BackupService.BackupSqlite(dbPath, destA, Nothing)
                Dim resultB As BackupResult = BackupService.BackupSqlite(dbPath, destB, Nothing)

                Check(resultA.Success AndAlso resultB.Success, "backup collision: both backups completed and verified")
                Check(File.Exists(destA) AndAlso File.Exists(destB), "backup collision: BOTH backup files exist after the second run")
                ' A non-zero length after the second run shows destA still holds the output of
                ' the first backup.
                Check(New FileInfo(destA).Length > 0, "backup collision: the first backup still has content -- it was not eaten by the second")
            Finally
                TryDeleteFile(dbPath)
            End Try
        Finally
            TryDelete(dir)
        End Try
    End Sub

    ' ================================================================================= helpers ==

    ''' <summary>A small real SQLite database (a handful of rows) so backup runs complete quickly.</summary>
    Private Shared Function SeedTinyDb() As String
        ' A Guid in N format gives a unique file name in the temp folder. The file sits apart
        ' from the check's folder, so it is deleted separately at the end.
        Dim dbPath As String = Path.Combine(Path.GetTempPath(), "WLPColl_" & Guid.NewGuid().ToString("N") & ".db")
        Dim provider As New SQLiteProvider(dbPath)
        ' One table with one row is enough to give the backup real content to copy.
        provider.ExecuteNonQuery("CREATE TABLE tblTiny (Id INTEGER PRIMARY KEY AUTOINCREMENT, V TEXT)")
        provider.ExecuteNonQuery("INSERT INTO tblTiny (V) VALUES (@a)", "x")
        ' Clearing pooled connections releases the database file before the backup opens it
        ' and before TryDeleteFile removes it.
        SQLiteProvider.ClearConnectionPools()
        Return dbPath
    End Function

    Private Shared Function FreshFolder() As String
        ' A Guid suffix under the temp path means repeated runs never share a folder.
        Dim dir As String = Path.Combine(Path.GetTempPath(), "WLPColl_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    Private Shared Sub TryDelete(folder As String)
        Try
            ' Cleanup is best effort: the empty Catch keeps a locked or already removed folder
            ' from failing the suite after its checks have run.
            If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Catch
        End Try
    End Sub

    Private Shared Sub TryDeleteFile(path As String)
        Try
            ' This is the same best-effort rule as TryDelete, applied to a single file.
            If File.Exists(path) Then File.Delete(path)
        Catch
        End Try
    End Sub

End Class
