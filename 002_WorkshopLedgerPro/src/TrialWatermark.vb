''' <summary>
''' Holds the trial/demo watermark caption for the active session.
'''
''' A trial build presents a licence whose LicenceType or EditionCode
''' carries the TRIAL/DEMO token; every printed report then carries a
''' diagonal watermark so evaluation output is unmistakable. A licensed
''' build leaves the caption Nothing and prints clean.
''' </summary>
Public NotInheritable Class TrialWatermark

    ''' <summary>
    ''' The private constructor prevents instances, so the class only exposes shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Watermark caption to stamp when printing, or Nothing when the
    ''' current licence prints clean.
    ''' </summary>
    Public Shared Property Caption As String = Nothing

    ''' <summary>
    ''' Pure resolution rule. Returns the watermark text for a
    ''' trial/demo token, or Nothing otherwise.
    ''' </summary>
    Public Shared Function Resolve(licenceType As String,
                                   editionCode As String) As String
        ' Both fields are joined with a space so the token can be found in either one. Nothing
        ' counts as empty, and upper-casing makes "Trial" or "demo" match. For example,
        ' ("Standard", "demo-2") becomes "STANDARD DEMO-2" and resolves to "DEMO".
        Dim marker As String =
            (If(licenceType, "") & " " & If(editionCode, "")).ToUpperInvariant()
        ' TRIAL is tested first, so text that contains both tokens resolves to "TRIAL". Any
        ' substring match counts.
        If marker.Contains("TRIAL") Then Return "TRIAL"
        If marker.Contains("DEMO") Then Return "DEMO"
        Return Nothing
    End Function

End Class
