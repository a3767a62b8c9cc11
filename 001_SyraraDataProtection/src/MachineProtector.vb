Imports System
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' A generic DPAPI primitive that protects a small secret, so that no intermediate file
''' can leak the raw data. It is machine-scoped (LocalMachine), so unlike CurrentUser
''' scope it is not tied to a user account.
''' </summary>
''' <remarks>
''' Protected data can be unprotected only on the machine where it was protected.
''' </remarks>
Public NotInheritable Class MachineProtector
    ''' <summary>
    ''' The private constructor keeps the class from being instantiated, since it exposes only
    ''' shared methods.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Protects <paramref name="plainText"/> and returns the ciphertext as
    ''' Base64 text.
    ''' </summary>
    Public Shared Function ProtectString(ByVal plainText As String, Optional ByVal entropy As String = Nothing) As String
        If plainText Is Nothing Then Throw New ArgumentNullException("plainText")
        ' Empty input is rejected along with null, so every protected value comes from at
        ' least one byte of plain text.
        If plainText.Length = 0 Then Throw New ArgumentException("Value must not be empty.", "plainText")

        Dim plain As Byte() = Encoding.UTF8.GetBytes(plainText)
        ' LocalMachine scope means any account on this machine can reverse the result with the
        ' same entropy, and no other machine can.
        Dim cipher As Byte() = ProtectedData.Protect(plain, EntropyBytes(entropy), DataProtectionScope.LocalMachine)
        Return Convert.ToBase64String(cipher)
    End Function

    ''' <summary>
    ''' Reverses <see cref="ProtectString"/>. It takes the Base64 text produced earlier
    ''' and returns the original plain text, provided it is unprotected on the same
    ''' machine and with the same entropy. A null entropy and an empty entropy are
    ''' treated the same.
    ''' </summary>
    Public Shared Function UnprotectString(ByVal protectedBase64 As String, Optional ByVal entropy As String = Nothing) As String
        If protectedBase64 Is Nothing Then Throw New ArgumentNullException("protectedBase64")
        If protectedBase64.Length = 0 Then Throw New ArgumentException("Value must not be empty.", "protectedBase64")

        ' Malformed Base64 raises FormatException here, before DPAPI runs. A wrong machine or
        ' wrong entropy raises CryptographicException on the next line instead.
        Dim cipher As Byte() = Convert.FromBase64String(protectedBase64)
        Dim plain As Byte() = ProtectedData.Unprotect(cipher, EntropyBytes(entropy), DataProtectionScope.LocalMachine)
        Return Encoding.UTF8.GetString(plain)
    End Function

    ' Optional entropy, mixed into the DPAPI key derivation.
    Private Shared Function EntropyBytes(ByVal entropy As String) As Byte()
        ' Null and "" both map to no entropy, so text protected with one of them unprotects
        ' with the other.
        If String.IsNullOrEmpty(entropy) Then Return Nothing
        Return Encoding.UTF8.GetBytes(entropy)
    End Function

End Class
