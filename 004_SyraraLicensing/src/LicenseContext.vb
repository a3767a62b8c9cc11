''' <summary>
''' The entitlement data derived from a verified licence.
''' </summary>
Public Class LicenseContext

    ''' <summary>The decoded signed package this context was built from.</summary>
    Public Property Package As LicensePackage

    ''' <summary>
    ''' Defaults to "" rather than Nothing so callers can display or compare it without null
    ''' checks. The other string properties here follow the same rule.
    ''' </summary>
    Public Property LicenceNumber As String = ""

    ''' <summary>Licensed edition code (e.g. "SYRARA-PROF" for the Professional edition).
    ''' Empty when the licence carries no edition code.</summary>
    Public Property EditionCode As String = ""

    ''' <summary>
    ''' The verifier applies expires_at only when the payload's licence type, upper-cased, is
    ''' DEMO, TRIAL or SUBSCRIPTION.
    ''' </summary>
    Public Property LicenceType As String = ""

    ''' <summary>
    ''' A licence gets a valid result from LicenseVerifier only when its payload status is
    ''' ACTIVE, compared ignoring case.
    ''' </summary>
    Public Property Status As String = ""

    ''' <summary>
    ''' Nothing means the licence gives no support end date, not that support has ended.
    ''' </summary>
    Public Property SupportUntil As DateTime?

    ''' <summary>
    ''' Nothing means no updates end date was given, which is not the same as updates having
    ''' ended.
    ''' </summary>
    Public Property UpdatesUntil As DateTime?

    ''' <summary>Highest major version the licence entitles (1 = 1.x only).</summary>
    Public Property MajorVersionEntitlement As Integer = 1

    ''' <summary>Licensed feature codes.</summary>
    Public Property Features As HashSet(Of String) =
        New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>Numeric limits keyed by limit code.</summary>
    Public Property Limits As IDictionary(Of String, Integer) =
        New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>Deployment-option flags.</summary>
    Public Property Deployment As IDictionary(Of String, Boolean) =
        New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)

End Class
