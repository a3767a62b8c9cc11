Option Strict On
Option Explicit On

''' <summary>
''' Drives the User admin through the REAL forms and the REAL SecurityService, against a real
''' migrated SQLite store — no mocks, no re-implementing form logic. Covers user create and
''' update through frmUserEdit (unique-username refusal, deactivation, full-name edit, username
''' unchanged); frmUserResetPassword (the reset forces a change at next sign-in, verified via
''' VerifyLogin); the last-active-admin deactivation guard via frmUserEdit; the named-user seat
''' gate via frmUserEdit; and the soft-lock unlock through frmUsers.
''' </summary>
Public NotInheritable Class UsersAdminTest
    Inherits TestSuiteBase

    ''' <summary>
    ''' The name returned here identifies this suite among the TestSuiteBase runs.
    ''' </summary>
    Public Overrides ReadOnly Property Name As String
        Get
            Return "UsersAdmin"
        End Get
    End Property

    Protected Overrides Sub RunChecks(ByVal provider As IDbProvider)
        ' The schema must exist before SecurityService or UserRepository touch tblUsers.
        Dim mr As New MigrationRunner(provider, Nothing) : mr.Run()
        Dim sec As New SecurityService(provider)
        Dim users As New UserRepository(provider)

        ' ============================================================
        ' Seed an acting OWNER.
        ' ============================================================
        Dim owner As AppUser = sec.CreateUser("admin1", "Admin-Pass-1", "Admin One", "Owner", False)
        ' The forms take the acting user's id as a nullable Long, so the Owner id is converted
        ' once and reused.
        Dim ownerId As System.Nullable(Of Long) = owner.UserId

        ' ============================================================
        ' 1. CREATE through the real form.
        ' ============================================================
        Using editForm As New frmUserEdit(provider, Nothing, ownerId, owner.FullName, 0)
            ' The last constructor argument selects the target user. The create legs pass 0,
            ' and the edit and reset legs pass an existing UserId.
            ShowHidden(editForm)
            ' TestBeginEdit runs before any field is set, so the form's edit mode is entered
            ' the same way the UI would enter it.
            editForm.TestBeginEdit()
            editForm.TestUsername = "cashier1"
            editForm.TestFullName = "Cash One"
            editForm.TestRole = "Cashier"
            editForm.TestTempPassword = "Temp-Pass-1"
            ' Only TestSaved and TestError are read after saving. Persistence is then
            ' confirmed separately through the repository.
            editForm.TestSave()
            Check(editForm.TestSaved, "frmUserEdit create: saved through the form")
            Check(editForm.TestError.Length = 0, "frmUserEdit create: no inline error")
        End Using

        ' The lookup is read back from the store, so it proves the form actually persisted the
        ' user, not just that it reported success.
        Dim cashier As AppUser = users.GetByUsername("cashier1")
        Check(cashier IsNot Nothing, "created user is persisted")
        Check(cashier.RoleName = "Cashier", "created user has the chosen role")

        ' A new user must change the admin-set temp password at first sign-in.
        Check(sec.VerifyLogin("cashier1", "Temp-Pass-1").MustChangePassword, _
              "a new user must change the temp password at first sign-in")

        ' Unique-username refusal — the case-variant collides with cashier1.
        Using dup As New frmUserEdit(provider, Nothing, ownerId, owner.FullName, 0)
            ShowHidden(dup)
            dup.TestBeginEdit()
            ' "CASHIER1" differs from "cashier1" only in letter case, so the refusal proves
            ' the username uniqueness rule ignores case.
            dup.TestUsername = "CASHIER1"
            dup.TestFullName = "Dupe"
            dup.TestRole = "Cashier"
            dup.TestTempPassword = "Temp-Pass-2"
            dup.TestSave()
            ' Both the not-saved flag and a non-empty inline error are required, so a silent
            ' refusal would fail.
            Check(Not dup.TestSaved, "frmUserEdit create: case-insensitive collision is refused (not saved)")
            Check(dup.TestError.Length > 0, "frmUserEdit create: collision surfaces an inline error")
        End Using

        ' A second clean user for the lock/reset leg.
        Dim locky As AppUser = sec.CreateUser("locky2", "Right-Pass-9", "Lock Two", "Cashier", False)

        ' Soft-lock locky2 via real failed sign-ins (SecurityService lockout policy).
        For i As Integer = 1 To 5
            ' Five wrong-password attempts are made and their results discarded. Only their
            ' side effect on lockout state matters.
            sec.VerifyLogin("locky2", "nope")
        Next
        ' IsLockedOut is checked using the correct password, proving the lock blocks even
        ' valid credentials.
        Check(sec.VerifyLogin("locky2", "Right-Pass-9").IsLockedOut, "locky2 is soft-locked after 5 failures")

        ' ============================================================
        ' 2. Soft-lock UNLOCK through the Unlock grid action.
        ' ============================================================
        Using listForm As New frmUsers(provider, Nothing, ownerId, owner.FullName)
            ' The list form is constructed but never shown. TestUnlock exercises the grid's
            ' unlock action directly on locky2's id.
            listForm.TestUnlock(locky.UserId)
        End Using
        ' The same correct password that was refused as locked out now has to succeed.
        Check(sec.VerifyLogin("locky2", "Right-Pass-9").Success, "unlock through frmUsers lets locky2 sign in again")

        ' ============================================================
        ' 3. RESET PASSWORD through the real form.
        ' ============================================================
        Using resetForm As New frmUserResetPassword(provider, Nothing, ownerId, owner.FullName, cashier.UserId)
            ' The reset targets cashier1, which is still active at this point, because the
            ' deactivation leg comes later.
            ShowHidden(resetForm)
            resetForm.TestTempPassword = "Reset-Pass-9"
            resetForm.TestSave()
            Check(resetForm.TestSaved, "frmUserResetPassword: reset saved through the form")
        End Using

        ' The reset password is verified through VerifyLogin, the same path sign-in uses,
        ' instead of reading the stored hash.
        Dim afterReset As LoginResult = sec.VerifyLogin("cashier1", "Reset-Pass-9")
        Check(afterReset.Success, "the admin-reset password signs in")
        ' Success and MustChangePassword must both be true: the reset password works but
        ' forces a change.
        Check(afterReset.MustChangePassword, "an admin reset forces a change at next sign-in")

        ' ============================================================
        ' 4. LAST-ACTIVE-ADMIN deactivation guard.
        ' ============================================================
        Using editForm As New frmUserEdit(provider, Nothing, ownerId, owner.FullName, owner.UserId)
            ' admin1 is the only Owner this test creates, so trying to deactivate it exercises
            ' the last-active-admin guard.
            ShowHidden(editForm)
            editForm.TestBeginEdit()
            editForm.TestActive = False
            editForm.TestSave()
            Check(Not editForm.TestSaved, "frmUserEdit: cannot deactivate the last active Owner/Administrator")
            Check(editForm.TestError.Length > 0, "frmUserEdit: last-admin guard surfaces an inline error")
        End Using
        ' The guard is also confirmed in the database, not only through the form's flags.
        Check(users.GetById(owner.UserId).IsActive, "the last owner remains active after the blocked edit")

        ' A NON-admin IS deactivatable (the hide/deactivate path, not delete).
        Using editForm As New frmUserEdit(provider, Nothing, ownerId, owner.FullName, cashier.UserId)
            ' A rename and a deactivation are combined in one save, and both are verified from
            ' the stored row afterwards.
            ShowHidden(editForm)
            editForm.TestBeginEdit()
            editForm.TestFullName = "Cash One Renamed"
            editForm.TestActive = False
            editForm.TestSave()
            Check(editForm.TestSaved, "frmUserEdit: editing a non-admin user saves")
        End Using
        ' The user is fetched by id because the row must still exist after deactivation.
        Dim afterDeact As AppUser = users.GetById(cashier.UserId)
        Check(afterDeact.FullName = "Cash One Renamed", "frmUserEdit: full name is updated")
        Check(Not afterDeact.IsActive, "frmUserEdit: the non-admin user is deactivated (hidden, not deleted)")
        ' The username stays "cashier1" after the edit, so an edit never renames the user.
        Check(afterDeact.Username = "cashier1", "frmUserEdit: the username is unchanged (no rename)")

        ' ============================================================
        ' 5. NAMED-USER SEAT gate through the create form.
        ' ============================================================
        Dim activeUsers As Integer = Convert.ToInt32(provider.ExecuteScalar( _
            "SELECT COUNT(*) FROM tblUsers WHERE IsActive = 1"))
        ' The licence limit is set to exactly the current active count, which excludes the
        ' now-inactive cashier1. One more create would exceed it: with admin1 and locky2
        ' active, a limit of 2 blocks a third.
        Dim tightCtx As New Syrara.Licensing.LicenseContext()
        tightCtx.Limits("max_named_users") = activeUsers
        ' FeatureGate.Current is shared state, so it is saved here and restored in Finally to
        ' keep the tight limit from leaking into later suites, even if the form throws.
        Dim savedGate As Syrara.Licensing.FeatureGate = Syrara.Licensing.FeatureGate.Current
        Try
            Syrara.Licensing.FeatureGate.Current = New Syrara.Licensing.FeatureGate(tightCtx)
            Using editForm As New frmUserEdit(provider, Nothing, ownerId, owner.FullName, 0)
                ShowHidden(editForm)
                editForm.TestBeginEdit()
                editForm.TestUsername = "overflow1"
                editForm.TestFullName = "Too Many"
                editForm.TestRole = "Cashier"
                editForm.TestTempPassword = "Temp-Pass-3"
                editForm.TestSave()
                Check(Not editForm.TestSaved, "frmUserEdit: the named-user seat gate refuses a create beyond the licence limit")
                Check(editForm.TestError.Length > 0, "frmUserEdit: the seat-limit refusal surfaces inline")
            End Using
        Finally
            Syrara.Licensing.FeatureGate.Current = savedGate
        End Try
        ' The refusal is confirmed in the store, since the form's flags alone cannot prove no
        ' row was written.
        Check(users.GetByUsername("overflow1") Is Nothing, "the over-limit user was not created")
    End Sub

    ''' <summary>
    ''' ShowHidden is shared by every form leg so each runs its real Show and Load path without
    ''' appearing on screen.
    ''' </summary>
    Private Shared Sub ShowHidden(ByVal f As Form)
        f.Opacity = 0
        f.ShowInTaskbar = False
        ' A Manual start position makes Windows Forms honour the off-screen Location instead
        ' of recentring the form.
        f.StartPosition = FormStartPosition.Manual
        f.Location = New Point(-6000, -6000)
        f.Show()
        ' DoEvents processes messages queued by Show before the test drives the form's test
        ' members.
        Application.DoEvents()
    End Sub

End Class
