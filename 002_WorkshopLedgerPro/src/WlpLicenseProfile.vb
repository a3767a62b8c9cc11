' WorkshopLedger Pro's licensing identity, published to the shared
' Syrara.Licensing profile.
Public Module WlpLicenseProfile

    ''' <summary>
    ''' Publish the WorkshopLedger Pro identity to <see cref="Syrara.Licensing.LicenseProductProfile.Current"/>.
    ''' </summary>
    Public Sub Install()
        ' The licence server's address is a setting, read once here from the WLP_LICENCE_API_URL
        ' environment variable; no address is built in. Unset or blank leaves ApiBaseUrl empty,
        ' and online activation, deactivation and the heartbeat then fail as a server error that
        ' the clients report, without a crash. A trailing "/" is dropped, because the clients
        ' append "/activate.php" and the like.
        Dim apiBaseUrl As String = If(Environment.GetEnvironmentVariable("WLP_LICENCE_API_URL"), "").Trim().TrimEnd("/"c)
        Dim supportEmail As String = "support@workshopledger.example"

        ' Replaces any profile already in Current. TrustedKeys is left empty: the product's signing
        ' public key is not part of this code, so the verifier finds no key for any package and
        ' refuses it with its own message (SIGNING_KEY_NOT_FOUND). The fingerprint salt and the
        ' clock-guard entropy are literals, so editing them changes every machine fingerprint and
        ' makes an existing clock mark unreadable.
        Syrara.Licensing.LicenseProductProfile.Current = New Syrara.Licensing.LicenseProductProfile With {
            .ProductCode = "WORKSHOPLEDGER_PRO",
            .ProductDisplayName = "WorkshopLedger Pro",
            .ApiBaseUrl = apiBaseUrl,
            .StoreFolderName = "WorkshopLedgerPro",
            .FingerprintSalt = "WorkshopLedgerPro.Fingerprint.v1",
            .ClockGuardEntropy = "WorkshopLedgerPro.ClockGuard.v1",
            .UserAgent = "WorkshopLedgerPro/" & Startup.AppMajorVersion.ToString(),
            .SupportEmail = supportEmail,
            .NoLicenceText = "No licence has been activated on this computer yet. Enter your licence number " &
                             "and activation code to activate online, or import the .wlplic licence file you " &
                             "were sent. To evaluate WorkshopLedger Pro, ask " & supportEmail & " for a demo licence.",
            .TrustedKeys = New Dictionary(Of String, String)(StringComparer.Ordinal)
        }
    End Sub
End Module
