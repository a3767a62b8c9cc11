''' <summary>
''' Owner-maintainable Cash Book categories [W-5]:
'''   1. Create tblCashCategories (typed Expense/Income; built-ins seeded as
'''      rows, flagged IsBuiltIn).
'''   2. Add the CashBook.ManageCategories key to the role presets from
'''      PermissionSeeder: INSERT IF MISSING per role, so a role that already
'''      holds a row with this key is never overwritten (idempotent; never
'''      UPDATE an existing row).
''' </summary>
Public Class Migration013_CashCategories
    Implements IMigration

    ''' <summary>
    ''' Adds owner-editable cash categories and a permission key for managing them. Apply creates
    ''' tblCashCategories with its type index when the table is absent, seeds Expense names from
    ''' ExpenseCategories.All() and Income names from OtherIncomeService.Categories, then gives
    ''' every role in PermissionSeeder.Roles one tblMenuPermissions row per key in NewKeys. Each
    ''' write is preceded by a COUNT lookup, so a rerun only fills gaps. NewKeys lists the
    ''' permission keys this step introduces.
    ''' </summary>
    Private Shared ReadOnly NewKeys As String() = {"CashBook.ManageCategories"}

    Public ReadOnly Property Version As Integer Implements IMigration.Version
        Get
            Return 13
        End Get
    End Property

    Public ReadOnly Property Description As String Implements IMigration.Description
        Get
            Return "Owner-maintainable Cash Book categories (tblCashCategories) + CashBook.ManageCategories key [W-5] [WA-1]"
        End Get
    End Property

    Public Sub Apply(provider As IDbProvider) Implements IMigration.Apply
        ' 1. tblCashCategories: pk identity and CreatedAt/UpdatedAt as NVARCHAR
        '    per the project's text-timestamp convention.
        Dim identityPk As String = DirectCast(provider, DbProviderBase).IdentityPkType
        ' The index is created inside the same guard, so it is only attempted together with the
        ' table.
        If Not provider.TableExists("tblCashCategories") Then
            provider.ExecuteNonQuery(
                "CREATE TABLE tblCashCategories (" &
                " CashCategoryId " & identityPk & "," &
                " CategoryType NVARCHAR(20) NOT NULL," &
                " Name NVARCHAR(60) NOT NULL," &
                " IsBuiltIn BIT NOT NULL DEFAULT 0," &
                " IsActive BIT NOT NULL DEFAULT 1," &
                " CreatedAt NVARCHAR(40) NOT NULL," &
                " UpdatedAt NVARCHAR(40) NULL," &
                " CONSTRAINT uq_cashcat_type_name UNIQUE (CategoryType, Name)" &
                ")",
                New Object() {})
            provider.ExecuteNonQuery(
                "CREATE INDEX ix_cashcat_type ON tblCashCategories(CategoryType)",
                New Object() {})
        End If

        ' 2. Built-in seed rows — the ExpenseCategories set and the
        '    OtherIncomeService.Categories set. INSERT IF MISSING per
        '    (type, name) so a re-run or an owner-deactivated built-in is never
        '    reactivated or duplicated.
        Dim now As String = DateTime.UtcNow.ToString("o")
        ' Uniqueness is on (CategoryType, Name), so a name present in both lists yields two rows,
        ' one Expense and one Income.
        For Each name In ExpenseCategories.All()
            SeedBuiltIn(provider, "Expense", name, now)
        Next
        For Each name In OtherIncomeService.Categories
            SeedBuiltIn(provider, "Income", name, now)
        Next

        ' 3. Role-scoped key seed: each new key is INSERTed once for each role
        '    missing it, allowed as the role's preset says. A role already
        '    holding the key is never touched (no UPDATE path at all).
        For Each roleName In PermissionSeeder.Roles
            ' Every role missing the key gets a row, with IsAllowed 1 when its preset includes the
            ' key and 0 otherwise, so a role outside the preset still ends up with an explicit
            ' denied row.
            Dim allowed As HashSet(Of String) = PermissionSeeder.AllowedKeys(roleName)
            For Each key In NewKeys
                If Convert.ToInt32(provider.ExecuteScalar(
                    "SELECT COUNT(*) FROM tblMenuPermissions WHERE RoleName = @a AND MenuKey = @b",
                    New Object() {roleName, key})) = 0 Then
                    provider.ExecuteNonQuery(
                        "INSERT INTO tblMenuPermissions (RoleName, MenuKey, IsAllowed, CreatedAt) VALUES (@a, @b, @c, @d)",
                        New Object() {roleName, key, If(allowed.Contains(key), 1, 0), now})
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' IsBuiltIn = 1 separates seeded rows from owner-added ones, which take the column default 0.
    ''' An existing row with the same type and name, active or not, blocks the insert.
    ''' </summary>
    Private Shared Sub SeedBuiltIn(provider As IDbProvider, categoryType As String, name As String, now As String)
        If Convert.ToInt32(provider.ExecuteScalar(
            "SELECT COUNT(*) FROM tblCashCategories WHERE CategoryType = @a AND Name = @b",
            New Object() {categoryType, name})) = 0 Then
            provider.ExecuteNonQuery(
                "INSERT INTO tblCashCategories (CategoryType, Name, IsBuiltIn, IsActive, CreatedAt) VALUES (@a, @b, 1, 1, @c)",
                New Object() {categoryType, name, now})
        End If
    End Sub

End Class
