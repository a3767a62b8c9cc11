''' <summary>
''' The wa.me dialing country code as a setting [A10.4]: add
''' tblWorkshopProfile.DefaultCountryCode (NVARCHAR(8) NOT NULL DEFAULT
''' '234'), so the country code can be read from Settings rather than
''' hardcoded. Existing rows take the column default '234'.
''' </summary>
Public Class Migration015_DefaultCountryCode
    Implements IMigration

    ''' <summary>
    ''' Adds the DefaultCountryCode column to the workshop profile in one statement; Version is the
    ''' constant 15.
    ''' </summary>
    Public ReadOnly Property Version As Integer Implements IMigration.Version
        Get
            Return 15
        End Get
    End Property

    Public ReadOnly Property Description As String Implements IMigration.Description
        Get
            Return "wa.me dialing country code as a setting (tblWorkshopProfile.DefaultCountryCode, seeded '234') [Syrara.Messaging]"
        End Get
    End Property

    Public Sub Apply(provider As IDbProvider) Implements IMigration.Apply
        ' NOT NULL with a DEFAULT lets the column be added to a table that already has rows, and
        ' the code is stored as text of up to 8 characters rather than as a number.
        provider.ExecuteNonQuery(
            "ALTER TABLE tblWorkshopProfile ADD DefaultCountryCode NVARCHAR(8) NOT NULL DEFAULT '234'",
            New Object() {})
    End Sub

End Class
