''' <summary>
''' Shared plumbing for both engines. Subclasses supply connections, commands, parameter binding and
''' identity SQL, and this class builds the open-run-dispose helpers, transactions and DDL type
''' names on top of them.
''' </summary>
Public MustInherit Class DbProviderBase
    Implements IDbProvider

    Public MustOverride Function OpenConnection() As IDbConnection Implements IDbProvider.OpenConnection
    Public MustOverride Function CreateCommand(conn As IDbConnection, sql As String) As IDbCommand Implements IDbProvider.CreateCommand
    Public MustOverride Sub AddParam(cmd As IDbCommand, name As String, value As Object) Implements IDbProvider.AddParam
    Public MustOverride Sub AddBinaryParam(cmd As IDbCommand, name As String, bytesOrNull As Byte()) Implements IDbProvider.AddBinaryParam
    Public MustOverride ReadOnly Property ProviderName As String Implements IDbProvider.ProviderName
    Public MustOverride ReadOnly Property LastInsertIdSql As String Implements IDbProvider.LastInsertIdSql
    Public MustOverride Function TableExists(name As String) As Boolean Implements IDbProvider.TableExists

    ''' <summary>
    ''' The DDL type choices below key off the subclass's ProviderName, ignoring case.
    ''' </summary>
    Private ReadOnly Property IsSqlServer As Boolean
        Get
            Return String.Equals(ProviderName, "SqlServer", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    ''' <summary>
    ''' Gives the column type text for schema scripts, so one CREATE TABLE template serves both
    ''' engines.
    ''' </summary>
    Public ReadOnly Property IdentityPkType As String Implements IDbProvider.IdentityPkType
        Get
            If IsSqlServer Then Return "BIGINT IDENTITY(1,1) PRIMARY KEY"
            Return "INTEGER PRIMARY KEY AUTOINCREMENT"
        End Get
    End Property

    Public ReadOnly Property TextMaxType As String Implements IDbProvider.TextMaxType
        Get
            If IsSqlServer Then Return "NVARCHAR(MAX)"
            Return "TEXT"
        End Get
    End Property

    Public ReadOnly Property BlobType As String Implements IDbProvider.BlobType
        Get
            If IsSqlServer Then Return "VARBINARY(MAX)"
            Return "BLOB"
        End Get
    End Property

    Protected Sub BindPositional(cmd As IDbCommand, params As Object())
        If params Is Nothing Then Return
        For i As Integer = 0 To params.Length - 1
            AddParam(cmd, "@" & ChrW(97 + i), params(i))
        Next
    End Sub

    ''' <summary>
    ''' Each helper opens its own connection and disposes it on return, so two calls never share a
    ''' transaction; use RunInTransaction for work that must commit together.
    ''' </summary>
    Public Function ExecuteNonQuery(sql As String, ParamArray params As Object()) As Integer Implements IDbProvider.ExecuteNonQuery
        Using conn = OpenConnection()
            Using cmd = CreateCommand(conn, sql)
                BindPositional(cmd, params)
                Return cmd.ExecuteNonQuery()
            End Using
        End Using
    End Function

    Public Function ExecuteScalar(sql As String, ParamArray params As Object()) As Object Implements IDbProvider.ExecuteScalar
        Using conn = OpenConnection()
            Using cmd = CreateCommand(conn, sql)
                BindPositional(cmd, params)
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The reader is copied fully into a DataTable before the connection is disposed, so the result
    ''' stays usable after the call returns.
    ''' </summary>
    Public Function ExecuteQuery(sql As String, ParamArray params As Object()) As DataTable Implements IDbProvider.ExecuteQuery
        Using conn = OpenConnection()
            Using cmd = CreateCommand(conn, sql)
                BindPositional(cmd, params)
                Using reader = cmd.ExecuteReader()
                    Return ReaderToTable(reader)
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Appends the provider's identity suffix directly to sql, so sql must be a single INSERT with
    ''' no trailing semicolon; the first scalar returned is the new id. A Nothing or DBNull result
    ''' raises InvalidOperationException.
    ''' </summary>
    Public Function ExecuteInsert(sql As String, ParamArray params As Object()) As Long Implements IDbProvider.ExecuteInsert
        Using conn = OpenConnection()
            Using cmd = CreateCommand(conn, sql & LastInsertIdSql)
                BindPositional(cmd, params)
                Dim result = cmd.ExecuteScalar()
                If result Is Nothing OrElse Convert.IsDBNull(result) Then
                    Throw New InvalidOperationException("ExecuteInsert returned no identity value.")
                End If
                Return Convert.ToInt64(result)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' work gets the open connection and the transaction, and must attach the transaction to each
    ''' command it creates. Commit runs only if work returns normally.
    ''' </summary>
    Public Sub RunInTransaction(work As Action(Of IDbConnection, IDbTransaction)) Implements IDbProvider.RunInTransaction
        Using conn = OpenConnection()
            Using txn = conn.BeginTransaction()
                Try
                    work(conn, txn)
                    txn.Commit()
                Catch
                    ' A failing rollback is swallowed so that Throw rethrows the original
                    ' exception rather than the rollback error.
                    Try
                        txn.Rollback()
                    Catch
                    End Try
                    Throw
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Every column allows DBNull, and row values that come back as Nothing are stored as DBNull.
    ''' </summary>
    Protected Function ReaderToTable(reader As IDataReader) As DataTable
        Dim dt As New DataTable()
        ' SQLite columns take their type from the declared column type; other providers use the
        ' reader's field type, or Object when it reports none.
        Dim isSQLite = String.Equals(ProviderName, "SQLite", StringComparison.OrdinalIgnoreCase)
        ' An expression column (SUM(...), CASE ...) has no declared type, and the reader names the
        ' first row's storage class for it instead, so such a column takes Object.
        Dim schema = If(isSQLite AndAlso reader.FieldCount > 0, reader.GetSchemaTable(), Nothing)
        For i = 0 To reader.FieldCount - 1
            Dim fieldType As Type
            If isSQLite Then
                fieldType = If(True.Equals(schema.Rows(i)("IsExpression")), GetType(Object), SqliteDeclaredColumnType(reader, i))
            Else
                fieldType = If(reader.GetFieldType(i), GetType(Object))
            End If
            Dim col As New DataColumn(reader.GetName(i), fieldType)
            col.AllowDBNull = True
            dt.Columns.Add(col)
        Next
        While reader.Read()
            Dim row = dt.NewRow()
            For i = 0 To reader.FieldCount - 1
                Dim v = reader.GetValue(i)
                row(i) = If(v Is Nothing, DBNull.Value, v)
            Next
            dt.Rows.Add(row)
        End While
        Return dt
    End Function

    ' Resolve the CLR type a Microsoft.Data.Sqlite reader column will accept,
    ' from the column's *declared* SQLite type. Columns with no declared type
    ' (e.g. those yielded by compound SELECTs such as UNION / INTERSECT /
    ' EXCEPT) fall back to Object, which accepts any value without a cast.
    Private Shared Function SqliteDeclaredColumnType(reader As IDataReader, i As Integer) As Type
        Dim decl As String = Nothing
        ' If the type lookup throws, decl stays empty and the column falls back to Object.
        Try
            decl = reader.GetDataTypeName(i)
        Catch
        End Try
        ' Checks run in order and the first match wins. "FLOATING POINT" hits FLOA and maps to
        ' Double before the INT check is reached, while "BIGINT" falls through to Long. "BIT" must
        ' match exactly.
        If Not String.IsNullOrEmpty(decl) Then
            Dim d = decl.ToUpperInvariant()
            If d.Contains("CHAR") OrElse d.Contains("CLOB") OrElse d.Contains("TEXT") Then Return GetType(String)
            If d.Contains("BLOB") OrElse d.Contains("BINARY") Then Return GetType(Byte())
            If d.Contains("DECIMAL") OrElse d.Contains("NUMERIC") OrElse d.Contains("MONEY") Then Return GetType(Decimal)
            If d.Contains("REAL") OrElse d.Contains("FLOA") OrElse d.Contains("DOUB") Then Return GetType(Double)
            If d = "BIT" Then Return GetType(Boolean)
            If d.Contains("INT") Then Return GetType(Long) ' INT, INTEGER, BIGINT, TINYINT...
        End If
        Return GetType(Object)
    End Function
End Class
