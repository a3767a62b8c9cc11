''' <summary>
''' Owner-maintainable JOB categories [JOB-001]:
'''   1. Create tblJobCategories (job-level classes Injector Service /
'''      Diagnostics / Battery / Tyres / Fleet Maintenance …; name-only).
'''      Built-ins are seeded as rows, flagged IsBuiltIn.
'''   2. Add the JobCategories.Manage key to the role presets, exactly the
'''      Migration013 (CashBook.ManageCategories) precedent: INSERT IF MISSING
'''      per role, so a role already holding the key is never overwritten.
''' </summary>
Public Class Migration014_JobCategories
    Implements IMigration

    ''' <summary>
    ''' Adds owner-editable job categories and the JobCategories.Manage permission key. Apply
    ''' creates tblJobCategories when absent, inserts each BuiltIns name not already present, then
    ''' writes one tblMenuPermissions row per role for each NewKeys entry, skipping any role that
    ''' already holds it. BuiltIns are flagged IsBuiltIn, and one createdAt value stamps both the
    ''' category rows and the permission rows.
    ''' </summary>
    Private Shared ReadOnly BuiltIns As String() = {
        "Injector Service", "Diagnostics", "Battery", "Tyres",
        "Fleet Maintenance", "General Repair", "Other"}

    Private Shared ReadOnly NewKeys As String() = {"JobCategories.Manage"}

    Public ReadOnly Property Version As Integer Implements IMigration.Version
        Get
            Return 14
        End Get
    End Property

    Public ReadOnly Property Description As String Implements IMigration.Description
        Get
            Return "Owner-maintainable job categories (tblJobCategories) + JobCategories.Manage key [JOB-001] [WA-1]"
        End Get
    End Property

    Public Sub Apply(provider As IDbProvider) Implements IMigration.Apply
        Dim identityPk As String = DirectCast(provider, DbProviderBase).IdentityPkType
        ' Unlike cash categories, there is no type column; Name alone is unique, so a name can
        ' exist only once.
        If Not provider.TableExists("tblJobCategories") Then
            provider.ExecuteNonQuery(
                "CREATE TABLE tblJobCategories (" &
                " JobCategoryId " & identityPk & "," &
                " Name NVARCHAR(60) NOT NULL," &
                " IsBuiltIn BIT NOT NULL DEFAULT 0," &
                " IsActive BIT NOT NULL DEFAULT 1," &
                " CreatedAt NVARCHAR(40) NOT NULL," &
                " UpdatedAt NVARCHAR(40) NULL," &
                " CONSTRAINT uq_jobcat_name UNIQUE (Name)" &
                ")",
                New Object() {})
        End If

        ' Built-in seed rows: INSERT IF MISSING per name — a re-run or an
        ' owner-deactivated built-in is never reactivated or duplicated.
        Dim createdAt As String = DateTime.UtcNow.ToString("o")
        ' A name already present, built-in or owner-added, active or not, is skipped, so an owner
        ' row named Tyres stays as the owner left it.
        For Each name In BuiltIns
            If Convert.ToInt32(provider.ExecuteScalar(
                "SELECT COUNT(*) FROM tblJobCategories WHERE Name = @a",
                New Object() {name})) = 0 Then
                provider.ExecuteNonQuery(
                    "INSERT INTO tblJobCategories (Name, IsBuiltIn, IsActive, CreatedAt) VALUES (@a, 1, 1, @b)",
                    New Object() {name, createdAt})
            End If
        Next

        For Each roleName In PermissionSeeder.Roles
            ' Same rule as the cash-category step: IsAllowed follows the role's preset, and a role
            ' that already holds the key is skipped entirely.
            Dim allowed As HashSet(Of String) = PermissionSeeder.AllowedKeys(roleName)
            For Each key In NewKeys
                If Convert.ToInt32(provider.ExecuteScalar(
                    "SELECT COUNT(*) FROM tblMenuPermissions WHERE RoleName = @a AND MenuKey = @b",
                    New Object() {roleName, key})) = 0 Then
                    provider.ExecuteNonQuery(
                        "INSERT INTO tblMenuPermissions (RoleName, MenuKey, IsAllowed, CreatedAt) VALUES (@a, @b, @c, @d)",
                        New Object() {roleName, key, If(allowed.Contains(key), 1, 0), createdAt})
                End If
            Next
        Next
    End Sub

End Class
