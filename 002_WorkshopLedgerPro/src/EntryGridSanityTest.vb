Imports Syrara.Licensing
Imports WorkshopLedgerPro.Licensing

''' <summary>
''' Structural sanity check for data-entry grids: a grid's <c>AllowUserToAddRows</c> must survive
''' the form's <c>Load</c>.
''' 
''' <para>
''' <b>What the defect was.</b> A DataGridView that lets the user add a row shows the new-row
''' placeholder. Code that ran during <c>Load</c> (theming) used to reset
''' <c>AllowUserToAddRows</c> to <c>False</c>, so the create-invoice / Parts Sale form silently
''' accepted no input. A form opened from the UI has already run its <c>Load</c>, so the flag is
''' the regression's only trace; the check therefore reads it BEFORE and AFTER the form is shown.
''' </para>
''' 
''' <para>
''' Two laws, both read off <c>AllowUserToAddRows</c>:
''' <list type="number">
''' <item><b>F-2 -- per form category.</b> The create-invoice form must still offer the new-row
'''      placeholder after Load; a view-only invoice must remain a frozen, ReadOnly grid.</item>
''' <item><b>WA-12 -- census over the workspace.</b> Every form reachable from
'''      <c>ShellNavigation.Groups()</c>, plus a few forms with parameterised constructors, is
'''      constructed and <c>Show()</c>n; every grid it carries keeps its
'''      <c>AllowUserToAddRows</c> exactly across Load.</item>
''' </list>
''' </para>
''' </summary>
Public NotInheritable Class EntryGridSanityTest
    Inherits TestSuiteBase

    Public Overrides ReadOnly Property Name As String
        Get
            Return "EntryGridSanity"
        End Get
    End Property

    ''' <summary>
    ''' Order matters: migrations build the schema, then a real Owner user, a licence guard and
    ''' one customer, vehicle and job chain are seeded, and only then are forms opened, because
    ''' several form constructors take these ids.
    ''' </summary>
    Protected Overrides Sub RunChecks(provider As IDbProvider)
        ' Running the migrations first gives every repository and service below their tables;
        ' the Nothing second argument is passed as is.
        Call (New MigrationRunner(provider, Nothing)).Run()

        Dim security As New SecurityService(provider)
        ' The trailing False leaves the must-change-password flag off (SecurityTest shows True
        ' makes login demand a change), so this is a plain Owner account whose id and name act
        ' as the actor on every write below.
        Dim owner As AppUser = security.CreateUser("entrygridowner", "Pass-1234", "Entry Grid Owner", "Owner", False)
        ' Nullable because the forms and InvoiceService take an optional actor; CreateJob
        ' takes a concrete id, hence actorId.Value further down.
        Dim actorId As Long? = owner.UserId
        Dim actorName As String = owner.FullName

        ' A licence guard with the gated features switched on, so the licence-seam nav buttons
        ' ENABLE and their forms therefore CONSTRUCT (a disabled button never opens).
        Dim guard As AccessGuard = FullGuard(provider)

        ' Master data for the forms that take customer/job lookups.
        Dim customerId As Long = (New CustomerRepository(provider)) _
            .Insert(New Customer() With {
                .FullName = "Entry Cust", .PhoneNumber = "08030000000", .CustomerType = "Individual"})
        ' The vehicle hangs off the customer just inserted, and the job card references both,
        ' so these three inserts must stay in this order.
        Dim vehicleId As Long = (New VehicleRepository(provider)) _
            .Insert(New Vehicle() With {.CustomerId = customerId, .PlateNumber = "ENT-001-AA"})
        ' The returned job id feeds the estimate, job-parts and job-card forms in the census,
        ' which open against an existing job.
        Dim jobId As Long = (New JobCardService(provider)) _
            .CreateJob(New JobCard() With {.CustomerId = customerId, .VehicleId = vehicleId,
                                           .CustomerComplaint = "Entry", .Priority = "Normal"},
                       actorId.Value, actorName)

        ' ---------------------------------------------------------- F-2 -- prevention, per category
        ' (a) MUTABLE form (entry mode): the create-invoice grid must still be editable after
        '     Load. The theme engine used to reset AllowUserToAddRows to False on this grid,
        '     silently killing the new-row placeholder.
        Using victim As New frmInvoiceView(provider, guard, 0, customerId, actorId, actorName)
            ' Until shown, the form has no handle and its Load has not run, so reading the
            ' grid before this call would miss a Load-time reset entirely.
            ShowHidden(victim)
            ' The Nothing check that follows keeps the remaining checks from throwing if the
            ' form exposes no grid.
            Dim igrid As DataGridView = victim.TestEntryGrid
            Check(igrid IsNot Nothing, "F-2: the create-invoice form exposes its entry grid")
            If igrid IsNot Nothing Then
                Check(Not igrid.ReadOnly, "F-2: the create-invoice grid is not ReadOnly after theming")
                Check(igrid.AllowUserToAddRows,
                      "F-2: the create-invoice grid still allows the user to add a row AFTER Load " &
                      "(UiTheme.StyleGrid used to clobber this to False -- the Parts Sale form " &
                      "accepted no input)")
                ' The message is built before Check runs, so Explain is only called when Can
                ' reports False, putting the reason the grid is unusable into the failure
                ' text.
                Check(UiInteractable.Can(igrid, True),
                      "F-2: the create-invoice grid is genuinely interactable -- " &
                      If(UiInteractable.Can(igrid, True), "usable",
                         UiInteractable.Explain(igrid, True)))
            End If
        End Using

        ' (b) SEALED form (view-only invoice): must remain a frozen grid. Post a real invoice so
        '     the view-mode open has lines to show.
        Dim invId As Long = SeedInvoice(provider, customerId, actorId, actorName)
        ' This overload takes the saved invoice id instead of 0 plus a customer id, so the
        ' form opens on an existing invoice rather than a new one.
        Using seal As New frmInvoiceView(provider, guard, invId, actorId, actorName)
            ShowHidden(seal)
            Dim sgrid As DataGridView = seal.TestEntryGrid
            ' AndAlso short-circuits, so a missing grid fails the check instead of throwing a
            ' NullReferenceException.
            Check(sgrid IsNot Nothing AndAlso sgrid.ReadOnly,
                  "F-2: a VIEW-mode invoice grid stays ReadOnly (a frozen invoice is not editable)")
            Check(sgrid IsNot Nothing AndAlso Not sgrid.AllowUserToAddRows,
                  "F-2: a VIEW-mode invoice grid offers no new-row placeholder")
        End Using

        ' -------------------------------------------------- WA-12 -- census over the workspace
        ' Each form is constructed and shown, and every grid it carries must keep its
        ' AllowUserToAddRows across Load. A form that carries no grids has nothing to observe
        ' and is skipped (GridsIn walks controls regardless of visibility).
        For Each fc As FormCase In Cases(provider, guard, owner, actorId, actorName, customerId, vehicleId, jobId)
            ' CensusOne catches its own exceptions, so a form that fails to construct or load
            ' records one failed check and the loop moves on to the next form.
            CensusOne(fc)
        Next
    End Sub

    ' --------------------------------------------------------------------- the per-form census check
    Private Sub CensusOne(fc As FormCase)
        ' Declared outside the Try so the Finally block can dispose whatever the factory
        ' produced, even when Show or Load throws.
        Dim frm As Form = Nothing
        Try
            ' The factory runs here, not when the corpus was built, so a throwing constructor
            ' lands in the Catch below under this case's label.
            frm = fc.Factory.Invoke()
            ' A factory that yields no form has nothing to observe and counts as neither pass
            ' nor fail.
            If frm Is Nothing Then Return

            ' Snapshot every grid's AllowUserToAddRows BEFORE opening (the constructor / designer
            ' default). Keyed by the control.
            Dim before As New Dictionary(Of DataGridView, Boolean)()
            For Each g As DataGridView In GridsIn(frm)
                ' Keyed by the control instance, so grids with equal settings are still
                ' tracked separately; e.g. a form with an editable lines grid (True) and a
                ' read-only totals grid (False) gives two entries, and Load must leave both
                ' unchanged.
                before(g) = g.AllowUserToAddRows
            Next
            ' A grid-less form returns here without being shown; the Finally block still
            ' disposes it.
            If before.Count = 0 Then Return

            ' Shown only after the snapshot, so the before values are the constructor and
            ' designer defaults, and any difference afterwards comes from Load.
            ShowHidden(frm)

            ' After Load, every grid's property must still equal what the constructor set.
            For Each kv As KeyValuePair(Of DataGridView, Boolean) In before
                ' Equality, not True, is required: a grid built with AllowUserToAddRows False
                ' must also stay False, so Load may neither clear nor set the flag.
                Check(kv.Key.AllowUserToAddRows = kv.Value,
                      "[WA-12] '" & fc.Label & "': Load did not change a grid's " &
                      "AllowUserToAddRows (constructor asked " & kv.Value & ")")
            Next
        Catch ex As Exception
            ' Any exception from the factory, the control walk, Show or Load becomes one
            ' failed check naming the form and the exception message.
            Check(False, "[WA-12] census could not open '" & fc.Label & "': " & ex.Message)
        Finally
            If frm IsNot Nothing Then
                Try
                    ' Teardown errors are swallowed so a form that fails while disposing
                    ' cannot stop the census or add a second result for the same case.
                    frm.Dispose()
                Catch
                    ' best-effort teardown
                End Try
            End If
        End Try
    End Sub

    ' -------------------------------------------------------------------- the sampled form corpus

    ''' <summary>The census corpus: every form reachable from the shell navigation, plus a few
    ''' forms with parameterised constructors that the navigation does not list.</summary>
    Private Shared Function Cases(provider As IDbProvider, guard As AccessGuard, owner As AppUser,
                                  actorId As Long?, actorName As String,
                                  cid As Long, vid As Long, jobId As Long) As List(Of FormCase)
        ' Navigation forms are added first and the extra forms after them; CensusOne visits
        ' them in this order.
        Dim list As New List(Of FormCase)()

        ' Every production form the user can reach from the workspace navigation -- whatever
        ' its authoring pattern, Load must keep its AllowUserToAddRows.
        Dim shellNav As New ShellNavContext(provider, owner, guard,
                                            System.IO.Path.Combine(System.IO.Path.GetTempPath(),
                                                                   "entrygrid_" & Guid.NewGuid().ToString("N") & ".db"),
                                            New FeatureGate(Nothing), Nothing)
        ' Every navigation item shares the one ShellNavContext built above, whose database
        ' path is a temp file named from a fresh Guid in the "N" format (32 hex digits, no
        ' hyphens), so separate runs get separate paths.
        For Each grp As ShellNavGroup In ShellNavigation.Groups()
            ' The label joins group title and item label with a slash so a failure points at
            ' the navigation entry; VB gives each For Each iteration its own itm, so every
            ' lambda invokes its own item's factory.
            For Each itm As ShellNavItem In grp.Items
                list.Add(New FormCase() With {
                    .Label = grp.Title & "/" & itm.Label,
                    .Factory = Function() itm.Factory.Invoke(shellNav)})
            Next
        Next

        ' Representative grid forms with parameterised constructors (not in the shell nav
        ' groups): each must stay editable through its own Load.
        list.Add(New FormCase() With {.Label = "frmEstimateEdit(new)",
                 .Factory = Function() New frmEstimateEdit(provider, guard, jobId, actorId, actorName)})
        ' Opens against the seeded job id, as the estimate form above does.
        list.Add(New FormCase() With {.Label = "frmJobParts",
                 .Factory = Function() New frmJobParts(provider, guard, jobId, actorId, actorName)})
        ' The owner is the signed-in user here; the two 0L arguments and the guard are passed
        ' through as is.
        list.Add(New FormCase() With {.Label = "frmJobCardEdit",
                 .Factory = Function() New frmJobCardEdit(provider, owner, jobId, 0L, 0L, guard)})
        ' Opens the seeded customer by id; the two picker forms below need no seeded ids.
        list.Add(New FormCase() With {.Label = "frmCustomerEdit",
                 .Factory = Function() New frmCustomerEdit(provider, cid, Nothing, Nothing)})
        list.Add(New FormCase() With {.Label = "frmPickCustomerVehicle",
                 .Factory = Function() New frmPickCustomerVehicle(provider, Nothing, Nothing, False)})
        list.Add(New FormCase() With {.Label = "frmPartPicker",
                 .Factory = Function() New frmPartPicker(provider)})
        ' The caller loops over this list once, calling CensusOne for every entry.
        Return list
    End Function

    ''' <summary>
    ''' Returns grids in depth-first order; visibility is never consulted, so grids inside
    ''' hidden panels or unselected tab pages are included.
    ''' </summary>
    Private Shared Function GridsIn(root As Control) As List(Of DataGridView)
        Dim found As New List(Of DataGridView)()
        Collect(root, found)
        Return found
    End Function

    ''' <summary>
    ''' Recursion descends only into controls reporting HasChildren, and a grid is both added
    ''' and descended into, so grids nested at any depth inside containers are all collected.
    ''' </summary>
    Private Shared Sub Collect(parent As Control, found As List(Of DataGridView))
        For Each child As Control In parent.Controls
            Dim g = TryCast(child, DataGridView)
            If g IsNot Nothing Then found.Add(g)
            If child.HasChildren Then Collect(child, found)
        Next
    End Sub

    ' ---------------------------------------------------------------------------- fixture helpers
    Private Shared Function SeedInvoice(provider As IDbProvider, cid As Long, actorId As Long?,
                                        actorName As String) As Long
        ' JobCardId Nothing makes this a standalone invoice for the seeded customer, with zero
        ' discount and VAT so the single line carries the whole amount.
        Dim inv As New Invoice() With {.JobCardId = Nothing, .CustomerId = cid,
                                       .DiscountAmount = 0D, .VatAmount = 0D}
        Dim lines As New List(Of InvoiceLine)()
        ' One line of quantity 1 at 1000 gives the view-mode form a non-empty grid to open on.
        lines.Add(New InvoiceLine() With {.LineType = "Other", .Description = "Census line",
                                          .Quantity = 1D, .UnitPrice = 1000D})
        ' The returned invoice id is what the view-mode open in RunChecks uses.
        Return (New InvoiceService(provider)).CreateFromJob(inv, lines, actorId, actorName)
    End Function

    ''' <summary>A constructed but never shown form never creates its handle, so its Load never
    ''' fires. Showing it (transparent, off-screen, skipping the taskbar) runs the real Load
    ''' pipeline -- which is where the stray reset lived -- then pumps once.</summary>
    Private Shared Sub ShowHidden(f As Form)
        ' Opacity 0 keeps the window invisible while still letting Show create the handle and
        ' raise Load.
        f.Opacity = 0.0
        f.ShowInTaskbar = False
        ' Without Manual start position the Location set next would be overridden by the
        ' form's default placement.
        f.StartPosition = FormStartPosition.Manual
        ' Far outside any monitor, so nothing becomes visible even before the zero opacity
        ' takes effect.
        f.Location = New Point(-6000, -6000)
        f.Show()
        ' One pump processes messages queued during Show, such as work posted with
        ' BeginInvoke, before the caller reads the grids.
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Builds an Owner guard with the licence features the gated navigation items look for, so
    ''' their forms construct instead of staying disabled.
    ''' </summary>
    Private Shared Function FullGuard(provider As IDbProvider) As AccessGuard
        Dim ctx As New LicenseContext()
        ctx.Features.Add("EXPENSES_TRACKING")
        ctx.Features.Add("REPORTS_FINANCIAL")
        ctx.Features.Add("STOCK_ISSUE_TO_JOB")
        ctx.Features.Add("JOB_COSTING_WIP")
        ctx.Deployment("allow_sqlite") = True
        ' Permissions are loaded from the database, so this must run after MigrationRunner has
        ' seeded tblMenuPermissions.
        Return New AccessGuard(New FeatureGate(ctx), PermissionChecker.Load(provider), "Owner")
    End Function

    ''' <summary>One entry in the census corpus.</summary>
    Private Structure FormCase
        ''' <summary>
        ''' Prefixes every census message for this case.
        ''' </summary>
        Public Label As String
        ''' <summary>
        ''' Deferred constructor; it may return Nothing, which CensusOne treats as a skip.
        ''' </summary>
        Public Factory As Func(Of Form)
    End Structure

End Class
