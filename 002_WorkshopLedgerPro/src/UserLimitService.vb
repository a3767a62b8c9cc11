Imports Syrara.Licensing

''' <summary>
''' Enforces the licence caps on active named users and active technicians by throwing before a
''' creation that the gate does not allow.
''' </summary>
Public Class UserLimitService

    Private ReadOnly _db As IDbProvider
    Private ReadOnly _injectedGate As FeatureGate

    ' Production path: inject nothing; the live FeatureGate.Current is consulted each call
    ' (the property re-reads, so an in-session activation is always reflected). The optional
    ' parameter lets tests build with an explicit in-memory gate and bypass the global.
    Public Sub New(provider As IDbProvider, Optional gateForTests As FeatureGate = Nothing)
        _db = provider
        _injectedGate = gateForTests
    End Sub

    ''' <summary>
    ''' The injected gate wins when present. Otherwise the global gate is read on every access
    ''' rather than cached.
    ''' </summary>
    Private ReadOnly Property Gate As FeatureGate
        Get
            Return If(_injectedGate, FeatureGate.Current)
        End Get
    End Property

    Public Sub EnsureCanCreateNamedUser()
        Dim g = Gate
        ' With no gate available, no limit is enforced and the call simply returns.
        If g Is Nothing Then Return
        ' Only active rows count, so deactivating a user frees a place under the cap. The
        ' current count is handed to the gate, which makes the decision.
        Dim current = Convert.ToInt32(_db.ExecuteScalar("SELECT COUNT(*) FROM tblUsers WHERE IsActive = 1"))
        If Not g.CanCreateNamedUser(current) Then
            Throw New InvalidOperationException(LicenseErrorMap.Message("NAMED_USER_LIMIT_REACHED"))
        End If
    End Sub

    Public Sub EnsureCanCreateTechnician()
        Dim g = Gate
        If g Is Nothing Then Return
        Dim current = Convert.ToInt32(_db.ExecuteScalar("SELECT COUNT(*) FROM tblTechnicians WHERE IsActive = 1"))
        If Not g.CanCreateTechnician(current) Then
            Throw New InvalidOperationException("The maximum number of technicians for this licence has been reached.")
        End If
    End Sub

End Class
