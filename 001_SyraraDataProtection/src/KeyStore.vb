Imports System
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' The per-machine key store: the DPAPI-wrapped database passphrase that the
''' product's SQLCipher layer uses as its key.
''' </summary>
''' <remarks>
''' <para>
''' The store is a single <c>dbkeystore.bin</c> in the product's per-machine folder.
''' On first run the secret is generated and wrapped with the OS DPAPI (machine scope)
''' plus a product entropy. On later runs the DPAPI wrap is unwrapped.
''' </para>
''' </remarks>
Public Class KeyStore

    ''' <summary>The store file name. It is frozen on disk, so it never changes.</summary>
    Public Const KeyStoreFileName As String = "dbkeystore.bin"

    ''' <summary>Store-file envelope version 1: a product marker, a format version,
    ''' then the length-prefixed DPAPI blob. Frozen on disk. Bump it only when the
    ''' layout changes, and then keep reading the old format as well.</summary>
    Private Const MarkerFormat As Byte = 1

    ''' <summary>
    ''' The folder is not checked at construction. StorePath joins it with the fixed file name,
    ''' and SaveTo creates the folder when it is missing.
    ''' </summary>
    Private ReadOnly _folder As String
    ''' <summary>
    ''' This is Nothing until Initialize or RestoreFrom runs. DatabasePassphrase returns the
    ''' field as is, so reading it earlier yields Nothing.
    ''' </summary>
    Private _dbPassphrase As String

    ''' <summary>
    ''' The constructor only stores the folder. No file is touched until Exists, Initialize or
    ''' RestoreFrom is called.
    ''' </summary>
    Public Sub New(ByVal folder As String)
        _folder = folder
    End Sub

    ''' <summary>
    ''' The entropy is read from the installed profile on every wrap and unwrap. Current must
    ''' therefore be installed first and must hold the same bytes that were used when the file
    ''' was written, or Unprotect fails.
    ''' </summary>
    Private Shared ReadOnly Property Entropy As Byte()
        Get
            Return DataProtectionProfile.Current.KeyStoreEntropy
        End Get
    End Property

    ''' <summary>
    ''' The marker is also read live from the profile. SaveTo writes it as the first byte, and
    ''' LoadFrom compares against it.
    ''' </summary>
    Private Shared ReadOnly Property MarkerProduct As Byte
        Get
            Return DataProtectionProfile.Current.KeyStoreMarker
        End Get
    End Property

    ''' <summary>The full path of the store file.</summary>
    Public ReadOnly Property StorePath As String
        Get
            ' The file name cannot be overridden; only the folder varies between instances.
            Return Path.Combine(_folder, KeyStoreFileName)
        End Get
    End Property

    ''' <summary>The recovered passphrase, used as the SQLCipher <c>PRAGMA key</c>.
    ''' Never log it or let it reach the UI.</summary>
    Public ReadOnly Property DatabasePassphrase As String
        Get
            Return _dbPassphrase
        End Get
    End Property

    ''' <summary>True when a store file exists on this machine.</summary>
    Public Function Exists() As Boolean
        ' This checks only that the file is present. A present but corrupt file still makes
        ' Initialize throw.
        Return File.Exists(StorePath)
    End Function

    ''' <summary>
    ''' Brings up the key store.
    ''' </summary>
    ''' <remarks>
    ''' On first run this generates and wraps a fresh passphrase and writes the store.
    ''' On every later run it unwraps the existing store, and throws if that store
    ''' cannot be read back.
    ''' </remarks>
    Public Sub Initialize()
        ' The branch depends on the file alone. An existing store is never regenerated and a
        ' missing one always is, which is why Acquire looks for an existing database before
        ' calling this.
        If File.Exists(StorePath) Then
            LoadFrom(StorePath)
        Else
            ' Generation happens before the write so that SaveTo has a passphrase to wrap. If
            ' SaveTo then throws, the generated passphrase stays in memory but no store exists
            ' on disk.
            GenerateNew()
            SaveTo(StorePath)
        End If
    End Sub

    ''' <summary>
    ''' Brings up the key store, choosing the right branch for what the machine already
    ''' holds. A database with no key store beside it (for example after the user
    ''' cleared the product's data folder) would otherwise silently get a fresh
    ''' passphrase that cannot decrypt it. <paramref name="databaseExists"/> turns that
    ''' case into an <see cref="InvalidOperationException"/> that states the recovery
    ''' option.
    ''' </summary>
    Public Shared Function Acquire(ByVal folder As String, ByVal databaseExists As Boolean) As KeyStore
        Dim keyStore As New KeyStore(folder)

        ' An existing store takes precedence over databaseExists. It is loaded whether or not
        ' a database is present, and any load failure propagates to the caller.
        If keyStore.Exists() Then
            keyStore.Initialize()
            Return keyStore
        End If

        ' This is the only refusing branch: a database with no store. Generating a key here
        ' would give one that cannot open that database, so the caller must go through
        ' RestoreFrom with a recovered passphrase.
        If databaseExists Then
            Throw New InvalidOperationException(
                "A database is present but its key store is missing on this machine. " &
                "Restore from your printed Recovery Key is required before the database can be opened.")
        Else
            ' Nothing to recover: generate a fresh key.
            keyStore.Initialize()
            Return keyStore
        End If
    End Function

    ''' <summary>
    ''' Generates 32 random bytes, Base64-encodes them and sets the result as the
    ''' passphrase.
    ''' </summary>
    Private Sub GenerateNew()
        ' 32 random bytes encode to 44 Base64 characters: ten full three-byte groups, plus two
        ' bytes padded with one '='. The passphrase is therefore always 44 ASCII characters.
        Dim rawKey As Byte() = New Byte(31) {}
        Using rng As RandomNumberGenerator = RandomNumberGenerator.Create()
            rng.GetBytes(rawKey)
        End Using
        _dbPassphrase = Convert.ToBase64String(rawKey)
    End Sub

    ''' <summary>
    ''' Wraps the passphrase with DPAPI (scoped to this machine) and writes it together
    ''' with the product marker and the format version.
    ''' </summary>
    Private Sub SaveTo(ByVal storeFile As String)
        Dim dir As String = Path.GetDirectoryName(storeFile)
        ' Only a missing directory is created. An empty directory part, as for a bare file
        ' name, resolves against the current directory.
        If Not String.IsNullOrEmpty(dir) AndAlso Not Directory.Exists(dir) Then
            Directory.CreateDirectory(dir)
        End If

        ' The UTF-8 bytes are wrapped with LocalMachine scope and the product entropy. Any
        ' account on this machine can reverse the wrap with the same entropy, and no other
        ' machine can.
        Dim wrapped As Byte() = ProtectedData.Protect(Encoding.UTF8.GetBytes(_dbPassphrase), Entropy, DataProtectionScope.LocalMachine)
        ' FileMode.Create truncates an existing file, so the caller decides beforehand whether
        ' overwriting is allowed; RestoreFrom checks this first.
        Using fs As New FileStream(storeFile, FileMode.Create, FileAccess.Write)
            Using bw As New BinaryWriter(fs)
                bw.Write(MarkerProduct)            ' product marker
                bw.Write(MarkerFormat)             ' format version
                ' BinaryWriter writes the Integer as four little-endian bytes, so the file is
                ' 1 + 1 + 4 + blob bytes. For example, a 230-byte blob gives a 236-byte file.
                bw.Write(wrapped.Length)           ' length prefix of the DPAPI blob
                bw.Write(wrapped)                  ' DPAPI-wrapped passphrase
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Reads a store file written earlier, validates its marker and format version,
    ''' and unwraps it.
    ''' </summary>
    Private Sub LoadFrom(ByVal storeFile As String)
        Using fs As New FileStream(storeFile, FileMode.Open, FileAccess.Read)
            Using br As New BinaryReader(fs)
                ' A file shorter than two bytes throws EndOfStreamException here, before any
                ' check runs.
                Dim marker As Byte = br.ReadByte()
                Dim version As Byte = br.ReadByte()

                ' Product marker. A mismatch means this is a key store from a
                ' different product or some other file.
                If marker <> MarkerProduct Then
                    Throw New InvalidOperationException(
                        "This key store was not written by " &
                        DataProtectionProfile.Current.ProductDisplayName &
                        " (unexpected product marker).")
                End If

                ' Format version. Only one version is supported.
                If version <> MarkerFormat Then
                    Throw New NotSupportedException(
                        "Unsupported key store format version: " & version)
                End If

                ' ReadBytes returns fewer bytes if the file is cut short. The shortened blob
                ' then fails in Unprotect rather than here.
                Dim wrappedLen As Integer = br.ReadInt32()        ' length prefix
                Dim wrapped As Byte() = br.ReadBytes(wrappedLen)  ' read that many bytes

                ' If the unwrap succeeds, the passphrase is good.
                Dim raw As Byte() = ProtectedData.Unprotect(wrapped, Entropy, DataProtectionScope.LocalMachine)
                _dbPassphrase = Encoding.UTF8.GetString(raw)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Reinstalls the database passphrase recovered from a recovery bundle and writes
    ''' a new <c>dbkeystore.bin</c>. It is used only by the explicit "this machine's key
    ''' store was lost, restore from my Recovery Key" flow.
    ''' </summary>
    ''' <remarks>
    ''' Restore writes a key store only where none exists. If one exists, it stops
    ''' immediately with an <see cref="InvalidOperationException"/>, so existing secret
    ''' material is never silently overwritten.
    ''' </remarks>
    Public Sub RestoreFrom(ByVal dbPassphrase As String)
        ' This check runs before _dbPassphrase is touched, so a refused restore leaves this
        ' instance's passphrase as it was.
        If File.Exists(StorePath) Then
            Throw New InvalidOperationException(
                "A key store already exists on this machine; refusing to overwrite it.")
        End If

        ' The passphrase is not tested against the database here. Whatever string the caller
        ' passes becomes the wrapped key.
        _dbPassphrase = dbPassphrase
        SaveTo(StorePath)
    End Sub

End Class
