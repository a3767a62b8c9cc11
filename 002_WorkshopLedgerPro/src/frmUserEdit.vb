Imports WorkshopLedgerPro.Licensing

''' <summary>
'''  Add a user, or edit an existing user's full name, role, and active
'''  flag. A new user gets a temp password and is flagged to change it at
'''  first sign-in. Reached via frmUsers.
''' </summary>
Public Class frmUserEdit
    Inherits ThemedForm

    ''' <summary>
    ''' Used both for repositories and for the SecurityService calls made at save time.
    ''' </summary>
    Private ReadOnly _provider As IDbProvider
    ''' <summary>
    ''' Checked at save time rather than when the dialog opens. When it is Nothing, the permission
    ''' check is skipped.
    ''' </summary>
    Private ReadOnly _guard As AccessGuard
    ''' <summary>
    ''' Recorded in each audit entry along with _actorName, identifying who made the change rather
    ''' than which user was changed.
    ''' </summary>
    Private ReadOnly _actorUserId As Long?
    Private ReadOnly _actorName As String
    ''' <summary>
    ''' IsAdd reads this field. It decides the title, whether the username can be typed, which band
    ''' (temp password or Active) is shown, and whether SaveNew or SaveEdit runs.
    ''' </summary>
    Private ReadOnly _userId As Long   ' 0 = adding a new user
    Private ReadOnly _repo As UserRepository
    ''' <summary>
    ''' The edited user's stored record before changes. Its RoleName and IsActive drive the
    ''' last-admin guard, and its Username goes into the audit text.
    ''' </summary>
    Private _current As AppUser
    ''' <summary>
    ''' Becomes True only after the database write and the audit entry have both succeeded.
    ''' </summary>
    Private _saved As Boolean

    Private _txtUsername, _txtFullName As TextBox
    Private _cboRole As ComboBox
    Private _lblTempCaption As Label
    Private _txtTempPassword As TextBox
    Private _lblTempHint As Label
    Private _chkActive As CheckBox
    Private _lblError As Label
    Private _btnSave As Button

    ''' <summary>
    ''' Leaving userId at its default of 0 opens the dialog in add mode.
    ''' </summary>
    Public Sub New(provider As IDbProvider, guard As AccessGuard,
                   actorUserId As Long?, actorName As String,
                   Optional userId As Long = 0)
        _provider = provider
        _guard = guard
        _actorUserId = actorUserId
        _actorName = actorName
        _userId = userId
        _repo = New UserRepository(provider)
        BuildUi()
    End Sub

    Private Function IsAdd() As Boolean
        Return _userId = 0
    End Function

    Private Sub BuildUi()
        ' The title, the username lock and the band visibility are all fixed here from the mode,
        ' since _userId cannot change after construction.
        Me.Text = If(IsAdd(), "Add user", "Edit user")
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterParent
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ClientSize = New Size(420, 288)
        Me.Font = UiTheme.BaseFont

        ' Labels sit at x 16 and boxes at x 140. Rows are placed at y 16, 52, 88 and the 124–150
        ' band.
        _txtUsername = Field("Username", 16)
        ' A username identifies the account, so it can't be renamed.
        _txtUsername.Enabled = IsAdd()
        _txtFullName = Field("Full name", 52)

        Me.Controls.Add(New Label With {.Text = "Role", .Location = New Point(16, 90),
                                        .AutoSize = True})
        _cboRole = New ComboBox With {.Location = New Point(140, 88), .Size = New Size(240, 24),
                                      .DropDownStyle = ComboBoxStyle.DropDownList}
        ' DropDownList allows only listed entries, so the role can never be typed free-form.
        _cboRole.Items.AddRange(PermissionSeeder.Roles)
        Me.Controls.Add(_cboRole)

        ' Temp-password block (add-only). Sits in the band where the Active
        ' checkbox lives on edit so the dialog keeps one tidy height; the two
        ' are mutually exclusive by mode, so nothing is ever stacked.
        _lblTempCaption = New Label With {.Text = "Temp password", .Location = New Point(16, 128),
                                          .AutoSize = True}
        Me.Controls.Add(_lblTempCaption)
        _txtTempPassword = New TextBox With {.Location = New Point(140, 124),
                                             .Size = New Size(240, 24),
                                             .UseSystemPasswordChar = True}
        Me.Controls.Add(_txtTempPassword)
        _lblTempHint = New Label With {.Text = "User must change it at first sign-in.",
                                       .Location = New Point(140, 156), .AutoSize = True,
                                       .ForeColor = Color.DimGray}
        Me.Controls.Add(_lblTempHint)

        ' Checked by default, but hidden in add mode, and SaveNew never reads it.
        _chkActive = New CheckBox With {.Text = "Active", .Location = New Point(140, 150),
                                        .Size = New Size(160, 24), .Checked = True}
        Me.Controls.Add(_chkActive)

        _lblTempCaption.Visible = IsAdd()
        _txtTempPassword.Visible = IsAdd()
        _lblTempHint.Visible = IsAdd()
        _chkActive.Visible = Not IsAdd()

        ' One label receives every validation message and every exception message. It is cleared
        ' at the start of each save attempt.
        _lblError = New Label With {.Location = New Point(16, 224), .Size = New Size(388, 24),
                                    .ForeColor = Color.Firebrick}
        ' Save has no DialogResult, so a failed check leaves the dialog open with the message
        ' showing.
        _btnSave = New Button With {.Text = "Save", .Location = New Point(200, 250),
                                    .Size = New Size(100, 30)}
        AddHandler _btnSave.Click, AddressOf OnSave
        Dim btnCancel As New Button With {.Text = "Cancel", .Location = New Point(308, 250),
                                          .Size = New Size(100, 30),
                                          .DialogResult = DialogResult.Cancel}
        Me.Controls.AddRange({_lblError, _btnSave, btnCancel})
        ' Pressing Enter in any field runs OnSave.
        Me.AcceptButton = _btnSave
        Me.CancelButton = btnCancel
    End Sub

    Private Function Field(label As String, y As Integer) As TextBox
        ' Each label sits 2 pixels lower than its box so the texts line up.
        Me.Controls.Add(New Label With {.Text = label, .Location = New Point(16, y + 2),
                                        .AutoSize = True})
        Dim tb As New TextBox With {.Location = New Point(140, y), .Size = New Size(240, 24)}
        Me.Controls.Add(tb)
        Return tb
    End Function

    Private Sub frmUserEdit_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        PopulateForEdit()
    End Sub

    Private Sub PopulateForEdit()
        If IsAdd() Then
            ' Add mode preselects "Cashier" only when nothing is chosen yet, so a later call does
            ' not overwrite the user's pick.
            If _cboRole.SelectedIndex < 0 Then _cboRole.SelectedItem = "Cashier"
            Return
        End If
        _current = _repo.GetById(_userId)
        ' If the record is missing, the fields stay blank, and SaveEdit then reports that the user
        ' no longer exists.
        If _current Is Nothing Then Return
        _txtUsername.Text = _current.Username
        _txtFullName.Text = _current.FullName
        _cboRole.SelectedItem = _current.RoleName
        ' A stored role that is not in PermissionSeeder.Roles is appended to the list. It can then
        ' be shown, and saved unchanged, despite DropDownList.
        If _cboRole.SelectedIndex < 0 Then
            _cboRole.Items.Add(_current.RoleName)
            _cboRole.SelectedItem = _current.RoleName
        End If
        _chkActive.Checked = _current.IsActive
    End Sub

    Private Sub OnSave(sender As Object, e As EventArgs)
        _lblError.Text = ""
        ' Permission is checked first, so an unauthorised actor sees only this message and never
        ' the field validation messages.
        If _guard IsNot Nothing AndAlso Not _guard.CanAccess("Users.Manage") Then
            _lblError.Text = "You do not have permission to manage users."
            Return
        End If

        Dim fullName = _txtFullName.Text.Trim()
        ' An empty selection converts to an empty string, which the role check below catches.
        Dim role = Convert.ToString(_cboRole.SelectedItem)
        If fullName.Length = 0 Then
            _lblError.Text = "Full name is required."
            Return
        End If
        If String.IsNullOrEmpty(role) Then
            _lblError.Text = "Choose a role."
            Return
        End If

        If IsAdd() Then
            SaveNew(role, fullName)
        Else
            SaveEdit(role, fullName)
        End If
    End Sub

    Private Sub SaveNew(role As String, fullName As String)
        Dim username = _txtUsername.Text.Trim()
        ' The password is not trimmed, so spaces count toward the length. For example, "abc12" (5
        ' characters) is rejected and "abc123" (6) is accepted.
        Dim tempPassword = _txtTempPassword.Text
        If username.Length = 0 Then
            _lblError.Text = "Username is required."
            Return
        End If
        If tempPassword.Length < 6 Then
            _lblError.Text = "The temporary password must be at least 6 characters."
            Return
        End If
        Try
            ' Any exception from creating the user or writing the audit entry lands in the catch
            ' below and is shown in the error label.
            Dim newUser = New SecurityService(_provider).CreateUser(
                username, tempPassword, fullName, role, True)
            Call New AuditRepository(_provider).Write("Insert", _actorName, _actorUserId, "User",
                                                 newUser.UserId,
                                                 "Created user '" & newUser.Username &
                                                 "' (" & role & "), must change password at first sign-in",
                                                 Nothing, Nothing)
            _saved = True
            Me.DialogResult = DialogResult.OK
            Me.Close()
        Catch ex As Exception
            _lblError.Text = ex.Message
        End Try
    End Sub

    Private Sub SaveEdit(role As String, fullName As String)
        ' Reloads the record when Load did not run, so SaveEdit never works on a Nothing _current.
        If _current Is Nothing Then _current = _repo.GetById(_userId)
        If _current Is Nothing Then
            _lblError.Text = "This user no longer exists."
            Return
        End If

        ' Worked example: editing the only active Owner to Cashier, or clearing Active, gives
        ' OtherActiveAdminCount() = 0 and blocks the save. With one other active Administrator the
        ' count is 1 and the save goes ahead. Owner to Administrator is allowed because the new
        ' role is still privileged. Editing a Cashier never trips the guard.
        Dim newActive = _chkActive.Checked
        ' Guard: never deactivate or demote the last active Owner/Administrator
        ' (would lock everyone out of user management).
        If (Not newActive OrElse Not IsPrivileged(role)) _
           AndAlso IsPrivileged(_current.RoleName) AndAlso _current.IsActive _
           AndAlso OtherActiveAdminCount() = 0 Then
            _lblError.Text = "Cannot deactivate or demote the last active Owner/Administrator."
            Return
        End If

        Try
            ' The role from the list and the Active checkbox are written together with the full
            ' name in one call.
            _repo.UpdateProfile(_userId, fullName, role, newActive)
            ' Uses the stored username, since the username box is locked in edit mode.
            Call New AuditRepository(_provider).Write("Update", _actorName, _actorUserId, "User",
                                                 _userId,
                                                 "Updated user '" & _current.Username & "': role " &
                                                 role & ", " & If(newActive, "active", "deactivated"),
                                                 Nothing, Nothing)
            _saved = True
            Me.DialogResult = DialogResult.OK
            Me.Close()
        Catch ex As Exception
            _lblError.Text = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Case-insensitive, so "owner" and "ADMINISTRATOR" also count as privileged.
    ''' </summary>
    Private Shared Function IsPrivileged(roleName As String) As Boolean
        Return String.Equals(roleName, "Owner", StringComparison.OrdinalIgnoreCase) _
            OrElse String.Equals(roleName, "Administrator", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Reads every user through ListAll on each check. Counts active Owner or Administrator
    ''' accounts other than the one being edited, matched by id. For example, two active Owners
    ''' while editing one of them gives 1.
    ''' </summary>
    Private Function OtherActiveAdminCount() As Integer
        Dim n = 0
        For Each u In _repo.ListAll()
            If u.UserId <> _userId AndAlso u.IsActive AndAlso IsPrivileged(u.RoleName) Then n += 1
        Next
        Return n
    End Function

    ''' <summary>
    ''' These Friend accessors read and write the controls themselves, so values set here go through
    ''' the same validation as typed input.
    ''' </summary>
    Friend Property TestUsername As String
        Get
            Return _txtUsername.Text
        End Get
        Set(value As String)
            _txtUsername.Text = value
        End Set
    End Property
    Friend Property TestFullName As String
        Get
            Return _txtFullName.Text
        End Get
        Set(value As String)
            _txtFullName.Text = value
        End Set
    End Property
    Friend Property TestRole As String
        Get
            Return Convert.ToString(_cboRole.SelectedItem)
        End Get
        Set(value As String)
            _cboRole.SelectedItem = value
        End Set
    End Property
    Friend Property TestTempPassword As String
        Get
            Return _txtTempPassword.Text
        End Get
        Set(value As String)
            _txtTempPassword.Text = value
        End Set
    End Property
    Friend Property TestActive As Boolean
        Get
            Return _chkActive.Checked
        End Get
        Set(value As Boolean)
            _chkActive.Checked = value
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
    ''' Runs the same population step as the Load handler, without showing the form.
    ''' </summary>
    Friend Sub TestBeginEdit()
        PopulateForEdit()
    End Sub
    Friend Sub TestSave()
        ' Passes the Save button to UiInteractable.Guard first, then calls the same handler a
        ' click would.
        UiInteractable.Guard(_btnSave, "frmUserEdit.TestSave(press Save)", False)
        OnSave(Me, EventArgs.Empty)
    End Sub
End Class
