Option Strict On
Option Explicit On
Imports System
Imports System.Collections.Generic
Imports System.Data

''' <summary>
''' FINAL-CLEANUP-20 W-4 corrective contra -- the PERMANENT, audited,
''' FY-independent repair for the latent WIP defect.
''' <para>
''' The defect: charges posted to tblJobCostLedger AFTER the invoice
''' already reliefed WIP (a credit-note top-up, a supplementary labour
''' item added post-relief) are left ACTIVE on the job card, so the job
''' keeps inflating the open-WIP exposure indefinitely.
''' </para>
''' <para>
''' This service finds every such orphan residual and clears it by
''' booking a corrective write-off contra through
''' <see cref="JobCostService.PostWriteOff"/> -- so the offset is a
''' PERMANENT ledger row. Idempotent: once a job is written off the
''' corrective contra zeroes its post-relief tail, so a re-run finds
''' nothing. Audited.
''' </para>
''' </summary>
Public NotInheritable Class WipRepairService

    ''' <summary>The corrective contra's permanent reason string. Kept
    ''' explicit so the paper trail names the defect.</summary>
    Public Const RepairReason As String =
        "Corrective contra: charges posted after invoice relief (W-4 seal retrofit)"

    ''' <summary>
    ''' _ledger reads a card's cost movements for Scan, _cost posts the contra inside a
    ''' transaction, and _audit records each repair after the posting call returns.
    ''' </summary>
    Private ReadOnly _db As IDbProvider
    Private ReadOnly _ledger As JobCostLedgerRepository
    Private ReadOnly _cost As JobCostService
    Private ReadOnly _audit As AuditRepository

    Public Sub New(provider As IDbProvider)
        _db = provider
        _ledger = New JobCostLedgerRepository(provider)
        _cost = New JobCostService(provider)
        _audit = New AuditRepository(provider)
    End Sub

    ''' <summary>One orphaned WIP residual to be repaired.</summary>
    Public NotInheritable Class OrphanFinding
        ''' <summary>
        ''' Repair passes JobCardId straight to PostWriteOff as the card to write off.
        ''' </summary>
        Public Property JobCardId As Long
        ''' <summary>The unreleased WIP still on the card (the contra amount).</summary>
        Public Property Residual As Decimal
        ''' <summary>How many charges were posted after the last relief (the
        ''' number of times the defect grew on this card).</summary>
        Public Property PostReliefCharges As Integer
    End Class

    ''' <summary>
    ''' Detects every orphaned post-relief WIP charge in the corpus:
    ''' for each job with a non-void invoice, the ledger entries booked
    ''' after its latest invoice relief whose sum is still positive.
    ''' </summary>
    Public Function Scan() As List(Of OrphanFinding)
        Dim result As New List(Of OrphanFinding)
        ' Void invoices are excluded through the parameter, and invoices without a job card
        ' are skipped. DISTINCT makes a job with several live invoices appear only once.
        Dim dt As DataTable = _db.ExecuteQuery(
            "SELECT DISTINCT JobCardId FROM tblInvoices WHERE InvoiceStatus <> @a AND JobCardId IS NOT NULL",
            New Object() {"Void"})
        For Each r As DataRow In dt.Rows
            Dim jobId As Long = RowMap.GetLong(r, "JobCardId")
            ' The card's whole ledger is loaded once and walked twice in memory: first to find
            ' the relief marker, then to sum the tail.
            Dim entries As List(Of JobCostLedgerEntry) = _ledger.GetByJob(jobId)

            ' The latest relief seals history at that point; everything
            ' posted after it is the orphan.
            Dim lastRelief As Long = 0
            ' The relief with the highest JobCostLedgerId counts as the latest, so the cut-off
            ' depends on ids rather than dates, and the order of the list does not matter.
            For Each e As JobCostLedgerEntry In entries
                If String.Equals(e.MovementType, "InvoiceRelief", StringComparison.Ordinal) _
                   AndAlso e.JobCostLedgerId > lastRelief Then
                    lastRelief = e.JobCostLedgerId
                End If
            Next
            If lastRelief = 0 Then Continue For   ' never relieved -> not an orphan

            Dim tailResidual As Decimal = 0
            Dim tailCharges As Integer = 0
            ' Only rows with a higher id than the latest relief are counted. Example: ids 10
            ' (charge 100), 12 (InvoiceRelief -100), 15 (charge 40) and 16 (charge 20) give
            ' lastRelief 12, tailResidual 60 and tailCharges 2.
            For Each e As JobCostLedgerEntry In entries
                If e.JobCostLedgerId > lastRelief Then
                    tailResidual += e.Amount
                    ' Negative tail rows lower the residual but are not counted, so
                    ' PostReliefCharges counts positive postings only.
                    If e.Amount > 0 Then tailCharges += 1
                End If
            Next
            ' A tail netting to zero or less yields no finding, for instance when later
            ' credits equal the later charges.
            If tailResidual > 0 Then
                result.Add(New OrphanFinding With {
                    .JobCardId = jobId,
                    .Residual = tailResidual,
                    .PostReliefCharges = tailCharges})
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Books the corrective contra for every orphan found by
    ''' <see cref="Scan"/> -- one audited <c>WriteOff</c> movement per
    ''' offending card -- and returns the findings actually repaired.
    ''' Idempotent: a card already written off no longer carries a
    ''' positive post-relief tail, so it is not returned (and no duplicate
    ''' contra is posted) on a re-run.
    ''' </summary>
    Public Function Repair(actorUserId As Long?, actorName As String) As List(Of OrphanFinding)
        ' Repair rescans instead of taking findings from its caller, so each amount posted is
        ' the residual computed from the ledger at this moment.
        Dim findings As List(Of OrphanFinding) = Scan()
        For Each f As OrphanFinding In findings
            Dim jobId As Long = f.JobCardId
            Dim amt As Decimal = f.Residual
            ' Each card is posted through its own RunInTransaction call. jobId and amt are
            ' copied into locals before the lambda captures them.
            _db.RunInTransaction(Sub(conn, tx)
                                     _cost.PostWriteOff(conn, tx, jobId, amt,
                                                        RepairReason, actorUserId, actorName)
                                 End Sub)
            ' The audit row is written after RunInTransaction returns, outside it. A null
            ' actor name is recorded as "system", and the amount is formatted with F2.
            _audit.Write("Update", If(actorName, "system"), actorUserId, "JobCard", jobId,
                         "W-4 corrective contra: wrote off " & amt.ToString("F2") &
                         " of post-invoice WIP (" & f.PostReliefCharges & " charge(s) booked after relief)",
                         Nothing, Nothing)
        Next
        Return findings
    End Function

End Class

''' <summary>
''' W-4 one-shot repair CLI. Not a permanent service surface -- a
''' `--repair-wip` command-line mode that scans a DATABASE TARGET for
''' orphaned post-invoice-relief WIP and, with `--apply`, books the
''' permanent corrective contra for each. Idempotent.
''' <para>Database targets: a SQL Server connection string (contains "=")
''' or a SQLite file path. Run with:
'''   --repair-wip --target &lt;conn&gt;   (dry run)
'''   --repair-wip --target &lt;conn&gt; --apply</para>
''' <para>Exit codes: 0 ok / nothing to do / dry-run / applied,
''' 2 target unopenable or usage error.</para>
''' </summary>
Public NotInheritable Class WipRepairCli

    Public Shared Function Run(args As String()) As Integer
        ' Flags are matched case-insensitively; --key is optional and is only handed to the
        ' SQLite provider.
        Dim target As String = ArgValue(args, "--target")
        Dim key As String = ArgValue(args, "--key")
        ' --apply is a bare switch that can appear anywhere in args; without it the run only
        ' reports.
        Dim apply As Boolean = args.Any(Function(a) String.Equals(a, "--apply", StringComparison.OrdinalIgnoreCase))
        If String.IsNullOrWhiteSpace(target) Then
            Console.WriteLine("usage: --repair-wip --target <sqlite .db | sql server CS> [--key <k>] [--apply]")
            Return 2
        End If
        Dim provider As IDbProvider
        Try
            ' Any "=" in the target selects SQL Server, so a file path containing "=" is also
            ' treated as a connection string.
            If target.Contains("=") Then
                provider = New SqlServerProvider(target)
            Else
                provider = New SQLiteProvider(target, key)
            End If
            ' The count only proves the target opens and has tblJobCards; its result is
            ' discarded, and any exception while creating or probing the provider maps to exit
            ' code 2.
            provider.ExecuteScalar("SELECT COUNT(*) FROM tblJobCards", New Object() {})
        Catch ex As Exception
            Console.WriteLine("error: cannot open target -- " & ex.Message)
            Return 2
        End Try

        Dim repair As New WipRepairService(provider)
        ' This scan drives both the printed report and the dry-run decision; Repair performs
        ' its own scan when applying.
        Dim findings As List(Of WipRepairService.OrphanFinding) = repair.Scan()
        If findings.Count = 0 Then
            Console.WriteLine("W-4 WIP repair: no orphaned post-invoice charges found -- corpus is clean.")
            Return 0
        End If

        ' The total adds up the residuals listed, which matches what Repair posts only if the
        ' ledger does not change between the two scans.
        Dim total As Decimal = 0D
        Console.WriteLine("W-4 WIP repair: " & findings.Count & _
                          " job(s) carry charges booked after invoice relief:")
        For Each f As WipRepairService.OrphanFinding In findings
            total += f.Residual
            Console.WriteLine("  job #" & f.JobCardId & "  residual " & f.Residual.ToString("F2") &
                              "  (" & f.PostReliefCharges & " post-relief charge(s))")
        Next
        Console.WriteLine("  total orphaned WIP: " & total.ToString("F2"))

        If Not apply Then
            Console.WriteLine("DRY RUN -- nothing changed. Re-run with --apply to book the corrective contras.")
            Return 0
        End If

        ' The user id is Nothing and the actor name is a fixed label, so the audit rows name
        ' the tool. The list Repair returns is not printed.
        repair.Repair(Nothing, "W-4 repair tool")
        Console.WriteLine("APPLIED -- corrective WriteOff contras booked (audited). A re-scan should now be clean.")
        Return 0
    End Function

    Private Shared Function ArgValue(args As String(), flag As String) As String
        ' The loop stops one short of the end because a flag needs a following value:
        ' {"--target", "a.db"} returns "a.db", a trailing "--target" yields Nothing, and an
        ' empty array skips the loop.
        For i As Integer = 0 To args.Length - 2
            If String.Equals(args(i), flag, StringComparison.OrdinalIgnoreCase) Then
                Return args(i + 1)
            End If
        Next
        Return Nothing
    End Function

End Class
