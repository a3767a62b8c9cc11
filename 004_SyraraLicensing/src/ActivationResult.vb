''' <summary>Result of an activation/update exchange with the licensing API.</summary>
Public Class ActivationResult

    ''' <summary>
    ''' Reports only the outcome of the exchange; SignedPackageText must still pass verification
    ''' before the licence counts.
    ''' </summary>
    Public Property Success As Boolean

    ''' <summary>
    ''' The signed package envelope for the granted licence (or update).
    ''' Callers verify it via <see cref="LicenseVerifier"/> and persist it with
    ''' <see cref="LicenseStore.SaveText"/>.
    ''' </summary>
    Public Property SignedPackageText As String = ""

    ''' <summary>
    ''' Empty on success. All string properties default to "", so callers can read them without
    ''' null checks.
    ''' </summary>
    Public Property ErrorCode As String = ""

    Public Property Message As String = ""

    ''' <summary>
    ''' Read together with LatestVersion, which stays "" when the server reported no version.
    ''' </summary>
    Public Property UpdateAvailable As Boolean

    Public Property LatestVersion As String = ""

    ''' <summary>Licence status reported by the server (e.g. ACTIVE).</summary>
    Public Property LicenceStatus As String = ""

    ''' <summary>
    ''' Maximum number of copies this licence may run, or <c>Nothing</c> when no
    ''' limit is known/applicable.
    ''' </summary>
    Public Property ActivationLimit As Integer?

End Class
