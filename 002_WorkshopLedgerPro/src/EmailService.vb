Imports System.IO
Imports System.Net
Imports System.Net.Mail

''' <summary>One outgoing message, channel-agnostic. AttachmentPath is used by Email.</summary>
Public NotInheritable Class OutboundMessage
    ''' <summary>
    ''' Send rejects a blank recipient, or one that fails InputRules.IsEmail, before any send is
    ''' attempted, so the SMTP call only ever gets one checked address.
    ''' </summary>
    Public Property Recipient As String
    Public Property Subject As String
    Public Property Body As String
    ''' <summary>
    ''' The file is attached only when the path is non-empty and File.Exists is true; otherwise
    ''' the message still goes out, just without the attachment.
    ''' </summary>
    Public Property AttachmentPath As String
End Class

''' <summary>
''' Sends mail through plain SMTP (System.Net.Mail) — no external library. Email is the reliable,
''' richly-attachable channel: a statement PDF or receipt carries the whole data set.
''' </summary>
Public Class EmailService
    Implements IMessageProvider

    ''' <summary>Test seam: replaces the actual SMTP send (Config, Message). Returns null/empty on
    ''' success, an error message on failure.</summary>
    Public Shared Property SendFunc As Func(Of AppConfig, OutboundMessage, String)

    ''' <summary>
    ''' Supplies host, port, SSL flag, from address and credentials; if it is Nothing,
    ''' IsConfigured is False and every Send returns the not-set-up failure.
    ''' </summary>
    Private ReadOnly _config As AppConfig

    Public Sub New(config As AppConfig)
        _config = config
    End Sub

    Public ReadOnly Property Channel As String Implements IMessageProvider.Channel
        Get
            Return "Email"
        End Get
    End Property

    ''' <summary>True when there is enough config to attempt a send (host + from address). Needs
    ''' no live connection.</summary>
    Public Function IsConfigured() As Boolean Implements IMessageProvider.IsConfigured
        ' Only checks that the host and from address are present; port, credentials and
        ' whether the server can be reached are not checked here.
        Return _config IsNot Nothing AndAlso
               Not String.IsNullOrWhiteSpace(_config.SmtpHost) AndAlso
               Not String.IsNullOrWhiteSpace(_config.SmtpFromAddress)
    End Function

    ''' <summary>Sends one message. Offline-safe: a missing config or a bad recipient returns a
    ''' failed result without touching the network; a transport failure is captured in the result
    ''' rather than thrown.</summary>
    Public Function Send(message As OutboundMessage) As SendResult Implements IMessageProvider.Send
        ' The checks run in this order, so missing setup is reported ahead of any problem with
        ' the recipient.
        If Not IsConfigured() Then
            Return SendResult.Failed("Email is not set up. Enter the SMTP settings under Settings first.")
        End If
        If message Is Nothing OrElse String.IsNullOrWhiteSpace(message.Recipient) Then
            Return SendResult.Failed("No recipient email address.")
        End If
        If Not InputRules.IsEmail(message.Recipient) Then
            Return SendResult.Failed("'" & message.Recipient & "' is not a valid email address.")
        End If
        Try
            Dim failure As String
            ' Being Shared, a SendFunc that is set replaces RealSend for every EmailService
            ' instance and receives the same config and message.
            If SendFunc IsNot Nothing Then
                failure = SendFunc.Invoke(_config, message)
            Else
                failure = RealSend(message)
            End If
            ' Nothing or an empty string means success; any other text becomes the failure
            ' detail.
            If String.IsNullOrEmpty(failure) Then Return SendResult.Sent()
            Return SendResult.Failed(failure)
        Catch ex As Exception
            ' Only exceptions thrown by SendFunc reach here, because RealSend turns its own
            ' exceptions into returned text.
            Return SendResult.Failed(ShortError(ex))
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing on success or error text on failure; any exception becomes a string, so
    ''' callers only ever test the return value.
    ''' </summary>
    Private Function RealSend(message As OutboundMessage) As String
        Try
            Using mail As New MailMessage()
                ' Only a non-blank from address is guaranteed by this point; if MailAddress
                ' rejects it, the outer Catch returns the exception text.
                mail.From = New MailAddress(_config.SmtpFromAddress)
                mail.To.Add(message.Recipient)
                mail.Subject = If(message.Subject, "")
                mail.Body = If(message.Body, "")

                ' Declared outside the inner Try so that Finally disposes the attachment and
                ' releases the file even when building SmtpClient or sending throws.
                Dim attachment As Attachment = Nothing
                Try
                    If Not String.IsNullOrEmpty(message.AttachmentPath) AndAlso File.Exists(message.AttachmentPath) Then
                        attachment = New Attachment(message.AttachmentPath)
                        mail.Attachments.Add(attachment)
                    End If

                    Using client As New SmtpClient(_config.SmtpHost, _config.SmtpPort)
                        client.EnableSsl = _config.SmtpUseSsl
                        ' With a blank username no credentials are set. Otherwise the stored
                        ' encrypted password is decrypted only here, at send time.
                        If Not String.IsNullOrWhiteSpace(_config.SmtpUsername) Then
                            client.Credentials = New NetworkCredential(
                                _config.SmtpUsername, ConfigService.UnprotectPassword(_config.SmtpEncryptedPassword))
                        End If
                        client.Send(mail)
                    End Using
                Finally
                    If attachment IsNot Nothing Then attachment.Dispose()
                End Try
            End Using
            Return Nothing
        Catch ex As SmtpException
            ' Prefixes the StatusCode enum name. For example, a MailboxUnavailable status
            ' gives "SMTP MailboxUnavailable: " followed by the message.
            Return "SMTP " & ex.StatusCode.ToString() & ": " & ShortError(ex)
        Catch ex As Exception
            Return ShortError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Adds one level of inner exception only. An outer message "A" with an inner message "B"
    ''' yields "A (B)", and deeper inner exceptions are dropped.
    ''' </summary>
    Private Shared Function ShortError(ex As Exception) As String
        Dim msg As String = ex.Message
        If ex.InnerException IsNot Nothing Then
            msg &= " (" & ex.InnerException.Message & ")"
        End If
        Return msg
    End Function
End Class
