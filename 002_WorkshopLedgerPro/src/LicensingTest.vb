Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Syrara.DataProtection
Imports Syrara.Licensing
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Phase-1 licensing verification (§41.5 / §66.3). Exercises the shared engine end
''' to end: the fail-closed primitives (base64url, envelope parse, RSA verification
''' with the frozen §66.2 error codes), the per-install state machine (incl. the
''' deployment gate — §32.3 / INV-06), the guard predicate set, the limit helpers,
''' and both persistence stores. Self-contained: the suite generates a throwaway
''' in-memory RSA key and signs its own fixture packages with it, so it does not
''' depend on any production licence or key. The fixture package uses the §66.2
''' wire format (string <c>licence_package</c>, header object + 7-field payload).
''' </summary>
Public NotInheritable Class LicensingTest
    Inherits TestSuiteBase

    ''' <summary>
    ''' Key id that the key lookup below resolves to the test public key. Every good fixture
    ''' carries it, and the unknown-key case swaps it out so the same lookup returns Nothing.
    ''' </summary>
    Private Const TestKeyId As String = "WLP-RSA-TEST"

    ''' <summary>
    ''' Fixed suite label returned through the TestSuiteBase override.
    ''' </summary>
    Public Overrides ReadOnly Property Name As String
        Get
            Return "Licensing"
        End Get
    End Property

    ''' <inheritdoc/>
    Protected Overrides Sub RunChecks(provider As IDbProvider)
        ' The migrations run before any check because later steps read and write tblUsers,
        ' tblTechnicians and tblAppLicence, and they expect the production schema to be in
        ' place.
        Dim migrations = New MigrationRunner(provider, Nothing)
        migrations.Run()

        ' ── (1) base64url — RFC 4648 §5, unpadded, fail-closed on invalid input.
        Check(Base64Url.Decode("").Length = 0, "base64url: empty decodes to empty")
        ' One input byte gives a final group that standard base64 would pad with two '='
        ' signs. The unpadded form has to rebuild that byte from only two characters.
        Check(Encoding.UTF8.GetString(Base64Url.Decode(Base64Url.Encode(Encoding.UTF8.GetBytes("M")))) = "M",
              "base64url: 2-pad round-trips (1 byte)")
        ' Two input bytes leave one padding position in standard base64, so the decoder has to
        ' handle a three-character final group.
        Check(Encoding.UTF8.GetString(Base64Url.Decode(Base64Url.Encode(Encoding.UTF8.GetBytes("Ma")))) = "Ma",
              "base64url: 1-pad round-trips (2 bytes)")
        ' Three bytes fill exactly one four-character group, which is the case with no
        ' remainder.
        Check(Encoding.UTF8.GetString(Base64Url.Decode(Base64Url.Encode(Encoding.UTF8.GetBytes("Man")))) = "Man",
              "base64url: unpadded round-trips (3 bytes)")
        ' The naira sign is three UTF-8 bytes, so the input is ten bytes long. It ends on a
        ' one-byte remainder, and the check also proves the codec works on raw bytes, not on
        ' characters.
        Check(Encoding.UTF8.GetString(Base64Url.Decode(Base64Url.Encode(Encoding.UTF8.GetBytes("₦100,000")))) = "₦100,000",
              "base64url: round-trips non-ASCII (₦) via the URL-safe alphabet")
        ' The check only needs Decode to throw something. ThrowsFormat returns True for any
        ' exception, not just FormatException.
        Check(ThrowsFormat(Function() Base64Url.Decode("!!not-base64!!")),
              "base64url: invalid characters are rejected")

        ' A fresh 2048-bit key is made on each run and disposed at End Using. Every signing
        ' and verifying step, including the database and file persistence checks, therefore
        ' sits inside this block.
        Using rsaKey As New RSACryptoServiceProvider(2048)
            ' Key provider pointed at a fresh in-memory key; a differently-named key
            ' models a signing key this build does not ship.
            Dim pubXml = rsaKey.ToXmlString(False)
            ' Ordinal, case-sensitive lookup. Only the exact TestKeyId gets the public-only
            ' XML (ToXmlString(False)); any other id gets Nothing, and that is what drives the
            ' SIGNING_KEY_NOT_FOUND case. The verifier never holds the private half.
            Dim keyXml =
                Function(keyId As String) As String
                    Return If(String.Equals(keyId, TestKeyId, StringComparison.Ordinal), pubXml, Nothing)
                End Function
            Dim verifier = New LicenseVerifier(keyXml, Nothing)

            ' ── (2) Sign-verify round trip. The wire package follows the §66.2
            ' format: a `header` object, `payload_b64`, `payload_sha256`,
            ' `signature.value`.
            Dim payload = BuildPayload("WORKSHOPLEDGER_PRO", "PERPETUAL", "", "ACTIVE", True, "PROFESSIONAL")
            ' signedGood is reused by every tamper case below. Each variant replaces exactly
            ' one wrapper field, so each expected error code points at a single field.
            Dim signedGood = Sign(rsaKey, payload)
            ' Wrapper takes its arguments in header order: product, algorithm, encoding, key
            ' id. Then come the three signed parts.
            Dim good = Wrapper("WORKSHOPLEDGER_PRO", "RSA-SHA256", "base64url-utf8-json", TestKeyId,
                               signedGood.PayloadB64, signedGood.Sha, signedGood.Sig)
            ' Verification is two calls, parse then verify. Every later tamper check reads
            ' IsValid, ErrorCode or Message from the verify result.
            Check(verifier.VerifyPackage(verifier.ParsePackage(good)).IsValid,
                  "verify-good: a correctly signed WLP licence verifies")

            ' ── (2b) COMMAND-RESPONSE ENVELOPE: an activate response carries the
            ' package as an OBJECT next to success; the client re-serialises
            ' only that object and the result still verifies (payload_b64 untouched).
            Dim envelopeText = (New JObject(
                New JProperty("success", True),
                New JProperty("licence_package", JObject.Parse(good))
            )).ToString(Formatting.None)
            ' Parse is given the whole envelope. The check depends on SignedPackageText
            ' holding only the licence_package object, re-serialised by Json.NET. The string
            ' values, payload_b64 included, come back unchanged, and that is why the signature
            ' still matches even though the outer JSON text is rebuilt.
            Dim activation = New ActivationClient(Nothing, Nothing).Parse(envelopeText, True)
            Check(activation.Success, "activate envelope: success:true + licence_package OBJECT -> ActivationResult.Success")
            ' Verification goes through the same shared verifier, so any difference from the
            ' direct path would show up here as a failure.
            Check(verifier.VerifyPackage(verifier.ParsePackage(activation.SignedPackageText)).IsValid,
                  "activate envelope: the re-serialised licence_package STILL verifies (payload_b64 bytes preserved)")

            ' ── (3) Distinct tamper codes. (a) corrupted payload_b64 -> base64url
            ' decode failure (INVALID_LICENCE_PACKAGE). (b) the SHA prefix
            ' deliberately mismatched -> INVALID_LICENCE_PACKAGE (frozen code — the
            ' corruption nuance lives in the detail message). (c) a valid SHA over
            ' MODIFIED bytes with the stale signature -> SIGNATURE_VERIFICATION_FAILED.
            ' (d) a flipped signature is rejected. (e) an unknown key_id ->
            ' SIGNING_KEY_NOT_FOUND.
            Dim corruptB64 = Wrapper("WORKSHOPLEDGER_PRO", "RSA-SHA256", "base64url-utf8-json", TestKeyId,
                                     "!!bad!!", signedGood.Sha, signedGood.Sig)
            ' "!!bad!!" holds characters outside the base64url alphabet. The SHA and signature
            ' are still the good ones, so the only step that can reject this package is
            ' decoding payload_b64.
            Check(verifier.VerifyPackage(verifier.ParsePackage(corruptB64)).ErrorCode = "INVALID_LICENCE_PACKAGE",
                  "corrupted base64url -> INVALID_LICENCE_PACKAGE (distinct: decode failure)")
            ' The first two hex digits of the 64-character lowercase digest are replaced with
            ' "00" and the rest is kept. The payload decodes fine, so the mismatch has to be
            ' found when the hash is compared.
            Dim wrongSha = Wrapper("WORKSHOPLEDGER_PRO", "RSA-SHA256", "base64url-utf8-json", TestKeyId,
                                   signedGood.PayloadB64, "00" & signedGood.Sha.Substring(2), signedGood.Sig)
            ' The result is kept in a variable because the check reads two things from it: the
            ' code, and a case-insensitive "checksum" inside Message.
            Dim wrong = verifier.VerifyPackage(verifier.ParsePackage(wrongSha))
            ' Both conditions must hold. A different code, or the right code with a message
            ' that lacks "checksum", fails the check.
            Check(wrong.ErrorCode = "INVALID_LICENCE_PACKAGE" AndAlso wrong.Message.ToLowerInvariant().Contains("checksum"),
                  "SHA mismatch -> INVALID_LICENCE_PACKAGE (frozen code; the corruption nuance lives in the detail, not a separate code) [D-25]")
            ' This payload differs from the good one only in edition_code (ENTERPRISE instead
            ' of PROFESSIONAL).
            Dim tamperedPayload = BuildPayload("WORKSHOPLEDGER_PRO", "PERPETUAL", "", "ACTIVE", True, "ENTERPRISE")
            ' Sign rebuilds payload_b64 and payload_sha256 together from the tampered bytes,
            ' so the checksum step passes.
            Dim tampered = Sign(rsaKey, tamperedPayload)
            ' The old signature is paired with the new bytes. The only step left to reject the
            ' package is RSA verification.
            Dim tamperedPkg = Wrapper("WORKSHOPLEDGER_PRO", "RSA-SHA256", "base64url-utf8-json", TestKeyId,
                                      tampered.PayloadB64, tampered.Sha, signedGood.Sig)
            ' Expecting this exact code shows the verifier reaches the signature check only
            ' after the checksum has passed.
            Check(verifier.VerifyPackage(verifier.ParsePackage(tamperedPkg)).ErrorCode = "SIGNATURE_VERIFICATION_FAILED",
                  "tampered content (sha updated, stale signature) -> SIGNATURE_VERIFICATION_FAILED (distinct: tampering)")
            ' FlipFirst keeps the signature valid base64, so the rejection comes from RSA
            ' verification and not from decoding the signature.
            Dim flippedSig = Wrapper("WORKSHOPLEDGER_PRO", "RSA-SHA256", "base64url-utf8-json", TestKeyId,
                                     signedGood.PayloadB64, signedGood.Sha, FlipFirst(signedGood.Sig))
            ' Only IsValid is checked here, not a specific error code.
            Check(Not verifier.VerifyPackage(verifier.ParsePackage(flippedSig)).IsValid,
                  "tampered signature is rejected")
            ' The key id is the only change. The lookup returns Nothing for it, while the
            ' payload, hash and signature all stay good.
            Dim unknownKey = Wrapper("WORKSHOPLEDGER_PRO", "RSA-SHA256", "base64url-utf8-json", "WLP-RSA-UNKNOWN",
                                     signedGood.PayloadB64, signedGood.Sha, signedGood.Sig)
            Check(verifier.VerifyPackage(verifier.ParsePackage(unknownKey)).ErrorCode = "SIGNING_KEY_NOT_FOUND",
                  "unknown key_id -> SIGNING_KEY_NOT_FOUND (frozen code) [D-25]")

            ' ── Header gate, before decode.
            Dim wrongProduct = Wrapper("XXX", "RSA-SHA256", "base64url-utf8-json", TestKeyId,
                                       signedGood.PayloadB64, signedGood.Sha, signedGood.Sig)
            ' The payload still says WORKSHOPLEDGER_PRO and is correctly signed, so
            ' INVALID_PRODUCT can only come from comparing the header's product_code.
            Check(verifier.VerifyPackage(verifier.ParsePackage(wrongProduct)).ErrorCode = "INVALID_PRODUCT",
                  "wrong product_code -> INVALID_PRODUCT (header gate before decode)")

            ' ── (6) Per-install STATE MACHINE (§41.5 / §32.3 / INV-06): drive the
            ' LicenseManager with the shared verifier over real packages and assert
            ' each outcome, including the deployment gate. Installation is a throwaway
            ' temp dir; the clock is passed in explicitly.
            Dim tempInstall = TempDir()
            Dim sqlServerInstall = TempDir()
            Dim internalInstall = TempDir()
            Dim newTempInstall As String = Nothing
            ' The Finally deletes the install folders even if a check or Initialize throws.
            Try
                ' One manager handles every case below. Initialize takes the package text, a
                ' SQL Server flag (as the deployment case shows), the running major version,
                ' the clock and the install folder.
                Dim manager = New LicenseManager(verifier)
                ' One captured instant is used so the expiry and rollback offsets are measured
                ' from the same reference.
                Dim nowUtc = DateTime.UtcNow

                ' (a) Expiry: an expired DEMO licence is Expired, but backup stays
                ' available — the never-hostage promise.
                Dim expiredDemo = SignedWrapper(rsaKey,
                    BuildPayload("WORKSHOPLEDGER_PRO", "DEMO", nowUtc.AddDays(-1).ToString("o"), "ACTIVE",
                                 True, "PROFESSIONAL"))
                ' expires_at is nowUtc minus one day in round-trip "o" format. The licence is
                ' therefore already past expiry at the clock passed in, and both the Expired
                ' outcome and BackupAllowed must hold.
                Dim expired = manager.Initialize(expiredDemo, False, 1, nowUtc, tempInstall)
                Check(expired.Outcome = LicenseOutcome.Expired AndAlso expired.BackupAllowed,
                      "expiry: expired demo is blocked; backup/export stays available (never-hostage)")

                ' (b) Initialize Ok: the perpetual pro package.
                Dim opened = manager.Initialize(good, False, 1, nowUtc, tempInstall)
                ' Ok alone is not enough. The result must also carry a FeatureGate, which
                ' later guard checks would depend on.
                Check(opened.Outcome = LicenseOutcome.Ok AndAlso opened.Gate IsNot Nothing,
                      "startup: a valid perpetual licence initializes Ok with a live FeatureGate")

                ' (c) A clock rollback beyond tolerance is refused.
                Dim rolledBack = manager.Initialize(good, False, 1, nowUtc.AddHours(-48), tempInstall)
                ' This reuses tempInstall, which the step above has just opened at nowUtc. The
                ' clock here is 48 hours earlier than that run, and the check expects this gap
                ' to exceed the tolerance. The order of (b) then (c) matters.
                Check(rolledBack.Outcome = LicenseOutcome.ClockRollback,
                      "clock rollback beyond tolerance is blocked")

                ' ── (4,6) Deployment gate (§32.3 / INV-06): a SQLite-only licence on
                ' a SQL Server installation is refused at initialisation.
                Dim sqliteOnly = SignedWrapper(rsaKey,
                    BuildPayload("WORKSHOPLEDGER_PRO", "PERPETUAL", "", "ACTIVE", False, "PROFESSIONAL"))
                ' allowSqlServer False sets both allow_sqlserver and allow_lan_mode false but
                ' leaves allow_sqlite true. With the flag True on a fresh folder, the
                ' deployment rule is the only thing that can refuse.
                Dim deniedSqlServer = manager.Initialize(sqliteOnly, True, 1, nowUtc, sqlServerInstall)
                Check(deniedSqlServer.Outcome = LicenseOutcome.DeploymentBlocked,
                      "deployment gate: SQL Server on a SQLite-only licence is blocked (§32.2)")
                ' A fresh folder keeps state left by the earlier cases out of the version
                ' check.
                newTempInstall = TempDir()
                ' The running major version is 2 while the payload grants
                ' major_version_entitlement 1. The good package is otherwise valid, so
                ' UpgradeRequired comes from the version comparison.
                Check(manager.Initialize(good, False, 2, nowUtc, newTempInstall).Outcome = LicenseOutcome.UpgradeRequired,
                      "major version beyond entitlement requires upgrade")

                ' §90.6(2): an INTERNAL licence initialises Ok and the context
                ' exposes its edition code.
                Dim internalEd = SignedWrapper(rsaKey,
                    BuildPayload("WORKSHOPLEDGER_PRO", "PERPETUAL", "", "ACTIVE", True, "INTERNAL"))
                ' INTERNAL differs from the good payload only in edition_code, and it also
                ' gets a fresh install folder.
                Dim internalResult = manager.Initialize(internalEd, False, 1, nowUtc, internalInstall)
                ' EditionCode is compared ordinally, so the edition has to come through with
                ' exactly this case.
                Check(internalResult.Outcome = LicenseOutcome.Ok AndAlso
                      String.Equals(internalResult.Context.EditionCode, "INTERNAL", StringComparison.Ordinal),
                      "INTERNAL edition initializes Ok and surfaces its edition code")
            Finally
                ' TryDeleteDir swallows delete failures, so cleanup never hides the result of
                ' a check.
                TryDeleteDir(tempInstall)
                TryDeleteDir(sqlServerInstall)
                TryDeleteDir(newTempInstall)
                TryDeleteDir(internalInstall)
            End Try

            ' ── (7) Guard predicates — the shared composition rule: feature gate FIRST,
            ' then the existing RBAC engine.
            Dim perms = PermissionChecker.Load(provider)
            ' The permissions are loaded once from the migrated database and shared by every
            ' guard here. guardOn enables only REPORTS_FINANCIAL and uses the Owner role.
            Dim guardOn = New WorkshopLedgerPro.Licensing.AccessGuard(
                New FeatureGate(ContextWith({"REPORTS_FINANCIAL"}, maxUsers:=5, maxTechs:=5)), perms, "Owner")
            ' The empty feature list turns off every licensed feature, while the role and
            ' permissions match guardOn.
            Dim guardOff = New WorkshopLedgerPro.Licensing.AccessGuard(
                New FeatureGate(ContextWith({})), perms, "Owner")
            Check(guardOn.CanAccess("Reports.Financial.View"),
                  "AccessGuard: feature ON + role allowed -> access")
            Check(Not guardOff.CanAccess("Reports.Financial.View"),
                  "AccessGuard: feature OFF hides a module even for a permitted role")
            ' guardOn lacks no feature this key could need, and the check label states that
            ' the key is unmapped. Either way access rests on the Owner role alone.
            Check(guardOn.CanAccess("Dashboard.View"),
                  "AccessGuard: an unmapped key is licence-unrestricted (role-only)")
            ' The feature is on but the role is Technician. A false result has to come from
            ' the RBAC engine, so the two layers are shown to combine with AND.
            Check(Not New WorkshopLedgerPro.Licensing.AccessGuard(
                      New FeatureGate(ContextWith({"REPORTS_FINANCIAL"})), perms,
                      "Technician").CanAccess("Reports.Financial.View"),
                  "AccessGuard: role denial still blocks even when the feature is on")

            ' ── (8) Limit helpers: ceilings were already reached; 0 = unlimited.
            Dim capped = New FeatureGate(ContextWith({}, maxUsers:=2, maxTechs:=3))
            ' currentNamedUsers equals the cap (2 of 2), and the check expects refusal. A count at
            ' the limit already counts as full.
            Check(Not capped.CanCreateNamedUser(currentNamedUsers:=2),
                  "limits: a 3rd named user is refused at the cap of 2")
            ' The same rule applies to technicians: 3 existing at a cap of 3 is refused.
            Check(Not capped.CanCreateTechnician(currentTechnicians:=3),
                  "limits: a 4th technician is refused at the cap of 3")
            ' A cap of 0 with 999 existing users still allows creation, so zero is treated as
            ' no limit and not as a ceiling of zero.
            Check(New FeatureGate(ContextWith({}, maxUsers:=0, maxTechs:=0)).CanCreateNamedUser(currentNamedUsers:=999),
                  "limits: 0 means unlimited (Enterprise/Fleet/INTERNAL)")

            ' ── §66.4 (a): USER-LIMIT ENFORCEMENT — the engine is not advisory. A
            ' seat past max_named_users is REFUSED through the authoritative write path
            ' (SecurityService.CreateUser), not just through the guard helper. The
            ' baseline user count comes from the live DB and FeatureGate.Current is
            ' pinned to a context capped one seat above it, so the check does not
            ' depend on rows left by earlier suites. The previous gate is restored in
            ' the finally even if a Check throws.
            Dim previousGate = FeatureGate.Current
            ' FeatureGate.Current is process-wide state. The Finally below puts the saved gate
            ' back so later suites do not inherit the test caps.
            Try
                Dim rbac = New SecurityService(provider)
                ' The count covers active users only. A cap of baseUsers + 1 leaves exactly
                ' one free seat: for example, 3 active users gives a cap of 4, limseat takes
                ' the 4th seat, and limover would be the 5th.
                Dim baseUsers = Convert.ToInt32(provider.ExecuteScalar(
                    "SELECT COUNT(*) FROM tblUsers WHERE IsActive = 1"))
                FeatureGate.Current = New FeatureGate(ContextWith({}, maxUsers:=baseUsers + 1, maxTechs:=999))
                ' This first create is not wrapped in ThrowsAny. If it fails, the exception
                ' leaves RunChecks after the Finally has restored the gate.
                rbac.CreateUser("limseat", "Pass-1234", "Limit Seat", "Cashier", False)
                ' ThrowsAny accepts any exception, so the check shows refusal but not which
                ' error was raised.
                Check(ThrowsAny(Sub() rbac.CreateUser("limover", "Pass-1234", "Over Limit", "Cashier", False)),
                      "named-user limit is REFUSED at user-create (SecurityService.CreateUser) past max_named_users")

                ' ── §66.4 (b): the TECHNICIAN twin — the last free seat is filled
                ' through the repository, and the next insert is refused.
                Dim techRepo = New TechnicianRepository(provider)
                ' The technician baseline is counted separately, after the user insert,
                ' because the two tables and limits are independent.
                Dim baseTechs = Convert.ToInt32(provider.ExecuteScalar(
                    "SELECT COUNT(*) FROM tblTechnicians WHERE IsActive = 1"))
                ' maxUsers is raised to 999 so the user seat just filled cannot affect the
                ' technician check.
                FeatureGate.Current = New FeatureGate(ContextWith({}, maxUsers:=999, maxTechs:=baseTechs + 1))
                ' This insert takes the single free technician seat. Like the user create, it
                ' runs unguarded.
                techRepo.Insert(New WorkshopLedgerPro.Technician With {
                    .FullName = "Tech Seat", .PhoneNumber = "08010000001", .IsActive = True})
                Check(ThrowsAny(Sub() techRepo.Insert(New WorkshopLedgerPro.Technician With {
                                  .FullName = "Tech Over", .PhoneNumber = "08010000002", .IsActive = True})),
                      "technician limit is REFUSED at technician-create (TechnicianRepository.Insert) past max_technicians")
            Finally
                ' The saved gate is restored whatever happened above, including a thrown
                ' check.
                FeatureGate.Current = previousGate
            End Try

            ' ── (9) Error code -> message mapping with the calm support fallback (§68).
            Check(LicenseErrorMap.IsKnown("LICENCE_REVOKED") AndAlso LicenseErrorMap.IsKnown("FEATURE_NOT_ENTITLED"),
                  "error map: revoked + feature-not-entitled are mapped")
            ' §66.2 frozen replacement codes (D-25) are mapped; their non-frozen
            ' predecessors (UNKNOWN_KEY, PAYLOAD_CHECKSUM_MISMATCH) are gone.
            Check(LicenseErrorMap.IsKnown("SIGNING_KEY_NOT_FOUND") AndAlso
                  LicenseErrorMap.IsKnown("NAMED_USER_LIMIT_REACHED") AndAlso
                  LicenseErrorMap.IsKnown("SQLSERVER_NOT_ENTITLED"),
                  "error map: the frozen replacement codes (SIGNING_KEY_NOT_FOUND, NAMED_USER_LIMIT_REACHED, SQLSERVER_NOT_ENTITLED) are mapped [D-25]")
            ' Both old codes must now be unknown. A map that still recognised either one fails
            ' this check.
            Check(Not LicenseErrorMap.IsKnown("UNKNOWN_KEY") AndAlso
                  Not LicenseErrorMap.IsKnown("PAYLOAD_CHECKSUM_MISMATCH"),
                  "error map: the non-frozen invented codes (UNKNOWN_KEY, PAYLOAD_CHECKSUM_MISMATCH) are REMOVED [D-25]")
            ' Message is called twice with the same unknown code. The text must echo the raw
            ' code and also contain SupportEmail.
            Check(LicenseErrorMap.Message("SOME_FUTURE_CODE").Contains("SOME_FUTURE_CODE") AndAlso
                  LicenseErrorMap.Message("SOME_FUTURE_CODE").Contains(LicenseErrorMap.SupportEmail),
                  "error map: an unknown code yields a generic message with the raw code + support address")

            ' ── (10) Database persistence (tblAppLicence): the signed package
            ' round-trips through the production schema (the migration runs first).
            ' Runs AFTER the state machine + guard/limit/error-map checks so the planted
            ' user/technician rows above cannot shift their count baselines.
            Dim sqlStamp = DateTime.UtcNow.ToString("o")
            ' One UTC round-trip stamp fills both ImportedAt and CreatedAt, and the licence
            ' number matches the one inside the fixture payload.
            provider.ExecuteInsert(
                "INSERT INTO tblAppLicence (LicenceNumber, EditionCode, SignedPackageText, PackageFingerprint, ImportedAt, CreatedAt) VALUES (@a, @b, @c, @d, @e, @f)",
                "WLP-TEST-0001", "PROFESSIONAL", good, "fp", sqlStamp, sqlStamp)
            ' Convert.ToString turns Nothing or DBNull into an empty string, so a missing row
            ' fails the equality check instead of throwing.
            Check(Convert.ToString(provider.ExecuteScalar(
                      "SELECT SignedPackageText FROM tblAppLicence WHERE LicenceNumber = @a",
                      "WLP-TEST-0001")) = good, "tblAppLicence: the signed package round-trips through the database (SQL Server mode)")

            ' ── (5) File persistence: activation importing a VERIFIED package —
            ' persist the raw package, reload it, and the reloaded text verifies.
            Dim storeDir = TempDir()
            ' The store is rooted in its own fresh folder, so Exists cannot see a licence file
            ' written by another case.
            Dim store = New LicenseStore(storeDir)
            store.SaveText(good)
            ' Exists is checked first. The reloaded text must match the saved string exactly,
            ' not just verify.
            Check(store.Exists() AndAlso store.LoadText() = good, "activation: a verified package persists to the store and reloads byte-for-byte")
            ' A new manager is used on storeDir with a new clock reading. The result depends
            ' only on what the store gave back, not on state held by the earlier manager.
            Check(New LicenseManager(verifier).Initialize(store.LoadText(), False, 1, DateTime.UtcNow, storeDir).IsOk,
                  "activation: the reloaded package initializes Ok (import -> persist -> reload -> verify)")
            TryDeleteDir(storeDir)
        End Using
    End Sub

    ' ── Fixture builders ──────────────────────────────────────────────────

    ''' <summary>Builds a canonical §66.2 licence payload JSON
    ''' (<paramref name="expiresAt"/> "" = perpetual).</summary>
    Private Shared Function BuildPayload(productCode As String, licenceType As String, expiresAt As String,
                                         status As String, allowSqlServer As Boolean, edition As String) As String
        ' Every payload shares licence number WLP-TEST-0001, major version and entitlement 1,
        ' two features and a five-user limit. Callers vary only the six parameters.
        Dim payload = New JObject()
        payload("product") = New JObject(
            New JProperty("product_code", productCode),
            New JProperty("major_version", 1))
        ' expires_at, support_until and updates_until are written as strings. An empty
        ' expires_at marks a perpetual licence.
        payload("licence") = New JObject(
            New JProperty("licence_number", "WLP-TEST-0001"),
            New JProperty("licence_type", licenceType),
            New JProperty("status", status),
            New JProperty("expires_at", expiresAt),
            New JProperty("major_version_entitlement", 1),
            New JProperty("support_until", ""),
            New JProperty("updates_until", ""),
            New JProperty("customer_name", "Sample Garage ₦"))
        payload("edition") = New JObject(New JProperty("edition_code", edition))
        ' These two features are fixed in every signed fixture. The guard tests build their
        ' contexts through ContextWith instead, not from these payloads.
        payload("features") = New JArray("EXPENSES_TRACKING", "REPORTS_FINANCIAL")
        payload("limits") = New JObject(
            New JProperty("max_named_users", 5),
            New JProperty("max_workstations", 0))
        ' allow_lan_mode follows allowSqlServer, so one flag switches both network-capable
        ' modes, while allow_sqlite always stays true.
        payload("deployment") = New JObject(
            New JProperty("allow_sqlite", True),
            New JProperty("allow_sqlserver", allowSqlServer),
            New JProperty("allow_lan_mode", allowSqlServer))
        ' Compact serialisation gives the exact text that Sign turns into bytes. Any later
        ' re-formatting of the payload would break the hash and the signature.
        Return payload.ToString(Formatting.None)
    End Function

    ''' <summary>Base64url + SHA-256 + RSA detached signature over the payload
    ''' JSON bytes.</summary>
    Private Shared Function Sign(rsaKey As RSACryptoServiceProvider, payloadJson As String) As Signed
        ' The same UTF-8 bytes feed the encoding, the hash and the signature, so all three
        ' describe one identical payload.
        Dim jsonBytes = Encoding.UTF8.GetBytes(payloadJson)
        ' The 32-byte digest becomes dash-separated hex from BitConverter. Stripping the
        ' dashes and lowercasing gives 64 lowercase hex characters.
        Dim shaBytes = SHA256.Create().ComputeHash(jsonBytes)
        ' The signature uses standard base64 via Convert.ToBase64String, unlike the base64url
        ' payload. SignData with "SHA256" hashes the bytes itself and signs them with PKCS#1
        ' v1.5 padding.
        Return New Signed() With {
            .PayloadB64 = Base64Url.Encode(jsonBytes),
            .Sha = BitConverter.ToString(shaBytes).Replace("-", "").ToLowerInvariant(),
            .Sig = Convert.ToBase64String(rsaKey.SignData(jsonBytes, "SHA256"))}
    End Function

    ''' <summary>Assembles a §66.2-format wire package (header object +
    ''' payload_b64 + payload_sha256 + signature.value).</summary>
    Private Shared Function Wrapper(productCode As String, alg As String, payloadEncoding As String, keyId As String,
                                    payloadB64 As String, sha As String, sig As String) As String
        ' The header carries product, algorithm, encoding and key id. The verifier checks
        ' these fields before it decodes anything, so a header-level case needs no re-signing.
        Dim header = New JObject(
            New JProperty("product_code", productCode),
            New JProperty("signing_algorithm", alg),
            New JProperty("payload_encoding", payloadEncoding),
            New JProperty("key_id", keyId))
        ' The signature is nested as signature.value, not as a flat string. The result is
        ' compact JSON, ready for ParsePackage.
        Return (New JObject(
            New JProperty("header", header),
            New JProperty("payload_b64", payloadB64),
            New JProperty("payload_sha256", sha),
            New JProperty("signature", New JObject(New JProperty("value", sig))))).ToString(Formatting.None)
    End Function

    ''' <summary>
    ''' Shortcut for a correctly signed package with the standard header. Only the payload
    ''' changes between callers.
    ''' </summary>
    Private Shared Function SignedWrapper(rsaKey As RSACryptoServiceProvider, payloadJson As String) As String
        Dim signedPayload = Sign(rsaKey, payloadJson)
        Return Wrapper("WORKSHOPLEDGER_PRO", "RSA-SHA256", "base64url-utf8-json", TestKeyId,
                       signedPayload.PayloadB64, signedPayload.Sha, signedPayload.Sig)
    End Function

    ''' <summary>Flips the first character of a base64 string to another valid
    ''' base64 character, producing a corrupted-but-decodable value.</summary>
    Private Shared Function FlipFirst(b64 As String) As String
        ' An empty input still returns a non-empty, decodable base64 value.
        If String.IsNullOrEmpty(b64) Then Return "AAAA"
        ' A leading 'A' becomes 'B' and anything else becomes 'A', so the first character
        ' always changes. For example, "Qx…" becomes "Ax…", which alters the top six bits of
        ' the first signature byte.
        Dim head = If(b64.StartsWith("A"), "B", "A")
        Return head & b64.Substring(1)
    End Function

    Private Shared Function ContextWith(features As String(),
                                        Optional maxUsers As Integer = 5,
                                        Optional maxTechs As Integer = 5) As LicenseContext
        ' Builds a context directly, with no signed package, for the guard and limit helpers.
        ' It sets both limit keys and only allow_sqlite under deployment.
        Dim ctx = New LicenseContext()
        ' Features are added in the order given, and an empty array leaves the feature set
        ' empty.
        For Each feature In features
            ctx.Features.Add(feature)
        Next
        ctx.Limits("max_named_users") = maxUsers
        ' max_technicians is set here explicitly because BuildPayload never writes that key.
        ctx.Limits("max_technicians") = maxTechs
        ctx.Deployment("allow_sqlite") = True
        Return ctx
    End Function

    ''' <summary>
    ''' Both catch branches return True. Any exception counts, and False means the call
    ''' completed normally.
    ''' </summary>
    Private Shared Function ThrowsFormat(work As Func(Of Object)) As Boolean
        Try
            work.Invoke()
            Return False
        Catch ex As FormatException
            Return True
        Catch
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Any exception returns True. The check cannot tell a limit refusal from some other
    ''' failure.
    ''' </summary>
    Private Shared Function ThrowsAny(work As Action) As Boolean
        Try
            work.Invoke()
            Return False
        Catch
            Return True
        End Try
    End Function

    ''' <summary>
    ''' The N format yields 32 hex digits with no dashes, giving a unique folder name. The
    ''' folder is created before it is returned, so callers get an existing empty directory.
    ''' </summary>
    Private Shared Function TempDir() As String
        Dim d = Path.Combine(Path.GetTempPath(), "WLPLic_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    ''' <summary>
    ''' Deletes recursively, and ignores a missing folder or any delete error.
    ''' </summary>
    Private Shared Sub TryDeleteDir(d As String)
        Try
            If Directory.Exists(d) Then
                Directory.Delete(d, True)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' A value type holding the three outputs of one Sign call. The tamper cases mix its fields
    ''' with those of another Signed.
    ''' </summary>
    Private Structure Signed
        Public PayloadB64, Sha, Sig As String
    End Structure

End Class
