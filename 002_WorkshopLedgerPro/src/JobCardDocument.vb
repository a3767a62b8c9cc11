Imports QuestPDF.Fluent
Imports QuestPDF.Helpers
Imports QuestPDF.Infrastructure

''' <summary>
''' Lays out one QuestPDF page from the JobCardPrintModel that the constructor stores in a read-only
''' field. Compose sets the page size, margins and default text size, then passes the header,
''' content and footer slots to private composer methods. ComposeContent stacks the customer and
''' vehicle boxes, the job-details strip, two free-text blocks and two tables, and each of these is
''' built by its own method. Both tables take their cell styling from HeaderCell and BodyCell. Most
''' values that may be blank go through NonEmpty. The constructor does not check the model, and
''' every composer reads from it only while Compose runs.
''' </summary>
Public NotInheritable Class JobCardDocument
    Implements IDocument

    ''' <summary>
    ''' The composers only read this model and never assign to it, so the printed page shows
    ''' whatever the model holds at the moment Compose runs.
    ''' </summary>
    Private ReadOnly _m As JobCardPrintModel

    Public Sub New(model As JobCardPrintModel)
        _m = model
    End Sub

    ''' <summary>
    ''' Returns the library default unchanged, so the document carries no custom title, author or
    ''' other metadata.
    ''' </summary>
    Public Function GetMetadata() As DocumentMetadata Implements IDocument.GetMetadata
        Return DocumentMetadata.Default
    End Function

    ''' <summary>
    ''' Returns the library default settings unchanged.
    ''' </summary>
    Public Function GetSettings() As DocumentSettings Implements IDocument.GetSettings
        Return DocumentSettings.Default
    End Function

    Public Sub Compose(container As IDocumentContainer) Implements IDocument.Compose
        ' Only one page descriptor is defined. If the content outgrows one A4 sheet, QuestPDF
        ' flows it onto further pages and repeats the same header and footer on each.
        container.Page(Sub(page)
                           page.Size(PageSizes.A4)
                           ' A margin of 28 points is just under 1 cm. It leaves a usable width of
                           ' 595.28 − 56 = 539.28 points, which the column widths below share.
                           page.Margin(28, Unit.Point)
                           ' This is the base size for all text. Every explicit FontSize call
                           ' further down overrides it for that text only.
                           page.DefaultTextStyle(Function(x) x.FontSize(10))

                           WatermarkHelper.Apply(page)
                           page.Header().Element(AddressOf ComposeHeader)
                           ' The 10-point vertical padding keeps the body clear of the header's
                           ' bottom rule and of the footer.
                           page.Content().PaddingVertical(10, Unit.Point).Element(AddressOf ComposeContent)
                           ' PrintedAt is joined with & and does not go through NonEmpty. A value
                           ' of Nothing therefore prints the label followed by nothing, not by a
                           ' dash.
                           page.Footer().AlignCenter().Text("WorkshopLedger Pro  ·  printed " & _m.PrintedAt) _
                               .FontSize(8).FontColor(Colors.Grey.Medium)
                       End Sub)
    End Sub

    Private Sub ComposeHeader(container As IContainer)
        ' The fixed right column takes 180 points of the 539.28-point width, so the workshop block
        ' on the left gets the remaining 359.28 points.
        container.BorderBottom(1).BorderColor(Colors.Grey.Lighten1).PaddingBottom(8, Unit.Point).Row(Sub(row)
                          row.RelativeItem(1).Column(Sub(col)
                                                         ' WorkshopName is printed as it is, with no dash
                                                         ' when blank. The address and phone lines below are
                                                         ' left out entirely when they are null or empty. A
                                                         ' value of only spaces still prints, because the
                                                         ' test is IsNullOrEmpty and not IsNullOrWhiteSpace.
                                                         col.Item().Text(_m.WorkshopName).FontSize(17).Bold()
                                                         If Not String.IsNullOrEmpty(_m.WorkshopAddress) Then _
                                                             col.Item().Text(_m.WorkshopAddress).FontSize(9).FontColor(Colors.Grey.Darken1)
                                                         If Not String.IsNullOrEmpty(_m.WorkshopPhone) Then _
                                                             col.Item().Text(_m.WorkshopPhone).FontSize(9).FontColor(Colors.Grey.Darken1)
                                                     End Sub)
                          row.ConstantItem(180).Column(Sub(col)
                                                           col.Item().AlignRight().Text("JOB CARD").FontSize(17).Bold().FontColor(Colors.Blue.Darken2)
                                                           col.Item().AlignRight().Text(_m.JobCardNumber).FontSize(12)
                                                           ' Status and DateOpened are joined with & and do not
                                                           ' go through NonEmpty. A blank value leaves just the
                                                           ' label, such as "Status: ".
                                                           col.Item().AlignRight().Text("Status: " & _m.Status).FontSize(9)
                                                           col.Item().AlignRight().Text("Opened: " & _m.DateOpened).FontSize(9)
                                                       End Sub)
                      End Sub)
    End Sub

    Private Sub ComposeContent(container As IContainer)
        container.Column(Sub(col)
                             ' The two relative items share the width equally after the 16-point
                             ' gap is taken out. That gives (539.28 − 16) / 2 ≈ 261.6 points for
                             ' each box.
                             col.Item().PaddingTop(6, Unit.Point).Row(Sub(row)
                                                                          row.RelativeItem().Element(AddressOf ComposeCustomer)
                                                                          ' An empty constant item of 16 points works as a
                                                                          ' spacer between the two boxes.
                                                                          row.ConstantItem(16)
                                                                          row.RelativeItem().Element(AddressOf ComposeVehicle)
                                                                      End Sub)

                             col.Item().PaddingTop(10, Unit.Point).Element(AddressOf ComposeJobDetails)

                             ' The heading always prints. The text under it goes through NonEmpty,
                             ' so a blank complaint prints as "-" and a long one wraps across the
                             ' full content width.
                             col.Item().PaddingTop(10, Unit.Point).Text("Customer complaint").Bold().FontColor(Colors.Grey.Darken2)
                             col.Item().PaddingTop(2, Unit.Point).Text(NonEmpty(_m.Complaint))

                             col.Item().PaddingTop(8, Unit.Point).Text("Diagnosis").Bold().FontColor(Colors.Grey.Darken2)
                             col.Item().PaddingTop(2, Unit.Point).Text(NonEmpty(_m.Diagnosis))

                             ' The heading and table are always drawn. An empty Segments
                             ' collection leaves a table with only its header row.
                             col.Item().PaddingTop(12, Unit.Point).Text("Segments").Bold().FontColor(Colors.Grey.Darken2)
                             col.Item().PaddingTop(4, Unit.Point).Element(AddressOf ComposeSegments)

                             col.Item().PaddingTop(12, Unit.Point).Text("Status history").Bold().FontColor(Colors.Grey.Darken2)
                             col.Item().PaddingTop(4, Unit.Point).Element(AddressOf ComposeHistory)
                         End Sub)
    End Sub

    Private Sub ComposeCustomer(container As IContainer)
        container.Border(1).BorderColor(Colors.Grey.Lighten2).Padding(8, Unit.Point).Column(Sub(col)
                                                                                                col.Item().Text("CUSTOMER").FontSize(8).Bold().FontColor(Colors.Grey.Medium)
                                                                                                ' The name and phone lines always take a line,
                                                                                                ' showing a dash when blank. The customer code line
                                                                                                ' is left out when it is null or empty.
                                                                                                col.Item().PaddingTop(2, Unit.Point).Text(NonEmpty(_m.CustomerName)).FontSize(11).Bold()
                                                                                                col.Item().Text(NonEmpty(_m.CustomerPhone))
                                                                                                If Not String.IsNullOrEmpty(_m.CustomerCode) Then _
                                                                                                    col.Item().Text(_m.CustomerCode).FontSize(9).FontColor(Colors.Grey.Darken1)
                                                                                            End Sub)
    End Sub

    Private Sub ComposeVehicle(container As IContainer)
        container.Border(1).BorderColor(Colors.Grey.Lighten2).Padding(8, Unit.Point).Column(Sub(col)
                                                                                                col.Item().Text("VEHICLE").FontSize(8).Bold().FontColor(Colors.Grey.Medium)
                                                                                                col.Item().PaddingTop(2, Unit.Point).Text(NonEmpty(_m.Plate)).FontSize(11).Bold()
                                                                                                col.Item().Text(NonEmpty(_m.VehicleDesc))
                                                                                                ' The VIN line appears only when a value is present,
                                                                                                ' and it gets the "VIN: " prefix added.
                                                                                                If Not String.IsNullOrEmpty(_m.Vin) Then _
                                                                                                    col.Item().Text("VIN: " & _m.Vin).FontSize(9).FontColor(Colors.Grey.Darken1)
                                                                                            End Sub)
    End Sub

    Private Sub ComposeJobDetails(container As IContainer)
        ' The background padding takes 16 points off the width. The five equal relative items then
        ' share 523.28 points, about 104.7 points each.
        container.Background(Colors.Grey.Lighten4).Padding(8, Unit.Point).Row(Sub(row)
                                                                                  row.RelativeItem().Element(Sub(c) LabelValue(c, "Technician", NonEmpty(_m.TechnicianName)))
                                                                                  row.RelativeItem().Element(Sub(c) LabelValue(c, "Priority", NonEmpty(_m.Priority)))
                                                                                  row.RelativeItem().Element(Sub(c) LabelValue(c, "Category", NonEmpty(_m.Category)))
                                                                                  row.RelativeItem().Element(Sub(c) LabelValue(c, "Odometer", NonEmpty(_m.Odometer)))
                                                                                  row.RelativeItem().Element(Sub(c) LabelValue(c, "Fuel", NonEmpty(_m.FuelLevel)))
                                                                              End Sub)
    End Sub

    ''' <summary>
    ''' This method is Shared because it uses only its arguments. Callers run the value through
    ''' NonEmpty beforehand, so it prints the value exactly as given.
    ''' </summary>
    Private Shared Sub LabelValue(container As IContainer, label As String, value As String)
        container.Column(Sub(col)
                             col.Item().Text(label).FontSize(8).Bold().FontColor(Colors.Grey.Medium)
                             col.Item().Text(value).FontSize(10)
                         End Sub)
    End Sub

    Private Sub ComposeSegments(container As IContainer)
        ' The four constant columns take 30 + 90 + 120 + 80 = 320 points, which leaves about 219.3
        ' points for the relative Operation column.
        container.Table(Sub(table As TableDescriptor)
                            table.ColumnsDefinition(Sub(cols)
                                                        cols.ConstantColumn(30)
                                                        cols.RelativeColumn()
                                                        cols.ConstantColumn(90)
                                                        cols.ConstantColumn(120)
                                                        cols.ConstantColumn(80)
                                                    End Sub)
                            ' QuestPDF repeats table header cells at the top of each page when a
                            ' table breaks across pages.
                            table.Header(Sub(header)
                                             header.Cell().Element(AddressOf HeaderCell).Text("S#")
                                             header.Cell().Element(AddressOf HeaderCell).Text("Operation")
                                             header.Cell().Element(AddressOf HeaderCell).Text("Category")
                                             header.Cell().Element(AddressOf HeaderCell).Text("Technician")
                                             header.Cell().Element(AddressOf HeaderCell).Text("Status")
                                         End Sub)
                            ' Cells fill the table in row-major order, so each segment's five
                            ' calls make exactly one row. These calls must match the count and
                            ' order of the column definitions, or values shift into the wrong
                            ' columns. Segments must not be Nothing, because For Each over Nothing
                            ' throws.
                            For Each s In _m.Segments
                                table.Cell().Element(AddressOf BodyCell).Text(NonEmpty(s.Number)).FontSize(9)
                                table.Cell().Element(AddressOf BodyCell).Text(NonEmpty(s.Title)).FontSize(9)
                                table.Cell().Element(AddressOf BodyCell).Text(NonEmpty(s.Category)).FontSize(9)
                                table.Cell().Element(AddressOf BodyCell).Text(NonEmpty(s.Technician)).FontSize(9)
                                table.Cell().Element(AddressOf BodyCell).Text(NonEmpty(s.Status)).FontSize(9)
                            Next
                        End Sub)
    End Sub

    Private Sub ComposeHistory(container As IContainer)
        container.Table(Sub(table As TableDescriptor)
                            table.ColumnsDefinition(Sub(cols)
                                                        ' The two constant columns take 130 + 110 = 240
                                                        ' points, which leaves about 299.3 points for
                                                        ' Transition.
                                                        cols.ConstantColumn(130)
                                                        cols.RelativeColumn()
                                                        cols.ConstantColumn(110)
                                                    End Sub)
                            table.Header(Sub(header)
                                             header.Cell().Element(AddressOf HeaderCell).Text("When")
                                             header.Cell().Element(AddressOf HeaderCell).Text("Transition")
                                             header.Cell().Element(AddressOf HeaderCell).Text("By")
                                         End Sub)
                            ' Entries print in the order the collection yields them, since nothing
                            ' here sorts them. The three cells per entry must match the three
                            ' column definitions.
                            For Each h In _m.History
                                table.Cell().Element(AddressOf BodyCell).Text(NonEmpty(h.ChangedAt)).FontSize(9)
                                table.Cell().Element(AddressOf BodyCell).Text(NonEmpty(h.Transition)).FontSize(9)
                                table.Cell().Element(AddressOf BodyCell).Text(NonEmpty(h.ActorName)).FontSize(9)
                            Next
                        End Sub)
    End Sub

    ''' <summary>
    ''' Returns the styled container instead of drawing text. This lets both tables chain .Text onto
    ''' it and keep their header styling the same.
    ''' </summary>
    Private Shared Function HeaderCell(container As IContainer) As IContainer
        Return container.Background(Colors.Grey.Lighten2).PaddingVertical(4, Unit.Point).PaddingHorizontal(6, Unit.Point)
    End Function

    ''' <summary>
    ''' Every cell gets its own bottom border, and cells in the same row share a height, so these
    ''' borders line up into one rule under each row.
    ''' </summary>
    Private Shared Function BodyCell(container As IContainer) As IContainer
        Return container.BorderBottom(1).BorderColor(Colors.Grey.Lighten3).PaddingVertical(4, Unit.Point).PaddingHorizontal(6, Unit.Point)
    End Function

    ''' <summary>
    ''' Turns null, empty or whitespace-only input into "-". Any other value comes back unchanged
    ''' with its spaces kept, so " Brakes " prints as it is.
    ''' </summary>
    Private Shared Function NonEmpty(value As String) As String
        If Not String.IsNullOrWhiteSpace(value) Then Return value
        Return "-"
    End Function
End Class
