Imports System.Text

' WorkshopLedger Pro's data-protection identity, published to the shared
' Syrara.DataProtection profile.
Public Module WlpDataProtectionProfile

    ''' <summary>
    ''' Publish the WorkshopLedger Pro identity to <see cref="Syrara.DataProtection.DataProtectionProfile.Current"/>.
    ''' </summary>
    Public Sub Install()
        ' Replaces any profile already in Current. The display name, key-store entropy and marker
        ' byte are literals here, so editing them changes the identity published to the shared
        ' library.
        Syrara.DataProtection.DataProtectionProfile.Current = New Syrara.DataProtection.DataProtectionProfile With {
            .ProductDisplayName = "WorkshopLedger Pro",
            .KeyStoreEntropy = Encoding.UTF8.GetBytes("WorkshopLedgerPro.KeyStore.v1"),
            .KeyStoreMarker = &H57
        }
    End Sub
End Module
