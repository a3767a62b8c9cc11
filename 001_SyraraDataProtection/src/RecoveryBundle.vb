Imports System
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' The recovery-key protocol for the SQLCipher layer: the portable
''' <c>recovery-bundle</c> and its RECOVERY CODE.
''' </summary>
''' <remarks>
''' <para>
''' A bundle carries the database secret across installations, so the data can be
''' recovered on a machine whose key store was lost.
''' </para>
''' <para>
''' The flow works like this:
''' <c>GenerateRecoveryCode</c> makes a short, human-transcribable code (22
''' characters in dash-separated groups) that is shown to the user exactly once.
''' <c>Export</c> seals the secrets into the bundle.
''' <c>ValidateChecksum</c> is the cheap local typo check.
''' <c>Import</c> opens a bundle with the recovery code and yields the secrets.
''' </para>
''' <para>
''' ON-DISK CONTRACT: the following are frozen, because a bundle is long-lived cold
''' storage and every bundle ever printed must open:
''' the bundle format version, the PBKDF2 iteration count, the salt/IV/key sizes,
''' the derivation, cipher and MAC, and the recovery-code ALPHABET and CHECKSUM.
''' A new bundle version may be added, as long as a decoder remains for the existing
''' one. Changing the alphabet or the checksum would invalidate every printed
''' recovery key.
''' </para>
''' </remarks>
Public Class RecoveryBundle

    ' The frozen bundle layout:
    '   outer frame: [int32 len][auth bytes][int32 len][mac]
    '   auth bytes:  [int32 formatVersion][int32 iterations]
    '                [int32 len][salt(32)] [int32 len][iv(16)]
    '                [int32 len][label UTF-8] [int32 len][ciphertext]
    '   ciphertext = AES-256-CBC(key, iv) over the serialized secrets
    '   mac        = HMAC-SHA-256 over the auth bytes

    Private Const FormatVersion As Integer = 1            ' frozen
    ''' <summary>
    ''' Every bundle stores this count, and Import derives keys with the stored count rather
    ''' than this constant. Changing the constant would affect only new bundles.
    ''' </summary>
    Private Const DefaultIterations As Integer = 600000     ' frozen
    ''' <summary>
    ''' Export fills the salt and IV fresh for every bundle, so two exports of the same
    ''' passphrase under the same code produce different bytes.
    ''' </summary>
    Private Const SaltSize As Integer = 32
    ''' <summary>
    ''' 16 bytes is one AES block, the IV length that CBC mode requires.
    ''' </summary>
    Private Const IvSize As Integer = 16

    ''' <summary>
    ''' DeriveKeys returns twice this, 64 bytes: the first 32 key AES-256 and the next 32 key
    ''' HMAC-SHA-256.
    ''' </summary>
    Private Const KeyBytes As Integer = 32                ' AES-256 / HMAC-SHA-256
    Private Const MacBytes As Integer = 32                ' HMAC-SHA-256 output

    ''' <summary>
    ''' Each alphabet character carries 5 bits, because 32 = 2^5, so 20 random characters give
    ''' the 100 bits.
    ''' </summary>
    Private Const PayloadChars As Integer = 20            ' random secret data: 100 bits

    ' The last 2 characters check the first 20 characters.
    Private Const CheckChars As Integer = 2               ' derived checksum
    ''' <summary>
    ''' That makes 22 canonical characters; the grouped form from GroupCode adds five dashes, 27
    ''' characters in all.
    ''' </summary>
    Private Const TotalChars As Integer = PayloadChars + CheckChars

    ' Canonical alphabet of 32 characters: no O, I, L or U, so it is easy to copy.
    Private Const Alphabet As String = "0123456789ABCDEFGHJKMNPQRSTVWXYZ"

    ''' <summary>Generates a new recovery code: 22 canonical characters, grouped for
    ''' transcription. Show it to the user once.</summary>
    Public Shared Function GenerateRecoveryCode() As String
        ' One random byte is drawn for each payload character.
        Dim rand As Byte() = New Byte(PayloadChars - 1) {}
        Dim sb As StringBuilder
        Dim payload As String
        Dim canonical As String

        Using rng As RandomNumberGenerator = RandomNumberGenerator.Create()
            rng.GetBytes(rand)
        End Using

        sb = New StringBuilder()
        For i As Integer = 0 To rand.Length - 1
            ' A byte ranges over 0..255, and 256 is exactly 8 × 32, so Mod 32 spreads the
            ' bytes evenly over the alphabet. For example, 45 Mod 32 = 13 selects "D", and 200
            ' Mod 32 = 8 selects "8".
            sb.Append(Alphabet(rand(i) Mod Alphabet.Length))
        Next

        ' The payload, together with its checksum.
        payload = sb.ToString()
        ' The checksum is taken over the canonical payload, the same string ValidateChecksum
        ' later recomputes it from.
        canonical = payload & ComputeChecksum(payload)

        ' The grouped code has a dash after every 4 characters, with the 2 check characters as
        ' a short last group: XXXX-XXXX-XXXX-XXXX-XXXX-CC.
        Return GroupCode(canonical)
    End Function

    ''' <summary>
    ''' Checks that the given code, typically one the user typed from paper, is a
    ''' well-formed recovery code and not a mistyped one. This is for the user's benefit,
    ''' not for security. A code with the wrong number of canonical characters or a bad
    ''' 2-character checksum is rejected. On failure the message is a concrete hint on
    ''' what to retype, and the caller may display it directly.
    ''' </summary>
    Public Shared Function ValidateChecksum(ByVal code As String, ByRef message As String) As Boolean
        Dim canonical As String = CanonicalDigits(code)

        ' Missing and extra characters both fail here, so a 21- or 23-character entry never
        ' reaches the checksum test.
        If canonical.Length <> TotalChars Then
            message = "This recovery key isn't complete. Enter all " &
                      TotalChars & " characters (letters and digits only)."
            Return False
        End If

        Dim payload As String = canonical.Substring(0, PayloadChars)
        ' These are the last two canonical characters. The message names characters 21 and 22,
        ' although the mistyped one may be anywhere in the first 20.
        Dim presentedSum As String = canonical.Substring(PayloadChars, CheckChars)
        If Not String.Equals(presentedSum, ComputeChecksum(payload), StringComparison.Ordinal) Then
            message = "The recovery key's check characters don't match -- please re-check what you typed (characters " &
                      (PayloadChars + 1) & " and " & TotalChars & ")."
            Return False
        End If

        ' message is Nothing on success and is set on every failure path.
        message = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Builds the recovery bundle (cold storage) and returns the serialized bytes.
    ''' </summary>
    ''' <remarks>
    ''' <paramref name="dbPassphrase"/> is the database passphrase, the SQLCipher key.
    ''' </remarks>
    Public Shared Function Export(ByVal dbPassphrase As String,
                        ByVal recoveryCode As String,
                        ByVal label As String) As Byte()
        Dim salt As Byte() = New Byte(SaltSize - 1) {}
        Dim iv As Byte() = New Byte(IvSize - 1) {}
        Using rng As RandomNumberGenerator = RandomNumberGenerator.Create()
            ' The salt and IV come from the same generator, and both are stored unencrypted in
            ' the authenticated data.
            rng.GetBytes(salt)
            rng.GetBytes(iv)
        End Using

        Dim aesKey As Byte() = New Byte(KeyBytes - 1) {}
        Dim hmacKey As Byte() = New Byte(KeyBytes - 1) {}
        ' Only the 20-character payload feeds PBKDF2; the check characters do not. Export does
        ' not call ValidateChecksum, so the code is used as canonicalized, and Import will
        ' later accept it only if it also passes the checksum.
        Dim derived As Byte() = DeriveKeys(PayloadOf(recoveryCode), salt, DefaultIterations)
        Array.Copy(derived, 0, aesKey, 0, KeyBytes)        ' first half -> encryption key
        Array.Copy(derived, KeyBytes, hmacKey, 0, KeyBytes)        ' second half -> MAC key

        ' The secrets to be encrypted.
        Dim plain As Byte() = SerializeSecrets(dbPassphrase)
        ' With KeyStore's 44-character passphrase, plain is 4 + 44 = 48 bytes. PKCS7 adds a
        ' full block to block-aligned input, so the ciphertext is 64 bytes.
        Dim ciphertext As Byte() = EncryptCbc(aesKey, iv, plain)
        ' The plain buffer is zeroed once encrypted; the dbPassphrase string passed in is not.
        Array.Clear(plain, 0, plain.Length)

        ' Authenticated data (salt, iv, label, ciphertext): readable but tamper-evident.
        Dim auth As Byte()
        Using stream = New MemoryStream()
            Using writer = New BinaryWriter(stream)
                ' The version and iteration count go first as bare Int32 values with no length
                ' prefix, so ReadLabel and Import can skip them by their fixed size.
                writer.Write(FormatVersion)
                writer.Write(DefaultIterations)
                WriteLenPrefixed(writer, salt)
                WriteLenPrefixed(writer, iv)
                ' A null label is stored as zero bytes, so Import and ReadLabel return "" for
                ' it, not Nothing.
                WriteLenPrefixed(writer, Encoding.UTF8.GetBytes(If(label, "")))
                WriteLenPrefixed(writer, ciphertext)
            End Using
            ' With an empty label and 64-byte ciphertext, auth is 4 + 4 + 36 + 20 + 4 + 68 =
            ' 136 bytes.
            auth = stream.ToArray()
        End Using

        ' MAC over the authenticated data, keyed with the MAC key.
        Dim mac As Byte()
        Using hmac = New HMACSHA256(hmacKey)
            ' The MAC covers every field, including the version, iteration count and label, so
            ' altering any of them makes the check in Import fail.
            mac = hmac.ComputeHash(auth)
        End Using

        ' Scrub the key material.
        Array.Clear(derived, 0, derived.Length)
        Array.Clear(aesKey, 0, aesKey.Length)
        Array.Clear(hmacKey, 0, hmacKey.Length)

        ' The outer frame: authenticated data followed by the MAC.
        Using stream = New MemoryStream()
            Using writer = New BinaryWriter(stream)
                ' For the 136-byte auth example, the outer frame is 4 + 136 + 4 + 32 = 176
                ' bytes in all.
                writer.Write(auth.Length)          ' length of the authenticated data
                writer.Write(auth)
                writer.Write(mac.Length)           ' length of the MAC
                writer.Write(mac)
            End Using
            Return stream.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Parses a recovery bundle, checks its MAC and returns the secrets.
    ''' </summary>
    ''' <remarks>
    ''' Throws a <see cref="CryptographicException"/> for a malformed recovery code, a
    ''' wrong code or an altered bundle.
    ''' </remarks>
    Public Shared Function Import(ByVal bundleBytes As Byte(),
                        ByVal recoveryCode As String) As RecoveredSecrets

        ' Check the recovery code's format.
        Dim codeError As String = Nothing
        ' The typo check runs before the bundle is parsed. A mistyped code is therefore
        ' reported with ValidateChecksum's hint as the exception message, rather than as a MAC
        ' failure.
        If Not ValidateChecksum(recoveryCode, codeError) Then
            Throw New CryptographicException(codeError)
        End If

        ' Split the outer frame.
        Dim auth As Byte() = Nothing
        Dim mac As Byte() = Nothing
        ' SplitFrame rejects out-of-range lengths. A truncated frame yields short arrays,
        ' which then fail the MAC comparison.
        SplitFrame(bundleBytes, auth, mac)

        ' Read the authenticated fields.
        Dim bundleVersion As Integer
        Dim iterations As Integer
        Dim salt As Byte()
        Dim iv As Byte()
        Dim labelBytes As Byte()
        Dim ciphertext As Byte()

        Using stream = New MemoryStream(auth)
            Using reader = New BinaryReader(stream)
                bundleVersion = reader.ReadInt32()
                ' The iteration count comes from the bundle itself and goes straight to
                ' PBKDF2.
                iterations = reader.ReadInt32()
                salt = ReadLenPrefixed(reader)
                iv = ReadLenPrefixed(reader)
                labelBytes = ReadLenPrefixed(reader)
                ciphertext = ReadLenPrefixed(reader)
            End Using
        End Using

        ' Only one bundle version is supported.
        If bundleVersion <> FormatVersion Then
            ' The version is checked only after all fields are read, so a bundle with a
            ' different layout may fail during parsing above instead of here.
            Throw New NotSupportedException("Unsupported recovery bundle version: " & bundleVersion)
        End If

        ' Derive the keys.
        Dim aesKey As Byte() = New Byte(KeyBytes - 1) {}
        Dim hmacKey As Byte() = New Byte(KeyBytes - 1) {}
        ' This uses the salt and iteration count stored in the bundle, so the same payload
        ' gives back the 64 bytes Export derived.
        Dim derived As Byte() = DeriveKeys(PayloadOf(recoveryCode), salt, iterations)
        Array.Copy(derived, 0, aesKey, 0, KeyBytes)
        Array.Copy(derived, KeyBytes, hmacKey, 0, KeyBytes)

        ' The expected MAC.
        Dim expected As Byte()
        Using hmac = New HMACSHA256(hmacKey)
            ' The MAC is recomputed over the exact auth bytes read from the frame, not over a
            ' re-serialization, so any changed byte alters the result.
            expected = hmac.ComputeHash(auth)
        End Using

        ' On a mismatch, scrub the key material before failing.
        If Not FixedTimeEquals(expected, mac) Then
            Array.Clear(derived, 0, derived.Length)
            Array.Clear(aesKey, 0, aesKey.Length)
            Array.Clear(hmacKey, 0, hmacKey.Length)
            ' A wrong code and a tampered bundle raise the same message, because both show up
            ' only as a MAC mismatch.
            Throw New CryptographicException(
                "The recovery code is incorrect, or the recovery bundle has been altered.")
        End If

        ' Decrypt the secrets and scrub the key material.
        Dim plain As Byte() = DecryptCbc(aesKey, iv, ciphertext)
        ' Decryption ran only after the MAC matched, so the ciphertext is the one Export
        ' wrote. The keys are zeroed before the secrets are parsed.
        Array.Clear(derived, 0, derived.Length)
        Array.Clear(aesKey, 0, aesKey.Length)
        Array.Clear(hmacKey, 0, hmacKey.Length)

        ' The label comes from the authenticated bytes and is handed to RecoveredSecrets
        ' unchanged.
        Dim secrets As RecoveredSecrets = ParseSecrets(plain, Encoding.UTF8.GetString(labelBytes))
        ' After this line the passphrase lives only in the returned object's string.
        Array.Clear(plain, 0, plain.Length)
        Return secrets
    End Function

    ''' <summary>
    ''' Returns the bundle's label, which is stored unencrypted (though covered by the
    ''' MAC), without needing the recovery code.
    ''' </summary>
    Public Shared Function ReadLabel(ByVal bundleBytes As Byte()) As String
        Dim auth As Byte() = Nothing
        Dim mac As Byte() = Nothing
        ' No recovery code and no MAC check are involved, so the label is returned as stored,
        ' before any authentication by Import.
        SplitFrame(bundleBytes, auth, mac)

        Using stream = New MemoryStream(auth)
            Using reader = New BinaryReader(stream)
                ' The fields are skipped in the order Export wrote them: the two Int32 values
                ' have a fixed size, and the salt and IV carry their own length prefixes.
                reader.ReadInt32()                    ' fmt
                reader.ReadInt32()                    ' pbkdf2 iters
                ReadLenPrefixed(reader)               ' salt
                ReadLenPrefixed(reader)               ' iv
                Return Encoding.UTF8.GetString(ReadLenPrefixed(reader))
            End Using
        End Using
    End Function

    ' PRIVATE ROUTINES

    ' ---- the 20-character payload used for key derivation ----------------------
    Private Shared Function PayloadOf(ByVal code As String) As String
        Dim canonical As String = CanonicalDigits(code)

        ' Import validates first, so only Export can reach this branch. A short canonical
        ' string is then used whole as the PBKDF2 password.
        If canonical.Length < PayloadChars Then
            ' No semblance of a valid recovery code (e.g. a bogus test input):
            ' give a deterministic, wrong, throwaway key.
            Return canonical
        End If
        ' Characters 21 and 22 are the checksum and are left out of key derivation.
        Return canonical.Substring(0, PayloadChars)
    End Function

    ' Two base-32 check characters, derived from a CRC-16 over the payload's ASCII
    ' bytes. This only guards against a mistyped character.
    Private Shared Function ComputeChecksum(ByVal payload As String) As String
        ' The payload is already canonical, so ASCII encoding maps each character to exactly
        ' one byte.
        Dim crc As Integer = Crc16(Encoding.ASCII.GetBytes(payload))
        ' Keeping 10 bits gives exactly two base-32 digits. For example, a CRC of 10673 leaves
        ' 433, so 433 \ 32 = 13 selects "D" and 433 Mod 32 = 17 selects "H".
        Dim mod1024 As Integer = crc Mod 1024   ' 32**2
        Return New String({Alphabet(mod1024 \ 32), Alphabet(mod1024 Mod 32)})
    End Function

    ' CRC-16 (polynomial 0x1021, initial value 0xFFFF).
    Private Shared Function Crc16(ByVal data As Byte()) As Integer
        Dim crc As Integer = &HFFFF
        For Each b As Byte In data
            ' The byte goes into the high half of the 16-bit register, and the eight shifts
            ' below then process it most-significant bit first.
            crc = crc Xor (CInt(b) << 8)
            For i As Integer = 0 To 7
                If (crc And &H8000) <> 0 Then
                    ' Masking with &HFFFF after each shift keeps the Integer register within
                    ' 16 bits, so the result is always in 0..65535.
                    crc = ((crc << 1) Xor &H1021) And &HFFFF
                Else
                    crc = (crc << 1) And &HFFFF
                End If
            Next
        Next
        Return crc And &HFFFF
    End Function

    ' The bundle's outer frame is [len][auth][len][mac]; peel the two fields apart.
    Private Shared Sub SplitFrame(ByVal bundleBytes As Byte(), ByRef authBytes As Byte(), ByRef mac As Byte())
        Using stream = New MemoryStream(bundleBytes)
            Using reader = New BinaryReader(stream)
                ' Reading this length from fewer than four bytes throws EndOfStreamException
                ' rather than CryptographicException.
                Dim lenA As Integer = reader.ReadInt32()
                ' Negative lengths and lengths larger than the whole bundle are rejected. A
                ' length that passes but runs past the end makes ReadBytes return a shorter
                ' array.
                If lenA < 0 OrElse lenA > bundleBytes.Length Then
                    Throw New CryptographicException("Malformed recovery bundle.")
                End If
                authBytes = reader.ReadBytes(lenA)
                Dim lenB As Integer = reader.ReadInt32()
                If lenB < 0 OrElse lenB > bundleBytes.Length Then
                    Throw New CryptographicException("Malformed recovery bundle.")
                End If
                ' Any bytes after the MAC are left unread and so ignored.
                mac = reader.ReadBytes(lenB)
            End Using
        End Using
    End Sub

    ' Derives the keys: PBKDF2(canonicalCode, salt, iterations, SHA-256) -> 64 bytes.
    ' The first half encrypts, the second half authenticates.
    Private Shared Function DeriveKeys(ByVal canonicalCode As String, ByVal salt As Byte(), ByVal iterations As Integer) As Byte()
        ' Rfc2898DeriveBytes encodes the password string as UTF-8. The canonical code is plain
        ' ASCII, so its bytes are its characters.
        Using pbkdf2 As New Rfc2898DeriveBytes(canonicalCode, salt, iterations,
                                               HashAlgorithmName.SHA256)
            ' 64 bytes are two SHA-256 output blocks, and PBKDF2 runs the full iteration count
            ' for each. At 600000 iterations that is 1,200,000 HMAC rounds.
            Return pbkdf2.GetBytes(KeyBytes * 2)
        End Using
    End Function

    ' ---- AES-256-CBC -----------------------------------------------------------
    Private Shared Function EncryptCbc(ByVal key As Byte(), ByVal iv As Byte(), ByVal plain As Byte()) As Byte()
        Using algorithm As Aes = Aes.Create()
            algorithm.KeySize = 256
            algorithm.Mode = CipherMode.CBC
            algorithm.Padding = PaddingMode.PKCS7
            ' The Key and IV setters throw unless the arrays are valid AES sizes, here 32 and
            ' 16 bytes.
            algorithm.Key = key
            algorithm.IV = iv
            Using encryptor As ICryptoTransform = algorithm.CreateEncryptor()
                ' PKCS7 always appends 1 to 16 bytes, so the ciphertext length is the next
                ' multiple of 16 above the plain length.
                Return encryptor.TransformFinalBlock(plain, 0, plain.Length)
            End Using
        End Using
    End Function

    Private Shared Function DecryptCbc(ByVal key As Byte(), ByVal iv As Byte(), ByVal cipher As Byte()) As Byte()
        Using algorithm As Aes = Aes.Create()
            algorithm.KeySize = 256
            algorithm.Mode = CipherMode.CBC
            algorithm.Padding = PaddingMode.PKCS7
            algorithm.Key = key
            algorithm.IV = iv
            Using decryptor As ICryptoTransform = algorithm.CreateDecryptor()
                ' This strips the PKCS7 padding EncryptCbc added, returning exactly the bytes
                ' SerializeSecrets produced.
                Return decryptor.TransformFinalBlock(cipher, 0, cipher.Length)
            End Using
        End Using
    End Function

    ' The serialized secrets:
    '   [len][DbPassphrase UTF-8]
    Private Shared Function SerializeSecrets(ByVal passphrase As String) As Byte()
        Using stream = New MemoryStream()
            Using writer = New BinaryWriter(stream)
                ' The length prefix lets ParseSecrets find where the passphrase ends and
                ' ignore anything after it.
                WriteLenPrefixed(writer, Encoding.UTF8.GetBytes(passphrase))
            End Using
            Return stream.ToArray()
        End Using
    End Function

    Private Shared Function ParseSecrets(ByVal plain As Byte(), ByVal label As String) As RecoveredSecrets
        Using stream = New MemoryStream(plain)
            Using reader = New BinaryReader(stream)
                ' Only the first field is read; any bytes after it are ignored.
                Dim pass As Byte() = ReadLenPrefixed(reader)
                Return New RecoveredSecrets(Encoding.UTF8.GetString(pass), label)
            End Using
        End Using
    End Function

    Private Shared Sub WriteLenPrefixed(ByVal w As BinaryWriter, ByVal data As Byte())
        ' BinaryWriter writes the length as a raw four-byte Int32, not the 7-bit encoded
        ' prefix it uses for strings, which is why the layout shows int32.
        w.Write(data.Length)
        w.Write(data)
    End Sub

    Private Shared Function ReadLenPrefixed(ByVal r As BinaryReader) As Byte()
        Dim len As Integer = r.ReadInt32()
        ' A negative length makes ReadBytes throw ArgumentOutOfRangeException. A length past
        ' the end returns only the bytes that are left.
        Return r.ReadBytes(len)
    End Function

    ' ---- canonicalization helpers ----------------------------------------------
    Private Shared Function CanonicalDigits(ByVal code As String) As String
        ' Null maps to "", which then fails ValidateChecksum on length.
        If code Is Nothing Then
            Return ""
        End If
        Dim sb As New StringBuilder()
        ' Uppercasing comes first, so lowercase o, i and l are also mapped by the Select Case
        ' below.
        For Each chr As Char In code.ToUpperInvariant()
            Dim ascii As Char = chr
            Select Case ascii
                Case "O"c
                    ascii = "0"c
                Case "I"c, "L"c
                    ascii = "1"c
            End Select
            ' Anything outside the alphabet is dropped, including dashes, spaces, U and
            ' non-ASCII letters. For example, "ab1o-il" becomes "AB1011".
            If Alphabet.IndexOf(ascii) >= 0 Then
                sb.Append(ascii)
            End If
        Next
        Return sb.ToString()
    End Function

    ' Groups of 4 characters; the check characters form their own group.
    Private Shared Function GroupCode(ByVal canonical As String) As String
        Dim sb As New StringBuilder()
        For i As Integer = 0 To canonical.Length - 1
            ' i = 20 meets both tests, so only one dash is added before the check group.
            If i > 0 AndAlso (i Mod 4 = 0 OrElse i = PayloadChars) Then
                sb.Append("-"c)
            End If
            sb.Append(canonical(i))
        Next
        Return sb.ToString()
    End Function

    ' Constant-time compare; no early exit on the first mismatch.
    Private Shared Function FixedTimeEquals(ByVal a As Byte(), ByVal b As Byte()) As Boolean
        ' Unequal lengths return at once; only equal-length arrays go through the full loop.
        If a Is Nothing OrElse b Is Nothing OrElse a.Length <> b.Length Then
            Return False
        End If
        Dim diff As Integer = 0
        For i As Integer = 0 To a.Length - 1
            ' Every byte pair is visited, and diff stays 0 only if every XOR is 0.
            diff = diff Or (a(i) Xor b(i))
        Next
        Return diff = 0
    End Function

End Class
