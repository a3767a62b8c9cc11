Imports QuestPDF.Fluent
Imports QuestPDF.Helpers
Imports QuestPDF.Infrastructure

''' <summary>
''' Stock issue slip, printed on A5.
''' </summary>
Public NotInheritable Class IssueSlipDocument
    Implements IDocument

    ''' <summary>
    ''' Model whose values fill every text on the slip; Compose and ComposeBody read it when the PDF
    ''' is generated, not when the constructor runs.
    ''' </summary>
    Private ReadOnly _m As IssueSlipModel
    Public Sub New(model As IssueSlipModel)
        _m = model
    End Sub

    ''' <summary>
    ''' Default metadata and settings, so the PDF carries no custom title or author.
    ''' </summary>
    Public Function GetMetadata() As DocumentMetadata Implements IDocument.GetMetadata
        Return DocumentMetadata.Default
    End Function

    Public Function GetSettings() As DocumentSettings Implements IDocument.GetSettings
        Return DocumentSettings.Default
    End Function

    ''' <summary>
    ''' QuestPDF calls this once and fills a single page template; if the table is long, the content
    ''' continues onto further A5 pages, and the footer repeats on each of them.
    ''' </summary>
    Public Sub Compose(container As IDocumentContainer) Implements IDocument.Compose
        container.Page(Sub(page)
                           page.Size(PageSizes.A5)
                           page.Margin(24)
                           page.DefaultTextStyle(Function(x) x.FontSize(10))
                           ' The watermark is applied to the page before its content and footer
                           ' are set.
                           WatermarkHelper.Apply(page)

                           page.Content().Element(AddressOf ComposeBody)

                           page.Footer() _
                               .AlignCenter() _
                               .Text("WorkshopLedger Pro  ·  printed " & _m.PrintedAt) _
                               .FontSize(8).FontColor(Colors.Grey.Medium)
                       End Sub)
    End Sub

    ''' <summary>
    ''' Stacks the body top to bottom: workshop name and heading, four slip fields, the item table,
    ''' then the collection and signature lines.
    ''' </summary>
    Private Sub ComposeBody(container As IContainer)
        container.Column(Sub(col)
                             col.Item().Text(_m.WorkshopName).FontSize(15).Bold()
                             col.Item().PaddingBottom(6).Text("STOCK ISSUE SLIP").FontSize(12).Bold().FontColor(Colors.Blue.Darken2)

                             ' The extra spaces inside the labels are literal text and are printed
                             ' exactly as written.
                             col.Item().Text("Slip:  " & _m.IssueNumber)
                             col.Item().Text("Date:  " & _m.IssueDate)
                             col.Item().Text("Job:   " & _m.JobCardNumber)
                             col.Item().Text("Issued to: " & _m.IssuedTo)

                             ' Widths are shared in the ratio 5:2:2. For example, A5 is 420 points
                             ' wide, less two 24-point margins leaves 372, so Item gets about 207
                             ' points and Qty and Unit about 83 each.
                             col.Item().PaddingTop(8).Table(Sub(table)
                                                                table.ColumnsDefinition(Sub(cols)
                                                                                            cols.RelativeColumn(5)
                                                                                            cols.RelativeColumn(2)
                                                                                            cols.RelativeColumn(2)
                                                                                        End Sub)
                                                                ' QuestPDF repeats the table header at the top of
                                                                ' each page the table spans.
                                                                table.Header(Sub(header)
                                                                                 header.Cell().Element(AddressOf HeadCell).Text("Item")
                                                                                 header.Cell().Element(AddressOf HeadCell).AlignRight().Text("Qty")
                                                                                 header.Cell().Element(AddressOf HeadCell).Text("Unit")
                                                                             End Sub)
                                                                ' Cells fill the three columns left to right and
                                                                ' then wrap to the next row, so each line must add
                                                                ' exactly three cells in this order. An empty Lines
                                                                ' list prints only the header row.
                                                                For Each l In _m.Lines
                                                                    table.Cell().Element(AddressOf BodyCell).Text(l.ItemName)
                                                                    ' QuantityText is printed as given, right-aligned to
                                                                    ' match the Qty header.
                                                                    table.Cell().Element(AddressOf BodyCell).AlignRight().Text(l.QuantityText)
                                                                    table.Cell().Element(AddressOf BodyCell).Text(l.UnitOfMeasure)
                                                                Next
                                                            End Sub)

                             ' These follow the last table row, so on a long slip they can land on
                             ' a later page than the slip fields.
                             col.Item().PaddingTop(28).Text("Collected by: ______________________________")
                             col.Item().PaddingTop(10).Text("Signature: _________________________________")
                         End Sub)
    End Sub

    ''' <summary>
    ''' Header cells get a 1-point medium grey rule, which is heavier than the 0.5-point light rule
    ''' used by BodyCell, and both use the same padding.
    ''' </summary>
    Private Shared Function HeadCell(container As IContainer) As IContainer
        Return container.BorderBottom(1).BorderColor(Colors.Grey.Medium).PaddingVertical(3).PaddingHorizontal(2)
    End Function

    Private Shared Function BodyCell(container As IContainer) As IContainer
        Return container.BorderBottom(0.5F).BorderColor(Colors.Grey.Lighten2).PaddingVertical(3).PaddingHorizontal(2)
    End Function
End Class
