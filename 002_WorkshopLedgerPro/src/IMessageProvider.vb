''' <summary>
''' One outbound channel; Send returns a SendResult for each message.
''' </summary>
Public Interface IMessageProvider
    ReadOnly Property Channel As String
    Function IsConfigured() As Boolean
    Function Send(message As OutboundMessage) As SendResult
End Interface
