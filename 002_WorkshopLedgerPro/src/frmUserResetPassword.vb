Imports WorkshopLedgerPro.Licensing

''' <summary>
'''  Admin-set a user's temp password and flag them to change it at
'''  first sign-in. Reached from the Users screen's Reset Password action.
''' </summary>
Public Class frmUserResetPassword
    Inherits ThemedForm

    ''' <summary>
    ''' Used to build the SecurityService and AuditRepository at save time.
    ''' </summary>
    Private ReadOnly _provider As IDbProvider
    ''' <summary>
    ''' When it is Nothing, the permission check in OnSave is skipped.
    ''' </summary>
    Private ReadOnly _guard As AccessGuard
    Private ReadOnly _actorUserId As Long?
    Private ReadOnly _actorName As String
    ''' <summary>
    ''' Both the password reset and the audit entry target this id.
    ''' </summary>
    Private ReadOnly _userId As Long
    ''' <summary>
    ''' Looked up once when the dialog is built. It is used only for the prompt text and the audit
    ''' message.
    ''' </summary>
    Private ReadOnly _username As String
    ''' <summary>
    ''' Becomes True only after both the reset and the audit entry succeed.
    ''' </summary>
    Private _saved As Boolean

    Private _txtTempPassword As TextBox
    Private _lblError As Label

    Public Sub New(provider As IDbProvider, guard As AccessGuard,
                   actorUserId As Long?, actorName As String, userId As Long)
        _provider = provider
        _guard = guard
        _actorUserId = actorUserId
        _actorName = actorName
        _userId = userId
        ' The record is read before BuildUi, because the prompt label needs the username.
        Dim u = New UserRepository(provider).GetById(userId)
        ' An unknown id leaves the username empty. The prompt and audit then show '', but the
        ' reset still targets _userId.
        _username = If(u IsNot Nothing, u.Username, "")
        BuildUi()
    End Sub

    Private Sub BuildUi()
        Me.Text = "Reset password"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterParent
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ClientSize = New Size(420, 176)
        Me.Font = UiTheme.BaseFont

        ' The username is fixed into the label text when the dialog is built, so it does not
        ' change while the dialog is open.
        Me.Controls.Add(New Label With {.Text = "Set a temporary password for '" & _username & "'.",
                                        .Location = New Point(16, 16), .Size = New Size(388, 22)})
        Me.Controls.Add(New Label With {.Text = "They must change it at the next sign-in.",
                                        .Location = New Point(16, 40), .Size = New Size(388, 20),
                                        .ForeColor = Color.DimGray})
        Me.Controls.Add(New Label With {.Text = "Temp password", .Location = New Point(16, 78),
                                        .Size = New Size(120, 22)})
        _txtTempPassword = New TextBox With {.Location = New Point(140, 76),
                                             .Size = New Size(240, 24), .UseSystemPasswordChar = True}
        Me.Controls.Add(_txtTempPassword)

        _lblError = New Label With {.Location = New Point(16, 112), .Size = New Size(388, 24),
                                    .ForeColor = Color.Firebrick}
        ' Reset has no DialogResult, so a rejected password keeps the dialog open. AcceptButton
        ' makes Enter run OnSave.
        Dim btnSave = New Button With {.Text = "Reset", .Location = New Point(200, 138),
                                       .Size = New Size(100, 30)}
        AddHandler btnSave.Click, AddressOf OnSave
        Dim btnCancel As New Button With {.Text = "Cancel", .Location = New Point(308, 138),
                                          .Size = New Size(100, 30),
                                          .DialogResult = DialogResult.Cancel}
        Me.Controls.AddRange({_lblError, btnSave, btnCancel})
        Me.AcceptButton = btnSave
        Me.CancelButton = btnCancel
    End Sub

    Private Sub OnSave(sender As Object, e As EventArgs)
        _lblError.Text = ""
        ' Permission is checked before any input check, so an unauthorised actor sees only this
        ' message.
        If _guard IsNot Nothing AndAlso Not _guard.CanAccess("Users.Manage") Then
            _lblError.Text = "You do not have permission to manage users."
            Return
        End If

        ' The password is not trimmed, so spaces count: "  abcd" is 6 characters and passes.
        Dim tempPassword = _txtTempPassword.Text
        If tempPassword.Length < 6 Then
            _lblError.Text = "The temporary password must be at least 6 characters."
            Return
        End If

        Try
            ' The reset runs before the audit write. An exception from either is shown in the
            ' error label, and the dialog stays open.
            Call New SecurityService(_provider).ResetPassword(_userId, tempPassword)
            Call New AuditRepository(_provider).Write("Update", _actorName, _actorUserId, "User",
                                                 _userId,
                                                 "Reset password for '" & _username &
                                                 "' (temporary; must change at next sign-in)",
                                                 Nothing, Nothing)
            _saved = True
            ' Setting DialogResult to OK here is what tells the Users screen the reset succeeded.
            Me.DialogResult = DialogResult.OK
            Me.Close()
        Catch ex As Exception
            _lblError.Text = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' These Friend accessors work on the controls themselves, so values set through them pass the
    ''' same checks as typed input.
    ''' </summary>
    Friend Property TestTempPassword As String
        Get
            Return _txtTempPassword.Text
        End Get
        Set(value As String)
            _txtTempPassword.Text = value
        End Set
    End Property
    Friend ReadOnly Property TestError As String
        Get
            Return _lblError.Text
        End Get
    End Property
    Friend ReadOnly Property TestSaved As Boolean
        Get
            Return _saved
        End Get
    End Property
    ''' <summary>
    ''' Calls OnSave directly. Unlike frmUserEdit.TestSave, it does not pass the button to
    ''' UiInteractable.Guard first.
    ''' </summary>
    Friend Sub TestSave()
        OnSave(Me, EventArgs.Empty)
    End Sub
End Class
