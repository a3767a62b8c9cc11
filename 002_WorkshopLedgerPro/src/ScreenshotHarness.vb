Imports WorkshopLedgerPro.Licensing

' ============================================================================
' UI theme pass [D-52] — screenshot harness.
'
' A developer/agent tool: opens every form against the UAT data, captures it at
' 100% and a simulated 125% DPI scale, and writes PNGs + a contact-sheet HTML
' into Artifacts/ui-pass/. Not produced anywhere in the shipped flow.
'
'   WorkshopLedgerPro.exe --screenshots --db "<path to uat-workshopledger.db>"
'
' --db is optional — falls back to the config's SQLiteDatabasePath. The file is
' assumed already migrated to head (open it once in the app, or run the test
' suite, before capturing). The corpus is opened read-only in spirit: nothing is
' saved or mutated.
' ============================================================================
Public NotInheritable Class ScreenshotHarness

    ''' <summary>
    ''' The private constructor keeps the class a holder of shared members only; no instance of it
    ''' is ever made.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' Entry from Main before Application.Run.
    Public Shared Function Run(ByVal args As String()) As Int32
        ' A --db value on the command line takes precedence, and the config path is read only when
        ' the flag is absent or blank.
        Dim dbPath As String = ArgValue(args, "--db")
        If String.IsNullOrWhiteSpace(dbPath) Then dbPath = ConfigService.Load().SQLiteDatabasePath
        ' Exit code 2 means the run could not start, and nothing has been written yet; 0 is
        ' returned only after the contact sheet is saved.
        If String.IsNullOrWhiteSpace(dbPath) OrElse Not IO.File.Exists(dbPath) Then
            Console.WriteLine("no SQLite DB found (config SQLiteDatabasePath or --db). Point at the UAT DB.")
            Return 2
        End If
        Console.WriteLine("screenshot DB: " & dbPath)

        ' Form.DrawToBitmap reports a black bitmap unless the render loop and
        ' visual styles are active — so we run a real WinForms loop. The loop is
        ' kept cheap: only one form is ever alive at a time.
        Application.EnableVisualStyles()
        ' Both calls must come before any form is constructed, which is why they run ahead of the
        ' registry and every factory.
        Application.SetCompatibleTextRenderingDefault(False)

        ' An explicit --key always wins; the keystore is consulted only when no key was given and
        ' the database file does not look like plaintext SQLite.
        Dim key As String = ArgValue(args, "--key")
        If String.IsNullOrEmpty(key) AndAlso Not EncryptionUpgradeService.IsPlaintextSqlite(dbPath) Then
            ' Encrypted corpus: recover the passphrase from the machine keystore
            ' (same per-user store the build/seeder ran under), like the port
            ' flip, so an agent never needs to handle the key. If it fails the
            ' corpus simply is not openable on this machine — stop, don't guess.
            Try
                ' The passphrase comes from the keystore under the app's config folder rather than
                ' from any argument, so it never appears on the command line or in the console
                ' output.
                key = Syrara.DataProtection.KeyStore.Acquire(AppPaths.ConfigFolder, databaseExists:=False).DatabasePassphrase
                Console.WriteLine("encrypted corpus: opened via the machine keystore (no --key needed)")
            Catch ex As Exception
                Console.WriteLine("this corpus is encrypted and its key store is not on this machine: " & ex.Message)
                Console.WriteLine("pass --key <passphrase> explicitly, or run where the keystore lives.")
                ' This is the same exit code as a missing database, so a caller sees a single
                ' "cannot open" outcome for either cause.
                Return 2
            End Try
        End If
        ' The DirectCast gives both branches of If() the common type IDbProvider; a plaintext file
        ' uses the keyless constructor and an encrypted one uses the keyed constructor.
        Dim provider As IDbProvider = If(String.IsNullOrEmpty(key), DirectCast(New SQLiteProvider(dbPath), IDbProvider), New SQLiteProvider(dbPath, key))
        ' The seeded user is preferred. If it is missing, an in-memory Owner with UserId 1 stands
        ' in, and that user is never saved.
        Dim user As AppUser = New UserRepository(provider).GetByUsername("uatseeder")
        If user Is Nothing Then user = New AppUser() With {.UserId = 1, .Username = "uatseeder", .FullName = "UAT Seeder", .RoleName = "Owner", .IsActive = True}
        ' One guard object is shared by the shell, the nav pages and the dialogs, so every surface
        ' sees the same full feature set.
        Dim guard As Licensing.AccessGuard = FullAccessGuard(provider)
        ' The single nav context is passed to every nav-page factory in the registry.
        Dim ctx As New ShellNavContext(provider, user, guard, dbPath, Nothing, Nothing)

        ' Building the registry runs only the id lookups; each form is constructed later, inside
        ' CaptureOne, when its factory lambda is invoked.
        Dim shots As List(Of Shot) = BuildRegistry(provider, user, guard, ctx)
        Dim outDir As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "Artifacts", "ui-pass"))
        ' CreateDirectory does nothing if the folder already exists, and PNGs with the same names
        ' are overwritten by later saves.
        IO.Directory.CreateDirectory(outDir)

        ' Each entry is one HTML section, kept in registry order, so the sheet follows the same
        ' order as the registry.
        Dim cells As New List(Of String)()
        For Each s In shots
            ' Absent shots are skipped before their factory runs, so a dialog that needs a missing
            ' record is never constructed.
            If Not s.Present Then
                Console.WriteLine("  (skip, no record) " & s.Name)
                Continue For
            End If
            Console.WriteLine("  capturing: " & s.Name)
            ' Each scale gets its own freshly built form, so the 125% scaling never compounds onto
            ' the form used for the 100% shot.
            Dim f100 As String = CaptureOne(s, 100, outDir)
            Dim f125 As String = CaptureOne(s, 125, outDir)
            ' A cell is added even when both captures failed; the sheet then shows "capture
            ' failed" placeholders instead of dropping the surface.
            cells.Add(Cell(s.Name, f100, f125))
        Next
        Dim sheet As String = IO.Path.Combine(outDir, "contact-sheet.html")
        ' UTF8Encoding(False) writes no byte-order mark, and the page declares utf-8 in its meta
        ' tag.
        IO.File.WriteAllText(sheet, BuildHtml(cells), New Text.UTF8Encoding(False))
        ' The first count covers every present shot that reached CaptureOne, including those whose
        ' captures failed; the second counts all registered shots, absent ones included.
        Console.WriteLine("contact sheet: " & sheet & "  (" & cells.Count & " of " & shots.Count & " registered surfaces x 100%/125%)")
        ' The run returns 0 even when individual captures failed, because those failures appear
        ' only in the console and on the sheet.
        Return 0
    End Function

    ' ---- registry ------------------------------------------------------------

    Friend NotInheritable Class Shot
        ''' <summary>
        ''' The name is used for the console line, the sheet heading and, through SafeName, the PNG
        ''' file name. Two names that become identical after SafeName will overwrite each other's
        ''' files.
        ''' </summary>
        Public ReadOnly Name As String
        ''' <summary>
        ''' The factory is called once per scale and the result is disposed each time, so it must
        ''' build a new form on every call.
        ''' </summary>
        Public ReadOnly Factory As Func(Of Form)
        ''' <summary>
        ''' True keeps the form's designed size instead of the 1280x820 working size.
        ''' </summary>
        Public ReadOnly IsDialog As Boolean
        ''' <summary>
        ''' Only CategoryCount reads this value.
        ''' </summary>
        Public ReadOnly Category As String      ' shell | nav | dialog | wizard
        ''' <summary>
        ''' False makes Run skip the shot without calling its factory.
        ''' </summary>
        Public ReadOnly Present As Boolean
        ''' <summary>
        ''' By default a shot is a present, non-dialog surface, which is how the shell and nav pages
        ''' are added.
        ''' </summary>
        Public Sub New(ByVal name As String, ByVal factory As Func(Of Form), ByVal category As String,
                       Optional ByVal isDialog As Boolean = False, Optional ByVal present As Boolean = True)
            Me.Name = name
            Me.Factory = factory
            Me.Category = category
            Me.IsDialog = isDialog
            Me.Present = present
        End Sub
    End Class

    ' A dialog spec records whether the corpus actually carries the dependency
    ' that dialog needs. A surface with no record (a data gap) is reported
    ' absent, and a later factory that would crash simply never runs.
    Friend Shared Function BuildRegistry(ByVal provider As IDbProvider, ByVal user As AppUser,
                                         ByVal guard As Licensing.AccessGuard,
                                         ByVal ctx As ShellNavContext) As List(Of Shot)
        Dim shots As New List(Of Shot)
        ' The shell is captured first and is always present, because it needs no record id.
        shots.Add(New Shot("Shell — home", Function() New frmMain(user, guard, provider, Nothing, Nothing), "shell"))

        ' Every leaf nav page, in the same group order the shell tree uses.
        For Each g As ShellNavGroup In ShellNavigation.Groups()
            ' Nav pages are grouped as "group / label" in the shell's own group order.
            For Each item As ShellNavItem In g.Items
                ' The per-iteration copy gives each lambda its own nav item, so every shot opens
                ' its own page.
                Dim pageItem As ShellNavItem = item
                shots.Add(New Shot(g.Title & " / " & pageItem.Label, Function() pageItem.Factory(ctx), "nav"))
            Next
        Next

        ' Real record ids, read once. A zero id => no such record in this corpus.
        Dim uid As Long? = user.UserId
        Dim uname As String = user.FullName
        ' MIN over an empty table returns NULL, which ScalarLong turns into 0, meaning no record.
        Dim invId As Long = ScalarLong(provider, "SELECT MIN(InvoiceId) FROM tblInvoices")
        ' These lookups chain from invId. When the query returns no row, ScalarLong gives 0, and
        ' dialogs gated on jobId become absent.
        Dim jobId As Long = ScalarLong(provider, "SELECT JobCardId FROM tblInvoices WHERE InvoiceId = @a", invId)
        Dim custFromInv As Long = ScalarLong(provider, "SELECT CustomerId FROM tblInvoices WHERE InvoiceId = @a", invId)
        Dim vehFromJob As Long = ScalarLong(provider, "SELECT VehicleId FROM tblJobCards WHERE JobCardId = @a", jobId)
        Dim estId As Long = ScalarLong(provider, "SELECT MIN(EstimateId) FROM tblEstimates")
        Dim vehId As Long = ScalarLong(provider, "SELECT MIN(VehicleId) FROM tblVehicles")
        ' The vehicle's owner is read so that the vehicle edit dialog opens under the customer who
        ' actually owns the vehicle.
        Dim custOfVeh As Long = ScalarLong(provider, "SELECT CustomerId FROM tblVehicles WHERE VehicleId = @a", vehId)
        ' The invoice's customer is preferred. When that is 0, the lowest CustomerId in the table
        ' is used instead.
        Dim custId As Long = If(custFromInv > 0, custFromInv, ScalarLong(provider, "SELECT MIN(CustomerId) FROM tblCustomers"))
        ' Only active inventory items are considered.
        Dim itemId As Long = ScalarLong(provider, "SELECT MIN(InventoryItemId) FROM tblInventoryItems WHERE IsActive = 1")
        Dim supplierId As Long = ScalarLong(provider, "SELECT MIN(SupplierId) FROM tblSuppliers")
        Dim techId As Long = ScalarLong(provider, "SELECT MIN(TechnicianId) FROM tblTechnicians")
        Dim issueLineId As Long = ScalarLong(provider, "SELECT MIN(StockIssueLineId) FROM tblStockIssueLines")
        ' This finds the job that owns the lowest stock-issue line, so the stock dialogs and the
        ' part-return dialog all point at the same job.
        Dim jobOfIssue As Long = ScalarLong(provider, "SELECT si.JobCardId FROM tblStockIssues si INNER JOIN tblStockIssueLines l ON l.StockIssueId = si.StockIssueId WHERE l.StockIssueLineId = @a", issueLineId)
        ' This can be the seeded user's own id, since it is simply the lowest UserId.
        Dim otherUserId As Long = ScalarLong(provider, "SELECT MIN(UserId) FROM tblUsers")

        ' Each dialog's present flag is its record id > 0, which is how a gap in the data becomes
        ' a "(skip, no record)" line.
        AddDialog(shots, custId > 0, "Dialog — Customer edit", Function() New frmCustomerEdit(provider, custId, Nothing, Nothing))
        AddDialog(shots, vehId > 0, "Dialog — Vehicle edit", Function() New frmVehicleEdit(provider, custOfVeh, vehId, Nothing, Nothing))
        AddDialog(shots, vehId > 0, "Dialog — Vehicle service history", Function() New frmVehicleHistory(provider, vehId, Nothing, Nothing, Nothing))
        ' Segment id 0 opens the segment dialog for a new segment on an existing job.
        AddDialog(shots, jobId > 0, "Dialog — Job segment (new)", Function() New frmJobSegmentEdit(provider, jobId, 0, uid, uname))
        ' A surface passed True needs no stored record and is always captured.
        AddDialog(shots, True, "Dialog — Price-book entry", Function() New frmServiceCatalogueEdit(provider, guard, uid, uname, 0))
        ' All values here are fixed literals, so this dialog reads nothing from the database.
        AddDialog(shots, True, "Dialog — Recovery Key (reprint)", Function() New frmRecoveryKey("K7MP-4Q2R-9XVW-8H3N-BCDF-A5", "UAT Workshop", False))

        ' Job card edit.
        AddDialog(shots, jobId > 0, "Dialog — Job card edit", Function() New frmJobCardEdit(provider, user, jobId, custFromInv, vehFromJob, guard))
        ' The estimate form is given a job id here; the later "Estimate" entry gives it an
        ' estimate id plus a trailing True.
        AddDialog(shots, jobId > 0, "Dialog — Estimate (new)", Function() New frmEstimateEdit(provider, guard, jobId, uid, uname))

        ' Billing.
        AddDialog(shots, estId > 0, "Dialog — Estimate", Function() New frmEstimateEdit(provider, guard, estId, uid, uname, True))
        ' Both invoice dialogs use frmInvoiceView through different constructors: one takes an
        ' invoice id, the other a job id and its customer.
        AddDialog(shots, invId > 0, "Dialog — Invoice view", Function() New frmInvoiceView(provider, guard, invId, uid, uname))
        AddDialog(shots, jobId > 0, "Dialog — Invoice from job", Function() New frmInvoiceView(provider, guard, jobId, custFromInv, uid, uname))
        ' The payment dialog is gated only on an invoice existing.
        AddDialog(shots, invId > 0, "Dialog — Take payment", Function() New frmPayments(provider, guard, invId, uid, uname, False))

        ' Cash counter / ledgers.
        AddDialog(shots, True, "Dialog — Expense edit", Function() New frmExpenseEdit(provider, guard, uid, uname, If(jobId > 0, New Nullable(Of Long)(jobId), Nothing)))
        ' The ledger dialogs need no record and are always present.
        AddDialog(shots, True, "Dialog — Record income", Function() New frmOtherIncomeEdit(provider, guard, uid, uname))
        AddDialog(shots, True, "Dialog — Cash categories", Function() New frmCashCategories(provider, guard, uid, uname))

        ' Admin.
        AddDialog(shots, True, "Dialog — Email settings", Function() New frmEmailSettings(provider, guard, uid, uname))
        ' The inventory dialog opens on the lowest active item.
        AddDialog(shots, itemId > 0, "Dialog — Inventory item edit", Function() New frmInventoryItemEdit(provider, guard, itemId, Nothing, Nothing))
        AddDialog(shots, supplierId > 0, "Dialog — Supplier edit", Function() New frmSupplierEdit(provider, guard, supplierId))
        AddDialog(shots, techId > 0, "Dialog — Technician edit", Function() New frmTechnicianEdit(provider, techId))
        ' User id 0 opens the user dialog in add mode; the following two entries open the lowest
        ' existing user.
        AddDialog(shots, True, "Dialog — User add", Function() New frmUserEdit(provider, guard, uid, uname, 0))
        AddDialog(shots, otherUserId > 0, "Dialog — User edit", Function() New frmUserEdit(provider, guard, uid, uname, otherUserId))
        AddDialog(shots, otherUserId > 0, "Dialog — Reset password", Function() New frmUserResetPassword(provider, guard, uid, uname, otherUserId))

        ' Stock.
        AddDialog(shots, jobOfIssue > 0, "Dialog — Stock issue to job", Function() New frmStockIssue(provider, guard, jobOfIssue, uid, uname))
        ' Both stock dialogs open on the job found through the lowest issue line.
        AddDialog(shots, jobOfIssue > 0, "Dialog — Parts on job", Function() New frmJobParts(provider, guard, jobOfIssue, uid, uname))
        ' The part-return dialog is gated on the issue line, and also passes that line's job.
        AddDialog(shots, issueLineId > 0, "Dialog — Part return", Function() New frmPartReturn(provider, guard, issueLineId, jobOfIssue, uid, uname))

        ' Licence life-cycle dialogs + the startup gate.
        AddDialog(shots, True, "Dialog — Deactivate licence (single PC)",
            Function() New frmDeactivateLicence(SpecimenLicence(), ShotLicenceStore(),
                frmDeactivateLicence.DeactivationMode.ConfirmSinglePc, Nothing))
        ' Every factory call builds a fresh specimen licence and a new temporary store, so the
        ' 100% and 125% captures share no licence state.
        AddDialog(shots, True, "Dialog — Deactivate licence (networked refusal)",
            Function() New frmDeactivateLicence(SpecimenLicence(), ShotLicenceStore(),
                frmDeactivateLicence.DeactivationMode.RefuseNetworked, Nothing))
        ' Both activation entries go through ShotActivation and differ only in entry mode.
        AddDialog(shots, True, "Dialog — Activation (startup gate)",
            Function() CType(ShotActivation(frmActivation.EntryMode.StartupGate), Form))
        AddDialog(shots, True, "Dialog — Apply new licence (in-app)",
            Function() CType(ShotActivation(frmActivation.EntryMode.ApplyInApp), Form))

        ' Replace-licence (guarded file-import): the refusal is its own surface (a
        ' confirm + file-reveal loop) and the confirm itself is a framed dialog.
        AddDialog(shots, True, "Dialog — Replace licence (confirm)",
            Function() New frmReplaceLicence(SpecimenLicence(), frmReplaceLicence.ReplaceMode.ConfirmSinglePc))
        ' The networked-refusal mode is captured separately from the confirm mode because each
        ' renders a different surface.
        AddDialog(shots, True, "Dialog — Replace licence (networked refusal)",
            Function() New frmReplaceLicence(SpecimenLicence(), frmReplaceLicence.ReplaceMode.RefuseNetworked))

        ' Documentation opens on the bundle shipped in the Docs folder beside the exe.
        AddDialog(shots, True, "Dialog — Documentation",
            Function() New frmDocumentation(Nothing, Nothing))

        ' The two DB-backed record pickers.
        AddDialog(shots, True, "Dialog — Pick customer / vehicle", Function() New frmPickCustomerVehicle(provider, Nothing, Nothing, False))
        ' Both pickers query the database themselves, but need no record id to open.
        AddDialog(shots, True, "Dialog — Part picker", Function() New frmPartPicker(provider))

        ' The setup-wizard steps each have a theme runtime-test layout.
        Dim steps As String() = frmSetupWizard.TestStepHeaders()
        ' There is one wizard shot per test step header, and each is always present.
        For i As Int32 = 0 To steps.Length - 1
            ' A For loop variable is shared across iterations, so without this copy every lambda
            ' would read the final value steps.Length.
            Dim idx As Int32 = i
            shots.Add(New Shot("Wizard — step " & (idx + 1) & " (" & steps(idx) & ")",
                Function()
                    ' The wizard starts from a new blank AppConfig rather than the loaded config.
                    Dim wizard As New frmSetupWizard(New AppConfig())
                    wizard.TestLayoutStepForCapture(idx)
                    Return CType(wizard, Form)
                End Function, "wizard", True))
        Next

        ' The list holds the shell, then nav pages, dialogs and wizard steps, in that order.
        Return shots
    End Function

    ''' <summary>
    ''' The count includes absent shots, because only Category is compared.
    ''' </summary>
    Friend Shared Function CategoryCount(ByVal shots As List(Of Shot), ByVal category As String) As Int32
        Dim n As Int32 = 0
        For Each s In shots
            If s.Category = category Then n += 1
        Next
        Return n
    End Function

    ' ---- capture -------------------------------------------------------------

    ''' Builds, optionally resizes/scales, shows one frame, waits for a paint,
    ''' renders it to a PNG, and disposes. One form alive at a time; returns the
    ''' PNG file name, or "" on failure.
    Private Shared Function CaptureOne(ByVal s As Shot, ByVal pct As Int32, ByVal outDir As String) As String
        ' f stays Nothing until the factory succeeds, which the Finally block relies on.
        Dim f As Form = Nothing
        Try
            f = s.Factory()
            ' A factory returning Nothing is reported like any other failure, as an empty file
            ' name.
            If f Is Nothing Then Return ""
            ' Give non-dialog forms a real working size before the shell maximises
            ' it; dialogs and wizards keep their designed size.
            If Not s.IsDialog AndAlso f.FormBorderStyle <> FormBorderStyle.FixedDialog _
               AndAlso f.FormBorderStyle <> FormBorderStyle.FixedSingle Then
                ' Sizable non-dialog forms get 1280x820; fixed-border forms keep their own size
                ' even when not flagged as dialogs.
                f.Size = New Size(1280, 820)
            End If
            f.StartPosition = FormStartPosition.Manual
            ' Placing the form far off-screen keeps a real, shown window for drawing without it
            ' appearing on the desktop.
            f.Location = New Point(-6000, -6000)
            f.ShowInTaskbar = False
            f.Show()
            ' Pumping messages here lets the form finish loading and painting before it is drawn
            ' to a bitmap.
            Application.DoEvents()
            If pct = 125 Then
                ' Scale multiplies the form's and its controls' bounds by 1.25. For example,
                ' 1280x820 becomes 1600x1025, and the extra DoEvents repaints at that size.
                f.Scale(New SizeF(1.25F, 1.25F))
                Application.DoEvents()
            End If
            ' Width is clamped to 200–1920 and height to 150–1080, so 1600x1025 stays unchanged
            ' while a 2400-wide form is cropped to 1920.
            Dim w As Int32 = Math.Min(Math.Max(f.Width, 200), 1920)
            Dim h As Int32 = Math.Min(Math.Max(f.Height, 150), 1080)
            ' For example, "Dialog — Customer edit" at 100 produces
            ' "Dialog---Customer-edit-100.png".
            Dim name As String = SafeName(s.Name) & "-" & pct & ".png"
            Using bmp As New Bitmap(w, h)
                ' The form is drawn from its own top-left corner, so its off-screen location does
                ' not affect the image.
                f.DrawToBitmap(bmp, New Rectangle(0, 0, w, h))
                DrawChildren(f, f, bmp)
                bmp.Save(IO.Path.Combine(outDir, name), Imaging.ImageFormat.Png)
            End Using
            ' A bare file name is returned because the sheet sits in the same folder and links to
            ' it relatively.
            Return name
        Catch ex As Exception
            ' Any exception from construction, showing or saving is logged with the surface and
            ' scale, and the run continues.
            Console.WriteLine("    ! " & s.Name & " @" & pct & "%: " & ex.Message)
            Return ""
        Finally
            Try
                ' Teardown errors are swallowed so that a form failing on close cannot replace the
                ' return value or stop later captures.
                If f IsNot Nothing Then f.Close() : f.Dispose()
            Catch
            End Try
        End Try
    End Function

    ''' Mono's DrawToBitmap paints a control without its children, so every visible child is
    ''' painted over its parent at its own place on the form, back to front, and then its own
    ''' children in turn. Where DrawToBitmap already paints children this repaints the same pixels.
    Private Shared Sub DrawChildren(ByVal f As Form, ByVal parent As Control, ByVal bmp As Bitmap)
        For i As Int32 = parent.Controls.Count - 1 To 0 Step -1
            Dim c As Control = parent.Controls(i)
            If Not c.Visible Then Continue For
            Dim r As New Rectangle(f.PointToClient(parent.PointToScreen(c.Location)), c.Size)
            c.DrawToBitmap(bmp, r)
            ' A text box's border is window chrome that DrawToBitmap leaves out on Mono.
            If TypeOf c Is TextBoxBase AndAlso DirectCast(c, TextBoxBase).BorderStyle <> BorderStyle.None Then
                Using g As Graphics = Graphics.FromImage(bmp) : ControlPaint.DrawBorder3D(g, r, Border3DStyle.Sunken) : End Using
            End If
            DrawChildren(f, c, bmp)
        Next
    End Sub

    Private Shared Function ScalarLong(ByVal provider As IDbProvider, ByVal sql As String, ByVal ParamArray args() As Object) As Long
        Try
            Dim v As Object = provider.ExecuteScalar(sql, args)
            ' Nothing covers a query with no rows, and DBNull covers an aggregate over an empty
            ' table; both mean "no record".
            If v Is Nothing OrElse Convert.IsDBNull(v) Then Return 0
            Return Convert.ToInt64(v)
        Catch
            Return 0        ' table layouts drift across the migration chain — treat as no record
        End Try
    End Function

    Private Shared Sub AddDialog(ByVal shots As List(Of Shot), ByVal present As Boolean, ByVal name As String, ByVal factory As Func(Of Form))
        ' Every dialog entry is given the "dialog" category and IsDialog True, so it keeps its
        ' designed size.
        shots.Add(New Shot(name, factory, "dialog", True, present))
    End Sub

    ' ---- licence specimens (no record needed) ---------------------------------

    Private Shared Function SpecimenLicence() As Syrara.Licensing.LicenseContext
        ' A fixed in-memory licence lets the licence dialogs render without reading any stored
        ' licence.
        Return New Syrara.Licensing.LicenseContext() With {.LicenceNumber = "WLP-SPECIMEN-0001", .EditionCode = "PROFESSIONAL", .LicenceType = "PERPETUAL", .Status = "Active"}
    End Function

    Private Shared Function ShotLicenceStore() As Syrara.Licensing.LicenseStore
        ' A GUID in "N" format gives each call its own temporary folder path, so stores never
        ' share a folder.
        Return New Syrara.Licensing.LicenseStore(IO.Path.Combine(IO.Path.GetTempPath(), "WLPShotLic_" & Guid.NewGuid().ToString("N")))
    End Function

    ''' A throwaway activation form — never wired to live licence state.
    Private Shared Function ShotActivation(ByVal entry As frmActivation.EntryMode) As Form
        Dim store As Syrara.Licensing.LicenseStore = ShotLicenceStore()
        Dim mgr As New Syrara.Licensing.LicenseManager(Nothing)
        ' The database path is a new temporary name each time, and the manager is initialised
        ' against the throwaway store folder.
        Return New frmActivation(mgr.Initialize("", False, 1, DateTime.UtcNow, store.LicenceFolder), store, mgr, False, 1, store.LicenceFolder,
            IO.Path.Combine(IO.Path.GetTempPath(), "WLPShotDb_" & Guid.NewGuid().ToString("N") & ".db"), entry, Nothing)
    End Function

    ''' An access guard that must let everything render for a screenshot — the
    ''' local seed owner would otherwise correctly block session/Postgres-only
    ''' dialogs. Purely cosmetic.
    Private Shared Function FullAccessGuard(ByVal provider As IDbProvider) As Licensing.AccessGuard
        ' The guard is built from an in-memory licence context carrying four features and three
        ' deployment flags, with permissions loaded from the database and the role fixed as
        ' "Owner".
        Dim ctx As New Syrara.Licensing.LicenseContext()
        ctx.Features.Add("EXPENSES_TRACKING")
        ctx.Features.Add("REPORTS_FINANCIAL")
        ctx.Features.Add("STOCK_ISSUE_TO_JOB")
        ctx.Features.Add("JOB_COSTING_WIP")
        ctx.Deployment("allow_sqlite") = True
        ctx.Deployment("allow_sqlserver") = True
        ctx.Deployment("allow_lan_mode") = True
        Return New Licensing.AccessGuard(New Syrara.Licensing.FeatureGate(ctx), PermissionChecker.Load(provider), "Owner")
    End Function

    ' ---- contact sheet --------------------------------------------------------

    Private Shared Function Cell(ByVal name As String, ByVal f100 As String, ByVal f125 As String) As String
        ' An empty file name from CaptureOne becomes a visible "capture failed" block instead of a
        ' broken image.
        Dim i1 As String = If(f100 = "", "<div class='miss'>capture failed</div>", "<img src='" & f100 & "' loading='lazy'/>")
        Dim i2 As String = If(f125 = "", "<div class='miss'>capture failed</div>", "<img src='" & f125 & "' loading='lazy'/>")
        ' Only the heading text is escaped, because SafeName leaves file names with nothing but
        ' letters, digits and hyphens.
        Return "<section><h2>" & Esc(name) & "</h2><div class='pair'><figure><figcaption>100%</figcaption>" & i1 &
               "</figure><figure><figcaption>125% (simulated)</figcaption>" & i2 & "</figure></div></section>"
    End Function

    ''' <summary>
    ''' The header and styles are fixed, and the cells are appended in order with no separators.
    ''' </summary>
    Private Shared Function BuildHtml(ByVal cells As List(Of String)) As String
        Dim sb As New Text.StringBuilder()
        sb.Append("<!doctype html><html><head><meta charset='utf-8'><title>WorkshopLedger Pro — UI contact sheet</title><style>")
        sb.Append("body{font-family:'Segoe UI',sans-serif;margin:24px;background:#f4f6f9;color:#1c2128}")
        sb.Append("h1{font-size:22px}section{background:#fff;border:1px solid #e0e5eb;border-radius:8px;margin:0 0 22px;padding:14px 16px}")
        sb.Append("h2{font-size:15px;margin:0 0 10px;color:#133f7a}.pair{display:flex;gap:22px;flex-wrap:wrap}")
        sb.Append("figure{margin:0}figcaption{font-size:12px;color:#5c6670;margin-bottom:4px}")
        sb.Append("img{max-width:900px;border:1px solid #d8dde5;box-shadow:0 1px 3px rgba(0,0,0,.08)}")
        sb.Append(".miss{color:#9e2121;font-weight:bold;padding:20px}</style></head><body>")
        sb.Append("<h1>WorkshopLedger Pro — UI theme pass ([D-52]) contact sheet</h1>")
        sb.Append("<p>Segoe UI 12pt base, deep-blue accent, semantic status colours, glyph rail + home tiles. Each form at 100% and a 125% DPI simulation, rendered against the UAT dataset.</p>")
        For Each c As String In cells
            sb.Append(c)
        Next
        sb.Append("</body></html>")
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Every character maps to exactly one output character, so the length is preserved. For
    ''' example, "A / B" becomes "A---B".
    ''' </summary>
    Private Shared Function SafeName(ByVal s As String) As String
        Dim sb As New Text.StringBuilder()
        For Each ch As Char In s
            sb.Append(If(Char.IsLetterOrDigit(ch), ch, "-"c))
        Next
        Return sb.ToString()
    End Function

    Private Shared Function Esc(ByVal s As String) As String
        ' The ampersand is replaced first so that the entities added by the later replacements are
        ' not escaped again.
        Return s.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;")
    End Function

    Private Shared Function ArgValue(ByVal args As String(), ByVal flag As String) As String
        ' The loop stops one short of the end, so a flag given as the last argument with no value
        ' yields Nothing. The first match wins, so {"--db","a.db","--db","b.db"} gives "a.db".
        For i As Int32 = 0 To args.Length - 2
            If String.Equals(args(i), flag, StringComparison.OrdinalIgnoreCase) Then Return args(i + 1)
        Next
        Return Nothing
    End Function

End Class
