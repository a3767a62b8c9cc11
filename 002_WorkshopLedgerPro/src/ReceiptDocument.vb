Imports QuestPDF.Fluent
Imports QuestPDF.Helpers
Imports QuestPDF.Infrastructure

''' <summary>
''' Narrow receipt PDF (thermal friendly). Width is configurable
''' (58mm / 80mm are typical thermal sizes; we default to 80 mm).
''' </summary>
Public NotInheritable Class ReceiptDocument
    Implements IDocument

    ''' <summary>
    ''' Converts millimetres to PDF points (72 points per inch over 25.4 mm per inch), so the 80
    ''' mm default becomes 80 × 2.83465 ≈ 226.8 points of page width and 58 mm becomes ≈ 164.4
    ''' points.
    ''' </summary>
    Private Const MmToPoints As Single = 2.83465F
    ''' <summary>
    ''' Set once by the constructor; Compose and ComposeBody read every printed value from it
    ''' when the PDF is generated.
    ''' </summary>
    Private ReadOnly _m As ReceiptPrintModel

    Public Sub New(model As ReceiptPrintModel)
        _m = model
    End Sub

    Public Function GetMetadata() As DocumentMetadata Implements IDocument.GetMetadata
        Return DocumentMetadata.Default
    End Function

    Public Function GetSettings() As DocumentSettings Implements IDocument.GetSettings
        Return DocumentSettings.Default
    End Function

    Public Sub Compose(container As IDocumentContainer) Implements IDocument.Compose
        ' A width of zero or less falls back to 80 mm, so a model whose WidthMm was cleared
        ' still renders at the usual thermal width.
        Dim widthMm As Integer = If(_m.WidthMm <= 0, 80, _m.WidthMm)
        Dim widthPt As Single = widthMm * MmToPoints

        container.Page(Sub(page)
                           ' ContinuousSize fixes only the width and lets the height follow
                           ' the content, so the receipt comes out as one long page, as on a
                           ' paper roll, instead of being split into fixed-height pages.
                           page.ContinuousSize(widthPt)
                           page.MarginHorizontal(6)
                           page.MarginVertical(8)
                           ' A monospaced font keeps the space-padded labels below lined up,
                           ' because "Receipt: ", "Date:    ", "Invoice: " and "Method:  " are
                           ' all nine characters wide.
                           page.DefaultTextStyle(Function(x) x.FontSize(8).FontFamily("Consolas"))
                           WatermarkHelper.Apply(page)
                           page.Content().Element(AddressOf ComposeBody)
                       End Sub)
    End Sub

    Private Sub ComposeBody(container As IContainer)
        container.Column(Sub(col)
                             ' The workshop name is always printed, while the address and
                             ' phone lines appear only when they are non-empty.
                             col.Item().AlignCenter().Text(_m.WorkshopName).FontSize(11).Bold()
                             If Not String.IsNullOrEmpty(_m.WorkshopAddress) Then
                                 col.Item().AlignCenter().Text(_m.WorkshopAddress).FontSize(7)
                             End If
                             If Not String.IsNullOrEmpty(_m.WorkshopPhone) Then
                                 col.Item().AlignCenter().Text(_m.WorkshopPhone).FontSize(7)
                             End If

                             col.Item().AlignCenter().PaddingVertical(4).Text("PAYMENT RECEIPT").FontSize(9).Bold()

                             ' The void stamp is drawn only when VoidStamp has text, and it
                             ' sits large and red between the title and the payment details.
                             If Not String.IsNullOrEmpty(_m.VoidStamp) Then
                                 col.Item().AlignCenter().PaddingBottom(3).Text(_m.VoidStamp) _
                                 .FontSize(13).Bold().FontColor("#CC0000")
                             End If

                             col.Item().Text("Receipt: " & _m.ReceiptNumber)
                             col.Item().Text("Date:    " & _m.PaymentDate)
                             col.Item().Text("Invoice: " & _m.InvoiceNumber)
                             col.Item().Text("Customer: " & _m.CustomerName)
                             ' The reference is added in parentheses only when present, so
                             ' "Card" with reference "AB12" prints as "Method:  Card (AB12)".
                             col.Item().Text("Method:  " & _m.PaymentMethod &
                                             If(String.IsNullOrEmpty(_m.Reference), "", " (" & _m.Reference & ")"))

                             col.Item().PaddingTop(4).LineHorizontal(0.5F)
                             ' The amounts are printed exactly as given, because no sums are
                             ' done here and the shown balance is whatever BalanceText holds.
                             col.Item().PaddingTop(2).Row(Sub(r) LabelValue(r, "Invoice total", _m.InvoiceTotalText))
                             col.Item().Row(Sub(r) LabelValue(r, "Paid now", _m.AmountText))
                             col.Item().Row(Sub(r) LabelValue(r, "Paid to date", _m.PaidToDateText))

                             col.Item().PaddingTop(2).LineHorizontal(0.5F)
                             ' The balance row uses the same split as LabelValue but in bold.
                             col.Item().PaddingTop(2).Row(Sub(r)
                                                              r.RelativeItem().Text("BALANCE").Bold()
                                                              r.ConstantItem(90).AlignRight().Text(_m.BalanceText).Bold()
                                                          End Sub)

                             If Not String.IsNullOrEmpty(_m.ServedBy) Then
                                 col.Item().PaddingTop(3).Text("Served by: " & _m.ServedBy)
                             End If

                             col.Item().PaddingTop(6).AlignCenter().Text("Thank you for your patronage").FontSize(7)
                             col.Item().AlignCenter().Text("printed " & _m.PrintedAt).FontSize(6) _
                             .FontColor(Colors.Grey.Medium)
                         End Sub)
    End Sub

    ''' <summary>
    ''' The label takes whatever width is left and the value sits in a fixed 90-point
    ''' right-aligned column, so amounts share one right edge. For example, at 80 mm the page is
    ''' ≈ 226.8 points, minus 12 points of margins, which leaves ≈ 124.8 points for labels.
    ''' </summary>
    Private Shared Sub LabelValue(row As RowDescriptor, label As String, value As String)
        row.RelativeItem().Text(label)
        row.ConstantItem(90).AlignRight().Text(value)
    End Sub
End Class
