''' <summary>
''' A fixed set of expense category names held as string constants. The class cannot be
''' instantiated and is used only through its shared members.
''' </summary>
Public NotInheritable Class ExpenseCategories

    ' Constants prevent typos and enable IntelliSense.
    Public Const Rent As String = "Rent"
    Public Const Utilities As String = "Utilities"
    Public Const Salaries As String = "Salaries"
    Public Const LabourCost As String = "LabourCost"     ' covers tech bills without building the HR module
    Public Const ShopSupplies As String = "ShopSupplies"
    Public Const Consumables As String = "Consumables"
    Public Const Transport As String = "Transport"
    Public Const Maintenance As String = "Maintenance"
    Public Const Miscellaneous As String = "Miscellaneous"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The order of this array is the order All returns. A new constant must also be added
    ''' here, or IsValid will reject it.
    ''' </summary>
    Private Shared ReadOnly _all As String() = {
        Rent, Utilities, Salaries, LabourCost, ShopSupplies,
        Consumables, Transport, Maintenance, Miscellaneous
    }

    Public Shared Function All() As IReadOnlyList(Of String)
        Return _all
    End Function

    ''' <summary>
    ''' The match ignores case, so "rent" is valid. Null or empty input returns False, and a
    ''' padded value such as " Rent" is not trimmed, so it fails.
    ''' </summary>
    Public Shared Function IsValid(category As String) As Boolean
        If String.IsNullOrEmpty(category) Then Return False
        For Each c In _all
            If String.Equals(c, category, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

End Class
