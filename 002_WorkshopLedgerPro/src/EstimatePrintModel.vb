Imports System.Collections.Generic

''' <summary>
''' Every value is held as ready-made text, so nothing here computes or checks that the
''' subtotal, discount, VAT and total agree with the lines.
''' </summary>
Public Class EstimatePrintModel
    Public Property WorkshopName As String
    Public Property WorkshopAddress As String
    Public Property WorkshopPhone As String

    Public Property EstimateNumber As String
    Public Property EstimateDate As String
    Public Property Status As String

    Public Property CustomerName As String
    Public Property CustomerPhone As String
    Public Property VehicleDesc As String
    Public Property PlateNumber As String

    ''' <summary>
    ''' Starts as an empty list rather than Nothing, so rows can be added at once, though the
    ''' public setter can still replace it, even with Nothing.
    ''' </summary>
    Public Property Lines As New List(Of EstimatePrintLine)

    Public Property SubtotalText As String
    Public Property DiscountText As String
    Public Property VatText As String
    Public Property TotalText As String

    Public Property ValidityText As String
    Public Property ApprovalText As String
    ''' <summary>
    ''' Nothing is also what the other String properties hold by default; this initializer only
    ''' makes that explicit.
    ''' </summary>
    Public Property StateStamp As String = Nothing
    Public Property PrintedAt As String
End Class

''' <summary>
''' SegmentLabel is stored on each row rather than on a group, so every row names its own
''' segment.
''' </summary>
Public Class EstimatePrintLine
    Public Property SegmentLabel As String
    Public Property Description As String
    Public Property QuantityText As String
    Public Property UnitPriceText As String
    Public Property LineTotalText As String
End Class
