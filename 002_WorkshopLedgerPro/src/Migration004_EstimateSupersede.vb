''' <summary>
''' Estimate supersede link (A-6). Adds one nullable column to the existing
''' tblEstimates table — the Estimates domain is already live, so this is a plain
''' additive ALTER (no UUID, no soft-delete). A superseded estimate is one whose
''' SupersededByEstimateId points at the newer row; the old row is retained as the
''' audit trail (auto-supersede when the newer revision has at least one approval).
''' Detail rows (Line/DiagnosticNote/Approval/Decision/FollowUp) supersede in place
''' with no schema change.
''' </summary>
Public Class Migration004_EstimateSupersede
    Implements IMigration

    ''' <summary>
    ''' Version 4 runs after the job-costing ledger and before the sequence seeds.
    ''' </summary>
    Public ReadOnly Property Version As Integer Implements IMigration.Version
        Get
            Return 4
        End Get
    End Property

    Public ReadOnly Property Description As String Implements IMigration.Description
        Get
            Return "Estimate supersede link (tblEstimates.SupersededByEstimateId)"
        End Get
    End Property

    ''' <summary>
    ''' A single nullable ADD leaves every existing estimate with NULL, which reads as not
    ''' superseded; no foreign key or index is declared, so the database does not check that a
    ''' non-NULL value names an existing estimate. Running it twice fails because the column
    ''' already exists.
    ''' </summary>
    Public Sub Apply(provider As IDbProvider) Implements IMigration.Apply
        provider.ExecuteNonQuery("ALTER TABLE tblEstimates ADD SupersededByEstimateId BIGINT NULL")
    End Sub
End Class
