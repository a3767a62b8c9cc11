Imports QuestPDF.Fluent
Imports QuestPDF.Helpers
Imports QuestPDF.Infrastructure

''' <summary>
''' Customer-facing ESTIMATE PDF. Shows the workshop identity, the estimate
''' number, line descriptions and totals.
''' </summary>
Public NotInheritable Class EstimateDocument
    Implements IDocument

    ''' <summary>
    ''' Every compose method reads from this model. It is set only in the constructor, and all
    ''' amounts arrive as preformatted text, so this class lays out strings but never calculates or
    ''' formats numbers.
    ''' </summary>
    Private ReadOnly _m As EstimatePrintModel

    ''' <summary>
    ''' The model is stored without a null check, so a Nothing model fails only later, when Compose
    ''' first reads a member.
    ''' </summary>
    Public Sub New(model As EstimatePrintModel)
        _m = model
    End Sub

    ''' <summary>
    ''' No title, author or other metadata is set; QuestPDF defaults are used.
    ''' </summary>
    Public Function GetMetadata() As DocumentMetadata Implements IDocument.GetMetadata
        Return DocumentMetadata.Default
    End Function

    Public Function GetSettings() As DocumentSettings Implements IDocument.GetSettings
        Return DocumentSettings.Default
    End Function

    ''' <summary>
    ''' QuestPDF calls this once to lay out the document. The single page definition overflows onto
    ''' further A4 pages as needed, and QuestPDF repeats the header, footer and page layers on every
    ''' page.
    ''' </summary>
    Public Sub Compose(container As IDocumentContainer) Implements IDocument.Compose
        container.Page(Sub(page)
                           page.Size(PageSizes.A4)
                           page.Margin(28)
                           ' Text with no explicit FontSize falls back to 10 points, for example
                           ' the customer name and the table cells. The optional stamp colour
                           ' "#33CC0000" carries a leading alpha byte, so the large red stamp is
                           ' drawn translucent over the content.
                           page.DefaultTextStyle(Function(x) x.FontSize(10))
                           ' Mandatory watermark
                           WatermarkHelper.Apply(page)
                           ' Optional state stamp.
                           If Not String.IsNullOrEmpty(_m.StateStamp) Then _
                               page.Foreground().AlignCenter().AlignMiddle().Text(_m.StateStamp).FontSize(96).Bold().FontColor("#33CC0000")

                           ' The header and content builders are passed as delegates that QuestPDF
                           ' calls with each slot's container, so they read _m instead of taking
                           ' parameters.
                           page.Header().Element(AddressOf ComposeHeader)
                           page.Content().PaddingVertical(10).Element(AddressOf ComposeContent)
                           ' PrintedAt is concatenated as it stands; with VB's & operator a
                           ' Nothing value becomes an empty string rather than an error.
                           page.Footer().AlignCenter().Text("WorkshopLedger Pro  ·  printed " & _m.PrintedAt).FontSize(8).FontColor(Colors.Grey.Medium)
                       End Sub)
    End Sub

    ''' <summary>
    ''' The header is a two-part row. The workshop block takes whatever width is left, the estimate
    ''' block has a fixed width, and a grey rule underneath separates the header from the content.
    ''' </summary>
    Private Sub ComposeHeader(container As IContainer)
        container.BorderBottom(1).BorderColor(Colors.Grey.Lighten1).PaddingBottom(8).Row(Sub(row)
                          row.RelativeItem().Column(Sub(col)
                                                       col.Item().Text(_m.WorkshopName).FontSize(17).Bold()
                                                       ' IsNullOrEmpty skips both Nothing and "", but a
                                                       ' whitespace-only address still produces a blank
                                                       ' line.
                                                       If Not String.IsNullOrEmpty(_m.WorkshopAddress) Then _
                                                           col.Item().Text(_m.WorkshopAddress).FontSize(9).FontColor(Colors.Grey.Darken1)
                                                       If Not String.IsNullOrEmpty(_m.WorkshopPhone) Then _
                                                           col.Item().Text(_m.WorkshopPhone).FontSize(9).FontColor(Colors.Grey.Darken1)
                                                   End Sub)
                          ' A4 is about 595 points wide, so with 28-point margins on each side the
                          ' 190-point estimate block leaves roughly 349 points for the workshop
                          ' name and address.
                          row.ConstantItem(190).Column(Sub(col)
                                                           col.Item().AlignRight().Text("ESTIMATE").FontSize(17).Bold().FontColor(Colors.Blue.Darken2)
                                                           col.Item().AlignRight().Text(_m.EstimateNumber).FontSize(12)
                                                           ' Date and Status are always printed, so an empty
                                                           ' value still shows its label, for example "Status:
                                                           ' ".
                                                           col.Item().AlignRight().Text("Date: " & _m.EstimateDate).FontSize(9)
                                                           col.Item().AlignRight().Text("Status: " & _m.Status).FontSize(9)
                                                           ' ValidityText appears twice: here in the header,
                                                           ' and again in the small note at the end of the
                                                           ' content.
                                                           If Not String.IsNullOrEmpty(_m.ValidityText) Then _
                                                               col.Item().AlignRight().Text(_m.ValidityText).FontSize(9).FontColor(Colors.Grey.Darken1)
                                                       End Sub)
                      End Sub)
    End Sub

    Private Sub ComposeContent(container As IContainer)
        container.Column(Sub(col)
                             col.Item().PaddingTop(4).Text("Prepared for: " & _m.CustomerName).Bold()
                             If Not String.IsNullOrEmpty(_m.CustomerPhone) Then _
                                 col.Item().Text(_m.CustomerPhone).FontSize(9)
                             ' The vehicle line is printed when either part is present. For
                             ' example, VehicleDesc "Ford Focus" with PlateNumber "AB12" gives
                             ' "Vehicle: Ford Focus  ·  AB12".
                             If Not String.IsNullOrEmpty(_m.VehicleDesc) OrElse Not String.IsNullOrEmpty(_m.PlateNumber) Then _
                                 col.Item().Text(("Vehicle: " & _m.VehicleDesc & If(String.IsNullOrEmpty(_m.PlateNumber), "", "  ·  " & _m.PlateNumber)).Trim()).FontSize(9)

                             ' The relative widths 5:1:2:2 split the table into ten parts, so the
                             ' description column gets half the width and quantity gets a tenth.
                             col.Item().PaddingTop(10).Table(Sub(table)
                                                                 table.ColumnsDefinition(Sub(cols)
                                                                                             cols.RelativeColumn(5)   ' description
                                                                                             cols.RelativeColumn(1)   ' qty
                                                                                             cols.RelativeColumn(2)   ' unit
                                                                                             cols.RelativeColumn(2)   ' amount
                                                                                         End Sub)
                                                                 ' Header cells are repeated at the top of the table
                                                                 ' whenever it breaks onto a new page.
                                                                 table.Header(Sub(header)
                                                                                  header.Cell().Element(AddressOf HeadCell).Text("Description")
                                                                                  header.Cell().Element(AddressOf HeadCell).AlignRight().Text("Qty")
                                                                                  header.Cell().Element(AddressOf HeadCell).AlignRight().Text("Unit")
                                                                                  header.Cell().Element(AddressOf HeadCell).AlignRight().Text("Amount")
                                                                              End Sub)
                                                                 ' The table places cells left to right and wraps
                                                                 ' after four. Each line must therefore add exactly
                                                                 ' four cells in column order; adding a column needs
                                                                 ' both a new definition and a new cell here. An
                                                                 ' empty Lines list leaves only the header row.
                                                                 For Each ln In _m.Lines
                                                                     ' The optional segment label is drawn in 7-point
                                                                     ' grey above the description, inside the same cell.
                                                                     table.Cell().Element(AddressOf BodyCell).Column(Sub(dc)
                                                                                                                         If Not String.IsNullOrEmpty(ln.SegmentLabel) Then _
                                                                                                                             dc.Item().Text(ln.SegmentLabel).FontSize(7).FontColor(Colors.Grey.Darken1)
                                                                                                                         dc.Item().Text(ln.Description)
                                                                                                                     End Sub)
                                                                     ' Quantity, unit price and line total are shown
                                                                     ' exactly as supplied; nothing here checks that
                                                                     ' quantity times unit equals the total.
                                                                     table.Cell().Element(AddressOf BodyCell).AlignRight().Text(ln.QuantityText)
                                                                     table.Cell().Element(AddressOf BodyCell).AlignRight().Text(ln.UnitPriceText)
                                                                     table.Cell().Element(AddressOf BodyCell).AlignRight().Text(ln.LineTotalText)
                                                                 Next
                                                             End Sub)

                             ' Totals stacked right.
                             col.Item().PaddingTop(10).AlignRight().Column(Sub(totals)
                                                                                ' All four rows are always printed, so an empty
                                                                                ' DiscountText still shows its "Discount" label. The
                                                                                ' totals are not cross-checked against the lines.
                                                                                TotalLine(totals, "Subtotal", _m.SubtotalText, False)
                                                                                TotalLine(totals, "Discount", _m.DiscountText, False)
                                                                                TotalLine(totals, "VAT", _m.VatText, False)
                                                                                TotalLine(totals, "TOTAL", _m.TotalText, True)
                                                                            End Sub)

                             If Not String.IsNullOrEmpty(_m.ApprovalText) Then _
                                 col.Item().PaddingTop(8).Text(_m.ApprovalText).FontSize(9).FontColor(Colors.Green.Darken2)

                             ' The approval block is always printed. The name is filled in from
                             ' the model, while the date and signature are left as underscores to
                             ' be completed by hand.
                             col.Item().PaddingTop(24).Text("Customer approval").SemiBold()
                             col.Item().PaddingTop(2).Row(Sub(r)
                                                              r.RelativeItem().Text("Name: " & _m.CustomerName)
                                                              ' This fixed 24-point gap separates the two
                                                              ' equal-width halves of the row.
                                                              r.ConstantItem(24)
                                                              r.RelativeItem().Text("Date: ______________________")
                                                          End Sub)
                             col.Item().PaddingTop(18).Text("Signature: ________________________________________")

                             ' The fixed sentence is appended to the caller's validity wording, so
                             ' ValidityText should not end with its own full stop.
                             If Not String.IsNullOrEmpty(_m.ValidityText) Then _
                                 col.Item().PaddingTop(8).Text(_m.ValidityText & ".  Prices subject to confirmation of parts availability.").FontSize(8).FontColor(Colors.Grey.Darken1)
                         End Sub)
    End Sub

    ''' <summary>
    ''' Each totals row is two fixed 110-point cells, 220 points in all, which the caller
    ''' right-aligns as one block. The bold flag styles both the label and the value through the
    ''' text descriptors returned by Text.
    ''' </summary>
    Private Shared Sub TotalLine(col As ColumnDescriptor, label As String, value As String, bold As Boolean)
        col.Item().Row(Sub(row)
                           Dim a = row.ConstantItem(110).Text(label)
                           Dim b = row.ConstantItem(110).AlignRight().Text(value)
                           If bold Then
                               a.Bold()
                               b.Bold()
                           End If
                       End Sub)
    End Sub

    ''' <summary>
    ''' Header cells get a heavier 1-point medium-grey rule, while body cells get a 0.5-point
    ''' lighter one. Both return the padded container, so the caller's AlignRight and Text apply
    ''' inside the padding.
    ''' </summary>
    Private Shared Function HeadCell(container As IContainer) As IContainer
        Return container.BorderBottom(1).BorderColor(Colors.Grey.Medium).PaddingVertical(3).PaddingHorizontal(2)
    End Function

    Private Shared Function BodyCell(container As IContainer) As IContainer
        Return container.BorderBottom(0.5F).BorderColor(Colors.Grey.Lighten2).PaddingVertical(3).PaddingHorizontal(2)
    End Function
End Class
