Imports System
Imports Newtonsoft.Json.Linq

'The client-side activation client for the licence server. First-run activation and deliberate
'deactivation are the moments an install contacts the server. Network calls sit behind
'ILicenseTransport, so a test can substitute a canned transport with no network at all.
'Every failure is mapped to a user-facing plain-English line via LicenseErrorMap.

''' <summary>Minimal network seam for the licence-server clients. Tests can supply a canned
''' transport so nothing goes near the network.</summary>
Public Interface ILicenseTransport
    ''' <summary>POST jsonBody to url and return the raw response body. Throws on any
    ''' transport/HTTP failure — callers translate that into a plain-English error.</summary>
    Function Post(url As String, jsonBody As String) As String
End Interface

''' <summary>Activates / deactivates a licence against the server and translates every response
''' (or failure) into a plain-English <see cref="ActivationResult"/>.</summary>
Public Class ActivationClient
    ''' <summary>
    ''' The only route to the network: both Activate and Deactivate call Post on it and turn any
    ''' exception it throws into a SERVER_ERROR result, so a transport failure never escapes to the
    ''' caller.
    ''' </summary>
    Private ReadOnly _transport As ILicenseTransport
    ''' <summary>
    ''' Sent as product_code on every request; it stays an empty string when no profile resolves,
    ''' and requests are still sent in that case.
    ''' </summary>
    Private ReadOnly _productCode As String

    ''' <summary>Base URL of the licence server's API. Resolved from the <see cref="LicenseProductProfile"/>
    ''' this process runs under, or empty when there is none.</summary>
    Public Property ApiBaseUrl As String

    ''' <param name="transport">Optional network seam — defaults to <see cref="HttpLicenseTransport"/>
    ''' with a 15-second timeout; tests pass a canned one.</param>
    ''' <param name="profile">Optional product profile — defaults to the process-wide
    ''' <see cref="LicenseProductProfile.Current"/>.</param>
    Public Sub New(Optional transport As ILicenseTransport = Nothing, Optional profile As LicenseProductProfile = Nothing)
        ' A transport passed in is used as is; only Nothing falls back to the HTTP transport.
        Me._transport = If(transport, New HttpLicenseTransport(15000))
        ' An explicit profile wins over the process-wide one; when both are Nothing, the product
        ' code and ApiBaseUrl are empty, so the request URL is just "/activate.php" or
        ' "/deactivate.php".
        Dim p = If(profile, LicenseProductProfile.Current)
        Me._productCode = If(p Is Nothing, "", p.ProductCode)
        Me.ApiBaseUrl = If(p Is Nothing, "", p.ApiBaseUrl)
    End Sub

    ''' <summary>Bind the licence to this machine (<c>POST activate.php</c>). Request is
    ''' <c>{product_code, licence_number, activation_code, machine_fingerprint_hash,
    ''' database_mode_requested, app_version}</c>. A successful reply carries the
    ''' <c>licence_package</c>; a failure carries an <c>error_code</c> which is turned
    ''' into the friendly line. A transport exception is mapped to SERVER_ERROR.</summary>
    Public Function Activate(licenceNumber As String,
                              activationCode As String,
                              machineFingerprintHash As String,
                              databaseModeRequested As String,
                              appVersion As String) As ActivationResult
        ' If(x, "") only replaces Nothing, so an empty argument is sent as an empty string, and
        ' only a Nothing database mode becomes "SQLite"; the body is serialised compact, with no
        ' whitespace.
        Dim request As String = New JObject(
            New JProperty("product_code", _productCode),
            New JProperty("licence_number", If(licenceNumber, "")),
            New JProperty("activation_code", If(activationCode, "")),
            New JProperty("machine_fingerprint_hash", If(machineFingerprintHash, "")),
            New JProperty("database_mode_requested", If(databaseModeRequested, "SQLite")),
            New JProperty("app_version", If(appVersion, ""))
        ).ToString(Newtonsoft.Json.Formatting.None)

        Dim body As String
        Try
            body = _transport.Post(ApiBaseUrl & "/activate.php", request)
        Catch ex As Exception
            ' The exception text becomes the bracketed detail, so the result reads as the
            ' SERVER_ERROR line followed by "(" + ex.Message + ")".
            Return Fail("SERVER_ERROR", ex.Message)
        End Try

        ' Activation requires a package, so a success reply without one becomes an
        ' INVALID_LICENCE_PACKAGE failure.
        Return Parse(body, requirePackage:=True)
    End Function

    ''' <summary>Release this computer's activation (<c>POST deactivate.php</c>). Request is
    ''' <c>{product_code, licence_number, activation_code, machine_fingerprint_hash, reason?}</c>.
    ''' No <c>licence_package</c> on the reply, so it must not be required. A transport
    ''' exception collapses to SERVER_ERROR — a failed deactivation must never look like a success.</summary>
    Public Function Deactivate(licenceNumber As String,
                                activationCode As String,
                                machineFingerprintHash As String,
                                Optional reason As String = "") As ActivationResult
        Dim req As New JObject(
            New JProperty("product_code", _productCode),
            New JProperty("licence_number", If(licenceNumber, "")),
            New JProperty("activation_code", If(activationCode, "")),
            New JProperty("machine_fingerprint_hash", If(machineFingerprintHash, ""))
        )
        ' The reason key is left out entirely when blank or whitespace, and any surrounding spaces
        ' are trimmed before sending.
        If Not String.IsNullOrWhiteSpace(reason) Then req("reason") = reason.Trim()
        Dim request As String = req.ToString(Newtonsoft.Json.Formatting.None)

        Dim body As String
        Try
            body = _transport.Post(ApiBaseUrl & "/deactivate.php", request)
        Catch ex As Exception
            Return Fail("SERVER_ERROR", ex.Message)
        End Try

        ' A deactivation success normally carries no package, so Parse reports it with the message
        ' "Done." rather than refusing it.
        Return Parse(body, requirePackage:=False)
    End Function

    ''' <summary>Translate a JSON response into an <see cref="ActivationResult"/>. Public so the
    ''' mapping is testable on canned bodies. requirePackage=True for activate (a success without a
    ''' licence_package is refused); False for deactivate.</summary>
    Public Function Parse(response As String, Optional requirePackage As Boolean = True) As ActivationResult
        Dim obj As JObject
        Try
            ' Any body that is not a JSON object, including one that is empty or malformed, lands
            ' in the catch below.
            obj = JObject.Parse(response)
        Catch ex As Exception
            ' The parser's own exception text is dropped; the fixed sentence is used as the detail
            ' instead.
            Return Fail("SERVER_ERROR", "The server returned an unreadable response.")
        End Try

        ' These update fields are kept on both the success path and the error_code refusal path,
        ' but the Fail paths build a fresh result without them.
        Dim result As New ActivationResult() With {
            .UpdateAvailable = ReadBool(obj, "update_available"),
            .LatestVersion = Tok(obj, "latest_version")
        }

        ' Only a JSON true or a string that Boolean.TryParse accepts counts as success; a numeric
        ' 1 or a missing field reads as failure.
        If ReadBool(obj, "success") Then
            Dim pkgToken = obj("licence_package")
            ' An explicit JSON null is treated the same as a missing licence_package.
            Dim hasPkg = pkgToken IsNot Nothing AndAlso pkgToken.Type <> JTokenType.Null
            If requirePackage AndAlso Not hasPkg Then
                Return Fail("INVALID_LICENCE_PACKAGE", "The server did not return a licence package.")
            End If
            If hasPkg Then
                ' The package is stored as the compact JSON text of the token, so the exact
                ' structure the server sent is kept for later verification.
                result.SignedPackageText = pkgToken.ToString(Newtonsoft.Json.Formatting.None)
            End If
            result.Success = True
            ' "Activated." versus "Done." is chosen only by whether a package came back, not by
            ' which call was made.
            result.Message = If(hasPkg, "Activated.", "Done.")
            Return result
        End If

        ' Failure — the error_code; compose a specific user-facing sentence from it:
        ' the base line the map gives, widened with the server's fields (the activation
        ' limit when it was reached, the licence status when it isn't active).
        Dim code = Tok(obj, "error_code")
        ' A missing, null or empty error_code is reported as SERVER_ERROR, so a refusal always
        ' carries a code.
        If String.IsNullOrEmpty(code) Then code = "SERVER_ERROR"
        result.Success = False
        result.ErrorCode = code
        result.LicenceStatus = Tok(obj, "licence_status")
        Dim alToken = obj("activation_limit")
        If alToken IsNot Nothing AndAlso alToken.Type <> JTokenType.Null Then
            Dim al As Integer
            ' The limit is accepted as a JSON integer or as a numeric string such as "3"; a
            ' fractional or non-numeric value leaves ActivationLimit unset instead of failing the
            ' parse.
            If Integer.TryParse(alToken.ToString(), al) Then result.ActivationLimit = al
        End If
        result.Message = ComposeRefusal(code, result)
        Return result
    End Function

    ''' <summary>The server's specific explanation, built from LicenseErrorMap's base line plus the
    ''' detail the response carries (activation limit on ACTIVATION_LIMIT_REACHED, status on
    ''' LICENCE_NOT_ACTIVE).</summary>
    Private Shared Function ComposeRefusal(code As String, result As ActivationResult) As String
        ' The code is compared case-insensitively below, so "activation_limit_reached" gets the
        ' same extended sentence.
        Dim baseMsg As String = LicenseErrorMap.Message(code)
        ' State the number of computers the licence covers (when sent) and point the user at
        ' deactivating the licence on an old machine to free a slot.
        If String.Equals(code, "ACTIVATION_LIMIT_REACHED", StringComparison.OrdinalIgnoreCase) Then
            ' Worked example: a limit of 1 gives " This licence covers 1 computer.", a limit of 3
            ' gives " This licence covers 3 computers.", and an absent limit adds nothing.
            Dim capText As String = If(result.ActivationLimit.HasValue,
                                       " This licence covers " & CStr(result.ActivationLimit.Value) & If(result.ActivationLimit.Value = 1, " computer.", " computers."),
                                       "")
            Return baseMsg & capText & " Deactivate the licence on a computer you no longer use, then try again — or contact " & LicenseErrorMap.SupportEmail & " to have it released for you."
        End If
        If String.Equals(code, "LICENCE_NOT_ACTIVE", StringComparison.OrdinalIgnoreCase) AndAlso
           Not String.IsNullOrWhiteSpace(result.LicenceStatus) Then
            ' The status is trimmed and upper-cased, so " suspended " produces "(Licence status:
            ' SUSPENDED.)".
            Return baseMsg & " (Licence status: " & result.LicenceStatus.Trim().ToUpperInvariant() & ".)"
        End If
        Return baseMsg
    End Function

    ''' <summary>A failed result carrying a plain-English message derived from the error_code,
    ''' followed by the detail in brackets when there is one.</summary>
    Private Shared Function Fail(code As String, detail As String) As ActivationResult
        ' An empty or Nothing detail adds no brackets, so the message is the map's line alone.
        Return New ActivationResult() With {
            .Success = False,
            .ErrorCode = code,
            .Message = LicenseErrorMap.Message(code) & If(String.IsNullOrEmpty(detail), "", " (" & detail & ")")
        }
    End Function

    ' ---- JSON token readers (a missing/null field reads as "", never throws) ----
    Private Shared Function Tok(root As JObject, key As String) As String
        ' String tokens come back unquoted, while numbers, booleans, arrays and objects come back
        ' as compact JSON text, for example 2 as "2" and true as "true".
        Dim v = root(key)
        If v Is Nothing OrElse v.Type = JTokenType.Null Then Return ""
        If v.Type = JTokenType.String Then Return v.Value(Of String)()
        Return v.ToString(Newtonsoft.Json.Formatting.None)
    End Function

    Private Shared Function ReadBool(root As JObject, key As String) As Boolean
        Dim v = root(key)
        If v Is Nothing OrElse v.Type = JTokenType.Null Then Return False
        If v.Type = JTokenType.Boolean Then Return v.Value(Of Boolean)()
        Dim parsed As Boolean
        ' A non-boolean token is read through its text, so the string "True" reads as true while
        ' "1" or "yes" reads as false.
        Return Boolean.TryParse(v.ToString(), parsed) AndAlso parsed
    End Function
End Class
