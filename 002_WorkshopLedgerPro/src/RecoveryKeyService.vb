Imports System.IO
Imports System.Text
Imports QuestPDF.Fluent
Imports QuestPDF.Helpers
Imports QuestPDF.Infrastructure
Imports Syrara.DataProtection

''' <summary>
''' Disaster-recovery key management for the at-rest-encrypted database. The RECOVERY
''' BUNDLE (<c>recovery.wlpkey</c> in the config folder) carries the database passphrase,
''' sealed under a printable <b>Recovery Code</b> the user stores offline, so the database
''' survives loss/replacement of the computer.
''' </summary>
''' <remarks>
''' The Recovery Code is cached locally in protected form
''' (<c>recovery-code.bin</c> in <see cref="AppPaths.ConfigFolder"/>), so the user is not
''' asked for it on every launch.
'''
''' The bundle is MIRRORED into <see cref="AppPaths.BackupsFolder"/> so backups carry the
''' recovery artefact without ever carrying the passphrase itself.
''' </remarks>
Public NotInheritable Class RecoveryKeyService

    ''' <summary>The on-disk bundle file name (kept in the config folder and mirrored to backups).</summary>
    Public Const BundleFileName As String = "recovery.wlpkey"

    ''' <summary>The protected recovery CODE local file name in the config folder.</summary>
    Private Const CodeFileName As String = "recovery-code.bin"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Both paths are rebuilt from AppPaths.ConfigFolder on every access, so they follow that
    ''' folder as it is at call time.
    ''' </summary>
    Private Shared ReadOnly Property BundleFile As String
        Get
            Return Path.Combine(AppPaths.ConfigFolder, BundleFileName)
        End Get
    End Property

    Private Shared ReadOnly Property CodeFile As String
        Get
            Return Path.Combine(AppPaths.ConfigFolder, CodeFileName)
        End Get
    End Property

    ''' <summary>True if a recovery bundle and cached code exist on this machine.</summary>
    Public Shared Function HasRecoveryKey() As Boolean
        ' Both files are required. A bundle without its cached code, or a code without its
        ' bundle, counts as absent, and EnsureRecoveryKey will then generate a new code and
        ' overwrite the bundle.
        Return File.Exists(CodeFile) AndAlso File.Exists(BundleFile)
    End Function

    ''' <summary>
    ''' Ensures the recovery bundle exists, creating it on first need.
    ''' If already present, the existing Recovery Code is returned unchanged so a
    ''' previously printed PDF stays valid. On first creation a new Recovery Code is
    ''' generated, the bundle + protected code file are written, and the bundle is
    ''' mirrored to the backups folder. The code is returned so the first-run UI can
    ''' print it.
    ''' </summary>
    Public Shared Function EnsureRecoveryKey(passphrase As String, workshopName As String) As String
        AppPaths.EnsureAllFolders()

        ' When both files already exist, the passphrase argument is not used. The existing
        ' bundle is neither re-sealed nor replaced, so a printed code stays valid.
        If HasRecoveryKey() Then
            ' LoadCode turns any read or unprotect failure into an empty string, and that is
            ' what the caller receives here.
            Return LoadCode() ' already set up: keep the existing (printed) code stable.
        End If

        ' A new code is generated only on this first-time path. The label pairs the workshop
        ' name, or the product name when blank, with today's date.
        Dim code = Syrara.DataProtection.RecoveryBundle.GenerateRecoveryCode()
        Dim label = BuildLabel(workshopName)

        ' Export takes the passphrase, the code and the label and returns the bytes written as
        ' the bundle. Only the code, in protected form, is cached in the config folder.
        Dim bundle = Syrara.DataProtection.RecoveryBundle.Export(passphrase, code, label)
        ' The bundle is written before the code file, and HasRecoveryKey needs both. If the
        ' second write fails, the next call treats the key as absent and creates a new code
        ' and bundle.
        File.WriteAllBytes(BundleFile, bundle)

        ' Cache the code locally, protected, so the user is not prompted on every
        ' launch (they use the printed PDF only on a DR event).
        File.WriteAllText(CodeFile, ConfigService.ProtectPassword(code), New UTF8Encoding(False))

        ' Mirror failures are swallowed, so the returned code does not depend on the backups
        ' folder being writable.
        MirrorBundleToBackups()

        Return code
    End Function

    ''' <summary>The locally cached Recovery Code, or "" when none is cached.</summary>
    Public Shared Function LoadCode() As String
        Try
            If Not File.Exists(CodeFile) Then Return ""
            ' The file holds the text that ConfigService.ProtectPassword produced in
            ' EnsureRecoveryKey. A missing file, a read error or an unprotect error all return
            ' an empty string.
            Return ConfigService.UnprotectPassword(File.ReadAllText(CodeFile))
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>The on-disk recovery bundle file bytes, or <c>Nothing</c> when absent.</summary>
    Public Shared Function LoadBundle() As Byte()
        Try
            ' A missing file and a read error both give Nothing, so callers cannot tell the
            ' two apart.
            Return If(File.Exists(BundleFile), File.ReadAllBytes(BundleFile), Nothing)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>Mirrors the recovery bundle into the backups folder so backups
    ''' carry it without ever carrying the passphrase.</summary>
    Public Shared Sub MirrorBundleToBackups()
        Try
            ' With no bundle there is nothing to mirror. The copy overwrites any older
            ' mirrored bundle, so the backups folder holds the current one.
            If Not File.Exists(BundleFile) Then Exit Sub
            AppPaths.EnsureAllFolders()
            File.Copy(BundleFile, Path.Combine(AppPaths.BackupsFolder, BundleFileName), True)
        Catch
            ' Mirroring is best-effort; the canonical bundle stays in the config folder.
        End Try
    End Sub

    ''' <summary>
    ''' Restores a keystore from a .wlpkey bundle ("disaster recovery").
    ''' It validates the Recovery Code's checksum, opens the bundle with it,
    ''' then restores the database passphrase into the keystore in the given config folder.
    ''' </summary>
    Public Shared Sub RestoreKeystore(configFolder As String, code As String, bundleBytes As Byte())
        Dim reason As String = Nothing
        ' The checksum is checked before Import, so a mistyped code fails with the reason text
        ' from ValidateChecksum instead of an error from opening the bundle.
        If Not Syrara.DataProtection.RecoveryBundle.ValidateChecksum(code, reason) Then
            Throw New InvalidOperationException(reason)
        End If
        ' Import opens the bundle with the code. Only the database passphrase from the result
        ' is used.
        Dim secrets As Syrara.DataProtection.RecoveredSecrets =
            Syrara.DataProtection.RecoveryBundle.Import(bundleBytes, code)

        ' The keystore is built on the configFolder argument, not AppPaths.ConfigFolder, so a
        ' restore can target any config folder.
        Dim store As New Syrara.DataProtection.KeyStore(configFolder)
        store.RestoreFrom(secrets.DatabasePassphrase)
    End Sub

    ''' <summary>
    ''' Writes a printable recovery PDF carrying the workshop name and Recovery
    ''' Code, reassuring the user they need the code only if the computer is
    ''' lost or replaced.
    ''' </summary>
    Public Shared Sub WritePdf(pdfPath As String, workshopName As String, code As String)
        Dim name = workshopName
        Dim recoveryCode = code

        Dim dir = Path.GetDirectoryName(pdfPath)
        ' A bare file name has an empty directory part, so nothing is created and the PDF is
        ' written relative to the current directory.
        If Not String.IsNullOrEmpty(dir) AndAlso Not Directory.Exists(dir) Then Directory.CreateDirectory(dir)

        ' QuestPDF builds the document through nested callbacks: one A4 page with 2 cm margins
        ' and 12-point default text, a title header, the content column and a footer.
        ' GeneratePdf renders it and writes it to pdfPath.
        Document.Create(Sub(container)
                            container.Page(Sub(page)
                                               page.Size(PageSizes.A4)
                                               page.Margin(2, Unit.Centimetre)
                                               page.DefaultTextStyle(Function(t) t.FontSize(12))

                                               page.Header().Column(Sub(col)
                                                                        col.Item().Text("WorkshopLedger Pro").FontSize(22).Bold()
                                                                        col.Item().Text("Database Recovery Key").FontSize(16).SemiBold()
                                                                    End Sub)

                                               page.Content().PaddingVertical(1, Unit.Centimetre).Column(Sub(col)
                                                                                                             col.Spacing(14)
                                                                                                             ' A blank workshop name prints as (unnamed). The
                                                                                                             ' printed time uses the current culture's month
                                                                                                             ' names.
                                                                                                             col.Item().Text("Workshop: " & (If(String.IsNullOrWhiteSpace(name), "(unnamed)", name)))
                                                                                                             col.Item().Text("Printed:  " & DateTime.Now.ToString("dd MMM yyyy HH:mm"))

                                                                                                             col.Item().PaddingTop(6).Text("Your Recovery Key:")
                                                                                                             ' The code is set large, bold and monospaced inside
                                                                                                             ' a border so it can be read and retyped character
                                                                                                             ' for character.
                                                                                                             col.Item().Border(1).Padding(12).Text(recoveryCode).FontSize(22).Bold().FontFamily("Consolas")

                                                                                                             col.Item().PaddingTop(8).Text("Keep this page somewhere safe and private -- a locked drawer or a safe. You need it ONLY if this computer is lost or replaced: it is the only way to open your encrypted database on a new machine.").FontSize(11)
                                                                                                             col.Item().Text("WARNING: If you lose BOTH this computer and this Recovery Key, your data cannot be recovered by anyone -- not even Brightwell Software. This is by design (the database is encrypted at rest).").FontSize(11).Bold()
                                                                                                         End Sub)

                                               page.Footer().AlignCenter().Text(Sub(t)
                                                                                    t.Span("WorkshopLedger Pro -- keep confidential").FontSize(9).FontColor(Colors.Grey.Medium)
                                                                                End Sub)
                                           End Sub)
                        End Sub).GeneratePdf(pdfPath)
    End Sub

    Private Shared Function BuildLabel(workshopName As String) As String
        ' For example, a blank name gives WorkshopLedger Pro, a spaced dash, then today's date
        ' in dd MMM yyyy form using the current culture's month abbreviation.
        Return (If(String.IsNullOrWhiteSpace(workshopName), "WorkshopLedger Pro", workshopName)) & " - " & DateTime.Now.ToString("dd MMM yyyy")
    End Function
End Class
