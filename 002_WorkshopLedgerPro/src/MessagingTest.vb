Imports System.Threading
Imports Syrara.Messaging
Imports WorkshopLedgerPro.Licensing

' ===========================================================================
' MODULE: MSG-001 / MSG-003 - Messaging
' ---------------------------------------------------------------------------
' WorkshopLedgerPro is a desktop app; the WhatsApp leg is the LAST leg in the
' shop's hand - a wa.me URL opened in a browser for the mechanic to send from
' his own phone. So "sending" here = render the template against the live
' record, append the message log, and build a wa.me URL carrying the
' COUNTRY-CODE-CORRECTED recipient number. All of that is headless-testable;
' the browser hand-off is not.
'
' WHAT THIS PROVES (each a MUST-show-FAILED assertion, see Check()):
'   MSG-001 template fill + the default country code end-to-end:
'     - {Token} placeholders are replaced, ₦ values money-formatted
'     - Compose appends EXACTLY one tblMessageLog row and builds a wa.me
'       URL whose digits are the corrected E.164 number
'     - the URL text is RFC 3986 encoded (%20/%0A) so the prefilled message
'       survives
'     - changing the DefaultCountryCode setting between two sends genuinely
'       SWITCHES the corrected number (the setting is read LIVE)
'   MSG-003 message-log persistence: the logged row stores the recipient
'     normalised to bare E.164.
' ===========================================================================
Partial Public NotInheritable Class MessagingTest
    Inherits TestSuiteBase

    Public Overrides ReadOnly Property Name As String
        Get
            Return "Messaging"
        End Get
    End Property

    ''' <summary>
    ''' The checks share one database and run in order, so the MSG-003 lookup reads the row the
    ''' earlier Compose wrote, and the country-code check relies on the profile save just before it.
    ''' </summary>
    Protected Overrides Sub RunChecks(provider As IDbProvider)
        ' Migrations run first because every later ExecuteScalar and repository call expects the
        ' message-log and profile tables to exist.
        Call New MigrationRunner(provider, Nothing).Run()
        ' --- the shared core (Syrara.Messaging) ------------------------------
        Check(PhoneHelper.NormalizeToE164("0803 123 4567", "234") = "2348031234567",
              "Syrara.Messaging normalises a Nigerian local number (CC 234)")
        ' Both spellings must reduce to the same 13-digit string: the local form loses its spaces
        ' and leading 0 and gains 234, while the explicit form only loses the '+'.
        Check(PhoneHelper.NormalizeToE164("+2348031234567", "234") = "2348031234567",
              "Syrara.Messaging keeps an explicit +234 E.164")

        ' --- template fill tokens + ₦ ---
        Dim values As New Dictionary(Of String, String) From {
            {"CustomerName", "Ada"},
            {"BalanceDue", Money.Naira(5000D)}}
        ' Each {Token} is swapped for its dictionary value verbatim, and BalanceDue arrives
        ' already formatted by Money.Naira, so 5000 becomes the currency symbol followed by
        ' '5,000.00' with digit grouping and two decimals.
        Check(WhatsAppComposer.Fill("Hello {CustomerName}, your balance is {BalanceDue}.",
                                    values) =
              "Hello Ada, your balance is " & ChrW(&H20A6) & "5,000.00.",
              "template fill: {Token} placeholders replaced, ₦ formatted")

        ' --- MSG-003 compose -> exactly ONE log row -------------------------
        Dim notif As String = "Balance " & Money.Naira(20000D) & " & VAT" & ControlChars.Lf & "Thank you {CustomerName}"
        ' Counting before and after proves Compose writes exactly one row, not zero or two,
        ' without assuming the table starts empty.
        Dim before As Integer = Convert.ToInt32(provider.ExecuteScalar("SELECT COUNT(*) FROM tblMessageLog"))
        ' The notification text holds the currency symbol, a literal '&' and a line feed, so the
        ' encoding checks below have all three characters to look for.
        Dim composed As WhatsAppComposer.Composed =
            New WhatsAppComposer(provider).Compose("BalanceDue", notif, "0803 123 4567", values,
                                                   Nothing, Nothing, Nothing, "Cashier")
        Dim after As Integer = Convert.ToInt32(provider.ExecuteScalar("SELECT COUNT(*) FROM tblMessageLog"))
        Check(after = before + 1, "Compose appends exactly one tblMessageLog row")

        ' default CC "234" (seeded min-config) -> "0803..." keeps meaning Nigeria
        Check(composed.E164 = "2348031234567",
              "Compose normalises the number to bare E.164 (seeded '234' default)")
        ' The prefix check pins the host and requires the digits to sit directly in the path with
        ' no '+', followed straight away by the text parameter.
        Check(composed.Url.StartsWith("https://wa.me/2348031234567?text="),
              "Compose builds the wa.me URL with the E.164 number")
        ' Takes everything after the first '?text=' marker, which is the encoded message; the
        ' search is ordinal, so culture rules cannot move the match.
        Dim enc As String = composed.Url.Substring(
            composed.Url.IndexOf("?text=", StringComparison.Ordinal) + "?text=".Length)
        ' Each expected escape is the percent-encoded UTF-8 form of a character placed in notif:
        ' the symbol from Money.Naira, the literal '&' and ControlChars.Lf.
        Check(enc.Contains("%E2%82%A6") AndAlso enc.Contains("%26") AndAlso enc.Contains("%0A"),
              "the wa.me text is RFC 3986 encoded (₦ %E2%82%A6, '&' %26, newline %0A)")
        ' A raw '&' would end the text parameter early and a raw line feed would break the URL, so
        ' neither may appear.
        Check(Not enc.Contains("&") AndAlso Not enc.Contains(vbLf),
              "no raw '&' or newline leaks into the URL")

        ' --- MSG-003: the normalised E.164 recipient on the row ------------
        Dim logged As String = Convert.ToString(provider.ExecuteScalar(
            "SELECT Recipient FROM tblMessageLog WHERE MessageLogId = (SELECT MAX(MessageLogId) FROM tblMessageLog)"))
        ' The row is chosen by the highest MessageLogId, the one Compose just appended. It must
        ' hold the corrected E.164 form, not the raw '0803 123 4567' passed in.
        Check(logged = "2348031234567", "the logged row stores the normalised E.164 number")

        ' --- default-CC change mid-run SWITCHES the corrected number -------
        Call New WorkshopProfileRepository(provider).Save(New WorkshopProfile With {
            .WorkshopName = "Test Motors",
            .DefaultCountryCode = "1"})            ' e.g., US
        ' Same template key and values as the first send; only the saved DefaultCountryCode
        ' differs, so a different E.164 result can only come from that setting.
        Dim composedUS As WhatsAppComposer.Composed =
            New WhatsAppComposer(provider).Compose("BalanceDue", "Hi {CustomerName}",
                                                   "(480) 555-0123", values,
                                                   Nothing, Nothing, Nothing, "Cashier")
        ' Spaces, parentheses and the dash are stripped, leaving 4805550123, and the country code
        ' 1 is put in front.
        Check(composedUS.E164 = "14805550123",
              "DefaultCountryCode setting threads through: CC '1' -> US E.164 14805550123")

        ' --- COM-001: Email is a NON-BLOCKING convenience -------------------
        ' The whole leg runs against the FAKE-SEND SINK: EmailService.SendFunc
        ' is swapped once, there, so NOTHING leaves the machine - the SMTP
        ' round-trip cannot be tested headless, exactly as the WhatsApp leg
        ' cannot open a browser.
        ' MUST-show-FAILED list: unconfigured -> clean failure; send +
        ' attachment + logging; {Token} engine reuse; channel-qualified
        ' lookup; a failed send -> logged ErrorDetail, never a throw; the
        ' Settings form round-trip with DPAPI encryption.
        Com001_Email(provider)

    End Sub

    ' --- COM-001 ---------------------------------------------------------------
    '   1. Unconfigured send -> an EMPTY AppConfig is passed -> the result
    '      FAILS cleanly (it does not throw), the detail tells the user what
    '      is wrong.
    '   2. Configured send -> with the sink substituted, send a templated-with-
    '      PDF message: it "succeeds", the attachment PATH is on the message,
    '      the rendered body came from the SHARED {Token} engine with the EMAIL
    '      template, and the successful send is LOGGED in tblMessageLog
    '      (Channel=Email, SendStatus=Sent).
    '   3. Send that fails at the SINK -> returns the detail, the failure is
    '      LOGGED with its ErrorDetail (the only surviving trace of a
    '      non-blocking failure), no throw.
    '   + the Settings form: open, fill, Send Test (through the sink),
    '     save, password stored DPAPI-ENCRYPTED (never plaintext).
    Private Sub Com001_Email(provider As IDbProvider)
        ' Every message the fake sink accepts is collected here, so the checks can inspect body
        ' and attachment without any network traffic.
        Dim delivered As New List(Of OutboundMessage)()
        ' The lambda reads this on each call, so flipping it between sends switches the sink from
        ' success to a returned SMTP error without installing a new sink.
        Dim failMode As Boolean = False
        ' SendFunc is shared state; the current value is kept so the Finally block can put it
        ' back, otherwise the fake sink would stay in place for every later caller.
        Dim savedSink As Func(Of AppConfig, OutboundMessage, String) = EmailService.SendFunc
        ' Snapshot of the settings on disk, taken before the form's TestSave overwrites them, so
        ' the Finally block can write them back.
        Dim realCfg As AppConfig = ConfigService.Load()   ' the real settings.ini
        ' SUBSTITUTE THE SINK: nothing leaves the machine
        EmailService.SendFunc = Function(cfg As AppConfig, msg As OutboundMessage) As String
                                    ' The sink returns Nothing for a delivered message and a
                                    ' string for the error detail; the dispatcher's Ok and
                                    ' ErrorDetail checks below rest on that.
                                    If failMode Then
                                        Return "SMTP 550: mailbox unavailable"
                                    End If
                                    ' Only accepted messages are recorded, so delivered.Count
                                    ' counts successful sends only.
                                    delivered.Add(msg)
                                    Return Nothing
                                End Function
        ' Everything after the sink swap sits inside Try, so a check that throws still restores
        ' SendFunc and the settings.
        Try
            ' --- (1) unconfigured: an empty AppConfig fails cleanly ------------
            Dim svcBare As New EmailService(New AppConfig())
            ' The bare AppConfig has no host, so Send must return a failed SendResult; the check
            ' looks for 'not set up' in the detail without regard to case.
            Dim bareRes As SendResult =
                svcBare.Send(New OutboundMessage With {.Recipient = "a@b.com", .Body = "x"})
            Check(Not bareRes.Ok AndAlso
                  bareRes.ErrorDetail.IndexOf("not set up", StringComparison.OrdinalIgnoreCase) >= 0,
                  "COM-001: an unconfigured send fails cleanly (no throw) and tells the user to set SMTP up")

            ' --- (2) configured: send through the substituted sink -------------
            Dim cfg As New AppConfig() With {
                .SmtpHost = "smtp.example.com", .SmtpPort = 587, .SmtpUseSsl = True,
                .SmtpFromAddress = "shop@example.com", .SmtpUsername = "shop",
                .SmtpEncryptedPassword = ""}

            ' A real customer row gives SendTemplated a valid customer id for this leg.
            Dim custRepo As New CustomerRepository(provider)
            Dim custId As Long = custRepo.Insert(New Customer With {
                .FullName = "Email Cust", .PhoneNumber = "08031234567",
                .EmailAddress = "customer@example.com", .CustomerType = "Individual"})
            ' a stand-in PDF - this headless leg does not depend on QuestPDF
            ' rendering: the pipe this test owns is account -> message ->
            ' attachment -> log.
            Dim oneTmp As String = IO.Path.Combine(IO.Path.GetTempPath(),
                                                   "com001_" & Guid.NewGuid().ToString("N") & ".pdf")
            ' The file only needs to exist at a unique temp path, and its bytes are never parsed
            ' here. The GUID in the name keeps it from colliding with any other file.
            IO.File.WriteAllText(oneTmp, "%PDF-1.4 fake invoice")

            ' These values shadow the dictionary in RunChecks. The body checks below look for
            ' CustomerName and the formatted BalanceDue.
            Dim values As New Dictionary(Of String, String) From {
                {"CustomerName", "Email Cust"}, {"JobCardNumber", "WLP-JC-000009"},
                {"BalanceDue", Money.Naira(5000D)}, {"WorkshopName", "Test Motors"}}

            ' The dispatcher takes cfg directly, so the configured send does not depend on what is
            ' saved in the settings file.
            Dim dispatcher As New EmailDispatchService(provider, cfg)
            Dim res As SendResult = dispatcher.SendTemplated(
                "BalanceDue", "customer@example.com", "Your balance",
                values, oneTmp, custId, Nothing, Nothing, "Cashier")

            Check(res.Ok, "COM-001: a templated send-with-PDF succeeds through the dispatch service")
            ' AndAlso short-circuits, so delivered(0) is read only when exactly one message
            ' arrived. The attachment is compared by path, not by content.
            Check(delivered.Count = 1 AndAlso delivered(0).AttachmentPath = oneTmp,
                  "COM-001: the PDF is attached to the outbound message")
            ' the {Token} engine, with the EMAIL variant this service chose;
            ' the rest is the shared ₦/{Token} engine, proven by the WhatsApp
            ' tests above.
            Check(delivered(0).Body.Contains("Email Cust") AndAlso
                  delivered(0).Body.Contains(Money.Naira(5000D)),
                  "COM-001: the Email template rendered with the SAME {Token} engine as WhatsApp")
            ' This only rules out the WhatsApp variant's 'Hello' opening; it does not assert the
            ' exact email wording.
            Check(Not delivered(0).Body.StartsWith("Hello", StringComparison.Ordinal),
                  "COM-001: it used the EMAIL variant (Dear...), not the WhatsApp one (Hello...) -- channel-qualified lookup")
            ' @a, @b and @c bind in order to the trailing arguments. Exactly one match shows the
            ' send was logged once, with the email address as recipient.
            Check(Convert.ToInt32(provider.ExecuteScalar(
                "SELECT COUNT(*) FROM tblMessageLog WHERE Channel = @a AND SendStatus = @b AND Recipient = @c",
                "Email", "Sent", "customer@example.com")) = 1,
                "COM-001: the successful email is logged (Channel=Email, SendStatus=Sent)")

            ' --- (3) a failed send at the SINK: detail returned, logged -------
            failMode = True
            ' This call is identical to the successful one; only failMode differs, so any change
            ' in outcome comes from the sink.
            Dim bad As SendResult = dispatcher.SendTemplated(
                "BalanceDue", "customer@example.com", "Your balance",
                values, oneTmp, custId, Nothing, Nothing, "Cashier")
            ' The sink's '550' text must reach the caller's ErrorDetail, proving the failure is
            ' reported and not swallowed or thrown.
            Check(Not bad.Ok AndAlso bad.ErrorDetail.Contains("550"),
                  "COM-001: a failed send returns the SMTP detail (does not throw)")
            ' Failed rows are ordered newest first, so the detail read is the failure just
            ' produced, not an older one.
            Check(Convert.ToString(provider.ExecuteScalar(
                "SELECT ErrorDetail FROM tblMessageLog WHERE SendStatus = @a ORDER BY MessageLogId DESC",
                "Failed")).Contains("550"),
                "COM-001: the failure is LOGGED with its reason -- the only place a non-blocking failure survives")

            ' --- (3b) the key has no Email variant -> fails, LOGGED -----------
            ' (a channel with no variant must never send an empty message)
            failMode = False
            ' failMode is reset, so a failure here cannot come from the sink. No attachment path
            ' is passed because none is needed for a missing template.
            Dim noVar As SendResult = dispatcher.SendTemplated(
                "NoSuchKey", "customer@example.com", "x",
                values, Nothing, custId, Nothing, Nothing, "Cashier")
            Check(Not noVar.Ok AndAlso
                  noVar.ErrorDetail.IndexOf("No Email template", StringComparison.OrdinalIgnoreCase) >= 0,
                  "COM-001: a key with no Email variant fails (logged), rather than sending an empty message")

            ' --- the Settings form: open, fill, Send Test, save, encrypted ----
            Dim guard As AccessGuard = FullGuardFor(provider)
            ' The guard is built with only the allow_sqlite deployment flag and the permissions
            ' stored in this database, and the form opens under the 'Owner' label.
            Dim settingsForm As New frmEmailSettings(provider, guard, Nothing, "Owner")
            ' The form is shown invisibly so its controls exist before the test hooks fill them
            ' and press its buttons.
            ShowHiddenLocal(settingsForm)
            ' This inner Try disposes the form even when a check throws, before the outer Finally
            ' restores the sink and the settings.
            Try
                ' fill the (previously blank) config and Send Test through the
                ' SINK, on the UNSAVED fields -- the in-session password
                settingsForm.TestFill("smtp.example.com", 587, True, "shop@example.com", "shop", "s3cr3t")
                ' The test send goes through EmailService.SendFunc, which is still the fake sink
                ' with failMode off, so success here reflects the sink returning Nothing.
                Dim report As String = settingsForm.TestSendTo("tester@example.com")
                Check(report.IndexOf("Test sent", StringComparison.OrdinalIgnoreCase) >= 0,
                      "COM-001: Send Test reports success against the sink on the UNSAVED fields -- got '" & report & "'")

                ' save through the form and verify the DPAPI round-trip
                settingsForm.TestSave()
                ' Reloading from disk proves the save reached the settings file, not just the
                ' form's in-memory config.
                Dim reread As AppConfig = ConfigService.Load()
                Check(reread.SmtpHost = "smtp.example.com",
                      "COM-001: SMTP host saves through the settings form")
                ' An empty value would mean the password was dropped, and an equal value would
                ' mean it was stored as typed, so both are excluded.
                Check(Not String.IsNullOrEmpty(reread.SmtpEncryptedPassword) AndAlso
                      reread.SmtpEncryptedPassword <> "s3cr3t",
                      "COM-001: the SMTP password is stored DPAPI-ENCRYPTED, never plaintext")
                ' The round trip through UnprotectPassword proves the stored value is the
                ' encrypted form of the typed password, not some unrelated non-empty string.
                Check(ConfigService.UnprotectPassword(reread.SmtpEncryptedPassword) = "s3cr3t",
                      "COM-001: ... and decrypts back to the typed value")
            Finally
                settingsForm.Dispose()
            End Try

            ' Delete errors are swallowed so cleanup cannot fail the suite. This line is reached
            ' only if nothing above threw.
            Try : IO.File.Delete(oneTmp) : Catch : End Try
        Finally
            EmailService.SendFunc = savedSink     ' restore the real send route
            ConfigService.Save(realCfg)           ' the form saved into settings.ini
        End Try
    End Sub

    ''' <summary>
    ''' Shows a form that cannot be seen: zero opacity, no taskbar button, then DoEvents pumps
    ''' pending window messages so the form finishes showing before the caller goes on.
    ''' </summary>
    Private Shared Sub ShowHiddenLocal(f As Form)
        f.Opacity = 0
        f.ShowInTaskbar = False
        f.Show()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Builds an AccessGuard for the 'Owner' role from a fresh license context and the permission
    ''' set loaded from this provider.
    ''' </summary>
    Private Shared Function FullGuardFor(provider As IDbProvider) As AccessGuard
        Dim context As New Syrara.Licensing.LicenseContext()
        context.Deployment("allow_sqlite") = True
        Return New AccessGuard(New Syrara.Licensing.FeatureGate(context), PermissionChecker.Load(provider), "Owner")
    End Function
End Class

' ===========================================================================
' MODULE: NumberSequenceConcurrency
' ---------------------------------------------------------------------------
' INV-002 + the atomic-sequence promise under REAL concurrency.
'
' This spawns two CONCURRENT allocators - each its own real thread, both
' sharing one NumberSequenceService over the provider - that allocate WLP-INV
' and WLP-RCP numbers, each with a retry. It then checks the numbers from
' every thread's results:
'   - NO duplicate of either number
'   - NO unexplained gaps (the used numbers are exactly 1..N by suffix, each
'     used once - a contiguous run)
' A lost update would hand two threads the same number AND leave a gap -
' caught here.
' ===========================================================================
Partial Public NotInheritable Class NumberSequenceConcurrencyTest
    Inherits TestSuiteBase

    Public Overrides ReadOnly Property Name As String
        Get
            Return "NumberSequenceConcurrency"
        End Get
    End Property

    Private Const PerThread As Integer = 25   ' 2 threads * 25 = 50 unique numbers

    ''' <summary>
    ''' Both threads share one NumberSequenceService and one provider. If NextCode's
    ''' read-increment-write were not atomic, the result would show up below as a duplicate together
    ''' with a gap.
    ''' </summary>
    Protected Overrides Sub RunChecks(provider As IDbProvider)
        Call New MigrationRunner(provider, Nothing).Run()

        Dim seq As New NumberSequenceService(provider)
        Dim invNumbers As New List(Of String)()
        Dim rcpNumbers As New List(Of String)()
        ' One lock object guards all three lists. List(Of T) is not thread-safe, so unguarded Adds
        ' could lose entries and fake a count failure.
        Dim guard As New Object()
        ' Worker exceptions are collected rather than left to escape, because an unhandled
        ' exception on a worker thread would end the process instead of failing a check.
        Dim errors As New List(Of String)()

        Dim worker As ThreadStart =
            Sub()
                Try
                    ' Both numbers are allocated outside the lock, so the lock serialises only the
                    ' list writes, never the allocations under test.
                    For i As Integer = 1 To PerThread
                        ' Invoice and receipt -- the two hottest shared
                        ' numbers -- allocated concurrently, with a retry.
                        Dim inv As String = AllocateWithRetry(seq, "Invoice")
                        Dim rcp As String = AllocateWithRetry(seq, "Receipt")
                        ' Both numbers are added under one lock, so the two lists always grow in
                        ' step.
                        SyncLock guard
                            invNumbers.Add(inv)
                            rcpNumbers.Add(rcp)
                        End SyncLock
                    Next
                Catch ex As Exception
                    ' Only the message is kept, and that thread stops at its first failure, which
                    ' also shows up below as a short count.
                    SyncLock guard : errors.Add(ex.Message) : End SyncLock
                End Try
            End Sub

        Dim t1 As New Thread(worker)
        Dim t2 As New Thread(worker)
        ' Both threads start before either is joined, so their allocations overlap. Join waits for
        ' both before any list is read.
        t1.Start() : t2.Start()
        t1.Join() : t2.Join()

        ' The If operator evaluates errors(0) only when the list is non-empty, and only the first
        ' error is shown.
        Check(errors.Count = 0,
              "both threads allocated without error" & If(errors.Count = 0, "", " (" & errors(0) & ")"))

        ' Counts are checked first, so a lost Add or an aborted thread shows up before the
        ' duplicate and gap checks.
        Check(invNumbers.Count = PerThread * 2,
              "all " & (PerThread * 2) & " invoice numbers were allocated")
        Check(DistinctCount(invNumbers) = invNumbers.Count,
              "ZERO duplicate WLP-INV numbers under two concurrent allocators")
        ' Distinctness alone allows codes such as 1..49 plus 51; this check also requires exactly
        ' 1..50.
        Check(IsContiguous(invNumbers, PerThread * 2),
              "ZERO unexplained gaps in WLP-INV numbers (the used numbers are exactly 1.." &
              (PerThread * 2) & ")")

        Check(rcpNumbers.Count = PerThread * 2,
              "all " & (PerThread * 2) & " receipt numbers were allocated")
        Check(DistinctCount(rcpNumbers) = rcpNumbers.Count,
              "ZERO duplicate WLP-RCP numbers under two concurrent allocators")
        Check(IsContiguous(rcpNumbers, PerThread * 2),
              "ZERO unexplained gaps in WLP-RCP numbers (the used numbers are exactly 1.." &
              (PerThread * 2) & ")")
    End Sub

    ' Are the codes exactly the contiguous run 1..[count] by their numeric
    ' suffix - suffix-anchored so the prefix does not influence it, each
    ' number used exactly once? This is the no-unexplained-gap assertion.
    Private Shared Function IsContiguous(codes As List(Of String), count As Integer) As Boolean
        ' Repeats collapse in the set, so a set smaller than count means a duplicate or a missing
        ' code.
        Dim seen As New HashSet(Of Integer)()
        For Each code In codes
            seen.Add(NumericSuffix(code))
        Next
        ' For example, 50 codes with one repeat give 49 entries and fail here, while 50 distinct
        ' codes including 51 pass here but fail the loop at the missing value.
        If seen.Count <> count Then Return False
        For n As Integer = 1 To count
            If Not seen.Contains(n) Then Return False
        Next
        Return True
    End Function

    ' The numeric suffix of a sequence code, suffix-anchored - WLP-INV-000001
    ' -> 1 - so the PREFIX never influences a comparison. This matters
    ' once a counter has passed the 6-digit pad and the text sort stops being
    ' numeric order: "WLP-INV-1000000" sorts BEFORE "WLP-INV-999999"
    ' lexically. Parsing the suffix keeps "how many distinct numbers / are
    ' they contiguous 1..N" correct at any magnitude.
    Private Shared Function NumericSuffix(code As String) As Integer
        ' Walks back over trailing digits: for 'WLP-INV-000012', j stops at the last '-', so the
        ' substring is '000012', which parses to 12.
        Dim j As Integer = code.Length - 1
        While j >= 0 AndAlso Char.IsDigit(code(j)) : j -= 1 : End While
        ' With no trailing digits, or a run too large for Integer, TryParse fails and n stays 0,
        ' which lies outside 1..N, so IsContiguous rejects it.
        Dim n As Integer : Integer.TryParse(code.Substring(j + 1), n) : Return n
    End Function

    ' Allocate, retrying up to 50 times; if every attempt fails, the last
    ' error is raised.
    Private Shared Function AllocateWithRetry(seq As NumberSequenceService, sequenceName As String) As String
        ' Each failure overwrites the last, so only the final attempt's exception becomes the
        ' inner exception.
        Dim lastEx As Exception = Nothing
        ' Attempts follow one another with no delay between them.
        For attempt As Integer = 1 To 50
            Try
                Return seq.NextCode(sequenceName)
            Catch ex As Exception
                lastEx = ex
            End Try
        Next
        Throw New InvalidOperationException("Number allocation failed after retries.", lastEx)
    End Function

    Private Shared Function DistinctCount(items As List(Of String)) As Integer
        ' Ordinal comparison counts codes as equal only when every character matches exactly.
        Return New HashSet(Of String)(items, StringComparer.Ordinal).Count
    End Function
End Class

' ===========================================================================
' MODULE: NFR-001 / A5.3 parts-layer proofs - Inventory
' ===========================================================================
Partial Public NotInheritable Class InventoryTest
    Inherits TestSuiteBase

    Public Overrides ReadOnly Property Name As String
        Get
            Return "Inventory"
        End Get
    End Property

    ''' <summary>
    ''' The checks form one running ledger on a single item: each expected quantity and job balance
    ''' builds on the step before, so reordering or dropping a step changes every later number.
    ''' </summary>
    Protected Overrides Sub RunChecks(provider As IDbProvider)
        Call New MigrationRunner(provider, Nothing).Run()
        ' A real 'Owner' user supplies the actor id that every stock movement below is recorded
        ' against.
        Dim actorId As Long = New SecurityService(provider).CreateUser(
            "invactor", "Pass-1234", "Inv Actor", "Owner", False).UserId

        Dim items As New InventoryItemRepository(provider)
        Dim suppliers As New SupplierRepository(provider)
        Dim inventory As New InventoryService(provider)
        Dim iq As New InventoryQueryService(provider)
        Dim jc As New JobCostService(provider)

        ' --- supplier + item CRUD (NFR-001 / A5.3) -------------------------
        Dim supId As Long = suppliers.Insert(New Supplier With {
            .SupplierName = "Ladipo Parts", .Market = "Ladipo"})
        Check(suppliers.GetById(supId).SupplierName = "Ladipo Parts",
              "supplier CRUD: insert + read")

        ' The selling price of 500 feeds the parts-profit check. The reorder level of 5 keeps this
        ' item off the low-stock list once it holds 15.
        Dim padId As Long = items.Insert(New InventoryItem With {
            .ItemName = "Brake pad", .PartCondition = "New", .UnitOfMeasure = "set",
            .SellingPrice = 500D, .ReorderLevel = 5D, .DefaultSupplierId = supId})
        Check(items.GetById(padId).ItemName = "Brake pad", "item CRUD: insert + read")

        ' --- moving average rounds to 4 dp ----------------------------------
        Check(InventoryService.MovingAverage(1D, 100D, 2D, 101D) = 100.6667D,
              "moving average rounds to 4 dp away from zero ((100+202)/3 = 100.6667)")

        ' --- receive: stock in at purchase cost ------------------------------
        inventory.Receive(Receipt(supId, padId, 10D, 100D), actorId, "Storekeeper")
        ' The first receipt goes into empty stock: (0 x 0 + 10 x 100) / 10 = 100.
        Check(items.GetById(padId).AverageCost = 100D AndAlso
              items.GetById(padId).QuantityOnHand = 10D, "receive 10@100 -> avg 100, QoH 10")
        inventory.Receive(Receipt(supId, padId, 10D, 200D), actorId, "Storekeeper")
        ' (10 x 100 + 10 x 200) / 20 = 150; every issue and return below is costed at this 150.
        Check(items.GetById(padId).AverageCost = 150D AndAlso
              items.GetById(padId).QuantityOnHand = 20D, "receive 10@200 -> moving avg 150, QoH 20")

        ' --- a job to cost parts against (a normal in-shop job) ------------
        Dim jobId As Long = SeedJob(provider, actorId, "Inv Job", "INVJ001A")

        ' --- issue posts +PartIssue WIP at AverageCost; decrements QoH -----
        Dim issueId As Long = inventory.IssueToJob(Issue(jobId, padId, 4D, False),
                                                   actorId, "Storekeeper")
        ' The issued quantity leaves stock: 20 - 4 = 16.
        Check(items.GetById(padId).QuantityOnHand = 16D, "issue 4 -> QoH 16 (decremented)")
        Check(jc.GetJobBalance(jobId) = 600D, "issue posts +PartIssue WIP at cost (4 x 150 = 600)")
        Check(jc.IsJobConsistent(jobId),
              "A5.3: ledger balance == source recompute after the issue (parts term)")

        ' --- negative-stock guard refuses go-negative -----------------------
        Check(ThrowsAny(Sub() Call New InventoryService(provider).IssueToJob(Issue(jobId, padId, 100D, False),
                                                                            actorId, "Storekeeper")),
              "issue beyond on-hand is REFUSED (negative-stock guard)")
        ' The refused request for 100 against 16 on hand must not apply in part, so QoH stays at
        ' 16.
        Check(items.GetById(padId).QuantityOnHand = 16D, "the refused issue left QoH untouched")

        ' --- a GOOD return restocks, reverses WIP as -PartReturn -----------
        Dim lineId As Long = FirstIssueLineId(provider, issueId)
        ' Returns 1 of the 4 on the issue's first line as good stock; the WIP reversal below is at
        ' the 150 average cost.
        inventory.ReturnPart(New PartReturn With {
            .StockIssueLineId = lineId, .JobCardId = jobId,
            .Quantity = 1D, .ReturnType = "Good", .RestockToInventory = True},
            actorId, "Storekeeper")
        Check(items.GetById(padId).QuantityOnHand = 17D, "return 1 (good) -> QoH restocked to 17")
        ' 600 - 1 x 150 = 450.
        Check(jc.GetJobBalance(jobId) = 450D, "return posts -PartReturn WIP (600 - 150 = 450)")
        Check(jc.IsJobConsistent(jobId), "A5.3: consistent after the return")

        ' --- cannot return more than was issued -----------------------------
        Check(ThrowsAny(Sub() Call New InventoryService(provider).ReturnPart(New PartReturn With {
            .StockIssueLineId = lineId, .JobCardId = jobId, .Quantity = 100D,
            .ReturnType = "Good"}, actorId, "Storekeeper")),
              "over-return beyond the issued quantity is refused")
        ' A customer-supplied part was never taken from stock, so its return restocks nothing.
        Dim cspLineId As Long = FirstIssueLineId(provider, inventory.IssueToJob(Issue(jobId, padId, 1D, True), actorId, "Storekeeper"))
        inventory.ReturnPart(New PartReturn With {.StockIssueLineId = cspLineId, .JobCardId = jobId,
            .Quantity = 1D, .ReturnType = "Good", .RestockToInventory = True}, actorId, "Storekeeper")
        Check(items.GetById(padId).QuantityOnHand = 17D, "a customer-supplied return leaves QoH at 17")

        ' --- parts-line profit (NFR-001) ------------------------------------
        Check(iq.PartsProfitByJob(jobId) = 1050D,
              "parts profit = (500-150) x (4 issued - 1 returned) = 1050")

        ' --- an adjustment moves stock and logs, cannot go negative --------
        inventory.Adjust(New StockAdjustment With {
            .InventoryItemId = padId, .AdjustmentType = "Decrease",
            .QuantityChange = -2D, .Reason = "stock count"}, actorId, "Storekeeper")
        ' 17 on hand after the return, minus 2, gives 15.
        Check(items.GetById(padId).QuantityOnHand = 15D, "adjustment -2 -> QoH 15")
        ' -9999 against 15 on hand must throw, and must leave QoH at 15, which the
        ' customer-supplied check below also relies on.
        Check(ThrowsAny(Sub() Call New InventoryService(provider).Adjust(New StockAdjustment With {
            .InventoryItemId = padId, .AdjustmentType = "Decrease",
            .QuantityChange = -9999D, .Reason = "x"}, actorId, "Storekeeper")),
              "an adjustment cannot drive stock negative")

        ' --- customer-supplied: no stock taken, no WIP posted --------------
        Dim beforeBalance As Decimal = jc.GetJobBalance(jobId)
        ' Had this touched stock, QoH would drop to 14; the next check expects it to stay at 15.
        inventory.IssueToJob(Issue(jobId, padId, 1D, True), actorId, "Storekeeper")
        Check(items.GetById(padId).QuantityOnHand = 15D,
              "customer-supplied issue takes NO stock (QoH unchanged)")
        Check(jc.GetJobBalance(jobId) = beforeBalance,
              "customer-supplied issue posts NO WIP")

        ' --- low stock + valuation ------------------------------------------
        Dim rareId As Long = items.Insert(New InventoryItem With {
            .ItemName = "Rare seal", .PartCondition = "New", .UnitOfMeasure = "each",
            .QuantityOnHand = 2D, .ReorderLevel = 5D, .AverageCost = 50D, .SellingPrice = 80D})
        ' The new item holds 2 against a reorder level of 5, while the pad holds 15 against 5.
        Dim low As List(Of InventoryItem) = iq.LowStock()
        Check(low.Exists(Function(i) i.InventoryItemId = rareId) AndAlso
              Not low.Exists(Function(i) i.InventoryItemId = padId),
              "low stock lists the below-reorder item (B) but not the healthy one (A)")
        ' valuation: 15 x 150 (pad) + 2 x 50 (rare) = 2350
        Check(iq.ValuationAtCost() = 2350D, "valuation at cost = SUM(QoH x AverageCost) = 2350")
    End Sub

    ''' <summary>
    ''' Wraps one line into a StockReceipt from the given supplier.
    ''' </summary>
    Private Shared Function Receipt(supplierId As Long, itemId As Long, qty As Decimal, unitCost As Decimal) As StockReceipt
        Return New StockReceipt With {
            .SupplierId = supplierId,
            .Lines = New List(Of StockReceiptLine) From {
                New StockReceiptLine With {.InventoryItemId = itemId, .Quantity = qty, .UnitCost = unitCost}}}
    End Function

    ''' <summary>
    ''' Wraps one line into a StockIssue for the job; customerSupplied sets the flag that turns the
    ''' issue into one that takes no stock.
    ''' </summary>
    Private Shared Function Issue(jobId As Long, itemId As Long, qty As Decimal, customerSupplied As Boolean) As StockIssue
        Return New StockIssue With {
            .JobCardId = jobId,
            .Lines = New List(Of StockIssueLine) From {
                New StockIssueLine With {.InventoryItemId = itemId, .Quantity = qty,
                    .IsCustomerSupplied = customerSupplied}}}
    End Function

    ''' <summary>
    ''' MIN picks the issue's first line; for the single-line issues built by Issue, that is its
    ''' only line.
    ''' </summary>
    Private Shared Function FirstIssueLineId(provider As IDbProvider, issueId As Long) As Long
        Return Convert.ToInt64(provider.ExecuteScalar(
            "SELECT MIN(StockIssueLineId) FROM tblStockIssueLines WHERE StockIssueId = @a", issueId))
    End Function

    ''' <summary>
    ''' Creates the customer, vehicle and job card chain a stock issue needs, and returns the job
    ''' card id.
    ''' </summary>
    Private Shared Function SeedJob(provider As IDbProvider, actorId As Long, ownerName As String, plate As String) As Long
        Dim custId As Long = New CustomerRepository(provider).Insert(
            New Customer With {.FullName = ownerName, .PhoneNumber = "08040000000", .CustomerType = "Individual"})
        Dim vehId As Long = New VehicleRepository(provider).Insert(
            New Vehicle With {.CustomerId = custId, .PlateNumber = plate})
        Return New JobCardService(provider).CreateJob(
            New JobCard With {.CustomerId = custId, .VehicleId = vehId, .CustomerComplaint = "Inventory", .Priority = "Normal"},
            actorId, "Front Desk")
    End Function

    ''' <summary>
    ''' Returns True when the action throws any exception, so the refusal checks do not depend on
    ''' the exception type.
    ''' </summary>
    Private Shared Function ThrowsAny(action As Action) As Boolean
        Try
            action.Invoke()
            Return False
        Catch ex As Exception
            Return True
        End Try
    End Function
End Class
