Imports System.Data

''' <summary>
''' Straightforward DDL and CRUD, run once against SQLite and once against SQL Server
''' with identical assertions, showing that the provider layer behaves the same in both
''' implementations.
''' </summary>
Public NotInheritable Class ProviderSmokeTest
    Inherits TestSuiteBase

    Public Overrides ReadOnly Property Name As String
        Get
            Return "Provider"
        End Get
    End Property

    Protected Overrides Sub RunChecks(ByVal provider As IDbProvider)
        ' Any provider name other than "SqlServer" falls through to the SQLite column types below.
        Dim sqlServer As Boolean = provider.ProviderName = "SqlServer"

        ' The two things that actually differ between the engines in this suite.
        Dim idColumn As String = If(sqlServer, "BIGINT IDENTITY(1,1) PRIMARY KEY", "INTEGER PRIMARY KEY AUTOINCREMENT")
        Dim blobColumn As String = If(sqlServer, "VARBINARY(MAX)", "BLOB")

        provider.ExecuteNonQuery(
            "CREATE TABLE tblSmoke (" &
            "SmokeId " & idColumn & ", " &
            "Name NVARCHAR(100) NOT NULL, " &
            "CreatedAt NVARCHAR(40) NOT NULL)")

        Check(provider.TableExists("tblSmoke"), "TableExists sees the new table")

        ' The "o" format produces a fixed-width string with seven fractional-second digits and a
        ' trailing Z; it is stored in an NVARCHAR column, so the round trip below compares plain
        ' strings with no date conversion.
        Dim stamp As String = DateTime.UtcNow.ToString("o")
        Dim first As Long = provider.ExecuteInsert(
            "INSERT INTO tblSmoke (Name, CreatedAt) VALUES (@a, @b)", New Object() {"Alpha", stamp})
        Dim second As Long = provider.ExecuteInsert(
            "INSERT INTO tblSmoke (Name, CreatedAt) VALUES (@a, @b)", New Object() {"Beta", stamp})

        Check(first > 0, "ExecuteInsert returns a positive identity")
        ' In a freshly created table both IDENTITY(1,1) and AUTOINCREMENT step by one, so two
        ' consecutive inserts must yield, for example, 1 and 2.
        Check(second = first + 1, "ExecuteInsert returns increasing identities")

        Dim rows As DataTable = provider.ExecuteQuery(
            "SELECT SmokeId, Name, CreatedAt FROM tblSmoke WHERE SmokeId = @a", first)

        Check(rows.Rows.Count = 1, "ExecuteQuery reads exactly one row back")
        Check(Convert.ToString(rows.Rows(0)("Name")) = "Alpha", "string value round-trips")
        ' The value was stored ISO-formatted, so reading it back as a string must be identical.
        Check(Convert.ToString(rows.Rows(0)("CreatedAt")) = stamp, "ISO-8601 timestamp round-trips exactly")

        ' A LEFT JOIN that misses returns a NULL side, which must arrive as DBNull.
        Dim joined As DataTable = provider.ExecuteQuery(
            "SELECT a.SmokeId, b.Name AS Other FROM tblSmoke a " &
            "LEFT JOIN tblSmoke b ON b.SmokeId = a.SmokeId + 100")

        ' The table holds only ids first and first+1, so a.SmokeId + 100 never matches and both
        ' rows come back with Other null (ids 1 and 2 look for 101 and 102); a count of 2 shows
        ' the left side was not filtered.
        Check(joined.Rows.Count = 2 AndAlso joined.Rows(0)("Other") Is DBNull.Value,
              "LEFT JOIN nulls map without ConstraintException")

        ' Binary: NULL and non-NULL.
        provider.ExecuteNonQuery("CREATE TABLE tblSmokeBlob (BlobId " & idColumn & ", Data " & blobColumn & " NULL)")

        ' AddBinaryParam works on a command, so these inserts use a connection and commands built
        ' by the provider; both commands share the one connection, which is closed at End Using.
        Using conn = provider.OpenConnection()
            Using cmd = provider.CreateCommand(conn, "INSERT INTO tblSmokeBlob (Data) VALUES (@a)")
                ' Passing Nothing exercises the NULL branch, which the Data column accepts because
                ' it is declared NULL.
                provider.AddBinaryParam(cmd, "@a", Nothing)
                cmd.ExecuteNonQuery()
            End Using
            Using cmd = provider.CreateCommand(conn, "INSERT INTO tblSmokeBlob (Data) VALUES (@a)")
                provider.AddBinaryParam(cmd, "@a", New Byte() {1, 2, 3, 4})
                cmd.ExecuteNonQuery()
            End Using
        End Using
        ' Only the row count is compared here, so this check shows both inserts were accepted, not
        ' what bytes are read back.
        Dim count As Integer = Convert.ToInt32(provider.ExecuteScalar("SELECT COUNT(*) FROM tblSmokeBlob"))
        Check(count = 2, "AddBinaryParam accepts both a NULL and a real BLOB")
    End Sub
End Class
