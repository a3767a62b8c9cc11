Imports System

''' <summary>Base64url encoding without padding, and decoding with the padding restored.</summary>
Public NotInheritable Class Base64Url
    Private Sub New()
    End Sub

    Public Shared Function Decode(ByVal input As String) As Byte()
        If input Is Nothing Then Throw New FormatException("base64url input is null.")
        ' Maps the URL-safe alphabet back to standard Base64.
        Dim s As String = input.Replace("-"c, "+"c).Replace("_"c, "/"c)
        ' Padding is restored from the length: 6 characters (remainder 2) gain "==" and 7 gain
        ' "=". A remainder of 1 can never come from encoding, so it is rejected.
        Select Case s.Length Mod 4
            Case 0
            Case 2
                s &= "=="
            Case 3
                s &= "="
            Case Else
                Throw New FormatException("Invalid base64url length.")
        End Select
        ' Characters outside the alphabet still throw a FormatException from Convert.
        Return Convert.FromBase64String(s)
    End Function

    Public Shared Function Encode(ByVal bytes As Byte()) As String
        If bytes Is Nothing Then Throw New ArgumentNullException("bytes")
        ' This is the inverse of Decode: one byte encodes to four characters ending in two
        ' "=", which are trimmed to leave two.
        Return Convert.ToBase64String(bytes).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
    End Function
End Class
