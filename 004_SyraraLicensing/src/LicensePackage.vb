Imports System
Imports System.Collections.Generic

''' <summary>Parsed offline licence package: Header carries the package header fields; SignatureValue is the detached signature over the decoded PayloadB64 bytes; PayloadSha256 is the payload hash; Payload holds the decoded top-level payload sections (licence, edition, product, features, limits, deployment, ...).</summary>
Public Class LicensePackage
    Public Property Header As IDictionary(Of String, Object)
    ''' <summary>
    ''' The text properties start empty rather than Nothing, so an unfilled package holds no
    ''' null strings.
    ''' </summary>
    Public Property SignatureValue As String = ""
    Public Property PayloadB64 As String = ""
    Public Property PayloadSha256 As String = ""
    ''' <summary>
    ''' LicenseManager.BuildContext reads the nested sections by name and reads "features" as an
    ''' array of codes.
    ''' </summary>
    Public Property Payload As IDictionary(Of String, Object)
End Class
