Imports System
Imports System.IO
Imports System.Net
Imports System.Text

''' <summary>
''' Default <see cref="ILicenseTransport"/>: a synchronous POST over
''' <see cref="HttpWebRequest"/>. Application/JSON content type, Accept
''' JSON, body written and read as UTF-8. The user agent comes from the
''' bound product profile.
'''
''' <c>System.Net.ServicePointManager.SecurityProtocol</c> is not set
''' here; that policy is left to the <b>host application</b>.
'''
''' An HTTP error that surfaces as a <see cref="WebException"/> with a
''' non-null <c>Response</c> and a non-blank body is <i>returned</i> to
''' the caller as text so its JSON error parser can classify it.
''' Errors without an HTTP response (DNS failure, refused connection,
''' timeout) or with a blank body re-raise.
''' </summary>
Public Class HttpLicenseTransport
    Implements ILicenseTransport

    ''' <summary>
    ''' Applied to HttpWebRequest.Timeout, which covers both getting the request stream and
    ''' getting the response.
    ''' </summary>
    Private ReadOnly _timeoutMs As Integer

    ''' <summary>timeoutMs = the HttpWebRequest timeout, 15000 ms by default.</summary>
    Public Sub New(Optional ByVal timeoutMs As Integer = 15000)
        _timeoutMs = timeoutMs
    End Sub

    Public Function Post(ByVal url As String, ByVal jsonBody As String) As String Implements ILicenseTransport.Post
        ' The cast throws InvalidCastException for a non-HTTP scheme, because
        ' WebRequest.Create returns a different request type for it.
        Dim req = CType(WebRequest.Create(url), HttpWebRequest)
        req.Method = "POST"
        req.ContentType = "application/json"
        req.Accept = "application/json"
        req.Timeout = _timeoutMs
        ' The profile is read on every call, so the currently bound product's user agent is
        ' sent.
        Dim prod = LicenseProductProfile.Current
        req.UserAgent = If(prod IsNot Nothing AndAlso Not String.IsNullOrEmpty(prod.UserAgent),
                           prod.UserAgent, "Syrara.Licensing")

        ' Write only UTF-8 bytes (no byte-order mark) for the request body.
        Dim bytes = Encoding.UTF8.GetBytes(If(jsonBody, ""))
        ' ContentLength must be set before GetRequestStream, because the headers are fixed
        ' once the stream is opened.
        req.ContentLength = bytes.Length
        ' Disposing the stream completes the body before GetResponse is called.
        Using rs = req.GetRequestStream()
            rs.Write(bytes, 0, bytes.Length)
        End Using

        ' Read the response body as UTF-8.  A non-2xx response still
        ' carries a JSON error envelope; HttpWebRequest raises
        ' WebException for those, but the body is recoverable via
        ' ex.Response and is returned so the caller can classify it.
        Try
            Using resp = CType(req.GetResponse(), HttpWebResponse)
                Return ReadBody(resp)
            End Using
        Catch ex As WebException
            Dim errorResp = TryCast(ex.Response, HttpWebResponse)
            ' No response means a transport-level failure, and the bare Throw rethrows the
            ' original WebException with its stack.
            If errorResp Is Nothing Then Throw
            Using errorResp
                Dim body = ReadBody(errorResp)
                ' A throw inside the Using block still disposes the error response first.
                If String.IsNullOrWhiteSpace(body) Then Throw
                Return body
            End Using
        End Try
    End Function

    Private Shared Function ReadBody(ByVal resp As HttpWebResponse) As String
        Dim stream = resp.GetResponseStream()
        ' Returns empty text when there is no stream; on the error path that empty body leads
        ' to the rethrow.
        If stream Is Nothing Then Return ""
        ' The reader owns the response stream and closes it.
        Using sr As New StreamReader(stream, Encoding.UTF8)
            Return sr.ReadToEnd()
        End Using
    End Function
End Class
