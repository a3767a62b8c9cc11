Imports Syrara.DataProtection

''' <summary>
''' Owner-4 findings #9 + #15 burned-in proofs. Finding #9 -- the new-install
''' wizard provisions the workshop profile's VAT toggle (off + zeroed) and
''' reads + writes the receipt-paper-width config axis (AppConfig.ReceiptWidthMm).
''' Finding #15 -- the wizard generates a Recovery Key, offers it as a
''' print-ready one-pager PDF before that hard "stored it" confirmation, and
''' hard-blocks Finish until the Owner confirms; the Settings print/save
''' affordance writes the same one-pager for a later install.
''' </summary>
Public NotInheritable Class WorkflowUiTest_Wizard
    Inherits TestSuiteBase

    Public Overrides ReadOnly Property Name As String
        Get
            Return "WorkflowUiWizard"
        End Get
    End Property

    ''' <summary>
    ''' Two separate wizard instances are used, one for VAT and receipt width and one for the
    ''' Recovery Key, so no step state carries over between the groups. No migration runner is
    ''' called in this suite.
    ''' </summary>
    Protected Overrides Sub RunChecks(provider As IDbProvider)
        ' The wizard form itself touches no DB at construction (IDbProvider +
        ' AppConfig off its fields); the suite runs post-migration, so the
        ' workshop_profile singleton the save path writes is in place.

        '  #9 ─ VAT toggle + receipt-paper-width provision
        Dim wiz As New frmSetupWizard(New AppConfig())
        Try
            ' The rate arrives as text, so "7.5" must parse into the decimal 7.5 on the
            ' composed profile.
            wiz.TestSetVat(True, "7.5")
            Dim profile = wiz.TestComposeProfile()
            Check(profile.VatEnabled, "WIZ-001: ticking VAT enables it on the provisioned workshop profile")
            Check(profile.VatRate = 7.5D, "WIZ-001: the entered VAT rate flows into the profile")

            wiz.TestSetReceiptWidth(58)
            Dim cfg As New AppConfig()
            ' A fresh AppConfig receives the values, so anything found on it came from the
            ' wizard.
            wiz.TestApplyConfig(cfg)
            Check(cfg.ReceiptWidthMm = 58, "WIZ-001: the chosen receipt width is written to config")
            ' VAT is still ticked here from the earlier TestSetVat(True, "7.5") call; nothing
            ' has unticked it yet.
            Check(cfg.VatEnabled, "WIZ-001: the VAT toggle is written to config")

            ' Untaxed workshop: VAT off + rate zeroed (the default branch).
            wiz.TestSetVat(False, "7.5")
            Dim svc = wiz.TestComposeProfile()
            Check(Not svc.VatEnabled AndAlso svc.VatRate = 0D, "WIZ-001: leaving VAT off provisions a no-tax profile")

            ' A ticked VAT with a non-numeric rate is caught and re-focused.
            wiz.TestSetVat(True, "not-a-number")
            ' VAT stays ticked in both validations, so only the rate text decides the outcome:
            ' first false, then true.
            Check(Not wiz.TestValidateTaxStep(), "WIZ-001: a non-numeric VAT rate is rejected")
            wiz.TestSetVat(True, "7.5")
            Check(wiz.TestValidateTaxStep(), "WIZ-001: a valid VAT rate passes the step")
        Finally
            wiz.Dispose()
        End Try

        '  #15 ─ Recovery Key generate → show → confirm → block-and-reprompt
        Dim wiz2 As New frmSetupWizard(New AppConfig())
        Try
            ' The expected count of 8 includes the Recovery Key step.
            Check(wiz2.TestStepCount() = 8, "BAK-005: the wizard has the added Recovery Key step (8 steps)")

            wiz2.TestPrepareRecovery()
            Dim shown = wiz2.TestRecoveryCode()
            ' Hyphens are removed before counting. The remaining characters must number
            ' exactly 22.
            Dim hex = New String(shown.Where(Function(c) c <> "-"c).ToArray())
            Check(hex.Length = 22, "BAK-005: the wizard shows a 20+2 Recovery Key (" & hex.Length & " chars)")
            Dim err As String = Nothing
            ' The error text from the checksum call goes into err but is not asserted; only
            ' the Boolean result is checked.
            Check(RecoveryBundle.ValidateChecksum(shown, err), "BAK-005: the shown Recovery Key passes its checksum")

            ' The same wizard is toggled from unconfirmed to confirmed. The step validation
            ' must flip from false to true on that flag alone.
            wiz2.TestConfirmRecovery(False)
            Check(Not wiz2.TestValidateRecoveryStep(), "BAK-005: Finish is HARD-BLOCKED until the Recovery Key is confirmed stored")

            wiz2.TestConfirmRecovery(True)
            Check(wiz2.TestValidateRecoveryStep(), "BAK-005: confirming 'I have stored it' unblocks Finish")

            ' The same one-pager PDF the wizard/Settings write.
            Dim pdfPath = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "WLPRecovery_" & System.Guid.NewGuid().ToString("N") & ".pdf")
            Try
                RecoveryKeyService.WritePdf(pdfPath, "Test Workshop", shown)
                ' More than 1000 bytes is a floor that rejects an empty or truncated file. The
                ' header check below confirms the content is a PDF.
                Check(System.IO.File.Exists(pdfPath) AndAlso New System.IO.FileInfo(pdfPath).Length > 1000, "BAK-005: the Recovery Key PDF one-pager renders")
                Check(HasPdfHeader(pdfPath), "BAK-005: the Recovery Key PDF begins with the %PDF marker")
            Finally
                Try : System.IO.File.Delete(pdfPath) : Catch : End Try
            End Try

            ' The Settings print/save affordance writes the same one-pager.
            Dim setPath = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "WLPRecoverySet_" & System.Guid.NewGuid().ToString("N") & ".pdf")
            ' The settings form writes the same key to a second GUID-named path. The Using
            ' block disposes the form after the file is removed.
            Using settings As New frmSettings(provider, Nothing)
                Try
                    Check(settings.TestWriteRecoveryPdf(setPath, shown), "BAK-005: frmSettings 'Print / save Recovery Key' produces the one-pager")
                Finally
                    Try : System.IO.File.Delete(setPath) : Catch : End Try
                End Try
            End Using
        Finally
            wiz2.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Returns False for a missing file or one shorter than 4 bytes. Otherwise it compares the
    ''' first four bytes with the ASCII codes of "%PDF". head(3) declares four elements, indices
    ''' 0 to 3.
    ''' </summary>
    Private Shared Function HasPdfHeader(path As String) As Boolean
        If Not System.IO.File.Exists(path) Then Return False
        Dim head(3) As Byte
        Using fs As New System.IO.FileStream(path, System.IO.FileMode.Open, System.IO.FileAccess.Read)
            If fs.Read(head, 0, 4) < 4 Then Return False
        End Using
        Return head(0) = AscW("%"c) AndAlso head(1) = AscW("P"c) AndAlso head(2) = AscW("D"c) AndAlso head(3) = AscW("F"c)
    End Function

End Class
