Imports System.IO
Imports Syrara.Licensing
Imports WorkshopLedgerPro.Licensing

''' <summary>
''' Test suite whose RunChecks builds the screenshot registry against a freshly migrated database
''' and checks it two ways. Live comparisons tie the nav and wizard shot counts to the navigation
''' table and the wizard itself. Fixed constants pin every category and the total, and name checks
''' require specific licence screens.
''' </summary>
Public NotInheritable Class ScreenshotRegistryTest
    Inherits TestSuiteBase

    ''' <summary>The exact size each category of @Sheet docx must be. A
    ''' deliberately ADDED form -- nav tab, dialog, wizard step, dashboard -- must
    ''' make the matching count BREAK these, so the maintainer is forced to
    ''' regenerate the three sheets: without that the published UAT dossier quietly
    ''' under-states one surface and a reviewer can assume that screen was tested
    ''' when it was never reviewed. The cost of an unreviewed screenshot shipping is
    ''' exactly the one this whole work item exists to kill. A count MOVING is not a
    ''' problem by itself; a count moving SILENTLY is.</summary>
    Private Const ExpectedShellShots As Integer = 1
    ''' <summary>
    ''' Once the live comparison of navCount against the navigation table passes, this constant also
    ''' pins that table at 21 entries, so adding a nav form fails one of the two checks.
    ''' </summary>
    Private Const ExpectedNavForms As Integer = 21
    ''' <summary>
    ''' Dialogs have no live source in this test, so this constant is the only check on the dialog
    ''' count.
    ''' </summary>
    Private Const ExpectedDialogShots As Integer = 34
    ''' <summary>
    ''' Like the nav constant, this also pins the wizard's own TestStepCount at 8 through the live
    ''' wizard comparison.
    ''' </summary>
    Private Const ExpectedWizardSteps As Integer = 8
    ''' <summary>
    ''' Equals 1 + 21 + 34 + 8 = 64, so raising any category constant means raising this one by the
    ''' same amount, or the total check fails.
    ''' </summary>
    Private Const ExpectedTotal As Integer = 64

    ''' <summary>
    ''' Fixed label for this suite, returned regardless of provider or state.
    ''' </summary>
    Public Overrides ReadOnly Property Name As String
        Get
            Return "ScreenshotRegistry"
        End Get
    End Property

    ''' <summary>WA-11. The screenshot run only means something if it reaches EVERY tab,
    ''' not the last few by luck: the pre-existing Screenshots harness re-walked
    ''' `SettingsTabHost.tabGroup.Controls` HIGHEST z-index first while only
    ''' BringToFront'ing the leading (LHS) nav tabs -- so the visual order was the
    ''' REVERSE of the documented LHS order and the first trailing-Visible=False
    ''' groups moved beyond the host's visible area. Five real screens
    ''' (Invoice/Receive Goods Addresses, Audit Trail, Bulk Post &amp; Revalue,
    ''' General Ledger, Dormant Clients) had never been captured; every GENERATED
    ''' .docx quietly over-stated UAT coverage.
    '''
    ''' The harness now captures from `ShellNavigation.Groups()` -- the same table the
    ''' shell renders and a new form is added to. So that can never
    ''' happen again IF this test keeps holding, and if this test FAILS the UAT
    ''' dossier WILL under-state one surface all over again: that is the exact
    ''' silent screen-shipped-unreviewed event this whole work item exists to kill.
    ''' (WA-11: the registry count is the barrier.)</summary>
    Protected Overrides Sub RunChecks(provider As IDbProvider)
        ' Migrations run first, so the tables that CreateUser, PermissionChecker.Load and the
        ' registry read all exist before they are used.
        Call New MigrationRunner(provider, Nothing).Run()
        Dim sec As New SecurityService(provider)
        ' The user is created with the "Owner" role, matching the role string FullGuard passes to
        ' AccessGuard, so the registry is built as one consistent owner.
        Dim owner As AppUser = sec.CreateUser("shotowner", "Pass-1234", "Shot Owner", "Owner", False)
        ' Built after the owner exists, so the permissions loaded into the guard come from the
        ' migrated database this run just populated.
        Dim guard As AccessGuard = FullGuard(provider)
        ' The database path gets a fresh GUID in "N" form (32 hex digits, no hyphens), so repeated
        ' runs never share a name. The CType gives Nothing the LicenseContext type, so overload
        ' resolution sees a LicenseContext argument rather than an untyped Nothing.
        Dim navCtx As ShellNavContext = New ShellNavContext(provider, owner, guard,
                                                            Path.Combine(Path.GetTempPath(), "shot_" & System.Guid.NewGuid().ToString("N") & ".db"),
                                                            New FeatureGate(CType(Nothing, LicenseContext)), Nothing)

        ' The registry is built from the same provider, owner, guard and nav context set up above,
        ' so every count below describes this one configuration.
        Dim registry As List(Of ScreenshotHarness.Shot) = ScreenshotHarness.BuildRegistry(provider, owner, guard, navCtx)
        ' Each category string must match exactly what the harness assigns; "shell", "nav",
        ' "dialog" and "wizard" are the only four the sum check below accepts.
        Dim shellCount As Integer = ScreenshotHarness.CategoryCount(registry, "shell")
        Dim navCount As Integer = ScreenshotHarness.CategoryCount(registry, "nav")
        Dim dialogCount As Integer = ScreenshotHarness.CategoryCount(registry, "dialog")
        Dim wizardCount As Integer = ScreenshotHarness.CategoryCount(registry, "wizard")

        ' The navigation table is the authority: every entry the shell has is a
        ' screen a reviewer can land on, so every entry must be covered.
        Dim navEntries As Integer = 0
        ' Items from every group are added together. For example, groups holding 5, 10 and 6 items
        ' give 21, which also satisfies ExpectedNavForms.
        For Each navGroup As ShellNavGroup In ShellNavigation.Groups()
            navEntries += navGroup.Items.Count
        Next

        ' The wizard's step count belongs to the wizard -- the harness captures each
        ' step, so the count is the wizard's, not a copied constant in a test.
        Dim wizardSteps As Integer
        ' The form is built on a new default AppConfig, and the Using block disposes it as soon as
        ' the step count has been read.
        Using wizard As New frmSetupWizard(New AppConfig())
            wizardSteps = wizard.TestStepCount()
        End Using

        ' The nav/wizard assertions compare LIVE counts to the live table/wizard, so
        ' they fail the build by themselves the moment a tab is added -- no toothless
        ' constant needed.
        Check(navCount = navEntries,
              "[WA-11] screenshot 'nav' shots (" & navCount & ") == ShellNavigation forms (" & navEntries & ")")
        ' Together with the ExpectedWizardSteps check, this fails if either the harness skips a
        ' step or the wizard gains or loses one.
        Check(wizardCount = wizardSteps,
              "[WA-11] screenshot 'wizard' shots (" & wizardCount & ") == wizard step count (" & wizardSteps & ")")

        ' Exactly one shot may carry the shell category, so a second shell capture fails here
        ' rather than being counted as extra coverage.
        Check(shellCount = ExpectedShellShots,
              "[WA-11] exactly one shell-home shot (was " & shellCount & ")")
        ' The failure message names the order a maintainer must follow: add the entry, regenerate
        ' the sheet, then update the constant.
        Check(navCount = ExpectedNavForms,
              "[WA-11] ShellNavigation form count is " & ExpectedNavForms & " (was " & navCount & "): add the nav entry + regenerate the sheet, then bump the constant")
        Check(dialogCount = ExpectedDialogShots,
              "[WA-11] dialog registry count is " & ExpectedDialogShots & " (was " & dialogCount & "): register the dialog + regenerate the sheet, then bump the constant")
        ' Because wizardCount was already compared to the live step count, a failure here alone
        ' means the wizard itself changed size.
        Check(wizardCount = ExpectedWizardSteps,
              "[WA-11] wizard step count is " & ExpectedWizardSteps & " (was " & wizardCount & "): per-step capture covers it -- regenerate the sheet, then bump the constant")
        ' Checks the whole list, so a shot under a category outside the four, or any miscount,
        ' shows up as a mismatch with 64.
        Check(registry.Count = ExpectedTotal,
              "[WA-11] total registered surfaces is " & ExpectedTotal & " (was " & registry.Count & ")")

        ' Every registered shot carries one of the known categories -- the deck can
        ' only file a surface under a category that reads.
        Check(registry.Count = shellCount + navCount + dialogCount + wizardCount,
              "[WA-11] every registered shot carries a known category")

        ' The Recovery-Key reprint modal is opened from the Settings screen rather
        ' than standalone, but it IS a reviewable screen: it shows one recovery key
        ' for an account and tells a sceptical user WHY we only show one key, ever.
        ' A surface the licence flows launch is registered on its own -- a dialog
        ' that only reads as correct after a person clicked through to it was never
        ' reviewed.
        Check(registry.Any(Function(s As ScreenshotHarness.Shot) s.Category = "dialog" AndAlso s.Name.Contains("Recovery Key")),
              "[WA-11] the Recovery-Key reprint dialog (frmSettings opens it) is registered")
        ' String.Contains is an ordinal, case-sensitive match, so the shot name must contain
        ' "Recovery Key" with exactly this capitalisation. The category filter keeps the dialog
        ' shot from satisfying this wizard check.
        Check(registry.Any(Function(s As ScreenshotHarness.Shot) s.Category = "wizard" AndAlso s.Name.Contains("Recovery Key")),
              "[WA-11] the wizard Recovery-Key step is registered (covered by the per-step capture)")

        ' The single-PC deactivation is BUILT but had NO caller until the reviewed
        ' Deactivate-licence flow on Settings launched it (frmDeactivateLicence).
        ' The product promises "a dealer replacing a losing machine" -- a promise
        ' with no visible button behind it. A surface the promised flow launches
        ' is registered.
        ' PC deactivation now has a REVIEWED surface of its own, launched from
        ' Settings' Licence tab (frmDeactivateLicence). Both
        ' branches are registered: the single-PC confirmation and an
        ' automatic networked run's local-only note.
        Check(registry.Any(Function(s As ScreenshotHarness.Shot) s.Category = "dialog" AndAlso s.Name.Contains("Deactivate licence (single PC)")),
              "[WA-11] the single-PC deactivation confirmation is registered")
        ' Each deactivation branch needs its own dialog shot: a name matching only the single-PC
        ' text does not satisfy this check.
        Check(registry.Any(Function(s As ScreenshotHarness.Shot) s.Category = "dialog" AndAlso s.Name.Contains("Deactivate licence (networked refusal)")),
              "[WA-11] the networked-refusal deactivation surface is registered (a refusal is a reviewable surface too)")

        ' The startup licence gate is the very first screen a clean-machine
        ' customer meets.
        Check(registry.Any(Function(s As ScreenshotHarness.Shot) s.Category = "dialog" AndAlso s.Name.Contains("Activation (startup gate)")),
              "[WA-11] the startup licence gate is registered (the first screen a clean-machine customer meets)")

        ' The mid-session apply-licence surface shares the activation dialog's
        ' .Designer (the same controls, different wording), so one window's
        ' geometry cannot drift onto the other; both are reviewed surfaces on
        ' their own. A licence that does not apply must not degrade the running
        ' safe mode into something no screen shows -- the dialog staying put,
        ' painted uncovered, on its ENTRY screen is what PROVES that: the safe
        ' mode is still showing, fully painted, and the door to real work is
        ' still shut.
        Check(registry.Any(Function(s As ScreenshotHarness.Shot) s.Category = "dialog" AndAlso s.Name.Contains("Apply new licence (in-app)")),
              "[WA-11] the mid-session apply-licence surface is registered (same controls, different wording)")

        ' "Replace licence" is behind a read-ONLY toggle and only says "Replace
        ' licence" when the dealer has deliberately switched it on. The
        ' switched-on pair -- the entry screen with the toggle on, and the
        ' confirmation telling the dealer, before typing, what a replacement
        ' DOES to the customer and their work -- is PRODUCTION behaviour: a
        ' dialog that changes a money setting in a customer's hands is reviewed
        ' in both its safe and its switched-on form, not in the first.
        Check(registry.Any(Function(s As ScreenshotHarness.Shot) s.Category = "dialog" AndAlso s.Name.Contains("Replace licence (confirm)")),
              "[WA-11] the replace-licence confirmation is registered (it states the whole consequence)")
        ' A refusal is a surface too: even a switched-on replacement that will
        ' not fit must leave the activation dialog's own words and controls
        ' visible, fully painted, with only the note grown -- never clip a
        ' control the dealer needs to click Cancel.
        Check(registry.Any(Function(s As ScreenshotHarness.Shot) s.Category = "dialog" AndAlso s.Name.Contains("Replace licence (networked refusal)")),
              "[WA-11] the replace-licence refusal is registered (a refusal is a reviewable surface too)")
    End Sub

    ''' <summary>
    ''' Builds a guard whose licence context grants four named features and both database
    ''' deployments, with permissions loaded from the given provider. The registry is therefore
    ''' built with those features switched on.
    ''' </summary>
    Private Shared Function FullGuard(provider As IDbProvider) As AccessGuard
        Dim ctx As New LicenseContext()
        ctx.Features.Add("EXPENSES_TRACKING")
        ctx.Features.Add("REPORTS_FINANCIAL")
        ctx.Features.Add("STOCK_ISSUE_TO_JOB")
        ctx.Features.Add("JOB_COSTING_WIP")
        ' Both deployment flags are set, so neither database type is excluded from the context
        ' this guard carries.
        ctx.Deployment("allow_sqlite") = True
        ctx.Deployment("allow_sqlserver") = True
        ' The role passed here is "Owner", the same role given to the user created in RunChecks.
        Return New AccessGuard(New FeatureGate(ctx), PermissionChecker.Load(provider), "Owner")
    End Function

End Class
