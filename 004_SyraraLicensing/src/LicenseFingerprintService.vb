Imports System
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Win32

''' <summary>
''' Derives the offline machine fingerprint hash and exposes the raw
''' identifiers. Registry-backed with a machine-name fallback.
''' The hash salt is read from the bound
''' <see cref="LicenseProductProfile.FingerprintSalt"/> so the algorithm
''' stays shared while each product keeps its own salt.
''' </summary>
Public Class LicenseFingerprintService
    ''' <summary>
    ''' The salt is fixed when the instance is built. Any change of salt changes every
    ''' fingerprint hash produced with it.
    ''' </summary>
    Private ReadOnly _salt As String

    ''' <summary>Optionally pass an explicit product profile; otherwise
    ''' LicenseProductProfile.Current is resolved at construction.</summary>
    Public Sub New(Optional ByVal profile As LicenseProductProfile = Nothing)
        Dim p = If(profile, LicenseProductProfile.Current)
        ' A missing profile and a null FingerprintSalt both leave the salt as an empty string.
        _salt = If(p Is Nothing, "", If(p.FingerprintSalt, ""))
    End Sub

    ''' <summary>The Windows MachineGuid, falling back to the machine name
    ''' when the registry value cannot be read.</summary>
    Public Function GetMachineGuid() As String
        Try
            ' The 64-bit registry view is opened explicitly, so a 32-bit process reads the
            ' same key as a 64-bit one rather than the redirected WOW6432Node branch.
            Using root = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64)
                Using k = root.OpenSubKey("SOFTWARE\Microsoft\Cryptography", False)
                    If k IsNot Nothing Then
                        Dim v = k.GetValue("MachineGuid", Nothing)
                        If v IsNot Nothing Then
                            Return Convert.ToString(v)
                        End If
                    End If
                End Using
            End Using
        Catch
            ' registry unavailable -> fall through to the machine-name fallback
        End Try
        ' Reached when the key or value is missing or any registry call throws. The hash then
        ' depends on the machine name, so renaming the machine changes it.
        Return System.Environment.MachineName
    End Function

    ''' <summary>The fingerprint hash: SHA-256 over salt, "|" and the
    ''' upper-cased machine GUID, as lowercase hex.</summary>
    Public Function GetMachineFingerprintHash() As String
        ' Trimming and upper-casing make the hash independent of the GUID's case and padding,
        ' and the "|" keeps the salt apart from the identifier.
        Dim input = _salt & "|" & GetMachineGuid().Trim().ToUpperInvariant()
        Using sha = SHA256.Create()
            Dim bytes = sha.ComputeHash(Encoding.UTF8.GetBytes(input))
            ' BitConverter gives dash-separated upper-case pairs; removing the dashes and
            ' lower-casing yields 64 hex characters for the 32-byte digest.
            Return BitConverter.ToString(bytes).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    ''' <summary>The Windows machine name.</summary>
    Public Function GetMachineName() As String
        ' Unlike GetMachineGuid, this never consults the registry.
        Return System.Environment.MachineName
    End Function
End Class
