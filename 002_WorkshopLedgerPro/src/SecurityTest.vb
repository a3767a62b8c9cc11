''' <summary>Proves password hashing, login lockout and forced password change.</summary>
Public NotInheritable Class SecurityTest
    Inherits TestSuiteBase

    Public Overrides ReadOnly Property Name As String
        Get
            Return "Security"
        End Get
    End Property

    ''' <summary>
    ''' All users live in the same database for the whole method, so each one gets its own user
    ''' name.
    ''' </summary>
    Protected Overrides Sub RunChecks(provider As IDbProvider)
        Call (New MigrationRunner(provider, Nothing)).Run()
        Dim security As New SecurityService(provider)

        ' The final False leaves the must-change flag off, in contrast to the firstrun user at
        ' the end created with True.
        Dim owner As AppUser = security.CreateUser("owner", "Correct-Horse-1", "The Owner", "Owner", False)
        Check(owner.UserId > 0, "CreateUser returns a persisted identity")
        ' This only shows the stored hash differs from the input; the salt check and the
        ' two-user comparison below cover salting.
        Check(owner.PasswordHash <> "Correct-Horse-1", "password is not stored in plaintext")
        Check(Not String.IsNullOrEmpty(owner.PasswordSalt), "a per-user salt is stored")

        ' Two users with the same password get different hashes (unique salt).
        Dim other As AppUser = security.CreateUser("owner2", "Correct-Horse-1", "Owner Two", "Owner", False)
        ' Same password for two users: differing hashes show the per-user salt enters the
        ' hash.
        Check(other.PasswordHash <> owner.PasswordHash, "same password + different salt -> different hash")

        Check(security.VerifyLogin("owner", "Correct-Horse-1").Success, "correct password logs in")
        Check(Not security.VerifyLogin("owner", "wrong").Success, "wrong password is rejected")
        ' An unknown name must fail like a bad password rather than throw.
        Check(Not security.VerifyLogin("ghost", "whatever").Success, "unknown user is rejected")

        ' Lockout: five consecutive failures lock the account, even on a subsequent correct attempt.
        security.CreateUser("locky", "Right-Pass-9", "Lock Test", "Cashier", False)
        ' The results of these five failed attempts are ignored; only the lockout state they
        ' leave matters.
        For i As Integer = 1 To 5
            security.VerifyLogin("locky", "nope")
        Next
        ' The correct password after the lockout must still fail and report IsLockedOut, so a
        ' right password does not lift the lock.
        Dim locked As LoginResult = security.VerifyLogin("locky", "Right-Pass-9")
        Check(Not locked.Success AndAlso locked.IsLockedOut, "5 failures lock the account even with the correct password")
        ' Once the lock has run out, one more mistake starts a new count instead of relocking.
        provider.ExecuteNonQuery("UPDATE tblUsers SET LockedUntil = @a WHERE Username = @b",
                                 DateTime.UtcNow.AddMinutes(-1).ToString("o"), "locky")
        Check(Not security.VerifyLogin("locky", "nope").IsLockedOut, "one wrong password after the lock has expired does not relock the account")

        ' Change password: wrong old password refused, correct old password accepted, new password works.
        Dim changer As AppUser = security.CreateUser("changer", "Old-Pass-1", "Change Test", "Manager", False)
        ' ChangePassword reports a wrong old password as False instead of throwing; this
        ' refused attempt must leave the old password valid for the next line.
        Check(Not security.ChangePassword(changer.UserId, "not-the-old", "New-Pass-2"), "change is refused when the old password is wrong")
        Check(security.ChangePassword(changer.UserId, "Old-Pass-1", "New-Pass-2"), "change succeeds with the correct old password")
        Check(security.VerifyLogin("changer", "New-Pass-2").Success, "the new password logs in after change")
        ' Shows the change replaced the old credential rather than adding a second valid
        ' password.
        Check(Not security.VerifyLogin("changer", "Old-Pass-1").Success, "the old password no longer works")

        ' Reset: an admin-set password forces a change at next login.
        Dim resetee As AppUser = security.CreateUser("resetme", "Temp-Pass-1", "Reset Test", "Storekeeper", False)
        ' ResetPassword takes no old password; the login that follows must succeed yet carry
        ' MustChangePassword.
        security.ResetPassword(resetee.UserId, "Admin-Set-3")
        Dim resetLogin As LoginResult = security.VerifyLogin("resetme", "Admin-Set-3")
        Check(resetLogin.Success, "the admin-set password logs in")
        Check(resetLogin.MustChangePassword, "an admin reset forces a password change on next login")

        ' First-run: a must-change user.
        security.CreateUser("firstrun", "Boot-Pass-1", "First Run", "Owner", True)
        ' The flag set at creation surfaces on the first successful login.
        Check(security.VerifyLogin("firstrun", "Boot-Pass-1").MustChangePassword, "MustChangePassword flag surfaces at login")
    End Sub

End Class
