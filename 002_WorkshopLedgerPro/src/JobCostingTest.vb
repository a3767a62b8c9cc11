''' <summary>Sprint 1.6: the append-only job-cost ledger and its service -- WIP, then relief.</summary>
''' <remarks>
''' <para>
''' Proves the module scaffolding end to end on a real schema, without any inventory stock in play:
''' the expense posts are called directly here; this suite only proves that WIP ACCUMULATES on one
''' ledger. The relief and write-off calls are exercised the same way, and the write-off's mandatory
''' reason is proven. The total-WIP query must reconcile to the ledger, <c>RecomputeFromSources</c>
''' is proven the (zero) scaffold sum, and the ledger repository must be append-only -- asserted
''' through the type's public surface.
''' </para>
''' </remarks>
Public NotInheritable Class JobCostingTest
    Inherits TestSuiteBase

    Public Overrides ReadOnly Property Name As String
        Get
            Return "JobCosting"
        End Get
    End Property

    ''' <summary>
    ''' This is one long sequence on job B, and each balance check depends on the movements
    ''' before it, so the steps cannot be reordered. Job A never gets a movement and serves as
    ''' the bare reference.
    ''' </summary>
    Protected Overrides Sub RunChecks(provider As IDbProvider)
        Dim actorId As Long

        ' Migrations run first because every repository and service below needs the schema.
        Call New MigrationRunner(provider, Nothing).Run()
        ' The new user's id is used as the actor on every posting that follows.
        actorId = (New SecurityService(provider)).CreateUser("wipactor", "Pass-1234", "WIP Actor", "Owner", False).UserId

        Dim costs As New JobCostService(provider)
        ' Each job gets its own customer and vehicle, with distinct plates.
        Dim jobA As Long = SeedJob(provider, actorId, "WIP Owner A", "WIPA01AA")
        Dim jobB As Long = SeedJob(provider, actorId, "WIP Owner B", "WIPB01AA")

        ' ---- WIP accumulation on the job's job-ledger account --------------------------------
        Check(costs.GetJobBalance(jobA) = 0D, "a fresh job has zero WIP balance")
        ' With no ledger rows at all, total WIP must still read as exactly zero.
        Check(costs.GetTotalWip() = 0D, "total WIP is zero before any movement")

        ' The expense is posted on the connection and transaction that RunInTransaction
        ' supplies, so it commits only when the lambda returns normally.
        provider.RunInTransaction(Sub(conn, tx)
                                      costs.PostJobExpense(conn, tx, jobB, 5000D,
                                                           Nothing, actorId, "Manager")
                                  End Sub)
        Check(costs.GetJobBalance(jobB) = 5000D, "PostJobExpense +5000 -> job WIP balance 5000")

        provider.RunInTransaction(Sub(conn, tx)
                                      costs.PostJobExpense(conn, tx, jobB, 2500D,
                                                           Nothing, actorId, "Manager")
                                  End Sub)
        ' 5000 + 2500 = 7500: the second posting adds a row rather than replacing the first.
        Check(costs.GetJobBalance(jobB) = 7500D, "a second +2500 accumulates -> 7500")
        ' Job A is still 0, so the total equals job B's 7500.
        Check(costs.GetTotalWip() = 7500D, "total WIP = the sum across jobs (A=0, B=7500)")

        ' ---- atomicity: a thrown transaction writes nothing ----------------------------------
        Try
            provider.RunInTransaction(Sub(conn, tx)
                                          costs.PostJobExpense(conn, tx, jobB, 999D,
                                                               Nothing, actorId, "Manager")
                                          ' Throwing after the post means a 999 row was
                                          ' written inside the transaction, and the check
                                          ' below shows it was undone with it. Only
                                          ' InvalidOperationException is caught, so the
                                          ' exception must reach this Catch as that type.
                                          Throw New InvalidOperationException("forced rollback")
                                      End Sub)
        Catch ex As InvalidOperationException
            ' expected: the rollback.
        End Try
        ' The balance is still 7500, not 8499.
        Check(costs.GetJobBalance(jobB) = 7500D, "a rolled-back transaction writes no WIP row (ledger rides the caller's tx)")

        ' ---- relief relieves WIP; write-off relieves WIP with a reason ------------------------
        Dim wip As Decimal = costs.GetJobBalance(jobB)
        ' Relief is posted for the full current balance of 7500, with 4242 as its source id.
        ' The balance then falls to 0, so relief moves WIP in the opposite direction to an
        ' expense.
        provider.RunInTransaction(Sub(conn, tx)
                                      costs.PostInvoiceRelief(conn, tx, jobB, wip,
                                                              4242L, actorId, "Manager")
                                  End Sub)
        Check(costs.GetJobBalance(jobB) = 0D, "PostInvoiceRelief -balance drives the job WIP to 0")
        ' Both jobs are now at 0, so the total returns to 0.
        Check(costs.GetTotalWip() = 0D, "relieved + bare jobs -> total WIP back to 0")

        provider.RunInTransaction(Sub(conn, tx)
                                      costs.PostJobExpense(conn, tx, jobB, 300D,
                                                           Nothing, actorId, "Manager")
                                  End Sub)
        ' The reason here is whitespace only and must count as no reason. The check passes
        ' when the call throws out of RunInTransaction, and no row survives it.
        Check(ThrowsArg(Sub()
                            provider.RunInTransaction(Sub(conn, tx)
                                                          costs.PostWriteOff(conn, tx, jobB, 300D,
                                                                             "  ", actorId,
                                                                             "Manager")
                                                      End Sub)
                        End Sub), "a write-off with no reason is rejected")
        provider.RunInTransaction(Sub(conn, tx)
                                      costs.PostWriteOff(conn, tx, jobB, 300D,
                                                         "Goodwill write-off", actorId,
                                                         "Manager")
                                  End Sub)
        ' The 300 expense followed by the 300 write-off leaves a balance of 0.
        Check(costs.GetJobBalance(jobB) = 0D, "PostWriteOff -residual (reason given) drives the job WIP to 0")

        ' ---- the ledger itself: rows, append, and the D4 primitives ---------------------------
        Dim rows As List(Of JobCostLedgerEntry) = New JobCostLedgerRepository(provider).GetByJob(jobB)
        ' Rows are read straight from the repository rather than through the service, so this
        ' count covers only committed rows.
        Check(rows.Count = 5, "every committed movement is a row (3 expense + 1 relief + 1 write-off = 5; the 2 rolled-back posts left none)")
        Check(rows.Exists(Function(e) e.MovementType = "InvoiceRelief" AndAlso e.SourceId.HasValue AndAlso e.SourceId.Value = 4242L),
              "the invoice-relief row carries SourceId = InvoiceId (4242)")
        Check(rows.Exists(Function(e) e.MovementType = "WriteOff" AndAlso e.Reason = "Goodwill write-off" _
                                      AndAlso e.ActorName = "Manager"),
              "the write-off row carries its mandatory reason + actor")

        ' RecomputeFromSources returns 0 - unwired modules -, and the reconcile predicate holds.
        Check(costs.RecomputeFromSources(jobA) = 0D, "RecomputeFromSources is 0 for a job with no wired sources (Sprint 1.6 scaffold)")
        ' For job A, both sides are zero: the ledger has no rows and RecomputeFromSources
        ' returns 0, so consistency here means 0 = 0.
        Check(costs.IsJobConsistent(jobA), "A5.3: a bare job's ledger balance equals its source-recomputed balance")

        ' ---- append-only, enforced on the type's public surface ------------------------------
        Dim repoType As Type = GetType(JobCostLedgerRepository)
        ' Prefixes are matched case-insensitively with StartsWith, so Set also catches the
        ' set_ accessor of any public writable property.
        Dim forbidden() As String = {"Update", "Delete", "Remove", "Edit", "Modify", "Set"}
        Dim truculent As Boolean = False
        ' DeclaredOnly skips inherited members such as those from Object, and Instance leaves
        ' out Shared methods. Only the repository's own public instance methods are scanned.
        For Each m As Reflection.MethodInfo In repoType.GetMethods(Reflection.BindingFlags.DeclaredOnly Or
                                                                   Reflection.BindingFlags.Public Or
                                                                   Reflection.BindingFlags.Instance)
            For Each f As String In forbidden
                If m.Name.StartsWith(f, StringComparison.OrdinalIgnoreCase) Then truculent = True
            Next
        Next
        Check(Not truculent, "append-only: JobCostLedgerRepository exposes NO Update/Delete/Remove/Edit method")
        ' GetMethod by name alone throws AmbiguousMatchException when Insert is overloaded, so
        ' this check needs exactly one public Insert.
        Check(repoType.GetMethod("Insert") IsNot Nothing, "append-only: the repository exposes Insert (the only write path)")
    End Sub

    ''' <summary>
    ''' Builds the chain a job needs: a customer, then a vehicle owned by that customer, then
    ''' the job card. The id CreateJob returns is the one every posting uses.
    ''' </summary>
    Private Shared Function SeedJob(provider As IDbProvider, actorId As Long, ownerName As String,
                                    plate As String) As Long
        Dim customerId As Long = (New CustomerRepository(provider)).Insert(
            New Customer() With {.FullName = ownerName, .PhoneNumber = "08010000000", .CustomerType = "Individual"})
        Dim vehicleId As Long = (New VehicleRepository(provider)).Insert(
            New Vehicle() With {.CustomerId = customerId, .PlateNumber = plate})

        Return (New JobCardService(provider)).CreateJob(
            New JobCard() With {.CustomerId = customerId, .VehicleId = vehicleId,
                                .CustomerComplaint = "WIP costing", .Priority = "Normal"}, actorId, "Front Desk")
    End Function

    ''' <summary>
    ''' The action runs inline; True means it threw an ArgumentException, False means it did not.
    ''' </summary>
    Private Shared Function ThrowsArg(action As Action) As Boolean
        Try
            action()
            Return False
        Catch ex As ArgumentException
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
