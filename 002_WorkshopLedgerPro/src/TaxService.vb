''' <summary>
''' Works out VAT from the workshop profile: nothing when VAT is off or the
''' taxable amount is not positive, otherwise the rate applied and rounded to two
''' decimals.
''' </summary>
Public Class TaxService

    ''' <summary>
    ''' The repository is the only state. The profile is read on each call, so a change to
    ''' VatEnabled or VatRate applies to the next computation.
    ''' </summary>
    Private ReadOnly _profiles As WorkshopProfileRepository

    Public Sub New(provider As IDbProvider)
        _profiles = New WorkshopProfileRepository(provider)
    End Sub

    Public Function ComputeVat(taxableAmount As Decimal) As Decimal
        Dim profile = _profiles.GetProfile()
        If profile Is Nothing OrElse Not profile.VatEnabled OrElse taxableAmount <= 0D Then
            Return 0D
        End If
        ' VatRate is a percentage. Math.Round defaults to banker's rounding, so 0.0525 becomes
        ' 0.05 and 0.0575 becomes 0.06.
        Return Math.Round(taxableAmount * profile.VatRate / 100D, 2)
    End Function

    ''' <summary>The VAT rate in force, or zero when VAT is off.</summary>
    Public Function ActiveRate() As Decimal
        ' ActiveRate applies the same null and VatEnabled checks as ComputeVat.
        Dim profile = _profiles.GetProfile()
        If profile Is Nothing OrElse Not profile.VatEnabled Then
            Return 0D
        End If
        Return profile.VatRate
    End Function

End Class
