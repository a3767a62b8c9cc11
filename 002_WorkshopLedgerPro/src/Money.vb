Imports System.Globalization

''' <summary>
''' The single currency presentation convention for money figures. Stored and
''' computed values are in Naira (₦).
''' </summary>
Public NotInheritable Class Money
    ''' <summary>
    ''' This sign is prefixed to every amount that Naira formats.
    ''' </summary>
    Public Const Sign As String = "₦"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Formats a money amount in Naira with two decimals and thousand
    ''' separators, using the invariant culture so the result is
    ''' locale-independent.
    ''' </summary>
    Public Shared Function Naira(amount As Decimal) As String
        ' 1234567.5 gives ₦1,234,567.50. Because the pattern has a single section, -5 gives
        ' ₦-5.00, with the minus sign after the symbol.
        Return Money.Sign & amount.ToString("#,##0.00",
                                             CultureInfo.InvariantCulture)
    End Function
End Class
