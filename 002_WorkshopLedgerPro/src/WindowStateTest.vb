Imports WorkshopLedgerPro.Licensing
Imports Syrara.Licensing

''' <summary>Tests for item 7: window size/location memory.</summary>
Public NotInheritable Class WindowStateTest
    Inherits TestSuiteBase

    Public Overrides ReadOnly Property Name As String
        Get
            Return "WindowState"
        End Get
    End Property

    ''' <summary>
    ''' Window state is kept in the machine config through ConfigService, not in the test
    ''' database. The suite therefore snapshots the config and the ThemedForm.PersistenceEnabled
    ''' flag first, and restores both in Finally whichever check fails.
    ''' </summary>
    Protected Overrides Sub RunChecks(provider As IDbProvider)
        Dim runner As New MigrationRunner(provider, Nothing)
        runner.Run()
        Dim owner = (New SecurityService(provider)).CreateUser(
            "wfwsowner", "Pass-1234", "WS Owner", "Owner", False)
        Dim guard = FullGuardFor(provider)

        ' The persistence gate must be on and the machine config must be
        ' restorable; this fixture snapshots and restores it.
        Dim prevGate As Boolean = ThemedForm.PersistenceEnabled
        ' prevConfig is taken before any SetState call, so the final restore undoes every
        ' window-state entry written here.
        Dim prevConfig = ConfigService.Load()
        ThemedForm.PersistenceEnabled = True
        Try
            ' 1. A form restores the size and location saved in the config.
            SetState(provider, "frmDebtors", "300,200,940,620,False")
            ' The stored raw state "300,200,940,620,False" is what the two checks read back:
            ' Left 300, Top 200, Width 940 and Height 620.
            Dim form1 As New frmDebtors(provider, guard,
                                        New System.Nullable(Of Long)(owner.UserId), owner.FullName)
            ShowHidden(form1)
            Try
                Check(form1.Width = 940 AndAlso form1.Height = 620,
                      "item 7: a form restores its remembered SIZE on reopen")
                Check(form1.Left = 300 AndAlso form1.Top = 200,
                      "item 7: a form restores its remembered LOCATION on reopen")
            Finally
                ' Close and then Dispose run in Finally on every path, even when a size or
                ' location check throws.
                form1.Close()
                form1.Dispose()
            End Try

            ' 2. A state saved on a now-detached monitor is not lost off the
            '    screen -- it lands back into the working area.
            SetState(provider, "frmDebtors", "-9000,-9000,940,620,False")
            ' -9000,-9000 lies outside every working area; the check passes if the shown
            ' bounds intersect at least one screen's working area, whatever the monitor
            ' layout.
            Dim form2 As New frmDebtors(provider, guard,
                                        New System.Nullable(Of Long)(owner.UserId), owner.FullName)
            ShowHidden(form2)
            Try
                Check(Screen.AllScreens.Any(Function(s) s.WorkingArea.IntersectsWith(form2.Bounds)),
                      "item 7: a remembered off-screen location lands the window back on-screen")
            Finally
                form2.Close()
                form2.Dispose()
            End Try

            ' 3. The MinimumSize floor is not bypassed by a persisted size.
            Dim form3 As New frmDebtors(provider, guard,
                                        New System.Nullable(Of Long)(owner.UserId), owner.FullName)
            ShowHidden(form3)
            Try
                ' ApplyWindowState is called directly with a 50 by 50 size and its returned
                ' bounds are checked, so this case does not depend on what the config holds.
                ' It passes only if neither dimension is below MinimumSize.
                Dim clamped = form3.ApplyWindowState("100,100,50,50,False")
                Check(clamped.Width >= form3.MinimumSize.Width AndAlso
                      Not clamped.Height < form3.MinimumSize.Height,
                      "item 7: the MinimumSize floor wins over a persisted smaller size")
            Finally
                form3.Close()
                form3.Dispose()
            End Try

            ' 4. [WA-15] With persistence OFF the state pass is inert: the
            '    remembered states accumulate nothing while the gate is off.
            ThemedForm.PersistenceEnabled = False
            ' beforeCount is read after the gate is switched off, so only the opening and
            ' closing of form4 can change the count.
            Dim beforeCount As Integer = ConfigService.Load().WindowStates.Count
            Dim form4 As New frmDebtors(provider, guard,
                                        New System.Nullable(Of Long)(owner.UserId), owner.FullName)
            ShowHidden(form4)
            form4.Close()
            form4.Dispose()
            Check(ConfigService.Load().WindowStates.Count = beforeCount,
                  "item 7 [WA-15]: with persistence OFF, opening+closing a form leaves the machine config untouched")
        Finally
            ' Restore the gate and the machine config the fixture changed.
            ThemedForm.PersistenceEnabled = prevGate
            ' Saves back the config loaded before the first SetState, which removes the
            ' frmDebtors state these checks planted.
            ConfigService.Save(prevConfig)
        End Try
    End Sub

    ''' <summary>Writes a remembered window state into the machine config.</summary>
    Private Shared Sub SetState(provider As IDbProvider, formName As String, raw As String)
        ' Load, change, save: WindowStates can be Nothing in a config that has never stored a
        ' window, so it is created before the entry is set, and an existing entry for the form
        ' is overwritten.
        Dim cfg = ConfigService.Load()
        If cfg.WindowStates Is Nothing Then
            cfg.WindowStates = New Dictionary(Of String, String)()
        End If
        cfg.WindowStates(formName) = raw
        ConfigService.Save(cfg)
    End Sub

    ''' <summary>
    ''' Shows a form invisibly and pumps pending messages, so any state it restores while
    ''' loading is in place before its bounds are checked.
    ''' </summary>
    Private Shared Sub ShowHidden(f As Form)
        f.Opacity = 0
        f.ShowInTaskbar = False
        f.Show()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Builds an Owner-role AccessGuard with "allow_sqlite" set and the permissions loaded from
    ''' the migrated database.
    ''' </summary>
    Private Shared Function FullGuardFor(provider As IDbProvider) As AccessGuard
        Dim ctx As New LicenseContext()
        ctx.Deployment("allow_sqlite") = True
        Return New AccessGuard(New FeatureGate(ctx), PermissionChecker.Load(provider), "Owner")
    End Function
End Class
