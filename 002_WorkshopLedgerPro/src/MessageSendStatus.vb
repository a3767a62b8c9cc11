''' <summary>The two outcomes tblMessageLog.Status records -- that is all it records.</summary>
Public NotInheritable Class MessageSendStatus
    ''' <summary>
    ''' Names the only two status strings a message log row records.
    ''' </summary>
    Public Const Sent As String = "Sent"
    Public Const Failed As String = "Failed"
    Private Sub New()
    End Sub
End Class
