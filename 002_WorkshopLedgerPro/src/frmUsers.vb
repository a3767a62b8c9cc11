Imports WorkshopLedgerPro.Licensing

''' <summary>
''' Users list: add / edit / reset-password / unlock. Unlocking needs the
''' "Users.Manage" permission.
''' </summary>
Public Class frmUsers
    Inherits ThemedForm

    ''' <summary>
    ''' Handed unchanged to the editor and reset dialogs and to the services created on unlock,
    ''' so every child screen works through the same provider object.
    ''' </summary>
    Private ReadOnly _provider As IDbProvider
    Private ReadOnly _guard As AccessGuard
    ''' <summary>
    ''' The actor id, which may be Nothing, and the actor name are only passed on: to the child
    ''' dialogs and into the audit entry written on unlock.
    ''' </summary>
    Private ReadOnly _actorUserId As Long?
    Private ReadOnly _actorName As String
    ''' <summary>
    ''' Built once from the provider; RefreshList and UnlockUser both read users through it.
    ''' </summary>
    Private ReadOnly _repo As UserRepository

    Private _grid As DataGridView
    Private _lblInfo As Label

    Public Sub New(provider As IDbProvider, guard As AccessGuard, actorUserId As Long?, actorName As String)
        _provider = provider
        _guard = guard
        _actorUserId = actorUserId
        _actorName = actorName
        _repo = New UserRepository(provider)
        ' Controls are built here rather than at Load, so the grid and label exist before the
        ' form is shown; the list stays empty until Load or TestRefresh calls RefreshList.
        BuildUi()
    End Sub

    Private Sub BuildUi()
        Text = "Users"
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(820, 500)
        Font = UiTheme.BaseFont

        ' The Fill panel is added before the top bar and the info strip because WinForms docks
        ' later-added controls first; the bars claim their edges and the grid takes the space
        ' that remains.
        Dim center As New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(0, 8, 0, 0)}
        _grid = New DataGridView With {
            .Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False,
            .RowHeadersVisible = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        }
        ' Double-click goes through EditSelected, so with no current row it does nothing
        ' instead of opening the Add dialog.
        AddHandler _grid.CellDoubleClick, Sub(s, e) If e.RowIndex >= 0 Then EditSelected()
        center.Controls.Add(_grid)
        Controls.Add(center)

        Dim topBar As New Panel With {.Dock = DockStyle.Top, .Height = 44}
        Dim add As New Button With {.Text = "Add", .Location = New Point(8, 8), .Size = New Size(96, 30)}
        Dim edit As New Button With {.Text = "Edit", .Location = New Point(110, 8), .Size = New Size(96, 30)}
        Dim unlock As New Button With {.Text = "Unlock", .Location = New Point(212, 8), .Size = New Size(96, 30)}
        Dim reset As New Button With {.Text = "Reset password", .Location = New Point(314, 8), .Size = New Size(140, 30)}
        ' Passing 0 marks a new user; OpenEditor then reports "created" rather than "updated".
        AddHandler add.Click, Sub(s, e) OpenEditor(0)
        AddHandler edit.Click, Sub(s, e) EditSelected()
        AddHandler unlock.Click, Sub(s, e) UnlockSelected()
        AddHandler reset.Click, Sub(s, e) ResetSelected()
        topBar.Controls.AddRange(New Control() {add, edit, unlock, reset})
        Controls.Add(topBar)

        Dim info As New Panel With {.Dock = DockStyle.Bottom, .Height = 32}
        _lblInfo = New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft,
                                   .Padding = New Padding(10, 0, 0, 0), .ForeColor = Color.DimGray}
        info.Controls.Add(_lblInfo)
        Controls.Add(info)
    End Sub

    Private Sub frmUsers_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        RefreshList()
    End Sub

    Private Sub RefreshList()
        ' The table is rebuilt and rebound on every refresh, so earlier rows and the earlier
        ' selection are dropped.
        Dim dt As New DataTable()
        dt.Columns.Add("UserId", GetType(Long))
        dt.Columns.Add("Username", GetType(String))
        dt.Columns.Add("Full name", GetType(String))
        dt.Columns.Add("Role", GetType(String))
        dt.Columns.Add("Active", GetType(String))
        dt.Columns.Add("Locked", GetType(String))
        dt.Columns.Add("Last sign-in", GetType(String))
        dt.Columns.Add("Failed", GetType(Integer))
        For Each u In _repo.ListAll()
            ' Active and Locked become display text. Locked shows only while the lock-until
            ' time is still ahead, so an account whose lock has run out shows blank whatever
            ' value is stored.
            dt.Rows.Add(u.UserId, u.Username, u.FullName, u.RoleName,
                        If(u.IsActive, "Yes", "No"),
                        If(IsLockedNow(u.LockedUntil), "Locked", ""),
                        u.LastLoginAt, u.FailedLoginCount)
        Next
        _grid.DataSource = dt
        ' UserId stays in the table but is hidden, because SelectedUserId reads it back from
        ' the current row.
        If _grid.Columns.Contains("UserId") Then _grid.Columns("UserId").Visible = False
    End Sub

    ''' <summary>True when the stored lock-until (UTC, ISO) string is still in the future -
    ''' the account lock has not yet expired.</summary>
    Private Shared Function IsLockedNow(lockedUntilIso As String) As Boolean
        If String.IsNullOrEmpty(lockedUntilIso) Then Return False
        Dim u As DateTime
        ' With RoundtripKind a value ending in Z parses as UTC, matching the UtcNow
        ' comparison. A string that will not parse counts as unlocked rather than raising. For
        ' example, a lock-until one minute past the current UTC time gives True, and one
        ' minute before gives False.
        If Not DateTime.TryParse(lockedUntilIso, Globalization.CultureInfo.InvariantCulture,
                                 Globalization.DateTimeStyles.RoundtripKind, u) Then Return False
        Return u > DateTime.UtcNow
    End Function

    Private Function SelectedUserId() As Long
        ' 0 stands for "no selection"; callers treat it that way, so real user ids must be
        ' non-zero.
        If _grid.CurrentRow Is Nothing Then Return 0
        Dim o = _grid.CurrentRow.Cells("UserId").Value
        If o Is Nothing OrElse Convert.IsDBNull(o) Then Return 0
        Return Convert.ToInt64(o)
    End Function

    Private Sub EditSelected()
        Dim id As Long = SelectedUserId()
        ' Without this check a missing selection would reach OpenEditor as 0 and open the Add
        ' dialog instead.
        If id = 0 Then Return
        OpenEditor(id)
    End Sub

    Private Sub OpenEditor(userId As Long)
        Using f As New frmUserEdit(_provider, _guard, _actorUserId, _actorName, userId)
            ' The list reloads only when the dialog returns OK; a cancelled dialog leaves the
            ' grid and the message unchanged.
            If f.ShowDialog(Me) = DialogResult.OK Then
                _lblInfo.Text = If(userId = 0, "User created.", "User updated.")
                RefreshList()
            End If
        End Using
    End Sub

    Private Sub ResetSelected()
        Dim id As Long = SelectedUserId()
        ' Unlike Edit, Reset and Unlock report a missing selection in the info label rather
        ' than ignoring the click.
        If id = 0 Then
            _lblInfo.Text = "Select a user first."
            Return
        End If
        Using f As New frmUserResetPassword(_provider, _guard, _actorUserId, _actorName, id)
            If f.ShowDialog(Me) = DialogResult.OK Then
                _lblInfo.Text = "Password reset (temporary; the user must change it at next sign-in)."
                RefreshList()
            End If
        End Using
    End Sub

    Private Sub UnlockSelected()
        Dim id As Long = SelectedUserId()
        If id = 0 Then
            _lblInfo.Text = "Select a user first."
            Return
        End If
        UnlockUser(id)
    End Sub

    Private Sub UnlockUser(userId As Long)
        ' The permission check sits here rather than in UnlockSelected, so TestUnlock goes
        ' through it too. When no guard is supplied the check is skipped and unlocking is
        ' allowed.
        If _guard IsNot Nothing AndAlso Not _guard.CanAccess("Users.Manage") Then
            _lblInfo.Text = "You do not have permission to manage users."
            Return
        End If
        ' The user is read again so that a row deleted since the last refresh is reported, and
        ' so the username is at hand for the audit text and the message.
        Dim u = _repo.GetById(userId)
        If u Is Nothing Then
            _lblInfo.Text = "That user no longer exists."
            Return
        End If
        Dim sec As New SecurityService(_provider)
        ' The audit entry is written only after UnlockAccount returns, tagged with the acting
        ' user's name and id.
        sec.UnlockAccount(userId)
        Dim audit As New AuditRepository(_provider)
        audit.Write("Update", _actorName, _actorUserId, "User", userId, "Unlocked account '" & u.Username & "'", Nothing, Nothing)
        _lblInfo.Text = "Unlocked '" & u.Username & "'."
        ' Reloaded so the Locked column reflects the unlock.
        RefreshList()
    End Sub

    ' ---------------------------------------------------------------------------
    ' F-028c test hooks.
    ' ---------------------------------------------------------------------------
    Friend Sub TestRefresh()
        RefreshList()
    End Sub
    Friend ReadOnly Property TestUserCount As Integer
        Get
            ' Counts rows of the bound table, so it reads 0 before the first refresh.
            Return If(_grid.DataSource IsNot Nothing, CType(_grid.DataSource, DataTable).Rows.Count, 0)
        End Get
    End Property
    Friend ReadOnly Property TestInfo As String
        Get
            Return _lblInfo.Text
        End Get
    End Property
    Friend Sub TestUnlock(userId As Long)
        ' Follows the same path as the Unlock button, without the selection check.
        UnlockUser(userId)
    End Sub
End Class
