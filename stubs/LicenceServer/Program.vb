' LicenceServer: a stand-in for the product's licence server (activate.php, deactivate.php,
' heartbeat.php under LicenseProductProfile.ApiBaseUrl), for local runs and tests. It REFUSES
' EVERY REQUEST: it never hands out a licence package or a signature. Each request is logged to
' stdout and appended to a log file.
'
' Usage:  mono LicenceServer.exe [port] [logfile]
'   port     default 8787; listens on http://127.0.0.1:<port>/ only (loopback).
'   logfile  default: env LICENCE_STUB_LOG, else licence-server.log in the current folder.
'
' Refusal envelope, as ServerActivationClient.Parse and HeartbeatClient read it:
'   {"success":false,"error_code":"LICENCE_NOT_FOUND","licence_status":"unknown","message":"..."}
' LICENCE_NOT_FOUND is the code for an unknown licence; the client shows
' LicenseErrorMap.Message("LICENCE_NOT_FOUND") (or the profile's NoLicenceText when set).
' ACTIVATION_NOT_FOUND is deliberately NOT used for deactivate.php: the app treats it as
' "already released" (success-equivalent) and clears the local licence.
Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Module Program
    Const RefusalCode As String = "LICENCE_NOT_FOUND"
    Const RefusalMessage As String = "Licence stand-in: this licence number is not known to this server. Every request is refused."
    ReadOnly Endpoints As String() = {"activate.php", "deactivate.php", "heartbeat.php"}
    Private _logPath As String

    Function Main(args As String()) As Integer
        Dim port As Integer = 8787
        If args.Length > 0 AndAlso Not Integer.TryParse(args(0), port) Then
            Console.Error.WriteLine("usage: LicenceServer.exe [port] [logfile]")
            Return 2
        End If
        _logPath = If(args.Length > 1, args(1), Environment.GetEnvironmentVariable("LICENCE_STUB_LOG"))
        If String.IsNullOrEmpty(_logPath) Then _logPath = "licence-server.log"
        _logPath = Path.GetFullPath(_logPath)

        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        Try
            listener.Start()
        Catch ex As Exception ' HttpListenerException on .NET, SocketException on Mono
            Console.Error.WriteLine("cannot listen on 127.0.0.1:" & port & ": " & ex.Message)
            Return 1
        End Try
        Log("started on http://127.0.0.1:" & port & "/ (refuses everything), log " & _logPath)
        While listener.IsListening
            Dim ctx As HttpListenerContext
            Try
                ctx = listener.GetContext()
            Catch ex As Exception
                Log("listener stopped: " & ex.Message)
                Exit While
            End Try
            Try
                Handle(ctx)
            Catch ex As Exception
                Log("error handling request: " & ex.Message)
                Try : ctx.Response.Abort() : Catch : End Try
            End Try
        End While
        Return 0
    End Function

    Private Sub Handle(ctx As HttpListenerContext)
        Dim req = ctx.Request
        Dim body As String
        Using sr As New StreamReader(req.InputStream, Encoding.UTF8)
            body = sr.ReadToEnd()
        End Using
        Dim path As String = req.Url.AbsolutePath
        Dim endpoint As String = path.Substring(path.LastIndexOf("/"c) + 1).ToLowerInvariant()

        Dim licence As String = "(empty body)"
        If Not String.IsNullOrWhiteSpace(body) Then
            Try
                Dim tok = JObject.Parse(body)("licence_number")
                licence = If(tok Is Nothing, "(none)", tok.ToString())
            Catch
                licence = "(body is not a JSON object)"
            End Try
        End If
        Log(req.HttpMethod & " " & path & " endpoint=" & endpoint & " licence_number=" & licence &
            " user_agent=" & req.UserAgent & " body=" & body)

        Dim status As Integer = 200
        Dim reply As New JObject(New JProperty("success", False))
        If Not String.Equals(req.HttpMethod, "POST", StringComparison.OrdinalIgnoreCase) Then
            status = 405
            reply("error_code") = "METHOD_NOT_ALLOWED"
            reply("message") = "Only POST is accepted."
        ElseIf Array.IndexOf(Endpoints, endpoint) < 0 Then
            status = 404
            reply("error_code") = "SERVER_ERROR"
            reply("message") = "Unknown endpoint: " & path
        Else
            reply("error_code") = RefusalCode
            reply("licence_status") = "unknown"
            reply("message") = RefusalMessage
        End If

        Dim text = reply.ToString(Formatting.None)
        Dim bytes = New UTF8Encoding(False).GetBytes(text)
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = "application/json; charset=utf-8"
        ctx.Response.ContentLength64 = bytes.Length
        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
        ctx.Response.OutputStream.Close()
        Log("  -> " & status & " " & text)
    End Sub

    Private Sub Log(line As String)
        Dim stamped = DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss.fff") & "Z " & line
        Console.WriteLine(stamped)
        Try
            File.AppendAllText(_logPath, stamped & Environment.NewLine, New UTF8Encoding(False))
        Catch ex As Exception
            Console.Error.WriteLine("cannot write log " & _logPath & ": " & ex.Message)
        End Try
    End Sub
End Module
