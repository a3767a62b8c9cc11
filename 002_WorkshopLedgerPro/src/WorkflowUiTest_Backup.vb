''' <summary>
''' Item 7-E ([BAK-003]/[BAK-004]) burned-in proofs. The reminder renders as a
''' STALE/FRESH verdict the main menu reads on every role (never-backed-up and
''' overdue both nag); the backup form's one-action USB affordance resolves a
''' detected removable drive to a dated backup target (and reports honestly when
''' none is present).
''' </summary>
Public NotInheritable Class WorkflowUiTest_Backup
    Inherits TestSuiteBase

    Public Overrides ReadOnly Property Name As String
        Get
            Return "WorkflowUiBackup"
        End Get
    End Property

    ''' <summary>
    ''' Migrations run before the form is built, because the form is constructed with this
    ''' provider.
    ''' </summary>
    Protected Overrides Sub RunChecks(provider As IDbProvider)
        Call New MigrationRunner(provider, Nothing).Run()

        '  BAK-004 ─ the reminder verdict
        Dim nowUtc = DateTime.UtcNow

        ' An empty timestamp is the never-backed-up input. The window argument stays 3
        ' throughout: 1 day back reads fresh and 5 days back reads due, so the cutoff lies
        ' between them.
        Dim never = BackupReminder.Evaluate("", 3, nowUtc)
        Check(never.IsStale AndAlso never.Text.Contains("No backup"), "BAK-004: a never-backed-up install reads STALE with a clear prompt")

        ' Each timestamp is written in round-trip "o" format from the same nowUtc that is
        ' passed to Evaluate. The verdicts therefore do not drift with the wall clock between
        ' calls.
        Dim fresh = BackupReminder.Evaluate(nowUtc.AddDays(-1).ToString("o"), 3, nowUtc)
        Check(Not fresh.IsStale AndAlso fresh.Text.Contains("yesterday"), "BAK-004: a backup within the reminder window reads fresh")

        Dim overdue = BackupReminder.Evaluate(nowUtc.AddDays(-5).ToString("o"), 3, nowUtc)
        Check(overdue.IsStale AndAlso overdue.Text.Contains("due"), "BAK-004: a backup older than the reminder window reads DUE")

        '  BAK-003 ─ the backup form's USB affordance
        Dim backupForm As New frmBackupRestore(provider, Nothing, System.IO.Path.Combine(System.IO.Path.GetTempPath(), "wlp_bak_dummy.db"), Nothing, "Tester")
        Try
            ' A never-backed-up install shows the nag in the form too.
            backupForm.TestSetBackupState("", 3)
            Check(backupForm.TestIsStale AndAlso backupForm.TestStatusText.Contains("No backup"), "BAK-004: the form shows the never-backed-up nag")
            backupForm.TestSetBackupState(nowUtc.AddDays(-10).ToString("o"), 3)
            Check(backupForm.TestIsStale AndAlso backupForm.TestStatusText.Contains("due"), "BAK-004: the form nags when the last backup is stale")
            backupForm.TestSetBackupState(nowUtc.ToString("o"), 3)
            Check(Not backupForm.TestIsStale AndAlso backupForm.TestStatusText.Contains("today"), "BAK-004: the form shows a fresh backup as up to date")

            ' No removable drive → the affordance reports no target.
            backupForm.TestSetDrives(New List(Of String))
            Check(backupForm.TestResolveUsbTarget() = "", "BAK-003: with no removable drive there is no USB target")
            Check(backupForm.TestUsbMessage().Contains("No USB drive"), "BAK-003: the USB affordance reports when no drive is present")

            ' A detected drive resolves to a dated backup on it.
            Dim tmp = System.IO.Path.GetTempPath()
            backupForm.TestSetDrives(New List(Of String) From {tmp})
            Dim target = backupForm.TestResolveUsbTarget()
            ' Both the prefix and the .db suffix are compared case-insensitively, so only the
            ' location and extension are pinned, not the dated file name.
            Check(target.StartsWith(tmp, StringComparison.OrdinalIgnoreCase) AndAlso target.EndsWith(".db", StringComparison.OrdinalIgnoreCase), "BAK-003: a detected removable drive resolves to a dated backup target on it")
        Finally
            backupForm.Dispose()
        End Try

    End Sub

End Class
