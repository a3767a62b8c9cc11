''' <summary>
''' Seeds the Price Book maintenance menu key (A-8) added with the Price Book domain
''' (ADR 0007). Same Migration007 report-key pattern, but narrower: PriceBook.Manage
''' is seeded DIRECTLY from the role defaults (PermissionSeeder.AllowedKeys), matching
''' the migration precedent — an existing install never holds the key, so inserting per
''' role's default allow-set lands it allowed for Admin/Supervisor (who run the
''' catalogue) and denied for the writer/viewer roles (who must not see a maintenance
''' screen). Idempotent insert-if-missing per (role, key).
''' </summary>
Public Class Migration010_PriceBookKey
    Implements IMigration

    ''' <summary>
    ''' Only one key is seeded, but the loop below handles any number of keys; each key yields
    ''' one row per role.
    ''' </summary>
    Private Shared ReadOnly NewKeys As String() = {
        "PriceBook.Manage"
    }

    ''' <summary>
    ''' Version 10 follows the job-segment migration in MigrationCatalogue.All.
    ''' </summary>
    Public ReadOnly Property Version As Integer Implements IMigration.Version
        Get
            Return 10
        End Get
    End Property

    Public ReadOnly Property Description As String Implements IMigration.Description
        Get
            Return "Seed the Price Book maintenance key (PriceBook.Manage) [A-8] [WA-1]"
        End Get
    End Property

    Public Sub Apply(provider As IDbProvider) Implements IMigration.Apply
        ' All rows inserted by this run share this CreatedAt.
        Dim utcNow As String = DateTime.UtcNow.ToString("o")
        For Each role As String In PermissionSeeder.Roles
            ' This is fetched once per role. Whether PriceBook.Manage is allowed depends
            ' solely on whether it appears in this set.
            Dim allowed = PermissionSeeder.AllowedKeys(role)
            For Each key As String In NewKeys
                Dim existing As Object = provider.ExecuteScalar(
                    "SELECT COUNT(*) FROM tblMenuPermissions WHERE RoleName = @a AND MenuKey = @b",
                    role, key)
                ' A (role, key) pair that is already present keeps its stored IsAllowed, so a
                ' permission edited after seeding survives a repeat run.
                If Convert.ToInt32(existing) = 0 Then
                    ' Roles whose defaults omit the key receive an explicit denied row with
                    ' IsAllowed 0, so every role in PermissionSeeder.Roles ends up with a row
                    ' for it.
                    provider.ExecuteNonQuery(
                        "INSERT INTO tblMenuPermissions (RoleName, MenuKey, IsAllowed, CreatedAt) VALUES (@a, @b, @c, @d)",
                        role, key, If(allowed.Contains(key), 1, 0), utcNow)
                End If
            Next
        Next
    End Sub
End Class
