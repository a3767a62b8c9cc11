''' <summary>The ordered set of migrations the app ships with. A row is appended
''' here, in-order, by each later feature (N-14/N-15/N-34).</summary>
Public NotInheritable Class MigrationCatalogue

    ''' <summary>
    ''' The private constructor prevents instances; the class exposes only the shared All
    ''' function.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Builds a new list of fresh migration objects on every call, ordered by Version from 1 to
    ''' 16. A new migration is appended at the end with the next number, so list order and
    ''' Version order stay the same. Callers may change the returned list without affecting
    ''' later calls.
    ''' </summary>
    Public Shared Function All() As IList(Of IMigration)
        Return New List(Of IMigration) From {
            New Migration001_InitialSchema(),
            New Migration002_Licensing(),
            New Migration003_JobCosting(),
            New Migration004_EstimateSupersede(),
            New Migration005_ItemSequence(),
            New Migration006_ServiceSequence(),
            New Migration007_ReportKeys(),
            New Migration008_SupplierPartNumber(),
            New Migration009_JobSegments(),
            New Migration010_PriceBookKey(),
            New Migration011_OtherIncome(),
            New Migration012_MessagingChannels(),
            New Migration013_CashCategories(),
            New Migration014_JobCategories(),
            New Migration015_DefaultCountryCode(),
            New Migration016_EstimateValidity()
        }
    End Function

End Class
