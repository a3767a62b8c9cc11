Imports System.IO
Imports WorkshopLedgerPro.Licensing

''' <summary>Workflow-UI checklist PASS 1 - WC-6: the Documentation surface exists and expands access.</summary>
''' <remarks>
''' <para>
''' The checklist's "User Guide / Documentation" surface was found to be registered and completely
''' unreachable: every user-guide document needed a Form-level event subscriber, so opening a
''' manual from the running app was <b>impossible</b> -- no workflow path existed. (One of those
''' handlers also carried a manual subscriber shaped to BLOCK the menu's default handler, which had
''' to be obeyed by every wired document; there was nothing wired, so the menu defaulted.) [WA-2] is
''' the fifth member: every document named in <see cref="DocumentationLibrary"/>'s pinned manifest
''' now has a working, reachable entry point. This suite proves, on a REAL <c>frmDocumentation</c>:
''' <list type="bullet">
''' <item>THE MANIFEST is complete and pinned: exactly five documents, in order, with their exact
''' file names and titles, and <c>PathFor</c> composes folder + file name the way the OS load expects.</item>
''' <item>THE PICKER LISTS ALL FIVE documents with the folder stated (truth on the surface above the
''' list) -- and lists NOTHING invented: every row is a manifest entry.</item>
''' <item>EACH DOCUMENT OPENS ITS OWN PATH: five rows -> five launches, each handed the exact
''' <c>&lt;Installer Path&gt;\<i>pinned file name</i></c> it resolved to. The launch is injected so
''' the headless suite only RECORDS the dispatch (never spawns a PDF viewer).</item>
''' <item>A MISSING FILE NAMES THE EXPECTED PATH and never throws: the message carries the exact
''' absolute path that was expected (the checklist's requirement), nothing is dispatched, and the
''' picker stays usable for the rows that ARE installed (a half-empty folder is "one document
''' missing", not "the manual is broken").</item>
''' <item>THE ENTRY IS OFFERED to every role: Documentation is a home-action tile even for a
''' least-privileged role (it carries no permission key, so [WA-6] is not triggered).</item>
''' </list>
''' Every check would FAIL against the pre-WA-2 tree -- there was no picker, no guard, and the tile
''' did not exist.
''' </para>
''' </remarks>
Public NotInheritable Class WorkflowUiTest_Documentation
    Inherits TestSuiteBase

    ''' <summary>The pinned manifest's file names, in manifest order (mirrors DocumentationLibrary).</summary>
    Private Shared ReadOnly PinnedFileNames As String() =
        {"WLP_QuickStart_Guide.pdf", "WLP_User_Guide.pdf", "WLP_Training_Manual.pdf",
         "WLP_Installation_Guide.pdf", "WLP_Release_Notes.pdf"}

    Public Overrides ReadOnly Property Name As String
        Get
            Return "WorkflowUiDocumentation"
        End Get
    End Property

    ''' <summary>
    ''' Only the tile check touches the database. The picker checks each build their own temp
    ''' folder and inject a launcher, so they need no provider.
    ''' </summary>
    Protected Overrides Sub RunChecks(provider As IDbProvider)
        ManifestIsPinned()
        PickerListsAllFive()
        EachDocumentDispatchesItsOwnPath()
        MissingFileNamesTheExpectedPath()
        MissingFileNeverThrowsAndLeavesTheRestUsable()
        TileIsOfferedToEveryRole(provider)
    End Sub

    ' ---------------------------------------------------------------------- the pinned manifest

    ''' <summary>The manifest is complete, ordered, and pinned - the single source of truth [WA-2] closes against.</summary>
    Private Sub ManifestIsPinned()
        ' The manifest is read directly, so it is checked before any form depends on it.
        Dim docs As List(Of DocumentationLibrary.DocumentEntry) = DocumentationLibrary.Documents()

        Check(docs.Count = 5, "manifest: exactly five documents are pinned (was " & docs.Count & ")")
        ' Math.Min keeps the loop inside both arrays when the counts differ; a wrong count is
        ' already reported above. Each shared index is then compared in order, so index 3, for
        ' example, must be WLP_Installation_Guide.pdf.
        For i As Integer = 0 To Math.Min(docs.Count, PinnedFileNames.Length) - 1
            Check(docs(i).FileName = PinnedFileNames(i),
                  "manifest: document " & (i + 1) & " is '" & PinnedFileNames(i) & "' (was '" & docs(i).FileName & "')")
        Next
        ' The folder need not exist, because PathFor is checked purely as string composition.
        ' It must join the folder and the first manifest file name with a single directory
        ' separator (a backslash on Windows, a slash under Mono).
        Check(DocumentationLibrary.PathFor(docs(0), "C:\SomeApp\Docs") = "C:\SomeApp\Docs" & Path.DirectorySeparatorChar & "WLP_QuickStart_Guide.pdf",
              "manifest: PathFor composes the folder and the pinned file name")
    End Sub

    ''' <summary>All five documents are LISTED, with the folder stated on the surface itself.</summary>
    Private Sub PickerListsAllFive()
        ' The folder stays empty here, yet all five titles must still be listed. The listing
        ' therefore comes from the manifest, not from files found on disk.
        Dim dir As String = FreshFolder()

        Try
            ' The launcher does nothing because this check never opens a row.
            Using form As New frmDocumentation(dir, Sub(unusedPath)
                                                    End Sub)
                Show(form)

                ' Titles are read through the test hook after Show, once the form has loaded
                ' its rows.
                Dim titles As List(Of String) = form.TestDocumentTitles
                Check(titles.Count = 5, "picker: all five documents are listed (was " & titles.Count & ")")
                ' Every pinned title must appear. Together with the count of five, this rules
                ' out any extra, invented row.
                Check(titles.Contains("Quick Start Guide") AndAlso titles.Contains("User Guide") AndAlso
                      titles.Contains("Training Manual") AndAlso titles.Contains("Installation Guide") AndAlso
                      titles.Contains("Release Notes"),
                      "picker: the five listed titles are the five pinned documents")
                ' The folder path must appear in the form's message even though no document
                ' has been opened.
                Check(form.TestMessage.Contains(dir),
                      "picker: the installed location is stated on the screen")
            End Using
        Finally
            TryDelete(dir)
        End Try
    End Sub

    ''' <summary>Five rows dispatch to their OWN five pinned paths - not the folder, not a neighbor.</summary>
    Private Sub EachDocumentDispatchesItsOwnPath()
        Dim dir As String = FreshFolder()

        Try
            ' Every pinned file exists, so each row takes the dispatch path instead of the
            ' missing-file path.
            SeedPlaceholders(dir)

            Dim launched As New List(Of String)

            ' The launcher only records the path it is handed, so no viewer starts and the
            ' order of the calls is preserved.
            Using form As New frmDocumentation(dir, Sub(launchedPath) launched.Add(launchedPath))
                Show(form)
                ' Rows 0 to 4 are opened in turn, in the same order as the manifest.
                For row As Integer = 0 To 4
                    form.TestOpen(row)
                Next
            End Using

            Check(launched.Count = 5, "dispatch: five documents opened -> five launches (was " & launched.Count & ")")

            Dim allOwn As Boolean = True
            For i As Integer = 0 To PinnedFileNames.Length - 1
                Dim expected As String = Path.Combine(dir, PinnedFileNames(i))
                ' The index guard prevents an out-of-range read when fewer than five launches
                ' happened. Paths compare case-insensitively, and the expected value is built
                ' with Path.Combine, the same folder-plus-file-name composition the manifest
                ' check demands of PathFor.
                If i >= launched.Count OrElse Not String.Equals(launched(i), expected, StringComparison.OrdinalIgnoreCase) Then
                    allOwn = False
                End If
            Next
            Check(allOwn, "dispatch: each row handed the OS ITS OWN pinned path, in order")
        Finally
            TryDelete(dir)
        End Try
    End Sub

    ''' <summary>A missing document says WHERE it was expected, dispatches nothing, and throws nothing.</summary>
    Private Sub MissingFileNamesTheExpectedPath()
        Dim dir As String = FreshFolder()

        Try
            Dim dispatchCount As Integer = 0

            ' Dispatches are only counted here, because any dispatch at all would fail this
            ' check.
            Using form As New frmDocumentation(dir, Sub(unusedPath) dispatchCount += 1)
                Show(form)

                ' The folder is empty, so row 1, the second manifest entry, has to take the
                ' missing-file path.
                form.TestOpen(1)    ' User Guide - not installed

                ' The message is checked for the full absolute path, folder plus pinned file
                ' name, not just the bare file name.
                Dim expected As String = Path.Combine(dir, "WLP_User_Guide.pdf")
                Check(form.TestMessage.Contains(expected),
                      "missing file: the message names the EXACT expected path")
                Check(form.TestMessage.Contains("User Guide"),
                      "missing file: the message names the document")
                Check(form.TestMessage.Contains("not installed"),
                      "missing file: the message says plainly it is not installed")
                ' A zero count shows that the missing-file branch returned before reaching the
                ' injected launcher.
                Check(dispatchCount = 0, "missing file: nothing was handed to the OS")
            End Using
        Finally
            TryDelete(dir)
        End Try
    End Sub

    ''' <summary>A missing document never throws, and a half-installed folder leaves the rest usable.</summary>
    Private Sub MissingFileNeverThrowsAndLeavesTheRestUsable()
        Dim dir As String = FreshFolder()

        Try
            ' Only one of the five is installed: a partially-populated folder.
            File.WriteAllText(Path.Combine(dir, "WLP_Release_Notes.pdf"), "%PDF-1.4 placeholder")

            Dim launched As New List(Of String)

            Using form As New frmDocumentation(dir, Sub(launchedPath) launched.Add(launchedPath))
                Show(form)

                ' Throws reports any exception, so a failure inside TestOpen for the absent
                ' row 0 fails this check instead of stopping the suite.
                Check(Not Throws(Sub() form.TestOpen(0)),
                      "missing file: opening an absent document does not throw")
                ' This is checked before the present row is opened, so the count reflects only
                ' the absent document.
                Check(launched.Count = 0, "missing file: the absent document dispatched nothing")

                ' Row 4 is the one file written above. Exactly one launch after it shows that
                ' an earlier missing row does not leave the form unusable.
                form.TestOpen(4)    ' Release Notes - installed
                Check(launched.Count = 1, "half-installed: the PRESENT document still opens normally")
                ' After a successful open, the message must name the file that was handed to
                ' the launcher.
                Check(form.TestMessage.Contains("WLP_Release_Notes.pdf"),
                      "half-installed: the opened path is confirmed on screen")
            End Using
        Finally
            TryDelete(dir)
        End Try
    End Sub

    ''' <summary>[WA-6]: the tile exists and is OFFERED to every role - never shown as a decoration.</summary>
    Private Sub TileIsOfferedToEveryRole(provider As IDbProvider)
        ' The migration runner owns the schema.
        Call New MigrationRunner(provider, Nothing).Run()

        ' CreateUser needs the migrated schema, which is why the migration runner goes first.
        Dim security As New SecurityService(provider)
        Dim user As AppUser = security.CreateUser("docuser", "Pass-1234", "Doc User", "Technician", False)

        ' A technician role carries no Documentation permission key.
        Dim guard As New AccessGuard(New Syrara.Licensing.FeatureGate(Nothing), PermissionChecker.Load(provider), "Technician")

        ' frmMain receives the Technician guard built above, so the home actions it offers are
        ' the ones that role is allowed.
        Using main As New frmMain(user, guard, provider, Nothing, New Syrara.Licensing.FeatureGate(Nothing))
            Show(main)
            ' TestInit runs after Show, and the home-action labels are read only once it has
            ' run.
            main.TestInit()

            ' The match is on the exact label text Documentation.
            Check(main.TestHomeActionLabels.Contains("Documentation"),
                  "tile: Documentation is offered even to a least-privileged role (no permission key, [WA-6] not triggered)")
        End Using
    End Sub

    ' ---------------------------------------------------------------------------------- helpers

    ''' <summary>Creates the five pinned files - deliberately CONTENTLESS placeholders.</summary>
    ''' <remarks>
    ''' These are NOT the shipped documents: the suite proves the surface's dispatch and missing-file
    ''' handling, never packaging.
    ''' </remarks>
    Private Shared Sub SeedPlaceholders(folder As String)
        ' Each pinned name gets a small text file. Only its existence matters, because the
        ' injected launcher never reads it.
        For Each fileName As String In PinnedFileNames
            File.WriteAllText(Path.Combine(folder, fileName), "%PDF-1.4 test placeholder - not a shipped document")
        Next
    End Sub

    Private Shared Sub Show(f As Form)
        ' Zero opacity keeps the form invisible while Show still creates the window and raises
        ' its Load event. DoEvents then drains the pending messages, so the form is populated
        ' before the checks read it.
        f.Opacity = 0.0
        f.Show()
        Application.DoEvents()
    End Sub

    Private Shared Function FreshFolder() As String
        ' A Guid-named folder under the temp path means every check starts empty and no two
        ' checks share files.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "WLPDocs_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    Private Shared Sub TryDelete(folder As String)
        Try
            ' The recursive delete is best effort: any failure is swallowed, so cleanup cannot
            ' fail a check that has already run.
            If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The action runs inline and any exception becomes True, so a check can assert that
    ''' something threw without the exception escaping.
    ''' </summary>
    Private Shared Function Throws(action As Action) As Boolean
        Try
            action()
            Return False
        Catch
            Return True
        End Try
    End Function

End Class
