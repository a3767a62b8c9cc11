''' <summary>
''' Generates the shop's printable billing documents as PDFs via QuestPDF: an invoice,
''' a payment receipt, a customer statement of account and an estimate. Each
''' <c>Build...Model</c> resolves everything a document needs from the database; each
''' <c>Generate...Pdf</c> turns that model into a PDF file.
''' </summary>
Public Class BillingPrintService

    ''' <summary>
    ''' _query supplies the running-balance statement lines and _audit records receipt printing.
    ''' The other repositories are plain lookups, all built from one provider.
    ''' </summary>
    Private ReadOnly _invoices As InvoiceRepository
    Private ReadOnly _payments As PaymentRepository
    Private ReadOnly _customers As CustomerRepository
    Private ReadOnly _jobs As JobCardRepository
    Private ReadOnly _vehicles As VehicleRepository
    Private ReadOnly _profiles As WorkshopProfileRepository
    Private ReadOnly _query As BillingQueryService
    Private ReadOnly _audit As AuditRepository
    Private ReadOnly _estimates As EstimateRepository
    Private ReadOnly _segments As JobSegmentRepository

    Public Sub New(provider As IDbProvider)
        _invoices = New InvoiceRepository(provider)
        _payments = New PaymentRepository(provider)
        _customers = New CustomerRepository(provider)
        _jobs = New JobCardRepository(provider)
        _vehicles = New VehicleRepository(provider)
        _profiles = New WorkshopProfileRepository(provider)
        _query = New BillingQueryService(provider)
        _audit = New AuditRepository(provider)
        _estimates = New EstimateRepository(provider)
        _segments = New JobSegmentRepository(provider)
    End Sub

#Region "Invoice"

    ''' <summary>Assemble an invoice's printable model.</summary>
    Public Function BuildInvoiceModel(invoiceId As Long) As InvoicePrintModel
        ' Only the invoice must exist. A missing customer, profile, job card or vehicle turns
        ' into empty text, so the PDF still renders.
        Dim inv As Invoice = _invoices.GetById(invoiceId)
        If inv Is Nothing Then Throw New InvalidOperationException("Invoice not found.")

        Dim customer As Customer = _customers.GetById(inv.CustomerId)
        Dim profile As WorkshopProfile = _profiles.GetProfile()

        ' Billing models use empty strings, not Nothing, for missing text. BalanceText is the
        ' invoice's TotalAmount minus its AmountPaid, so 50,000 total with 20,000 paid prints
        ' 30,000, and it is not recomputed from the payment rows listed below. The void stamp
        ' is set when the status equals "Void" in any letter case.
        Dim model As New InvoicePrintModel With {
            .WorkshopName = ProfileName(profile),
            .WorkshopAddress = If(profile IsNot Nothing, profile.Address, ""),
            .WorkshopPhone = If(profile IsNot Nothing, profile.Phone1, ""),
            .InvoiceNumber = inv.InvoiceNumber,
            .InvoiceDate = ShortDate(inv.InvoiceDate),
            .Status = inv.InvoiceStatus,
            .CustomerName = If(customer IsNot Nothing, customer.FullName, ""),
            .CustomerPhone = If(customer IsNot Nothing, customer.PhoneNumber, ""),
            .VehicleDesc = VehicleDesc(inv.JobCardId),
            .SubtotalText = Money.Naira(inv.Subtotal),
            .DiscountText = Money.Naira(inv.DiscountAmount),
            .VatText = Money.Naira(inv.VatAmount),
            .TotalText = Money.Naira(inv.TotalAmount),
            .PaidText = Money.Naira(inv.AmountPaid),
            .BalanceText = Money.Naira(inv.TotalAmount - inv.AmountPaid),
            .PrintedAt = DateTime.Now.ToString("yyyy-MM-dd HH:mm"),
            .VoidStamp = VoidStampFor(String.Equals(inv.InvoiceStatus, "Void", StringComparison.OrdinalIgnoreCase))}

        ' Job reference line.
        If inv.JobCardId.HasValue Then
            ' The job card is read here and again inside VehicleDesc. If it no longer loads,
            ' the number and the description are both empty, so the line trims down to "Job".
            Dim jc As JobCard = _jobs.GetById(inv.JobCardId.Value)
            Dim num As String = If(jc IsNot Nothing, jc.JobCardNumber, "")
            ' With both parts present the line reads "Job", the number, a spaced middle dot,
            ' then the make, model and plate.
            model.JobReference = ("Job " & num & If(model.VehicleDesc.Length > 0, "  ·  " & model.VehicleDesc, "")).Trim()
        Else
            ' An invoice without a job card is labelled as a counter sale.
            model.JobReference = "Counter sale"
        End If

        For Each l As InvoiceLine In _invoices.GetLines(invoiceId)
            ' "0.##" drops trailing zeros and rounds to two decimals: 3 prints "3", 2.5 prints
            ' "2.5" and 1.257 prints "1.26". Customer-supplied lines get a suffix on their
            ' description.
            model.Lines.Add(New InvoicePrintLine With {
                .Description = l.Description & If(l.IsCustomerSupplied, "  (customer-supplied)", ""),
                .QuantityText = l.Quantity.ToString("0.##"),
                .UnitPriceText = Money.Naira(l.UnitPrice),
                .LineTotalText = Money.Naira(l.LineTotal)})
        Next

        For Each p As Payment In _payments.ListByInvoice(invoiceId)
            ' Voided payments are left off the printed payment list, but the paid and balance
            ' figures above still come from the invoice row.
            If Not p.IsVoided Then
                ' A null reference number prints as empty text.
                model.Payments.Add(New InvoicePrintPayment With {
                    .DateText = ShortDate(p.PaymentDate), .Method = p.PaymentMethod, .Reference = If(p.ReferenceNumber, ""),
                    .AmountText = Money.Naira(p.Amount)})
            End If
        Next
        Return model
    End Function

    ''' <summary>Generate the invoice PDF at <paramref name="outputPath"/>.</summary>
    Public Sub GenerateInvoicePdf(invoiceId As Long, outputPath As String)
        ' Unlike the job card GeneratePdf, this creates no folder, so the caller must give a
        ' path whose folder exists. An unknown invoice throws before any file is written.
        QuestPDF.Fluent.GenerateExtensions.GeneratePdf(New InvoiceDocument(BuildInvoiceModel(invoiceId)), outputPath)
    End Sub

#End Region

#Region "Payment receipt"

    ''' <summary>Assemble a payment receipt's printable model, in the given paper width.</summary>
    Public Function BuildReceiptModel(paymentId As Long, widthMm As Integer) As ReceiptPrintModel
        ' Only the payment must exist. Its invoice, customer and profile may be missing.
        Dim pay As Payment = _payments.GetById(paymentId)
        If pay Is Nothing Then Throw New InvalidOperationException("Payment not found.")

        Dim inv As Invoice = _invoices.GetById(pay.InvoiceId)
        Dim customer As Customer = _customers.GetById(pay.CustomerId)
        Dim profile As WorkshopProfile = _profiles.GetProfile()

        ' With the invoice found, the balance is TotalAmount minus AmountPaid, so 80,000 minus
        ' 50,000 prints 30,000. Without it, the total is 0 and paid-to-date falls back to this
        ' payment's own amount.
        Dim total As Decimal = If(inv IsNot Nothing, inv.TotalAmount, 0D)
        Dim paid As Decimal = If(inv IsNot Nothing, inv.AmountPaid, pay.Amount)

        ' widthMm goes into the model so both the PDF and the thermal text lay out for that
        ' paper. Reference is passed as is and may be Nothing. VoidStamp comes from the
        ' payment's own IsVoided flag, so a voided payment still prints, stamped.
        Return New ReceiptPrintModel With {
            .WidthMm = widthMm,
            .WorkshopName = ProfileName(profile),
            .WorkshopAddress = If(profile IsNot Nothing, profile.Address, ""),
            .WorkshopPhone = If(profile IsNot Nothing, profile.Phone1, ""),
            .ReceiptNumber = pay.ReceiptNumber,
            .PaymentDate = ShortDate(pay.PaymentDate),
            .CustomerName = If(customer IsNot Nothing, customer.FullName, ""),
            .InvoiceNumber = If(inv IsNot Nothing, inv.InvoiceNumber, ""),
            .PaymentMethod = pay.PaymentMethod,
            .Reference = pay.ReferenceNumber,
            .AmountText = Money.Naira(pay.Amount),
            .InvoiceTotalText = Money.Naira(total),
            .PaidToDateText = Money.Naira(paid),
            .BalanceText = Money.Naira(total - paid),
            .ServedBy = pay.ReceivedByActorName,
            .PrintedAt = DateTime.Now.ToString("yyyy-MM-dd HH:mm"),
            .VoidStamp = VoidStampFor(pay.IsVoided)}
    End Function

    ''' <summary>The stamp drawn across a VOIDED receipt's PDF, or Nothing if valid.</summary>
    Private Shared Function VoidStampFor(isVoided As Boolean) As String
        ' Shared by the invoice and receipt models, where Nothing means no stamp is drawn.
        Return If(isVoided, "*** VOIDED ***", Nothing)
    End Function

    ''' <summary>Generate a receipt PDF in the given paper width.</summary>
    Public Sub GeneratePaymentReceipt(paymentId As Long, widthMm As Integer, outputPath As String,
                                      Optional actorUserId As Long? = Nothing, Optional actorName As String = Nothing)
        ' The PDF is written first. The audit row is added only if generation returns without
        ' throwing, with the actor name defaulting to "system" and the user id allowed to stay
        ' Nothing.
        QuestPDF.Fluent.GenerateExtensions.GeneratePdf(New ReceiptDocument(BuildReceiptModel(paymentId, widthMm)), outputPath)
        _audit.Write("Update", If(actorName, "system"), actorUserId, "Receipt", paymentId,
                     "Receipt printed (" & widthMm & " mm) for payment #" & paymentId, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Dispatch a thermal receipt to the given printer and audit the action when it
    ''' was sent. A printer fault surfaces in the result rather than as an exception.
    ''' </summary>
    Public Function DispatchReceipt(paymentId As Long, widthMm As Integer, printerName As String,
                                    Optional actorUserId As Long? = Nothing, Optional actorName As String = Nothing) As ThermalReceiptPrinter.DispatchResult
        ' This is the same model the PDF receipt uses, so the paper slip and the PDF show the
        ' same figures.
        Dim model As ReceiptPrintModel = BuildReceiptModel(paymentId, widthMm)
        Dim data As String = ThermalReceiptPrinter.BuildText(model)
        Dim result As ThermalReceiptPrinter.DispatchResult = ThermalReceiptPrinter.Dispatch(data, printerName, widthMm)
        ' Only a Printed status is audited. Any other status goes back to the caller with no
        ' audit row.
        If result.Status = ThermalReceiptPrinter.DispatchStatus.Printed Then
            _audit.Write("Update", If(actorName, "system"), actorUserId, "Receipt", paymentId,
                         "Receipt printed (thermal, " & widthMm & " mm) for payment #" & paymentId, Nothing, Nothing)
        End If
        Return result
    End Function

#End Region

#Region "Statement"

    ''' <summary>Assemble a customer statement-of-account model.</summary>
    Public Function BuildStatementModel(customerId As Long) As StatementPrintModel
        ' There is no not-found check here. An unknown customer gets a blank name and phone,
        ' and the statement lines come from CustomerStatement for that id.
        Dim customer As Customer = _customers.GetById(customerId)
        Dim profile As WorkshopProfile = _profiles.GetProfile()

        Dim model As New StatementPrintModel With {
            .WorkshopName = ProfileName(profile),
            .WorkshopAddress = If(profile IsNot Nothing, profile.Address, ""),
            .WorkshopPhone = If(profile IsNot Nothing, profile.Phone1, ""),
            .CustomerName = If(customer IsNot Nothing, customer.FullName, ""),
            .CustomerPhone = If(customer IsNot Nothing, customer.PhoneNumber, ""),
            .GeneratedAt = DateTime.Now.ToString("yyyy-MM-dd HH:mm")}

        ' This starts at 0, so a customer with no statement entries shows a closing balance of
        ' 0.
        Dim closing As Decimal = 0D
        For Each e As BillingQueryService.StatementLine In _query.CustomerStatement(customerId)
            ' Each line's running Balance overwrites closing, so the closing figure is the
            ' last line's balance in the order CustomerStatement returns them.
            closing = e.Balance
            ' Zero amounts print blank, so a payment line with Charge 0 shows only its credit.
            model.Lines.Add(New StatementPrintLine With {
                .EntryDate = ShortDate(e.EntryDate), .DocType = e.DocType, .Reference = e.Reference,
                .ChargeText = If(e.Charge = 0D, "", Money.Naira(e.Charge)),
                .CreditText = If(e.Credit = 0D, "", Money.Naira(e.Credit)),
                .BalanceText = Money.Naira(e.Balance)})
        Next
        model.ClosingBalanceText = Money.Naira(closing)
        Return model
    End Function

    ''' <summary>Generate the statement-of-account PDF at <paramref name="outputPath"/>.</summary>
    Public Sub GenerateStatementPdf(customerId As Long, outputPath As String)
        QuestPDF.Fluent.GenerateExtensions.GeneratePdf(New StatementDocument(BuildStatementModel(customerId)), outputPath)
    End Sub

#End Region

#Region "Estimate"

    ''' <summary>Assemble an estimate's printable model.</summary>
    Public Function BuildEstimateModel(estimateId As Long) As EstimatePrintModel
        ' Only the estimate must exist.
        Dim est As Estimate = _estimates.GetById(estimateId)
        If est Is Nothing Then Throw New InvalidOperationException("Estimate not found.")

        ' The customer and vehicle are reached through the job card. If the card is missing,
        ' both stay Nothing and print as empty text.
        Dim jc As JobCard = _jobs.GetById(est.JobCardId)
        Dim customer As Customer = Nothing
        Dim vehicle As Vehicle = Nothing
        If jc IsNot Nothing Then
            customer = _customers.GetById(jc.CustomerId)
            vehicle = _vehicles.GetById(jc.VehicleId)
        End If
        Dim profile As WorkshopProfile = _profiles.GetProfile()

        ' Both statuses are compared ignoring case. Superseded adds the "SUPERSEDED" stamp,
        ' and Approved adds the approval sentence.
        Dim superseded As Boolean = String.Equals(est.ApprovalStatus, "Superseded", StringComparison.OrdinalIgnoreCase)
        Dim isApproved As Boolean = String.Equals(est.ApprovalStatus, "Approved", StringComparison.OrdinalIgnoreCase)
        ' Without a profile, the validity line defaults to 14 days.
        Dim validityDays As Integer = If(profile IsNot Nothing, profile.EstimateValidityDays, 14)

        ' The vehicle line here is make and model only, with the plate in its own field. The
        ' approval sentence names the approver, the short approval date and, when one is
        ' recorded, the channel, and it ends with a full stop.
        Dim model As New EstimatePrintModel With {
            .WorkshopName = ProfileName(profile),
            .WorkshopAddress = If(profile IsNot Nothing, profile.Address, ""),
            .WorkshopPhone = If(profile IsNot Nothing, profile.Phone1, ""),
            .EstimateNumber = est.EstimateNumber,
            .EstimateDate = ShortDate(est.EstimateDate),
            .Status = est.ApprovalStatus,
            .CustomerName = If(customer IsNot Nothing, customer.FullName, ""),
            .CustomerPhone = If(customer IsNot Nothing, customer.PhoneNumber, ""),
            .VehicleDesc = If(vehicle IsNot Nothing, String.Join(" ", {vehicle.Make, vehicle.Model}).Trim(), ""),
            .PlateNumber = If(vehicle IsNot Nothing, vehicle.PlateNumber, ""),
            .SubtotalText = Money.Naira(est.Subtotal),
            .DiscountText = Money.Naira(est.DiscountAmount),
            .VatText = Money.Naira(est.VatAmount),
            .TotalText = Money.Naira(est.TotalAmount),
            .ValidityText = "Valid for " & validityDays & " days",
            .ApprovalText = If(isApproved,
                               ("Approved by " & est.ApprovedByCustomerName & " on " & ShortDate(est.ApprovedAt) &
                                If(String.IsNullOrEmpty(est.ApprovalChannel), "", " via " & est.ApprovalChannel) & ".").Trim(), ""),
            .StateStamp = If(superseded, "SUPERSEDED", Nothing),
            .PrintedAt = DateTime.Now.ToString("yyyy-MM-dd HH:mm")}

        ' Cache segment titles by id so repeated lines avoid repeated lookups.
        Dim segTitleById As New Dictionary(Of Long, String)
        ' Lines are printed in the order the repository returns them.
        For Each l As EstimateLine In _estimates.GetLines(estimateId)
            Dim segLabel As String = ""
            ' A null or non-positive segment id gets an empty segment label.
            If l.JobSegmentId.HasValue AndAlso l.JobSegmentId.Value > 0 Then
                ' The first lookup of each id fills the cache. A segment that no longer loads
                ' is cached as "" so it is not fetched again.
                If Not segTitleById.ContainsKey(l.JobSegmentId.Value) Then
                    Dim seg As JobSegment = _segments.GetById(l.JobSegmentId.Value)
                    ' The label is "S", the segment number, a space and the title, so segment
                    ' 2 titled "Brakes" prints "S2 Brakes".
                    segTitleById(l.JobSegmentId.Value) = If(seg IsNot Nothing, ("S" & seg.SegmentNumber & " " & seg.Title).Trim(), "")
                End If
                segLabel = segTitleById(l.JobSegmentId.Value)
            End If
            model.Lines.Add(New EstimatePrintLine With {
                .SegmentLabel = segLabel,
                .Description = l.Description & If(l.IsCustomerSupplied, "  (customer-supplied)", ""),
                .QuantityText = l.Quantity.ToString("0.##"),
                .UnitPriceText = Money.Naira(l.UnitPrice),
                .LineTotalText = Money.Naira(l.LineTotal)})
        Next
        Return model
    End Function

    ''' <summary>Generate the estimate PDF at <paramref name="outputPath"/>.</summary>
    Public Sub GenerateEstimatePdf(estimateId As Long, outputPath As String)
        ' Like the invoice, this creates no folder, and an unknown estimate throws before any
        ' file is written.
        QuestPDF.Fluent.GenerateExtensions.GeneratePdf(New EstimateDocument(BuildEstimateModel(estimateId)), outputPath)
    End Sub

    ''' <summary>Generate the estimate into the dated daily-reports folder.</summary>
    Public Function GenerateEstimateToReports(estimateId As Long) As String
        ' The model is built first because the file name needs the estimate number.
        Dim model As EstimatePrintModel = BuildEstimateModel(estimateId)
        ' The stem is the estimate number, or "Estimate" when it is blank, followed by a dash
        ' and the local time in yyyyMMdd-HHmmss form.
        Dim stem As String = (If(String.IsNullOrEmpty(model.EstimateNumber), "Estimate", model.EstimateNumber)) &
                             "-" & DateTime.Now.ToString("yyyyMMdd-HHmmss")
        Dim path As String = UniqueOutputPath.Reserve(AppPaths.ReportsFolderForToday(), stem, ".pdf")
        QuestPDF.Fluent.GenerateExtensions.GeneratePdf(New EstimateDocument(model), path)
        Return path
    End Function

#End Region

    Private Function VehicleDesc(jobCardId As Long?) As String
        ' Each missing link returns "" instead of throwing: no job card id, a job card that
        ' doesn't load, or a vehicle that doesn't load.
        If Not jobCardId.HasValue Then Return ""
        Dim jc As JobCard = _jobs.GetById(jobCardId.Value)
        If jc Is Nothing Then Return ""
        Dim v As Vehicle = _vehicles.GetById(jc.VehicleId)
        If v Is Nothing Then Return ""
        ' Make, model and plate are joined with spaces, and only the outer spaces are trimmed.
        Return String.Join(" ", {v.Make, v.Model, v.PlateNumber}).Trim()
    End Function

    Private Shared Function ProfileName(profile As WorkshopProfile) As String
        ' This uses the same fallback name as the job card print.
        If profile Is Nothing OrElse String.IsNullOrEmpty(profile.WorkshopName) Then Return "WorkshopLedger Pro"
        Return profile.WorkshopName
    End Function

    Private Shared Function ShortDate(iso As String) As String
        ' Every date on the four billing documents goes through FriendlyDateOnly, so changing
        ' the format here changes all of them.
        Return UiTheme.FriendlyDateOnly(iso)
    End Function

End Class
