''' <summary>
''' Database access used by the suites and services: raw commands with explicit parameters,
''' one-shot Execute calls, and RunInTransaction, which hands the work a connection and
''' transaction.
''' </summary>
Public Interface IDbProvider
    Function OpenConnection() As IDbConnection
    Function CreateCommand(conn As IDbConnection, sql As String) As IDbCommand
    Sub AddParam(cmd As IDbCommand, name As String, value As Object)
    Sub AddBinaryParam(cmd As IDbCommand, name As String, bytesOrNull As Byte())
    Function ExecuteNonQuery(sql As String, ParamArray params As Object()) As Integer
    Function ExecuteQuery(sql As String, ParamArray params As Object()) As DataTable
    Function ExecuteScalar(sql As String, ParamArray params As Object()) As Object
    Function ExecuteInsert(sql As String, ParamArray params As Object()) As Long
    ''' <summary>
    ''' Commands made inside the work must have Transaction set to the supplied tx, as the
    ''' search seed does.
    ''' </summary>
    Sub RunInTransaction(work As Action(Of IDbConnection, IDbTransaction))
    ReadOnly Property ProviderName As String
    ReadOnly Property LastInsertIdSql As String
    Function TableExists(name As String) As Boolean
    ''' <summary>
    ''' SQL type names that differ per provider, for schema statements.
    ''' </summary>
    ReadOnly Property IdentityPkType As String
    ReadOnly Property TextMaxType As String
    ReadOnly Property BlobType As String
End Interface
