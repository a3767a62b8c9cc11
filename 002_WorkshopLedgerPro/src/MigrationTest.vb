''' <summary>Proves the migration set builds the schema, seeds system data, and is idempotent.</summary>
Public NotInheritable Class MigrationTest
    Inherits TestSuiteBase

    Public Overrides ReadOnly Property Name As String
        Get
            Return "Migration"
        End Get
    End Property

    ''' <summary>
    ''' One runner runs twice: first on a fresh database, then again at the end, so the closing
    ''' checks prove a second Run changes nothing.
    ''' </summary>
    Protected Overrides Sub RunChecks(provider As IDbProvider)
        Dim runner As New MigrationRunner(provider, Nothing)
        ' Every check below reads the state left by this first Run.
        runner.Run()

        ' 34 domain tables + the 3 licensing tables [A-4] + tblJobCostLedger [A-5]
        ' + tblJobSegments [A-7] + tblOtherIncome [A10.3] + tblCashCategories [W-5]
        ' + tblJobCategories [JOB-001].
        Check(TestDb.CountTables(provider) = 42,
              "empty DB -> exactly 42 app tables (34 + 3 licensing [A-4] + WIP [A-5] + segments [A-7] + income [A10.3] + cash cats [W-5] + job cats [JOB-001])")

        ' MAX reads the highest applied version, while the COUNT at the end proves one row per
        ' migration; both must equal 16.
        Check(Convert.ToInt32(
              provider.ExecuteScalar("SELECT MAX(VersionNumber) FROM tblSchemaVersion")) = 16,
              "schema version = 16")

        ' Migration010: policy-gated pricing override is seeded to exactly Owner + Manager.
        Check(Convert.ToInt32(
              provider.ExecuteScalar("SELECT COUNT(*) FROM tblMenuPermissions WHERE MenuKey = 'PriceBook.Manage' AND IsAllowed = 1")) = 2,
              "Migration010: PriceBook.Manage granted to exactly 2 roles (Owner, Manager)")

        ' Migration011 [WA-1]: the Cash Book / other-income surface is seeded allow-list, least
        ' privilege -- CashBook.View to Owner + Manager + Front Desk + Cashier, the income keys to
        ' Owner + Manager only, and NO bookkeeping key to the Administrator.
        Check(Convert.ToInt32(
              provider.ExecuteScalar("SELECT COUNT(*) FROM tblMenuPermissions WHERE MenuKey = 'CashBook.View' AND IsAllowed = 1")) = 4,
              "Migration011 [WA-1]: CashBook.View granted to exactly 4 roles (Owner, Manager, Front Desk, Cashier)")
        ' Counts only rows with IsAllowed = 1, so denied rows seeded for other roles do not
        ' add to the 2.
        Check(Convert.ToInt32(
              provider.ExecuteScalar("SELECT COUNT(*) FROM tblMenuPermissions WHERE MenuKey = 'OtherIncome.Record' AND IsAllowed = 1")) = 2,
              "Migration011 [WA-1]: OtherIncome.Record granted to exactly 2 roles (Owner, Manager)")
        ' Void is seeded to the same two roles as Record.
        Check(Convert.ToInt32(
              provider.ExecuteScalar("SELECT COUNT(*) FROM tblMenuPermissions WHERE MenuKey = 'OtherIncome.Void' AND IsAllowed = 1")) = 2,
              "Migration011 [WA-1]: OtherIncome.Void granted to exactly 2 roles (Owner, Manager)")
        ' Zero rows expected: the IN list covers all three Cash Book keys, so a grant of any
        ' one of them to Administrator fails this check.
        Check(Convert.ToInt32(
              provider.ExecuteScalar("SELECT COUNT(*) FROM tblMenuPermissions WHERE RoleName = 'Administrator' AND IsAllowed = 1 AND MenuKey IN ('CashBook.View','OtherIncome.Record','OtherIncome.Void')")) = 0,
              "Migration011 [D-9]: Administrator holds none of the Cash Book keys (it may not see Expenses.* either)")
        ' WHERE 1 = 0 returns no rows but still carries the column schema; a missing table or
        ' column makes the SQL itself invalid, so only a real column passes. The same pattern
        ' is used below.
        Check(provider.ExecuteQuery("SELECT OtherIncomeId FROM tblOtherIncome WHERE 1 = 0").Columns.Contains("OtherIncomeId"),
              "Migration011: tblOtherIncome exists")
        ' Matches name and prefix together, so a sequence seeded under another prefix does not
        ' count.
        Check(Convert.ToInt32(
              provider.ExecuteScalar("SELECT COUNT(*) FROM tblNumberSequences WHERE SequenceName = 'OtherIncome' AND Prefix = 'WLP-INC-'")) = 1,
              "Migration011: the WLP-INC- sequence is seeded")

        ' Only the column's presence is checked, not its contents.
        Check(provider.ExecuteQuery("SELECT SupplierPartNumber FROM tblInventoryItems WHERE 1 = 0").Columns.Contains("SupplierPartNumber"),
              "Migration008: tblInventoryItems.SupplierPartNumber column exists")

        ' Migration009 [A-7]: job segmentation -- tblJobSegments exists and segment attribution
        ' was added to tblEstimateLines and tblStockIssues.
        Check(provider.ExecuteQuery("SELECT JobSegmentId FROM tblJobSegments WHERE 1 = 0").Columns.Contains("JobSegmentId"),
              "Migration009: tblJobSegments table exists")
        Check(provider.ExecuteQuery("SELECT JobSegmentId FROM tblEstimateLines WHERE 1 = 0").Columns.Contains("JobSegmentId"),
              "Migration009: tblEstimateLines.JobSegmentId attribution column exists")
        Check(provider.ExecuteQuery("SELECT JobSegmentId FROM tblStockIssues WHERE 1 = 0").Columns.Contains("JobSegmentId"),
              "Migration009: tblStockIssues.JobSegmentId attribution column exists")

        ' [A-8] estimate supersede link column (added onto tblEstimates).
        Check(provider.ExecuteQuery("SELECT SupersededByEstimateId FROM tblEstimates WHERE 1 = 0").Columns.Contains("SupersededByEstimateId"),
              "estimate supersede link column added (tblEstimates.SupersededByEstimateId)")

        ' Licensing [A-4] tables.
        Check(provider.TableExists("tblAppLicence") AndAlso provider.TableExists("tblRegisteredWorkstations") AndAlso
              provider.TableExists("tblLicenceEvents"),
              "licensing tables created (tblAppLicence, tblRegisteredWorkstations, tblLicenceEvents)")

        ' WIP ledger [A-5] table.
        Check(provider.TableExists("tblJobCostLedger"), "WIP ledger created (tblJobCostLedger) [A-5]")

        ' 14 is the total over all sequences, so the OtherIncome and Expense rows checked on
        ' their own are part of it.
        Check(Convert.ToInt32(provider.ExecuteScalar("SELECT COUNT(*) FROM tblNumberSequences")) = 14,
              "14 number sequences seeded (12 + Service [Migration006] + OtherIncome [A10.3])")

        ' Roles count must equal PermissionSeeder.Roles.Length for the permission product
        ' below to hold.
        Check(Convert.ToInt32(provider.ExecuteScalar("SELECT COUNT(*) FROM tblRoles")) = 7,
              "7 roles seeded")

        ' Counts templates of every channel together.
        Check(Convert.ToInt32(provider.ExecuteScalar("SELECT COUNT(*) FROM tblMessageTemplates")) = 16,
              "16 message templates seeded (8 WhatsApp + 8 Email [A10.4] M012)")

        ' The name reaches @a as a parameter value rather than being spliced into the SQL.
        Check(Convert.ToInt32(provider.ExecuteScalar("SELECT COUNT(*) FROM tblNumberSequences WHERE SequenceName = @a", "Expense")) = 1,
              "Expense (WLP-EXP-) sequence present [Amendment 1]")

        ' Derived, not hard-coded: 7 roles times 48 catalogue keys means 336 rows, one per
        ' role and key whether allowed or denied.
        Check(Convert.ToInt32(provider.ExecuteScalar("SELECT COUNT(*) FROM tblMenuPermissions")) = PermissionSeeder.Roles.Length * MenuCatalogue.AllKeys().Count,
              "7 role presets x 48 keys seeded into tblMenuPermissions")

        ' Second Run on the already migrated database; the checks after it prove it neither
        ' adds tables nor records versions.
        runner.Run()
        ' Same table count as after the first Run.
        Check(TestDb.CountTables(provider) = 42, "re-run is a no-op (still 42 tables)")
        ' COUNT of version rows rather than MAX, so a re-applied migration that wrote a
        ' duplicate version row would be caught.
        Check(Convert.ToInt32(provider.ExecuteScalar("SELECT COUNT(*) FROM tblSchemaVersion")) = 16,
              "re-run records no new version row (16 migrations)")
    End Sub

End Class
