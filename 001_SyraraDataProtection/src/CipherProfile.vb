Imports System
Imports System.Diagnostics
Imports Microsoft.Data.Sqlite

''' <summary>
''' The cipher profile side of the data-protection framework. It holds, in one canonical
''' place, the SQLCipher cipher profile that the application pins process-wide.
''' </summary>
''' <remarks>
''' <para>
''' The hardened profile is the <see cref="ReadFormPragmas"/> set: 256,000 iterations,
''' HMAC-SHA512, PBKDF2-HMAC-SHA512 and no plaintext header. Two things must both hold
''' for it to apply:
'''
''' 1. The SQLite provider must be initialized
'''    (<c>SQLitePCL.Batteries_V2.Init()</c>) before any SQLCipher pragma is issued.
''' 2. The cipher defaults must be pinned process-wide with the
'''    <c>cipher_default_*</c> pragmas.
'''
''' <see cref="EnsureProviderAndPin"/> does both. It initializes the provider and then
''' applies the cipher defaults on a short-lived in-memory connection.
''' <see cref="OpenKeyed"/> is a convenience for one-off keyed opens by tools that
''' don't manage their own connections.
''' </para>
''' <para>
''' This class knows only <i>which</i> pragmas make up the cipher profile, so it is
''' generic to any SQLCipher application. Every product-specific value lives on the
''' installed <see cref="DataProtectionProfile"/>.
''' </para>
''' </remarks>
Public NotInheritable Class CipherProfile
    ''' <summary>
    ''' The private constructor keeps the class from being instantiated, since it only holds
    ''' shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ' The cipher profile for a connection, meant to be applied right after open and
    ' before any other statement runs. Every value is explicit, so the on-disk format
    ' is deterministic and does not depend on the defaults of a particular SQLCipher
    ' build or platform. The high work factor is paid when a key is derived; after
    ' that, reads are cheap.
    Public Shared ReadOnly ReadFormPragmas As String() = New String() {
        "PRAGMA cipher_page_size = 4096;",
        "PRAGMA kdf_iter = 256000;",
        "PRAGMA cipher_hmac_algorithm = HMAC_SHA512;",
        "PRAGMA cipher_kdf_algorithm = PBKDF2_HMAC_SHA512;",
        "PRAGMA cipher_plaintext_header_size = 0;"
    }

    ' The same parameters expressed as cipher_default_* settings. They are a FROZEN
    ' ON-DISK CONTRACT: every database produced so far was encrypted with them, and
    ' cipher_default_* values are not stored in the file, so this set must be carried
    ' forward unchanged.
    Private Shared ReadOnly CipherDefaultPragmas As String() = New String() {
        "PRAGMA cipher_default_page_size = 4096;",
        "PRAGMA cipher_default_kdf_iter = 256000;",
        "PRAGMA cipher_default_hmac_algorithm = HMAC_SHA512;",
        "PRAGMA cipher_default_kdf_algorithm = PBKDF2_HMAC_SHA512;",
        "PRAGMA cipher_default_plaintext_header_size = 0;"
    }

    ' True once the cipher_default_* values have been pinned process-wide. It is set
    ' by PinDefaults, so it cannot be ReadOnly.
    Private Shared _defaultsPinned As Boolean

    ''' <summary>
    ''' True once the cipher_default_* values have been pinned process-wide, that is,
    ''' after a successful call to <see cref="EnsureProviderAndPin"/>.
    ''' </summary>
    Public Shared ReadOnly Property DefaultsPinned As Boolean
        Get
            ' This stays False after a failed pin, because PinDefaults swallows the exception.
            ' Callers can read it to learn whether later connections get the hardened defaults
            ' or must apply ReadFormPragmas themselves.
            Return _defaultsPinned
        End Get
    End Property

    ''' <summary>
    ''' Initializes the SQLite provider (<c>SQLitePCL.Batteries_V2.Init()</c>) and pins
    ''' the cipher defaults process-wide.
    ''' </summary>
    ''' <remarks>
    ''' This must run *before* any SQLCipher <c>PRAGMA key</c> is issued. The pin opens
    ''' a private throwaway in-memory connection, applies the cipher_default_* pragmas
    ''' and closes it again.
    ''' </remarks>
    Public Shared Sub EnsureProviderAndPin()
        SQLitePCL.Batteries_V2.Init()
        PinDefaults()
    End Sub

    Private Shared Sub PinDefaults()
        Try
            ' A throwaway in-memory connection that is used only to issue the
            ' process-wide cipher_default_* pragmas, then disposed.
            Using anchor As New SqliteConnection("Data Source=:memory:")
                anchor.Open()
                For Each sql As String In CipherDefaultPragmas
                    ApplyPragma(anchor, sql)
                Next
            End Using
            _defaultsPinned = True

        Catch ex As Exception
            ' The defaults could not be pinned, so a database opened later must carry
            ' its own explicit profile.
            Debug.WriteLine("CipherProfile: failed to pin cipher defaults: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Opens a keyed SQLCipher connection at <paramref name="databasePath"/>.
    ''' </summary>
    ''' <remarks>
    ''' For one-off keyed opens by tools that don't manage their own connections. The
    ''' caller owns the returned connection and is responsible for disposing of it.
    ''' The cipher-profile defaults must already be pinned by
    ''' <see cref="EnsureProviderAndPin"/>.
    ''' </remarks>
    Public Shared Function OpenKeyed(ByVal databasePath As String, ByVal passphrase As String) As SqliteConnection
        ' Password goes into the connection string, so Microsoft.Data.Sqlite keys the
        ' connection while it opens, before any other statement.
        Dim builder As New SqliteConnectionStringBuilder() With {.DataSource = databasePath}
        ' A null or empty passphrase leaves Password unset, so the file is opened with no key
        ' at all.
        If Not String.IsNullOrEmpty(passphrase) Then
            builder.Password = passphrase
        End If

        ' No ReadFormPragmas are run here, so this connection's cipher parameters are the
        ' process-wide defaults that EnsureProviderAndPin pinned.
        Dim conn As New SqliteConnection(builder.ConnectionString)
        ' An exception from Open reaches the caller unchanged, and IsNotADatabase can be used
        ' to classify it.
        conn.Open()
        Return conn
    End Function

    ''' <summary>
    ''' Indicates whether a <see cref="SqliteException"/> is SQLCipher's "file is
    ''' not a database" failure, which is the signature of a wrong or missing passphrase.
    ''' </summary>
    Public Shared Function IsNotADatabase(ByVal ex As SqliteException) As Boolean
        ' Either signal counts: a numeric SqliteErrorCode of 26, or the phrase "not a
        ' database" anywhere in the message, matched case-insensitively. A null message simply
        ' fails the second test.
        Return ex.SqliteErrorCode = 26 OrElse (ex.Message IsNot Nothing AndAlso ex.Message.IndexOf("not a database", StringComparison.OrdinalIgnoreCase) >= 0)
    End Function

    Private Shared Sub ApplyPragma(ByVal conn As SqliteConnection, ByVal sql As String)
        Using cmd As SqliteCommand = conn.CreateCommand()
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
        End Using
    End Sub
End Class
