Imports QuestPDF.Fluent
Imports QuestPDF.Helpers
Imports QuestPDF.Infrastructure

''' <summary>
''' Lays out an InvoicePrintModel on one QuestPDF page template. Most values, such as the line,
''' payment and total amounts, come in as text that is already formatted, so the class does no
''' arithmetic and no number formatting.
''' </summary>
Public NotInheritable Class InvoiceDocument
    Implements IDocument

    ''' <summary>
    ''' Every compose step reads this model. It is set only in the constructor and never reassigned.
    ''' </summary>
    Private ReadOnly _m As InvoicePrintModel

    Public Sub New(ByVal model As InvoicePrintModel)
        _m = model
    End Sub

    Public Function GetMetadata() As DocumentMetadata Implements IDocument.GetMetadata
        Return DocumentMetadata.Default
    End Function

    Public Function GetSettings() As DocumentSettings Implements IDocument.GetSettings
        Return DocumentSettings.Default
    End Function

    ''' <summary>
    ''' One page template is defined here. When the line item table runs past one sheet, QuestPDF
    ''' repeats the header and footer on every physical page.
    ''' </summary>
    Public Sub Compose(ByVal container As IDocumentContainer) Implements IDocument.Compose
        container.Page(
            Sub(page)
                page.Size(PageSizes.A4)
                ' QuestPDF measures in points, so this leaves a 28-point margin on all four sides.
                page.Margin(28)
                ' Any text that sets no size of its own uses 10, which covers the "Bill to" line
                ' and all table cells.
                page.DefaultTextStyle(Function(x) x.FontSize(10))
                WatermarkHelper.Apply(page)

                ' VOID stamp for voided invoices
                If Not String.IsNullOrEmpty(_m.VoidStamp) Then
                    ' The stamp goes on the foreground layer, so it lies over the invoice content
                    ' rather than behind it. Any non-empty VoidStamp shows, and the model chooses
                    ' its wording.
                    page.Foreground().AlignCenter().AlignMiddle().Text(_m.VoidStamp).
                        FontSize(110).Bold().FontColor("#33CC0000")
                End If

                page.Header().Element(AddressOf ComposeHeader)
                page.Content().PaddingVertical(10).Element(AddressOf ComposeContent)
                ' PrintedAt is joined with &, so whatever its type, its string form is printed.
                page.Footer().AlignCenter().Text("WorkshopLedger Pro  ·  printed " & _m.PrintedAt).FontSize(8).FontColor(Colors.Grey.Medium)
            End Sub)
    End Sub

    Private Sub ComposeHeader(ByVal container As IContainer)
        ' The bottom border and padding divide the header from the body on every page.
        container.BorderBottom(1).BorderColor(Colors.Grey.Lighten1).PaddingBottom(8).Row(
            Sub(row)
                ' The workshop block gets all the width left after the fixed right-hand block.
                row.RelativeItem().Column(
                    Sub(col)
                        col.Item().Text(_m.WorkshopName).FontSize(17).Bold()
                        If Not String.IsNullOrEmpty(_m.WorkshopAddress) Then
                            col.Item().Text(_m.WorkshopAddress).FontSize(9).FontColor(Colors.Grey.Darken1)
                        End If
                        If Not String.IsNullOrEmpty(_m.WorkshopPhone) Then
                            col.Item().Text(_m.WorkshopPhone).FontSize(9).FontColor(Colors.Grey.Darken1)
                        End If
                    End Sub)
                ' The right block is a fixed 180 points wide, so a long invoice number or job
                ' reference wraps inside it and does not push into the workshop block.
                row.ConstantItem(180).Column(
                    Sub(col)
                        col.Item().AlignRight().Text("INVOICE").FontSize(17).Bold().FontColor(Colors.Blue.Darken2)
                        col.Item().AlignRight().Text(_m.InvoiceNumber).FontSize(12)
                        ' Date and Status always print, even when empty, in which case only the
                        ' label shows.
                        col.Item().AlignRight().Text("Date: " & _m.InvoiceDate).FontSize(9)
                        col.Item().AlignRight().Text("Status: " & _m.Status).FontSize(9)
                        If Not String.IsNullOrEmpty(_m.JobReference) Then
                            col.Item().AlignRight().Text(_m.JobReference).FontSize(9).FontColor(Colors.Grey.Darken1)
                        End If
                    End Sub)
            End Sub)
    End Sub

    Private Sub ComposeContent(ByVal container As IContainer)
        container.Column(
            Sub(col)
                col.Item().PaddingTop(4).Text("Bill to: " & _m.CustomerName).Bold()
                If Not String.IsNullOrEmpty(_m.CustomerPhone) Then col.Item().Text(_m.CustomerPhone).FontSize(9)
                If Not String.IsNullOrEmpty(_m.VehicleDesc) Then col.Item().Text("Vehicle: " & _m.VehicleDesc).FontSize(9)

                ' Line items
                col.Item().PaddingTop(10).Table(
                    Sub(table)
                        ' The table width is split into 10 parts. Description gets half, quantity
                        ' gets a tenth, and unit and amount get a fifth each.
                        table.ColumnsDefinition(
                            Sub(cols)
                                cols.RelativeColumn(5)
                                cols.RelativeColumn(1)
                                cols.RelativeColumn(2)
                                cols.RelativeColumn(2)
                            End Sub)

                        ' A table header repeats at the top of each page when the table spans
                        ' pages.
                        table.Header(
                            Sub(header)
                                header.Cell().Element(AddressOf HeadCell).Text("Description")
                                header.Cell().Element(AddressOf HeadCell).AlignRight().Text("Qty")
                                header.Cell().Element(AddressOf HeadCell).AlignRight().Text("Unit")
                                header.Cell().Element(AddressOf HeadCell).AlignRight().Text("Amount")
                            End Sub)

                        ' Cells fill left to right, so each line must add exactly four cells to
                        ' keep its columns lined up. If Lines is empty, only the header row
                        ' appears.
                        For Each line As InvoicePrintLine In _m.Lines
                            table.Cell().Element(AddressOf BodyCell).Text(line.Description)
                            table.Cell().Element(AddressOf BodyCell).AlignRight().Text(line.QuantityText)
                            table.Cell().Element(AddressOf BodyCell).AlignRight().Text(line.UnitPriceText)
                            table.Cell().Element(AddressOf BodyCell).AlignRight().Text(line.LineTotalText)
                        Next
                    End Sub)

                ' Payments
                If _m.Payments IsNot Nothing AndAlso _m.Payments.Count > 0 Then
                    ' Unlike the line items, the whole payments heading and table are left out
                    ' when Payments is Nothing or has no entries.
                    col.Item().PaddingTop(10).Text("Payments received").SemiBold()
                    col.Item().Table(
                        Sub(table)
                            table.ColumnsDefinition(
                                Sub(cols)
                                    ' The width is split into 13 parts, 3:3:4:3, which gives the
                                    ' reference column the most room.
                                    cols.RelativeColumn(3)
                                    cols.RelativeColumn(3)
                                    cols.RelativeColumn(4)
                                    cols.RelativeColumn(3)
                                End Sub)
                            table.Header(
                                Sub(header)
                                    header.Cell().Element(AddressOf HeadCell).Text("Date")
                                    header.Cell().Element(AddressOf HeadCell).Text("Method")
                                    header.Cell().Element(AddressOf HeadCell).Text("Reference")
                                    header.Cell().Element(AddressOf HeadCell).AlignRight().Text("Amount")
                                End Sub)
                            ' Each payment adds four cells, one for each column defined above.
                            For Each p As InvoicePrintPayment In _m.Payments
                                table.Cell().Element(AddressOf BodyCell).Text(p.DateText)
                                table.Cell().Element(AddressOf BodyCell).Text(p.Method)
                                table.Cell().Element(AddressOf BodyCell).Text(p.Reference)
                                table.Cell().Element(AddressOf BodyCell).AlignRight().Text(p.AmountText)
                            Next
                        End Sub)
                End If

                ' Totals block
                col.Item().PaddingTop(10).AlignRight().Column(
                    Sub(totals)
                        ' All six rows always print in this order, whatever their values. An empty
                        ' string still shows its label with a blank value.
                        TotalLine(totals, "Subtotal", _m.SubtotalText, False)
                        TotalLine(totals, "Discount", _m.DiscountText, False)
                        TotalLine(totals, "VAT", _m.VatText, False)
                        TotalLine(totals, "TOTAL", _m.TotalText, True)
                        TotalLine(totals, "Paid to date", _m.PaidText, False)
                        TotalLine(totals, "Balance due", _m.BalanceText, True)
                    End Sub)
            End Sub)
    End Sub

    ''' <summary>
    ''' Each row is two fixed 110-point items, 220 points in all. The caller's AlignRight moves that
    ''' block to the right edge.
    ''' </summary>
    Private Shared Sub TotalLine(ByVal col As ColumnDescriptor, ByVal label As String, ByVal value As String, ByVal bold As Boolean)
        col.Item().Row(
            Sub(row)
                ' The two text descriptors are kept so that bold can be applied after they are
                ' created.
                Dim l = row.ConstantItem(110).Text(label)
                Dim v = row.ConstantItem(110).AlignRight().Text(value)
                If bold Then
                    l.Bold()
                    v.Bold()
                End If
            End Sub)
    End Sub

    ''' <summary>
    ''' A header cell gets a 1-point medium grey underline, heavier than the 0.5-point light rule in
    ''' BodyCell. Returning the container lets callers chain alignment and text onto it.
    ''' </summary>
    Private Shared Function HeadCell(ByVal container As IContainer) As IContainer
        Return container.BorderBottom(1).BorderColor(Colors.Grey.Medium).
            PaddingVertical(3).PaddingHorizontal(2)
    End Function

    Private Shared Function BodyCell(ByVal container As IContainer) As IContainer
        Return container.BorderBottom(0.5).BorderColor(Colors.Grey.Lighten2).
            PaddingVertical(3).PaddingHorizontal(2)
    End Function
End Class
