Option Strict On
Option Explicit On

''' <summary>
''' Navigation integrity: every business module a signed-in user can sign in to MUST be
''' reachable from the navigation rail AND must actually open its REAL business form. The test
''' drives the same <see cref="ShellNavigation"/> model the rail is built from, and reasons
''' generically over it and <see cref="MenuCatalogue"/> — it keeps NO per-module dictionary, so a
''' module added to the sidebar / catalogue cannot silently fall out of the proof.
''' It asserts:
''' (1) the model is well-formed: every group has at least one module, and every gate key a rail
'''     item names is a REAL permission surface in the catalogue (no stale / typo'd nav key);
''' (2) reachability: every navigable surface key (.View / .Manage / .Run) that exists in the
'''     catalogue is mapped onto a rail item, unless it is an explicitly parked NonRailSurface;
''' (3) every rail item actually opens its REAL form through the item's own factory (a resolved
'''     and shown <see cref="Form"/>), never a self-invoked dialog.
''' </summary>
Public NotInheritable Class ShellNavigationTest
    Inherits TestSuiteBase

    ''' <summary>
    ''' The name returned here identifies this suite among the TestSuiteBase runs.
    ''' </summary>
    Public Overrides ReadOnly Property Name As String
        Get
            Return "ShellNavigation"
        End Get
    End Property

    Protected Overrides Sub RunChecks(ByVal provider As IDbProvider)
        ' The schema must exist before CreateUser and PermissionChecker.Load can read or write
        ' their tables.
        Dim mr As New MigrationRunner(provider, Nothing) : mr.Run()
        ' A real Owner user is passed into the navigation context, so form factories receive
        ' an actual signed-in identity.
        Dim owner As AppUser = (New SecurityService(provider)).CreateUser("navtester", "Pass-1234", "Nav Tester", "Owner", False)

        ' One shared navigation context for every probe, pointed at a throw-away database path.
        Dim navCtx As New ShellNavContext(provider, owner, FullAccessGuard(provider), _
                                          System.IO.Path.Combine(System.IO.Path.GetTempPath(), "navtest_" & Guid.NewGuid().ToString("N") & ".db"), _
                                          Nothing, Nothing)

        ' The rail model is read directly, the same list the sidebar is built from, so every
        ' group and item it returns is probed below.
        Dim groups As List(Of ShellNavGroup) = ShellNavigation.Groups()
        Check(groups.Count > 0, "shell nav: the rail model has groups")

        ' (1) well-formedness + the set of gate keys the rail reaches + the reachable forms.
        Dim reachableGates As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' Form types are collected so later checks can test for a specific form class, not
        ' only for a permission key.
        Dim reachableTypes As New HashSet(Of Type)
        For Each g As ShellNavGroup In groups
            ' A group's own PermissionKey also counts as reachable, alongside every item gate
            ' key added below.
            reachableGates.Add(g.PermissionKey)
            ' An empty group fails here, but its PermissionKey is still added to the reachable
            ' set above.
            Check(g.Items.Count > 0, "shell nav: group '" & g.Title & "' has at least one module (no empty placeholder group)")
            For Each it As ShellNavItem In g.Items
                For Each gate As String In it.GateKeys
                    reachableGates.Add(gate)
                Next
                ' Opens a REAL form — recording the reached Form type so the user-admin type
                ' check below sees whether the Users module is rail-reachable.
                CheckOpensAForm(g, it, navCtx, reachableTypes)
            Next
        Next

        ' Every reachable gate key must be a REAL catalogue permission surface (no stale key).
        Dim allKeys As New HashSet(Of String)(MenuCatalogue.AllKeys(), StringComparer.OrdinalIgnoreCase)
        ' The sets use OrdinalIgnoreCase, so a nav key differing from the catalogue only by
        ' letter case passes this check.
        For Each gate As String In reachableGates
            Check(allKeys.Contains(gate), "shell nav: gate key '" & gate & "' exists in MenuCatalogue (no typo/stale nav key)")
        Next

        ' (2) REACHABILITY: every navigable surface key must be on the rail, OR be an explicitly
        '     parked NonRailSurface exclusion.
        Dim parked As Dictionary(Of String, String) = ShellNavigation.NonRailSurfaces()
        ' Only catalogue keys that IsSurfaceKey accepts and that are not parked must be
        ' reachable. Other suffixes are never demanded on the rail.
        For Each k As String In MenuCatalogue.AllKeys()
            If IsSurfaceKey(k) AndAlso Not parked.ContainsKey(k) Then
                Check(reachableGates.Contains(k), "shell nav: navigable surface '" & k & "' is reachable from the rail (ORPHANED gated surface if not)")
            End If
        Next

        ' The parked exclusions must be REAL surfaces — and NOT actually reachable (a stale
        ' exclusion that is already mapped would be a masking bug too).
        For Each kv As KeyValuePair(Of String, String) In parked
            ' A parked entry must itself be a catalogue surface key, so a typo in the
            ' exclusion list cannot silently exempt nothing.
            Check(allKeys.Contains(kv.Key) AndAlso IsSurfaceKey(kv.Key), "shell nav: NonRailSurface '" & kv.Key & "' is a real surface key in MenuCatalogue")
            ' A key that is both parked and reachable fails here, which keeps the exclusion
            ' list limited to surfaces that truly have no rail item.
            Check(Not reachableGates.Contains(kv.Key), "shell nav: NonRailSurface '" & kv.Key & "' is genuinely not rail-mapped (remove the stale exclusion otherwise)")
        Next

        ' The operational modules MUST stay rail-reachable and out of the exclusion list.
        For Each must As String In ShellNavigation.MustHaveOwnForm()
            ' Each must-have surface has to pass both checks, being reachable and not parked,
            ' so adding it to NonRailSurfaces cannot hide a missing rail item.
            Check(reachableGates.Contains(must), "shell nav: must-have-a-form surface '" & must & "' is rail-reachable")
            Check(Not parked.ContainsKey(must), "shell nav: must-have-a-form surface '" & must & "' is NOT parked in NonRailSurfaces")
        Next

        ' TYPE-reachability: user administration must be reachable as an actual frmUsers.
        Check(reachableTypes.Contains(GetType(frmUsers)), "shell nav: user administration (frmUsers) is rail-reachable, not just the permission matrix")
    End Sub

    ''' <summary>
    ''' Asserts one module OPENS ITS REAL business form: resolve it through the item's own
    ''' factory, show it hidden, then close and dispose (NO self-invoked dialog, NO ShowDialog).
    ''' </summary>
    Private Sub CheckOpensAForm(ByVal g As ShellNavGroup, ByVal it As ShellNavItem, _
                                ByVal ctx As ShellNavContext, ByVal reachableTypes As HashSet(Of Type))
        ' The form is declared outside the Try so Finally can dispose whatever the factory
        ' returned, even if Show or Close threw.
        Dim form As Form = Nothing
        Dim ok As Boolean = False
        ' On failure, perr carries the exception type and message into the check text. It
        ' stays empty when the factory simply returns Nothing.
        Dim perr As String = ""
        Try
            ' The item's own factory is invoked with the shared context, so it is exactly the
            ' rail's construction path that is tested.
            form = it.Factory.Invoke(ctx)
            ' A Nothing result leaves ok False, so the module is reported as not opening a
            ' form, and no type is recorded.
            If form IsNot Nothing Then
                ' The type is recorded before Show, so a form that is constructed but then
                ' throws while showing still counts as type-reachable.
                reachableTypes.Add(form.GetType())
                ' Opacity 0 and no taskbar entry keep the probe invisible while still running
                ' the real Show path and its Load handler.
                form.Opacity = 0
                form.ShowInTaskbar = False
                form.Show()
                ' DoEvents pumps the queued messages, such as a posted Shown event, so those
                ' handlers run before the form is closed.
                Application.DoEvents()
                form.Close()
                ok = True
            End If
        Catch ex As Exception
            perr = " [" & ex.GetType().Name & ": " & ex.Message & "]"
        Finally
            ' A Dispose failure is swallowed so it cannot replace the outcome already recorded
            ' in ok and perr.
            Try
                If form IsNot Nothing Then
                    form.Dispose()
                End If
            Catch
            End Try
        End Try
        ' The label text includes the group and item, so a failing module can be identified
        ' from the message alone.
        Check(ok, "shell nav: '" & g.Title & " / " & it.Label & "' opens a real Form" & perr)
    End Sub

    Private Shared Function IsSurfaceKey(ByVal k As String) As Boolean
        ' The suffix match is Ordinal, so it is case-sensitive even though the key sets
        ' compare case-insensitively. For example, "Jobs.view" would not count as a surface.
        Return k.EndsWith(".View", StringComparison.Ordinal) _
            OrElse k.EndsWith(".Manage", StringComparison.Ordinal) _
            OrElse k.EndsWith(".Run", StringComparison.Ordinal)
    End Function

    ''' <summary>A permissive gate (full-feature context) so the AccessGuard never trims a
    ''' probed module — the probe is a navigability check, not a feature-gating check.</summary>
    Private Shared Function FullAccessGuard(ByVal provider As IDbProvider) As WorkshopLedgerPro.Licensing.AccessGuard
        ' Four features are enabled, and all three deployment flags are set, so licensing
        ' cannot hide any module under test.
        Dim ctx As New Syrara.Licensing.LicenseContext()
        ctx.Features.Add("EXPENSES_TRACKING")
        ctx.Features.Add("REPORTS_FINANCIAL")
        ctx.Features.Add("STOCK_ISSUE_TO_JOB")
        ctx.Features.Add("JOB_COSTING_WIP")
        ctx.Deployment("allow_sqlite") = True
        ctx.Deployment("allow_sqlserver") = True
        ctx.Deployment("allow_lan_mode") = True
        ' The guard combines that feature gate with permissions loaded from the migrated
        ' database under the Owner role.
        Return New WorkshopLedgerPro.Licensing.AccessGuard(New Syrara.Licensing.FeatureGate(ctx), PermissionChecker.Load(provider), "Owner")
    End Function

End Class
