Imports System
Imports System.Collections
Imports System.Collections.Generic

''' <summary>
''' Validates a signed licence and blocks where required. Consuming apps
''' own UI/routing; this class holds the resulting state. Package parsing
''' and verification go through <see cref="LicenseVerifier"/>, the clock
''' check through <see cref="LicenseClockGuard"/>.
''' <see cref="CurrentResult"/>, <see cref="CurrentContext"/> and
''' <see cref="CurrentGate"/> are plain mutable properties — <see
''' cref="Initialize"/> is the only writer in this library.
''' </summary>
Public Class LicenseManager
    ''' <summary>
    ''' One verifier serves every Initialize call, and only its ParsePackage and VerifyPackage
    ''' are used.
    ''' </summary>
    Private ReadOnly _verifier As LicenseVerifier

    Public Sub New(Optional ByVal verifier As LicenseVerifier = Nothing)
        ' When no verifier is injected, a default one is built with both constructor arguments
        ' left as Nothing.
        _verifier = If(verifier, New LicenseVerifier(Nothing, Nothing))
    End Sub

    ''' <summary>
    ''' Every Initialize path reassigns this through Remember, including the failing ones.
    ''' </summary>
    Public Property CurrentResult As LicenseInitResult

    ''' <summary>
    ''' Written only when Initialize accepts the licence. A later failed call leaves the
    ''' previous context and gate in place, so check CurrentResult.IsOk before relying on them.
    ''' </summary>
    Public Property CurrentContext As LicenseContext

    Public Property CurrentGate As FeatureGate

    ''' <summary>
    ''' Parse -> verify -> context -> clock -> version -> SQL-Server
    ''' gate -> accept. Every return goes through
    ''' <see cref="Remember"/> so the final state is always captured.
    ''' </summary>
    Public Function Initialize(ByVal signedPackageText As String,
                               ByVal databaseModeIsSqlServer As Boolean,
                               ByVal appMajorVersion As Integer,
                               ByVal nowUtc As DateTime,
                               ByVal clockFolder As String) As LicenseInitResult

        ' 1 — no licence at all
        If String.IsNullOrWhiteSpace(signedPackageText) Then
            ' Null, empty or whitespace-only text stops here, before the verifier or the clock
            ' mark is touched.
            Return Remember(New LicenseInitResult() With {
                .Outcome = LicenseOutcome.NoLicence, .ErrorCode = "LICENCE_NOT_FOUND", .Message = LicenseErrorMap.Message("LICENCE_NOT_FOUND")})
        End If

        ' 2 — package parse
        Dim package As LicensePackage
        Try
            ' An exception of any type from parsing becomes INVALID_LICENCE_PACKAGE, and the
            ' exception text is appended to the message.
            package = _verifier.ParsePackage(signedPackageText)
        Catch ex As Exception
            Return Remember(New LicenseInitResult() With {
                .Outcome = LicenseOutcome.Invalid, .ErrorCode = "INVALID_LICENCE_PACKAGE", .Message = "The licence file could not be read: " & ex.Message})
        End Try

        ' 3 — offline verification; an expired result is the Expired outcome
        Dim verify = _verifier.VerifyPackage(package)
        If Not verify.IsValid Then
            ' Only the exact code LICENCE_EXPIRED maps to the Expired outcome. Every other
            ' verification failure is Invalid, and the verifier's own code and message pass
            ' through unchanged.
            Dim o = If(String.Equals(verify.ErrorCode, "LICENCE_EXPIRED", StringComparison.Ordinal),
                LicenseOutcome.Expired, LicenseOutcome.Invalid)
            Return Remember(New LicenseInitResult() With {
                .Outcome = o, .ErrorCode = verify.ErrorCode, .Message = verify.Message})
        End If

        ' The context is built before the clock and version checks so that those blocked
        ' results can still carry it.
        Dim ctx As LicenseContext = BuildContext(package)
        ' The guard reads its mark from clockFolder here; the mark is written only further
        ' down, on acceptance.
        Dim clock As New LicenseClockGuard(clockFolder)

        ' Clock set back past the high-water mark: blocked.
        If clock.IsRollback(nowUtc) Then
            ' This message is written inline rather than taken from LicenseErrorMap, so it
            ' differs from the map's CLOCK_ROLLBACK wording.
            Return Remember(New LicenseInitResult() With {
                .Outcome = LicenseOutcome.ClockRollback, .ErrorCode = "CLOCK_ROLLBACK", .Context = ctx,
                .Message = "The system clock appears to have been set back. Correct the date and time to continue."})
        End If

        ' Major version beyond the licence's entitlement: upgrade required.
        If appMajorVersion > ctx.MajorVersionEntitlement Then
            ' With an entitlement of 1 (the default when neither payload field is present) and
            ' appMajorVersion 2, the outcome is UpgradeRequired. A version equal to or below
            ' the entitlement passes.
            Return Remember(New LicenseInitResult() With {
                .Outcome = LicenseOutcome.UpgradeRequired, .ErrorCode = "UPGRADE_REQUIRED", .Context = ctx,
                .Message = "This licence covers version " & CStr(ctx.MajorVersionEntitlement) & "; this app is version " & CStr(appMajorVersion) & ". An upgrade is required."})
        End If

        ' The gate is handed out only on success; blocked results carry the context but no
        ' gate.
        Dim gate As New FeatureGate(ctx)

        ' SQL-Server gate
        If databaseModeIsSqlServer AndAlso Not gate.CanUseSqlServer() Then
            ' This check applies only when the caller reports SQL Server mode; SQLite mode is
            ' not checked here.
            Return Remember(New LicenseInitResult() With {
                .Outcome = LicenseOutcome.DeploymentBlocked, .ErrorCode = "SQLSERVER_NOT_ENTITLED", .Context = ctx,
                .Message = "This licence does not include SQL Server / networked mode. Switch to single-PC (SQLite) mode to continue."})
        End If

        ' Accept: record the clock high-water mark and publish context + gate.
        clock.Update(nowUtc)
        ' The Update call above runs only after every check has passed, so a rejected start
        ' never moves the high-water mark forward.
        CurrentContext = ctx
        CurrentGate = gate
        Return Remember(New LicenseInitResult() With {
            .Outcome = LicenseOutcome.Ok, .Message = "Licence is valid.", .Context = ctx, .Gate = gate})
    End Function

    ''' <summary>
    ''' All results leave through this one point, which keeps CurrentResult in step with
    ''' whatever Initialize returns.
    ''' </summary>
    Private Function Remember(ByVal r As LicenseInitResult) As LicenseInitResult
        CurrentResult = r
        Return r
    End Function

    ''' <summary>
    ''' Copies the named payload sections into a new context. Package keeps the whole package
    ''' for callers that need the raw fields.
    ''' </summary>
    Private Function BuildContext(ByVal package As LicensePackage) As LicenseContext
        Dim ctx As New LicenseContext()
        ctx.Package = package
        Dim payload = package.Payload
        Dim licence = LicenseVerifier.GetDict(payload, "licence")
        Dim edition = LicenseVerifier.GetDict(payload, "edition")
        Dim product = LicenseVerifier.GetDict(payload, "product")
        Dim limits = LicenseVerifier.GetDict(payload, "limits")
        Dim deployment = LicenseVerifier.GetDict(payload, "deployment")

        ctx.LicenceNumber = LicenseVerifier.GetString(licence, "licence_number")
        ctx.LicenceType = LicenseVerifier.GetString(licence, "licence_type")
        ctx.Status = LicenseVerifier.GetString(licence, "status")
        ctx.EditionCode = LicenseVerifier.GetString(edition, "edition_code")
        ' product.major_version wins over licence.major_version_entitlement, which in turn
        ' wins over 1. With only the licence field set to 3 the entitlement is 3; with neither
        ' field present it is 1.
        ctx.MajorVersionEntitlement = ToInt(product, "major_version", ToInt(licence, "major_version_entitlement", 1))
        ' A blank or unparseable date becomes Nothing instead of failing the licence.
        ctx.SupportUntil = ToNullableDate(LicenseVerifier.GetString(licence, "support_until"))
        ctx.UpdatesUntil = ToNullableDate(LicenseVerifier.GetString(licence, "updates_until"))

        ' features is an array of feature codes
        Dim featuresObj As Object = Nothing
        If payload.ContainsKey("features") Then featuresObj = payload("features")
        ' LicenseJson delivers JSON arrays as List(Of Object), which passes this cast. A
        ' missing or null features entry adds nothing.
        Dim featureList = TryCast(featuresObj, IEnumerable)
        If featureList IsNot Nothing Then
            For Each f As Object In featureList
                ' Null elements are skipped, and every other element is added in its string
                ' form.
                If f IsNot Nothing Then ctx.Features.Add(Convert.ToString(f))
            Next
        End If

        For Each k As String In limits.Keys
            ' Each limit is stored as an Integer. A non-numeric or out-of-range value is
            ' stored as 0, which FeatureGate reads as unlimited.
            ctx.Limits(k) = ToInt(limits, k, 0)
        Next
        For Each k As String In deployment.Keys
            ' Convert.ToBoolean passes a Boolean through unchanged, turns a non-zero number
            ' into True, and parses "True" or "False" strings.
            ctx.Deployment(k) = Convert.ToBoolean(deployment(k))
        Next
        Return ctx
    End Function

    Private Shared Function ToInt(ByVal dict As IDictionary(Of String, Object), ByVal key As String, ByVal defaultValue As Integer) As Integer
        ' A missing dictionary, a missing key and a JSON null all give the default.
        If dict Is Nothing OrElse Not dict.ContainsKey(key) OrElse dict(key) Is Nothing Then Return defaultValue
        Dim n As Integer
        ' The value goes through its string form, so a Long beyond Integer range or a
        ' fractional value such as 2.5 fails the parse and yields the default.
        If Integer.TryParse(Convert.ToString(dict(key)), n) Then Return n
        Return defaultValue
    End Function

    Private Shared Function ToNullableDate(ByVal value As String) As Date?
        If String.IsNullOrWhiteSpace(value) Then Return Nothing
        Dim d As Date
        ' The text is parsed with the current culture, and text it cannot parse is treated
        ' like a missing date.
        If Date.TryParse(value, d) Then Return d
        Return Nothing
    End Function
End Class
