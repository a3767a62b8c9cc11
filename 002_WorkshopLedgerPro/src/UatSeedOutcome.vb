''' <summary>
''' What a seed run produced, for the "Seeded UAT data" audit note and
''' the Developer Tools summary. Status/payment-method maps double as the
''' per-scenario coverage checklist (every value a user can set shows a
''' positive count).
''' </summary>
Public NotInheritable Class UatSeedOutcome
    Public Property ServiceLaneJobs As Integer
    Public Property BulkLaneJobs As Integer
    ''' <summary>
    ''' These maps use the default string comparer, so keys are case-sensitive and "Paid" and
    ''' "paid" are counted separately.
    ''' </summary>
    Public Property StatusCounts As New Dictionary(Of String, Integer)
    Public Property InvoiceStatusCounts As New Dictionary(Of String, Integer)
    Public Property PaymentMethodCounts As New Dictionary(Of String, Integer)
    Public Property SplitPaymentInvoices As Integer
    Public Property VoidedPayments As Integer
    Public Property WriteOffs As Integer
    Public Property PartReturns As Integer
    Public Property DefectiveReturns As Integer
    Public Property StockAdjustments As Integer
    Public Property VoidedExpenses As Integer
    Public Property SupersededEstimates As Integer

    ''' <summary>
    ''' Works on whatever map is passed, which must not be Nothing. TryGetValue leaves c at 0
    ''' for an absent key, so the first bump stores 1 and the second stores 2.
    ''' </summary>
    Public Sub Bump(map As Dictionary(Of String, Integer), key As String)
        ' Null keys are tallied under "(none)" because a Dictionary cannot hold a null key.
        If key Is Nothing Then key = "(none)"
        Dim c As Integer = 0
        map.TryGetValue(key, c)
        map(key) = c + 1
    End Sub
End Class
