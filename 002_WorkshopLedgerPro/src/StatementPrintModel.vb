''' <summary>Read-only projection of a receivable statement for PDF rendering.</summary>
Public Class StatementPrintModel
    Public Property WorkshopName As String
    Public Property WorkshopAddress As String
    Public Property WorkshopPhone As String
    Public Property CustomerName As String
    Public Property CustomerPhone As String
    Public Property GeneratedAt As String
    ''' <summary>
    ''' Lines starts as an empty list, so rows can be added directly and an unfilled statement has
    ''' no rows rather than a Nothing list.
    ''' </summary>
    Public Property Lines As New List(Of StatementPrintLine)
    Public Property ClosingBalanceText As String
End Class

''' <summary>
''' One statement row. Dates and amounts are preformatted text, and BalanceText is the running
''' balance supplied by the caller, not computed here.
''' </summary>
Public Class StatementPrintLine
    Public Property EntryDate As String
    Public Property DocType As String
    Public Property Reference As String
    Public Property ChargeText As String
    Public Property CreditText As String
    Public Property BalanceText As String
End Class
