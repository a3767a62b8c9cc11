''' <summary>Result of <see cref="SecurityService.VerifyLogin"/>.</summary>
Public Class LoginResult
    ''' <summary>
    ''' True only when the password matched; User is set only in that case.
    ''' </summary>
    Public Property Success As Boolean
    Public Property User As AppUser
    ''' <summary>
    ''' Copied from the stored user flag, and only on success.
    ''' </summary>
    Public Property MustChangePassword As Boolean
    ''' <summary>
    ''' True both while a lock is in force and on the attempt that triggers one.
    ''' </summary>
    Public Property IsLockedOut As Boolean
    Public Property Message As String
End Class
