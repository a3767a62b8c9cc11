Option Strict On
Option Explicit On

''' <summary>
''' Money-integrity: WIP that accrues in kobo must clear to exactly zero on invoice, so the job
''' closes cleanly with no write-off. Labour is recorded at a non-whole-naira figure and materials
''' are issued at a weighted-average unit cost built from two receipts at different costs, so any
''' rounding between accrual and invoice would leave a measurable residual. Asserts:
''' (a) WIP has accrued on the job before the invoice; and
''' (b) immediately after the invoice the job WIP balance is exactly zero, and the job then walks
'''     forward to Closed.
''' Runs through the real services against a real migrated SQLite store — no mocks.
''' </summary>
Public NotInheritable Class WipCloseRoundingTest
    Inherits TestSuiteBase

    ''' <summary>
    ''' The name returned here identifies this suite among the TestSuiteBase runs, so it should
    ''' stay unique across suites.
    ''' </summary>
    Public Overrides ReadOnly Property Name As String
        Get
            Return "WipCloseRounding"
        End Get
    End Property

    Protected Overrides Sub RunChecks(ByVal provider As IDbProvider)
        ' Migrations must run first, because every repository and service below reads and
        ' writes the tables they create on this provider.
        Dim mr As New MigrationRunner(provider, Nothing) : mr.Run()
        ' The new Owner's UserId becomes the actor for every audited service call in this
        ' test, so the user must exist before any stock, job or expense posting.
        Dim u As Long = (New SecurityService(provider)).CreateUser("wipround", "Pass-1234", "WIP Round", "Owner", False).UserId

        ' A part whose weighted-average unit cost ends up as a fractional kobo figure.
        Dim itemId As Long = (New InventoryItemRepository(provider)).Insert( _
            New InventoryItem With {.ItemName = "Fractional part", .UnitOfMeasure = "each", .SellingPrice = 200D, .IsActive = True})
        ' One InventoryService instance is reused for both receipts and the later issue, so
        ' all three movements go through the same service path.
        Dim inv As New InventoryService(provider)
        ' Two receipts at different costs -> a fractional weighted-average unit cost.
        inv.Receive(New StockReceipt With {.Lines = New List(Of StockReceiptLine) From {New StockReceiptLine With {.InventoryItemId = itemId, .Quantity = 3D, .UnitCost = 100D}}}, u, "WIP Round")
        ' With a quantity-weighted average, (3 × 100 + 4 × 50) / 7 = 500 / 7 ≈ 71.428571… per
        ' unit. That figure has no exact kobo representation, so issuing 3 units gives about
        ' 214.2857 of material cost.
        inv.Receive(New StockReceipt With {.Lines = New List(Of StockReceiptLine) From {New StockReceiptLine With {.InventoryItemId = itemId, .Quantity = 4D, .UnitCost = 50D}}}, u, "WIP Round")

        ' The customer and vehicle rows are prerequisites for the job card; the job links to
        ' both ids.
        Dim custId As Long = (New CustomerRepository(provider)).Insert( _
            New Customer With {.FullName = "Fractions Ltd", .PhoneNumber = "08030000001", .CustomerType = "Individual"})
        Dim vehId As Long = (New VehicleRepository(provider)).Insert( _
            New Vehicle With {.CustomerId = custId, .PlateNumber = "FRC-111-AA", .Make = "Toyota", .Model = "Corolla"})
        Dim jobs As New JobCardService(provider)
        ' The returned JobCardId ties the expense, the stock issue, the invoice and the status
        ' walk together.
        Dim jobId As Long = jobs.CreateJob(New JobCard With {.CustomerId = custId, .VehicleId = vehId, .CustomerComplaint = "fractional WIP", .Priority = "Normal"}, u, "WIP Round")

        ' Labour at a non-whole-naira figure so the accrual carries kobo ...
        Dim exp As New ExpenseService(provider)
        ' The 1000.01 keeps a single kobo in the labour accrual, so the total WIP is not a
        ' whole-naira amount even before the fractional material cost is added.
        exp.Record(New Expense With {.JobCardId = jobId, .Amount = 1000.01D, .Category = "LabourCost", .Description = "Labour", .PaymentMethod = "Cash", .PaidToName = "Workshop"}, u, "WIP Round")
        ' ... and materials issued at the fractional weighted-average unit cost (qty 3).
        inv.IssueToJob(New StockIssue With {.JobCardId = jobId, .IssuedToName = "Tech", .Lines = New List(Of StockIssueLine) From {New StockIssueLine With {.InventoryItemId = itemId, .Quantity = 3D}}}, u, "WIP Round")

        ' GetJobBalance is read both before and after invoicing, so the test compares one
        ' job's WIP across that single event.
        Dim jc As New JobCostService(provider)
        ' There IS WIP at hand before the invoice.
        Check(jc.GetJobBalance(jobId) > 0D, "WIP accrued before invoice (fractional-kobo balance)")

        ' INVOICE the job: the accrued WIP must be relieved.
        Dim invSvc As New InvoiceService(provider)
        ' The invoice price of 1500 is independent of the accrued cost. The check that follows
        ' tests only that WIP relief matches the accrual, not how much profit the invoice
        ' makes.
        invSvc.CreateFromJob(New Invoice With {.JobCardId = jobId, .CustomerId = custId}, _
            New List(Of InvoiceLine) From {New InvoiceLine With {.LineType = "Labour", .Description = "Work", .Quantity = 1D, .UnitPrice = 1500D}}, u, "WIP Round")

        ' Decimal equality is exact, so a residual of even 0.0001 left by rounding the accrual
        ' or the relief fails this check.
        Check(jc.GetJobBalance(jobId) = 0D, "WIP relieved to EXACTLY zero after invoice (no rounding residual)")

        ' CLOSE the job cleanly — no write-off will be needed.
        WalkToClosed(jobs, provider, jobId, u)
        ' The status is read straight from tblJobCards rather than through the service, so it
        ' reflects what was actually persisted.
        Dim status As String = Convert.ToString(provider.ExecuteScalar("SELECT CurrentStatus FROM tblJobCards WHERE JobCardId = @a", jobId))
        Check(String.Equals(status, "Closed", StringComparison.Ordinal), "job closes cleanly (no write-off needed) with residual-free WIP")
    End Sub

    ''' <summary>Drive the FSM forward (skipping Cancelled) until the job is Closed, at most 20 steps.</summary>
    Private Shared Sub WalkToClosed(ByVal jobs As JobCardService, ByVal provider As IDbProvider, ByVal jobId As Long, ByVal actorId As Long)
        ' The walk is capped at 20 iterations so a transition cycle cannot loop forever. If
        ' Closed is not reached within the cap, the loop just ends and the status check in
        ' RunChecks fails.
        For i = 0 To 19
            ' The current status is re-read from the database on every pass, because each
            ' ChangeStatus call below persists a new state.
            Dim s As String = Convert.ToString(provider.ExecuteScalar("SELECT CurrentStatus FROM tblJobCards WHERE JobCardId = @a", jobId))
            If String.Equals(s, "Closed", StringComparison.Ordinal) Then
                Exit For
            End If
            Dim nextState As String = Nothing
            ' The first allowed successor that is not Cancelled is taken, so the order of
            ' AllowedTransitions decides which path the job walks to Closed.
            For Each nxt As String In JobCardService.AllowedTransitions(s)
                If Not String.Equals(nxt, "Cancelled", StringComparison.Ordinal) Then
                    nextState = nxt
                    Exit For
                End If
            Next
            ' A state with no non-Cancelled successor ends the walk early, leaving whatever
            ' status the job is in for the final check to judge.
            If nextState Is Nothing Then
                Exit For
            End If
            ' Any exception from an invalid transition propagates out of the walk and aborts
            ' the suite.
            jobs.ChangeStatus(jobId, nextState, actorId, "WIP Round", Nothing, Nothing)
        Next
    End Sub

End Class
