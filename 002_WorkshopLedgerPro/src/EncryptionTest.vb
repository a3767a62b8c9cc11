Option Strict On
Option Explicit On

Imports System.IO
Imports System.Data.Common
Imports Microsoft.Data.Sqlite
Imports Syrara.DataProtection

''' <summary>
''' [WA-9] / [WA-18] / [WA-4] verification: database encryption at rest. Proves the
''' product promise end-to-end — an encrypted database reveals nothing to a client
''' without the key and recovers with the Recovery Bundle; the pinned cipher profile
''' is load-bearing; the key store self-heals / demands the Recovery Key; recovery-code
''' validation behaves every way the page promises; escrowed backups stay encrypted
''' (and every write path is encrypted as a CONSEQUENCE of "one provider, one keyed
''' open"); and the upgrade + backup round-trips hold.
''' </summary>
''' <remarks>
''' The highest-leverage checks are the 5 distinct open-time diagnostics (D-3) and the
''' plain-sqlite tooling check — the recurring live-production failures from prior
''' apps (a locked file, a wrong key, a missing key store, an accidentally-opened
''' ENCRYPTED file, a backup that won't verify).
'''
''' Each check builds its OWN provider on a path with an explicit test-local key. The
''' harness must NOT mutate the live process key because most other checks share the
''' live path/key — re-pointing ModuleDataEnhanced mid-session would send later checks
''' to a half-moved database. Leaving the live key untouched keeps the rest of the
''' suite reading the unmoving live auth DB.
''' </remarks>
Public NotInheritable Class EncryptionTest
    Inherits TestSuiteBase

    Public Overrides ReadOnly Property Name As String
        Get
            Return "Encryption"
        End Get
    End Property

    ''' <summary>
    ''' Runs nine proofs in a fixed order, each on its own file or subdirectory under one fresh
    ''' temp directory. The provider argument only decides whether to skip, because every proof
    ''' builds its own SQLiteProvider with its own path and key. The proofs are called one after
    ''' another with no per-proof Try, so an exception from one skips every later proof, while
    ''' the Finally still clears pools and deletes the directory.
    ''' </summary>
    Protected Overrides Sub RunChecks(provider As IDbProvider)

        ' SQLCipher is the SQLite provider's job; SQL Server data at rest is the server's
        ' job (TDE / BitLocker — [WA-9]). Honest skip, like the DiagnosticSeverity test.
        If provider.ProviderName = "SqlServer" Then
            ' ProviderName is compared with plain "=", which is ordinal and case-sensitive
            ' under the default Option Compare Binary. Only the exact name "SqlServer" takes
            ' this branch; every other provider runs the SQLite proofs.
            Skip("Encryption at rest is SQLite-only ([WA-9]: SQL Server at-rest is server-side TDE/BitLocker)")

            ' Returning here means no temp directory is ever created, so the skip path needs
            ' none of the cleanup in the Finally below.
            Exit Sub
        End If

        ' Fresh temp dir per suite run → fresh key stores and database files; never the
        ' live app's files, never a fixed path a prior run could have left polluted.
        Dim work As String = Path.Combine(Path.GetTempPath(),
                                          "WLPEnc_" & Guid.NewGuid().ToString("N"))

        ' The directory is created before the Try, so the Finally only runs once there is
        ' something to delete. Each proof writes under a distinct file or subdirectory name
        ' inside it, so the proofs never share a database file.
        Directory.CreateDirectory(work)

        Try
            EncryptedAtRestProof(work)
            CipherSettingsReadback(work)
            InitOrderPinningTripwire(work)
            KeyStoreChecks(work)
            ' Takes no path because it works only on strings and byte arrays in memory; it
            ' writes no file.
            RecoveryBundleChecks()
            NewMachineRestore(work)
            DistinctDiagnostics(work)
            PlaintextUpgradeProof(work)
            EncryptedBackupRoundTrip(work)
        Finally
            ' Release pooled handles so the temp files can be removed (Windows holds an
            ' open SQLite file locked — a leaked handle fails the Directory.Delete).
            SQLiteProvider.ClearConnectionPools()

            Try
                ' The recursive delete removes every database, backup and key-store
                ' subdirectory. The pools were cleared just above so that no pooled handle
                ' keeps a file locked. Any failure is swallowed so cleanup cannot change a
                ' recorded result.
                Directory.Delete(work, True)
            Catch
                ' Best-effort cleanup — a leftover temp dir must never mask the result.
            End Try
        End Try

    End Sub

    ''' <summary>
    ''' Proves confidentiality three ways against one freshly keyed file: the first 16 bytes
    ''' lack the plaintext magic, a known marker string appears nowhere in the raw bytes, and an
    ''' unkeyed connection fails while the keyed open passes integrity_check. The GUID suffix
    ''' makes the key unique to each run.
    ''' </summary>
    Private Sub EncryptedAtRestProof(work As String)

        ' A keyed provider creates + populates the file (each write is encrypted as a
        ' CONSEQUENCE of the shared keyed-open path [WA-18]); then the entire file
        ' reveals NOTHING to a client without the key and is PROTECTED from plain-sqlite
        ' tooling.
        Dim encPath As String = Path.Combine(work, "atrest.db")
        Dim key As String = "at-rest-key-" & Guid.NewGuid().ToString("N")
        Dim p As New SQLiteProvider(encPath, key)

        p.ExecuteNonQuery("CREATE TABLE tblSecret (Id INTEGER PRIMARY KEY AUTOINCREMENT, Note NVARCHAR(100))")
        ' This literal is the exact needle that ContainsAscii searches for below, so the two
        ' strings must be changed together or the absence check proves nothing.
        p.ExecuteNonQuery("INSERT INTO tblSecret (Note) VALUES ('classified-payload-marker')")

        ' Close the pooled handle so the file is flushed/unlocked for the raw reads below.
        SQLiteProvider.ClearConnectionPools()

        ' 16-byte header — a plaintext auth DB leads with "SQLite format 3"; encrypted
        ' leading bytes are not the magic string (only -journal shows "…write-ahead log").
        Dim header(16 - 1) As Byte

        Using fs As New FileStream(encPath, FileMode.Open, FileAccess.Read)
            ' header has upper bound 15, giving exactly 16 slots. The count Read returns is
            ' not used, so a file shorter than 16 bytes leaves trailing zero bytes, which
            ' decode as NUL and show as dots after Sanitize.
            fs.Read(header, 0, 16)
        End Using

        ' The ASCII decoder turns every byte above 0x7F into '?', so ciphertext becomes a
        ' string of mostly '?' and stray letters. StartsWith then compares only the first 15
        ' characters, which is the length of the magic text.
        Dim head As String = System.Text.Encoding.ASCII.GetString(header)

        Check(Not head.StartsWith("SQLite format 3"),
              "raw file header is NOT 'SQLite format 3' (encrypted): '" & Sanitize(head) & "'")

        ' The plaintext payload must not appear ANYWHERE in the raw file bytes.
        Dim raw As Byte() = File.ReadAllBytes(encPath)

        ' The whole file is read into memory, which is fine for this small test database. The
        ' search is byte-level, so no text decoding can hide or invent a match.
        Check(Not ContainsAscii(raw, "classified-payload-marker"),
              "plaintext payload is not visible in the raw encrypted file")

        ' A plain (unkeyed) SQLite connection cannot even read the file — it errors
        ' (SQLITE_NOTADB), so plain-sqlite tooling on the live file fails without the key.
        Dim plainFails As Boolean = False

        Try
            ' Only DataSource is set and there is no Password, so this is the same unkeyed
            ' connection string a plain SQLite tool would build.
            Dim plainBuilder As New SqliteConnectionStringBuilder With {.DataSource = encPath}

            Using plain As New SqliteConnection(plainBuilder.ConnectionString)
                plain.Open()

                Using cmd As New SqliteCommand("PRAGMA integrity_check;", plain)
                    cmd.ExecuteScalar()
                End Using
            End Using
        Catch ex As SqliteException
            ' If nothing throws, plainFails stays False and the check below fails, reporting
            ' that unkeyed tooling could read the file.
            plainFails = True
        End Try

        Check(plainFails, "plain SQLite tooling cannot open the encrypted file (integrity_check fails without the key)")

        ' ...and the KEYED provider reads it back clean — the DB is intact and keyed.
        Dim keyedOk As Boolean = False

        Using db As SqliteConnection = SQLiteProvider.OpenKeyed(encPath, key)

            Using cmd As New SqliteCommand("PRAGMA integrity_check;", db)
                ' integrity_check returns the single text "ok" for a healthy database and
                ' problem rows otherwise. Convert.ToString of a null scalar yields an empty
                ' string, which compares unequal, so a missing result fails the check instead
                ' of throwing.
                keyedOk = String.Equals(Convert.ToString(cmd.ExecuteScalar()), "ok",
                                        StringComparison.OrdinalIgnoreCase)
            End Using
        End Using

        Check(keyedOk, "keyed open passes integrity_check (valid encrypted database)")

    End Sub

    Private Sub CipherSettingsReadback(work As String)

        ' OpenKeyed P-6 readback — the open path pins the exact SQLCipher settings the
        ' backup verifier ([WA-11]) and escrow ([WA-13]) rely on.
        Dim dbPath As String = Path.Combine(work, "cipher.db")
        Dim key As String = "cipher-readback-key"
        Dim p As New SQLiteProvider(dbPath, key)

        ' Creating a table forces the file to be written under the provider's profile before
        ' OpenKeyed opens it again for the readback.
        p.ExecuteNonQuery("CREATE TABLE tblX (Id INTEGER PRIMARY KEY)")

        Using db As SqliteConnection = SQLiteProvider.OpenKeyed(dbPath, key)
            ' Free readback signal that cipher_default_* ran AND the key was applied (a
            ' wrong/missing key would make this pragma return 0 or no description).
            Dim kdfIter As Long = Convert.ToInt64(Scalar(db, "PRAGMA kdf_iter;"))

            Check(kdfIter = 256000L, "kdf_iter pinned to 256000 (read back " & kdfIter & ")")

            ' Full normalized profile — the pragma returns one row per setting.
            Dim settings As String = CipherSettings(db)

            Check(settings.IndexOf("cipher_page_size = 4096", StringComparison.OrdinalIgnoreCase) >= 0,
                  "cipher_settings pins cipher_page_size = 4096")

            Check(settings.IndexOf("kdf_iter = 256000", StringComparison.OrdinalIgnoreCase) >= 0,
                  "cipher_settings pins kdf_iter = 256000")

            Check(settings.IndexOf("HMAC_SHA512", StringComparison.OrdinalIgnoreCase) >= 0,
                  "cipher_settings pins cipher_hmac_algorithm = HMAC_SHA512")

            Check(settings.IndexOf("PBKDF2_HMAC_SHA512", StringComparison.OrdinalIgnoreCase) >= 0,
                  "cipher_settings pins cipher_kdf_algorithm = PBKDF2_HMAC_SHA512")

            ' A plaintext header size of 0 means no leading bytes are left unencrypted. That
            ' is what lets EncryptedAtRestProof expect a first 16 bytes without the SQLite
            ' magic.
            Check(settings.IndexOf("plaintext_header_size = 0", StringComparison.OrdinalIgnoreCase) >= 0,
                  "cipher_settings pins cipher_plaintext_header_size = 0")
        End Using

    End Sub

    Private Sub InitOrderPinningTripwire(work As String)

        ' P-61 INIT-ORDER TRIPWIRE — proves the cipher_default_* pins run BEFORE the
        ' first keyed .Open and that they are LOAD-BEARING. SQLCipher freezes these
        ' values once a connection opens against new-format bytes, so the whole
        ' template->live fresh-DB copy is bound to 4096/HMAC_SHA512/PBKDF2_HMAC_SHA512;
        ' a wrong value on the ONE open that binds the file makes the file unreadable by
        ' the pinned profile forever (SQLITE_NOTADB -> a later open false-fires the wrong-
        ' key arm of the 5 distinct open-time diagnostics, P-60, and eventually fails the
        ' escrow readback, P-56, so encrypted backup escrow advertises a Recovery Bundle
        ' that can never be used to restore). Unlike the P-2 5-defect build-gate, nothing
        ' in the harness previously locked this calling-shape property.
        Dim dbPath As String = Path.Combine(work, "tripwire.db")
        Dim key As String = "tripwire-key-" & Guid.NewGuid().ToString("N")
        ' The proof has three steps in order: check the static pin flag, read back 4096 on the
        ' first keyed open, then show a deliberately mis-pinned connection is refused. The
        ' file must already exist in the pinned format before the tampered read, or the
        ' refusal would have nothing pinned to protect.
        Dim p As New SQLiteProvider(dbPath, key)

        ' The STATIC init ran before the first keyed open [WA-18 / P-61]. Read back the
        ' shared-init-completed state too, so a future reorder is visibly forced.
        Check(SQLiteProvider.CipherDefaultsPinned,
              "provider static init pinned the cipher_default_* profile before the first keyed open (D-60)")

        p.ExecuteNonQuery("CREATE TABLE tblTrip (Id INTEGER PRIMARY KEY AUTOINCREMENT, V NVARCHAR(40))")
        ' The inserted value is never read back. The rows exist so the file has real table
        ' pages written in the pinned format for the tampered probe to hit.
        p.ExecuteNonQuery("INSERT INTO tblTrip (V) VALUES ('bound-to-4096')")

        ' Release the pooled handle so the file is flushed before the raw reads that
        ' follow this proof (Windows keeps an open SQLite file locked).
        SQLiteProvider.ClearConnectionPools()

        ' The FIRST keyed open (<c>OpenKeyed</c> ->  <c>PinCipherSettings</c>) reads back
        ' the PINNED page size [WA-18 / P-61]. <c>cipher_default_page_size</c> ran before
        ' this <c>.Open</c>, so the connection's first header read latches the pinned
        ' profile — not stock.
        Using db As SqliteConnection = SQLiteProvider.OpenKeyed(dbPath, key)
            ' Uses the same line-joined readback as CipherSettingsReadback, so the same exact
            ' "name = value" spacing applies to the substring check below.
            Dim settings As String = CipherSettings(db)

            Check(settings.IndexOf("cipher_page_size = 4096", StringComparison.OrdinalIgnoreCase) >= 0,
                  "first keyed open reads back the pinned cipher_page_size = 4096 (static init ran before the open)")
        End Using

        ' LOAD-BEARING (P-61): prove the pins are NOT cosmetic. Keying the live file and
        ' pinning a DELIBERATELY WRONG page size BEFORE the first <c>integrity_check</c>
        ' (the action that latches a connection's page format, Q-1) makes the still-
        ' new-format (4096) file UNREADABLE under a NEW connection — SQLCipher reports
        ' SQLITE_NOTADB (HMAC mismatch) instead of letting <c>integrity_check</c> return
        ' "ok". This is deliberate misuse that defeats the provider's pinning mechanism by
        ' design (cipher_default_* / OpenKeyed cannot produce a wrong-value-before-
        ' first-read open) — it proves the strongest missing invariant: a wrong pinned
        ' value on the ONE open that binds the file makes the file unreadable forever.
        Dim openedWithTampering As Boolean = False
        Dim denied As Boolean = False

        Try
            ' Setting Password in the builder keys the connection during Open. The wrong page
            ' size below is therefore applied after keying but before any page is read.
            Dim tamperBuilder As New SqliteConnectionStringBuilder With {
                    .DataSource = dbPath,
                    .Password = key
                    }

            Using tamper As New SqliteConnection(tamperBuilder.ConnectionString)
                tamper.Open()

                ' Deliberately WRONG value, pinned at this brand-new, unread connection
                ' — so the header page-size / crypto state SQLCipher reads is the
                ' tampered 1024, not the DB's 4096 [P-61].
                Using pin As New SqliteCommand("PRAGMA cipher_page_size = 1024;", tamper)
                    pin.ExecuteNonQuery()
                End Using

                Using probe As New SqliteCommand("SELECT COUNT(*) FROM tblTrip;", tamper)
                    ' The COUNT forces the first page read under the 1024 setting. Its value
                    ' is discarded, because only whether the call throws matters.
                    probe.ExecuteScalar()

                    ' Reached only if the wrong page size did NOT lock SQLCipher out of
                    ' the file — i.e. the cipher_default_* pin is NOT load-bearing.
                    openedWithTampering = True
                End Using
            End Using
        Catch ex As SqliteException
            ' SQLITE_NOTADB (or malformed/HMAC error): a wrong pinned profile sees the
            ' 4096-format file as unreadable — exactly the P-61 hard-breakage state.
            denied = True
        End Try

        ' Both flags are required. If denied is True but openedWithTampering is also True, the
        ' read succeeded and something afterwards threw, and that outcome still fails the
        ' check.
        Check(denied AndAlso Not openedWithTampering,
              "a WRONG cipher_page_size (1024) after keying CANNOT read the pinned " &
              "4096-format file (SQLITE_NOTADB/HMAC) -- pinning is load-bearing")

        ' The wrong-page-size connection is a throwaway; release it so this file's pooled
        ' handle does not linger for the rest of the at-rest group.
        SQLiteProvider.ClearConnectionPools()

    End Sub

    ''' <summary>
    ''' Exercises the KeyStore lifecycle: first-run creation, the marker byte on disk, an
    ''' identical reload, refusal to regenerate, and a passphrase that keys a real database. The
    ''' second Acquire argument is False for a brand-new store and True where a database is
    ''' expected to exist. The orphan case passes True into an empty directory and expects the
    ''' missing-store error.
    ''' </summary>
    Private Sub KeyStoreChecks(work As String)

        Dim storeDir As String = Path.Combine(work, "ks-first")

        Directory.CreateDirectory(storeDir)

        Dim ks As KeyStore = KeyStore.Acquire(storeDir, False)

        Check(Not String.IsNullOrEmpty(ks.DatabasePassphrase), "KeyStore first-run generates a passphrase")
        Check(ks.Exists(), "KeyStore persisted dbkeystore.bin on first run")

        ' DPAPI [WA-4]: produce a real protected blob and confirm the file leads with the
        ' product marker byte (0x57 'W') and is not raw plaintext ASCII.
        Dim stored As Byte() = File.ReadAllBytes(ks.StorePath)

        ' The length test runs first, and AndAlso short-circuits, so stored(0) is never read
        ' on an empty file.
        Check(stored.Length > 2 AndAlso stored(0) = &H57,
              "keystore leads with the WLP product marker byte (0x57)")

        ' Reload returns the identical passphrase.
        Dim fresh As KeyStore = KeyStore.Acquire(storeDir, True)

        ' Here Acquire is called with True on a directory that already holds the store, so it
        ' must load rather than regenerate. Equal passphrases show the value survives the
        ' round-trip through its on-disk protection.
        Check(fresh.DatabasePassphrase = ks.DatabasePassphrase,
              "KeyStore reload returns the identical passphrase")

        ' D-4 / [WA-18]: a DB present WITHOUT its key store must THROW (never regenerate).
        Dim orphanDir As String = Path.Combine(work, "ks-orphan")

        Directory.CreateDirectory(orphanDir)

        Dim threw As Boolean = False

        Try
            ' orphanDir stays empty, so with True this call is expected to fail rather than
            ' create a store.
            KeyStore.Acquire(orphanDir, True)
        Catch ex As InvalidOperationException
            ' The flag is set only by an InvalidOperationException whose message contains the
            ' phrase. Any other exception type escapes the proof, and no exception at all
            ' leaves threw False.
            threw = ex.Message.IndexOf("key store is missing", StringComparison.OrdinalIgnoreCase) >= 0
        End Try

        Check(threw, "KeyStore.Acquire THROWS when the DB exists but the keystore is missing (no silent regenerate)")

        ' And the passphrase actually keys a real database (DB confidentiality [WA-9]).
        Dim keyedPath As String = Path.Combine(storeDir, "keyed.db")
        ' The database sits inside the store directory, so the recursive delete of work
        ' removes both.
        Dim keyedProvider As New SQLiteProvider(keyedPath, ks.DatabasePassphrase)

        keyedProvider.ExecuteNonQuery("CREATE TABLE tblK (Id INTEGER PRIMARY KEY, V NVARCHAR(20))")
        keyedProvider.ExecuteNonQuery("INSERT INTO tblK (V) VALUES ('ok')")

        Dim reopen As New SQLiteProvider(keyedPath, ks.DatabasePassphrase)
        ' A second provider instance on the same path shows the row survives a fresh open with
        ' the same passphrase. The expected count of 1 matches the single insert above.
        Dim count As Integer = Convert.ToInt32(reopen.ExecuteScalar("SELECT COUNT(*) FROM tblK"))

        Check(count = 1, "keystore passphrase round-trips a real encrypted DB")

    End Sub

    ''' <summary>
    ''' Works only in memory: generate a code, validate its checksum, export and import a
    ''' bundle, then three rejections, namely a different valid code, a one-character typo, and
    ''' a bundle with its last byte flipped. The wrong-code and typo cases are told apart only
    ''' by message text: "incorrect" for the MAC failure, "check characters" for the checksum
    ''' failure.
    ''' </summary>
    Private Sub RecoveryBundleChecks()

        ' Code shape + checksum validation [WA-9 / P-27]: 20 Crockford chars + 2 check
        ' chars = 22 (P-54 — was 10 for the retired 48-bit account MAC key [WA-3/P-48]).
        Dim code As String = RecoveryBundle.GenerateRecoveryCode()
        ' Hyphens are grouping separators only. Stripping them before counting means a code
        ' such as "ABCD-EFGH-…" is measured on its code characters alone, whatever the
        ' grouping.
        Dim strippedCode As String = New String(code.Where(Function(c As Char) c <> "-"c).ToArray())

        Check(strippedCode.Length = 22, "recovery code is 20 payload + 2 checksum characters (" & strippedCode.Length & ")")

        Dim checkErr As String = Nothing

        ' ValidateChecksum reports its reason through the ByRef error argument. Here only the
        ' Boolean result is checked; the typo case below also inspects the message.
        Check(RecoveryBundle.ValidateChecksum(code, checkErr), "freshly generated code passes checksum validation")

        ' Export -> Import round-trip + label plaintext-readable [P-32].
        Dim passphrase As String = "SGWmwC4kb03gmAToaJPml7AnojLkEU8qMDQ="
        Dim label As String = "Demo Workshop - 14 Jul 2026"
        Dim bundle As Byte() = RecoveryBundle.Export(passphrase, code, label)

        ' The label is stored readable in the bundle, so ReadLabel needs no code. The Ordinal
        ' comparison means any case or culture difference fails the check.
        Check(String.Equals(RecoveryBundle.ReadLabel(bundle), label, StringComparison.Ordinal),
              "ReadLabel returns the label without the code")

        Dim recovered As RecoveredSecrets = RecoveryBundle.Import(bundle, code)

        Check(recovered.DatabasePassphrase = passphrase, "recovery round-trip: Import recovers the exact passphrase")
        Check(recovered.Label = label, "recovery round-trip: label recovered")

        ' Wrong code → rejected (a DIFFERENT VALID code, so the AEAD MAC mismatches).
        Dim wrongCode As String = ForgeValidCode()
        Dim wrongRejected As Boolean = False

        Try
            ' Only a CryptographicException whose message contains "incorrect" sets the flag.
            ' If Import returns normally, the flag stays False and the check fails.
            RecoveryBundle.Import(bundle, wrongCode)
        Catch ex As System.Security.Cryptography.CryptographicException
            wrongRejected = ex.Message.IndexOf("incorrect", StringComparison.OrdinalIgnoreCase) >= 0
        End Try

        Check(wrongRejected, "wrong recovery code is rejected (MAC mismatch, 'incorrect or altered')")

        ' Checksum typo → a DISTINCT invalid-code message that names the check
        ' characters (caught typo without a failed restore, [WA-9] / [P-27]).
        Dim typoCode As String = FlipCheckChar(code)
        Dim shapeErr As String = Nothing

        Check(Not RecoveryBundle.ValidateChecksum(typoCode, shapeErr), "a checksum typo fails ValidateChecksum")
        Check(shapeErr IsNot Nothing AndAlso shapeErr.IndexOf("check characters", StringComparison.OrdinalIgnoreCase) >= 0,
              "checksum-typo message names the check characters")

        ' Import rejects a checksum typo before the AEAD layer with the DISTINCT
        ' invalid-code error (by design, P-27).
        Dim typoImportBlocked As Boolean = False
        Try
            ' Same bundle, typo'd code. The expected message is the checksum one rather than
            ' "incorrect", which shows Import checks the code before any decryption is
            ' attempted.
            RecoveryBundle.Import(bundle, typoCode)
        Catch ex As System.Security.Cryptography.CryptographicException
            typoImportBlocked = ex.Message.IndexOf("check characters", StringComparison.OrdinalIgnoreCase) >= 0
        End Try
        Check(typoImportBlocked, "Import rejects a checksum typo up front (not a decrypt failure)")

        ' Clone makes a separate array, so the original bundle stays intact for any later use.
        ' x Xor 255 inverts all eight bits and can never equal x; for example &H3C becomes
        ' &HC3, so the last byte always changes.
        Dim badBundle As Byte() = CType(bundle.Clone(), Byte())
        badBundle(badBundle.Length - 1) = CByte(badBundle(badBundle.Length - 1) Xor 255)

        Dim tampered As Boolean = False
        Try
            RecoveryBundle.Import(badBundle, code)
        Catch ex As System.Security.Cryptography.CryptographicException
            ' Any CryptographicException counts here whatever its message, unlike the
            ' wrong-code and typo cases above.
            tampered = True
        End Try

        Check(tampered, "an altered recovery bundle is rejected (encrypt-then-MAC)")

    End Sub

    ''' <summary>
    ''' Simulates losing a machine's key store. The passphrase is exported while the store still
    ''' exists, pools are cleared, and only then is the store file deleted. Export needs the
    ''' in-memory passphrase, and the delete must come before the second Acquire so that Acquire
    ''' sees a database without its key.
    ''' </summary>
    Private Sub NewMachineRestore(work As String)

        ' The page's promise end-to-end [WA-9]: keyed DB + Export -> the key store lost ->
        ' Acquire DEMANDS the Recovery Key -> Import -> RestoreFrom -> every page
        ' readable.
        Dim machineDir As String = Path.Combine(work, "machineA")

        Directory.CreateDirectory(machineDir)

        Dim dbPath As String = Path.Combine(machineDir, "wlp.db")
        Dim ks As KeyStore = KeyStore.Acquire(machineDir, False)
        Dim p As New SQLiteProvider(dbPath, ks.DatabasePassphrase)

        p.ExecuteNonQuery("CREATE TABLE tblData (Id INTEGER PRIMARY KEY AUTOINCREMENT, V NVARCHAR(40))")

        ' Seven rows give an exact count for the final readability check.
        For i As Integer = 1 To 7
            p.ExecuteNonQuery("INSERT INTO tblData (V) VALUES ('row-" & i & "')")
        Next

        ' The customer's paperwork: a fresh Recovery Key + its encrypted bundle — then
        ' the Recovery Key goes in the SAFE and the key store is lost.
        Dim recoveryCode As String = RecoveryBundle.GenerateRecoveryCode()
        Dim bundle As Byte() = RecoveryBundle.Export(ks.DatabasePassphrase, recoveryCode,
                                                     "Machine A")

        SQLiteProvider.ClearConnectionPools()

        ' Only the key store file is removed; wlp.db stays, so the directory holds a database
        ' without its key.
        File.Delete(ks.StorePath)

        Dim demanded As Boolean = False

        Try
            ' NEW MACHINE: the DB is present, the key store is gone, Acquire DEMANDS the
            ' Recovery Key instead of minting a passphrase that cannot open the file.
            KeyStore.Acquire(machineDir, True)
        Catch ex As InvalidOperationException
            ' Any InvalidOperationException counts here whatever its message. The exact
            ' wording is asserted separately in DistinctDiagnostics.
            demanded = True
        End Try

        Check(demanded, "new-machine: DB present, keystore gone -> Acquire demands the Recovery Key")

        ' The customer text-types the Recovery Key; Import takes it, RestoreFrom rebuilds
        ' the key store, every page reads.
        Dim recovered As RecoveredSecrets = RecoveryBundle.Import(bundle, recoveryCode)
        Dim newKs As New KeyStore(machineDir)

        ' The constructor receives only the directory. RestoreFrom writes the store from the
        ' recovered passphrase, and Exists is checked only afterwards.
        newKs.RestoreFrom(recovered.DatabasePassphrase)
        Check(newKs.Exists(), "new-machine: keystore rebuilt from the Recovery Key")

        ' The test uses newKs.DatabasePassphrase rather than the recovered value. The read
        ' therefore proves the rebuilt store hands back a passphrase that opens the original
        ' file.
        Dim reopened As New SQLiteProvider(dbPath, newKs.DatabasePassphrase)
        Dim rows As Integer = Convert.ToInt32(reopened.ExecuteScalar("SELECT COUNT(*) FROM tblData"))

        Check(rows = 7, "new-machine: all data readable after Recovery-Key restore (" & rows & " rows)")

        ' D-4 / [WA-18]: RestoreFrom refuses to overwrite an existing keystore.
        Dim refused As Boolean = False

        Try
            ' The store exists from the restore just above, so a second RestoreFrom with the
            ' same passphrase is expected to throw rather than rewrite it.
            newKs.RestoreFrom(recovered.DatabasePassphrase)
        Catch ex As InvalidOperationException
            refused = True
        End Try

        Check(refused, "RestoreFrom refuses to overwrite an existing keystore")

    End Sub

    ''' <summary>
    ''' Captures two failure messages into strings that start empty, so a missing exception
    ''' leaves "". If the wrong-key open did not throw, wrongKeyMsg is "", IndexOf returns -1,
    ''' the first check fails and the second passes.
    ''' </summary>
    Private Sub DistinctDiagnostics(work As String)

        ' [WA-18] / D-3 — each open-time failure yields its OWN friendly diagnostic, and
        ' "wrong key" is DISTINCT from "can't find the key store".
        Dim diagPath As String = Path.Combine(work, "diag.db")
        Dim goodKey As String = "the-right-key"
        Dim p As New SQLiteProvider(diagPath, goodKey)

        p.ExecuteNonQuery("CREATE TABLE tblD (Id INTEGER PRIMARY KEY)")
        ' The pools are cleared so the wrong-key attempt starts with no open handle left over
        ' from the good-key session.
        SQLiteProvider.ClearConnectionPools()

        ' WRONG KEY → the friendly "can't be opened with the key" diagnostic, not a raw
        ' "file is not a database".
        Dim wrongKeyMsg As String = ""

        Try
            Dim bad As New SQLiteProvider(diagPath, "the-WRONG-key")

            ' The catch is for any Exception, because only the message text is inspected;
            ' whatever type the failing open raises is accepted.
            bad.ExecuteScalar("SELECT COUNT(*) FROM tblD")
        Catch ex As Exception
            wrongKeyMsg = ex.Message
        End Try

        Check(wrongKeyMsg.IndexOf("can't be opened with the key on this machine", StringComparison.OrdinalIgnoreCase) >= 0,
              "wrong-key surfaces the friendly D-3 diagnostic")
        Check(wrongKeyMsg.IndexOf("not a database", StringComparison.OrdinalIgnoreCase) < 0,
              "wrong-key diagnostic is NOT the raw 'file is not a database'")

        ' MISSING KEY STORE (D-4) → its OWN message, DISTINCT from the wrong-key one.
        Dim orphanDir As String = Path.Combine(work, "diag-orphan")

        Directory.CreateDirectory(orphanDir)

        Dim missingKeyMsg As String = ""

        Try
            KeyStore.Acquire(orphanDir, True)
        Catch ex As InvalidOperationException
            missingKeyMsg = ex.Message
        End Try

        Check(missingKeyMsg.IndexOf("key store is missing", StringComparison.OrdinalIgnoreCase) >= 0,
              "missing-keystore surfaces its own friendly diagnostic")
        ' The comparison is ordinal. If neither call threw, both strings are "" and equal, so
        ' this check also fails in that case.
        Check(Not String.Equals(missingKeyMsg, wrongKeyMsg, StringComparison.Ordinal),
              "missing-keystore and wrong-key diagnostics are DISTINCT")

    End Sub

    ''' <summary>
    ''' Seeds a keyless file with five rows, detects it as plaintext, upgrades it with a fresh
    ''' passphrase, and checks four postconditions. It then rereads the rows with the key and
    ''' reruns the upgrade to show it refuses a second pass.
    ''' </summary>
    Private Sub PlaintextUpgradeProof(work As String)

        ' One-way plaintext -> encrypted migration [WA-17]: seed a REAL plaintext file,
        ' detect it via its 16-byte header, run the in-place migration, and prove backup +
        ' encrypt + verify + one-way. The migration MUTATES whatever file it is handed, so
        ' it runs ONLY on a suite-private file in this harness's own temp <paramref
        ' name="work"/> dir — never on the live customer database file.
        Dim legacyPath As String = Path.Combine(work, "upgrade.db")
        ' With no key argument the provider writes an ordinary SQLite file, which
        ' IsPlaintextSqlite must recognise below.
        Dim legacyProvider As New SQLiteProvider(legacyPath)

        legacyProvider.ExecuteNonQuery("CREATE TABLE tblUp (Id INTEGER PRIMARY KEY AUTOINCREMENT, V NVARCHAR(40))")

        For i As Integer = 1 To 5
            legacyProvider.ExecuteNonQuery("INSERT INTO tblUp (V) VALUES ('legacy-" & i & "')")
        Next

        ' Close the plaintext file's pooled handle so it is unlocked and flushed.
        SQLiteProvider.ClearConnectionPools()

        ' Detection reads the 16-byte plaintext header.
        Check(EncryptionUpgradeService.IsPlaintextSqlite(legacyPath),
              "pre-upgrade: file is detected as plaintext SQLite")

        Dim upgradePass As String = "upgrade-passphrase-" & Guid.NewGuid().ToString("N")
        Dim result As EncryptionUpgradeResult = EncryptionUpgradeService.UpgradeInPlace(legacyPath, upgradePass)

        Check(result.Success, "upgrade reports success")
        ' AndAlso means File.Exists runs only when BackupVerified is True. File.Exists returns
        ' False for a null or empty path, so a missing BackupPath also fails the check.
        Check(result.BackupVerified AndAlso File.Exists(result.BackupPath),
              "upgrade took a FORCED, verified pre-encryption backup")
        ' The same header test is applied to both files: the backup must still read as
        ' plaintext, while the upgraded live file must not.
        Check(EncryptionUpgradeService.IsPlaintextSqlite(result.BackupPath),
              "the pre-encryption backup is still plaintext (readable safety net)")
        Check(Not EncryptionUpgradeService.IsPlaintextSqlite(legacyPath),
              "post-upgrade: the live file is no longer plaintext (encrypted)")

        ' The encrypted file round-trips through the keyed provider.
        Dim encProvider As New SQLiteProvider(legacyPath, upgradePass)
        Dim upRows As Integer = Convert.ToInt32(encProvider.ExecuteScalar("SELECT COUNT(*) FROM tblUp"))

        Check(upRows = 5, "post-upgrade: all rows readable with the key")

        ' One-way: re-running on an already-encrypted file does nothing.
        SQLiteProvider.ClearConnectionPools()

        ' The pool was cleared just before this call, so the upgrade finds the encrypted file
        ' unlocked. The passphrase is unchanged, so only the file's state differs from the
        ' first run, and Success False is the expected outcome.
        Dim second As EncryptionUpgradeResult = EncryptionUpgradeService.UpgradeInPlace(legacyPath, upgradePass)

        Check(Not second.Success, "upgrade is one-way: re-running on an encrypted file does nothing")

    End Sub

    ''' <summary>
    ''' Keys a live file with nine rows, backs it up with the key, and checks four things: the
    ''' backup succeeds, is not plaintext, fails verification without the key, and passes with
    ''' it. It then reopens the backup to count rows.
    ''' </summary>
    Private Sub EncryptedBackupRoundTrip(work As String)

        ' Escrowed backups stay encrypted [WA-11 / WA-13]: back an ENCRYPTED live file up
        ' (VACUUM INTO writes an encrypted image), prove the backup is encrypted too (safe
        ' to lose), cannot be verified or restored without the key, and round-trips to a
        ' full row set with it (same machine & key — P-49 restore fidelity).
        Dim livePath As String = Path.Combine(work, "live.db")
        Dim liveKey As String = "backup-key-" & Guid.NewGuid().ToString("N")
        Dim liveProvider As New SQLiteProvider(livePath, liveKey)

        liveProvider.ExecuteNonQuery("CREATE TABLE tblB (Id INTEGER PRIMARY KEY AUTOINCREMENT, V NVARCHAR(40))")

        For i As Integer = 1 To 9
            liveProvider.ExecuteNonQuery("INSERT INTO tblB (V) VALUES ('v-" & i & "')")
        Next

        ' Release the live handle so VACUUM INTO runs against a quiescent, unlocked file
        SQLiteProvider.ClearConnectionPools()

        Dim backupPath As String = Path.Combine(work, "live.backup.db")

        ' BackupSqlite receives the live key. The backup file is later opened with liveKey
        ' itself, so that open shows the backup is keyed with the same key as the live file.
        Dim result As BackupResult = BackupService.BackupSqlite(livePath, backupPath, liveKey)

        Check(result.Success, "encrypted backup completes and verifies with the key")
        Check(Not EncryptionUpgradeService.IsPlaintextSqlite(backupPath),
              "the backup file is itself encrypted (safe to lose)")
        ' Nothing as the key stands for unkeyed verification; the expected result is False.
        Check(Not BackupService.VerifyIntegrity(backupPath, Nothing),
              "the backup cannot be verified WITHOUT the key")
        Check(BackupService.VerifyIntegrity(backupPath, liveKey),
              "the backup verifies WITH the key")

        ' Round-trip: open the BACKUP with the same key and confirm every row is present.
        Dim backupProvider As New SQLiteProvider(backupPath, liveKey)
        Dim backupRows As Integer = Convert.ToInt32(backupProvider.ExecuteScalar("SELECT COUNT(*) FROM tblB"))

        ' The count of 9 matches the nine inserts into the live file, so any row lost in the
        ' backup fails here.
        Check(backupRows = 9, "backup->restore round-trips all rows (same-machine key)")

        ' Release every pooled handle so the temp dir deletes cleanly in the caller's
        ' finally.
        SQLiteProvider.ClearConnectionPools()

    End Sub

    ''' <summary>
    ''' Reads one scalar pragma value (e.g. PRAGMA kdf_iter).
    ''' </summary>
    Private Shared Function Scalar(conn As SqliteConnection, sql As String) As Object

        ' ExecuteScalar returns the first column of the first row, or Nothing when there is no
        ' row. Only the command is disposed; the connection stays open for the caller.
        Using cmd As New SqliteCommand(sql, conn)
            Return cmd.ExecuteScalar()
        End Using

    End Function

    ''' <summary>
    ''' Collects the normalized <c>PRAGMA cipher_settings;</c> rows into one string. A
    ''' SQLCipher build returns one row per setting (e.g. <c>cipher_page_size = 4096</c>);
    ''' substring checks then assert the exact pinned values.
    ''' </summary>
    Private Shared Function CipherSettings(conn As SqliteConnection) As String

        ' Reads column 0 of every row, one line each. Two rows give text such as
        ' "cipher_page_size = 4096" and "kdf_iter = 256000" on separate lines. No rows gives
        ' "", which fails every IndexOf check.
        Dim sb As New System.Text.StringBuilder

        Using cmd As New SqliteCommand("PRAGMA cipher_settings;", conn)
            Using rdr As SqliteDataReader = cmd.ExecuteReader()
                While rdr.Read()
                    sb.AppendLine(Convert.ToString(rdr.GetValue(0)))
                End While
            End Using
        End Using

        Return sb.ToString()

    End Function

    ''' <summary>
    ''' True when the ASCII bytes of <paramref name="needle"/> appear anywhere in
    ''' <paramref name="haystack"/> — the raw-file plaintext-absence test.
    ''' </summary>
    Private Shared Function ContainsAscii(haystack As Byte(), needle As String) As Boolean

        ' A brute-force scan. With a 10-byte haystack and a 3-byte needle, i runs 0 to 7, so i
        ' + j peaks at 9. A needle longer than the haystack makes the upper bound negative,
        ' the loop never runs, and the result is False. An empty needle returns True at i = 0.
        Dim target As Byte() = System.Text.Encoding.ASCII.GetBytes(needle)

        For i As Integer = 0 To haystack.Length - target.Length
            Dim ok As Boolean = True

            For j As Integer = 0 To target.Length - 1
                If haystack(i + j) <> target(j) Then
                    ok = False

                    Exit For
                End If
            Next

            If ok Then Return True
        Next

        Return False

    End Function

    ''' <summary>
    ''' Makes a string safe for the one-line result detail (no control characters, no
    ''' long encrypted garbage).
    ''' </summary>
    Private Shared Function Sanitize(s As String) As String

        ' Control characters and anything above '~' (126), including DEL and every non-ASCII
        ' character, become '.'. For example, "SQLite" followed by a NUL becomes "SQLite.".
        Dim sb As New System.Text.StringBuilder

        For Each c As Char In s
            sb.Append(If(Char.IsControl(c) OrElse AscW(c) > 126, "."c, c))
        Next

        Return sb.ToString()

    End Function

    ''' <summary>
    ''' Produces a DIFFERENT VALID Recovery Key (passes shape + checksum) — used to prove
    ''' a wrong-but-well-formed code is rejected by the AEAD MAC, distinct from a typo.
    ''' </summary>
    Private Shared Function ForgeValidCode() As String

        ' Both codes are freshly generated; the loop repeats only if the pair is identical and
        ' returns the second.
        Dim first As String = RecoveryBundle.GenerateRecoveryCode()
        Dim second As String = RecoveryBundle.GenerateRecoveryCode()

        While String.Equals(first, second, StringComparison.Ordinal)
            second = RecoveryBundle.GenerateRecoveryCode()
        End While

        Return second

    End Function

    ''' <summary>
    ''' Flips the final checksum character of a valid Recovery Key to a DIFFERENT but
    ''' still well-shaped character — the "caught typo" the checksum exists to catch
    ''' [WA-9] / [P-27].
    ''' </summary>
    Private Shared Function FlipCheckChar(code As String) As String

        ' Moves the final character one step along the 32-symbol alphabet. '9' at index 9
        ' becomes 'A'; 'Z' at index 31 wraps, since (31 + 1) Mod 32 = 0, to '0'. A last
        ' character missing from the alphabet gives IndexOf -1, and the result is '0'.
        Dim chars As Char() = code.ToCharArray()
        Dim last As Integer = chars.Length - 1
        ' Same shifted-symbol set as ValidateChecksum ([WA-9] / D-42), so the flip is always
        ' a shape-valid but CHECKSUM-wrong code — the "things will not match" arm, never a
        ' shape-invalid one.
        Const symbols As String = "0123456789ABCDEFGHJKMNPQRSTVWXYZ"
        Dim newChar As Char = symbols((symbols.IndexOf(chars(last)) + 1) Mod symbols.Length)

        chars(last) = newChar

        Return New String(chars)

    End Function

End Class
