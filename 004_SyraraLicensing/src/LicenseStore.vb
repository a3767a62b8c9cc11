Imports System.IO
Imports System.Text

''' <summary>
''' Manages the installed licence package file on disk.
''' </summary>
Public Class LicenseStore

    ''' <summary>
    ''' Holds both the licence and the activation code. It is set once in the constructor; the
    ''' constructor never creates it on disk, and SaveText or SaveActivationCode create it on
    ''' first write.
    ''' </summary>
    Public ReadOnly Property LicenceFolder As String

    ''' <summary>
    ''' Always current.wlplic inside LicenceFolder.
    ''' </summary>
    Public ReadOnly Property LicencePath As String

    ''' <summary>
    ''' Kept beside the licence file so that Clear removes both together.
    ''' </summary>
    Public ReadOnly Property ActivationCodePath As String

    ''' <param name="baseFolder">
    ''' Optional override of the storage folder, for testing. When omitted
    ''' the location is resolved from the product profile:
    ''' %ProgramData%\<c>StoreFolderName</c>\Licensing.
    ''' </param>
    Public Sub New(Optional baseFolder As String = Nothing)
        ' A blank or whitespace override counts as omitted, so New("  ") resolves the default
        ' location.
        If String.IsNullOrWhiteSpace(baseFolder) Then
            ' The profile is read only here. Changing LicenseProductProfile.Current later does
            ' not move an existing store, so Current must be set before stores are created.
            Dim profile = LicenseProductProfile.Current
            ' A missing profile or an empty StoreFolderName falls back to a fixed folder name,
            ' so every product that never sets one shares that location.
            Dim folderName = If(profile IsNot Nothing AndAlso Not String.IsNullOrEmpty(profile.StoreFolderName),
                profile.StoreFolderName, "SyraraLicensing")
            ' For example, with StoreFolderName "Demo" and CommonApplicationData at
            ' C:\ProgramData, the folder is C:\ProgramData\Demo\Licensing.
            baseFolder = Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                folderName, "Licensing")
        End If
        ' The backing fields are assigned directly because the properties are ReadOnly.
        Me._LicenceFolder = baseFolder
        Me._LicencePath = Path.Combine(Me.LicenceFolder, "current.wlplic")
        Me._ActivationCodePath = Path.Combine(Me.LicenceFolder, "activation.code")
    End Sub

    ''' <summary>
    ''' Only checks that the file is present; it says nothing about whether the contents would
    ''' verify.
    ''' </summary>
    Public Function Exists() As Boolean
        Return File.Exists(Me.LicencePath)
    End Function

    Public Function LoadText() As String
        ' Throws instead of returning "", so callers that must not throw should test Exists
        ' first.
        If Not Me.Exists() Then
            Throw New FileNotFoundException("No licence file has been imported.", Me.LicencePath)
        End If
        ' Returns the raw stored text. The caller runs ParsePackage and then VerifyPackage
        ' before trusting any field in it.
        Return File.ReadAllText(Me.LicencePath, Encoding.UTF8)
    End Function

    Public Sub SaveText(packageJson As String)
        ' Creates the folder on the first save; CreateDirectory also creates any missing
        ' parent folders.
        If Not Directory.Exists(Me.LicenceFolder) Then
            Directory.CreateDirectory(Me.LicenceFolder)
        End If
        ' Overwrites any previous licence in place and writes the text exactly as given, so it
        ' must already have passed verification.
        File.WriteAllText(Me.LicencePath, packageJson, Encoding.UTF8)
    End Sub

    ''' <summary>
    ''' UNSAFE - persists a licence file WITHOUT verifying it. <b>Never use
    ''' this for the import path</b>: it bypasses the signature check.
    ''' Verify the text first and persist it with <see cref="SaveText"/>.
    ''' </summary>
    <Obsolete("ImportFromFile persists an UNVERIFIED licence file. Verify first: LicenseManager.Initialize(text, ...) and call SaveText only when the result IsOk (see frmActivation.OnImport).", True)>
    Public Sub ImportFromFile(sourcePath As String)
        ' Blank paths are rejected before any file access.
        If String.IsNullOrWhiteSpace(sourcePath) Then
            Throw New ArgumentException("Licence source path is required.")
        End If
        If Not File.Exists(sourcePath) Then
            Throw New FileNotFoundException("Licence file not found.", sourcePath)
        End If

        Dim text = File.ReadAllText(sourcePath, Encoding.UTF8)
        Me.SaveText(text)
    End Sub

    ''' <summary>
    ''' Persists an activation/request code alongside the licence as a
    ''' plain text file. An empty code deletes the stored file.
    ''' </summary>
    Public Sub SaveActivationCode(activationCode As String)
        If Not Directory.Exists(Me.LicenceFolder) Then
            Directory.CreateDirectory(Me.LicenceFolder)
        End If
        ' Nothing is treated as empty and surrounding whitespace is trimmed, so saving "  "
        ' deletes the file rather than storing blanks.
        Dim code = (If(activationCode, "")).Trim()
        If code.Length = 0 Then
            ' The existence check means saving an empty code when there is no file does
            ' nothing and does not throw.
            If File.Exists(Me.ActivationCodePath) Then File.Delete(Me.ActivationCodePath)
        Else
            File.WriteAllText(Me.ActivationCodePath, code, Encoding.UTF8)
        End If
    End Sub

    ''' <summary>Returns the stored activation/request code, or "" when none.</summary>
    Public Function LoadActivationCode() As String
        If Not File.Exists(Me.ActivationCodePath) Then Return ""
        ' Trims again on read, so a file edited by hand with a trailing newline still yields
        ' the bare code.
        Return File.ReadAllText(Me.ActivationCodePath, Encoding.UTF8).Trim()
    End Function

    ''' <summary>True when a stored activation/request code exists.</summary>
    Public Function HasActivationCode() As Boolean
        ' Returns True even for a file holding only whitespace, in which case
        ' LoadActivationCode returns "".
        Return File.Exists(Me.ActivationCodePath)
    End Function

    ''' <summary>
    ''' Removes both files but leaves the folder itself in place.
    ''' </summary>
    Public Sub Clear()
        DeleteIfPresent(Me.LicencePath)
        DeleteIfPresent(Me.ActivationCodePath)
    End Sub

    Private Shared Sub DeleteIfPresent(path As String)
        ' The existence check keeps Clear from throwing when the folder was never created,
        ' because File.Delete fails on a missing directory.
        If File.Exists(path) Then
            File.Delete(path)
        End If
    End Sub

End Class
