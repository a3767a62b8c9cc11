Imports System.Data.SqlClient

''' <summary>
''' Opens a fresh SqlConnection per call with no retry, so open errors reach the caller directly.
''' </summary>
Public Class SqlServerProvider
    Inherits DbProviderBase

    Private ReadOnly _connectionString As String

    Public Sub New(connectionString As String)
        _connectionString = connectionString
    End Sub

    Public Overrides Function OpenConnection() As IDbConnection
        Dim conn As New SqlConnection(_connectionString)
        conn.Open()
        Return conn
    End Function

    Public Overrides Function CreateCommand(conn As IDbConnection, sql As String) As IDbCommand
        Return New SqlCommand(sql, CType(conn, SqlConnection))
    End Function

    Public Overrides Sub AddParam(cmd As IDbCommand, name As String, value As Object)
        ' SqlParameter infers the SQL type from the value; Nothing binds as NULL.
        cmd.Parameters.Add(New SqlParameter(name, If(value Is Nothing, CType(DBNull.Value, Object), value)))
    End Sub

    Public Overrides Sub AddBinaryParam(cmd As IDbCommand, name As String, bytesOrNull As Byte())
        ' Declared VarBinary so that a NULL binary value still has a type.
        Dim p As New SqlParameter(name, SqlDbType.VarBinary)
        p.Value = If(bytesOrNull Is Nothing, CType(DBNull.Value, Object), bytesOrNull)
        cmd.Parameters.Add(p)
    End Sub

    Public Overrides ReadOnly Property ProviderName As String
        Get
            Return "SqlServer"
        End Get
    End Property

    ' SCOPE_IDENTITY() is unaffected by triggers; it runs in the same batch
    ' as the insert.
    Public Overrides ReadOnly Property LastInsertIdSql As String
        Get
            ' ExecuteScalar reads this SELECT's value because the INSERT itself returns no rows.
            ' The cast turns SCOPE_IDENTITY's decimal into Int64, and a NULL makes ExecuteInsert
            ' throw.
            Return "; SELECT CAST(SCOPE_IDENTITY() AS BIGINT);"
        End Get
    End Property

    Public Overrides Function TableExists(name As String) As Boolean
        ' sys.tables covers every schema, so a table of that name in any schema counts.
        Return Convert.ToInt64(ExecuteScalar(
        "SELECT COUNT(*) FROM sys.tables WHERE name = @a",
        name)) > 0
    End Function
End Class
