Option Strict On

Imports System

''' <summary>
''' The framework's bridge to the product that uses it. It holds the product-specific
''' values that the generic framework cannot name for itself: the brand shown to the
''' user, the machine-key-store entropy and the key-store file marker.
''' </summary>
''' <remarks>
''' <para>
''' The framework's classes reference only this class, never a concrete product. A
''' product supplies its values by installing one instance at startup.
''' </para>
''' <para>
''' Each product owns its own identity as data. An application creates one instance
''' (through an object initializer) and installs it once, early at startup and before
''' anything that reads it runs:
''' </para>
''' <code><![CDATA[
''' Namespace Syrara.DataProtection
'''     Partial Public Class SyraraDBDataProtectionProfile
'''         Public Shared Sub Install()
'''             Current = New DataProtectionProfile() With {
'''                 .ProductDisplayName = My.Application.Info.ProductName,
'''                 .KeyStoreEntropy = New Byte() {<product entropy bytes>},
'''                 .KeyStoreMarker = &H51}
'''         End Sub
'''     End Class
''' End Namespace]]></code>
''' <para>
''' Consuming code reads the product's values through <see cref="Current"/>. If
''' nothing has been installed, <see cref="Current"/> throws rather than handing back
''' some other product's values, so a consumer without an installed profile fails
''' loudly and early.
''' </para>
''' <para>
''' <see cref="Current"/> is global state, a conscious trade for the simplest possible
''' access. Installation happens once on the startup thread. From then on the instance
''' is read-only data.
''' </para>
''' </remarks>
Public NotInheritable Class DataProtectionProfile

    ''' <summary>
    ''' This backing field for Current is Nothing until the product's Install assigns it. It is
    ''' the only state this class's shared members share.
    ''' </summary>
    Private Shared _current As DataProtectionProfile

    ''' <summary>The installed profile, which is the product's single source of
    ''' identity and machine-key-store constants. Throws until the product installs
    ''' one.</summary>
    Public Shared Property Current As DataProtectionProfile
        Get
            ' The check runs on every read. Code that touches Current too early, such as
            ' KeyStore reading its entropy or marker, fails here with a message naming the
            ' install step instead of a null reference later.
            If _current Is Nothing Then
                Throw New InvalidOperationException(
                    "DataProtectionProfile.Current has not been installed. " &
                    "Call <Product>DataProtectionProfile.Install() at startup " &
                    "before any data-protection code runs.")
            End If
            Return _current
        End Get
        Set(ByVal value As DataProtectionProfile)
            ' The value is not checked. Assigning Nothing uninstalls the profile, after which
            ' IsInstalled is False and Current throws again. A second assignment replaces the
            ' first for every later reader, including KeyStore, which reads entropy and marker
            ' on each use.
            _current = value
        End Set
    End Property

    ''' <summary>True once a profile has been installed.</summary>
    Public Shared ReadOnly Property IsInstalled As Boolean
        Get
            ' This reads the field directly, so it never throws. Use it to test for a profile
            ' before touching Current, which would throw when none is installed.
            Return _current IsNot Nothing
        End Get
    End Property

    ''' <summary>The product's display name, used in the framework's
    ''' user-facing messages.</summary>
    Public Property ProductDisplayName As String

    ''' <summary>
    ''' The secret DPAPI (LocalMachine scope) entropy that is mixed into the
    ''' passphrase wrap, on top of the Windows protection itself.
    ''' </summary>
    ''' <remarks>
    ''' It is unique to the product and must never change for an existing deployment.
    ''' </remarks>
    Public Property KeyStoreEntropy As Byte()

    ''' <summary>
    ''' The format marker byte written first in every store file. It is checked on
    ''' load, so that a foreign or corrupt file is rejected.
    ''' </summary>
    Public Property KeyStoreMarker As Byte

End Class
