Public Class frmPermissions
    Inherits ThemedForm

    ''' <summary>
    ''' The matrix is read from the database through this provider on load and written back through
    ''' it on save.
    ''' </summary>
    Private ReadOnly _provider As IDbProvider
    Private ReadOnly _guard As Licensing.AccessGuard
    ''' <summary>
    ''' The acting user's id and name are used only for the single audit entry written after a save.
    ''' </summary>
    Private ReadOnly _actorUserId As Long?
    Private ReadOnly _actorName As String

    Private _grid As DataGridView
    Private _lblInfo As Label

    Public Sub New(provider As IDbProvider, guard As Licensing.AccessGuard, actorUserId As Long?, actorName As String)
        _provider = provider
        _guard = guard
        _actorUserId = actorUserId
        _actorName = actorName
        BuildUi()
    End Sub

    Private Sub BuildUi()
        Text = "Permissions"
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(860, 520)
        Font = UiTheme.BaseFont

        Dim host As New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(0, 8, 0, 0)}
        ' No blank entry row is offered, so every grid row is one catalogue menu key, and OnSave
        ' can loop over all rows without skipping a new row.
        _grid = New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False, .RowHeadersVisible = False}
        host.Controls.Add(_grid)
        Controls.Add(host)

        Dim footer As New Panel With {.Dock = DockStyle.Bottom, .Height = 44}
        _lblInfo = New Label With {.Dock = DockStyle.Left, .Width = 600, .TextAlign = ContentAlignment.MiddleLeft,
                                   .Padding = New Padding(10, 0, 0, 0), .ForeColor = Color.DimGray}
        Dim btnSave As New Button With {.Text = "Save", .Dock = DockStyle.Right, .Width = 120}
        AddHandler btnSave.Click, AddressOf OnSave
        footer.Controls.Add(_lblInfo)
        footer.Controls.Add(btnSave)
        Controls.Add(footer)
    End Sub

    Private Sub frmPermissions_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Column 0 holds the menu key, and column r + 1 holds role PermissionSeeder.Roles(r); load
        ' and save both depend on this fixed order.
        Dim colKey As New DataGridViewTextBoxColumn With {.HeaderText = "Menu key", .ReadOnly = True, .Width = 220}
        _grid.Columns.Add(colKey)
        For Each role As String In PermissionSeeder.Roles
            _grid.Columns.Add(New DataGridViewCheckBoxColumn With {
                .HeaderText = role, .AutoSizeMode = DataGridViewAutoSizeColumnMode.ColumnHeader})
        Next

        ' Permissions are loaded once and queried per cell, so 3 roles and 40 menu keys give 40
        ' rows and 120 checkbox cells.
        Dim perms = PermissionChecker.Load(_provider)
        For Each menuKey As String In MenuCatalogue.AllKeys()
            Dim idx = _grid.Rows.Add()
            _grid.Rows(idx).Cells(0).Value = menuKey
            For r As Integer = 0 To PermissionSeeder.Roles.Length - 1
                _grid.Rows(idx).Cells(r + 1).Value = perms.IsAllowed(PermissionSeeder.Roles(r), menuKey)
            Next
        Next
    End Sub

    Private Sub OnSave(sender As Object, e As EventArgs)
        ' When no guard is supplied the check is skipped and the save goes ahead.
        If _guard IsNot Nothing AndAlso Not _guard.CanAccess("Users.Manage") Then
            _lblInfo.Text = "You do not have permission to edit permissions."
            Return
        End If
        ' One UTC round-trip timestamp is shared by every row written in this save.
        Dim nowStr As String = DateTime.UtcNow.ToString("o")
        For Each row As DataGridViewRow In _grid.Rows
            Dim menuKey As String = Convert.ToString(row.Cells(0).Value)
            For r As Integer = 0 To PermissionSeeder.Roles.Length - 1
                Dim role As String = PermissionSeeder.Roles(r)
                ' An unset checkbox cell converts to False and is stored as 0.
                Dim allow As Integer = If(Convert.ToBoolean(row.Cells(r + 1).Value), 1, 0)
                ' Each cell is upserted by counting first, then updating or inserting; unchanged
                ' cells are written too, so 120 cells cost 120 counts plus 120 writes.
                Dim cnt As Integer = Convert.ToInt32(_provider.ExecuteScalar(
                    "SELECT COUNT(*) FROM tblMenuPermissions WHERE RoleName = @a AND MenuKey = @b", role, menuKey))
                If cnt > 0 Then
                    _provider.ExecuteNonQuery(
                        "UPDATE tblMenuPermissions SET IsAllowed = @a, UpdatedAt = @b WHERE RoleName = @c AND MenuKey = @d",
                        allow, nowStr, role, menuKey)
                Else
                    _provider.ExecuteNonQuery(
                        "INSERT INTO tblMenuPermissions (RoleName, MenuKey, IsAllowed, CreatedAt) VALUES (@a, @b, @c, @d)",
                        role, menuKey, allow, nowStr)
                End If
            Next
        Next
        ' One audit row covers the whole matrix edit rather than one row per changed cell.
        Call New AuditRepository(_provider).Write("Update", _actorName, _actorUserId, "Permission",
                                                  Nothing, "Permission matrix edited", Nothing, Nothing)
        _lblInfo.Text = "Saved. Users must re-open the shell for changes to take effect."
    End Sub
End Class
