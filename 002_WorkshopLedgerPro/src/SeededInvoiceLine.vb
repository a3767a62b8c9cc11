''' <summary>
''' The in-memory shape of an invoice line the job wizard proposes for
''' invoicing. The wizard holds a list of these.
''' </summary>
Public NotInheritable Class SeededInvoiceLine
    Public Property LineType As String
    Public Property Description As String
    Public Property Quantity As Decimal
    Public Property UnitPrice As Decimal
    Public Property InventoryItemId As Long?
    Public Property JobSegmentId As Long?
    Public Property Source As String
    Public Property IncludeByDefault As Boolean

    ''' <summary>Read-only. Computed from Quantity and UnitPrice alone.</summary>
    Public ReadOnly Property LineTotal As Decimal
        Get
            ' This is recomputed on every read, so editing Quantity or UnitPrice updates it at
            ' once. Both are Decimal, so 2.5 × 4000 gives exactly 10000 with no binary
            ' rounding, and nothing else affects the result.
            Return Me.Quantity * Me.UnitPrice
        End Get
    End Property
End Class
