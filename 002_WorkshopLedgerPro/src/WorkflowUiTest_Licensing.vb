Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Syrara.Licensing
Imports Newtonsoft.Json.Linq

''' <summary>
''' FORM-PROOF for Phase 3 W1 -- Workflow F, first connected flow.
''' Runtime-built on the real WinForms surface per
''' feedback_form_acceptance_test_proof.txt with a classic cycle-1 tally:
''' survives a real show / validate / close, answers name/role/purpose,
''' drives the form, and a deliberate one-char break would have failed it.
'''
''' It pins the three behaviours that matter for the connected Licence Info
''' flow:
'''  1. CREDENTIAL GUARD -- activate is disabled until BOTH the licence
'''     number and the activation code are non-empty, and the values that
'''     reach the server are TRIMMED (a pasted credential carries
'''     whitespace);
'''  2. SUCCESS CLEARS THE LOCAL STORE AND KEEPS THE CLOCK GUARD -- a 200
'''     success deletes the licence package and the burned activation code
'''     while clock.hwm SURVIVES, so Deactivate can be followed by
'''     Reactivate on the same machine; a rollback-and-deactivate dodge
'''     must not be possible;
'''  3. FAILURE NEVER DESTROYS -- a server refusal, a network failure or
'''     any local problem leaves the store intact: an unreleased activation
'''     is worse than an offline machine, and a licence-less install never
'''     traps the user;
''' plus the wiring (the rewired frmLicenceInfo exposes a REACHABLE
''' deactivation exactly where a licence is held, and classifies a
''' networked install from the database provider: anything but SQLite).
''' </summary>
Partial Public NotInheritable Class WorkflowUiTest_Licensing
    Inherits TestSuiteBase

    ''' <summary>
    ''' Both halves of the signing test hang on this one constant. SignedPackage writes it as
    ''' the header key_id, and VerifierFor hands out a public key only for this exact id,
    ''' compared ordinally and case-sensitively. A package carrying any other id gets no key
    ''' from the resolver.
    ''' </summary>
    Private Const TestKeyId As String = "WLP-RSA-TEST"

    Public Overrides ReadOnly Property Name As String
        Get
            Return "WorkflowUiLicensing"
        End Get
    End Property

    ''' <summary>
    ''' The migration runs once against the shared provider, before any form opens. Every check
    ''' after it builds its own temporary folder and LicenseStore, so no licence state carries
    ''' from one check to the next. Only the database is shared between them.
    ''' </summary>
    Protected Overrides Sub RunChecks(provider As IDbProvider)
        ' Tables must exist before the forms are exercised.
        Call New MigrationRunner(provider, Nothing).Run()

        ' Deactivation.
        SuccessClearsStoreAndKeepsClockGuard()
        ' Each deactivation check builds frmDeactivateLicence directly with a canned
        ' FakeTransport. None of them touches the real activation endpoint or the real licence
        ' folder.
        ServerRefusalLeavesStoreIntact()
        OfflineLeavesStoreIntact()
        MissingActivationCodeDoesNotDispatch()
        NetworkedInstallRefusesWithoutDispatch(provider)
        ' This check and the Licence Info checks below take the provider because
        ' frmLicenceInfo decides whether an install is networked from the provider name.
        ' Anything other than "SQLite" (compared case-insensitively) counts as networked.
        LicenceInfoExposesTheAction(provider)
        ActivationNotFoundIsSuccessEquivalent()
        DeactivateSendsProvenanceAndIgnoresLicenceStatus()
        NoLicenceWordingComesFromTheProfileAndTellsTheTruth()

        ' Replace licence -- the online replace flow (Build 193 Track 2,
        ' Steps 1-2; review Track 2 amendment r1). Never-destroy plus the
        ' NEW-first ordering with a compensating unburn.
        ReplaceSucceedsAndReleasesTheOldLicence(provider)
        ' Each replace check returns before doing anything when the provider is not SQLite. On
        ' a networked provider these calls record no checks at all, and replace is exercised
        ' only on single-PC installs.
        ReplaceFailureLeavesTheIncumbentIntact(provider)
        LocalVerifyFailureUnburnsTheNewActivation(provider)
        OldLicenceReleaseFailureIsReportedHonestly(provider)
        ActivationNotFoundOnReleaseIsSuccessEquivalent(provider)

        ' Licence Info apply action -- reachable in EVERY licence state
        ' (closes review findings F-J/FINDING-2: LicenceInfo showed DEMO
        ' with NO action at all). Exercised in DEMO and licensed mode.
        ApplyActionIsReachableInEveryState(provider)
        ' The three apply checks run on every provider without a SQLite guard. What is
        ' expected of the replace dialog is then decided inside the checks from the provider
        ' name.
        ApplyInDemoOpensTheActivationFlow(provider)
        ApplyWithALicenceHeldRefusesAndTouchesNothing(provider)

        ' Activation wiring -- the connected demo->paid half of Workflow F.
        CredentialFieldsGateAndTrim()
        ' These activation checks build frmActivation through the Activation helper with no
        ' provider. They behave the same whichever database the suite runs against.
        DemoToPaidHappyPathOnline()
        DemoToPaidHappyPathFileImport()
        EveryFailureClassLeavesTheStoreAsItWas()
        AppliedLicenceTakesEffectAtNextStart(provider)
    End Sub

    ''' <summary>
    ''' The form gets a manager whose verifier is Nothing and no transport. The check only reads
    ''' the text the unlicensed screen shows, and never activates anything.
    ''' </summary>
    Private Sub NoLicenceWordingComesFromTheProfileAndTellsTheTruth()
        Dim folder As String = FreshFolder()
        Try
            Dim store As New LicenseStore(folder)
            Using form As frmActivation = Activation(store, New LicenseManager(CType(Nothing, LicenseVerifier)),
                                                     Nothing)
                Show(form)
                Dim text As String = form.TestMessage

                ' Option A: the app is never usable without a licence and
                ' there is no evaluator self-demo path. Saying otherwise was
                ' a truth break.
                Check(Not text.ToLowerInvariant().Contains("start a demo"),
                    "[D-85] no-licence wording: the screen does NOT invite a demo that Option A removed")
                ' Either phrase is accepted, so the wording may name the online route by its
                ' action or by the credential it asks for.
                Check(text.Contains("activate online") OrElse text.Contains("licence number"),
                    "[D-85] no-licence wording: it names online activation, one of the two routes that exist")
                Check(text.Contains(".wlplic"),
                    "[D-85] no-licence wording: it names the file-import route, the other one that exists")
                ' The expected text comes from LicenseErrorMap rather than from literals.
                ' These checks follow whatever the profile resolves, and the final check
                ' compares against the live LICENCE_NOT_FOUND message.
                Check(text.Contains(LicenseErrorMap.SupportEmail),
                    "[D-85] no-licence wording: an evaluator is routed to support -- a demo licence is issued, not self-served")

                ' The LIVE binding must be demonstrated, not just the file.
                Check(text.Contains(LicenseErrorMap.Message("LICENCE_NOT_FOUND")),
                    "[D-85] no-licence wording: the screen shows the profile-resolved text, not the frozen default")
            End Using
        Finally
            ' Cleanup runs in Finally, so a failed check or an exception still removes the
            ' temporary folder.
            TryDelete(folder)
        End Try
    End Sub

    '
    ' Replace licence (Build 193, Track 2, Steps 1-2): the online replace
    ' flow. It proves, on the real WinForms surface for a single-PC
    ' (SQLite) install:
    '   1. SUCCESS RELEASES THE OLD LICENCE and installs the NEW licence --
    '      one release, one activation, the store now holds the new
    '      licence, and the outcome names both licence numbers.
    '   2. NEVER-DESTROY -- a declined new activation touches nothing: the
    '      incumbent licence stays byte-identical (FAILURE NEVER DESTROYS is
    '      the master rule of Workflow F).
    '   3. LOCAL-VERIFY FAILURE STILL UNBURNS the new activation -- a
    '      licence that will not land locally hands its burn straight back.
    '   4. FAILURE NEVER DESTROYS at the second half -- the NEW licence is
    '      active but the old was not released; that is reported honestly as
    '      was-not-released and is never called a clean replacement.
    '   5. ACTIVATION_NOT_FOUND ON RELEASE is success-equivalent -- the slot
    '      is free, so the replace succeeds with the already-released
    '      wording instead of the not-released alarm.
    '   6. Every leg is REACHABLE from Licence Info, and clicking it never
    '      writes before the operator confirms.
    '
    Private Function DriveReplace(provider As IDbProvider, store As LicenseStore,
                                  manager As LicenseManager, fake As FakeTransport,
                                  driveActivation As Action(Of frmActivation)) As String
        ' The value returned is the Licence Info form's message after the apply action
        ' finishes, not the activation form's. A caller that needs the activation form's own
        ' message must capture it inside driveActivation.
        Dim outcome As String = ""
        ' Specimen() makes this a licensed Licence Info screen whose incumbent is
        ' WLP-UAT-0001. The replace flow therefore has an old licence to release, and it uses
        ' the caller's store, transport and manager.
        Using info As New frmLicenceInfo(Specimen(), provider, store, fake, Nothing, manager)
            Show(info)
            ' The callback sorts by form type. The replace confirmation is confirmed and
            ' answered OK, the activation form is handed to the caller's delegate, and any
            ' other form is cancelled.
            info.TestInterceptModal(Function(candidate As Form) As DialogResult
                                        Dim confirm As frmReplaceLicence = TryCast(candidate, frmReplaceLicence)
                                        If confirm IsNot Nothing Then
                                            Show(confirm)
                                            ' The dialog is confirmed before OK is returned, so
                                            ' the callback's answer agrees with what the
                                            ' operator did on the shown dialog.
                                            confirm.TestConfirm()
                                            Return DialogResult.OK
                                        End If

                                        Dim act As frmActivation = TryCast(candidate, frmActivation)
                                        If act IsNot Nothing Then
                                            Show(act)
                                            driveActivation(act)
                                            ' The activation form's own DialogResult is passed
                                            ' back, not a fixed OK. A refused or unverified
                                            ' activation therefore reaches Licence Info as a
                                            ' non-OK answer, and the never-destroy checks depend
                                            ' on that.
                                            Return act.DialogResult
                                        End If

                                        ' Cancelling unknown forms keeps an unexpected dialog
                                        ' from blocking the test or being treated as consent.
                                        Return DialogResult.Cancel
                                    End Function)
            ' Every callback above runs from inside this call. The message read next, and the
            ' store and transport counters the callers check, already reflect the whole
            ' confirm–activate–release sequence.
            info.TestApplyLicence()
            outcome = info.TestMessage
        End Using
        Return outcome
    End Function

    Private Sub ReplaceSucceedsAndReleasesTheOldLicence(provider As IDbProvider)
        ' The guard compares the provider name with "SQLite" ignoring case. Any other
        ' provider, such as SQL Server, skips the replace scenario.
        If Not String.Equals(provider.ProviderName, "SQLite",
            StringComparison.OrdinalIgnoreCase) Then
            Return
        End If

        Dim folder As String = FreshFolder()
        Try
            ' A fresh 2048-bit key per test is both the signer (SignedPackage) and the only
            ' trusted key (ManagerFor). The new package verifies locally, and no key is shared
            ' between tests.
            Using rsa As New RSACryptoServiceProvider(2048)
                ' Populated seeds the incumbent as a header-only package with activation code
                ' ACT-WLP-1111111111111111. The checks below only compare its text and code;
                ' they never verify its signature.
                Dim store As LicenseStore = Populated(folder)
                Dim newPackage As String = SignedPackage(rsa)
                Dim fake As New FakeTransport()
                ' The signed package is embedded as a JSON object under licence_package, not
                ' as a quoted string, which is the shape the activation reply takes.
                ' Formatting.None keeps the reply compact.
                fake.ActivateResponse = (New JObject(
                    New JProperty("success", True),
                    New JProperty("licence_package", JObject.Parse(newPackage)))).ToString(Newtonsoft.Json.Formatting.None)
                ' Activation and release get separate canned replies. The success reply is not
                ' also served to the release request, and each endpoint's answer can be varied
                ' on its own.
                fake.DeactivateResponse = "{""success"":true,""message"":""Activation released.""}"

                Dim outcome As String = DriveReplace(
                    provider, store, ManagerFor(rsa), fake,
                Sub(act As frmActivation)
                    ' WLP-TEST-0001 matches the licence_number that SignedPackage writes into
                    ' the payload. The credentials entered and the package the server returns
                    ' describe the same licence.
                    act.TestEnterCredentials("WLP-TEST-0001", "ACT-WLP-9999999999999999")
                    act.TestActivateOnline()
                End Sub)

                ' String equality against the exact package text proves the store holds what
                ' the server sent, unchanged. Re-serialising the JSON would break it.
                Check(store.LoadText() = newPackage,
                    "replace(success): the NEW licence is what the store holds")
                Check(store.LoadActivationCode() = "ACT-WLP-9999999999999999",
                    "replace(success): the new activation code replaced the old")
                ' FakeTransport counts per endpoint by URL. Exactly one of each shows neither
                ' half was retried or skipped.
                Check(fake.ActivateCalls = 1 AndAlso fake.DeactivateCalls = 1,
                    "replace(success): exactly one activate and one release")
                ' WLP-UAT-0001 appears only in the Specimen context given to Licence Info,
                ' never in either stored package. Its presence in the release body proves the
                ' release was built from the incumbent, not from the new licence now in the
                ' store.
                Check(fake.LastDeactivateBody.Contains("WLP-UAT-0001"),
                    "replace(success): the release names the OLD licence -- captured before the store was overwritten")
                Check(outcome.Contains("WLP-TEST-0001") AndAlso outcome.Contains("WLP-UAT-0001"),
                    "replace(success): the outcome names both licences, new and previous")
                Check(outcome.ToLowerInvariant().Contains("has been released"),
                    "replace(success): it says the old licence was released")
            End Using
        Finally
            TryDelete(folder)
        End Try
    End Sub

    ''' <summary>
    ''' Only the activation endpoint gets a reply here, and it is a refusal. The release
    ''' endpoint must never be reached, which DeactivateCalls confirms.
    ''' </summary>
    Private Sub ReplaceFailureLeavesTheIncumbentIntact(provider As IDbProvider)
        If Not String.Equals(provider.ProviderName, "SQLite",
            StringComparison.OrdinalIgnoreCase) Then
            Return
        End If

        Dim folder As String = FreshFolder()
        Try
            Using rsa As New RSACryptoServiceProvider(2048)
                Dim store As LicenseStore = Populated(folder)
                ' The incumbent's text is captured before anything runs, so "byte-identical"
                ' is checked against a real snapshot.
                Dim before As String = store.LoadText()
                Dim fake As New FakeTransport()
                fake.ActivateResponse = "{""success"":false,""error_code"":""INVALID_ACTIVATION_CODE"",""message"":""no""}"

                Dim outcome As String = DriveReplace(provider, store, ManagerFor(rsa), fake,
                Sub(act As frmActivation)
                    act.TestEnterCredentials("WLP-TEST-0001", "ACT-WLP-0000000000000000")
                    act.TestActivateOnline()
                End Sub)

                Check(store.LoadText() = before,
                    "replace(B refused): NEVER-DESTROY -- the incumbent licence is byte-identical")
                Check(store.LoadActivationCode() = "ACT-WLP-1111111111111111",
                    "replace(B refused): the incumbent activation code survives")
                Check(fake.DeactivateCalls = 0,
                    "replace(B refused): the old licence is NOT released -- the machine keeps a working licence")
                ' When activation is refused, Licence Info may show nothing at all. The check
                ' therefore accepts an empty outcome as well as one that lacks the replacement
                ' wording.
                Check(outcome.Length = 0 OrElse Not outcome.Contains("now this computer's licence"),
                    "replace(B refused): no replacement is claimed")
            End Using
        Finally
            TryDelete(folder)
        End Try
    End Sub

    ''' <summary>
    ''' The server reports success, but the package it returns cannot be verified locally. This
    ''' is the case where the new activation has been taken on the server yet cannot be
    ''' installed.
    ''' </summary>
    Private Sub LocalVerifyFailureUnburnsTheNewActivation(provider As IDbProvider)
        If Not String.Equals(provider.ProviderName, "SQLite",
            StringComparison.OrdinalIgnoreCase) Then
            Return
        End If

        Dim folder As String = FreshFolder()
        Try
            Using rsa As New RSACryptoServiceProvider(2048)
            ' The second key signs the returned package while the manager trusts only the
            ' first. Both sign under TestKeyId, so key lookup succeeds and only the signature
            ' check fails.
            Using foreign As New RSACryptoServiceProvider(2048)
                Dim store As LicenseStore = Populated(folder)
                Dim before As String = store.LoadText()
                Dim fake As New FakeTransport()
                fake.ActivateResponse = (New JObject(
                    New JProperty("success", True),
                    New JProperty("licence_package", JObject.Parse(SignedPackage(foreign))))).ToString(Newtonsoft.Json.Formatting.None)
                fake.DeactivateResponse = "{""success"":true,""message"":""Activation released.""}"
                ' The failure is reported on the activation form, so the delegate copies
                ' act.TestMessage here. DriveReplace's return value, the Licence Info message,
                ' is discarded.
                Dim outcome As String = ""

                DriveReplace(provider, store, ManagerFor(rsa), fake,
                Sub(act As frmActivation)
                    act.TestEnterCredentials("WLP-TEST-0001", "ACT-WLP-8888888888888888")
                    act.TestActivateOnline()
                    outcome = act.TestMessage
                End Sub)

                Check(store.LoadText() = before,
                    "replace(local verify fails): the incumbent licence is untouched")
                ' The incumbent is untouched, yet exactly one release is sent. That single
                ' release is the hand-back of the just-taken new activation, not the release
                ' of the old licence.
                Check(fake.DeactivateCalls = 1,
                    "replace(local verify fails): the just-taken activation is handed back (unburn)")
                ' The new licence number is in the release body, which shows the unburn uses
                ' the credentials just entered. Those credentials never reached the store.
                Check(fake.LastDeactivateBody.Contains("WLP-TEST-0001"),
                    "replace(local verify fails): the unburn uses the NEW licence's credentials, not the old one's")
                ' Either wording satisfies the check. Both tell the operator the activation
                ' allowance was not consumed.
                Check(outcome.ToLowerInvariant().Contains("released again") _
                      OrElse outcome.ToLowerInvariant().Contains("no activation has been used up"),
                    "replace(local verify fails): the operator is told the activation was not wasted")
            End Using
            End Using
        Finally
            TryDelete(folder)
        End Try
    End Sub

    ''' <summary>
    ''' Activation succeeds and only the release of the old licence fails. This is the second
    ''' half of the new-first ordering.
    ''' </summary>
    Private Sub OldLicenceReleaseFailureIsReportedHonestly(provider As IDbProvider)
        If Not String.Equals(provider.ProviderName, "SQLite",
            StringComparison.OrdinalIgnoreCase) Then
            Return
        End If

        Dim folder As String = FreshFolder()
        Try
            Using rsa As New RSACryptoServiceProvider(2048)
                Dim store As LicenseStore = Populated(folder)
                Dim newPackage As String = SignedPackage(rsa)
                Dim fake As New FakeTransport()
                fake.ActivateResponse = (New JObject(
                    New JProperty("success", True),
                    New JProperty("licence_package", JObject.Parse(newPackage)))).ToString(Newtonsoft.Json.Formatting.None)
                ' FailDeactivateNetwork makes only the release request throw. The activation
                ' request is still answered from ActivateResponse, so the new licence lands.
                fake.FailDeactivateNetwork = True

                Dim outcome As String = DriveReplace(
                    provider, store, ManagerFor(rsa), fake,
                Sub(act As frmActivation)
                    act.TestEnterCredentials("WLP-TEST-0001", "ACT-WLP-7777777777777777")
                    act.TestActivateOnline()
                End Sub)

                ' The release failure does not roll back the installed new licence, so the
                ' machine keeps a working licence even though the old seat is still held on
                ' the server.
                Check(store.LoadText() = newPackage,
                    "replace(release fails): the NEW licence is still active -- the customer is not stranded")
                Check(outcome.ToLowerInvariant().Contains("was not released"),
                    "replace(release fails): it says plainly that the old licence was not released")
                ' The old number comes from the incumbent context. The message must carry it
                ' because, after the store was overwritten, that context is the only place it
                ' still appears.
                Check(outcome.Contains("WLP-UAT-0001"),
                    "replace(release fails): it names the old licence number to quote to support")
                Check(outcome.Contains(LicenseErrorMap.SupportEmail),
                    "replace(release fails): it routes to support rather than going silent")
            End Using
        Finally
            TryDelete(folder)
        End Try
    End Sub

    Private Sub ActivationNotFoundOnReleaseIsSuccessEquivalent(provider As IDbProvider)
        If Not String.Equals(provider.ProviderName, "SQLite",
            StringComparison.OrdinalIgnoreCase) Then
            Return
        End If

        Dim folder As String = FreshFolder()
        Try
            Using rsa As New RSACryptoServiceProvider(2048)
                Dim store As LicenseStore = Populated(folder)
                Dim newPackage As String = SignedPackage(rsa)
                Dim fake As New FakeTransport()
                fake.ActivateResponse = (New JObject(
                    New JProperty("success", True),
                    New JProperty("licence_package", JObject.Parse(newPackage)))).ToString(Newtonsoft.Json.Formatting.None)
                ' The release reply is a refusal whose error code marks the old activation as
                ' already gone. The flow must treat that as a release, not as a failure.
                fake.DeactivateResponse = "{""success"":false,""error_code"":""ACTIVATION_NOT_FOUND"",""message"":""none""}"

                Dim outcome As String = DriveReplace(
                    provider, store, ManagerFor(rsa), fake,
                Sub(act As frmActivation)
                    act.TestEnterCredentials("WLP-TEST-0001", "ACT-WLP-6666666666666666")
                    act.TestActivateOnline()
                End Sub)

                Check(store.LoadText() = newPackage,
                    "replace(ACTIVATION_NOT_FOUND): the new licence is active")
                ' The two checks pin both sides: the already-released wording is present, and
                ' the not-released alarm from the failure case is absent.
                Check(outcome.ToLowerInvariant().Contains("already been released"),
                    "replace(ACTIVATION_NOT_FOUND): treated as success-equivalent, with wording distinct from a normal release")
                Check(Not outcome.ToLowerInvariant().Contains("was not released"),
                    "replace(ACTIVATION_NOT_FOUND): it raises no alarm about a slot that is already free")
            End Using
        Finally
            TryDelete(folder)
        End Try
    End Sub

    ''' <summary>
    ''' Two states are built. A Populated store with the Specimen context is licensed. An empty
    ''' store in its own folder with a Nothing context is DEMO. Both must offer the apply
    ''' action.
    ''' </summary>
    Private Sub ApplyActionIsReachableInEveryState(provider As IDbProvider)
        Dim folder As String = FreshFolder()
        Try
            Dim store As LicenseStore = Populated(folder)

            ' Transport and manager are Nothing because only reachability and text are read.
            ' Nothing is applied, so nothing is dispatched.
            Using info As New frmLicenceInfo(Specimen(), provider, store, Nothing, Nothing, Nothing)
                Show(info)
                Check(info.TestCanApplyLicence,
                    "frmLicenceInfo(licensed, " & provider.ProviderName & "): the apply action is reachable")
            End Using

            ' The DEMO case gets its own folder inside a nested Try. Both folders are deleted
            ' even if the DEMO half throws.
            Dim bareFolder As String = FreshFolder()
            Try
                Dim bare As New LicenseStore(bareFolder)
                Using info As New frmLicenceInfo(Nothing, provider, bare, Nothing, Nothing, Nothing)
                    Show(info)
                    Check(info.TestCanApplyLicence,
                        "frmLicenceInfo(DEMO, " & provider.ProviderName & "): the apply action is reachable — the F-J gap")
                    ' The instruction must name the same control the check above found
                    ' reachable. "Apply new licence" is matched case-sensitively.
                    Check(info.TestMessage.Contains("Apply new licence"),
                        "frmLicenceInfo(DEMO): the instruction names the control beside it, not a route that does not exist")
                End Using
            Finally
                TryDelete(bareFolder)
            End Try
        Finally
            TryDelete(folder)
        End Try
    End Sub

    Private Sub ApplyInDemoOpensTheActivationFlow(provider As IDbProvider)
        Dim folder As String = FreshFolder()
        Try
            Dim store As New LicenseStore(folder)
            ' The flag is set only inside the callback and checked after TestApplyLicence
            ' returns. Checks placed in a callback that never ran would record nothing, so the
            ' flag proves the form really appeared.
            Dim opened As Boolean = False

            Using info As New frmLicenceInfo(Nothing, provider, store, Nothing, Nothing, Nothing)
                Show(info)
                info.TestInterceptModal(Function(candidate As Form) As DialogResult
                                            ' Demo reaches the SAME activation flow as
                                            ' Settings > Activate Licence. Nothing paid-only.
                                            Dim act As frmActivation = TryCast(candidate, frmActivation)
                                            Check(act IsNot Nothing,
                                                  "apply(DEMO, " & provider.ProviderName & "): opens the existing frmActivation flow, not a new surface")
                                            If act IsNot Nothing Then
                                                opened = True
                                                Show(act)
                                                ' Opened mid-session, so closing it means
                                                ' going back to the running demo.
                                                Check(act.TestDismissCaption = "Close",
                                                      "apply(DEMO): opened mid-session the dismiss button says Close, not Exit (it closes a dialog, not the app)")
                                                ' The credential fields start empty, and the
                                                ' activate action must be disabled from the first
                                                ' frame, before the operator types anything.
                                                Check(Not act.TestCanActivateOnline,
                                                      "apply(DEMO): the activate action starts disabled — empty credential fields dispatch nothing")
                                            End If
                                            ' Cancelling leaves the activation form without
                                            ' activating. The only state change the test could
                                            ' then see is a written licence, which the store
                                            ' check rules out.
                                            Return DialogResult.Cancel
                                        End Function)
                info.TestApplyLicence()

                Check(opened,
                    "apply(DEMO): the action actually opened its destination")
                ' A fresh LicenseStore on an empty folder reports no licence. The check proves
                ' that opening and cancelling the flow wrote none.
                Check(Not store.Exists(),
                    "apply(DEMO): merely opening the flow writes no licence")
            End Using
        Finally
            TryDelete(folder)
        End Try
    End Sub

    Private Sub ApplyWithALicenceHeldRefusesAndTouchesNothing(provider As IDbProvider)
        Dim folder As String = FreshFolder()
        Try
            Dim store As LicenseStore = Populated(folder)
            Dim before As String = store.LoadText()
            Dim fake As New FakeTransport()
            Dim raised As Boolean = False
            ' The networked rule matches the one used in LicenceInfoExposesTheAction: any
            ' provider other than SQLite, ignoring case.
            Dim networked As Boolean =
                Not String.Equals(provider.ProviderName, "SQLite", StringComparison.OrdinalIgnoreCase)

            Using info As New frmLicenceInfo(Specimen(), provider, store, fake, Nothing, Nothing)
                Show(info)
                info.TestInterceptModal(Function(candidate As Form) As DialogResult
                                            ' The callback answers Cancel to every form. If the
                                            ' confirmation is cancelled, any activation form
                                            ' shown afterwards would also fail this first check.
                                            ' The activation form may never appear over an
                                            ' incumbent in this test.
                                            Check(TypeOf candidate IsNot frmActivation,
                                                  "apply(licensed): the activation form is never the FIRST surface over an incumbent licence")
                                            Dim confirm As frmReplaceLicence = TryCast(candidate, frmReplaceLicence)
                                            Check(confirm IsNot Nothing,
                                                  "apply(licensed, " & provider.ProviderName & "): the replace dialog is shown first")
                                            If confirm IsNot Nothing Then
                                                raised = True
                                                Show(confirm)
                                                ' The dialog names the incumbent it
                                                ' will release, and tells the
                                                ' truth about what will happen.
                                                Check(confirm.TestMessage.Contains("WLP-UAT-0001"),
                                                      "apply(licensed): the dialog names the incumbent licence number")
                                                Check(confirm.TestMessage.Contains(LicenseErrorMap.SupportEmail),
                                                      "apply(licensed): the dialog says what to DO, not merely no")
                                                ' The continue control must exist exactly when the
                                                ' install is single-PC. On a networked install the
                                                ' refusal is the absence of the control, not a
                                                ' disabled one.
                                                Check(confirm.TestHasContinueButton = (Not networked),
                                                      "apply(licensed, " & provider.ProviderName & "): SQL Server refuses structurally (no continue control); SQLite offers one")
                                                ' The two branches check the messages that differ by
                                                ' install type. The networked refusal asks for both
                                                ' licence numbers; the single-PC confirmation
                                                ' explains the release and that data stays.
                                                If networked Then
                                                    Check(confirm.TestMessage.ToLowerInvariant().Contains("both licence"),
                                                          "apply(licensed, networked): the refusal asks for BOTH licence numbers")
                                                Else
                                                    Check(confirm.TestMessage.ToLowerInvariant().Contains("released"),
                                                          "apply(licensed, single-PC): the confirmation states that the old licence is released")
                                                    Check(confirm.TestMessage.ToLowerInvariant().Contains("data is not touched") _
                                                          OrElse confirm.TestMessage.ToLowerInvariant().Contains("data is not"),
                                                          "apply(licensed, single-PC): the confirmation says the data is untouched")
                                                End If
                                            End If
                                            ' Cancelling the confirmation is the operator
                                            ' declining. Everything after this asserts that the
                                            ' decline left both the server and the store alone.
                                            Return DialogResult.Cancel
                                        End Function)
                info.TestApplyLicence()

                Check(raised,
                    "apply(licensed): the action actually opened its destination")
            End Using

            ' Calls counts requests to both endpoints, so zero covers activation and release
            ' alike.
            Check(fake.Calls = 0,
                "apply(licensed): zero dispatch — nothing is asked of the server")
            ' All three parts must hold: the package still exists, the code still exists, and
            ' the text equals the snapshot taken before the form opened.
            Check(store.Exists() AndAlso store.HasActivationCode() AndAlso store.LoadText() = before,
                "apply(licensed): NEVER-DESTROY — the incumbent licence is byte-identical after the refusal")
        Finally
            TryDelete(folder)
        End Try
    End Sub

    Private Sub CredentialFieldsGateAndTrim()
        Dim folder As String = FreshFolder()
        Try
            Dim store As New LicenseStore(folder)
            Dim fake As New FakeTransport()
            ' The canned reply is a refusal with no package. This check only examines the
            ' request that was sent, and nothing can be stored afterwards.
            fake.Response = "{""success"":false,""error_code"":""LICENCE_NOT_FOUND"",""message"":""no""}"

            ' The manager has no verifier, which is enough here because the reply carries no
            ' package to verify.
            Using form As frmActivation = Activation(store, New LicenseManager(CType(Nothing, LicenseVerifier)),
                                                     fake)
                Show(form)

                ' Two empty fields: nothing may dispatch.
                Check(Not form.TestCanActivateOnline,
                    "activate: disabled on two empty fields")

                ' One empty is still nothing.
                form.TestEnterCredentials("WLP-0001", "   ")
                ' The code field holds only spaces. The guard trims before testing for empty,
                ' so this still counts as one empty field.
                Check(Not form.TestCanActivateOnline,
                    "activate: still disabled when the activation code is whitespace only")

                ' Both filled with whitespace: the guard reads through Trim.
                form.TestEnterCredentials("  WLP-0001  ", "  ACT-WLP-2222222222222222  ")
                ' Both values are padded with spaces on each side. Once trimmed both are
                ' non-empty, so the action must now be enabled.
                Check(form.TestCanActivateOnline,
                    "activate: enabled once both credentials are non-empty")

                ' LastBody holds the body of the most recent Post, which is this activate
                ' request. The checks after it match exact JSON fragments, so any leading or
                ' trailing space left in a value would break the match.
                form.TestActivateOnline()

                ' The wire carries the trimmed values.
                Check(fake.LastBody.Contains("""licence_number"":""WLP-0001"""),
                    "activate: the licence number is TRIMMED before dispatch (a pasted value carries whitespace)")
                Check(fake.LastBody.Contains("""activation_code"":""ACT-WLP-2222222222222222"""),
                    "activate: the activation code is TRIMMED before dispatch")
            End Using
        Finally
            TryDelete(folder)
        End Try
    End Sub

    ''' <summary>
    ''' The online happy path starts from an empty store and ends with both the package and the
    ''' code persisted. The stored package then re-initialises under a fresh manager, which is
    ''' what the next start does.
    ''' </summary>
    Private Sub DemoToPaidHappyPathOnline()
        Dim folder As String = FreshFolder()
        Try
            Using rsa As New RSACryptoServiceProvider(2048)
                Dim store As New LicenseStore(folder)

                ' Demo is a SESSION choice, not a stored state: a fresh
                ' store holds no licence.
                Check(Not store.Exists(),
                    "demo->paid(online): the demo store starts EMPTY — demo is a session choice, not a stored licence")

                Dim package As String = SignedPackage(rsa)
                Dim fake As New FakeTransport()
                ' Response is used instead of ActivateResponse. With ActivateResponse empty,
                ' FakeTransport serves Response to the activate request.
                fake.Response = (New JObject(
                    New JProperty("success", True),
                    New JProperty("licence_package", JObject.Parse(package)))).ToString(Newtonsoft.Json.Formatting.None)

                Using form As frmActivation = Activation(store, ManagerFor(rsa), fake)
                    Show(form)
                    form.TestEnterCredentials("WLP-TEST-0001", "ACT-WLP-3333333333333333")
                    form.TestActivateOnline()

                    ' ResultContext must carry the licence number from the verified payload,
                    ' WLP-TEST-0001. A context built only from the typed credentials would not
                    ' prove the package was verified.
                    Check(form.ResultContext IsNot Nothing AndAlso
                          form.ResultContext.LicenceNumber = "WLP-TEST-0001",
                          "demo->paid(online): the verified context comes back to the caller")
                    Check(form.DialogResult = DialogResult.OK,
                          "unlicensed->paid(online): OK is returned ONLY on a verified activation ([D-84]: there is no demo opt-out to confuse it with)")
                End Using

                ' The stored text must equal the signed package exactly. A modified copy would
                ' fail the signature check the next start performs.
                Check(store.Exists() AndAlso store.LoadText() = package,
                    "demo->paid(online): the signed package is persisted byte-for-byte")
                ' The activation code entered is stored beside the package. The deactivation
                ' checks show a missing code blocks any release.
                Check(store.LoadActivationCode() = "ACT-WLP-3333333333333333",
                    "demo->paid(online): the activation code is stored beside it — deactivation needs it later")

                ' And the persisted package re-initializes Ok, which is what
                ' the next start will do.
                Dim outcome As LicenseInitResult =
                    New LicenseManager(VerifierFor(rsa)).Initialize(
                        store.LoadText(), False, 1, DateTime.UtcNow, folder)
                ' A new LicenseManager with its own verifier initialises from the stored text.
                ' It takes the same arguments the Activation helper passes, with the stored
                ' package instead of an empty string.
                Check(outcome.IsOk,
                    "demo->paid(online): the stored package re-initializes Ok — the next start comes up LICENSED")
            End Using
        Finally
            TryDelete(folder)
        End Try
    End Sub

    Private Sub DemoToPaidHappyPathFileImport()
        Dim folder As String = FreshFolder()
        Try
            Using rsa As New RSACryptoServiceProvider(2048)
                Dim store As New LicenseStore(folder)
                Dim package As String = SignedPackage(rsa)
                Dim licenceFile As String = Path.Combine(folder, "customer.wlplic")
                ' File.WriteAllText with Encoding.UTF8 writes a byte-order mark before the
                ' JSON. The later check compares the stored text with the package string.
                File.WriteAllText(licenceFile, package, Encoding.UTF8)

                ' The transport is Nothing because a file import is checked without any
                ' network request.
                Using form As frmActivation = Activation(store, ManagerFor(rsa), Nothing)
                    Show(form)
                    form.TestImportFile(licenceFile)

                    Check(form.ResultContext IsNot Nothing,
                          "demo->paid(file): an imported .wlplic verifies and is accepted")
                End Using

                Check(store.Exists() AndAlso store.LoadText() = package,
                    "demo->paid(file): the imported package is persisted byte-for-byte")
            End Using
        Finally
            TryDelete(folder)
        End Try
    End Sub

    ''' <summary>
    ''' One trusted key serves every case. Each case runs through DemoFailure with its own
    ''' folder, store and transport, so one case's leftovers cannot affect the next.
    ''' </summary>
    Private Sub EveryFailureClassLeavesTheStoreAsItWas()
        Using rsa As New RSACryptoServiceProvider(2048)
            ' A corrupt file.
            DemoFailure("a corrupt file", Sub(act As frmActivation, folder As String)
                                              ' The file exists but holds plain text, so the
                                              ' failure is one of parsing, not of reading.
                                              Dim licenceFile As String = Path.Combine(folder, "not-a-licence.wlplic")
                                              File.WriteAllText(licenceFile, "this is not JSON")
                                              act.TestImportFile(licenceFile)
                                          End Sub, rsa)

            ' A file that cannot be read at all.
            DemoFailure("an unreadable file", Sub(act As frmActivation, folder As String)
                                                  ' The path is never created, so the import fails at
                                                  ' reading the file itself.
                                                  act.TestImportFile(Path.Combine(folder, "missing.wlplic"))
                                              End Sub, rsa)

            ' A package signed by a key the app does not hold.
            Using foreign As New RSACryptoServiceProvider(2048)
                ' The rogue package is signed by a key the manager does not trust but names
                ' TestKeyId. It fails only at the signature check.
                Dim rogue As String = SignedPackage(foreign)
                DemoFailure("a package signed by an unknown key", Sub(act As frmActivation, folder As String)
                                                                      Dim licenceFile As String =
                                                                          Path.Combine(folder, "foreign.wlplic")
                                                                      File.WriteAllText(licenceFile, rogue, Encoding.UTF8)
                                                                      act.TestImportFile(licenceFile)
                                                                  End Sub, rsa)
            End Using

            ' A server refusal.
            DemoFailure("a server refusal", Sub(act As frmActivation, folder As String)
                                                ' The refusal reply is passed positionally as
                                                ' DemoFailure's response argument and reaches the
                                                ' activate request through Response.
                                                act.TestEnterCredentials("WLP-TEST-0001", "ACT-WLP-4444444444444444")
                                                act.TestActivateOnline()
                                            End Sub, rsa,
                        "{""success"":false,""error_code"":""INVALID_ACTIVATION_CODE"",""message"":""no""}")

            ' An offline machine.
            DemoFailure("an offline machine", Sub(act As frmActivation, folder As String)
                                                  ' failNetwork makes FakeTransport throw on the
                                                  ' activate request. No reply text is needed, so
                                                  ' response stays at its empty default.
                                                  act.TestEnterCredentials("WLP-TEST-0001", "ACT-WLP-5555555555555555")
                                                  act.TestActivateOnline()
                                              End Sub, rsa, failNetwork:=True)

            ' A 200 success that carries no package.
            DemoFailure("a success with no licence package", Sub(act As frmActivation, folder As String)
                                                                 ' The reply says success but carries no
                                                                 ' licence_package. A success flag alone must never
                                                                 ' count as an activation.
                                                                 act.TestEnterCredentials("WLP-TEST-0001",
                                                                         "ACT-WLP-6666666666666666")
                                                                 act.TestActivateOnline()
                                                             End Sub, rsa, "{""success"":true}")
        End Using
    End Sub

    ''' <summary>
    ''' Each failure case gets an empty store, and afterwards four things must hold. No package
    ''' and no code were written, the form returned no context and no OK, and a non-empty
    ''' message was shown.
    ''' </summary>
    Private Sub DemoFailure(label As String, drive As Action(Of frmActivation, String),
                            rsa As RSACryptoServiceProvider, Optional response As String = "",
                            Optional failNetwork As Boolean = False)
        Dim folder As String = FreshFolder()
        Try
            Dim store As New LicenseStore(folder)
            Dim fake As New FakeTransport()
            ' Only the activate endpoint matters in these cases. With ActivateResponse empty,
            ' this Response is what any activation request gets back.
            fake.Response = response
            fake.FailNetwork = failNetwork

            Using form As frmActivation = Activation(store, ManagerFor(rsa), fake)
                Show(form)
                drive(form, folder)

                Check(Not store.Exists(),
                    "never-destroy(" & label & "): no licence was written — the demo store is still empty")
                Check(Not store.HasActivationCode(),
                    "never-destroy(" & label & "): no activation code was written either")
                ' A failure must leave the form without a result and without OK. A caller that
                ' reads either then stays in the unlicensed session.
                Check(form.ResultContext Is Nothing AndAlso form.DialogResult <> DialogResult.OK,
                    "never-destroy(" & label &
                    "): the screen stays open on the failure; the session stays demo")
                ' Trim keeps a whitespace-only message from counting as telling the operator
                ' anything.
                Check(form.TestMessage.Trim().Length > 0,
                    "never-destroy(" & label & "): the operator is told what happened, in copyable text")
            End Using
        Finally
            TryDelete(folder)
        End Try
    End Sub

    ''' <summary>
    ''' The licence arrives mid-session through Licence Info in DEMO mode, by importing a signed
    ''' file. The screen must name the licence, defer the effect to the next start, and withdraw
    ''' the apply action.
    ''' </summary>
    Private Sub AppliedLicenceTakesEffectAtNextStart(provider As IDbProvider)
        Dim folder As String = FreshFolder()
        Try
            Using rsa As New RSACryptoServiceProvider(2048)
                Dim store As New LicenseStore(folder)
                Dim package As String = SignedPackage(rsa)
                Dim licenceFile As String = Path.Combine(folder, "bought.wlplic")
                File.WriteAllText(licenceFile, package, Encoding.UTF8)

                Using info As New frmLicenceInfo(Nothing, provider, store, Nothing, Nothing,
                                                 ManagerFor(rsa))
                    Show(info)
                    info.TestInterceptModal(Function(candidate As Form) As DialogResult
                                                ' CType, not TryCast, so any other form reaching the
                                                ' callback throws an InvalidCastException. The test
                                                ' then fails loudly instead of carrying on with a
                                                ' Nothing form.
                                                Dim act As frmActivation = CType(candidate, frmActivation)
                                                Show(act)
                                                act.TestImportFile(licenceFile)
                                                ' The import's own DialogResult goes back to Licence
                                                ' Info, which decides from it whether to report the
                                                ' applied licence.
                                                Return act.DialogResult
                                            End Function)
                    info.TestApplyLicence()

                    Check(store.Exists(),
                          "demo->paid(through Licence Info): the licence is persisted")
                    Check(info.TestMessage.Contains("WLP-TEST-0001"),
                          "demo->paid(through Licence Info): the screen confirms WHICH licence was applied")
                    Check(info.TestMessage.ToLowerInvariant().Contains("reopen"),
                          "demo->paid(through Licence Info): it says the change takes effect at next start — no false live unlock")
                    ' In ApplyActionIsReachableInEveryState a licensed screen offers the
                    ' action. This screen opened in DEMO and gained a licence during the
                    ' session, and must not offer apply a second time.
                    Check(Not info.TestCanApplyLicence,
                          "demo->paid(through Licence Info): the apply action is spent once a licence is held")
                End Using
            End Using
        Finally
            TryDelete(folder)
        End Try
    End Sub

    ''' <summary>
    ''' The release reply says no activation exists on the server. The local cleanup must still
    ''' run so the machine does not keep a licence the server no longer counts, and clock.hwm
    ''' must still survive.
    ''' </summary>
    Private Sub ActivationNotFoundIsSuccessEquivalent()
        Dim folder As String = FreshFolder()
        Try
            Dim store As LicenseStore = Populated(folder)
            Dim clockFile As String = Path.Combine(folder, "clock.hwm")
            ' The byte content is arbitrary. The checks look only at whether clock.hwm still
            ' exists after the cleanup.
            File.WriteAllBytes(clockFile, New Byte() {7, 7})

            Dim fake As New FakeTransport()
            fake.Response = "{""success"":false,""error_code"":""ACTIVATION_NOT_FOUND""," &
                            """message"":""no activation""}"

            ' ConfirmSinglePc mode is the one with a Deactivate action; the networked refusal
            ' is a separate mode. The licensed Specimen context supplies the licence being
            ' released.
            Using form As New frmDeactivateLicence(Specimen(), store,
                    frmDeactivateLicence.DeactivationMode.ConfirmSinglePc, fake)
                Show(form)
                form.TestDeactivate()

                Check(form.Deactivated,
                    "deactivate(ACTIVATION_NOT_FOUND): treated as success-equivalent")
                Check(Not store.Exists() AndAlso Not store.HasActivationCode(),
                    "deactivate(ACTIVATION_NOT_FOUND): the local cleanup RAN -- the machine is not left wedged")
                Check(File.Exists(clockFile),
                    "deactivate(ACTIVATION_NOT_FOUND): clock.hwm still survives the cleanup")
                Check(form.TestMessage.ToLowerInvariant().Contains("already been released"),
                    "deactivate(ACTIVATION_NOT_FOUND): the message is DISTINCT from a normal release")
                ' The phrase is matched case-sensitively. The not-found outcome must not reuse
                ' the sentence that claims this release freed the slot.
                Check(Not form.TestMessage.Contains("The slot is now free"),
                    "deactivate(ACTIVATION_NOT_FOUND): it does not claim to have freed the slot itself")
            End Using
        Finally
            TryDelete(folder)
        End Try
    End Sub

    ''' <summary>
    ''' Each status gets its own folder, store and transport, and cleanup runs in a Finally
    ''' inside the loop. The second iteration therefore starts from a freshly Populated store.
    ''' </summary>
    Private Sub DeactivateSendsProvenanceAndIgnoresLicenceStatus()
        ' A later status change (here SUSPENDED or EXPIRED) must not lock
        ' the owner out of releasing their own seat. The deactivation
        ' reason is neutral provenance, not a licence-status claim.
        For Each status As String In New String() {"SUSPENDED", "EXPIRED"}
            Dim folder As String = FreshFolder()
            Try
                Dim store As LicenseStore = Populated(folder)
                Dim context As LicenseContext = Specimen()
                ' Specimen returns a new instance on each call, so changing Status here
                ' affects only this iteration's context and not other checks.
                context.Status = status

                Dim fake As New FakeTransport()
                fake.Response = "{""success"":true,""message"":""Activation released.""}"

                Using form As New frmDeactivateLicence(context, store,
                    frmDeactivateLicence.DeactivationMode.ConfirmSinglePc, fake)
                    Show(form)

                    Check(form.TestCanDeactivate,
                        "deactivate(" & status & "): the action is offered on a lapsed licence (no client-side status gate)")

                    form.TestDeactivate()

                    Check(form.Deactivated AndAlso Not store.Exists(),
                        "deactivate(" & status & "): the release succeeds and the store is cleared")
                    ' The body must contain this exact reason fragment. A different reason,
                    ' such as one that names the licence status, fails the match.
                    Check(fake.LastBody.Contains("""reason"":""Deactivated in-app by user."""),
                        "deactivate(" & status & "): the in-app provenance reason is sent to the server")
                End Using
            Finally
                TryDelete(folder)
            End Try
        Next
    End Sub

    Private Sub SuccessClearsStoreAndKeepsClockGuard()
        Dim folder As String = FreshFolder()
        Try
            Dim store As LicenseStore = Populated(folder)
            ' An existing clock.hwm must survive: deactivate/reactivate is
            ' legitimate, so it cannot be allowed to double as a
            ' rollback-the-clock-and-deactivate dodge.
            Dim clockFile As String = Path.Combine(folder, "clock.hwm")
            File.WriteAllBytes(clockFile, New Byte() {9, 9, 9})

            Dim fake As New FakeTransport()
            ' The minimal success reply has no message. The form's wording must come from the
            ' form itself, not from text the server echoes.
            fake.Response = "{""success"":true}"

            Using form As New frmDeactivateLicence(Specimen(), store,
                    frmDeactivateLicence.DeactivationMode.ConfirmSinglePc, fake)
                Show(form)
                Check(form.TestCanDeactivate,
                    "deactivate(success): the operator can reach the Deactivate button")

                form.TestDeactivate()

                ' Exactly one request shows the form neither skipped the server nor retried
                ' after success.
                Check(fake.Calls = 1,
                    "deactivate(success): exactly one request was dispatched to the server")
                Check(form.Deactivated,
                    "deactivate(success): the form reports the licence released")
                Check(Not store.Exists(),
                    "deactivate(success): the licence package is gone from the store")
                Check(Not store.HasActivationCode(),
                    "deactivate(success): the activation code is gone from the store")
                ' The package and the code are removed, but clock.hwm in the same folder must
                ' not be. Deleting the whole folder would fail this check.
                Check(File.Exists(clockFile),
                    "deactivate(success): clock.hwm SURVIVES -- deactivate/reactivate is not a clock-rollback dodge")
                ' The text is lower-cased before matching, so only the words matter, not their
                ' capitalisation.
                Check(form.TestMessage.ToLowerInvariant().Contains("close and reopen"),
                    "deactivate(success): the operator is told the change takes effect on restart (the activation flow's inverse)")
            End Using
        Finally
            TryDelete(folder)
        End Try
    End Sub

    Private Sub ServerRefusalLeavesStoreIntact()
        Dim folder As String = FreshFolder()
        Try
            Dim store As LicenseStore = Populated(folder)
            Dim fake As New FakeTransport()
            ' The refusal has an error code and no message. The form must still produce its
            ' own plain not-released wording.
            fake.Response = "{""success"":false,""error_code"":""LICENCE_REVOKED""}"

            Using form As New frmDeactivateLicence(Specimen(), store,
                    frmDeactivateLicence.DeactivationMode.ConfirmSinglePc, fake)
                Show(form)
                form.TestDeactivate()

                Check(fake.Calls = 1, "deactivate(refused): the request was dispatched")
                Check(Not form.Deactivated,
                    "deactivate(refused): the form does NOT report a release")
                Check(store.Exists(),
                    "deactivate(refused): the licence package is STILL in the store")
                Check(store.HasActivationCode(),
                    "deactivate(refused): the activation code is STILL in the store")
                ' "NOT released" is matched case-sensitively, so the emphasis in capitals is
                ' part of what is checked.
                Check(form.TestMessage.Contains("NOT released"),
                    "deactivate(refused): the operator is told plainly it was not released")
                ' After the refusal the action must be enabled again, so a retry needs no
                ' reopen.
                Check(form.TestCanDeactivate,
                    "deactivate(refused): the button is re-enabled so a retry is possible")
            End Using
        Finally
            TryDelete(folder)
        End Try
    End Sub

    Private Sub OfflineLeavesStoreIntact()
        Dim folder As String = FreshFolder()
        Try
            Dim store As LicenseStore = Populated(folder)
            Dim fake As New FakeTransport()
            ' FailNetwork makes every request throw, the deactivate endpoint included, as when
            ' no connection exists.
            fake.FailNetwork = True

            Using form As New frmDeactivateLicence(Specimen(), store,
                    frmDeactivateLicence.DeactivationMode.ConfirmSinglePc, fake)
                Show(form)
                form.TestDeactivate()

                Check(Not form.Deactivated,
                    "deactivate(offline): the form does NOT report a release")
                Check(store.Exists() AndAlso store.HasActivationCode(),
                    "deactivate(offline): the store is INTACT -- never licence-less with the slot still burned")
                ' The thrown exception's text must not reach the screen in its place. The
                ' wording must speak of the internet connection instead.
                Check(form.TestMessage.ToLowerInvariant().Contains("internet connection"),
                    "deactivate(offline): the message names the internet connection, not a raw exception")
                ' The offline message must contain the map's SERVER_ERROR text, so a network
                ' failure is shown through the same map as server errors.
                Check(form.TestMessage.Contains(LicenseErrorMap.Message("SERVER_ERROR")),
                    "deactivate(offline): the friendly frozen-map SERVER_ERROR message is what the operator reads")
            End Using
        Finally
            TryDelete(folder)
        End Try
    End Sub

    Private Sub MissingActivationCodeDoesNotDispatch()
        Dim folder As String = FreshFolder()
        Try
            Dim store As New LicenseStore(folder)
            ' A package is saved but SaveActivationCode is never called. The store holds a
            ' licence without the code that a release request needs.
            store.SaveText("{""header"":{}}")
            ' No activation code was stored -- for example an install
            ' activated before this feature shipped, or a torn write.

            Dim fake As New FakeTransport()

            Using form As New frmDeactivateLicence(Specimen(), store,
                    frmDeactivateLicence.DeactivationMode.ConfirmSinglePc, fake)
                Show(form)
                form.TestDeactivate()

                ' Zero calls proves the form refused before building a request, not after the
                ' server answered.
                Check(fake.Calls = 0,
                    "deactivate(no code): nothing is dispatched without the second factor")
                Check(store.Exists(),
                    "deactivate(no code): the licence package is untouched")
                Check(form.TestMessage.Contains(LicenseErrorMap.SupportEmail),
                    "deactivate(no code): the operator is pointed at support, not left with a dead end")
            End Using
        Finally
            TryDelete(folder)
        End Try
    End Sub

    ''' <summary>
    ''' RefuseNetworked is passed explicitly, so this check runs the same on every provider. The
    ''' provider-based classification is checked separately on Licence Info.
    ''' </summary>
    Private Sub NetworkedInstallRefusesWithoutDispatch(provider As IDbProvider)
        Dim folder As String = FreshFolder()
        Try
            Dim store As LicenseStore = Populated(folder)
            Dim fake As New FakeTransport()

            Using form As New frmDeactivateLicence(Specimen(), store,
                    frmDeactivateLicence.DeactivationMode.RefuseNetworked, fake)
                Show(form)

                ' The refusal is STRUCTURAL: the form carries no Deactivate
                ' control at all, so a click cannot occur even by accident.
                Check(Not form.TestHasDeactivateButton,
                    "deactivate(networked): there is NO Deactivate control at all -- the refusal is structural, not a disabled button")
                Check(fake.Calls = 0,
                    "deactivate(networked): zero dispatch")
                ' The form keeps its own dispatch counter. Both it and the transport's counter
                ' must be zero.
                Check(form.DispatchCount = 0,
                    "deactivate(networked): the form itself records zero dispatches")
                Check(store.Exists() AndAlso store.HasActivationCode(),
                    "deactivate(networked): the store is untouched")
                Check(form.TestMessage.Contains(LicenseErrorMap.SupportEmail),
                    "deactivate(networked): the refusal says what to DO (contact support), not merely no")
                Check(form.TestMessage.ToLowerInvariant().Contains("every workstation"),
                    "deactivate(networked): the refusal explains WHY -- a shared licence would unlicense the whole workshop")
            End Using
        Finally
            TryDelete(folder)
        End Try
    End Sub

    ''' <summary>
    ''' Both screens share one Populated store and differ only in context. The DEMO result shows
    ''' that the context, not the store contents, decides whether deactivation is offered.
    ''' </summary>
    Private Sub LicenceInfoExposesTheAction(provider As IDbProvider)
        Dim folder As String = FreshFolder()
        Try
            Dim store As LicenseStore = Populated(folder)

            Using info As New frmLicenceInfo(Specimen(), provider, store, Nothing, Nothing, Nothing)
                Show(info)
                Check(info.TestCanDeactivate,
                    "frmLicenceInfo: a licensed install offers a reachable deactivation action")
                Dim networked As Boolean =
                    Not String.Equals(provider.ProviderName, "SQLite", StringComparison.OrdinalIgnoreCase)
                ' The expected flag is worked out the same way as the form's: provider name
                ' not equal to "SQLite", ignoring case. The message records both values for
                ' the run.
                Check(info.TestIsNetworkedInstall = networked,
                    "frmLicenceInfo: the install is classified from the provider (" &
                    provider.ProviderName & " -> networked=" & CStr(networked) & ")")
            End Using

            Using info As New frmLicenceInfo(Nothing, provider, store, Nothing, Nothing, Nothing)
                Show(info)
                Check(Not info.TestCanDeactivate,
                    "frmLicenceInfo: DEMO mode offers no deactivation action (there is no licence to release)")
            End Using
        Finally
            TryDelete(folder)
        End Try
    End Sub

    '
    ' Helpers.
    '

    Private Shared Sub Show(f As Form)
        ' Opacity 0 keeps the form off screen while it is still really shown, so its Load and
        ' Shown handling runs as it would for a user.
        f.Opacity = 0
        f.Show()
        ' Pumping the message queue lets work that was queued by showing the form run before
        ' the caller's checks read its state.
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Each call returns a new licensed context for incumbent WLP-UAT-0001. Callers may mutate
    ''' it, and the replace checks look for this number in release bodies and messages.
    ''' </summary>
    Private Shared Function Specimen() As LicenseContext
        Return New LicenseContext() With {
            .LicenceNumber = "WLP-UAT-0001",
            .EditionCode = "PROFESSIONAL",
            .LicenceType = "PERPETUAL",
            .Status = "Active"
        }
    End Function

    Private Shared Function Populated(folder As String) As LicenseStore
        Dim store As New LicenseStore(folder)
        ' The package is a bare header with a product code and no payload or signature. It
        ' serves where only its presence and exact text are checked.
        store.SaveText("{""header"":{""product_code"":""WORKSHOPLEDGER_PRO""}}")
        ' The incumbent's code ACT-WLP-1111111111111111 is what
        ' ReplaceFailureLeavesTheIncumbentIntact expects to survive a declined replace.
        store.SaveActivationCode("ACT-WLP-1111111111111111")
        Return store
    End Function

    ''' <summary>
    ''' Create the real activation form in ApplyInApp mode, from the
    ''' unlicensed initialization result of an empty package.
    ''' </summary>
    Private Shared Function Activation(store As LicenseStore, manager As LicenseManager,
                                       transport As ILicenseTransport) As frmActivation
        ' Initialising from an empty package yields the unlicensed result the form is opened
        ' with. The store's own folder is passed, so every file the manager and form touch
        ' stays inside the test's temporary folder.
        Dim demoResult As LicenseInitResult = manager.Initialize("", False, 1, DateTime.UtcNow, store.LicenceFolder)
        ' The form receives the same store, manager and folder as the initialise call. What it
        ' writes lands in the store the checks then inspect.
        Return New frmActivation(demoResult, store, manager, False, 1,
                                 store.LicenceFolder, Nothing, frmActivation.EntryMode.ApplyInApp, transport)
    End Function

    Private Shared Function VerifierFor(rsa As RSACryptoServiceProvider) As LicenseVerifier
        ' False exports only the public half. The verifier can check signatures but holds
        ' nothing that could sign.
        Dim publicKeyXml As String = rsa.ToXmlString(False)
        Return New LicenseVerifier(Function(keyId As String) As String
                                       ' Any key id other than TestKeyId gets Nothing. A
                                       ' package that names an unknown key therefore finds no
                                       ' key to verify with.
                                       If Not String.Equals(keyId, TestKeyId, StringComparison.Ordinal) Then
                                           Return Nothing
                                       End If

                                       Return publicKeyXml
                                   End Function, CType(Nothing, LicenseProductProfile))
    End Function

    ''' <summary>
    ''' Each call makes a new manager whose only trusted key is this RSA instance's public key.
    ''' </summary>
    Private Shared Function ManagerFor(rsa As RSACryptoServiceProvider) As LicenseManager
        Return New LicenseManager(VerifierFor(rsa))
    End Function

    ''' <summary>
    ''' Build a canonically-signed package in the exact shape the activation
    ''' endpoint returns.
    ''' </summary>
    Private Shared Function SignedPackage(rsa As RSACryptoServiceProvider) As String
        ' The payload describes licence WLP-TEST-0001, which the tests type as credentials and
        ' look for in ResultContext and messages.
        Dim payload As New JObject()
        payload("product") = New JObject(
            New JProperty("product_code", "WORKSHOPLEDGER_PRO"),
            New JProperty("major_version", 1))
        payload("licence") = New JObject(
            New JProperty("licence_number", "WLP-TEST-0001"),
            New JProperty("licence_type", "PERPETUAL"),
            New JProperty("status", "ACTIVE"),
            New JProperty("expires_at", ""),
            New JProperty("major_version_entitlement", 1))
        payload("edition") = New JObject(New JProperty("edition_code", "PROFESSIONAL"))
        payload("features") = New JArray("EXPENSES_TRACKING", "REPORTS_FINANCIAL")
        payload("limits") = New JObject(New JProperty("max_named_users", 5))
        payload("deployment") = New JObject(
            New JProperty("allow_sqlite", True),
            New JProperty("allow_sqlserver", True),
            New JProperty("allow_lan_mode", True))

        ' The compact JSON string is turned into bytes once, and the hash, signature and
        ' encoded payload are all made from those same bytes. Properties serialise in the
        ' order they were added, so a change to the payload cannot make the three disagree.
        Dim canonicalJson As String = payload.ToString(Newtonsoft.Json.Formatting.None)
        Dim payloadBytes As Byte() = Encoding.UTF8.GetBytes(canonicalJson)
        ' BitConverter gives upper-case hex pairs joined by hyphens. Removing the hyphens and
        ' lower-casing produces plain lower-case hex, so bytes AB and 0C become "AB-0C" and
        ' then "ab0c".
        Dim payloadSha As String = BitConverter.ToString(SHA256.Create().ComputeHash(payloadBytes)) _
            .Replace("-", "").ToLowerInvariant()
        ' The signature is an RSA signature over the raw payload bytes with SHA-256, not over
        ' the encoded payload text. The verifier must therefore decode before checking.
        Dim signatureB64 As String = Convert.ToBase64String(rsa.SignData(payloadBytes, "SHA256"))

        Dim header As New JObject()
        header("product_code") = "WORKSHOPLEDGER_PRO"
        header("signing_algorithm") = "RSA-SHA256"
        header("payload_encoding") = "base64url-utf8-json"
        ' TestKeyId is the only id VerifierFor resolves. Signing with another RSA instance
        ' under this same id is how the tests produce a package that finds a key yet fails
        ' verification.
        header("key_id") = TestKeyId

        Dim envelope As New JObject()
        envelope("header") = header
        ' The envelope carries the payload encoded, alongside the hex hash and the Base64
        ' signature of its bytes.
        envelope("payload_b64") = Base64Url.Encode(payloadBytes)
        envelope("payload_sha256") = payloadSha
        Dim signature As New JObject()
        signature("value") = signatureB64
        envelope("signature") = signature

        ' The envelope is serialised compactly, and this exact string is what the
        ' byte-for-byte store checks compare against.
        Return envelope.ToString(Newtonsoft.Json.Formatting.None)
    End Function

    Private Shared Function FreshFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(),
                                            "WLPUiLic_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' Errors during deletion are swallowed. A file still held open cannot turn cleanup into a
    ''' failure that hides the checks' own results.
    ''' </summary>
    Private Shared Sub TryDelete(folder As String)
        Try
            If Directory.Exists(folder) Then
                Directory.Delete(folder, True)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' A transport that records what it was asked and answers with canned
    ''' content -- no network, fully deterministic.
    ''' </summary>
    Private NotInheritable Class FakeTransport : Implements ILicenseTransport

        ''' <summary>
        ''' Response is the answer for any endpoint without its own reply. Calls and LastBody
        ''' cover every request, whichever endpoint it went to.
        ''' </summary>
        Public Response As String = ""
        Public FailNetwork As Boolean = False
        Public Calls As Integer = 0
        Public LastBody As String = ""

        ' Per-endpoint answers for flows that send a sequence of requests
        ' (the replace flow's activate-then-release). An empty value falls
        ' back to Response, so single-endpoint tests are unaffected.
        Public ActivateResponse As String = ""
        ''' <summary>
        ''' An empty DeactivateResponse falls back to Response. An empty ActivateResponse does
        ''' the same for activation.
        ''' </summary>
        Public DeactivateResponse As String = ""
        Public FailDeactivateNetwork As Boolean = False
        Public ActivateCalls As Integer = 0
        Public DeactivateCalls As Integer = 0
        Public LastDeactivateBody As String = ""

        ''' <summary>
        ''' A request is routed by URL. A URL containing "deactivate" in any case is a release,
        ''' and everything else, a Nothing URL included, counts as an activation. In the replace
        ''' flow one activate then one release leaves Calls at 2, each per-endpoint counter at
        ''' 1, and LastBody holding the release body.
        ''' </summary>
        Public Function Post(url As String, jsonBody As String) As String _
                Implements ILicenseTransport.Post
            ' Counters and bodies are recorded before any failure is thrown, so a request that
            ' fails on the network still counts as dispatched.
            Calls += 1
            LastBody = jsonBody

            If url IsNot Nothing AndAlso
               url.IndexOf("deactivate", StringComparison.OrdinalIgnoreCase) >= 0 Then
                DeactivateCalls += 1
                LastDeactivateBody = jsonBody
                ' FailNetwork breaks both endpoints, and FailDeactivateNetwork breaks only the
                ' release. Setting just the latter lets activation succeed while the release
                ' fails.
                If FailNetwork OrElse FailDeactivateNetwork Then
                    Throw New Exception("The remote name could not be resolved")
                End If
                Return If(DeactivateResponse.Length > 0, DeactivateResponse, Response)
            End If

            ActivateCalls += 1
            ' Only FailNetwork affects activation, so FailDeactivateNetwork never stops the
            ' new licence from arriving.
            If FailNetwork Then
                Throw New Exception("The remote name could not be resolved")
            End If
            Return If(ActivateResponse.Length > 0, ActivateResponse, Response)
        End Function

    End Class

End Class
