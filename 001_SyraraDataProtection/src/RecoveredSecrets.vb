''' <summary>
''' The secrets recovered from a recovery bundle: the database passphrase (the
''' SQLCipher key) and the bundle's label. The passphrase is held in a plain string,
''' so handle it with care.
''' </summary>
Public Class RecoveredSecrets
    ''' <summary>
    ''' Both fields are set once in the constructor and exposed read-only, so an instance never
    ''' changes after Import builds it.
    ''' </summary>
    Private ReadOnly _databasePassphrase As String
    Private ReadOnly _label As String

    Public Sub New(ByVal databasePassphrase As String, ByVal label As String)
        _databasePassphrase = databasePassphrase
        ' The label is the string decoded from the bundle, so a bundle exported with a Nothing
        ' label gives "" here.
        _label = label
    End Sub

    ''' <summary>The SQLCipher key, that is, the database passphrase.
    ''' Handle with care: holding this opens the data.</summary>
    Public ReadOnly Property DatabasePassphrase As String
        Get
            Return _databasePassphrase
        End Get
    End Property

    ''' <summary>The bundle's label, as stored at export.</summary>
    Public ReadOnly Property Label As String
        Get
            Return _label
        End Get
    End Property
End Class
