''' <summary>
''' Seeds the three new report menu keys (WA-1) added with Sprint 4. Unlike the access
''' keys of Sprint 2b (Migration001 backfill), the report keys are seeded DIRECTLY
''' from the role defaults (PermissionSeeder.AllowedKeys), matching the Sprint 3
''' migration precedent (Migration005_ItemSequence / 006_ServiceSequence): an
''' existing install never holds these keys, so inserting per role's default
''' allow-set produces the intended visibility (Admin/Supervisor/Accountant/Viewer
''' allowed; Technician/Receptionist denied). Idempotent insert-if-missing per
''' (role, key) pair.
''' </summary>
Public Class Migration007_ReportKeys
    Implements IMigration

    ''' <summary>
    ''' Each key listed here produces one row per role, allowed or denied according to that
    ''' role's defaults.
    ''' </summary>
    Private Shared ReadOnly NewKeys As String() = {
        "Reports.CashBook",
        "Reports.Owner",
        "Reports.Wip"
    }

    Public ReadOnly Property Version As Integer Implements IMigration.Version
        Get
            Return 7
        End Get
    End Property

    Public ReadOnly Property Description As String Implements IMigration.Description
        Get
            Return "Seed the Sprint 4 report menu keys (Reports.CashBook/.Owner/.Wip) [WA-1]"
        End Get
    End Property

    Public Sub Apply(provider As IDbProvider) Implements IMigration.Apply
        ' One timestamp is taken before the loops, so every row inserted by this run shares
        ' the same CreatedAt.
        Dim utcNow As String = DateTime.UtcNow.ToString("o")
        For Each role As String In PermissionSeeder.Roles
            ' The role's default allow-set is fetched once per role and reused for each key.
            Dim allowed = PermissionSeeder.AllowedKeys(role)
            For Each key As String In NewKeys
                ' The existence check works on each (RoleName, MenuKey) pair. A pair that is
                ' already present, whether allowed or denied, keeps its stored IsAllowed, so a
                ' later administrator change is not overwritten.
                Dim existing As Object = provider.ExecuteScalar(
                    "SELECT COUNT(*) FROM tblMenuPermissions WHERE RoleName = @a AND MenuKey = @b",
                    role, key)
                If Convert.ToInt32(existing) = 0 Then
                    ' A role outside the default set still gets an explicit row with IsAllowed
                    ' 0 rather than no row. For example, Reports.Wip for a role whose defaults
                    ' exclude it is stored as 0.
                    provider.ExecuteNonQuery(
                        "INSERT INTO tblMenuPermissions (RoleName, MenuKey, IsAllowed, CreatedAt) VALUES (@a, @b, @c, @d)",
                        role, key, If(allowed.Contains(key), 1, 0), utcNow)
                End If
            Next
        Next
    End Sub
End Class
