''' <summary>
''' Per-product identity and client configuration for the licensing system.
''' </summary>
''' <remarks>
''' The library ships with no trusted public key of its own. Each consuming
''' product supplies its trusted keys through <see cref="TrustedKeys"/>
''' (kid -> RSA public XML). An id that is not in <see cref="TrustedKeys"/>
''' does not resolve, so verification denies licences signed with it.
''' </remarks>
Public Class LicenseProductProfile

    ''' <summary>The one process-wide profile; each product sets it at startup.</summary>
    Public Shared Property Current As LicenseProductProfile

    ''' <summary>Marker value identifying a placeholder profile.</summary>
    Public Const PlaceholderMarker As String = "SYRARA_LICENCE_PLACEHOLDER_DO_NOT_SHIP"

    ''' <summary>Legacy flag; kept so existing profiles continue to compile.</summary>
    Public Property IsPlaceholder As Boolean

    ''' <summary>Marker text of this profile.</summary>
    Public Property MarkerText As String = ""

    ''' <summary>Product code accepted by licence verification (e.g. "SYRARA").</summary>
    Public Property ProductCode As String

    ''' <summary>Human display name used in trust/validation messages.</summary>
    Public Property ProductDisplayName As String

    ''' <summary>Base URL of the licensing API.</summary>
    Public Property ApiBaseUrl As String

    ''' <summary>Folder name used under ProgramData for this product's licence store.</summary>
    Public Property StoreFolderName As String

    ''' <summary>Per-product salt mixed into machine-fingerprint hashing.</summary>
    Public Property FingerprintSalt As String

    ''' <summary>Per-product registry object name for clock-rollback detection.</summary>
    Public Property ClockGuardEntropy As String

    ''' <summary>User-Agent string sent with licensing API calls.</summary>
    Public Property UserAgent As String

    ''' <summary>Support email shown in licensing messages.</summary>
    Public Property SupportEmail As String

    ''' <summary>Text shown when no licence is installed.</summary>
    Public Property NoLicenceText As String = ""

    ''' <summary>
    ''' Trusted public key collection for this product — a dictionary
    ''' kid -&gt; RSA public XML. Only licences signed by a key whose public
    ''' half is in this collection are accepted.
    ''' </summary>
    Public Property TrustedKeys As IDictionary(Of String, String)

    ''' <summary>Returns the public XML for <paramref name="keyId"/> from the
    ''' product's trusted-key collection, or <c>Nothing</c> if unknown
    ''' (unknown = not trusted).</summary>
    Public Function PublicKeyXmlFor(keyId As String) As String
        ' xml starts as Nothing, and TryGetValue fills it only when the key is found, so every
        ' path that misses returns Nothing.
        Dim xml As String = Nothing
        ' A null keyId or a profile with no TrustedKeys stops the check before TryGetValue
        ' runs, so neither case throws. Whether "K1" matches "k1" depends on the comparer of
        ' the dictionary the product supplied. For example, with TrustedKeys holding only
        ' "k1", PublicKeyXmlFor("k2") returns Nothing, which LicenseVerifier.VerifyPackage
        ' reports as SIGNING_KEY_NOT_FOUND.
        If keyId IsNot Nothing AndAlso TrustedKeys IsNot Nothing AndAlso
           TrustedKeys.TryGetValue(keyId, xml) Then
            ' A key stored with an empty or Nothing value is returned as it is. The verifier
            ' treats an empty result the same as an unknown key, so such an entry trusts
            ' nothing.
            Return xml
        End If
        ' Reached for a null id, a missing collection or an unknown id, and callers cannot
        ' tell these three cases apart.
        Return Nothing
    End Function

End Class
