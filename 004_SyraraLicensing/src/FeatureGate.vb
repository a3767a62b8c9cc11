Imports System

''' <summary>Feature / limit / deployment query surface over a built LicenseContext.
''' 
''' Current is an optional shared instance that hosts may set so pages can answer feature queries without explicit gate threading.</summary>
Public Class FeatureGate
    ''' <summary>
    ''' The context may be Nothing, in which case every query returns the defaults below instead
    ''' of throwing.
    ''' </summary>
    Private ReadOnly _context As LicenseContext
    ''' <summary>
    ''' This is shared across the process, and LicenseManager.Initialize does not assign it; it
    ''' sets its own CurrentGate instead.
    ''' </summary>
    Public Shared Property Current As FeatureGate
    Public Sub New(ByVal context As LicenseContext)
        _context = context
    End Sub

    Public Function IsFeatureEnabled(ByVal featureCode As String) As Boolean
        ' Checks membership in the feature codes as BuildContext stored them from the payload.
        Return _context IsNot Nothing AndAlso _context.Features.Contains(featureCode)
    End Function

    ''' <summary>0 / absent = unlimited.</summary>
    Public Function GetLimit(ByVal limitName As String) As Integer
        ' A missing context or a missing limit reads as 0, which means unlimited.
        If _context Is Nothing OrElse _context.Limits Is Nothing OrElse Not _context.Limits.ContainsKey(limitName) Then Return 0
        Return _context.Limits(limitName)
    End Function

    ''' <summary>SQLite is allowed unless the licence denies it.</summary>
    Public Function CanUseSqlite() As Boolean
        ' The defaults differ by mode: a licence without the flag allows SQLite but denies SQL
        ' Server and LAN mode.
        Return GetDeploymentFlag("allow_sqlite", True)
    End Function

    ''' <summary>Entitlement gate: does the licence permit networked SQL Server mode?</summary>
    Public Function CanUseSqlServer() As Boolean
        Return GetDeploymentFlag("allow_sqlserver", False)
    End Function

    ''' <summary>Entitlement gate: does the licence permit networked (LAN) multi-user mode?</summary>
    Public Function CanUseLanMode() As Boolean
        Return GetDeploymentFlag("allow_lan_mode", False)
    End Function

    Public Function CanRegisterWorkstation(ByVal currentActiveWorkstations As Integer) As Boolean
        Dim max = GetLimit("max_workstations")
        ' With max_workstations at 5, counts 0 to 4 may register and a count of 5 is refused.
        ' A limit of 0, or no limit at all, allows any count, and the same rule governs the
        ' three checks below.
        Return max = 0 OrElse currentActiveWorkstations < max
    End Function

    Public Function CanCreateNamedUser(ByVal currentNamedUsers As Integer) As Boolean
        Dim max = GetLimit("max_named_users")
        Return max = 0 OrElse currentNamedUsers < max
    End Function

    Public Function CanCreateTechnician(ByVal currentTechnicians As Integer) As Boolean
        Dim max = GetLimit("max_technicians")
        Return max = 0 OrElse currentTechnicians < max
    End Function

    Public Function CanOpenJobCard(ByVal currentActiveJobCards As Integer) As Boolean
        Dim max = GetLimit("max_active_job_cards")
        Return max = 0 OrElse currentActiveJobCards < max
    End Function

    ''' <summary>The package's deployment flag, or the given default when the package does not carry it.</summary>
    Private Function GetDeploymentFlag(ByVal name As String, ByVal defaultWhenAbsent As Boolean) As Boolean
        If _context Is Nothing OrElse _context.Deployment Is Nothing OrElse Not _context.Deployment.ContainsKey(name) Then Return defaultWhenAbsent
        ' Returns the flag as BuildContext converted it with Convert.ToBoolean.
        Return _context.Deployment(name)
    End Function
End Class
