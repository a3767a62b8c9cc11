''' <summary>
''' Backend-agnostic description of a tabular report.
''' </summary>
Public Class ReportColumn
    Public Property Header As String
    Public Property AlignRight As Boolean

    ''' <summary>
    ''' Leaves Header as Nothing and AlignRight as False.
    ''' </summary>
    Public Sub New()
    End Sub
    Public Sub New(header As String, Optional alignRight As Boolean = False)
        Me.Header = header
        Me.AlignRight = alignRight
    End Sub
End Class

Public Class ReportData
    Public Property Title As String
    Public Property Subtitle As String
    Public Property WorkshopName As String
    Public Property GeneratedAt As String

    ''' <summary>
    ''' Each row is one array of cell texts. Nothing checks that its length matches Columns.
    ''' </summary>
    Public Property Columns As New List(Of ReportColumn)
    Public Property Rows As New List(Of String())
    Public Property TotalsLabel As String
    ''' <summary>
    ''' Totals stays Nothing until it is assigned.
    ''' </summary>
    Public Property Totals As String()

    Public Property DetailTitle As String
    Public Property DetailColumns As New List(Of ReportColumn)
    Public Property DetailRows As New List(Of String())

    ''' <summary>
    ''' Only detail columns count here, so detail rows added without any detail columns still give
    ''' False.
    ''' </summary>
    Public ReadOnly Property HasDetail As Boolean
        Get
            Return DetailColumns.Count > 0
        End Get
    End Property

    Public Sub AddColumn(header As String, Optional alignRight As Boolean = False)
        Columns.Add(New ReportColumn(header, alignRight))
    End Sub
    ''' <summary>
    ''' If the caller passes an existing array, that same array is stored, so later changes to it
    ''' alter the row.
    ''' </summary>
    Public Sub AddRow(ParamArray cells As String())
        Rows.Add(cells)
    End Sub
    Public Sub AddDetailColumn(header As String, Optional alignRight As Boolean = False)
        DetailColumns.Add(New ReportColumn(header, alignRight))
    End Sub
    Public Sub AddDetailRow(ParamArray cells As String())
        DetailRows.Add(cells)
    End Sub
End Class
