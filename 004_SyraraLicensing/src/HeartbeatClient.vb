Imports Newtonsoft.Json.Linq

'The heartbeat. An install checks in at most once every MinHoursBetweenBeats hours; it is
'suppressed if a beat was already recorded within that window. Best-effort and silent: a network
'failure never breaks the app — the attempt is recorded as "unreachable".
'Request: {product_code, licence_number, edition_code, machine_fingerprint_hash,
'database_mode, app_version}. Response may carry status fields ("licence_status",
'"updates_status", "support_status") — recorded for the licence owner's information only, never
'gating.

''' <summary>Persistence for heartbeat bookkeeping, so this client never touches a connection.</summary>
Public Interface IHeartbeatSink
    ''' <summary>UTC time of the most recent recorded/attempted beat, or Nothing if never.</summary>
    Function LastBeatUtc() As DateTime?
    ''' <summary>Record that a beat was attempted. advisory is a short "key=value; …" string for the
    ''' owner-only audit trail. userId/actorName identify the acting session.</summary>
    Sub RecordBeat(licenceNumber As String, advisory As String, userId As Long?, actorName As String)
End Interface

''' <summary>Posts the heartbeat and records it through an <see cref="IHeartbeatSink"/>.</summary>
Public Class HeartbeatClient
    ''' <summary>
    ''' At 23 hours rather than 24, a beat made slightly earlier each day still goes out: a last
    ''' beat at 09:00 makes 08:30 the next day due, since 23.5 is at least 23.
    ''' </summary>
    Public Const MinHoursBetweenBeats As Integer = 23

    ''' <summary>
    ''' Holds the only heartbeat state: the last-beat time comes from it and each attempt is written
    ''' back to it, so this class keeps nothing between calls.
    ''' </summary>
    Private ReadOnly _sink As IHeartbeatSink
    Private ReadOnly _transport As ILicenseTransport
    Private ReadOnly _productCode As String
    Public Property ApiBaseUrl As String

    ''' <param name="profile">Optional product profile — defaults to the process-wide
    ''' <see cref="LicenseProductProfile.Current"/>.</param>
    Public Sub New(sink As IHeartbeatSink, Optional transport As ILicenseTransport = Nothing, Optional profile As LicenseProductProfile = Nothing)
        _sink = sink
        _transport = If(transport, New HttpLicenseTransport(15000))
        Dim p = If(profile, LicenseProductProfile.Current)
        _productCode = If(p Is Nothing, "", p.ProductCode)
        ApiBaseUrl = If(p Is Nothing, "", p.ApiBaseUrl)
    End Sub

    ''' <summary>Pure rule, testable without a database: a beat is due when there has never been one,
    ''' or the last one is at least minHours old.</summary>
    Public Shared Function ShouldBeat(lastBeatUtc As DateTime?, nowUtc As DateTime,
                                      Optional minHours As Integer = MinHoursBetweenBeats) As Boolean
        ' No recorded beat means the first call is always due.
        If Not lastBeatUtc.HasValue Then Return True
        ' A last beat stamped later than nowUtc gives negative hours and stays suppressed until 23
        ' hours past that stamp.
        Return (nowUtc - lastBeatUtc.Value).TotalHours >= minHours
    End Function

    Public Function LastBeatUtc() As DateTime?
        Return _sink.LastBeatUtc()
    End Function

    ''' <summary>Post the beat if due. Silent — every network/JSON failure is swallowed. Returns True
    ''' when a beat was attempted and recorded, False when suppressed (too early).</summary>
    Public Function BeatIfDue(licenceNumber As String, editionCode As String, machineFingerprint As String,
                              appVersion As String, userId As Long?, actorName As String,
                              Optional databaseMode As String = "") As Boolean
        ' The window is checked against the sink's time before any network work, so a suppressed
        ' call costs no request.
        If Not ShouldBeat(LastBeatUtc(), DateTime.UtcNow, MinHoursBetweenBeats) Then Return False

        Dim advisory As String
        Try
            ' Request building, posting and parsing all sit inside the Try, so any failure among
            ' them, including a reply that is not a JSON object, records "unreachable".
            Dim request = New JObject(
                New JProperty("product_code", _productCode),
                New JProperty("licence_number", If(licenceNumber, "")),
                New JProperty("edition_code", If(editionCode, "")),
                New JProperty("machine_fingerprint_hash", If(machineFingerprint, "")),
                New JProperty("database_mode", If(databaseMode, "")),
                New JProperty("app_version", If(appVersion, ""))
            ).ToString(Newtonsoft.Json.Formatting.None)
            Dim body = _transport.Post(ApiBaseUrl & "/heartbeat.php", request)
            Dim root = JObject.Parse(body)
            advisory = HeartbeatAdvisory(root)
        Catch
            ' Silent — network/JSON failure must never break the app.
            advisory = "unreachable"
        End Try
        ' RecordBeat runs for both outcomes and is outside the Try, so an exception from the sink
        ' reaches the caller; licenceNumber is passed as given, not defaulted to "".
        _sink.RecordBeat(licenceNumber, advisory, userId, actorName)
        Return True
    End Function

    ''' <summary>Whether the server acknowledged the beat, plus the status fields it may send
    ''' (licence_status, support_status, updates_status). Recorded for the owner's information only —
    ''' never gating.</summary>
    Private Shared Function HeartbeatAdvisory(root As Newtonsoft.Json.Linq.JObject) As String
        ' A missing or null success field keeps the default of True below, so a reply without it
        ' is recorded as acknowledged.
        If root Is Nothing Then Return "acknowledged"
        Dim success As Boolean = True
        Dim successToken = root("success")
        If successToken IsNot Nothing AndAlso successToken.Type <> Newtonsoft.Json.Linq.JTokenType.Null Then
            If successToken.Type = Newtonsoft.Json.Linq.JTokenType.Boolean Then
                success = successToken.Value(Of Boolean)()
            Else
                ' TryParse sets success to False when the text does not parse, so a value such as
                ' "yes" records "declined".
                Boolean.TryParse(successToken.ToString(), success)
            End If
        End If
        Dim parts As New System.Collections.Generic.List(Of String)
        parts.Add(If(success, "acknowledged", "declined"))
        ' The keys are checked in this fixed order, so the advisory text is stable across beats.
        For Each key In {"licence_status", "support_status", "updates_status"}
            Dim token = root(key)
            If token IsNot Nothing AndAlso token.Type <> Newtonsoft.Json.Linq.JTokenType.Null Then
                Dim text As String = If(token.Type = Newtonsoft.Json.Linq.JTokenType.String,
                                        token.Value(Of String)(),
                                        token.ToString(Newtonsoft.Json.Formatting.None))
                ' Empty values are skipped; for example
                ' {"success":false,"licence_status":"suspended"} yields "declined;
                ' licence_status=suspended".
                If Not String.IsNullOrEmpty(text) Then parts.Add(key & "=" & text)
            End If
        Next
        Return String.Join("; ", parts)
    End Function
End Class
