Imports System.IO
Imports PdfSharp.Pdf.Content
Imports PdfSharp.Pdf.Content.Objects
Imports PdfSharp.Pdf.IO

''' <summary>
''' One short check for each job no other suite covers, driven through the forms the program
''' opens for it: printing a job card, the issue slip, the debtors' WhatsApp reminder, the
''' dashboard figures, saving Settings, saving the permission grid, and restoring a backup. A
''' form with no test seam for the step is driven the way a user drives it: the button is
''' found by its caption and pressed, and the restore's file dialog and MessageBoxes are
''' answered the same way. Where another handler stops at a MessageBox or a browser, the suite
''' calls the same service with the same arguments the handler passes.
''' </summary>
Public NotInheritable Class UncoveredJobsTest
    Inherits TestSuiteBase

    Public Overrides ReadOnly Property Name As String
        Get
            Return "UncoveredJobs"
        End Get
    End Property

    Protected Overrides Sub RunChecks(provider As IDbProvider)
        Call New MigrationRunner(provider, Nothing).Run()
        Dim owner = New SecurityService(provider).CreateUser("uncowner", "Pass-1234", "Unc Owner", "Owner", False)
        Dim actorId As Long? = owner.UserId
        Dim guard = GuardFor(provider, "Owner")

        ' One customer with a vehicle, an open job and a part in stock serve every check below.
        Dim custId = New CustomerRepository(provider).Insert(New Customer With {
            .FullName = "Unc Debtor", .PhoneNumber = "08031234567", .CustomerType = "Individual"})
        Dim vehId = New VehicleRepository(provider).Insert(New Vehicle With {.CustomerId = custId, .PlateNumber = "UNC001AA"})
        Dim jobId = New JobCardService(provider).CreateJob(New JobCard With {
            .CustomerId = custId, .VehicleId = vehId, .CustomerComplaint = "Noisy brakes", .Priority = "Normal"},
            actorId, owner.FullName)
        Dim jobNo = New JobCardRepository(provider).GetById(jobId).JobCardNumber
        Dim itemId = New InventoryItemRepository(provider).Insert(New InventoryItem With {
            .ItemName = "Brake pad set", .ItemCode = "UNC-BP-1", .SellingPrice = 3000D,
            .QuantityOnHand = 10D, .ReorderLevel = 9D, .IsActive = True})

        ' Job 17 -- "Print job card" writes the PDF into today's reports folder.
        Using jc As New frmJobCardEdit(provider, owner, jobId, 0L, 0L, guard)
            ShowHidden(jc)
            Dim folder = AppPaths.ReportsFolderForToday()
            Dim before = Directory.GetFiles(folder, jobNo & "-*.pdf")
            Press(jc, "Print job card")
            Dim made = Directory.GetFiles(folder, jobNo & "-*.pdf").Except(before).ToList()
            Try
                Check(made.Count = 1 AndAlso PdfText(made(0)).Contains(jobNo),
                      "JOB-17: 'Print job card' writes a PDF that carries the job card number " & jobNo)
            Finally
                For Each p In made
                    Try : File.Delete(p) : Catch : End Try
                Next
            End Try
        End Using

        ' Job 18 -- parts issued through frmStockIssue; its Yes-to-slip path (behind a MessageBox)
        ' hands the new issue to InventoryPrintService.GenerateIssueSlip.
        Using si As New frmStockIssue(provider, guard, jobId, actorId, owner.FullName)
            ShowHidden(si)
            si.TestPickItem(itemId)
            si.TestAddLine(2D, False)
            si.TestIssue()
            Dim slip = Path.Combine(Path.GetTempPath(), "WLP-issue-" & Guid.NewGuid().ToString("N") & ".pdf")
            Try
                Call New InventoryPrintService(provider).GenerateIssueSlip(si.TestIssuedId, slip)
                Dim text = PdfText(slip)
                Check(si.TestIssuedId > 0 AndAlso text.Contains(jobNo) AndAlso text.Contains("Brake pad set"),
                      "JOB-18: the issue slip PDF names the job " & jobNo & " and the issued part")
            Finally
                Try : File.Delete(slip) : Catch : End Try
            End Try
        End Using

        ' A job-less sale of 10,000 with 4,000 paid today leaves the customer owing 6,000.
        Dim invId = New InvoiceService(provider).CreateFromJob(New Invoice With {.CustomerId = custId},
            New List(Of InvoiceLine) From {New InvoiceLine With {.LineType = "Labour", .Description = "Brake job",
                                                                  .Quantity = 1D, .UnitPrice = 10000D}},
            actorId, owner.FullName)
        Call New PaymentService(provider).TakePayment(New Payment With {.InvoiceId = invId, .Amount = 4000D,
                                                                        .PaymentMethod = "Cash"}, actorId, owner.FullName)

        ' Job 27 -- the debtor shows in frmDebtors. "WhatsApp reminder" ends at a MessageBox when
        ' no browser opens, so the WhatsAppComposer call OnRemind makes for that row is made here,
        ' and its text is put on the clipboard as OnRemind puts it there before launching.
        Using deb As New frmDebtors(provider, guard, actorId, owner.FullName)
            ShowHidden(deb)
            Dim row = New BillingQueryService(provider).Debtors().Find(Function(d) d.CustomerId = custId)
            Dim composed = New WhatsAppComposer(provider).Compose("BalanceDue",
                New MessageTemplateRepository(provider).Body("BalanceDue", "WhatsApp"),
                If(String.IsNullOrEmpty(row.WhatsAppNumber), row.PhoneNumber, row.WhatsAppNumber),
                New Dictionary(Of String, String) From {{"CustomerName", row.CustomerName},
                    {"BalanceDue", Money.Naira(row.Outstanding)}, {"JobCardNumber", ""}, {"WorkshopName", "Unc Motors"}},
                row.CustomerId, Nothing, actorId, owner.FullName)
            Dim logged = Convert.ToInt32(provider.ExecuteScalar(
                "SELECT COUNT(*) FROM tblMessageLog WHERE TemplateKey = 'BalanceDue' AND Channel = 'WhatsApp' " &
                "AND CustomerId = @a AND Recipient = @b AND RenderedBody LIKE @c",
                custId, composed.E164, "%" & Money.Naira(6000D) & "%"))
            Dim copied = Syrara.Messaging.MessageLauncher.CopyToClipboard(composed.Body) = Syrara.Messaging.LaunchResult.Copied
            Check(deb.TestShownNames.Contains("Unc Debtor") AndAlso copied AndAlso Clipboard.GetText() = composed.Body AndAlso
                  composed.Url.StartsWith("https://wa.me/2348031234567?text=", StringComparison.Ordinal) AndAlso logged = 1,
                  "JOB-27: the debtor's WhatsApp reminder builds the wa.me link, copies the text and logs one BalanceDue row for " & Money.Naira(6000D))
        End Using

        ' Job 35 -- the dashboard tiles read the figures just entered.
        Using dash As New frmDashboard(provider, guard)
            ShowHidden(dash)
            Check(Tile(dash, "Open jobs") = "1" AndAlso Tile(dash, "Today's sales") = Money.Naira(4000D) AndAlso
                  Tile(dash, "Debtors") = Money.Naira(6000D) AndAlso Tile(dash, "Low stock items") = "1",
                  "JOB-35: the dashboard shows 1 open job, " & Money.Naira(4000D) & " sold today, " &
                  Money.Naira(6000D) & " owed and 1 low-stock item")
        End Using

        ' Job 38 -- Settings Save writes the workshop name to the profile and the receipt width to
        ' the config file. The live config file is put back afterwards.
        Dim hadConfig = File.Exists(AppPaths.ConfigFile)
        Dim priorCfg = ConfigService.Load()
        Dim priorStartup = Startup.Config
        Try
            Using st As New frmSettings(provider, guard)
                ShowHidden(st)
                Dim width = FieldAfter(Of ComboBox)(st, "Receipt width (mm)")
                Dim wanted = If(Convert.ToString(width.SelectedItem) = "58", "80", "58")
                width.SelectedItem = wanted
                FieldAfter(Of TextBox)(st, "Workshop name").Text = "Unc Motors"
                Press(st, "Save")
                Check(ConfigService.Load().ReceiptWidthMm = CInt(wanted) AndAlso
                      New WorkshopProfileRepository(provider).GetProfile().WorkshopName = "Unc Motors",
                      "JOB-38: Settings Save persists the receipt width (" & wanted & " mm) and the workshop name")
            End Using
        Finally
            ConfigService.Save(priorCfg)
            If Not hadConfig Then File.Delete(AppPaths.ConfigFile)
            Startup.Config = priorStartup
        End Try

        ' Job 42 -- a permission the Technician lacks is ticked in the grid and saved.
        Using pm As New frmPermissions(provider, guard, actorId, owner.FullName)
            ShowHidden(pm)
            Dim grid = Find(Of DataGridView)(pm, Function(g) True)
            Dim col = Array.IndexOf(PermissionSeeder.Roles, "Technician") + 1
            Dim target = grid.Rows.Cast(Of DataGridViewRow)().First(Function(r) Not CBool(r.Cells(col).Value))
            Dim key = Convert.ToString(target.Cells(0).Value)
            target.Cells(col).Value = True
            Press(pm, "Save")
            Check(PermissionChecker.Load(provider).IsAllowed("Technician", key),
                  "JOB-42: saving the permission grid grants Technician '" & key & "' to PermissionChecker")
        End Using

        ' Job 46 -- restore. The backup is taken through the form's own USB path, a customer is
        ' deleted, and "Restore…" is pressed: its file dialog is given the backup, its question is
        ' answered Yes and its closing message OK.
        Dim work = Path.Combine(Path.GetTempPath(), "WLPUncRestore_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(work)
        Try
            Dim livePath = Path.Combine(work, "live.db")
            Dim live As New SQLiteProvider(livePath)
            Call New MigrationRunner(live).Run()
            Dim keepId = New CustomerRepository(live).Insert(New Customer With {
                .FullName = "Restore Me", .PhoneNumber = "08039999999", .CustomerType = "Individual"})
            Dim usb = Path.Combine(work, "usb")
            Directory.CreateDirectory(usb)
            Using br As New frmBackupRestore(live, Nothing, livePath, actorId, owner.FullName)
                ShowHidden(br)
                br.TestSetDrives(New List(Of String) From {usb})
                Dim backupPath = br.TestResolveUsbTarget()
                Dim backupMsg = br.TestUsbMessage()
                live.ExecuteNonQuery("DELETE FROM tblCustomers WHERE CustomerId = @a", keepId)
                Using Answer(backupPath, "Yes", "OK")
                    Press(br, "Restore…")
                End Using
                Const done = "Restored. Pre-restore backup: "
                Dim info = Find(Of Label)(br, Function(l) l.Text.StartsWith(done, StringComparison.Ordinal))
                Dim pre = If(info Is Nothing, "", info.Text.Substring(done.Length))
                Dim back = New CustomerRepository(New SQLiteProvider(livePath)).GetById(keepId)
                Check(backupMsg.StartsWith("Backup complete", StringComparison.Ordinal) AndAlso back IsNot Nothing AndAlso
                      back.FullName = "Restore Me" AndAlso pre.StartsWith(livePath & ".pre-restore-", StringComparison.Ordinal) AndAlso File.Exists(pre),
                      "JOB-46: 'Restore…' puts the form's backup back, bringing back a customer deleted after it was taken, and keeps a pre-restore backup")
            End Using
        Finally
            SQLiteProvider.ClearConnectionPools()
            Try : Directory.Delete(work, True) : Catch : End Try
        End Try
    End Sub

    ''' <summary>The text a PDF draws, read back from its page content streams.</summary>
    Private Shared Function PdfText(path As String) As String
        Dim sb As New System.Text.StringBuilder
        Using doc = PdfReader.Open(path, PdfDocumentOpenMode.Import)
            For Each page In doc.Pages
                Collect(ContentReader.ReadContent(page), sb)
            Next
        End Using
        Return sb.ToString()
    End Function

    Private Shared Sub Collect(obj As CObject, sb As System.Text.StringBuilder)
        If TypeOf obj Is CString Then sb.Append(DirectCast(obj, CString).Value)
        If TypeOf obj Is COperator Then
            For Each o In DirectCast(obj, COperator).Operands
                Collect(o, sb)
            Next
        ElseIf TypeOf obj Is CSequence Then
            For Each o In DirectCast(obj, CSequence)
                Collect(o, sb)
            Next
        End If
    End Sub

    ''' <summary>Presses a button by its caption, as a user would, once the user could.</summary>
    Private Shared Sub Press(f As Form, caption As String)
        Dim b = Find(Of Button)(f, Function(x) x.Text = caption)
        UiInteractable.Guard(b, f.Text & ": press " & caption)
        b.PerformClick()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Answers the modal dialogs a pressed button opens, in turn, as a user would: a reply is typed
    ''' into a file dialog's file-name box and Open pressed, or else names the button to press. A
    ''' dialog with no matching button, or beyond the replies, is closed, so a wrong turn fails the
    ''' check instead of waiting. The press is posted, so a dialog it opens gets answered too.
    ''' </summary>
    Private Shared Function Answer(ParamArray replies As String()) As Timer
        Dim left As New Queue(Of String)(replies)
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               Dim dlg = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Modal)
                               If dlg Is Nothing Then Return
                               If left.Count = 0 Then dlg.Close() : Return
                               Dim reply = left.Dequeue()
                               Dim name = Find(Of ComboBox)(dlg, Function(c) c.DropDownStyle = ComboBoxStyle.DropDown)
                               If name IsNot Nothing Then name.Text = reply : reply = "Open"
                               Dim b = Find(Of Button)(dlg, Function(x) x.Text.Replace("&", "") = reply)
                               If b Is Nothing Then dlg.Close() Else dlg.BeginInvoke(New MethodInvoker(AddressOf b.PerformClick))
                           End Sub
        t.Start()
        Return t
    End Function

    Private Shared Function Find(Of T As Control)(root As Control, pick As Func(Of T, Boolean)) As T
        For Each c As Control In root.Controls
            Dim hit = TryCast(c, T)
            If hit IsNot Nothing AndAlso pick(hit) Then Return hit
            hit = Find(Of T)(c, pick)
            If hit IsNot Nothing Then Return hit
        Next
        Return Nothing
    End Function

    ''' <summary>The first control of type T placed after the caption label.</summary>
    Private Shared Function FieldAfter(Of T As Control)(f As Form, caption As String) As T
        Dim seen = False
        For Each c As Control In f.Controls
            If seen AndAlso TypeOf c Is T Then Return DirectCast(c, T)
            If TypeOf c Is Label AndAlso c.Text = caption Then seen = True
        Next
        Return Nothing
    End Function

    ''' <summary>The value shown on the dashboard tile with this caption.</summary>
    Private Shared Function Tile(f As Form, caption As String) As String
        Dim cap = Find(Of Label)(f, Function(l) l.Text = caption)
        If cap Is Nothing Then Return Nothing
        Return cap.Parent.Controls.Cast(Of Control)().First(Function(c) c IsNot cap).Text
    End Function

    Private Shared Sub ShowHidden(f As Form)
        f.Opacity = 0
        f.ShowInTaskbar = False
        f.Show()
        Application.DoEvents()
    End Sub

    Private Shared Function GuardFor(provider As IDbProvider, role As String) As Licensing.AccessGuard
        Dim ctx As New Syrara.Licensing.LicenseContext()
        ctx.Features.Add("STOCK_ISSUE_TO_JOB")
        ctx.Features.Add("JOB_COSTING_WIP")
        ctx.Deployment("allow_sqlite") = True
        Return New Licensing.AccessGuard(New Syrara.Licensing.FeatureGate(ctx), PermissionChecker.Load(provider), role)
    End Function

End Class
