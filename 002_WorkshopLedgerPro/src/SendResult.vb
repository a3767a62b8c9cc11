''' <summary>
''' The outcome of ONE send -- WhatsApp deeplink or SMTP transmission. Deliberately tiny: there
''' is no delivery confirmation on either channel, so this carries exactly what the code could
''' observe and nothing it could not.
''' </summary>
Public NotInheritable Class SendResult

    ''' <summary>
    ''' Carries the result of one send as a success flag and an error text. It can be built only
    ''' through the Sent and Failed factories, because the constructor is private.
    ''' </summary>
    Public ReadOnly Property Ok As Boolean
    Public ReadOnly Property ErrorDetail As String

    Private Sub New(succeeded As Boolean, detail As String)
        Me.Ok = succeeded
        Me.ErrorDetail = detail
    End Sub

    Public Shared Function Sent() As SendResult
        Return New SendResult(True, Nothing)
    End Function

    ''' <summary>
    ''' ErrorDetail is Nothing after Sent. Failed stores whatever detail it is given, including
    ''' Nothing.
    ''' </summary>
    Public Shared Function Failed(detail As String) As SendResult
        Return New SendResult(False, detail)
    End Function

End Class
