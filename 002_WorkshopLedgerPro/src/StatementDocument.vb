Imports QuestPDF.Fluent
Imports QuestPDF.Helpers
Imports QuestPDF.Infrastructure

''' <summary>
''' Lays out an A4 statement from a StatementPrintModel. Dates and amounts arrive as ready-made
''' text, so this class does no arithmetic or formatting. It only places values on the page.
''' </summary>
Public NotInheritable Class StatementDocument
    Implements IDocument
    Private ReadOnly _m As StatementPrintModel
    ''' <summary>
    ''' No null check is made here, so a missing model only fails once Compose starts reading _m.
    ''' </summary>
    Public Sub New(ByVal model As StatementPrintModel)
        _m = model
    End Sub
    ''' <summary>
    ''' Default metadata, so no title or author is written into the PDF.
    ''' </summary>
    Public Function GetMetadata() As QuestPDF.Infrastructure.DocumentMetadata Implements QuestPDF.Infrastructure.IDocument.GetMetadata
        Return DocumentMetadata.Default
    End Function
    Public Function GetSettings() As QuestPDF.Infrastructure.DocumentSettings Implements QuestPDF.Infrastructure.IDocument.GetSettings
        Return DocumentSettings.Default
    End Function
    ''' <summary>
    ''' QuestPDF repeats the header and footer on every page when the charges table runs past one
    ''' page. The 28-point margin leaves 595.28 - 56 = 539.28 points of width for every slot. The
    ''' 10-point default applies to all text that does not set its own size.
    ''' </summary>
    Public Sub Compose(ByVal container As QuestPDF.Infrastructure.IDocumentContainer) Implements QuestPDF.Infrastructure.IDocument.Compose
        container.Page(Sub(page)
                           page.Size(PageSizes.A4)
                           page.Margin(28)
                           page.DefaultTextStyle(Function(x) x.FontSize(10))
                           ' Called on the page descriptor before the header, content and footer
                           ' slots are filled.
                           WatermarkHelper.Apply(page)
                           page.Header().Element(AddressOf ComposeHeader)
                           page.Content().PaddingVertical(10).Element(AddressOf ComposeContent)
                           ' In VB, & treats a Nothing GeneratedAt as an empty string, so the
                           ' footer then just ends with "generated ".
                           page.Footer().AlignCenter().Text("WorkshopLedger Pro  ·  generated " & _m.GeneratedAt).FontSize(8).FontColor(Colors.Grey.Medium)
                       End Sub)
    End Sub
    ''' <summary>
    ''' The right column is fixed at 200 points. The relative left column takes the rest: 539.28 -
    ''' 200 = 339.28 points for the workshop details.
    ''' </summary>
    Private Sub ComposeHeader(ByVal container As QuestPDF.Infrastructure.IContainer)
        container.BorderBottom(1).BorderColor(Colors.Grey.Lighten1).PaddingBottom(8).Row(Sub(row)
                          row.RelativeItem(1).Column(Sub(col)
                                                        col.Item().Text(_m.WorkshopName).FontSize(17).Bold()
                                                        ' Empty or Nothing address and phone lines are
                                                        ' skipped entirely, so no blank gap is left.
                                                        ' WorkshopName and CustomerName are always printed,
                                                        ' even when empty.
                                                        If Not String.IsNullOrEmpty(_m.WorkshopAddress) Then col.Item().Text(_m.WorkshopAddress).FontSize(9).FontColor(Colors.Grey.Darken1)
                                                        If Not String.IsNullOrEmpty(_m.WorkshopPhone) Then col.Item().Text(_m.WorkshopPhone).FontSize(9).FontColor(Colors.Grey.Darken1)
                                                    End Sub)
                          row.ConstantItem(200).Column(Sub(col)
                                                          col.Item().AlignRight().Text("STATEMENT").FontSize(17).Bold().FontColor(Colors.Blue.Darken2)
                                                          col.Item().AlignRight().Text(_m.CustomerName).FontSize(11)
                                                          If Not String.IsNullOrEmpty(_m.CustomerPhone) Then col.Item().AlignRight().Text(_m.CustomerPhone).FontSize(9)
                                                      End Sub)
                      End Sub)
    End Sub
    Private Sub ComposeContent(ByVal container As QuestPDF.Infrastructure.IContainer)
        container.Column(Sub(col)
                             col.Item().PaddingTop(6).Table(Sub(table)
                                                                table.ColumnsDefinition(Sub(cols)
                                                                                            ' The date column is fixed at 78 points. The five
                                                                                            ' equal relative columns split the rest: (539.28 -
                                                                                            ' 78) / 5 ≈ 92.26 points each.
                                                                                            cols.ConstantColumn(78)
                                                                                            cols.RelativeColumn(2)
                                                                                            cols.RelativeColumn(2)
                                                                                            cols.RelativeColumn(2)
                                                                                            cols.RelativeColumn(2)
                                                                                            cols.RelativeColumn(2)
                                                                                        End Sub)
                                                                ' A table header is repeated at the top of each page
                                                                ' the table spans.
                                                                table.Header(Sub(header)
                                                                                 header.Cell().Element(AddressOf HeadCell).Text("Date")
                                                                                 header.Cell().Element(AddressOf HeadCell).Text("Type")
                                                                                 header.Cell().Element(AddressOf HeadCell).Text("Reference")
                                                                                 header.Cell().Element(AddressOf HeadCell).AlignRight().Text("Charge")
                                                                                 header.Cell().Element(AddressOf HeadCell).AlignRight().Text("Credit")
                                                                                 header.Cell().Element(AddressOf HeadCell).AlignRight().Text("Balance")
                                                                             End Sub)
                                                                ' Cells fill the grid row by row, so each line must
                                                                ' add exactly six cells. Adding a column means
                                                                ' changing the definition, the header and this loop
                                                                ' together, or the cells shift into the wrong rows.
                                                                ' An empty Lines prints only the header row, and a
                                                                ' Nothing Lines throws.
                                                                For Each l In _m.Lines
                                                                    table.Cell().Element(AddressOf BodyCell).Text(l.EntryDate)
                                                                    table.Cell().Element(AddressOf BodyCell).Text(l.DocType)
                                                                    table.Cell().Element(AddressOf BodyCell).Text(l.Reference)
                                                                    ' Charge, credit and balance are printed exactly as
                                                                    ' supplied. The running balance is never
                                                                    ' recalculated here.
                                                                    table.Cell().Element(AddressOf BodyCell).AlignRight().Text(l.ChargeText)
                                                                    table.Cell().Element(AddressOf BodyCell).AlignRight().Text(l.CreditText)
                                                                    table.Cell().Element(AddressOf BodyCell).AlignRight().Text(l.BalanceText)
                                                                Next
                                                            End Sub)
                             ' The two fixed items total 260 points and sit against the right
                             ' margin, under the amount columns.
                             col.Item().PaddingTop(10).AlignRight().Row(Sub(row)
                                                                            row.ConstantItem(140).Text("Balance due").Bold()
                                                                            ' Printed as supplied. Nothing here checks it
                                                                            ' against the last row's BalanceText.
                                                                            row.ConstantItem(120).AlignRight().Text(_m.ClosingBalanceText).Bold()
                                                                        End Sub)
                         End Sub)
    End Sub
    ''' <summary>
    ''' Header cells get a darker 1-point rule, while body rows get a 0.5-point light rule, which
    ''' sets the header apart. Alignment is chained after this helper by the caller.
    ''' </summary>
    Private Shared Function HeadCell(ByVal container As QuestPDF.Infrastructure.IContainer) As QuestPDF.Infrastructure.IContainer
        Return container.BorderBottom(1).BorderColor(Colors.Grey.Medium).PaddingVertical(3).PaddingHorizontal(2)
    End Function
    Private Shared Function BodyCell(ByVal container As QuestPDF.Infrastructure.IContainer) As QuestPDF.Infrastructure.IContainer
        Return container.BorderBottom(0.5F).BorderColor(Colors.Grey.Lighten2).PaddingVertical(3).PaddingHorizontal(2)
    End Function
End Class
