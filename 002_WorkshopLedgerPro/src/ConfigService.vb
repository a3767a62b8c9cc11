Imports Newtonsoft.Json
Imports Syrara.DataProtection
Imports System.IO

''' <summary>
''' Loads/saves config.json. The DB password is encrypted with DPAPI
''' (MachineProtector) tied to this machine, so the plaintext password is
''' never sitting in a config file.
''' </summary>
Public NotInheritable Class ConfigService

    ''' <summary>
    ''' The same value is passed to both ProtectString and UnprotectString, so the two calls must
    ''' stay in step for a stored blob to be read back.
    ''' </summary>
    Private Const ConfigEntropy As String = "WorkshopLedgerPro.Config.v1"

    Private Sub New()
    End Sub

    Public Shared Function Load() As AppConfig
        ' A missing file is not an error: the caller gets a new AppConfig carrying its default
        ' values.
        If Not File.Exists(AppPaths.ConfigFile) Then Return New AppConfig()
        Try
            Dim json = File.ReadAllText(AppPaths.ConfigFile, System.Text.Encoding.UTF8)
            ' DeserializeObject returns Nothing for JSON such as "null", so the If falls back to
            ' defaults; unreadable or malformed files reach the Catch and give the same result.
            Return If(JsonConvert.DeserializeObject(Of AppConfig)(json), New AppConfig())
        Catch
            Return New AppConfig()
        End Try
    End Function

    Public Shared Sub Save(config As AppConfig)
        ' Folders are created first so the write does not fail on a fresh install;
        ' UTF8Encoding(False) writes no byte-order mark, and the whole file is replaced each time.
        AppPaths.EnsureAllFolders()
        Dim json = JsonConvert.SerializeObject(config, Formatting.Indented)
        File.WriteAllText(AppPaths.ConfigFile, json, New System.Text.UTF8Encoding(False))
    End Sub

    ''' <summary>DPAPI-protect a plaintext DB password for storage in config.json.</summary>
    Public Shared Function ProtectPassword(plain As String) As String
        ' Null or empty input is stored as an empty string, not as a protected value, and
        ' UnprotectPassword maps it straight back to empty.
        If String.IsNullOrEmpty(plain) Then Return ""
        Return MachineProtector.ProtectString(plain, ConfigEntropy)
    End Function

    ''' <summary>Recover a plaintext DB password from the DPAPI-protected blob in config.json.</summary>
    Public Shared Function UnprotectPassword(stored As String) As String
        If String.IsNullOrEmpty(stored) Then Return ""
        ' Any exception from UnprotectString yields an empty password rather than propagating, so
        ' a caller cannot tell a failed unprotect from a blank stored value.
        Try
            Return MachineProtector.UnprotectString(stored, ConfigEntropy)
        Catch
            Return ""
        End Try
    End Function

End Class
