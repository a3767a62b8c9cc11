Imports System
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Text

''' <summary>
'''   Prints a payment receipt to the thermal (ESC/POS-class) printer configured in settings.
'''   Two seams keep it testable without real hardware:
'''     * BuildText(model)      -> deterministic 58/80mm plain text.
'''     * DispatchOverride      -> when set, the tests/harness intercept the print call instead of
'''                                touching a printer or the spooler.
'''   Outcomes are surfaced explicitly so a missing, offline, or failed printer never crashes the
'''   app — the payment is already recorded independently of printing.
''' </summary>
Public NotInheritable Class ThermalReceiptPrinter

    ''' <summary>
    ''' Printed is the only success outcome; the other three members each pair with the user-facing
    ''' message Dispatch builds for that case.
    ''' </summary>
    Public Enum DispatchStatus
        Printed
        NoPrinterConfigured
        PrinterUnavailable
        Failed
    End Enum

    Public Structure DispatchResult
        Public Status As DispatchStatus
        Public Message As String
    End Structure

    ''' <summary>Test seam — point this at a recorder to intercept dispatch instead of printing.
    ''' It receives (text, printerName, widthMm) and returns the outcome.</summary>
    Public Shared DispatchOverride As Func(Of String, String, Integer, DispatchResult) = Nothing

    ''' <summary>
    ''' The private constructor means the class is never instantiated and is used only through its
    ''' shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>Renders the receipt as plain text, sized for the printer's paper width.</summary>
    Public Shared Function BuildText(m As ReceiptPrintModel) As String
        ' The column count follows paper width: 58 or less, including zero or a negative width,
        ' gives 32 columns, and anything wider, such as 80, gives 42.
        Dim cols = If(m.WidthMm <= 58, 32, 42)
        Dim sb As New StringBuilder()

        sb.AppendLine(Centre(m.WorkshopName, cols))
        If Not String.IsNullOrEmpty(m.WorkshopAddress) Then sb.AppendLine(Centre(m.WorkshopAddress, cols))
        If Not String.IsNullOrEmpty(m.WorkshopPhone) Then sb.AppendLine(Centre(m.WorkshopPhone, cols))
        sb.AppendLine(New String("-"c, cols))

        ' A void stamp is framed by full-width star rows and a separator, so it prints above the
        ' receipt details.
        If Not String.IsNullOrEmpty(m.VoidStamp) Then
            sb.AppendLine(New String("*"c, cols))
            sb.AppendLine(Centre(m.VoidStamp, cols))
            sb.AppendLine(New String("*"c, cols))
            sb.AppendLine(New String("-"c, cols))
        End If

        sb.AppendLine("Receipt: " & m.ReceiptNumber)
        sb.AppendLine("Date:    " & m.PaymentDate)
        If Not String.IsNullOrEmpty(m.InvoiceNumber) Then sb.AppendLine("Invoice: " & m.InvoiceNumber)
        If Not String.IsNullOrEmpty(m.CustomerName) Then sb.AppendLine("Customer:" & m.CustomerName)
        ' The reference is added in parentheses only when it is present, so a method with no
        ' reference prints as just the method name.
        sb.AppendLine("Method:  " & m.PaymentMethod & If(String.IsNullOrEmpty(m.Reference), "", " (" & m.Reference & ")"))
        sb.AppendLine(New String("-"c, cols))

        sb.AppendLine(Pair("Amount paid", m.AmountText, cols))
        sb.AppendLine(Pair("Invoice total", m.InvoiceTotalText, cols))
        sb.AppendLine(Pair("Paid to date", m.PaidToDateText, cols))
        sb.AppendLine(Pair("Balance", m.BalanceText, cols))
        sb.AppendLine(New String("-"c, cols))

        If Not String.IsNullOrEmpty(m.ServedBy) Then sb.AppendLine("Served by: " & m.ServedBy)
        sb.AppendLine(Centre("Thank you", cols))

        Return sb.ToString()
    End Function

    ''' <summary>
    '''   Dispatches already-built receipt text to the named printer. Returns a structured outcome —
    '''   never throws to the caller for a printer problem.
    ''' </summary>
    Public Shared Function Dispatch(text As String, printerName As String, widthMm As Integer) As DispatchResult
        ' The override is checked before the printer name, so even a blank printer name goes to
        ' the override rather than returning NoPrinterConfigured.
        If DispatchOverride IsNot Nothing Then Return DispatchOverride(text, printerName, widthMm)

        If String.IsNullOrWhiteSpace(printerName) Then
            Return New DispatchResult With {.Status = DispatchStatus.NoPrinterConfigured,
                .Message = "No receipt printer is configured. Set one under Settings → Printers → Receipt printer, or reprint later."}
        End If

        Try
            Using doc As New PrintDocument()
                ' The name is matched against InstalledPrinters (case-insensitively, as printer
                ' names are) and only an installed name is set, so a printer that is not installed,
                ' or a spooler that is not running, returns PrinterUnavailable before any printing
                ' is attempted rather than failing in the PrinterName setter.
                Dim installed = PrinterSettings.InstalledPrinters.Cast(Of String)().FirstOrDefault(
                    Function(p) String.Equals(p, printerName, StringComparison.OrdinalIgnoreCase))
                If installed IsNot Nothing Then doc.PrinterSettings.PrinterName = installed
                If installed Is Nothing OrElse Not doc.PrinterSettings.IsValid Then
                    Return New DispatchResult With {.Status = DispatchStatus.PrinterUnavailable,
                        .Message = "Receipt printer '" & printerName & "' is offline or not installed. The payment is recorded — reprint when the printer is ready."}
                End If
                ' This uses the same 58 threshold as BuildText, so the drawing width matches the
                ' column count that shaped the text.
                Dim pageWidthHundredths As Integer = If(widthMm <= 58, 164, 272)
                Dim cols As Integer = If(widthMm <= 58, 32, 42)
                ' The whole text is drawn on one page inside a very tall rectangle, so nothing is
                ' clipped vertically, and HasMorePages False ends the job after that page.
                ' The font is shrunk from 8pt when a full line of cols characters would not fit
                ' the drawing width.
                AddHandler doc.PrintPage, Sub(sender, ev)
                                              Using fmt As StringFormat = StringFormat.GenericTypographic
                                                  Dim size As Single = 8
                                                  Using probe As New Font("Consolas", 8)
                                                      Dim needed As Single = ev.Graphics.MeasureString(New String("0"c, cols + 1), probe, PointF.Empty, fmt).Width
                                                      If needed > pageWidthHundredths Then size = 8 * pageWidthHundredths / needed
                                                  End Using
                                                  Using f As New Font("Consolas", size)
                                                      ev.Graphics.DrawString(text, f, Brushes.Black,
                                                                             New RectangleF(4, 4, pageWidthHundredths, 100000), fmt)
                                                  End Using
                                              End Using
                                              ev.HasMorePages = False
                                          End Sub
                ' Any exception raised while printing is caught below and becomes Failed, so it is
                ' not passed on to the caller.
                doc.Print()
                Return New DispatchResult With {.Status = DispatchStatus.Printed, .Message = "Receipt sent to " & printerName & "."}
            End Using
        Catch ex As Exception
            ' Every exception inside the Try, including one from setting the printer name or from
            ' Print, ends up here with its message appended.
            Return New DispatchResult With {.Status = DispatchStatus.Failed, .Message = "The receipt could not be printed: " & ex.Message}
        End Try
    End Function

    Private Shared Function Centre(s As String, cols As Integer) As String
        If s Is Nothing Then Return ""
        ' Text as wide as or wider than the line is cut to cols characters and is not padded.
        If s.Length >= cols Then Return s.Substring(0, Math.Min(s.Length, cols))
        ' Only left padding is added: "Thank you" at 32 columns gives (32-9)\2 = 11 leading spaces
        ' and no trailing spaces.
        Dim pad = (cols - s.Length) \ 2
        Return New String(" "c, pad) & s
    End Function

    Private Shared Function Pair(label As String, value As String, cols As Integer) As String
        ' "Balance" with "1,250.00" at 32 columns gives 32-7-8 = 17 spaces, so the value ends on
        ' the last column.
        Dim gap = cols - label.Length - value.Length
        ' When label and value together fill the line, the gap is kept at one space, so the line
        ' runs wider than cols instead of merging label and value.
        If gap < 1 Then gap = 1
        Return label & New String(" "c, gap) & value
    End Function

End Class
