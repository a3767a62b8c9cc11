Imports System.Security.Cryptography

''' <summary>
''' Verifies the RSA-SHA256 signature on a <see cref="LicensePackage"/>, checks the
''' product/status/validity, and exposes the verified payload. Product-specific values
''' (product code, trusted keys) come from <see cref="LicenseProductProfile"/>.
''' </summary>
Public Class LicenseVerifier

    ''' <summary>
    ''' The header's signing_algorithm must equal this, ignoring case, or VerifyPackage fails
    ''' before any key lookup.
    ''' </summary>
    Public Const SigningAlgorithm As String = "RSA-SHA256"
    ''' <summary>
    ''' The header's payload_encoding must equal this, ignoring case, because payload_b64 is
    ''' decoded as base64url and then read as UTF-8 JSON.
    ''' </summary>
    Public Const PayloadEncoding As String = "base64url-utf8-json"

    ''' <summary>
    ''' Maps the header key_id to RSA public key XML. An empty or Nothing result means the key
    ''' is not trusted.
    ''' </summary>
    Private ReadOnly _keyResolver As Func(Of String, String)
    ''' <summary>
    ''' Captured at construction, so later changes to the profile do not affect this verifier.
    ''' An empty value matches only a licence whose product code is missing or empty.
    ''' </summary>
    Private ReadOnly _expectedProductCode As String
    ''' <summary>
    ''' Used only in message text.
    ''' </summary>
    Private ReadOnly _productDisplayName As String

    ''' <param name="keyResolver">
    ''' Optional kid -> public-XML resolver. When omitted, the trusted keys from
    ''' the profile (or <see cref="LicenseProductProfile.Current"/>) are used.
    ''' </param>
    Public Sub New(Optional keyResolver As Func(Of String, String) = Nothing,
                   Optional profile As LicenseProductProfile = Nothing)
        ' An explicit profile takes precedence over the process-wide Current, so a verifier
        ' can be built for a profile without setting global state.
        Dim prof = If(profile, LicenseProductProfile.Current)
        _expectedProductCode = If(prof Is Nothing, "", If(prof.ProductCode, ""))
        _productDisplayName = If(prof Is Nothing OrElse String.IsNullOrEmpty(prof.ProductDisplayName),
            "this product", prof.ProductDisplayName)
        ' A custom resolver takes precedence over the profile's TrustedKeys even when a
        ' profile is also given.
        If keyResolver IsNot Nothing Then
            _keyResolver = keyResolver
        ElseIf prof IsNot Nothing Then
            ' kid -> trusted public XML for this product.
            _keyResolver = AddressOf prof.PublicKeyXmlFor
        Else
            ' No product profile and no custom resolver: nothing resolves and
            ' every licence is rejected.
            _keyResolver = Function(kid As String) CStr(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Parses raw licence JSON into a <see cref="LicensePackage"/>.
    ''' </summary>
    Public Function ParsePackage(json As String) As LicensePackage
        ' A result of Nothing, meaning the text is not a JSON object, is the only case turned
        ' into an exception here. Missing sections are left for VerifyPackage to report.
        Dim root = LicenseJson.ToDict(json)
        If root Is Nothing Then
            Throw New InvalidOperationException("Licence file is not a valid JSON object.")
        End If
        ' GetDict returns an empty dictionary for a missing header or signature, so a package
        ' is always built and VerifyPackage names what is missing.
        Dim header = GetDict(root, "header")
        Dim sig = GetDict(root, "signature")
        ' Payload is left unset here; VerifyPackage fills it only after the signature checks
        ' out.
        Return New LicensePackage With {
            .Header = header,
            .PayloadB64 = GetString(root, "payload_b64"),
            .PayloadSha256 = GetString(root, "payload_sha256"),
            .SignatureValue = GetString(sig, "value")
        }
    End Function

    ''' <summary>
    ''' Checks run in order: header fields, key lookup, decode, checksum, signature, and then
    ''' the signed payload's product, status and expiry. The first failure stops the run and
    ''' sets ErrorCode and Message on the same result object.
    ''' </summary>
    Public Function VerifyPackage(package As LicensePackage) As LicenseStatusResult
        Dim result As New LicenseStatusResult()
        ' Set before any check, so even a failed result carries the package.
        result.Package = package

        Try
            ' Compared ignoring case, so "abc" in the header matches an expected "ABC".
            Dim productCode = GetString(package.Header, "product_code")
            If Not String.Equals(productCode, _expectedProductCode, StringComparison.OrdinalIgnoreCase) Then
                Return Fail(result, "INVALID_PRODUCT",
                    "This licence is not for " & _productDisplayName &
                    ". Expected product code: " & Shown(_expectedProductCode) &
                    "; the licence HEADER says: " & Shown(productCode) & ".")
            End If

            If Not String.Equals(GetString(package.Header, "signing_algorithm"),
                                 SigningAlgorithm, StringComparison.OrdinalIgnoreCase) Then
                Return Fail(result, "INVALID_LICENCE_PACKAGE",
                    "Unsupported licence signature algorithm — the package header is not one this version accepts.")
            End If

            If Not String.Equals(GetString(package.Header, "payload_encoding"),
                                 PayloadEncoding, StringComparison.OrdinalIgnoreCase) Then
                Return Fail(result, "INVALID_LICENCE_PACKAGE", "Unsupported licence payload encoding.")
            End If

            ' GetString turns a missing or null field into "", so an absent field and an empty
            ' one are rejected the same way.
            If String.IsNullOrEmpty(package.PayloadB64) OrElse
               String.IsNullOrEmpty(package.PayloadSha256) OrElse
               String.IsNullOrEmpty(package.SignatureValue) Then
                Return Fail(result, "INVALID_LICENCE_PACKAGE", "The licence package is missing required fields.")
            End If

            ' ----- verify signature over the exact decoded payload bytes -----
            Dim kid = GetString(package.Header, "key_id")
            ' An exception thrown by the resolver reaches the outer Catch and is reported as
            ' INVALID_LICENCE_PACKAGE.
            Dim publicXml = _keyResolver.Invoke(kid)
            ' Unknown kid => no trusted key => the licence is denied.
            If String.IsNullOrEmpty(publicXml) Then
                Return Fail(result, "SIGNING_KEY_NOT_FOUND",
                    "This licence was signed with a key this app does not recognise.")
            End If

            Dim payloadBytes As Byte()
            ' Decode errors are caught here so a malformed payload gets its own message rather
            ' than the raw exception text.
            Try
                payloadBytes = Base64Url.Decode(package.PayloadB64)
            Catch ex As Exception
                Return Fail(result, "INVALID_LICENCE_PACKAGE", "The licence payload could not be decoded (corrupted file).")
            End Try
            ' An empty payload is rejected before any hashing or signature work.
            If payloadBytes Is Nothing OrElse payloadBytes.Length = 0 Then
                Return Fail(result, "INVALID_LICENCE_PACKAGE", "The licence payload is empty.")
            End If

            ' Advisory integrity check (the signature covers these bytes).
            Dim computedSha = Sha256Hex(payloadBytes)
            ' Sha256Hex returns lowercase hex, and the comparison ignores case, so an
            ' upper-case payload_sha256 in the file still matches.
            If Not String.Equals(computedSha, package.PayloadSha256, StringComparison.OrdinalIgnoreCase) Then
                Return Fail(result, "INVALID_LICENCE_PACKAGE",
                    "The licence file is corrupted (payload checksum mismatch). Re-download or re-import it.")
            End If

            ' The signature uses standard base64, unlike the base64url payload. A malformed
            ' value throws FormatException, which the outer Catch turns into
            ' INVALID_LICENCE_PACKAGE.
            Dim signatureBytes = System.Convert.FromBase64String(package.SignatureValue)
            ' A new provider is used for each call; the trusted public XML is loaded into it,
            ' and it is disposed when the check ends.
            Using rsa As New RSACryptoServiceProvider()
                rsa.FromXmlString(publicXml)
                ' VerifyData hashes payloadBytes with SHA-256 itself and checks the PKCS#1
                ' v1.5 signature against that hash.
                If Not rsa.VerifyData(payloadBytes,
                                      CryptoConfig.MapNameToOID("SHA256"),
                                      signatureBytes) Then
                    Return Fail(result, "SIGNATURE_VERIFICATION_FAILED",
                        "The licence signature is invalid — the file has been altered or was not signed by SYRARA.")
                End If
            End Using

            ' ----- signature is good: now parse the payload -----
            package.Payload = LicenseJson.ToDict(System.Text.Encoding.UTF8.GetString(payloadBytes))
            ' The payload is parsed only after the signature passes, so no field of an
            ' unsigned payload is ever read.
            If package.Payload Is Nothing Then
                Return Fail(result, "INVALID_LICENCE_PACKAGE", "The verified licence payload is not a JSON object.")
            End If

            ' Product check on the verified payload (must match the header).
            Dim payloadProduct = GetString(GetDict(package.Payload, "product"), "product_code")
            ' The signature covers only the payload bytes, not the header, so the product code
            ' is checked again inside the signed payload.
            If Not String.Equals(payloadProduct, _expectedProductCode, StringComparison.OrdinalIgnoreCase) Then
                Return Fail(result, "INVALID_PRODUCT",
                    "This licence payload is not for " & _productDisplayName &
                    ". Expected product code: " & Shown(_expectedProductCode) &
                    "; the licence PAYLOAD says: " & Shown(payloadProduct) & ".")
            End If

            Dim licence = GetDict(package.Payload, "licence")
            ' A missing status becomes "" and falls to Case Else as not active. The status is
            ' upper-cased, so "active" is accepted.
            Dim status = GetString(licence, "status").ToUpperInvariant()
            Select Case status
                ' ACTIVE goes on to the expiry check.
                Case "ACTIVE"
                Case "SUSPENDED" : Return Fail(result, "LICENCE_SUSPENDED", "This licence is suspended. Contact support.")
                Case "REVOKED" : Return Fail(result, "LICENCE_REVOKED", "This licence has been revoked.")
                Case Else : Return Fail(result, "LICENCE_NOT_ACTIVE", "This licence is not active. Status: " & status)
            End Select

            Dim expiration = GetString(licence, "expires_at")
            Dim licenceType = GetString(licence, "licence_type").ToUpperInvariant()
            ' Expiry is applied only to DEMO, TRIAL and SUBSCRIPTION licences; any other type
            ' ignores expires_at.
            If expiration <> "" AndAlso (licenceType = "DEMO" OrElse
                                         licenceType = "TRIAL" OrElse licenceType = "SUBSCRIPTION") Then
                Dim expiresAt As DateTime
                ' When expires_at does not parse, no expiry is applied. A parsed value is
                ' converted to UTC before it is compared with UtcNow.
                If DateTime.TryParse(expiration, expiresAt) AndAlso DateTime.UtcNow > expiresAt.ToUniversalTime() Then
                    Return Fail(result, "LICENCE_EXPIRED", "This licence has expired.")
                End If
            End If

            ' Reached only when every check above has passed.
            result.IsValid = True
            result.Message = "Licence is valid."
            Return result

        Catch ex As Exception
            ' Any unexpected exception, including one caused by a Nothing package or bad key
            ' XML, becomes INVALID_LICENCE_PACKAGE with the exception's message, so
            ' VerifyPackage reports bad input rather than throwing.
            Return Fail(result, "INVALID_LICENCE_PACKAGE", ex.Message)
        End Try
    End Function

    Friend Shared Function Shown(value As String) As String
        ' "" and "  " both give "(empty)", so failure messages never show a blank where a
        ' product code belongs.
        If String.IsNullOrWhiteSpace(value) Then Return "(empty)"
        Return value
    End Function

    Private Shared Function Sha256Hex(bytes As Byte()) As String
        Using sha = SHA256.Create()
            ' BitConverter gives text like "AB-01-…"; removing the dashes and lower-casing
            ' yields "ab01…", 64 characters in all.
            Return BitConverter.ToString(sha.ComputeHash(bytes)).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    ''' <summary>
    ''' Changes and returns the same result object, so each check can Return Fail(...) in a
    ''' single line.
    ''' </summary>
    Private Shared Function Fail(r As LicenseStatusResult, code As String, message As String) As LicenseStatusResult
        r.IsValid = False
        r.ErrorCode = code
        r.Message = message
        Return r
    End Function

    Friend Shared Function GetString(dict As IDictionary(Of String, Object), key As String) As String
        ' A null dictionary, a missing key and a JSON null all give "", so callers can call
        ' ToUpperInvariant or compare without null checks. Numbers and booleans are converted
        ' to text.
        If dict Is Nothing OrElse Not dict.ContainsKey(key) OrElse dict(key) Is Nothing Then Return ""
        Return System.Convert.ToString(dict(key))
    End Function

    Friend Shared Function GetDict(dict As IDictionary(Of String, Object), key As String) As IDictionary(Of String, Object)
        ' Returns a new empty case-insensitive dictionary rather than Nothing, so chained
        ' lookups such as GetString(GetDict(p, "product"), "product_code") yield "".
        If dict Is Nothing OrElse Not dict.ContainsKey(key) Then Return New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        ' A value that is present but is not an object, such as a string or an array, is
        ' treated the same as a missing one.
        Dim d = TryCast(dict(key), IDictionary(Of String, Object))
        If d Is Nothing Then Return New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Return d
    End Function

End Class
