Public NotInheritable Class WaLinkBuilder

    Private Sub New()
    End Sub

    ' Produces an https://wa.me/ URL.
    ' E164 is expected digits-only with no leading '+'.
    Public Shared Function Build(e164 As String, messageText As String) As String
        ' Null parts become empty, and EscapeDataString percent-encodes the message so spaces, '&'
        ' or '?' cannot break the query string.
        Return "https://wa.me/" & (If(e164, String.Empty)) &
               "?text=" & Uri.EscapeDataString(If(messageText, String.Empty))
    End Function

End Class
