Imports System
Imports System.Collections.Generic

''' <summary>
''' Maps backend / verification error codes to operator-facing messages.
''' The only product-varying bits (no-licence wording, support contact)
''' come from the bound <see cref="LicenseProductProfile"/>. A missing
''' profile falls back to the neutral defaults.
''' </summary>
Public NotInheritable Class LicenseErrorMap
    ''' <summary>Neutral fallback support address.</summary>
    Public Const DefaultSupportEmail As String = "support@licence-vendor.example"

    ''' <summary>
    ''' Canonical code for "no licence has been imported on this install".
    ''' Lets consuming apps pattern-match on the code without hard-coding
    ''' the string at every call site.
    ''' </summary>
    Public Const NoLicenceCode As String = "LICENCE_NOT_FOUND"

    ''' <summary>
    ''' Keys compare ordinally and ignore case, so IsKnown and the lookup in Message both accept
    ''' "licence_expired" for LICENCE_EXPIRED. Two entries that differ only by case would make
    ''' this shared initializer throw, and the type would then be unusable.
    ''' </summary>
    Private Shared ReadOnly Messages As New Dictionary(Of String, String)(System.StringComparer.OrdinalIgnoreCase) From {
        {"INVALID_PRODUCT", "This licence file is not for this product."},
        {NoLicenceCode, "No licence has been activated yet. Import a licence file, or start a demo."},
        {"LICENCE_NOT_ACTIVE", "This licence is not active. Contact support to activate it."},
        {"LICENCE_EXPIRED", "This licence has expired. Renew it to continue — your data and backups remain available."},
        {"LICENCE_SUSPENDED", "This licence is suspended. Contact support to restore it."},
        {"LICENCE_REVOKED", "This licence has been revoked and can no longer be used."},
        {"PAYMENT_NOT_VERIFIED", "Payment for this licence has not yet been verified. Contact support once payment clears."},
        {"ACTIVATION_LIMIT_REACHED", "This licence has already been activated on the maximum number of machines. Contact support."},
        {"INVALID_ACTIVATION_CODE", "The activation code is missing or incorrect. Check the code supplied with your licence, or contact support."},
        {"MISSING_FIELDS", "The licence request was incomplete. Please update the app and try again."},
        {"ACTIVATION_NOT_FOUND", "This computer is not currently activated against that licence — its activation has already been released."},
        {"METHOD_NOT_ALLOWED", "The licence server rejected the request format. Please update the app and try again."},
        {"NAMED_USER_LIMIT_REACHED", "The maximum number of user accounts for this licence has been reached."},
        {"WORKSTATION_LIMIT_REACHED", "The maximum number of workstations for this licence has been reached. Contact support to add more."},
        {"SQLSERVER_NOT_ENTITLED", "This licence does not include SQL Server mode. Switch to single-PC (SQLite) mode to continue."},
        {"LAN_NOT_ENTITLED", "This licence does not include networked (LAN) multi-user mode."},
        {"FEATURE_NOT_ENTITLED", "This feature is not included in your edition. Upgrade your licence to use it."},
        {"SIGNING_KEY_NOT_FOUND", "This licence was signed with a key this app does not recognise. Update the app or contact support."},
        {"SIGNATURE_VERIFICATION_FAILED", "This licence has been altered or was not issued by SYRARA. Re-import a genuine licence."},
        {"INVALID_LICENCE_PACKAGE", "This licence file is not valid or is corrupted. Re-download it or import it again."},
        {"PACKAGE_GENERATION_FAILED", "The licence server could not generate this licence. Contact support."},
        {"SERVER_ERROR", "The licence server reported an error. Try again later, or contact support."},
        {"CLOCK_ROLLBACK", "The computer's date/time appears to have been set backwards. Correct the date and time, then restart."},
        {"UPGRADE_REQUIRED", "This licence does not cover this version of the app. An upgrade is required."}
    }

    ''' <summary>
    ''' Every member is Shared, so the private constructor keeps the type from ever being
    ''' instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''<summary>Operator-facing support address, read from the bound product profile.</summary>
    Public Shared ReadOnly Property SupportEmail As String
        Get
            ' The profile is read on every access rather than cached, so rebinding
            ' LicenseProductProfile.Current changes the address at once.
            Dim p = LicenseProductProfile.Current
            ' Only a null or empty address falls back to DefaultSupportEmail; a
            ' whitespace-only address is returned as it stands.
            Return If(p IsNot Nothing AndAlso String.IsNullOrEmpty(p.SupportEmail) = False, p.SupportEmail, DefaultSupportEmail)
        End Get
    End Property

    Public Shared Function IsKnown(ByVal code As String) As Boolean
        ' A null or empty code is reported as unknown before the dictionary is touched,
        ' because ContainsKey throws on a null key.
        Return Not String.IsNullOrEmpty(code) AndAlso Messages.ContainsKey(code)
    End Function

    ''<summary>Message for a code; unknown codes resolve to a neutral
    ''message that still carries the code and the support contact.</summary>
    ''
    ''For the "no licence imported" code a non-blank
    ''<see cref="LicenseProductProfile.NoLicenceText"/> on the bound
    ''profile takes precedence over the map's default wording.
    Public Shared Function Message(ByVal code As String) As String
        ' This comparison is ordinal and case-sensitive, unlike the map, so
        ' "licence_not_found" skips the profile override and gets the map's default wording
        ' instead.
        If String.Equals(code, NoLicenceCode, System.StringComparison.Ordinal) Then
            Dim p = LicenseProductProfile.Current
            ' Profile text that is null, empty or whitespace only counts as absent, and the
            ' map's entry is used.
            If p IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(p.NoLicenceText) Then
                Return p.NoLicenceText
            End If
        End If
        Dim msg As String = Nothing
        ' The null check is needed because TryGetValue throws on a null key.
        If code IsNot Nothing AndAlso Messages.TryGetValue(code, msg) Then
            Return msg
        End If
        ' Codes outside the map fall through to here: "XYZ" yields "A licensing problem
        ' occurred (code: XYZ). Please contact " followed by SupportEmail, and a null or empty
        ' code is shown as UNKNOWN.
        Return "A licensing problem occurred (code: " & If(String.IsNullOrEmpty(code), "UNKNOWN", code) & "). Please contact " & SupportEmail & "."
    End Function
End Class
