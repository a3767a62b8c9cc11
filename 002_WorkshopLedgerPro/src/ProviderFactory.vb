Imports System.Data.SqlClient
Imports System.IO

''' <summary>
''' Static-only: the private constructor prevents instances.
''' </summary>
Public NotInheritable Class ProviderFactory
    Private Sub New()
    End Sub

    Public Shared Function Create(config As AppConfig) As IDbProvider
        ' Only "SqlServer" in any case selects the server; every other value, including an empty
        ' one, falls through to SQLite.
        If String.Equals(config.DatabaseProvider, "SqlServer", StringComparison.OrdinalIgnoreCase) Then
            Dim csFromConfig = BuildSqlServerConnectionString(config)
            Return New SqlServerProvider(csFromConfig)
        End If
        Dim dbPath = SqlitePath(config)
        ' The key store supplies the database key; it is told whether the
        ' database file already exists.
        Dim ks = Syrara.DataProtection.KeyStore.Acquire(AppPaths.ConfigFolder, File.Exists(dbPath))
        Return New SQLiteProvider(dbPath, ks.DatabasePassphrase)
    End Function

    Public Shared Function SqlitePath(config As AppConfig) As String
        If Not String.IsNullOrEmpty(config.SQLiteDatabasePath) Then Return config.SQLiteDatabasePath
        Return AppPaths.DefaultSqlitePath
    End Function

    ''' <summary>
    ''' Acquires the same key-store passphrase that Create would use, without constructing a
    ''' provider.
    ''' </summary>
    Public Shared Function SqlitePassphrase(config As AppConfig) As String
        ' Single key-store source: Syrara.DataProtection.KeyStore.
        Dim dbPath = SqlitePath(config)
        Return Syrara.DataProtection.KeyStore.Acquire(AppPaths.ConfigFolder, File.Exists(dbPath)).DatabasePassphrase
    End Function

    Public Shared Function BuildSqlServerConnectionString(config As AppConfig) As String
        Dim builder As New SqlConnectionStringBuilder()
        builder.DataSource = config.SqlServerHost
        builder.InitialCatalog = config.SqlServerDatabaseName
        ' Only "Sql" in any case uses a SQL login with the unprotected password; every other auth
        ' mode gets integrated security.
        If String.Equals(config.SqlServerAuthMode, "Sql", StringComparison.OrdinalIgnoreCase) Then
            builder.UserID = config.SqlServerUser
            builder.Password = ConfigService.UnprotectPassword(config.SqlServerEncryptedPassword)
        Else
            builder.IntegratedSecurity = True
        End If
        ' Keeps server certificate validation on whenever the connection is encrypted.
        builder.TrustServerCertificate = False
        Return builder.ConnectionString
    End Function
End Class
