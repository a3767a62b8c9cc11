''' <summary>
''' Plain data holder for a parts issue slip. Quantities and dates are kept as preformatted strings.
''' </summary>
Public Class IssueSlipModel
    Public Property WorkshopName As String
    Public Property WorkshopPhone As String
    Public Property IssueNumber As String
    Public Property IssueDate As String
    Public Property JobCardNumber As String
    Public Property IssuedTo As String
    ''' <summary>
    ''' Starts as an empty list, so callers can Add lines without creating one.
    ''' </summary>
    Public Property Lines As New List(Of IssueSlipLine)
    Public Property PrintedAt As String
End Class

Public Class IssueSlipLine
    Public Property ItemName As String
    Public Property QuantityText As String
    Public Property UnitOfMeasure As String
End Class
