Imports QuestPDF.Fluent
Imports QuestPDF.Helpers
Imports QuestPDF.Infrastructure

''' <summary>
''' Generic <see cref="IDocument"/> that renders a <see cref="ReportData"/>
''' — company header, title, an optional subtitle and a table with an
''' optional totals row, all on landscape A4. Shared by every data-listing
''' report so each report module only has to build a <see cref="ReportData"/>.
''' </summary>
Public NotInheritable Class TabularReportDocument
    Implements IDocument

    ''' <summary>
    ''' Every compose callback reads from this one model, and it is the only instance state the
    ''' class keeps.
    ''' </summary>
    Private ReadOnly _m As ReportData

    Public Sub New(data As ReportData)
        _m = data
    End Sub

    Public Function GetMetadata() As DocumentMetadata Implements IDocument.GetMetadata
        Return DocumentMetadata.Default
    End Function

    Public Function GetSettings() As DocumentSettings Implements IDocument.GetSettings
        Return DocumentSettings.Default
    End Function

    ''' <summary>
    ''' A single page descriptor is declared. QuestPDF flows the content across as many pages as it
    ''' needs and repeats the header, the footer and the watermark layer on each page.
    ''' </summary>
    Public Sub Compose(container As IDocumentContainer) Implements IDocument.Compose
        container.Page(Sub(page)
                           page.Size(PageSizes.A4.Landscape())
                           page.Margin(24)
                           page.DefaultTextStyle(Function(x) x.FontSize(9))
                           ' The watermark goes on the Foreground layer, so it is drawn over the
                           ' header, the tables and the footer even though it is added before
                           ' them. When TrialWatermark.Caption is empty, nothing is added.
                           WatermarkHelper.Apply(page)
                           page.Header().Element(AddressOf ComposeHeader)
                           page.Content().PaddingVertical(8).Element(AddressOf ComposeBody)
                           ' GeneratedAt is inserted through string interpolation, so the footer
                           ' shows the value's default string form.
                           page.Footer().AlignCenter().Text(
                               $"WorkshopLedger Pro  ·  generated {_m.GeneratedAt}"
                           ).FontSize(8).FontColor(Colors.Grey.Medium)
                       End Sub)
    End Sub

    ''' <summary>
    ''' The workshop name takes whatever width the fixed 220-point title box leaves. An empty or
    ''' Nothing name falls back to the product name. The subtitle line is added only when the
    ''' subtitle has text.
    ''' </summary>
    Private Sub ComposeHeader(container As IContainer)
        container.BorderBottom(1).BorderColor(Colors.Grey.Lighten1).PaddingBottom(6).Column(
            Sub(col)
                col.Item().Row(Sub(row)
                                   row.RelativeItem().Text(If(String.IsNullOrEmpty(_m.WorkshopName), "WorkshopLedger Pro", _m.WorkshopName)) _
                                      .FontSize(13).Bold()
                                   row.ConstantItem(220).AlignRight().Text(_m.Title) _
                                      .FontSize(13).Bold().FontColor(Colors.Blue.Darken2)
                               End Sub)
                If Not String.IsNullOrEmpty(_m.Subtitle) Then
                    col.Item().Text(_m.Subtitle).FontSize(9).FontColor(Colors.Grey.Darken1)
                End If
            End Sub)
    End Sub

    ''' <summary>
    ''' The main table is always rendered. The detail section and its heading, which falls back to
    ''' "Detail", appear only when HasDetail is set.
    ''' </summary>
    Private Sub ComposeBody(container As IContainer)
        container.Column(Sub(col)
                             col.Item().Element(AddressOf ComposeMainTable)
                             If _m.HasDetail Then
                                 col.Item().PaddingTop(14) _
                                    .Text(If(String.IsNullOrEmpty(_m.DetailTitle), "Detail", _m.DetailTitle)) _
                                    .FontSize(11).Bold().FontColor(Colors.Blue.Darken2)
                                 col.Item().PaddingTop(4).Element(AddressOf ComposeDetailTable)
                             End If
                         End Sub)
    End Sub

    Private Sub ComposeMainTable(container As IContainer)
        RenderTable(container, _m.Columns, _m.Rows, _m.TotalsLabel, _m.Totals)
    End Sub

    Private Sub ComposeDetailTable(container As IContainer)
        ' Passing Nothing for the totals means a detail table never gets a totals row.
        RenderTable(container, _m.DetailColumns, _m.DetailRows, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Each row is an array of cell strings indexed by column position. The header row is repeated
    ''' at the top of every page the table spans. When rows is empty, only the header row is drawn.
    ''' </summary>
    Private Shared Sub RenderTable(container As IContainer,
                                   columns As List(Of ReportColumn),
                                   rows As List(Of String()),
                                   totalsLabel As String,
                                   totals As String())
        container.Table(Sub(table)
                            table.ColumnsDefinition(Sub(cols)
                                                        ' Each column gets one relative unit, so the widths
                                                        ' are equal. With 5 columns, each gets one fifth of
                                                        ' the page width.
                                                        For Each unused In columns
                                                            cols.RelativeColumn()
                                                        Next
                                                    End Sub)
                            table.Header(Sub(header)
                                             For Each col In columns
                                                 Dim cell = header.Cell().Element(AddressOf HeadCell)
                                                 If col.AlignRight Then
                                                     cell.AlignRight().Text(col.Header)
                                                 Else
                                                     cell.Text(col.Header)
                                                 End If
                                             Next
                                         End Sub)
                            ' Each row emits exactly columns.Count cells, which keeps the grid
                            ' aligned. Short rows are padded with blanks and extra values are
                            ' ignored. For example, with 4 columns the row {"A","B"} renders as A,
                            ' B, blank, blank.
                            For Each row In rows
                                For i = 0 To columns.Count - 1
                                    Dim cell = table.Cell().Element(AddressOf BodyCell)
                                    Dim txt = If(i < row.Length, row(i), "")
                                    If columns(i).AlignRight Then
                                        cell.AlignRight().Text(txt)
                                    Else
                                        cell.Text(txt)
                                    End If
                                Next
                            Next
                            ' The totals row is drawn only when a totals array is given. A
                            ' non-empty label replaces whatever totals(0) holds. For example, with
                            ' 3 columns, the label "Total" and totals {"", "", "120.00"}, the row
                            ' renders as Total, blank, 120.00 in bold.
                            If totals IsNot Nothing Then
                                For i = 0 To columns.Count - 1
                                    Dim cell = table.Cell().Element(AddressOf TotalCell)
                                    Dim txt = If(i = 0 AndAlso
                                                 Not String.IsNullOrEmpty(totalsLabel),
                                                 totalsLabel,
                                                 If(i < totals.Length, totals(i), ""))
                                    If columns(i).AlignRight Then
                                        cell.AlignRight().Text(txt).Bold()
                                    Else
                                        cell.Text(txt).Bold()
                                    End If
                                Next
                            End If
                        End Sub)
    End Sub

    ''' <summary>
    ''' Header cells get a shaded background and a rule beneath them. Body cells get thin
    ''' separators, and the totals row has a heavier rule above it.
    ''' </summary>
    Private Shared Function HeadCell(container As IContainer) As IContainer
        Return container.Background(Colors.Grey.Lighten3) _
                        .BorderBottom(1).BorderColor(Colors.Grey.Medium) _
                        .PaddingVertical(3).PaddingHorizontal(3)
    End Function

    Private Shared Function BodyCell(container As IContainer) As IContainer
        Return container.BorderBottom(0.5F).BorderColor(Colors.Grey.Lighten2) _
                        .PaddingVertical(2).PaddingHorizontal(3)
    End Function

    Private Shared Function TotalCell(container As IContainer) As IContainer
        Return container.BorderTop(1).BorderColor(Colors.Grey.Medium) _
                        .PaddingVertical(3).PaddingHorizontal(3)
    End Function
End Class
