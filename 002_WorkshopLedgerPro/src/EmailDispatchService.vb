''' <summary>
''' Email dispatch: sends automatically over SMTP, so there is no confirm step and the log
''' records "Sent"/"Failed". Composes the template, reuses the same FillGuarded + no-bare-{Token}
''' safety guard, and logs every attempt against the message log (Channel = "Email").
''' </summary>
Public Class EmailDispatchService

    Private ReadOnly _provider As IDbProvider
    ''' <summary>
    ''' Built once from the config given to the constructor, so changed settings need a new
    ''' dispatch service; the settings form creates one for each test.
    ''' </summary>
    Private ReadOnly _email As EmailService
    Private ReadOnly _templates As MessageTemplateRepository
    Private ReadOnly _log As MessageLogRepository

    Public Sub New(provider As IDbProvider, config As AppConfig)
        _provider = provider
        _email = New EmailService(config)
        _templates = New MessageTemplateRepository(provider)
        _log = New MessageLogRepository(provider)
    End Sub

    ''' <summary>True when email is set up well enough to send. No live connection needed.</summary>
    Public Function IsConfigured() As Boolean
        Return _email.IsConfigured()
    End Function

    ''' <summary>Composes the template with the safety guard, sends it (synchronous — callers needing
    ''' responsiveness use SendTemplatedAsync), logs, and returns the result.</summary>
    Public Function SendTemplated(templateKey As String, toEmail As String, subject As String,
                                  tokens As IDictionary(Of String, String), attachmentPath As String,
                                  customerId As Long?, jobCardId As Long?, sentByUserId As Long?,
                                  actorName As String) As SendResult
        ' Looks up only the "Email" channel row. Nothing means there is no active template for
        ' this key.
        Dim body As String = _templates.Body(templateKey, "Email")
        If body Is Nothing Then
            Dim missing As SendResult = SendResult.Failed("No Email template for '" & templateKey & "'.")
            ' A missing template is still logged, with an empty body, so every attempt appears
            ' in the message log.
            LogOutcome(templateKey, toEmail, "", missing, customerId, jobCardId, sentByUserId, actorName)
            Return missing
        End If

        Dim blocked As String = Nothing
        ' FillGuarded returns the filled body and reports through blocked the name of any
        ' detail it could not fill; a non-Nothing blocked stops the send.
        Dim composed As String = WhatsAppComposer.FillGuarded(body, tokens, blocked)
        If blocked IsNot Nothing Then
            Dim unsafeResult As SendResult = SendResult.Failed(
                "Message not sent: the '{" & blocked & "}' detail could not be filled in for this message.")
            ' The partly composed body is logged, so the log shows what would have gone out.
            LogOutcome(templateKey, toEmail, composed, unsafeResult, customerId, jobCardId, sentByUserId, actorName)
            Return unsafeResult
        End If

        ' Tokens fill only the body; the subject is passed through exactly as given.
        Dim result As SendResult = _email.Send(New OutboundMessage With {
            .Recipient = toEmail, .Subject = subject, .Body = composed, .AttachmentPath = attachmentPath})
        LogOutcome(templateKey, toEmail, composed, result, customerId, jobCardId, sentByUserId, actorName)
        Return result
    End Function

    ''' <summary>Async variant of SendTemplated: runs the whole compose-and-send on a thread-pool
    ''' thread so the UI stays responsive while the SMTP transaction runs. Callers that want
    ''' blocking behaviour call SendTemplated directly.</summary>
    Public Function SendTemplatedAsync(templateKey As String, toEmail As String, subject As String,
                                       tokens As IDictionary(Of String, String), attachmentPath As String,
                                       customerId As Long?, jobCardId As Long?, sentByUserId As Long?,
                                       actorName As String) As Task(Of SendResult)
        ' Everything runs on the pool thread, including the template lookup and the log write,
        ' and the Task result carries the same SendResult.
        Return Task.Run(Function() SendTemplated(templateKey, toEmail, subject, tokens, attachmentPath,
                                                 customerId, jobCardId, sentByUserId, actorName))
    End Function

    ''' <summary>Sends raw, unguarded text directly. Used ONLY by "Send test" — the text is the
    ''' owner's own probe, not a templated message.</summary>
    Public Function SendDirect(toEmail As String, subject As String, body As String, attachmentPath As String,
                               customerId As Long?, jobCardId As Long?, sentByUserId As Long?,
                               actorName As String) As SendResult
        ' Skips template lookup and FillGuarded, so body text is sent exactly as passed in.
        Dim result As SendResult = _email.Send(New OutboundMessage With {
            .Recipient = toEmail, .Subject = subject, .Body = body, .AttachmentPath = attachmentPath})
        ' Logged with a Nothing template key, which marks the attempt as not templated.
        LogOutcome(Nothing, toEmail, body, result, customerId, jobCardId, sentByUserId, actorName)
        Return result
    End Function

    Private Sub LogOutcome(templateKey As String, recipient As String, body As String, result As SendResult,
                           customerId As Long?, jobCardId As Long?, sentByUserId As Long?, actorName As String)
        ' Success writes status "Sent" with no error. Failure writes "Failed" plus the
        ' result's ErrorDetail.
        _log.Log(templateKey, "Email", customerId, jobCardId, recipient, body,
                 If(result.Ok, "Sent", "Send"), sentByUserId, actorName,
                 If(result.Ok, "Sent", "Failed"), If(result.Ok, Nothing, result.ErrorDetail))
    End Sub

End Class
