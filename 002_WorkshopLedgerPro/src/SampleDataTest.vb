#If DEBUG Then
''' <summary>Div O [D-83]: the DEBUG <b>demo-data scenario builder</b> (<see cref="SampleDataService"/>)
''' — a representative mid-life workshop loaded onto a trial machine. Asserts the scenario's full
''' breadth against a migrated real DB (customers/vehicles/parts/an issue/partial payments/
''' an owing debtor/WIP on an open job/Tokunbo provenance parts), all through the real services so
''' the loaded data is real, exercisable data. DEBUG-only — <c>#If DEBUG</c>: the shipped Release
''' binary carries none of it.</summary>
Public NotInheritable Class SampleDataTest
    Inherits TestSuiteBase

    Public Overrides ReadOnly Property Name As String
        Get
            Return "SampleData"
        End Get
    End Property

    ''' <summary>
    ''' Loads the scenario once into a freshly migrated database. The checks assert minimums, except
    ''' the debtor total, which must match exactly.
    ''' </summary>
    Protected Overrides Sub RunChecks(provider As IDbProvider)
        Call New MigrationRunner(provider).Run()
        Dim actor As Long = New SecurityService(provider).CreateUser("demoactor", "Pass-1234", "Demo Actor", "Owner", False).UserId
        ' Everything checked below comes from this single Load call, made with the new Owner's id.
        Call New SampleDataService(provider).Load(actor, "Setup Wizard")

        ' Breadth: customers; vehicles; stocked parts; an issued-part line.
        Check(Convert.ToInt32(provider.ExecuteScalar("SELECT COUNT(*) FROM tblCustomers")) >= 4, "demo: at least 4 customers loaded")
        Check(Convert.ToInt32(provider.ExecuteScalar("SELECT COUNT(*) FROM tblVehicles")) >= 3, "demo: vehicles loaded")
        Check(Convert.ToInt32(provider.ExecuteScalar("SELECT COUNT(*) FROM tblInventoryItems")) >= 3, "demo: stocked parts loaded")
        ' A stock-issue row shows that parts were moved onto a job, not merely stocked.
        Check(Convert.ToInt32(provider.ExecuteScalar("SELECT COUNT(*) FROM tblStockIssues")) >= 1, "demo: parts issued to a job")

        ' Money activity: at least two live (non-void) partial/split payments.
        Check(Convert.ToInt32(provider.ExecuteScalar("SELECT COUNT(*) FROM tblPayments WHERE IsVoided = 0")) >= 2, "demo: split/partial payments recorded")

        ' WIP on an OPEN job.
        Dim wip As Decimal = New JobCostService(provider).GetTotalWip()
        ' GetTotalWip returns one total, so this passes if any loaded job carries WIP.
        Check(wip > 0D, "demo: an OPEN job carries live WIP (the WIP differentiator)")

        ' Debtors: an owing customer with an outstanding balance.
        Dim outstanding As Decimal = New BillingQueryService(provider).TotalOutstanding()
        ' Exact equality: 45000 + 10000 invoiced minus 30000 paid gives 25000. Changing the sample
        ' amounts means changing this figure.
        Check(outstanding = 25000D, "demo: an owing customer/debtor exists (45000+10000 invoiced, 30000 paid -> 25000 outstanding)")

        ' Brownfield provenance: at least one Tokunbo part.
        Check(Convert.ToInt32(provider.ExecuteScalar("SELECT COUNT(*) FROM tblInventoryItems WHERE PartCondition = @a", "Tokunbo")) >= 1,
              "demo: Tokunbo parts with provenance")
    End Sub

End Class
#End If
