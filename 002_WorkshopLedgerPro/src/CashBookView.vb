''' <summary>
''' The Cash Book report as plain, display-ready data.
''' </summary>
Public NotInheritable Class CashBookView

    Public Property Entries As List(Of CashBookEntry)
    Public Property BalanceByMethod As Dictionary(Of String, Decimal)  ' each method's current balance
    Public Property TotalIn As Decimal
    Public Property TotalOut As Decimal
    Public Property ExpectedInDrawer As Decimal  ' what the till should hold

End Class
