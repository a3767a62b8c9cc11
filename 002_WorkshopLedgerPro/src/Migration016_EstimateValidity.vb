''' <summary>
''' Estimate validity as a workshop setting [A-11]: add
''' tblWorkshopProfile.EstimateValidityDays (INT NOT NULL DEFAULT 14).
''' Existing rows take the column default 14.
''' </summary>
Public Class Migration016_EstimateValidity
    Implements IMigration

    ''' <summary>
    ''' Adds the EstimateValidityDays column to the workshop profile in one statement; Version is
    ''' the constant 16.
    ''' </summary>
    Public ReadOnly Property Version As Integer Implements IMigration.Version
        Get
            Return 16
        End Get
    End Property

    Public ReadOnly Property Description As String Implements IMigration.Description
        Get
            Return "Estimate validity days as a workshop setting (tblWorkshopProfile.EstimateValidityDays, seeded 14) [A-11]"
        End Get
    End Property

    Public Sub Apply(provider As IDbProvider) Implements IMigration.Apply
        ' The DEFAULT 14 fills existing profile rows and any later insert that omits the column,
        ' which NOT NULL would otherwise reject.
        provider.ExecuteNonQuery(
            "ALTER TABLE tblWorkshopProfile ADD EstimateValidityDays INT NOT NULL DEFAULT 14",
            New Object() {})
    End Sub

End Class
