Imports System

''' <summary>The app-start result written by LicenseManager.Initialize. BackupAllowed is always true — licensing never locks the user out of backups.</summary>
Public Class LicenseInitResult
    Public Property Outcome As LicenseOutcome
    ''' <summary>
    ''' Left empty on the Ok outcome, which LicenseManager builds without an error code.
    ''' </summary>
    Public Property ErrorCode As String = ""
    Public Property Message As String = ""
    Public Property Context As LicenseContext
    ''' <summary>
    ''' Set only on the Ok result. Context is also filled on the clock, version and SQL Server
    ''' blocked outcomes.
    ''' </summary>
    Public Property Gate As FeatureGate
    Public ReadOnly Property IsOk As Boolean
        Get
            ' Derived from Outcome on every read rather than stored.
            Return Me.Outcome = LicenseOutcome.Ok
        End Get
    End Property
    Public ReadOnly Property BackupAllowed As Boolean
        Get
            Return True
        End Get
    End Property
End Class
