''' <summary>
''' tblCashCategories -- one master list type for Income AND another for Expense.
''' </summary>
Public Class CashCategory
    ''' <summary>
    ''' Holds one row of tblCashCategories. CategoryType carries one of these two constants, as
    ''' normalised by CashCategoryService, and the timestamps are UTC round-trip strings.
    ''' </summary>
    Public Const Income As String = "Income"
    Public Const Expense As String = "Expense"

    Public Property CashCategoryId As Long
    Public Property CategoryType As String
    Public Property Name As String
    Public Property IsBuiltIn As Boolean
    Public Property IsActive As Boolean
    Public Property CreatedAt As String
    Public Property UpdatedAt As String
End Class
