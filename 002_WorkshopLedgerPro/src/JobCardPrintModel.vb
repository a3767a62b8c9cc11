Imports System.Collections.Generic

''' <summary>
'''   The data projection behind the printed Job Card (A4). A plain DTO.
''' </summary>
Public Class JobCardPrintModel

    ' workshop
    Public Property WorkshopName As String = "WorkshopLedger Pro"
    Public Property WorkshopAddress As String
    Public Property WorkshopPhone As String

    ' the card
    Public Property JobCardNumber As String
    Public Property Status As String
    ''' <summary>
    ''' Dates and times are held as already-formatted strings, like every other field on the card,
    ''' so nothing here parses or formats them and the text prints exactly as the caller supplied
    ''' it.
    ''' </summary>
    Public Property DateOpened As String
    Public Property ExpectedCompletion As String
    Public Property Priority As String
    Public Property Category As String
    Public Property Odometer As String
    Public Property FuelLevel As String

    ' customer
    Public Property CustomerName As String
    Public Property CustomerPhone As String
    Public Property CustomerCode As String

    ' vehicle
    Public Property Plate As String
    Public Property VehicleDesc As String
    Public Property Vin As String

    ' technician
    Public Property TechnicianName As String

    ' body
    Public Property Complaint As String
    Public Property Diagnosis As String
    ''' <summary>
    ''' Each new model starts with its own empty list, so a card with no status changes has zero
    ''' history rows rather than Nothing, unless a caller assigns Nothing.
    ''' </summary>
    Public Property History As New List(Of JobCardPrintHistory)
    ''' <summary>
    ''' Starts as an empty list in the same way as History, so a card with no work orders carries
    ''' zero segments.
    ''' </summary>
    Public Property Segments As New List(Of JobCardPrintSegment)

    Public Property PrintedAt As String

End Class

''' <summary>One row of the printed status history.</summary>
Public Class JobCardPrintHistory
    Public Property ChangedAt As String
    ''' <summary>
    ''' Free text describing the status change, held as a single string rather than as separate from
    ''' and to fields.
    ''' </summary>
    Public Property Transition As String
    Public Property ActorName As String
    Public Property Note As String
End Class

''' <summary>One segment (work order) on the printed card.</summary>
Public Class JobCardPrintSegment
    ''' <summary>
    ''' The segment number is a string, so any prefix or zero padding set by the caller is kept as
    ''' given.
    ''' </summary>
    Public Property Number As String
    Public Property Title As String
    Public Property Category As String
    Public Property Technician As String
    Public Property Status As String
End Class
