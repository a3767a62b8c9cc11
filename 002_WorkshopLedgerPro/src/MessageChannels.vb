''' <summary>
''' The channels the shop can send over -- plain string constants, consistent with the rest
''' of this codebase (status and method columns here are TEXT, not enums).
''' </summary>
Public NotInheritable Class MessageChannels

    ''' <summary>
    ''' Lists the two send channels as strings and checks a name against them ignoring case, so
    ''' "email" counts as valid.
    ''' </summary>
    Public Const WhatsApp As String = "WhatsApp"
    Public Const Email As String = "Email"

    Public Shared ReadOnly All As String() = {WhatsApp, Email}

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Null or any unlisted text returns False.
    ''' </summary>
    Public Shared Function IsValid(channel As String) As Boolean
        For Each c As String In All
            If String.Equals(c, channel, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

End Class
