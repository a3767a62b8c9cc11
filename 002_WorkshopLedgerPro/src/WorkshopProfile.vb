Public Class WorkshopProfile
    Public Property WorkshopId As Long
    Public Property WorkshopName As String
    Public Property Address As String
    Public Property Phone1 As String
    Public Property Phone2 As String
    Public Property WhatsAppNumber As String
    Public Property Email As String
    Public Property RcNumber As String
    Public Property TinNumber As String
    Public Property LogoPath As String
    ''' <summary>
    ''' The initializers give a new profile VAT turned off with a rate of 7.5, country code
    ''' "234" and a 14-day estimate validity; each default holds only until its property is
    ''' assigned.
    ''' </summary>
    Public Property VatEnabled As Boolean = False
    Public Property VatRate As Decimal = 7.5D
    Public Property DefaultCountryCode As String = "234"
    ''' <summary>
    ''' EstimateValidityDays is a plain Integer with no range check in this class.
    ''' </summary>
    Public Property EstimateValidityDays As Integer = 14
    Public Property CreatedAt As String
    Public Property UpdatedAt As String
End Class
