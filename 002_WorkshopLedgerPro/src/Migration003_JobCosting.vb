''' <summary>
''' WIP job-costing ledger (A-5, Jobs-domain ledger pattern). tblJobCostLedger is a
''' plain append table — one row per chargeable cost movement against a job. No
''' UUIDs, no soft-delete (no Status/IsDeleted columns), so nothing is added by
''' InitialSchema.CreateIndexes.
''' </summary>
Public Class Migration003_JobCosting
    Implements IMigration

    ''' <summary>
    ''' Version 3 runs after migrations 1 and 2; an earlier migration must already have created
    ''' tblJobCards, or the foreign key below cannot be declared.
    ''' </summary>
    Public ReadOnly Property Version As Integer Implements IMigration.Version
        Get
            Return 3
        End Get
    End Property

    Public ReadOnly Property Description As String Implements IMigration.Description
        Get
            Return "WIP job-costing ledger (tblJobCostLedger, append-only) [A-5]"
        End Get
    End Property

    ''' <summary>
    ''' Amount is DECIMAL(18,4) with a default of 0, so four decimal places are kept; the schema
    ''' constrains neither its sign nor the values of MovementType, which are left to the code
    ''' that writes rows.
    ''' </summary>
    Public Sub Apply(provider As IDbProvider) Implements IMigration.Apply
        ' This is the same provider-specific identity column used by the other tables created
        ' in these migrations.
        Dim pk As String = provider.IdentityPkType

        ' SourceType/SourceId are a POLYMORPHIC origin pointer — deliberately NOT a
        ' declared FOREIGN KEY. SourceType is one of InvoiceLine / InventoryMovement /
        ' StockIssue / Manual / Closure, and SourceId points at whichever table that
        ' names, so no single constraint is valid (mirrors N-19, StockAgingLedger).
        provider.ExecuteNonQuery(
            "CREATE TABLE tblJobCostLedger (" &
            " JobCostLedgerId " & pk & ", " &
            " JobCardId BIGINT NOT NULL, " &
            " MovementType NVARCHAR(30) NOT NULL, " &
            " Amount DECIMAL(18,4) NOT NULL DEFAULT 0, " &
            " SourceType NVARCHAR(30) NULL, " &
            " SourceId BIGINT NULL, " &
            " Reason NVARCHAR(400) NULL, " &
            " MovementAt NVARCHAR(40) NOT NULL, " &
            " UserId BIGINT NULL, " &
            " ActorName NVARCHAR(200) NULL, " &
            " CreatedAt NVARCHAR(40) NOT NULL, " &
            " CONSTRAINT fk_jobcostledger_jobcard FOREIGN KEY (JobCardId) REFERENCES tblJobCards(JobCardId))")
        ' A foreign key does not by itself index the referencing column, so this index serves
        ' lookups and totals that read all ledger rows for one JobCardId.
        provider.ExecuteNonQuery("CREATE INDEX ix_jobcostledger_jobcard ON tblJobCostLedger (JobCardId)")
    End Sub
End Class
