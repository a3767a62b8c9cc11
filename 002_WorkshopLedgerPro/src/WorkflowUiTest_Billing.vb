#If DEBUG Then

Imports WorkshopLedgerPro.Licensing

''' <summary>
''' B-11 billing steps -- BIL-009 .. BIL-011 (+ the F-8 debtors-search
''' probe) -- driven THROUGH the real billing forms (frmInvoiceView /
''' frmPayments / frmDebtors), off-screen, supplying the Owner/actor.
'''
''' Every flow that must be THERE is driven through the field surface (pick
''' customer+vehicle, add lines, set a discount, fill payment fields, click
''' the buttons) and then verified BY RE-READING THE STORE -- never by
''' reading the form's own state back.
''' </summary>
Public NotInheritable Class WorkflowUiTest_Billing
    Inherits TestSuiteBase

    ''' <summary>
    ''' The fixed suite name this class reports; every assertion the suite makes lives in
    ''' RunChecks and the four helper subs it calls at the end.
    ''' </summary>
    Public Overrides ReadOnly Property Name As String
        Get
            Return "WorkflowUiBilling"
        End Get
    End Property

    ''' <summary>
    ''' Runs the whole billing walk-through in one ordered pass against one provider. It
    ''' migrates the schema, creates an Owner actor and guard, and seeds a counter customer. One
    ''' parts-sale invoice (invoiceId) then carries several scenarios in sequence: two payments,
    ''' one voided, then the other voided, then delivery by email and WhatsApp, then the invoice
    ''' void. The order matters because each scenario expects the balance and status the
    ''' previous one left. Four helpers follow, each seeding its own customers.
    ''' </summary>
    Protected Overrides Sub RunChecks(provider As IDbProvider)
        ' The migrations must run first: every repository, service and form used below reads
        ' tables this runner creates, so nothing else in the suite works without it.
        Dim migrations As New MigrationRunner(provider, Nothing)
        migrations.Run()

        Dim security As New SecurityService(provider)
        ' The Owner account is the actor for every form and service call below; its id and
        ' full name are passed through so each write is attributed to a real user row.
        Dim owner = security.CreateUser("wfbilowner", "Pass-1234", "WF Bil Owner", "Owner", False)
        Dim actorId As System.Nullable(Of Long) = owner.UserId
        Dim actorName As String = owner.FullName
        ' The guard is built once for the Owner role and shared by every form the suite opens;
        ' GuardFor at the bottom of the class enables the feature flags the billing forms
        ' need.
        Dim guard = GuardFor(provider, "Owner")

        ' A counter customer to sell to -- a real individual, not "Counter sale".
        Dim customerRepo As New CustomerRepository(provider)
        ' This counter customer's id is reused throughout the suite: the first parts sale, the
        ' debtors searches, the email sends, the print-model checks and both the VAT and
        ' invoice-from-job helpers.
        Dim counterCustomerId As Long = customerRepo.Insert(New Customer With {
            .FullName = "Counter Cust", .PhoneNumber = "08030000000",
            .CustomerType = "Individual"})
        Dim vehRepo As New VehicleRepository(provider)
        ' The returned vehicle id is discarded because only the plate matters later: the
        ' debtors search by plate term expects to find this customer through it.
        vehRepo.Insert(New Vehicle With {.CustomerId = counterCustomerId, .PlateNumber = "WFBIL01A"})

        ' =================================================================
        ' BIL-009 -- a job-less "Parts Sale" invoice, built line by line
        ' through the form selector. No job link. A discount.
        ' =================================================================
        Dim invoiceId As Long
        ' In this six-argument constructor the third argument is a job id, and 0 opens a new
        ' job-less sale for the given customer. The five-argument form used later instead
        ' reopens an existing invoice by id.
        Using inv As New frmInvoiceView(provider, guard, 0, counterCustomerId, actorId, actorName)
            ' The form is shown off-screen so its load logic and controls run exactly as for a
            ' user before any test seam is driven.
            ShowHidden(inv)
            ' Two units at 5,000 give a 10,000 subtotal; the 500 discount set next brings the
            ' committed total to 9,500.
            inv.TestAddLine("Brake pads", 2D, 5000D)
            inv.TestSetDiscount(500D)
            ' TestCreate returns the new invoice id, or 0 when the create is refused; the
            ' oversell case below relies on that 0.
            invoiceId = inv.TestCreate()
            Check(invoiceId > 0, "BIL-009: a job-less parts-sale invoice is created through the form")
        End Using

        ' The invoice is re-read through a fresh repository, so the assertions below prove
        ' what was committed and not what the form holds in memory.
        Dim saved = New InvoiceRepository(provider).GetById(invoiceId)
        Check(saved.JobCardId Is Nothing, "BIL-009: the parts-sale invoice carries no job link")
        ' This 9,500 total is the base for every payment check that follows: 4,000 paid leaves
        ' 5,500, and paying 5,500 settles it.
        Check(saved.TotalAmount = 9500D, "BIL-009: the invoice discount is applied (2*5000 - 500 = 9500)")

        ' -----------------------------------------------------------------
        ' BIL-001b -- the capture-first "Parts Sale" frontline. A Parts
        ' Sale picks its customer with the VEHICLE OPTIONAL (a walk-in buyer
        ' with no car confirms), while the starts-a-JOB entry still
        ' REQUIRES a vehicle -- a car is the whole identity of a job.
        ' Driven through frmPickCustomerVehicle's real search / select /
        ' confirm surface.
        ' -----------------------------------------------------------------
        Dim walkInId As Long = customerRepo.Insert(New Customer With {
            .FullName = "Walk In Buyer", .PhoneNumber = "08035559999",
            .CustomerType = "Individual"})
        ' The fourth argument True opens the picker in sale mode, where the vehicle is
        ' optional. The walk-in customer was inserted without any vehicle, so a confirm can
        ' only succeed if no vehicle is required.
        Using saleCapture As New frmPickCustomerVehicle(provider, actorId, actorName, True)
            ShowHidden(saleCapture)
            ' Searching first mirrors the user flow; the select that follows picks the
            ' customer by id from the results the search produced.
            saleCapture.TestSearch("Walk In Buyer")
            saleCapture.TestSelectCustomer(walkInId)
            ' A successful sale confirm reports the picked customer and a vehicle id of 0,
            ' meaning no vehicle was chosen.
            Check(saleCapture.TestConfirm() AndAlso saleCapture.PickedCustomerId = walkInId _
                  AndAlso saleCapture.PickedVehicleId = 0,
                  "BIL-001b: a Parts Sale confirms for a customer with NO vehicle (vehicle optional)")
        End Using
        ' The same customer run through the picker with False, the job-start mode, must be
        ' refused because there is no vehicle to attach a job to.
        Using jobCapture As New frmPickCustomerVehicle(provider, actorId, actorName, False)
            ShowHidden(jobCapture)
            jobCapture.TestSearch("Walk In Buyer")
            jobCapture.TestSelectCustomer(walkInId)
            ' Refusal is proven two ways: TestConfirm returns False, and the form's error text
            ' is non-empty, so the user is told why.
            Check(Not jobCapture.TestConfirm() AndAlso jobCapture.TestError.Length > 0,
                  "BIL-001b: a job-start picker still REQUIRES a vehicle (customer with none is refused)")
        End Using

        ' [item 9] a Parts Sale built with a REAL inventory line through the
        ' PICKER, proved end-to-end at the SQL layer: no job link, the part
        ' lands as a real InventoryItemId line, stock is decremented, and
        ' NO WIP relief (never a back door into a job's WIP, [D-68]).
        Dim partsRepo As New InventoryItemRepository(provider)
        ' The part starts with 10 on hand at a 3,000 selling price, so the stock check after
        ' the sale can expect exactly 9.
        Dim partId As Long = partsRepo.Insert(New InventoryItem With {
            .ItemName = "Oil Filter", .ItemCode = "PS-OF-100",
            .SellingPrice = 3000D, .QuantityOnHand = 10D, .IsActive = True})
        Dim partsSaleId As Long
        Using psInv As New frmInvoiceView(provider, guard, 0,
            counterCustomerId, actorId, actorName)
            ShowHidden(psInv)
            ' TestAddPart adds the item through the form's picker. The 10 → 9 stock check
            ' below shows that it adds one unit.
            psInv.TestAddPart(partId)
            partsSaleId = psInv.TestCreate()
            Check(partsSaleId > 0,
                  "[item 9] a Parts Sale with a real inventory line is created through the picker")
        End Using
        ' A fresh repository read again; the invoice, its lines and the stock level are all
        ' verified from the database.
        Dim partsSale = New InvoiceRepository(provider).GetById(partsSaleId)
        Check(partsSale.JobCardId Is Nothing, "[item 9] the Parts Sale carries no job link")
        ' Exactly one line is expected, and it must carry the inventory item id, linking the
        ' sale to the stock record rather than to free text.
        Dim psLines = New InvoiceRepository(provider).GetLines(partsSaleId)
        Check(psLines.Count = 1 AndAlso psLines(0).InventoryItemId.HasValue AndAlso
              psLines(0).InventoryItemId.Value = partId,
              "[item 9] the picked part rides onto the invoice line as a real InventoryItemId")
        ' Stock moves when the invoice is created, not at payment: no payment has been taken
        ' on this sale yet.
        Check(partsRepo.GetById(partId).QuantityOnHand = 9D,
              "[item 9] selling 1 through the Parts Sale decrements stock at create (10 -> 9)")
        ' Counts job-cost ledger rows sourced from this invoice. A job-less sale must post
        ' none, so the expected count is zero.
        Dim psWip As Object = provider.ExecuteScalar(
            "SELECT COUNT(*) FROM tblJobCostLedger WHERE SourceType = 'Invoice' AND SourceId = @a",
            New Object() {partsSaleId})
        Check(Convert.ToInt64(psWip) = 0,
              "[item 9] a Parts Sale posts NO WIP relief -- never a back door into a job's WIP ([D-68])")

        ' [item 9] no oversell -- a part with NO stock (zero on hand) must
        ' never be sold on a Parts Sale: the add is negative-guarded, so
        ' create refuses cleanly, rolls the whole sale back (no invoice
        ' committed), and stock is left untouched (never goes negative).
        Dim zeroPartId As Long = partsRepo.Insert(New InventoryItem With {
            .ItemName = "Rare Gasket", .ItemCode = "PS-RG-001",
            .SellingPrice = 2500D, .QuantityOnHand = 0D, .IsActive = True})
        Using oversellInv As New frmInvoiceView(provider, guard, 0,
            counterCustomerId, actorId, actorName)
            ShowHidden(oversellInv)
            ' Adding the part to the draft is allowed; the refusal is expected only at
            ' TestCreate.
            oversellInv.TestAddPart(zeroPartId)
            ' A return of 0 from TestCreate is the form's refusal signal, meaning no invoice
            ' id was committed.
            Check(oversellInv.TestCreate() = 0,
                  "[item 9] a Parts Sale cannot oversell -- QoH 0 is negative-guarded and no invoice is created")
        End Using
        ' Re-reading the item after the refusal proves the rollback left the quantity at 0
        ' rather than -1.
        Check(partsRepo.GetById(zeroPartId).QuantityOnHand = 0D,
              "[item 9] the rolled-back oversell left stock untouched (still 0)")

        ' =================================================================
        ' BIL-002 / BIL-003 / BIL-005 -- record two payments through the
        ' form, void the second, re-derive.
        ' =================================================================
        Using pay As New frmPayments(provider, guard, invoiceId, actorId, actorName, False)
            ' The payments form is opened for the 9,500 invoice. Every payment and void below
            ' goes through this one open form, so TestBalance reflects its running state after
            ' each action.
            ShowHidden(pay)
            ' Part payment of 4000 on a 9500 invoice -> balance 5500, part-paid.
            ' No printer is configured in this sandbox, so this first send
            ' PROVES the F-A messaging on its live path too ([D-56] -- never a
            ' bare "no printer" string).
            pay.TestSetPrinter("")
            ' The receipt width is 80 mm for the first payment; it is switched to 58 mm before
            ' the reprint further down.
            pay.TestSetWidth(80)
            ' The empty printer name set just above means the receipt dispatch after this
            ' payment takes the no-printer path checked two lines later.
            pay.TestTakePayment(4000D, "Cash", "")
            ' The first payment id is captured now because SavedPaymentId is overwritten by
            ' the next payment; the reprint and the final void both need this id.
            Dim firstPaymentId = pay.SavedPaymentId
            ' 9,500 minus the 4,000 part payment leaves 5,500.
            Check(pay.TestBalance = 5500D, "BIL-002: a part payment leaves a ₦5,500 balance")
            ' TestLastDispatch holds the outcome name of the last receipt dispatch; with an
            ' empty printer it must be the specific NoPrinterConfigured status.
            Check(pay.TestLastDispatch = "NoPrinterConfigured",
                  "[D-56]: with no receipt printer configured the dispatch reports NoPrinterConfigured (friendly)")

            ' BIL-004 -- the part-paid invoice surfaces in the customer's
            ' Debtors list.
            Using debtors As New frmDebtors(provider, guard, actorId, actorName)
                ' The debtors form is opened while the invoice is part-paid, so the counter
                ' customer owes 5,500 and must be listed.
                ShowHidden(debtors)
                ' The check uses at least one rather than exactly one, so other debtors in the
                ' same database do not break it.
                Check(debtors.TestDebtorCount >= 1, "BIL-004: the part-paid customer appears in Debtors")
                ' BIL-010 -- the customer statement PDF generates through the
                ' real frmDebtors action.
                Dim pdfPath = debtors.TestPrintStatement(counterCustomerId)
                ' TestPrintStatement returns the path of the generated statement PDF; the
                ' check only asserts that the file exists on disk.
                Check(System.IO.File.Exists(pdfPath),
                      "BIL-010: a customer statement PDF is produced through the form")
                ' The header total text is captured before any search term is applied, so the
                ' filtered checks below can compare against the unfiltered book total.
                Dim bookTotalBefore As String = debtors.TestTotalText

                ' [F-8] tiny debtors search -- a debtor is reachable by
                ' NAME, PHONE, VEHICLE PLATE, and INVOICE number.
                debtors.TestSearch("Counter Cust")
                ' A name term must keep the counter customer in the shown list.
                Check(debtors.TestShownNames.Contains("Counter Cust"), "F-8: a NAME term finds the debtor")
                ' A term that matches no one must empty the list; the total check after it
                ' runs while this empty filter is still applied.
                debtors.TestSearch("Nobody Whatsoever")
                Check(debtors.TestShownNames.Count = 0, "F-8: a non-matching name filters the list to nothing")
                ' The header GRAND TOTAL stays the BOOK total while filtered
                ' -- the search must not appear to change what the shop is owed.
                Check(debtors.TestTotalText = bookTotalBefore,
                      "F-8: the header total stays the BOOK total while filtered (a search must not appear to change what is owed)")
                ' The phone number inserted with the counter customer must also find them.
                debtors.TestSearch("08030000000")
                Check(debtors.TestShownNames.Contains("Counter Cust"), "F-8: a PHONE term finds the debtor")
                ' The plate belongs to the vehicle inserted at the start, so this proves the
                ' search reaches customers through their vehicles.
                debtors.TestSearch("WFBIL01A")
                Check(debtors.TestShownNames.Contains("Counter Cust"), "F-8: a PLATE term finds the debtor via their vehicle")
                ' The invoice number is read from the database rather than predicted, because
                ' the number format comes from the invoice service.
                Dim awaitInvNo As String = New InvoiceRepository(provider).GetById(invoiceId).InvoiceNumber
                debtors.TestSearch(awaitInvNo)
                Check(debtors.TestShownNames.Contains("Counter Cust"), "F-8: an INVOICE# term finds the debtor (it classifies as Plate -- resolved against both)")
                ' An empty term clears the filter and must bring the full list back.
                debtors.TestSearch("")
                Check(debtors.TestShownNames.Contains("Counter Cust"), "F-8: clearing the box restores the full list")
            End Using

            ' Pay the exact remaining 5500 (proves kobo-free, no rounding).
            ' A reference number is typed this time (bank transfer).
            pay.TestTakePayment(5500D, "BankTransfer", "TRX-1")
            ' The second payment's id is kept so exactly this payment can be voided next.
            Dim secondPaymentId = pay.SavedPaymentId
            ' 5,500 paid against a 5,500 balance must land exactly on 0, which the decimal
            ' arithmetic supports without rounding.
            Check(pay.TestBalance = 0D, "BIL-003: paying the exact balance settles the invoice")

            ' BIL-005 -- void the second payment; the balance re-derives.
            pay.TestVoid(secondPaymentId, "posted to the wrong invoice")
            ' Voiding the 5,500 payment must restore the 5,500 balance; the balance is derived
            ' from live payments, not stored as a running figure.
            Check(pay.TestBalance = 5500D, "BIL-005: voiding a payment re-derives the balance (back to 5500)")

            ' BIL-008 -- the reprint ([D-27]): the outcome is specific -- an
            ' offline/invalid printer name is PrinterUnavailable, never a
            ' crash ([D-56]). Switch to a narrow 58mm roll and name a
            ' printer that does not exist.
            pay.TestSetWidth(58)
            ' A printer name that does not exist, so the reprint must come back as
            ' PrinterUnavailable rather than throw.
            pay.TestSetPrinter("WLP_BOGUS_PRINTER_XYZ")
            ' The reprint targets the first payment, which is still live at this point;
            ' TestReprint returns the dispatch outcome name.
            Dim reprintReply As String = pay.TestReprint(firstPaymentId)
            Check(reprintReply = "PrinterUnavailable",
                  "BIL-008/[D-56]: reprinting to an offline/invalid printer gives a specific, non-crashing outcome")

            ' Void the remaining payment so the invoice is fully
            ' outstanding again before the void-invoice test.
            pay.TestVoid(firstPaymentId, "reversing for the void-invoice test")
            ' With both payments voided, the full 9,500 is outstanding again. This leaves the
            ' invoice with no live payments before it is voided later.
            Check(pay.TestBalance = 9500D, "BIL-005: voiding the remaining payment returns the full balance")
        End Using

        ' =================================================================
        ' BIL-006 -- deliver the invoice by WhatsApp and email, then void
        ' it through the form.
        ' =================================================================
        Using inv2 As New frmInvoiceView(provider, guard, invoiceId, actorId, actorName)
            ' The five-argument constructor reopens the existing 9,500 invoice by id for the
            ' delivery and void steps.
            ShowHidden(inv2)

            ' ---- [F-6] WhatsApp-on-invoice ---------------------------------
            ' "Send via WhatsApp" composes a customer-facing message with a
            ' wa.me link.
            Dim composedLink As String = inv2.TestComposeWhatsApp()
            ' Only the link prefix and the 234 dialling code are asserted; the rest of the
            ' number and the message text are not checked.
            Check(composedLink.StartsWith("https://wa.me/234", StringComparison.Ordinal),
                  "WhatsApp-on-invoice: a balance message is composed to the customer")

            ' ---- [F-6] Email delivery --------------------------------------
            ' "Email Invoice" renders the A4 PDF, attaches it, sends through
            ' the one EmailService funnel and is logged (Channel=Email).
            ' EmailService.SendFunc is swapped for a capturing fake so no
            ' SMTP session opens -- the whole funnel runs for real. Step
            ' ordering: customers carry no email yet, so the missing-address
            ' guard is proven FIRST, then the email is set and the send runs.
            Dim mailLog As New List(Of OutboundMessage)
            ' The current transport delegate is saved so the Finally block can put it back
            ' whatever the checks below do.
            Dim prevInvoiceSend As Func(Of AppConfig, OutboundMessage, String) = EmailService.SendFunc
            ' The replacement lambda records each outgoing message in mailLog and returns
            ' Nothing. The later Ok checks expect a Nothing reply to count as a successful
            ' send.
            EmailService.SendFunc = Function(cfg, m)
                                        mailLog.Add(m)
                                        Return Nothing
                                    End Function
            ' The configuration is snapshotted before the SMTP fields are changed, and the
            ' Finally block saves it back.
            Dim invoiceRealSmtp = ConfigService.Load()
            Try
                ' The customer has no email address yet. The send must fail, and its error
                ' must mention "email" in a case-insensitive search.
                Dim earlyMail = inv2.TestEmailInvoice()
                Check(Not earlyMail.Ok AndAlso Not (earlyMail.ErrorDetail.IndexOf("email", StringComparison.OrdinalIgnoreCase) < 0),
                      "F-6: emailing an invoice to a customer with no address fails cleanly through the form")
                ' The address is written straight into the customer row with SQL; the next
                ' send reads it from the database.
                provider.ExecuteNonQuery("UPDATE tblCustomers SET EmailAddress = @a WHERE CustomerId = @b",
                                         New Object() {"counter@example.com", counterCustomerId})
                ' SMTP host and from-address are set and saved so the email service's
                ' configuration checks pass; the transport itself is still the recording
                ' lambda.
                Dim invSmtp = ConfigService.Load()
                invSmtp.SmtpHost = "smtp.example.com"
                invSmtp.SmtpFromAddress = "shop@example.com"
                ConfigService.Save(invSmtp)
                ' This send is expected to succeed, and to be the first message that reaches
                ' the recorder.
                Dim emailed = inv2.TestEmailInvoice()
                Check(emailed.Ok,
                      "F-6: the invoice is emailed through the form once the customer has an address and SMTP is set")
                ' A count of exactly 1 also shows that the earlier failed send never reached
                ' the transport. The attachment path must point to a PDF that exists on disk.
                Check(mailLog.Count = 1 AndAlso
                      Not String.IsNullOrEmpty(mailLog(0).AttachmentPath) AndAlso
                      IO.File.Exists(mailLog(0).AttachmentPath),
                      "F-6: the emailed invoice carries the generated PDF attachment")
                ' The send must also write a message-log row for the Email channel and this
                ' recipient.
                Check(Convert.ToInt32(provider.ExecuteScalar(
                        "SELECT COUNT(*) FROM tblMessageLog WHERE Channel = @a AND Recipient = @b",
                        New Object() {"Email", "counter@example.com"})) >= 1,
                      "F-6: the emailed invoice is logged (Channel=Email) -- COM-001's requirement on a real surface")

                ' [W-6.2] Parts Sale -- an EMAIL path with NO vehicle. The
                ' counter sale has no vehicle row; the email must render the
                ' honest Parts Sale wording -- never "Your  ()" -- and leave
                ' no unfilled {placeholder}.
                Dim psBody As String = mailLog(0).Body
                ' The body must contain neither "()" nor any "{". That catches an empty
                ' vehicle/plate pair and any template token left unreplaced.
                Check(psBody.IndexOf("()") < 0 AndAlso psBody.IndexOf("{"c) < 0,
                      "W-6.2: a Parts Sale invoice email has no empty vehicle token (no 'Your  ()', no leftover {placeholder})")
                ' The job-less invoice email must use the Parts Sale wording, matched
                ' case-insensitively.
                Check(psBody.IndexOf("Parts Sale", StringComparison.OrdinalIgnoreCase) >= 0,
                      "W-6.2: a Parts Sale invoice email uses the vehicle-free Parts Sale wording")

                ' [W-6.2] a JOB-linked invoice email MUST name the vehicle --
                ' resolved from the carried job card -- or its {vehicle}{plate}
                ' collapses to an empty token (the "(  )" leak). Build a proper
                ' job, invoice it, and email it through the form.
                Dim v62CustomerId As Long = customerRepo.Insert(New Customer With {
                    .FullName = "W62 Cust", .PhoneNumber = "08031234567",
                    .CustomerType = "Individual", .EmailAddress = "w62@example.com"})
                ' Make, model and plate are all set so the email body can be checked for both
                ' the vehicle description and the plate.
                Dim v62VehicleId As Long = vehRepo.Insert(New Vehicle With {
                    .CustomerId = v62CustomerId, .Make = "Toyota", .Model = "Corolla",
                    .PlateNumber = "W62-777-XY"})
                ' The job ties the customer and vehicle together; the invoice below carries
                ' only the job id, so the email must resolve the vehicle through the job.
                Dim v62JobId As Long = New JobCardService(provider).CreateJob(
                    New JobCard With {.CustomerId = v62CustomerId, .VehicleId = v62VehicleId,
                        .CustomerComplaint = "W62", .Priority = "Normal"},
                    actorId, actorName)
                ' The invoice is created through the service, not the form, with a single
                ' 15,000 labour line and no discount or VAT.
                Dim v62InvoiceId As Long = New InvoiceService(provider).CreateFromJob(
                    New Invoice With {.JobCardId = v62JobId, .CustomerId = v62CustomerId,
                        .DiscountAmount = 0D, .VatAmount = 0D},
                    New List(Of InvoiceLine) From {
                        New InvoiceLine With {.LineType = "Labour", .Description = "Svc",
                                              .Quantity = 1D, .UnitPrice = 15000D}},
                    actorId, actorName)
                ' The email is still sent through the form, using the reopen-by-id
                ' constructor.
                Using v62InvView As New frmInvoiceView(provider, guard, v62InvoiceId, actorId, actorName)
                    ShowHidden(v62InvView)
                    Dim v62Mail = v62InvView.TestEmailInvoice()
                    Check(v62Mail.Ok, "W-6.2: a job-linked invoice emails successfully")
                    ' The newest recorded message is this send, because the recorder appends
                    ' in order.
                    Dim v62Body As String = mailLog(mailLog.Count - 1).Body
                    ' Same empty-token test as the parts-sale email: no "()" and no "{".
                    Check(v62Body.IndexOf("()") < 0 AndAlso v62Body.IndexOf("{"c) < 0,
                          "W-6.2: the job-linked invoice email has no 'Your  ()' and no leftover placeholder")
                    ' The body must contain both the plate and the make-and-model text, which
                    ' the email can only get from the job's vehicle.
                    Check(v62Body.Contains("W62-777-XY") AndAlso
                          Not (v62Body.IndexOf("Toyota Corolla", StringComparison.Ordinal) < 0),
                          "W-6.2: the job-linked invoice email names the vehicle (Toyota Corolla / W62-777-XY), resolved from the job")
                End Using

                ' [W-6.2] the universal empty-token guard, proven ONCE through
                ' the funnel: a templated send with NO vehicle and NO job
                ' supplied -- the {vehicle}{plate} tokens are named AND empty,
                ' so the send is REFUSED, naming the missing token. The refused
                ' send never reaches the transport.
                Dim v62GuardCount As Integer = mailLog.Count
                ' Both vehicle fields are present as keys but empty. The guard must refuse on
                ' this case; the keys are not missing.
                Dim v62Vars As New Dictionary(Of String, String) From {
                    {"CustomerName", "X"}, {"JobCardNumber", "INV-X"},
                    {"VehicleDesc", ""}, {"PlateNumber", ""},
                    {"InvoiceTotal", "0"}, {"BalanceDue", "0"},
                    {"WorkshopName", "Shop"}}
                ' The dispatch service is given the configuration as currently saved,
                ' including the SMTP settings written above.
                Dim v62Dispatch As New EmailDispatchService(provider, ConfigService.Load())
                ' A direct templated send with no job or vehicle context. The error detail of
                ' the result is what the next check inspects.
                Dim v62GuardResult = v62Dispatch.SendTemplated(
                    "JobCompleted", "x@example.com", "x", v62Vars, Nothing,
                    Nothing, Nothing, Nothing, "Owner")
                ' The refusal must name PlateNumber in its error detail, so the user learns
                ' which token was empty.
                Check(Not v62GuardResult.Ok AndAlso
                      Not (v62GuardResult.ErrorDetail.IndexOf("PlateNumber", StringComparison.Ordinal) < 0),
                      "W-6.2: the empty-token guard refuses a send with an unresolved token, naming it (PlateNumber)")
                ' An unchanged count proves the refused send stopped before the transport
                ' delegate was called.
                Check(mailLog.Count = v62GuardCount,
                      "W-6.2: the guarded (refused) send never reached the transport")

                ' [W-6.3] the A4 invoice print-model: the JOB reference --
                ' "Job nn . <vehicle . plate>" -- or "Counter sale" for a
                ' job-less invoice. The model is asserted directly.
                Check(New BillingPrintService(provider).BuildInvoiceModel(invoiceId).JobReference =
                      "Counter sale",
                      "W-6.3: a job-less Parts Sale invoice reference is 'Counter sale'")
                ' The job invoice's reference must start with "Job" and contain the plate,
                ' which shows the print model looks the vehicle up through the job.
                Dim v62JobRef As String =
                    New BillingPrintService(provider).BuildInvoiceModel(v62InvoiceId).JobReference
                Check(v62JobRef.StartsWith("Job", StringComparison.Ordinal) AndAlso
                      v62JobRef.Contains("W62-777-XY"),
                      "W-6.3: a job invoice reference names the job and the vehicle (plate)")

                ' D-65: the invoice PDF lists the individual payments that built
                ' AmountPaid -- date . method . reference -- as synced history
                ' (a reprint tells its own payment story), and surfaces
                ' paid-to-date / balance due on the totals block. A fresh
                ' counter sale is paid by a part payment (3000 cash, ref R-1):
                ' the model lists it, the balance lands at 5000, and a VOIDED
                ' payment drops out -- the block never shows more than
                ' AmountPaid counts.
                Dim v65SaleId As Long = New InvoiceService(provider).CreateFromJob(
                    New Invoice With {.JobCardId = Nothing, .CustomerId = counterCustomerId,
                        .DiscountAmount = 0D, .VatAmount = 0D},
                    New List(Of InvoiceLine) From {
                        New InvoiceLine With {.LineType = "Other", .Description = "Parts",
                                              .Quantity = 1D, .UnitPrice = 8000D}},
                    actorId, actorName)
                ' One 3,000 cash payment with reference R-1 on the 8,000 sale, taken directly
                ' through the payment service.
                Call New PaymentService(provider).TakePayment(
                    New Payment With {.InvoiceId = v65SaleId, .CustomerId = counterCustomerId,
                                      .Amount = 3000D, .PaymentMethod = "Cash",
                                      .ReferenceNumber = "R-1"},
                    actorId, actorName)
                ' The model is built after the payment, so its payment list and totals reflect
                ' the database at this point.
                Dim v65Model = New BillingPrintService(provider).BuildInvoiceModel(v65SaleId)
                ' Exactly one payment must be listed, with its method and reference carried
                ' through as entered.
                Check(v65Model.Payments.Count = 1 AndAlso
                      v65Model.Payments(0).Method = "Cash" AndAlso v65Model.Payments(0).Reference = "R-1",
                      "D-65: the invoice PDF model lists individual payments (date/method/ref) -- a reprint tells its own payment story")
                ' Both sides are formatted with Money.Naira, so the check compares display
                ' text: paid 3,000 and balance 8,000 − 3,000 = 5,000.
                Check(v65Model.PaidText = Money.Naira(3000D) AndAlso
                      v65Model.BalanceText = Money.Naira(8000D - 3000D),
                      "D-65: paid-to-date and balance due are on the invoice (8,000 - 3,000 = 5,000)")
                ' The lowest payment id on this sale is its only payment, the R-1 payment just
                ' taken.
                Dim v65VoidId As Long = Convert.ToInt64(provider.ExecuteScalar(
                    "SELECT MIN(PaymentId) FROM tblPayments WHERE InvoiceId = @a", New Object() {v65SaleId}))
                ' After the void, a freshly built model must list no payments, matching what
                ' the invoice now counts as paid.
                Call New PaymentService(provider).VoidPayment(v65VoidId, "test", actorId, actorName)
                Check(New BillingPrintService(provider).BuildInvoiceModel(v65SaleId).Payments.Count = 0,
                      "D-65: a voided payment drops out of the block -- it never shows more than AmountPaid counts")

                ' ---- [F-6] Email statement through frmDebtors -----------------
                ' An unknown customer fails cleanly; the counter customer (now
                ' with an address) receives the statement PDF.
                Using debtors2 As New frmDebtors(provider, guard, actorId, actorName)
                    ' A new debtors form is opened so it reads the customer's email address as
                    ' now stored.
                    ShowHidden(debtors2)
                    ' Adding 999,999 to a real id gives a customer id that is expected not to
                    ' exist, so the statement email must fail without throwing.
                    Dim noAddrMail = debtors2.TestEmailStatement(counterCustomerId + 999999L)
                    Check(Not noAddrMail.Ok, "F-6: emailing a statement for an unknown customer fails cleanly")
                    ' The counter customer now has an address, so the statement send must
                    ' succeed through the recorder.
                    Dim stmMail = debtors2.TestEmailStatement(counterCustomerId)
                    Check(stmMail.Ok, "F-6: the statement is emailed through frmDebtors once the customer has an address")
                    ' At least two messages exist by now, and the newest one must carry a
                    ' statement PDF that exists on disk.
                    Check(mailLog.Count >= 2 AndAlso IO.File.Exists(mailLog(mailLog.Count - 1).AttachmentPath),
                          "F-6: the emailed statement carries its generated PDF")
                End Using

                ' ---- [F-6] Daily report by email through frmReports -----------
                Using rep As New frmReports(provider, guard)
                    ' The reports form needs no actor here; its email action takes the
                    ' recipient address as typed text.
                    ShowHidden(rep)
                    ' An address without an at-sign must be rejected before any send.
                    Dim badReportMail = rep.TestEmailReport("Owner's Daily Closing", "not-an-email")
                    Check(Not badReportMail.Ok, "F-6: emailing a report to an invalid address fails cleanly")
                    ' The same report sent to a well-formed address must succeed.
                    Dim repMail = rep.TestEmailReport("Owner's Daily Closing", "owner@example.com")
                    Check(repMail.Ok, "F-6: the owner's daily report is emailed to a typed address through frmReports")
                    ' Exactly one log row is expected for this recipient, because no other
                    ' send in the suite uses that address.
                    Check(Convert.ToInt32(provider.ExecuteScalar(
                            "SELECT COUNT(*) FROM tblMessageLog WHERE Channel = @a AND Recipient = @b",
                            New Object() {"Email", "owner@example.com"})) = 1,
                          "F-6: the emailed report is logged (Channel=Email)")
                End Using
            Finally
                ' The saved transport delegate is restored so later code and other suites send
                ' through the real transport again.
                EmailService.SendFunc = prevInvoiceSend
                ' The configuration snapshot is saved back, undoing the SMTP host and
                ' from-address changes made for these sends.
                ConfigService.Save(invoiceRealSmtp)
            End Try

            ' The invoice is voided through the form after the email block. Both of its
            ' payments were voided earlier, so it has no live payments at this point.
            inv2.TestVoid("customer cancelled the sale")
            Check(New InvoiceRepository(provider).GetById(invoiceId).InvoiceStatus = "Void",
                  "BIL-006: the invoice is voided through the form")
        End Using

        ' The four helpers run in a set order. This one runs before the VAT helper saves any
        ' workshop profile, so its ₦12,500 total carries no VAT from that profile.
        Bil011_InvoiceFromJob(provider, guard, counterCustomerId, actorId, actorName)
        ' The VAT helper ends by saving the profile with VAT disabled. The two helpers after
        ' it depend on that: their exact payments settle only if no VAT is added.
        Rv6_InvoiceVat(provider, guard, counterCustomerId, actorId, actorName)
        ' The receipt helper runs before the void-stamp helper; each saves and restores the
        ' shared dispatch override and config it changes.
        ReceiptUsability_Uat(provider, guard, actorId, actorName)
        ' Last helper: it voids a payment, an invoice and a second invoice, then checks
        ' stamps, rendered PDFs and statements for each.
        VoidStamp_Uat(provider, guard, actorId, actorName)
    End Sub

    ' -----------------------------------------------------------------
    ' F-D / F-E / F-H -- void stamps on receipts and invoices. A live
    ' payment or invoice prints clean; once voided, the receipt model,
    ' its thermal text, a reprint dispatch and the rendered PDFs all
    ' carry the VOIDED stamp, resolved from the DB. Voided invoices and
    ' payments stay off the customer statement.
    ' -----------------------------------------------------------------
    Private Sub VoidStamp_Uat(provider As IDbProvider, guard As Licensing.AccessGuard,
                              actorId As System.Nullable(Of Long), actorName As String)
        ' A sale with a part payment.
        Dim vsCustId As Long = New CustomerRepository(provider).Insert(New Customer With {
            .FullName = "Void Stamp Cust", .PhoneNumber = "08037778888",
            .CustomerType = "Individual"})
        ' Three fresh sales, each with its own customer so statements do not mix. The first
        ' gets a 3,000 payment that is then voided. The second is voided as a whole invoice.
        ' The third is voided from an already-open view and then reprinted. Every stamp is
        ' read back from models rebuilt after each void.
        Dim vsInvoiceId As Long
        ' The sale is built through the form as an 8,000 job-less invoice; its id is captured
        ' for the payment taken next.
        Using inv As New frmInvoiceView(provider, guard, 0, vsCustId, actorId, actorName)
            ShowHidden(inv)
            inv.TestAddLine("Widget", 1D, 8000D)
            vsInvoiceId = inv.TestCreate()
        End Using
        ' The payment service returns the new payment id, which every receipt check below
        ' uses.
        Dim vsPayId As Long = New PaymentService(provider).TakePayment(
            New Payment With {.InvoiceId = vsInvoiceId, .CustomerId = vsCustId,
                              .Amount = 3000D, .PaymentMethod = "Cash", .ReferenceNumber = ""},
            actorId, actorName)
        ' One print service instance is reused; each Build call reads the database again, so
        ' it still sees the void that happens after its creation.
        Dim printSvc As New BillingPrintService(provider)
        ' Before the void, the receipt model's stamp must be empty or Nothing; IsNullOrEmpty
        ' accepts either.
        Check(String.IsNullOrEmpty(printSvc.BuildReceiptModel(vsPayId, 80).VoidStamp),
              "F-D: a live payment's receipt carries NO void stamp")
        ' The thermal text built from the same model must not contain "VOIDED" anywhere.
        Check(ThermalReceiptPrinter.BuildText(printSvc.BuildReceiptModel(vsPayId, 80)).IndexOf("VOIDED", StringComparison.Ordinal) < 0,
              "F-D: a live payment's thermal receipt text has no VOIDED band")

        ' Void the payment: the stamp is resolved from the DB.
        Call New PaymentService(provider).VoidPayment(vsPayId, "posted to the wrong invoice", actorId, actorName)
        ' After the void, the rebuilt model must carry the exact stamp text; no flag was
        ' passed to the builder, so it can only come from the stored payment.
        Check(printSvc.BuildReceiptModel(vsPayId, 80).VoidStamp = "*** VOIDED ***",
              "F-D: a voided payment's receipt MODEL carries the VOID stamp (resolved from the DB, no caller flag)")
        ' The thermal rendering of the voided receipt must include that same stamp text.
        Check(ThermalReceiptPrinter.BuildText(printSvc.BuildReceiptModel(vsPayId, 80)).IndexOf("*** VOIDED ***", StringComparison.Ordinal) >= 0,
              "F-D: the voided payment's THERMAL receipt text renders the prominent VOID band")

        ' Capture the dispatched text so a reprint is proven without printing.
        Dim dispatchedText As String = Nothing
        ' The existing dispatch override is saved so the Finally block can restore it.
        Dim vsSavedOverride = ThermalReceiptPrinter.DispatchOverride
        ' The override captures the receipt text that would be printed and reports Printed, so
        ' the dispatch runs without a printer.
        ThermalReceiptPrinter.DispatchOverride =
            Function(text, printer, widthMm)
                dispatchedText = text
                Return New ThermalReceiptPrinter.DispatchResult With {
                    .Status = ThermalReceiptPrinter.DispatchStatus.Printed, .Message = "ok"}
            End Function
        Try
            ' DispatchReceipt rebuilds the receipt for the voided payment and sends its text
            ' through the override.
            printSvc.DispatchReceipt(vsPayId, 80, "AnyPrinter", actorId, actorName)
            ' dispatchedText stays Nothing if the override was never called, so the check
            ' fails both when nothing is dispatched and when the stamp is missing.
            Check(dispatchedText IsNot Nothing AndAlso
                  Not (dispatchedText.IndexOf("*** VOIDED ***", StringComparison.Ordinal) < 0),
                  "F-D: reprinting a voided receipt dispatches text that carries the VOID band (reprintable, never silent)")
        Finally
            ' Restoring the override in Finally keeps later dispatches from being captured
            ' even if a check above throws.
            ThermalReceiptPrinter.DispatchOverride = vsSavedOverride
        End Try

        ' A second sale, voided as a whole invoice.
        Dim viCustId As Long = New CustomerRepository(provider).Insert(New Customer With {
            .FullName = "Void Inv Cust", .PhoneNumber = "08039990000",
            .CustomerType = "Individual"})
        ' A second customer and sale, used to test a void of the whole invoice rather than a
        ' payment.
        Dim viInvoiceId As Long
        Using inv As New frmInvoiceView(provider, guard, 0, viCustId, actorId, actorName)
            ShowHidden(inv)
            ' A single 12,000 line; the amount matters only in that the invoice must be valid
            ' to create.
            inv.TestAddLine("Gadget", 1D, 12000D)
            viInvoiceId = inv.TestCreate()
        End Using
        ' The live invoice's A4 model must carry no stamp before the void.
        Check(String.IsNullOrEmpty(printSvc.BuildInvoiceModel(viInvoiceId).VoidStamp),
              "F-E: a live invoice's A4 model carries NO void stamp")
        ' The invoice is voided through the service, not the form; the form-driven void is
        ' covered by the sweep below.
        Call New InvoiceService(provider).VoidInvoice(viInvoiceId, "customer cancelled", actorId, actorName)
        ' The rebuilt A4 model must carry the exact stamp text after the void.
        Check(printSvc.BuildInvoiceModel(viInvoiceId).VoidStamp = "*** VOIDED ***",
              "F-E: a voided invoice's A4 model carries the VOIDED watermark (resolved from the DB at print time)")
        ' PdfInspect.HasRedWatermark renders the document and looks for the red watermark, so
        ' this checks output rather than model fields.
        Check(PdfInspect.HasRedWatermark(New InvoiceDocument(printSvc.BuildInvoiceModel(viInvoiceId))),
              "F-E: a voided invoice RENDERS the VOIDED watermark (rasterised page, not just the model)")
        ' The first sale's invoice is still live (only its payment was voided), so it must
        ' render with no watermark.
        Check(Not PdfInspect.HasRedWatermark(New InvoiceDocument(printSvc.BuildInvoiceModel(vsInvoiceId))),
              "F-E: a live invoice renders CLEAN (no watermark)")
        ' The receipt PDF for the voided 3,000 payment must also render the red banner.
        Check(PdfInspect.HasRedWatermark(New ReceiptDocument(printSvc.BuildReceiptModel(vsPayId, 80))),
              "F-D: a voided payment receipt PDF RENDERS the VOID banner (rasterised)")
        ' A new 1,000 payment on the first sale gives a live receipt to compare against the
        ' voided one.
        Dim livePayId As Long = New PaymentService(provider).TakePayment(
            New Payment With {.InvoiceId = vsInvoiceId, .CustomerId = vsCustId,
                              .Amount = 1000D, .PaymentMethod = "Cash", .ReferenceNumber = ""},
            actorId, actorName)
        ' The live receipt PDF must render without the red banner.
        Check(Not PdfInspect.HasRedWatermark(New ReceiptDocument(printSvc.BuildReceiptModel(livePayId, 80))),
              "F-D: a live payment receipt PDF renders CLEAN (no VOID banner)")

        ' BIL-010 -- voided invoices and payments stay off the statement.
        Dim voidInvStatement = printSvc.BuildStatementModel(viCustId)
        ' The statement for the voided-invoice customer must have no line whose reference
        ' equals that invoice's number.
        Check(Not voidInvStatement.Lines.Any(Function(l) String.Equals(l.Reference,
                  New InvoiceRepository(provider).GetById(viInvoiceId).InvoiceNumber, StringComparison.Ordinal)),
              "BIL-010: a VOIDED invoice is excluded from the customer statement (never shown, so nothing to mark)")
        ' The statement for the first customer must omit the voided payment, matched by its
        ' receipt number; the 1,000 live payment may still appear.
        Dim voidPayStatement = printSvc.BuildStatementModel(vsCustId)
        ' The receipt number is read from the payment row, so the check does not depend on how
        ' receipt numbers are formatted.
        Check(Not voidPayStatement.Lines.Any(Function(l) String.Equals(l.Reference,
                  New PaymentRepository(provider).GetById(vsPayId).ReceiptNumber, StringComparison.Ordinal)),
              "BIL-010: a VOIDED payment is excluded from the customer statement (never shown, so nothing to mark)")

        ' F-H sweep -- void then reprint from the SAME open view.
        Dim swCustId As Long = New CustomerRepository(provider).Insert(New Customer With {
            .FullName = "Sweep Cust", .PhoneNumber = "08031112222",
            .CustomerType = "Individual"})
        ' A third sale for the sweep, created and closed first, then reopened by id.
        Dim swInvoiceId As Long
        Using inv As New frmInvoiceView(provider, guard, 0, swCustId, actorId, actorName)
            ShowHidden(inv)
            inv.TestAddLine("Widget", 1D, 5000D)
            ' The create form is disposed before the reopen, so the sweep view starts from the
            ' committed invoice.
            swInvoiceId = inv.TestCreate()
        End Using
        ' The view opened here stays open across the void and every reprint check.
        Using view As New frmInvoiceView(provider, guard, swInvoiceId, actorId, actorName)
            ShowHidden(view)
            ' TestFreshInvoiceModel builds the print model on demand from the open view;
            ' before the void its stamp is empty.
            Check(String.IsNullOrEmpty(view.TestFreshInvoiceModel().VoidStamp),
                  "F-H sweep: the live invoice reprints clean from the open view")
            ' Voiding through the same view that will reprint, without closing it.
            view.TestVoid("sweep void")
            ' The model built right after the void must carry the stamp, so the view is not
            ' reusing a model built before the void.
            Check(view.TestFreshInvoiceModel().VoidStamp = "*** VOIDED ***",
                  "F-H sweep: invoice void-then-reprint WITHOUT reopening resolves the VOIDED stamp fresh from the DB")
            ' The rendered PDF from that model must show the red watermark as well.
            Check(PdfInspect.HasRedWatermark(New InvoiceDocument(view.TestFreshInvoiceModel())),
                  "F-H sweep: the void-then-reprint invoice RENDERS the VOIDED watermark")
        End Using
    End Sub

    ' -----------------------------------------------------------------
    ' F-B / F-C closure -- the Receipts + sale-payment usability surface,
    ' driven at the user level (Q-9): the live printer resolution, the
    ' exact F-B wording end to end, the F-F button-layout regression (the
    ' part-paid invoice's grid action reads "Take Payment", the fully-paid
    ' one "Receipts" -- the [F-F] approved fallback that the button can
    ' actually hold), and the reprint-from-invoice leg: the paid invoice
    ' opens the dedicated receipts view, NOT the payment-taking form, and
    ' a reprint inside it still audits.
    ' -----------------------------------------------------------------
    Private Sub ReceiptUsability_Uat(provider As IDbProvider, guard As Licensing.AccessGuard,
                                     actorId As System.Nullable(Of Long), actorName As String)
        ' A fresh sale: a Job-less Parts Sale worth 10,000, no payment yet.
        Dim ruCustRepo As New CustomerRepository(provider)
        ' One customer serves both sales in this helper; its statement is never checked here.
        Dim ruCustId As Long = ruCustRepo.Insert(New Customer With {
            .FullName = "Receipt UAT Cust", .PhoneNumber = "08036667777",
            .CustomerType = "Individual"})
        ' The first sale is used only to open a payments form for the printer-resolution
        ' checks; no payment is ever taken on it.
        Dim ruInvoiceId As Long
        Using inv As New frmInvoiceView(provider, guard, 0,
            ruCustId, actorId, actorName)
            ShowHidden(inv)
            ' A single 10,000 line, created job-less through the form.
            inv.TestAddLine("Service item", 1D, 10000D)
            ruInvoiceId = inv.TestCreate()
        End Using

        ' ---- F-A seams, proven on the LIVE payment-recording path ----------
        ' (a) the payment print path resolves the printer LIVE -- swapping the
        '     configured receipt printer between two live reads of the SAME
        '     open form proves the form holds no cached copy (the old bug: a
        '     value captured when the form opened, never refreshed).
        '     Startup.Config is the process-wide holder the form resolves
        '     through and the suite runs in-process -- restore it so no
        '     other check sees the swapped printer.
        Dim ruSavedConfig As AppConfig = Startup.Config
        ' Try/Finally guarantees the process-wide config is put back even if a check throws
        ' while the swapped config is installed.
        Try
            ' A new config object naming printer A and an 80 mm width replaces the shared one
            ' before the form opens.
            Startup.Config = New AppConfig With {
                .ReceiptPrinter = "WLP_LIVE_PRINTER_A", .ReceiptWidthMm = 80}
            ' Opening the payments form after the swap means it can only have seen printer A
            ' at open time.
            Using pay As New frmPayments(provider, guard, ruInvoiceId, actorId, actorName, False)
                ShowHidden(pay)
                ' TestResolvedPrinter returns the printer name the form's print path would use
                ' right now.
                Check(pay.TestResolvedPrinter() = "WLP_LIVE_PRINTER_A",
                      "F-A: the payment print path resolves the receipt printer LIVE from the refreshed config (not a value cached when the form opened)")
                ' The property is changed on the same shared object, without opening a new
                ' form, so a form that cached the name at open would still report A.
                Startup.Config.ReceiptPrinter = "WLP_LIVE_PRINTER_B"
                ' Reading B here shows the form resolves the printer each time it is asked.
                Check(pay.TestResolvedPrinter() = "WLP_LIVE_PRINTER_B",
                      "F-A: a mid-session settings change is seen without reopening the form (the stale-cache defect is gone)")
                ' A configured name must never come back empty, because an empty name is the
                ' no-printer case.
                Check(pay.TestResolvedPrinter().Length > 0,
                      "F-A: a configured printer never resolves to the empty 'No receipt printer is configured' state")
            End Using
        Finally
            ' The original config object is put back.
            Startup.Config = ruSavedConfig
        End Try
        ' (b) the F-B contract, end to end in one place: name + status +
        '     WHERE to fix it (Settings → Printers → Receipt printer) -- the
        '     long path the classifier carries.
        Dim ruEmptyDispatch = ThermalReceiptPrinter.Dispatch("receipt text", "", 80)
        ' Dispatch is called with an empty printer name and an 80 mm width; the empty name is
        ' what selects the no-printer classification.
        Check(ruEmptyDispatch.Status = ThermalReceiptPrinter.DispatchStatus.NoPrinterConfigured,
              "F-B: an empty printer name classifies as NoPrinterConfigured")
        ' An ordinal search for the full settings path proves the message names where the
        ' printer is set, with no part of the path cut off.
        Check(ruEmptyDispatch.Message.IndexOf("Settings → Printers → Receipt printer",
              StringComparison.Ordinal) >= 0,
              "F-B: the message names the settings location end-to-end (no truncation before the location, no empty token)")

        ' ---- F-C(a) -- the part-paid invoice's grid action --------------
        ' A second sale takes a SALE payment (part), then the balance in
        ' full: the action label is the [F-F] approved fallback "Take
        ' Payment" for a still-open receipt, and "Receipts" the moment the
        ' invoice is paid -- IN the grid (a button can hold it), where the
        ' approved root label "Take another payment" can never fit.
        Dim ruSaleId As Long
        ' A second sale on the same customer, worth 10,000, paid in two steps below so the
        ' action label can be checked at each status.
        Using inv As New frmInvoiceView(provider, guard, 0,
            ruCustId, actorId, actorName)
            ShowHidden(inv)
            inv.TestAddLine("Widget", 1D, 10000D)
            ruSaleId = inv.TestCreate()
        End Using
        ' PayActionLabel opens and disposes a fresh invoice view each time, so every label
        ' reflects the invoice as currently stored.
        Check(PayActionLabel(provider, guard, ruSaleId, actorId, actorName) = "Take Payment",
              "F-C(a): an UNPAID invoice's action reads 'Take Payment'")

        ' 4,000 of the 10,000 is paid through the service, leaving 6,000 owed.
        Call New PaymentService(provider).TakePayment(
            New Payment With {.InvoiceId = ruSaleId, .CustomerId = ruCustId,
                              .Amount = 4000D, .PaymentMethod = "Cash", .ReferenceNumber = ""},
            actorId, actorName)
        ' The stored status must be PartPaid while a balance remains.
        Check(New InvoiceRepository(provider).GetById(ruSaleId).InvoiceStatus = "PartPaid",
              "F-C(a): the part payment lands the invoice in PartPaid")
        ' With a balance still to collect, the label stays the same as for an unpaid invoice.
        Check(PayActionLabel(provider, guard, ruSaleId, actorId, actorName) = "Take Payment",
              "F-C(a): a PART-PAID invoice still reads 'Take Payment' (a balance remains to collect)")

        ' 6,000 more brings the total paid to exactly 10,000. This settles the invoice only
        ' because no VAT is enabled at this point.
        Call New PaymentService(provider).TakePayment(
            New Payment With {.InvoiceId = ruSaleId, .CustomerId = ruCustId,
                              .Amount = 6000D, .PaymentMethod = "Cash", .ReferenceNumber = ""},
            actorId, actorName)
        ' The stored status must now be Paid.
        Check(New InvoiceRepository(provider).GetById(ruSaleId).InvoiceStatus = "Paid",
              "F-C(a): paying the balance settles the invoice to Paid")
        ' Once paid, the label switches to Receipts.
        Check(PayActionLabel(provider, guard, ruSaleId, actorId, actorName) = "Receipts",
              "F-C(a): a fully-PAID invoice's action reads 'Receipts' ([F-F] approved fallback -- fits the button)")

        ' ---- F-C(b) -- the reprint-from-invoice leg ------------------------
        ' The paid invoice's action opens the dedicated RECEIPTS view --
        ' never the payment-taking form -- and a reprint inside it goes
        ' through the dispatch path and audits (BIL-008: every reprint
        ' audits, no exceptions).
        Dim ruPayId As Long = Convert.ToInt64(provider.ExecuteScalar(
            "SELECT MAX(PaymentId) FROM tblPayments WHERE InvoiceId = @a", New Object() {ruSaleId}))
        ' Stub the printer leg so the reprint proves the dispatch-and-audit
        ' path without physically printing a receipt mid-suite.
        Dim ruSavedOverride = ThermalReceiptPrinter.DispatchOverride
        ' The printer leg is replaced by a lambda that reports Printed, so the reprint
        ' exercises the dispatch and audit path.
        ThermalReceiptPrinter.DispatchOverride =
            Function(text, printer, widthMm) New ThermalReceiptPrinter.DispatchResult With {
                .Status = ThermalReceiptPrinter.DispatchStatus.Printed, .Message = "Receipt sent."}
        ' Try/Finally restores the saved override even if a check throws.
        Try
            ' The paid invoice is opened in its view, which is what a user reprinting from the
            ' invoice would see.
            Using sv As New frmInvoiceView(provider, guard, ruSaleId, actorId, actorName)
                ShowHidden(sv)
                ' The view's action must read Receipts before it is used to open anything.
                Check(sv.TestPayActionText = "Receipts",
                      "F-C(b): the paid invoice's action is the receipts action")
                ' The audit row count is read before the reprint so exactly one new row can be
                ' required afterwards.
                Dim ruBefore As Integer = ReceiptAuditCount(provider, ruPayId)
                ' TestOpenPaymentsView returns the form the action opens; the Using block
                ' disposes it after the reprint.
                Using pv As frmPayments = sv.TestOpenPaymentsView()
                    ShowHidden(pv)
                    ' The opened form's caption must be Receipts, which shows the action
                    ' opened the receipts view and not the payment-taking form.
                    Check(pv.Text = "Receipts",
                          "F-C(b): the paid invoice opens the dedicated RECEIPTS view, not the payment-taking form")
                    ' The reprint targets the highest payment id on this sale (the 6,000
                    ' payment). With the override in place it must report Printed.
                    Check(pv.TestReprint(ruPayId) = "Printed",
                          "F-C(b): the receipt reprints from the invoice's receipts view")
                End Using
                ' Exactly one more audit row is required, so the reprint must write its own
                ' audit entry.
                Check(ReceiptAuditCount(provider, ruPayId) = ruBefore + 1,
                      "F-C(b): the reprint-from-invoice lands in the audit log (BIL-008: every reprint audits, no exceptions)")
            End Using
        Finally
            ThermalReceiptPrinter.DispatchOverride = ruSavedOverride
        End Try
    End Sub

    ''' <summary>
    ''' The button-cell label a grid row of the given invoice would carry
    ''' -- read from the invoice view's pay-action text for that invoice,
    ''' proving WHICH action a receiptable invoice shows.
    ''' </summary>
    Private Shared Function PayActionLabel(provider As IDbProvider, guard As Licensing.AccessGuard,
                                           invoiceId As Long,
                                           actorId As System.Nullable(Of Long), actorName As String) As String
        ' A short-lived view for the invoice, shown off-screen so its action label is computed
        ' as it would be for a user.
        Using inv As New frmInvoiceView(provider, guard, invoiceId, actorId, actorName)
            ShowHidden(inv)
            ' Returning inside the Using block still disposes the form, so each call leaves no
            ' open window.
            Return inv.TestPayActionText
        End Using
    End Function

    ''' <summary>The receipt-printed audit row count for one receipt.</summary>
    Private Shared Function ReceiptAuditCount(provider As IDbProvider, paymentId As Long) As Integer
        ' Counts audit rows for the Receipt entity and this payment id whose summary contains
        ' "Receipt printed"; the LIKE pattern has wildcards on both sides.
        Return Convert.ToInt32(provider.ExecuteScalar(
            "SELECT COUNT(*) FROM tblAuditLog WHERE EntityName = @a AND EntityId = @b AND Summary LIKE @c",
            New Object() {"Receipt", paymentId, "%Receipt printed%"}))
    End Function

    ' RV-6 -- VAT reaches every money page. VAT on: the invoice form's
    ' running totals show "VAT (n%)" + a VAT amount, and that VAT is
    ' actually CHARGED on the committed invoice (Parts Sale + invoice-from-
    ' job). VAT off: no VAT line at all and no VAT charged.
    Private Sub Rv6_InvoiceVat(provider As IDbProvider, guard As Licensing.AccessGuard, cid As Long,
                               actorId As System.Nullable(Of Long), actorName As String)
        ' Turns VAT on in the workshop profile, checks both the draft and committed invoices
        ' for a sale and a job, then turns VAT off and checks again. The profile save at the
        ' end leaves VAT disabled.
        Dim wpRepo As New WorkshopProfileRepository(provider)
        Dim invRepo As New InvoiceRepository(provider)
        ' Saving a profile with VatEnabled and a 7.5% rate is what the invoice form reads to
        ' compute its VAT line.
        wpRepo.Save(New WorkshopProfile With {.WorkshopName = "RV6 Shop",
            .VatEnabled = True, .VatRate = 7.5D})

        ' VAT ON -- a Parts Sale.
        Dim psInvoiceId As Long
        ' A job-less sale for the customer passed in, created after VAT is enabled so the
        ' draft picks up the rate.
        Using inv As New frmInvoiceView(provider, guard, 0, cid,
                                        actorId, actorName)
            ShowHidden(inv)
            ' 2 × 5,000 = 10,000; 7.5% of that is 750, the amount the next check expects
            ' before any create.
            inv.TestAddLine("Brake pads", 2D, 5000D)
            ' The displayed VAT is checked on the draft; the message includes the actual value
            ' so a mismatch shows what the form computed.
            Check(inv.TestVatDisplayed = 750D,
                  "RV-6: VAT on -> a Parts Sale draft shows 7.5% of 10,000 = ₦750 (got " & CStr(inv.TestVatDisplayed) & ")")
            ' The totals text must include the rate label, formatted as "VAT (7.5%)".
            Check(inv.TestTotalsText.IndexOf("VAT (7.5%)", StringComparison.Ordinal) >= 0,
                  "RV-6: VAT on -> the totals block shows a 'VAT (7.5%)' line")
            ' The draft is committed so the stored VAT can be compared with the displayed one.
            psInvoiceId = inv.TestCreate()
        End Using
        Dim psInv = invRepo.GetById(psInvoiceId)
        ' The stored VAT must equal the 750 shown on the draft.
        Check(psInv.VatAmount = 750D, "RV-6 [Parts Sale]: the committed invoice VAT = ₦750 (VAT reaches the job-less Parts Sale)")
        ' 10,000 + 750 = 10,750, the committed total.
        Check(psInv.TotalAmount = 10750D, "RV-6 [Parts Sale]: the committed total = ₦10,750")

        ' VAT ON -- invoice from a whole job (CreateFromJob charges the tax).
        Dim jobSvc As New JobCardService(provider)
        ' A vehicle for a new job under the same customer; a job cannot exist without one.
        Dim vehId As Long = New VehicleRepository(provider).Insert(
            New Vehicle With {.CustomerId = cid, .PlateNumber = "RV6JOB01"})
        ' The job that the invoice-from-job path will bill.
        Dim jobId As Long = jobSvc.CreateJob(
            New JobCard With {.CustomerId = cid, .VehicleId = vehId, .CustomerComplaint = "VAT job", .Priority = "Normal"},
            actorId, actorName)
        ' The estimate holds one 20,000 labour line, and it is approved before the job moves
        ' forward.
        Dim estSvc As New EstimateService(provider)
        Dim estId As Long = estSvc.BuildFromJob(New Estimate With {.JobCardId = jobId},
            New List(Of EstimateLine) From {
                New EstimateLine With {.LineType = "Labour", .Description = "Service labour", .Quantity = 1D, .UnitPrice = 20000D}},
            actorId, actorName, Nothing)
        ' Approval records who approved it and by which channel; approved estimate labour is
        ' what seeds onto the invoice.
        estSvc.Approve(estId, "Customer", "WhatsApp", actorId, actorName)
        ' The job is walked through each status in turn, ending at ReadyForDelivery, before
        ' the invoice form is opened for it.
        For Each rvSt In {"AwaitingInspection", "InspectionInProgress", "AwaitingApproval",
                          "AwaitingParts", "WorkInProgress", "QualityCheck", "ReadyForDelivery"}
            jobSvc.ChangeStatus(jobId, rvSt, actorId, actorName, Nothing, Nothing)
        Next
        Dim jobInvoiceId As Long
        ' The job id goes in the job position of the six-argument constructor, so the form
        ' seeds the job's billable lines.
        Using inv As New frmInvoiceView(provider, guard, jobId, cid, actorId, actorName)
            ShowHidden(inv)
            ' Seeded labour of 20,000 × 7.5% = 1,500 VAT, checked on the draft before create.
            Check(inv.TestVatDisplayed = 1500D,
                  "RV-6: VAT on -> invoice-from-job (₦20,000 seeded) shows 7.5% = ₦1,500 (the primary path no longer undercharges)")
            Check(inv.TestTotalsText.IndexOf("VAT (7.5%)", StringComparison.Ordinal) >= 0,
                  "RV-6: VAT on -> the invoice-from-job totals show a 'VAT (7.5%)' line")
            ' Commits the job invoice so the stored VAT and total can be checked.
            jobInvoiceId = inv.TestCreate()
        End Using
        Dim jobInv = invRepo.GetById(jobInvoiceId)
        ' 20,000 + 1,500 = 21,500 committed, with the VAT amount stored separately.
        Check(jobInv.VatAmount = 1500D AndAlso jobInv.TotalAmount = 21500D,
              "RV-6: the invoice-from-job commits VAT ₦1,500, total ₦21,500")

        ' VAT OFF -- a Parts Sale: no VAT line, no VAT charge.
        wpRepo.Save(New WorkshopProfile With {.WorkshopName = "RV6 Shop", .VatEnabled = False, .VatRate = 7.5D})
        ' VAT was switched off just above. The same rate stays saved, so only the enabled flag
        ' differs from the first case.
        Dim noVatInvoiceId As Long
        Using inv As New frmInvoiceView(provider, guard, 0, cid,
                                        actorId, actorName)
            ShowHidden(inv)
            ' One 4,000 line on a new job-less sale.
            inv.TestAddLine("Wiper blade", 1D, 4000D)
            ' With VAT disabled the draft must show zero VAT.
            Check(inv.TestVatDisplayed = 0D, "RV-6: VAT off -> the draft shows no VAT")
            ' No "VAT" text may appear anywhere in the totals block, not even a zero line.
            Check(inv.TestTotalsText.IndexOf("VAT", StringComparison.Ordinal) < 0,
                  "RV-6: VAT off -> the totals block shows no VAT line")
            noVatInvoiceId = inv.TestCreate()
        End Using
        ' The committed invoice must also store zero VAT.
        Check(invRepo.GetById(noVatInvoiceId).VatAmount = 0D, "RV-6: VAT off -> the committed invoice carries no VAT")
    End Sub

    ' -----------------------------------------------------------------
    ' BIL-011 (primary) -- invoice a WHOLE job through frmInvoiceView's
    ' job selector: every billable line for the job is seeded row-wise at
    ' frozen prices and BILLED-FILTERED -- only TICKED lines invoice, the
    ' rest stay on the job ([BILL-SELECTIVE]).
    '
    ' The envelope: one part issued with one unit returned
    ' (net-of-returns) plus a customer-supplied unit, an APPROVED
    ' estimate (estimate labour ticked by default), and a job expense
    ' settled from the till (seeded UN-TICKED -- a job-linked expense is
    ' the WIP posting's billing twin, [A-2]/[D-41]).
    ' -----------------------------------------------------------------
    Private Sub Bil011_InvoiceFromJob(provider As IDbProvider, guard As Licensing.AccessGuard,
                                      cid As Long, actorId As System.Nullable(Of Long), actorName As String)
        ' An oil filter (shelf price 250) received into stock; three own
        ' units issued to the job plus one customer-supplied unit, and one
        ' own unit returned.
        Dim billVehA As Long = New VehicleRepository(provider).Insert(
            New Vehicle With {.CustomerId = cid, .PlateNumber = "BIL011AA"})
        ' One job carries every kind of billable source: issued parts net of a return, a
        ' customer-supplied part, approved estimate labour and a till expense. The test then
        ' checks what the invoice form seeds from it, which lines are ticked, the committed
        ' total, and the job's status and WIP afterwards. A second job checks labour added
        ' from the service catalogue.
        Dim billJobSvcA As New JobCardService(provider)
        ' The job is created for the customer passed in, with its own vehicle.
        Dim billJobA As Long = billJobSvcA.CreateJob(
            New JobCard With {.CustomerId = cid, .VehicleId = billVehA,
                              .CustomerComplaint = "Full service", .Priority = "Normal"}, actorId, actorName)
        ' Only the selling price is set on the item; its stock comes from the receipt that
        ' follows.
        Dim filterItemA As Long = New InventoryItemRepository(provider).Insert(
            New InventoryItem With {.ItemName = "Oil filter", .PartCondition = "New",
                                    .UnitOfMeasure = "each", .SellingPrice = 250D})
        ' Ten units are received at a unit cost of 100, giving enough stock for the three own
        ' units issued next.
        Dim stockSvcA As New InventoryService(provider)
        stockSvcA.Receive(New StockReceipt With {.Lines = New List(Of StockReceiptLine) From {
            New StockReceiptLine With {.InventoryItemId = filterItemA, .Quantity = 10D, .UnitCost = 100D}}},
            actorId, actorName)
        ' One issue with two lines: three business-owned units and one customer-supplied unit,
        ' both charged to the same job.
        Dim issueIdA As Long = stockSvcA.IssueToJob(
            New StockIssue With {.JobCardId = billJobA,
                .Lines = New List(Of StockIssueLine) From {
                    New StockIssueLine With {.InventoryItemId = filterItemA, .Quantity = 3D, .IsCustomerSupplied = False},
                    New StockIssueLine With {.InventoryItemId = filterItemA, .Quantity = 1D, .IsCustomerSupplied = True}}},
            actorId, actorName)
        ' The own (business-owned) issue line -- "taken then returned":
        ' 3 issued, 1 brought back to stock. Keyed off the issue's
        ' own-vs-CSP split rather than an unpinned insert-ordered line.
        Dim ownIssueLineIdA As Long = Convert.ToInt64(provider.ExecuteScalar(
            "SELECT MIN(StockIssueLineId) FROM tblStockIssueLines " &
            "WHERE StockIssueId = @a AND IsCustomerSupplied = 0",
            New Object() {issueIdA}))
        ' One own unit is returned in good condition and restocked. Of the three issued, two
        ' remain billable.
        stockSvcA.ReturnPart(New PartReturn With {.StockIssueLineId = ownIssueLineIdA, .JobCardId = billJobA,
                                                  .Quantity = 1D, .ReturnType = "Good",
                                                  .RestockToInventory = True}, actorId, actorName)
        ' Labour from an APPROVED estimate, and an expense settled from the
        ' workshop's own till while the job is in bay.
        Dim billEstSvcA As New EstimateService(provider)
        ' A single 12,000 labour line; the labour row seeded on the invoice must carry this
        ' price.
        Dim billEstA As Long = billEstSvcA.BuildFromJob(
            New Estimate With {.JobCardId = billJobA},
            New List(Of EstimateLine) From {
                New EstimateLine With {.LineType = "Labour", .Description = "Service labour",
                                       .Quantity = 1D, .UnitPrice = 12000D}}, actorId, actorName, Nothing)
        ' The estimate must be approved before its labour seeds.
        billEstSvcA.Approve(billEstA, "Customer", "WhatsApp", actorId, actorName)
        ' The expense is linked to the job by JobCardId, which is what brings it onto the
        ' job's seeded rows.
        Dim billExpSvcA As New ExpenseService(provider)
        ' A 700 cash expense dated now in UTC, round-trip formatted.
        billExpSvcA.Record(
            New Expense With {.ExpenseDate = DateTime.UtcNow.ToString("o"), .Category = "ShopSupplies",
                .Description = "Degreaser", .Amount = 700D, .PaymentMethod = "Cash",
                .PaidToName = "Riverside Supplies", .JobCardId = billJobA}, actorId, actorName)
        ' The job is walked through the same status sequence as in the VAT helper, ending at
        ' ReadyForDelivery.
        For Each billSt In {"AwaitingInspection", "InspectionInProgress", "AwaitingApproval",
                            "AwaitingParts", "WorkInProgress", "QualityCheck", "ReadyForDelivery"}
            ' ChangeStatus is called once per status in list order.
            billJobSvcA.ChangeStatus(billJobA, billSt, actorId, actorName, Nothing, Nothing)
        Next

        Dim invoiceIdA As Long
        ' Opening the form with the job id seeds the job's billable lines into the draft.
        Using pickJob As New frmInvoiceView(provider, guard, billJobA, cid, actorId, actorName)
            ShowHidden(pickJob)
            ' Each seeded row is a string array: index 0 is the description, 1 the quantity, 2
            ' the unit price, 3 the source label and 4 the ticked flag as "True" or "False".
            Dim seeded = pickJob.TestSeededRows
            ' Three rows are expected: parts, labour and expense. No separate row appears for
            ' the customer-supplied unit.
            Check(seeded.Count = 3, "BIL-011: the job seeds 3 lines (parts net-of-returns, estimate labour, job expense) -- got " & seeded.Count)
            ' The parts are NET of returns at the FROZEN issue price.
            Dim partsRow = seeded.Find(Function(r) r(3).StartsWith("Parts", StringComparison.Ordinal))
            ' 3 issued − 1 returned = 2 own units, so the quantity text must read "2".
            Check(partsRow IsNot Nothing AndAlso partsRow(1) = "2",
                  "BIL-011: parts seed NET of returns (3 issued - 1 returned = 2)" & If(partsRow Is Nothing, " -- MISSING", " -- got " & partsRow(1)))
            ' The price text must read "250", the price recorded when the parts were issued,
            ' written without decimals.
            Check(partsRow IsNot Nothing AndAlso partsRow(2) = "250",
                  "BIL-011: parts seed at the FROZEN at-issue price, not today's shelf price")
            ' The customer-supplied unit is NOT billable (the shop never
            ' bought it) -- the job's only parts line carries the
            ' business-owned units alone.
            Check(seeded.FindAll(Function(r) r(3).StartsWith("Parts", StringComparison.Ordinal)).Count = 1,
                  "BIL-011: the customer-supplied unit is NOT billable (the shop never bought it)")
            ' Labour seeded from the APPROVED estimate, ticked.
            Dim labourRow = seeded.Find(Function(r) r(3).StartsWith("Labour", StringComparison.Ordinal))
            ' The labour row is found by its source label and must carry the 12,000 estimate
            ' price.
            Check(labourRow IsNot Nothing AndAlso labourRow(2) = "12000",
                  "BIL-011: labour seeds from the APPROVED estimate")
            ' Estimate labour is seeded already ticked.
            Check(labourRow IsNot Nothing AndAlso labourRow(4) = "True",
                  "BIL-011: labour is ticked by default")
            ' The job-linked expense seeds UN-TICKED (double-billing guard,
            ' [A-2], [A-3], [D-41]).
            Dim expenseRow = seeded.Find(Function(r) r(3) = "Job expense")
            ' The expense row is matched by its exact source label and must be seeded
            ' unticked.
            Check(expenseRow IsNot Nothing AndAlso expenseRow(4) = "False",
                  "BIL-011: a job-linked expense is seeded UN-TICKED (double-billing guard)")
            ' The running total counts only TICKED lines: 2*250 + 12,000 =
            ' 12,500 (the ₦700 expense is on the job, not on this bill).
            Check(pickJob.TestTotalsText.Contains(Money.Naira(12500D)),
                  "BIL-011: the running total bills only TICKED lines (₦12,500 -- the ₦700 expense is excluded)")
            ' Creating from the form commits only the ticked rows.
            invoiceIdA = pickJob.TestCreate()
            ' A positive id confirms the create was not refused.
            Check(invoiceIdA > 0, "BIL-011: the invoice is created from the job through the form")
        End Using

        ' The invoice, job and cost ledger are re-read to confirm the effects of creating from
        ' the form.
        Dim invRepoA = New InvoiceRepository(provider)
        Dim invA = invRepoA.GetById(invoiceIdA)
        ' The committed invoice must carry this job's id.
        Check(invA.JobCardId IsNot Nothing AndAlso invA.JobCardId.Value = billJobA,
              "BIL-011: the invoice is linked to the job")
        ' Stored total 2 × 250 + 12,000 = 12,500; the unticked 700 expense is not included.
        Check(invA.TotalAmount = 12500D, "BIL-011: the saved invoice totals ₦12,500 (only the ticked lines)")
        ' The WIP leg of the envelope: billing the job moves it to
        ' Invoiced and relieves its WIP.
        Check(New JobCardRepository(provider).GetById(billJobA).CurrentStatus = "Invoiced",
              "BIL-011 / A10.1: creating the invoice moved the job to Invoiced automatically")
        ' The job's WIP balance must be zero once it is invoiced.
        Check(New JobCostService(provider).GetJobBalance(billJobA) = 0D,
              "BIL-011: WIP is relieved at invoice creation ([A-5] hook 6, timing unchanged)")
        ' The job-cost consistency check must still pass after WIP is relieved.
        Check(New JobCostService(provider).IsJobConsistent(billJobA),
              "BIL-011: A5.3 WIP integrity holds after invoice-from-job")

        ' [EST-001a] the invoice picker's "+ add labour" is backed by the
        ' service catalogue price book: master-add a service through the
        ' repository, then add it to a fresh job's invoice through the
        ' form -- it lands with its catalogue price and "labor price book"
        ' provenance on the sheet.
        Dim catRepoA As New ServiceCatalogueRepository(provider)
        ' A single active catalogue service at 6,000. The add-labour seam picks the first
        ' active service, so this is expected to be that one.
        catRepoA.Insert(New ServiceCatalogueItem With {
            .ServiceName = "Bench Diagnostics", .StandardLabourPrice = 6000D, .IsActive = True})
        ' A fresh vehicle and job keep the catalogue line from mixing with the rows seeded for
        ' the first job.
        Dim bookVehA As Long = New VehicleRepository(provider).Insert(
            New Vehicle With {.CustomerId = cid, .PlateNumber = "EST001A"})
        ' The new job has no parts, estimate or expenses, so any row found on its invoice came
        ' from the add-labour action.
        Dim bookJobA As Long = billJobSvcA.CreateJob(
            New JobCard With {.CustomerId = cid, .VehicleId = bookVehA,
                              .CustomerComplaint = "EST-001a", .Priority = "Normal"}, actorId, actorName)
        ' The form is opened on the new job, the same way as for the first job.
        Using bookInv As New frmInvoiceView(provider, guard, bookJobA, cid, actorId, actorName)
            ShowHidden(bookInv)
            bookInv.TestAddLabour(0)   ' 0 = the book's first active service
            ' The added row is found by its description, which is the catalogue service name.
            Dim bookRow = bookInv.TestSeededRows.Find(Function(r) r(0) = "Bench Diagnostics")
            ' It must carry the catalogue price "6000" and the source label "labor price
            ' book".
            Check(bookRow IsNot Nothing AndAlso bookRow(2) = "6000" AndAlso bookRow(3) = "labor price book",
                  "EST-001a: labour added from the price book lands on the invoice with 'labor price book' provenance")
        End Using
    End Sub

    ''' <summary>
    ''' Brings a form fully to life without showing it on screen: zero opacity and no taskbar
    ''' entry, but a real Show so its load handlers run.
    ''' </summary>
    Private Shared Sub ShowHidden(f As Form)
        f.Opacity = 0
        f.ShowInTaskbar = False
        ' Show, not just construction, is what fires Load; the test seams read state that Load
        ' fills in.
        f.Show()
        ' DoEvents processes the messages Show queued, so the form has finished loading before
        ' the caller drives it.
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Builds an access guard for one role with a fixed feature set. Every form in the suite
    ''' gets this guard, so the flags listed here are the features the billing flows are allowed
    ''' to use.
    ''' </summary>
    Private Shared Function GuardFor(provider As IDbProvider, role As String) As Licensing.AccessGuard
        ' A new licence context starts empty; only the four features added below are enabled
        ' on it.
        Dim ctx As New Syrara.Licensing.LicenseContext()
        ctx.Features.Add("EXPENSES_TRACKING")
        ctx.Features.Add("REPORTS_FINANCIAL")
        ctx.Features.Add("STOCK_ISSUE_TO_JOB")
        ctx.Features.Add("JOB_COSTING_WIP")
        ' The deployment flag for SQLite is switched on in the same context.
        ctx.Deployment("allow_sqlite") = True
        ' The guard combines the feature gate, the permission table loaded from this
        ' provider's database, and the role name.
        Return New Licensing.AccessGuard(New Syrara.Licensing.FeatureGate(ctx),
                                         PermissionChecker.Load(provider), role)
    End Function

End Class
#End If
