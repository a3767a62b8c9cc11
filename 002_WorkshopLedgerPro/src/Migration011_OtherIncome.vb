''' <summary>
''' Migration 011 -- Other income + Cash Book / OtherIncome permission keys
''' (A10.3a/BK-3, [WA-1]). Purely additive: CREATE tblOtherIncome (identity
''' pk placeholder) + an OtherIncome number sequence + the three Cash Book /
''' income keys by the same role matrix. Idempotent.
'''
''' Does NOT touch tblExpenses / tblPurchaseOrders / tblInvoices /
''' tblPayments / tblCustomers / tblVehicles / tblProducts (NX-2).
''' </summary>
Public Class Migration011_OtherIncome
    Implements IMigration

    Private Shared ReadOnly NewKeys() As String = {
        "CashBook.View",
        "OtherIncome.Record",
        "OtherIncome.Void"}

    Public ReadOnly Property Version As Integer Implements IMigration.Version
        Get
            Return 11
        End Get
    End Property

    Public ReadOnly Property Description As String Implements IMigration.Description
        Get
            Return "Other income (tblOtherIncome) + Cash Book / OtherIncome keys [A10.3] [WA-1]"
        End Get
    End Property

    Public Sub Apply(provider As IDbProvider) Implements IMigration.Apply
        ' The cast requires the provider to derive from DbProviderBase, otherwise
        ' InvalidCastException is thrown before anything is written. IdentityPkType supplies
        ' the whole key column definition, so the key's type text comes from the provider
        ' rather than being written into this statement.
        Dim pkType As String = DirectCast(provider, DbProviderBase).IdentityPkType

        ' ==============================================================
        ' 1. Other income table (additive).
        ' ==============================================================
        If Not provider.TableExists("tblOtherIncome") Then
            ' TableExists guards both this statement and the index below, so a second run
            ' skips them. A table that already exists is never altered, so a column added to
            ' this text later would not reach databases that already have tblOtherIncome.
            provider.ExecuteNonQuery(
                "CREATE TABLE tblOtherIncome ( " &
                "OtherIncomeId " & pkType & ", " &
                "IncomeNumber NVARCHAR(20) NULL, " &
                "IncomeDate NVARCHAR(40) NOT NULL, " &
                "Category NVARCHAR(40) NOT NULL, " &
                "Description NVARCHAR(400) NOT NULL, " &
                "Amount DECIMAL(18,4) NOT NULL DEFAULT 0, " &
                "PaymentMethod NVARCHAR(20) NOT NULL, " &
                "ReceivedFromName NVARCHAR(200) NOT NULL, " &
                "ReceivedByUserId BIGINT NULL, " &
                "ReceivedByActorName NVARCHAR(200) NOT NULL, " &
                "IsVoided BIT NOT NULL DEFAULT 0, " &
                "VoidReason NVARCHAR(400) NULL, " &
                "CreatedAt NVARCHAR(40) NOT NULL, " &
                "UpdatedAt NVARCHAR(40) NULL, " &
                "CONSTRAINT uq_otherincome_number UNIQUE (IncomeNumber), " &
                "CONSTRAINT fk_otherincome_user FOREIGN KEY (ReceivedByUserId) REFERENCES tblUsers(UserId))")
            ' Dates are stored as ISO text, and text written in the same round-trip format
            ' sorts in time order, so this index serves date-range filtering. It is only ever
            ' created together with the table, so it is never created twice.
            provider.ExecuteNonQuery("CREATE INDEX ix_otherincome_date ON tblOtherIncome(IncomeDate)")
        End If

        ' ==============================================================
        ' 2. Number sequence (idempotent).
        ' ==============================================================
        If Convert.ToInt32(provider.ExecuteScalar(
               "SELECT COUNT(*) FROM tblNumberSequences WHERE SequenceName = @a",
               "OtherIncome")) = 0 Then
            ' The row is inserted only when no OtherIncome sequence exists, so a rerun never
            ' resets NextNumber on a sequence already in use. The trailing arguments fill @a,
            ' @b and @c in order, so numbering starts at 1 with the WLP-INC- prefix.
            provider.ExecuteNonQuery(
                "INSERT INTO tblNumberSequences (SequenceName, Prefix, NextNumber, CreatedAt) " &
                "VALUES (@a, @b, 1, @c)",
                "OtherIncome", "WLP-INC-", DateTime.UtcNow.ToString("o"))
        End If

        ' ==============================================================
        ' 3. Permission keys (idempotent).
        ' ==============================================================
        Dim nowIso As String = DateTime.UtcNow.ToString("o")
        ' Every role gets one row per new key. With three keys and four roles, a first run
        ' inserts up to twelve rows and a rerun inserts none. nowIso is taken once, so all
        ' rows from one run share a CreatedAt value.
        For Each role In PermissionSeeder.Roles
            Dim allowed As HashSet(Of String) = PermissionSeeder.AllowedKeys(role)
            For Each k In NewKeys
                ' Existing role/key rows are skipped rather than updated, so an IsAllowed
                ' value changed after seeding survives reruns. A new row gets 1 when the
                ' role's AllowedKeys set contains the key and 0 otherwise.
                If Convert.ToInt32(provider.ExecuteScalar(
                       "SELECT COUNT(*) FROM tblMenuPermissions WHERE RoleName = @a AND MenuKey = @b",
                       role, k)) = 0 Then
                    provider.ExecuteNonQuery(
                        "INSERT INTO tblMenuPermissions (RoleName, MenuKey, IsAllowed, CreatedAt) " &
                        "VALUES (@a, @b, @c, @d)",
                        role, k, If(allowed.Contains(k), 1, 0), nowIso)
                End If
            Next
        Next
    End Sub

End Class
