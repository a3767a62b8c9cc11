Imports Syrara.Licensing

''' <summary>
''' Gate 12.4 — turns the demo <see cref="FeatureGate"/> caps into automatic,
''' guaranteed record limits. A module calls the matching
''' <c>EnsureCanCreate...</c> before inserting a new row; at the cap it throws
''' a clear "purchase a licence" message instead of silently filling the file.
''' With no gate, or no cap set, nothing is limited. It resolves
''' <see cref="FeatureGate.Current"/> live, so applying a paid licence (which
''' swaps the Current gate) lifts the caps in the same session with no reload.
''' </summary>
Public Class TrialGuardService

    ''' <summary>
    ''' Limit names passed to the gate's GetLimit. Each one pairs with a count query in the
    ''' EnsureCanCreate methods.
    ''' </summary>
    Public Const MaxCustomers As String = "max_customers"
    Public Const MaxVehicles As String = "max_vehicles"
    Public Const MaxActiveJobCards As String = "max_active_job_cards"

    Private ReadOnly _db As IDbProvider
    ''' <summary>
    ''' Nothing in normal use. When set, it takes the place of the live gate.
    ''' </summary>
    Private ReadOnly _injectedGate As FeatureGate

    ''' <summary>
    ''' Normal callers pass only the provider. The optional gate is for tests.
    ''' </summary>
    Public Sub New(provider As IDbProvider, Optional gateForTests As FeatureGate = Nothing)
        _db = provider
        _injectedGate = gateForTests
    End Sub

    ''' <summary>Live-resolved so a later licence swap (Current gate change) is
    ''' honoured. A test-injected gate (New above) wins, for deterministic caps.</summary>
    Private ReadOnly Property Gate As FeatureGate
        Get
            ' Read on every use rather than cached, so a change to the Current gate takes effect
            ' at the next check.
            Return If(_injectedGate, FeatureGate.Current)
        End Get
    End Property

    ''' <summary>Throws if creating one more tblCustomers row would pass the cap.</summary>
    Public Sub EnsureCanCreateCustomer()
        Guard(MaxCustomers, "SELECT COUNT(*) FROM tblCustomers", "customers")
    End Sub

    ''' <summary>Throws if creating one more tblVehicles row would pass the cap.</summary>
    Public Sub EnsureCanCreateVehicle()
        Guard(MaxVehicles, "SELECT COUNT(*) FROM tblVehicles", "vehicles")
    End Sub

    ''' <summary>Throws if one more open (non-closed) tblJobCards row would pass the cap.</summary>
    Public Sub EnsureCanCreateJobCard()
        ' Only jobs not in the Closed or Cancelled status count, so closing or cancelling a job
        ' frees a slot.
        Guard(MaxActiveJobCards,
              "SELECT COUNT(*) FROM tblJobCards WHERE CurrentStatus NOT IN ('Closed', 'Cancelled')",
              "open job cards")
    End Sub

    ''' <summary>Gate 12.2 — headroom text for the licence screen, e.g.
    ''' "4 of 10 used (6 remaining)", or "unlimited" when the cap is unset/unlicensed.</summary>
    Public Function Remaining(limitName As String, countSql As String) As String
        ' Uses the same gate and cap rules as Guard, so the displayed text and the actual block
        ' agree. Example: cap 10 with 4 used gives "4 of 10 used (6 remaining)". With 12 used, the
        ' remaining figure is clamped to 0.
        Dim g = Gate
        If g Is Nothing Then Return "unlimited"
        Dim cap = g.GetLimit(limitName)
        If cap <= 0 Then Return "unlimited"
        Dim used = Count(countSql)
        Return used & " of " & cap & " used (" & Math.Max(0, cap - used) & " remaining)"
    End Function

    Private Sub Guard(limitName As String, countSql As String, noun As String)
        Dim g = Gate
        If g Is Nothing Then Return
        Dim cap = g.GetLimit(limitName)
        ' A zero or negative cap means no limit applies.
        If cap <= 0 Then Return
        Dim used = Count(countSql)
        ' Blocks when used equals the cap, because one more row would pass it. Example: with cap
        ' 10, a count of 10 throws and a count of 9 passes.
        If used >= cap Then
            Throw New InvalidOperationException(
                "This demo licence allows " & cap & " " & noun & ", and all " & used &
                " are in use." & Environment.NewLine & Environment.NewLine &
                "To add more, apply your purchased licence: Administration ▸ Licence Info ▸ ""Apply new licence…"".")
        End If
    End Sub

    Private Function Count(sql As String) As Integer
        Return Convert.ToInt32(_db.ExecuteScalar(sql))
    End Function
End Class
