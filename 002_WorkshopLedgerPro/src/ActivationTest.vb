Imports Syrara.Licensing

''' <summary>Div Ka — the <b>online activation + heartbeat client logic AND the server's
''' contract</b>, both against <b>local fakes</b> so the network is never touched. Covers: the
''' activate response mapping (package-binding on the <i>whole</i> <c>licence_package</c>,
''' [D-3b]), every server error surfacing as its frozen message (CONTRACT.md §7), the
''' deactivate acknowledgement, the throttle decision, and the <b>heartbeat event log
''' through the live IHeartbeatSink</b>.</summary>
Public NotInheritable Class ActivationTest
    Inherits TestSuiteBase

    ''' <summary>A fake <see cref="ILicenseTransport"/>: returns a canned body, no network.</summary>
    Private NotInheritable Class FakeTransport
        Implements ILicenseTransport
        ''' <summary>
        ''' Canned JSON returned for every post. The test rewrites it between calls, so each call
        ''' sees the latest assignment.
        ''' </summary>
        Public Response As String = ""
        ''' <summary>
        ''' When True, Post throws before returning, which the client must handle as a network
        ''' failure.
        ''' </summary>
        Public FailNetwork As Boolean = False
        ''' <summary>
        ''' The increment runs before the failure throw, so failed posts are counted too.
        ''' </summary>
        Public Calls As Integer = 0
        ''' <summary>
        ''' The url and body are ignored, so these checks cover only how responses are mapped, not
        ''' what the client sends.
        ''' </summary>
        Public Function Post(url As String, jsonBody As String) As String Implements ILicenseTransport.Post
            Calls += 1
            If FailNetwork Then Throw New Exception("network down")
            Return Response
        End Function
    End Class

    Public Overrides ReadOnly Property Name As String
        Get
            Return "Activation"
        End Get
    End Property

    ''' <summary>
    ''' One FakeTransport and one client serve all the activate and deactivate checks; only Response
    ''' and FailNetwork change between calls. Migration is needed only for the heartbeat sink at the
    ''' end.
    ''' </summary>
    Protected Overrides Sub RunChecks(provider As IDbProvider)
        Call New MigrationRunner(provider).Run()

        ' ---- activate: the v3.2 contract mapping ----
        Dim transport As New FakeTransport()
        Dim client As New ActivationClient(transport)
        ' An empty header object is enough: the success check looks only for the header key in the
        ' re-serialised package text.
        transport.Response = "{""success"":true,""licence_package"":{""header"":{}}," &
                             """update_available"":true,""latest_version"":""2.0""}"
        Dim good As ActivationResult = client.Activate("WLP-LIC-1", "ACT-WLP-1111111111111111", "fp", "SQLite", "1.0")
        Check(good.Success AndAlso good.SignedPackageText.Contains("header"),
            "activate: success=true returns the licence_package re-serialised to the signed package")
        Check(good.UpdateAvailable AndAlso good.LatestVersion = "2.0",
            "activate: check-update fields (update_available / latest_version) are surfaced")

        ' success=true WITHOUT a package -> fail closed ([D-3b] package-binding).
        transport.Response = "{""success"":true}"
        ' The same success flag without licence_package must fail with the client's own
        ' INVALID_LICENCE_PACKAGE code, since the body carries no error code.
        Dim noPkg As ActivationResult = client.Activate("WLP-LIC-1", "ACT-WLP-1111111111111111", "fp", "SQLite", "1.0")
        Check(Not noPkg.Success AndAlso noPkg.ErrorCode = "INVALID_LICENCE_PACKAGE",
            "activate: success=true with no licence_package -> INVALID_LICENCE_PACKAGE")

        ' A server error_code is carried through and mapped to its FROZEN friendly message.
        transport.Response = "{""success"":false,""error_code"":""LICENCE_NOT_FOUND""}"
        Dim notFound As ActivationResult = client.Activate("WLP-LIC-X", "ACT-WLP-1111111111111111", "fp", "SQLite", "1.0")
        Check(Not notFound.Success AndAlso notFound.ErrorCode = "LICENCE_NOT_FOUND",
            "activate: server error_code is carried through")
        ' The expected text comes from LicenseErrorMap, because the server body carries only a
        ' code and no message.
        Check(notFound.Message = LicenseErrorMap.Message("LICENCE_NOT_FOUND"),
            "activate: the error maps to the frozen friendly message")

        ' ---- INVALID_ACTIVATION_CODE (server v3.2) -> the wrong/omitted code message ----
        transport.Response = "{""success"":false,""error_code"":""INVALID_ACTIVATION_CODE""}"
        ' The empty activation code does not drive the outcome; the fake ignores the request, so
        ' the canned body alone decides it.
        Dim badCode As ActivationResult = client.Activate("WLP-LIC-1", "", "fp", "SQLite", "1.0")
        Check(Not badCode.Success AndAlso badCode.ErrorCode = "INVALID_ACTIVATION_CODE",
            "activate: a wrong/omitted activation code -> INVALID_ACTIVATION_CODE")
        Check(badCode.Message = LicenseErrorMap.Message("INVALID_ACTIVATION_CODE") AndAlso badCode.Message.Length > 0,
            "activate: INVALID_ACTIVATION_CODE has a friendly mapped message")

        ' ---- deactivate: a bare success is acknowledged ----
        transport.Response = "{""success"":true}"
        ' The last argument is an empty string; a body with only success=true must count as a
        ' successful release.
        Dim released As ActivationResult = client.Deactivate("WLP-LIC-1", "ACT-WLP-1111111111111111", "fp", "")
        Check(released.Success, "deactivate: a bare success=true is acknowledged -- a release returns no licence package")

        ' The deactivate relaxation must NOT leak into activate: same body still fails closed.
        transport.Response = "{""success"":true}"
        ' Order matters: this runs after Deactivate accepted the same body, showing that the
        ' client keeps no state that loosens Activate.
        Dim activateStillStrict As ActivationResult = client.Activate("WLP-LIC-1", "ACT-WLP-1111111111111111", "fp", "SQLite", "1.0")
        Check(Not activateStillStrict.Success AndAlso activateStillStrict.ErrorCode = "INVALID_LICENCE_PACKAGE",
            "activate: a success WITHOUT a licence package still fails -- the deactivate relaxation did not leak to activation")

        ' The app must start OFFLINE: a network failure is a structured result, never a throw.
        transport.FailNetwork = True
        ' Post now throws, and the client must turn that into a result carrying SERVER_ERROR.
        ' FailNetwork is reset straight after so the flag does not leak into later calls.
        Dim offline As ActivationResult = client.Activate("WLP-LIC-1", "ACT-WLP-1111111111111111", "fp", "SQLite", "1.0")
        Check(Not offline.Success AndAlso offline.ErrorCode = "SERVER_ERROR",
            "activate: a network failure yields SERVER_ERROR (no unhandled throw)")
        transport.FailNetwork = False

        ' ---- the throttle decision ----
        Check(HeartbeatClient.ShouldBeat(Nothing, DateTime.UtcNow, 23), "heartbeat: never-beaten -> due")
        ' The third argument is a 23-hour window: 1 hour since the last beat is inside it
        ' (throttled), 25 hours is outside it (due). Nothing means there has been no beat yet.
        Check(Not HeartbeatClient.ShouldBeat(DateTime.UtcNow.AddHours(-1), DateTime.UtcNow, 23),
            "heartbeat: beaten 1h ago -> throttled")
        Check(HeartbeatClient.ShouldBeat(DateTime.UtcNow.AddHours(-25), DateTime.UtcNow, 23),
            "heartbeat: beaten 25h ago -> due")

        ' ---- [T1] the heartbeat EVENT LOG, exercised through the LIVE sink ----
        ' The heartbeat client writes ONLY through IHeartbeatSink — here the REAL WLP sink against
        ' a migrated database — so a sink/contract drift breaks this at build. The transport is a
        ' fake, never the network.
        Dim beatTransport As New FakeTransport() With {.Response = "{""success"":true,""licence_status"":""active"",""support_status"":""current"",""updates_status"":""current""}"}
        ' The beat is logged with no local user id and the "system" display name.
        Dim beater As New HeartbeatClient(New Licensing.WlpHeartbeatSink(provider), beatTransport)
        ' Counting before and after keeps the check independent of any Heartbeat rows already in
        ' the table.
        Dim beatsBefore As Integer = Convert.ToInt32(provider.ExecuteScalar(
            "SELECT COUNT(*) FROM tblLicenceEvents WHERE EventType = @a", "Heartbeat"))
        ' The first call on this client has no earlier beat, so it is due; True means a beat was
        ' attempted.
        Check(beater.BeatIfDue("WLP-LIC-1", "PROFESSIONAL", "fp", "1.0", Nothing, "system", ""),
            "heartbeat: first BeatIfDue is due and attempted")
        Dim beatsAfter As Integer = Convert.ToInt32(provider.ExecuteScalar(
            "SELECT COUNT(*) FROM tblLicenceEvents WHERE EventType = @a", "Heartbeat"))
        Check(beatsAfter = beatsBefore + 1, "heartbeat: the beat is logged to tblLicenceEvents")
        ' A second beat the same day is throttled — and throttled writes NO event row.
        Check(Not beater.BeatIfDue("WLP-LIC-1", "PROFESSIONAL", "fp", "1.0", Nothing, "system", ""),
            "heartbeat: a second BeatIfDue the same day is throttled")
        ' The count taken after the throttled call must equal beatsAfter.
        Check(Convert.ToInt32(provider.ExecuteScalar(
              "SELECT COUNT(*) FROM tblLicenceEvents WHERE EventType = @a", "Heartbeat")) = beatsAfter,
            "heartbeat: the throttled beat writes no new row")
    End Sub

End Class
