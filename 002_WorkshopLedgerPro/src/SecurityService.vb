Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' PBKDF2-SHA256 password hashing and login verification with lockout.
''' Produces an <see cref="AppUser"/>. Hashing scheme: 100 000 iterations,
''' 32-byte hash, 16-byte salt, all stored as Base64.
''' </summary>
Public Class SecurityService

    ''' <summary>
    ''' New and reset passwords always use this count; each user's stored HashIterations is what
    ''' verification uses, so hashes made with another count still verify.
    ''' </summary>
    Public Const DefaultIterations As Integer = 100000
    Private Const SaltBytes As Integer = 16
    Private Const HashBytes As Integer = 32

    ''' <summary>
    ''' Compared with the failure count after it is incremented, so the fifth straight failure
    ''' (count reaching 5) locks the account.
    ''' </summary>
    Public Const MaxFailedAttempts As Integer = 5
    Public Const LockoutMinutes As Integer = 15

    ''' <summary>
    ''' Used only to build the UserLimitService in CreateUser; the repositories get the same
    ''' provider.
    ''' </summary>
    Private ReadOnly _db As IDbProvider
    Private ReadOnly _users As UserRepository
    Private ReadOnly _audit As AuditRepository

    Public Sub New(provider As IDbProvider)
        _db = provider
        _users = New UserRepository(provider)
        _audit = New AuditRepository(provider)
    End Sub

    ' --- hashing --------------------------------------------------------------

    Private Shared Function ComputeHash(password As String, saltB64 As String, iterations As Integer) As String
        ' The salt is stored as Base64; FromBase64String throws on a malformed stored salt.
        Dim salt = Convert.FromBase64String(saltB64)
        ' PBKDF2 over SHA-256 produces 32 bytes, which encode to a 44-character Base64 string.
        Using pbkdf2 As New Rfc2898DeriveBytes(password, salt, iterations, HashAlgorithmName.SHA256)
            Return Convert.ToBase64String(pbkdf2.GetBytes(HashBytes))
        End Using
    End Function

    Private Shared Function NewSaltB64() As String
        ' A VB array bound is the upper index, so SaltBytes - 1 gives a 16-byte array.
        Dim salt(SaltBytes - 1) As Byte
        Using rng = RandomNumberGenerator.Create()
            rng.GetBytes(salt)
        End Using
        Return Convert.ToBase64String(salt)
    End Function

    ''' <summary>Length-independent string comparison to minimise timing leakage.</summary>
    Private Shared Function FixedEquals(a As String, b As String) As Boolean
        If a Is Nothing OrElse b Is Nothing Then Return False
        ' Both inputs are Base64 text, so ASCII encoding keeps every character. The length
        ' difference is folded in with Xor and shorter input is padded with 0, so the loop always
        ' covers the longer length. For example, "AB" against "AB=" starts v0 at 2 Xor 3 = 1 and
        ' returns False.
        Dim ab = Encoding.ASCII.GetBytes(a)
        Dim bb = Encoding.ASCII.GetBytes(b)
        Dim v0 = ab.Length Xor bb.Length
        For i = 0 To Math.Max(ab.Length, bb.Length) - 1
            Dim ca = If(i < ab.Length, CInt(ab(i)), 0)
            Dim cb = If(i < bb.Length, CInt(bb(i)), 0)
            v0 = v0 Or (ca Xor cb)
        Next
        Return v0 = 0
    End Function

    ' --- user management ------------------------------------------------------

    ''' <summary>
    ''' Create a new login account, hashing its password. The account is NOT
    ''' created if the shop's user limit would be exceeded, nor if the username
    ''' collides (case-insensitively) with an existing account. Returns the new
    ''' user.
    ''' </summary>
    Public Function CreateUser(username As String, password As String, fullName As String,
                               roleName As String, mustChangePassword As Boolean) As AppUser
        ' Licence gating.
        Dim limit = New UserLimitService(_db, Nothing)
        ' This check runs before the duplicate check, hashing or insert, so if it throws nothing
        ' is written.
        limit.EnsureCanCreateNamedUser()

        ' Case-insensitive duplicate check. VerifyLogin resolves a login via the
        ' SAME GetByUsername lookup, so no two usernames may differ only by case.
        Dim existing = _users.GetByUsername(username)
        If existing IsNot Nothing Then
            Throw New InvalidOperationException(
                "A user named '" & existing.Username & "' already exists (usernames are " &
                "case-insensitive). Choose a different username.")
        End If

        ' Every account gets its own fresh salt, so equal passwords give different stored hashes.
        Dim salt = NewSaltB64()
        Dim user As New AppUser With {
            .Username = username,
            .PasswordSalt = salt,
            .PasswordHash = ComputeHash(password, salt, DefaultIterations),
            .HashIterations = DefaultIterations,
            .FullName = fullName,
            .RoleName = roleName,
            .IsActive = True,
            .FailedLoginCount = 0,
            .MustChangePassword = mustChangePassword
        }
        _users.Insert(user)
        Return user
    End Function

    ''' <summary>
    ''' The checks run in this order: unknown user, disabled account, active lock, then the
    ''' password. Only the password step changes the failure counter.
    ''' </summary>
    Public Function VerifyLogin(username As String, password As String) As LoginResult
        Dim user = _users.GetByUsername(username)

        If user Is Nothing Then
            ' An unknown username is audited with no id and gets the same message as a wrong
            ' password, so the reply does not reveal which usernames exist.
            _audit.LogLoginFailure(username, Nothing)
            Return New LoginResult With {.Success = False, .Message = "Invalid username or password."}
        End If

        ' A disabled account is rejected before the lock and password checks, so its failure count
        ' never changes.
        If Not user.IsActive Then
            _audit.LogLoginFailure(user.Username, user.UserId)
            Return New LoginResult With {.Success = False, .Message = "This account is disabled. Contact an administrator."}
        End If

        ' Locked-out check.
        Dim lockedUntil As DateTime = Nothing
        ' An empty or unparseable LockedUntil counts as not locked. While a lock is in force the
        ' password is not checked at all. With 14 minutes 20 seconds left, Ceiling reports 15
        ' minute(s).
        If TryParseUtc(user.LockedUntil, lockedUntil) AndAlso lockedUntil > DateTime.UtcNow Then
            Dim mins = CInt(Math.Ceiling((lockedUntil - DateTime.UtcNow).TotalMinutes))
            Return New LoginResult With {.Success = False, .IsLockedOut = True,
                                          .Message = "Account locked after too many attempts. Try again in " & mins & " minute(s)."}
        End If

        ' The stored salt and iteration count are used, not the current defaults.
        Dim candidate = ComputeHash(password, user.PasswordSalt, user.HashIterations)
        If FixedEquals(candidate, user.PasswordHash) Then
            _users.RecordSuccessfulLogin(user.UserId, DateTime.UtcNow.ToString("o"))
            ' This brings the returned object in line with the database after
            ' RecordSuccessfulLogin.
            user.FailedLoginCount = 0
            _audit.LogLoginSuccess(user.UserId, user.Username)
            Return New LoginResult With {.Success = True, .User = user, .MustChangePassword = user.MustChangePassword}
        End If

        ' Failed: bump counter, and lock after threshold.
        ' A lock that parses here has already expired, so counting starts again from this failure.
        Dim newCount = If(TryParseUtc(user.LockedUntil, lockedUntil), 1, user.FailedLoginCount + 1)
        Dim lockUntil As String = Nothing
        Dim willLock = False
        If newCount >= MaxFailedAttempts Then
            lockUntil = DateTime.UtcNow.AddMinutes(LockoutMinutes).ToString("o")
            willLock = True
        End If

        ' The count is always saved; lockUntil stays Nothing when the threshold is not reached.
        _users.RecordFailedLogin(user.UserId, newCount, lockUntil)

        If willLock Then
            _audit.LogLoginLockout(user.UserId, user.Username)
            Return New LoginResult With {.Success = False, .IsLockedOut = True,
                                         .Message = "Account locked after " & MaxFailedAttempts & " failed attempts. Try again in " & LockoutMinutes & " minutes."}
        End If
        _audit.LogLoginFailure(user.Username, user.UserId)
        Return New LoginResult With {.Success = False, .Message = "Invalid username or password. " & (MaxFailedAttempts - newCount) & " attempt(s) left before lockout."}
    End Function

    ''' <summary>
    ''' Returns False for an unknown id or a wrong old password, and that failure leaves the counter
    ''' and lock untouched. Success clears the must-change flag.
    ''' </summary>
    Public Function ChangePassword(userId As Long, oldPassword As String, newPassword As String) As Boolean
        Dim user = _users.GetById(userId)
        If user Is Nothing Then Return False
        If Not FixedEquals(ComputeHash(oldPassword, user.PasswordSalt, user.HashIterations), user.PasswordHash) Then
            Return False
        End If
        SetPassword(userId, newPassword, mustChange:=False)
        Return True
    End Function

    ''' <summary>
    ''' There is no old-password check, and the must-change flag is set, so the user has to pick a
    ''' new password after logging in.
    ''' </summary>
    Public Sub ResetPassword(userId As Long, newPassword As String)
        SetPassword(userId, newPassword, mustChange:=True)
    End Sub

    Public Sub UnlockAccount(userId As Long)
        _users.Unlock(userId)
    End Sub

    ''' <summary>
    ''' A fresh salt and DefaultIterations are used every time, so any password set here moves onto
    ''' the current iteration count.
    ''' </summary>
    Private Sub SetPassword(userId As Long, newPassword As String, mustChange As Boolean)
        Dim salt = NewSaltB64()
        Dim hash = ComputeHash(newPassword, salt, DefaultIterations)
        _users.UpdatePassword(userId, hash, salt, DefaultIterations, mustChange)
    End Sub

    ''' <summary>
    ''' Empty input gives MinValue and False. RoundtripKind keeps the UTC kind of the "o" strings
    ''' this class writes, so the comparison with DateTime.UtcNow uses the same basis.
    ''' </summary>
    Private Shared Function TryParseUtc(iso As String, ByRef result As DateTime) As Boolean
        If String.IsNullOrEmpty(iso) Then
            result = DateTime.MinValue : Return False
        End If
        Return DateTime.TryParse(iso, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.RoundtripKind, result)
    End Function

End Class
