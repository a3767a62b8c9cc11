''' <summary>
''' Password data is held as a hash, a salt and an iteration count. The defaults for
''' HashIterations and IsActive apply only to a newly constructed user. Timestamps such as
''' LockedUntil are strings, to suit the text columns.
''' </summary>
Public Class AppUser
    Public Property UserId As Long
    Public Property Username As String
    Public Property PasswordHash As String
    Public Property PasswordSalt As String
    Public Property HashIterations As Integer = 100000
    Public Property FullName As String
    Public Property RoleName As String
    Public Property IsActive As Boolean = True
    Public Property LastLoginAt As String
    Public Property FailedLoginCount As Integer
    Public Property LockedUntil As String
    Public Property MustChangePassword As Boolean
    Public Property CreatedAt As String
    Public Property UpdatedAt As String
End Class
