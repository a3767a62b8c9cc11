Imports System

''' <summary>Result of verifying a licence package: validity, error code, message and the package.</summary>
Public Class LicenseStatusResult
    ''' <summary>
    ''' When this is False, LicenseManager reads ErrorCode and treats LICENCE_EXPIRED as the
    ''' Expired outcome.
    ''' </summary>
    Public Property IsValid As Boolean
    Public Property ErrorCode As String = ""
    Public Property Message As String = ""
    Public Property Package As LicensePackage
End Class
