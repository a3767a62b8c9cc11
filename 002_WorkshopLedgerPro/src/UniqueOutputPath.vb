Imports System.IO

''' <summary>
''' Atomically reserves a unique, collision-free output file path.
'''
''' A plain "exists? then pick another name" pre-check is a classic
''' time-of-check/time-of-use (TOCTOU) race: the file is never claimed until
''' the caller later creates it, so two rapid exports (or a backup and an
''' export) can both see the same candidate as free, then one silently
''' overwrites or collides with the other.
'''
''' <see cref="Reserve"/> instead uses <see cref="FileMode.CreateNew"/>: the file
''' system itself grants the path to exactly one caller. If the open fails because
''' the name is already taken, it advances to "name-2" and retries, and so on.
''' As a last resort a random GUID suffix makes collision effectively impossible.
''' </summary>
Public NotInheritable Class UniqueOutputPath

    Private Sub New()
    End Sub

    ''' <summary>
    ''' This caps the numbered candidates at 999: the plain name, then name-2 through name-999.
    ''' After that the single GUID fallback is tried.
    ''' </summary>
    Private Const MaxDeterministicAttempts As Integer = 999

    ''' <summary>
    ''' Reserves and returns a path that did not exist at reservation time.
    ''' The caller owns the file and may now freely overwrite it. All extensions should include the dot.
    ''' </summary>
    Public Shared Function Reserve(folder As String, baseName As String, extension As String) As String
        ' A blank folder is rejected before anything is created. A missing folder is created
        ' so the CreateNew opens below have a parent directory.
        If String.IsNullOrWhiteSpace(folder) Then Throw New ArgumentException("An output folder is required.", NameOf(folder))
        If Not Directory.Exists(folder) Then Directory.CreateDirectory(folder)

        Dim safeBase = Sanitize(baseName)
        ' A Nothing extension becomes empty, so the file gets no extension. No dot is ever
        ' added here, so .db must be passed, not db.
        Dim ext = If(extension, "")

        For n As Integer = 1 To MaxDeterministicAttempts
            ' For example, if Backup.db and Backup-2.db already exist, n=1 and n=2 fail
            ' CreateNew and n=3 returns Backup-3.db, which now exists as an empty file.
            Dim suffix = If(n = 1, "", "-" & n) ' first = plain name, then name-2, name-3 ...
            Dim candidate = Path.Combine(folder, safeBase & suffix & ext)
            If TryCreateNew(candidate) Then Return candidate
        Next

        ' Effectively unreachable in practice: fall back to a random GUID suffix.
        Dim fallback = Path.Combine(folder, safeBase & "-" & Guid.NewGuid().ToString("N").Substring(0, 8) & ext)
        ' The fallback appends the first eight hex digits of a new GUID and gets a single try.
        ' If that open also fails, the method throws IOException.
        If TryCreateNew(fallback) Then Return fallback

        Throw New IOException($"Could not reserve an output file name for '{safeBase}{ext}' in {folder}.")
    End Function

    ''' <summary>
    ''' Any IOException, not only an existing file, and any access denial count as a taken name
    ''' and move on to the next candidate. Other exceptions propagate out of Reserve.
    ''' </summary>
    Private Shared Function TryCreateNew(path As String) As Boolean
        Try
            ' CreateNew fails if the file already exists: the atomic claim step.
            Using New FileStream(path, FileMode.CreateNew, FileAccess.Write, FileShare.None)
            End Using
            Return True
        Catch ex As IOException
            Return False
        Catch ex As UnauthorizedAccessException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Each character that Path.GetInvalidFileNameChars lists becomes an underscore, so a/b:c
    ''' becomes a_b_c. This includes path separators, so the name cannot leave the folder. Blank
    ''' or Nothing input becomes Document.
    ''' </summary>
    Private Shared Function Sanitize(baseName As String) As String
        Dim s = If(baseName, "").Trim()
        If s.Length = 0 Then Return "Document"
        For Each c As Char In Path.GetInvalidFileNameChars()
            s = s.Replace(c, "_"c)
        Next
        Return If(s.Length > 0, s, "Document")
    End Function
End Class
