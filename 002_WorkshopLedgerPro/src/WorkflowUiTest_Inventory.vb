Imports WorkshopLedgerPro.Data

''' <summary>
''' Calibration E (Round 3) - the inventory and stock journey driven end to
''' end through the REAL forms (frmInventoryItemEdit / frmStockReceive /
''' frmStockIssue / frmPartReturn / frmStockAdjust / frmInventory /
''' frmLowStock), each constructed privately against an isolated, ledger-
''' migrated staging database. The ui-walk pilot, scaled up: every inventory
''' method is exercised the way the owner reaches it (M-ws-3).
'''
''' NO siphon (finding-26, Calibration F): stock is the owner's own physical
''' parts and value has never flowed here - the Ui Inventory recon verified
''' there is no payment carrier, no fee, no reversal leg. The AUDITOR names
''' that absence POSITIVELY per case ("found clean: no carrier, no fee").
'''
''' INV-001..008 are cited POSITIVELY on THIS path. Three throughline
''' sweeps staff every form: the lawfully-disabled dissolve (Primer 3b),
''' an indicator assertion per form (Primer 3a), and the interruption walk
''' on the issue (W-2) and the return (F-1).
''' </summary>
Public NotInheritable Class WorkflowUiTest_Inventory
    Inherits TestSuiteBase

    Public Overrides ReadOnly Property Name As String
        Get
            Return "WorkflowUiInventory"
        End Get
    End Property

    ''' <summary>
    ''' Runs as one long sequence in which every step depends on the state left by the steps before
    ''' it. The Alternator's on-hand goes 20, 17, 18, 18, 17, and the widget's goes 5 then 3. Moving
    ''' or removing any step changes the expected quantities that later checks read. Each form is
    ''' created, shown hidden, driven through its Test hooks and disposed in a Finally, so a failed
    ''' check never leaves a window open.
    ''' </summary>
    Protected Overrides Sub RunChecks(ByVal provider As IDbProvider)
        ' Migrations run before any repository or service is created, because every insert below
        ' needs the migrated schema in the scratch database.
        Call New MigrationRunner(provider, Nothing).Run()
        Dim security As New SecurityService(provider)
        ' The account is created with the Owner role. Its UserId comes back as a nullable Long,
        ' and SeedJob later takes .Value, so this call must yield an id.
        Dim owner As AppUser = security.CreateUser("wfinvowner", "Pass-1234", "WF Inv Owner", "Owner", False)
        Dim ownerId As Long? = owner.UserId
        Dim ownerName As String = owner.FullName
        ' One Owner guard is built here and passed to every form below, so all forms see the same
        ' feature set and permissions.
        Dim guard As WorkshopLedgerPro.Licensing.AccessGuard = GuardFor(provider, "Owner")

        ' Owner-entered supplier (the Ladipo provenance - IT's Preview #2
        ' case); the form dropdown reads whatever is active.
        Dim suppliers As New SupplierRepository(provider)
        ' The supplier is inserted before any editor opens, so an editor populating its source
        ' list from active suppliers can offer the Market value "Ladipo" that TestSource sets
        ' below.
        Dim ladipoId As Long = suppliers.Insert(New Supplier With {.SupplierName = "Ladipo Parts", .Market = "Ladipo"})

        ' One job is seeded for the whole run. Every issue and return below targets this jobId, so
        ' the job's parts view builds up lines across the run.
        Dim jobId As Long = SeedJob(provider, ownerId.Value, "WF Inv Customer", "WFINV01A")

        ' -- INV-001: the inventory item is created through the real form --
        Dim editor As New frmInventoryItemEdit(provider, guard, 0, Nothing, Nothing)
        ' The editor opens with item id 0 and no user, as a new-item editor. The reorder edit
        ' further down passes itemId instead, to reopen the same record.
        ShowHidden(editor)
        Dim itemId As Long
        Try
            editor.TestName = "Alternator"
            editor.TestCode = "ALT-900"
            editor.TestSupplierPart = "BOSCH-0986"
            editor.TestCondition = "Tokunbo"
            editor.TestSource = "Ladipo"
            ' Price and warranty are set as strings, the way they would be typed into the text
            ' boxes, so the form's own parsing is exercised.
            editor.TestPrice = "45000"
            editor.TestWarranty = "90"
            editor.TestSave()
            ' SavedItemId becomes the key for every later step. The duplicate case below relies on
            ' it staying 0 when the save is refused.
            itemId = editor.SavedItemId
            Check(itemId > 0, "INV-001: the inventory item is created through the form")
            ' The item is read back through the repository rather than from the form's fields, so
            ' these checks show what actually reached the database.
            Dim item As InventoryItem = (New InventoryItemRepository(provider)).GetById(itemId)
            Check(item.WarrantyDays = 90, "INV-001: the warranty-days field persists (90)")
            Check(item.PartCondition = "Tokunbo" AndAlso item.PartSource = "Ladipo",
                  "INV-001: provenance (Tokunbo / Ladipo) persists")
            Check(item.ItemCode = "ALT-900",
                  "[D-57] Part B: the owner-edited item code persists")
            Check(item.SupplierPartNumber = "BOSCH-0986",
                  "[D-57] Part B: the supplier part number persists")
        Finally
            editor.Dispose()
        End Try

        ' -- [D-57] Part B: the code collision - a case-insensitive -------
        '    duplicate of the ACTIVE code is refused with the named error,
        '    never an index-exception toast (the disposition point 3). -----
        Dim dup As New frmInventoryItemEdit(provider, guard, 0, ownerId, ownerName)
        ' This second new-item editor does receive the owner's id and name, unlike the first one.
        ShowHidden(dup)
        Try
            dup.TestName = "Clone"
            ' "alt-900" differs from the saved "ALT-900" only by case, so only a case-insensitive
            ' comparison can treat the two as the same code.
            dup.TestCode = "alt-900" ' same code, different case
            dup.TestPrice = "1"
            dup.TestSave()
            ' A refusal is detected in two ways: no id is produced, and the inline error text is
            ' not empty.
            Check(dup.SavedItemId = 0,
                  "[D-57] Part B: a case-insensitive duplicate item code is refused")
            Check(dup.TestError.Length > 0,
                  "[D-57] Part B: the code collision surfaces inline")
        Finally
            dup.Dispose()
        End Try

        ' -- [D-57] Part B: the picker finds the item by name, code and --
        '    supplier part number (salesperson reads the part number). ----
        For Each needle As String In {"ALT-900", "Alternat", "BOSCH"}
            ' Each needle hits a different field: the item code, a name prefix and a supplier
            ' part-number prefix. A fresh picker per needle means no search state carries between
            ' them.
            Dim picker As New frmPartPicker(provider)
            ShowHidden(picker)
            Try
                picker.TestSearch(needle)
                Check(picker.TestResultCount >= 1,
                      "[D-57] Part B: the picker finds the item searching '" & needle & "'")
                ' At this point the Alternator is the only item in the database, because the
                ' duplicate was refused and the widget comes later. So the first result has to be
                ' itemId.
                Check(picker.TestPickFirst() = itemId,
                      "[D-57] Part B: picking the first result returns the item ('" & needle & "')")
            Finally
                picker.Dispose()
            End Try
        Next

        ' -- INV-002: two receipts (10 @ ₦100, then 10 @ ₦200) through the --
        '    form commit correctly: on-hand 20, cost recosts to ₦150. -------
        Dim rcv1 As New frmStockReceive(provider, guard, ownerId, ownerName)
        ShowHidden(rcv1)
        Try
            ' This receives quantity 10 at unit cost 100. Each receipt uses its own form instance,
            ' so the two commits are independent postings.
            rcv1.TestReceiveOne(1, itemId, 10D, 100D)
            Check(rcv1.TestReceived, "INV-002: first receipt (10 @ ₦100) commits through the form")
        Finally
            rcv1.Dispose()
        End Try
        ' The second receipt adds 10 more at 200, making the totals 20 units costing 3000.
        Dim rcv2 As New frmStockReceive(provider, guard, ownerId, ownerName)
        ShowHidden(rcv2)
        Try
            rcv2.TestReceiveOne(1, itemId, 10D, 200D)
            Check(rcv2.TestReceived, "INV-002: second receipt (10 @ ₦200) commits through the form")
        Finally
            rcv2.Dispose()
        End Try

        ' 10 + 10 received gives 20 on hand, with nothing issued yet.
        Check(QoH(provider, itemId) = 20D, "INV-002: on-hand is 20 after the two receipts")
        ' The comparison is exact Decimal equality. 3000 divided by 20 comes out exactly 150, so
        ' if these receipt figures change, the expected average must be recomputed.
        Check(AvgCost(provider, itemId) = 150D,
              "INV-002: the moving-average cost recosts to ₦150 ((10*100 + 10*200)/20)")

        ' -- XFM-002: issue parts to the open job through the form, and -----
        '    the JOB's Parts & Materials view refreshes (lines + WIP). -----
        Dim parts As New frmJobParts(provider, guard, jobId, ownerId, ownerName)
        ' This instance only records the empty baseline and is then disposed. A fresh instance
        ' later reads the state after the issue.
        ShowHidden(parts)
        Try
            Check(parts.TestPartsCount = 0, "XFM-002: the job's parts view starts empty")
        Finally
            parts.Dispose()
        End Try

        Dim issue1 As New frmStockIssue(provider, guard, jobId, ownerId, ownerName)
        ShowHidden(issue1)
        Try
            ' Both lines pick the same item. The second AddLine passes True to mark it
            ' customer-supplied, and a single TestIssue then posts both lines.
            issue1.TestPickItem(itemId)
            issue1.TestAddLine(3D, False)
            ' A Customer-Supplied line (post-journal-void) becomes its own
            ' unpriced line on the receipt and draws no stock.
            issue1.TestPickItem(itemId)
            issue1.TestAddLine(1D, True)
            issue1.TestIssue()
            Check(issue1.TestIssuedId > 0, "INV-003: parts are issued to the job through the form")
        Finally
            issue1.Dispose()
        End Try

        ' 20 − 3 = 17. The one customer-supplied unit leaves on-hand untouched.
        Check(QoH(provider, itemId) = 17D,
              "INV-003/007: stock falls by 3 only (the customer-supplied unit does not touch stock)")

        Dim parts2 As New frmJobParts(provider, guard, jobId, ownerId, ownerName)
        ShowHidden(parts2)
        Try
            ' The two lines counted are the stocked 3-unit line and the customer-supplied 1-unit
            ' line from the same issue.
            Check(parts2.TestPartsCount = 2,
                  "XFM-002: the job's parts view refreshes to show the two issued lines")
            Check(parts2.TestWipText.IndexOf("WIP", System.StringComparison.Ordinal) >= 0,
                  "XFM-002: the job's WIP is displayed on the parts view")
        Finally
            parts2.Dispose()
        End Try

        ' -- INV-004: issuing MORE than on-hand is refused --------------
        Dim overdraw As New frmStockIssue(provider, guard, jobId, ownerId, ownerName)
        ShowHidden(overdraw)
        Try
            overdraw.TestPickItem(itemId)
            ' The request of 100 is far above the 17 on hand, so the refusal path is certain.
            overdraw.TestAddLine(100D, False)
            overdraw.TestIssue()
            Check(overdraw.TestIssuedId = 0,
                  "INV-004: issuing more than on-hand is refused")
            Check(overdraw.TestError.Length > 0, "INV-004: the negative-stock refusal surfaces inline")
        Finally
            overdraw.Dispose()
        End Try
        ' On-hand is still 17, showing the refused issue wrote no partial movement.
        Check(QoH(provider, itemId) = 17D, "INV-004: stock is unchanged after the refused over-issue")

        ' -- W-3 / W-2 (+ R-3 unpriced, R-4): an over-issue now rides as a -
        '    LINE inside a 2-line batch - one short line posts NOTHING and
        '    reports recoverably, the offending line is removable in place,
        '    the remaining valid line issues cleanly, and the banner names
        '    the available quantity (not an unreachable negative). ----------
        Dim thingId As Long = (New InventoryService(provider)).SaveItem( _
            New InventoryItem With {.ItemName = "W3 Widget", .ItemCode = "W3-1", _
                                    .SellingPrice = 100D, .PartCondition = "New"}, ownerId, ownerName)
        ' The widget is created and stocked through InventoryService directly, not through the
        ' forms. It gets 5 units at cost 50, which keeps the batch cases apart from the
        ' Alternator's counts.
        Call New InventoryService(provider).Receive( _
            New StockReceipt With {.ReceiptDate = DateTime.UtcNow.ToString("o"), _
                .Lines = New System.Collections.Generic.List(Of StockReceiptLine) From { _
                    New StockReceiptLine With {.InventoryItemId = thingId, .Quantity = 5D, .UnitCost = 50D}}}, _
            ownerId, ownerName)
        Dim multiIssue As New frmStockIssue(provider, guard, jobId, ownerId, ownerName)
        ShowHidden(multiIssue)
        Try
            multiIssue.TestInit()
            ' Line 1 is valid (fits); line 2 (from the in-place picker, R-4)
            ' asks for more than the 3 left -> the stage-time bound-check
            ' refuses the whole batch, wrote nothing, and stays recoverable.
            multiIssue.TestPickItem(thingId)
            ' Both lines draw on the same 5 units. The first line's 2 fits on its own, but the
            ' second line's 99 does not, so the batch as a whole is short.
            multiIssue.TestAddLine(2D, False)
            multiIssue.TestPickItem(thingId)
            multiIssue.TestAddLine(99D, False)
            multiIssue.TestIssue()
            Check(multiIssue.TestIssuedId = 0,
                  "W-3: an issue with a short line posts NOTHING (recoverable, not terminal)")
            ' The banner must contain the item name and the character "5". The second condition,
            ' written as Not … < 0, is the same test as IndexOf >= 0.
            Check(multiIssue.TestError.IndexOf("W3 Widget", System.StringComparison.Ordinal) >= 0 _
                  AndAlso Not multiIssue.TestError.IndexOf("5", System.StringComparison.Ordinal) < 0,
                  "W-2/W-3: the shortfall banner names the item and the available quantity (5)")
            ' Remove the offending line in place; the valid line issues cleanly.
            multiIssue.TestRemoveLine(1)
            ' Index 1 addresses the second line, the 99-unit one. Likewise, TestSetLineQty below
            ' uses index 0 for a form's first line.
            Check(multiIssue.TestLineCount = 1, "W-3: the offending line is removable in place")
            ' The issue is retried on the same form instance, showing that the refusal left the
            ' form usable rather than closed.
            multiIssue.TestIssue()
            Check(multiIssue.TestIssuedId > 0,
                  "W-3: after removing the short line, the remaining valid line issues cleanly")
        Finally
            multiIssue.Dispose()
        End Try
        ' 5 − 2 = 3. The removed 99-unit line drew nothing.
        Check(QoH(provider, thingId) = 3D,
              "W-3: only the valid 2-unit line drew stock (5 -> 3)")

        ' -- W-3 (in-place qty, REGRESSION of W-2/F-2): a too-large line is -
        '    refused with the available qty named; in-place editing the qty -
        '    down clears it; then it issues. --------------------------------
        Dim bigLine As New frmStockIssue(provider, guard, jobId, ownerId, ownerName)
        ShowHidden(bigLine)
        Try
            bigLine.TestInit()
            bigLine.TestPickItem(thingId)
            ' The request of 10 exceeds the widget's 3 remaining units.
            bigLine.TestAddLine(10D, False)
            bigLine.TestIssue()
            Check(bigLine.TestIssuedId = 0, "W-3: a too-large line is refused (recoverable)")
            ' This matches the literal wording "only 3", so changing the banner text breaks this
            ' check even if the quantity is right.
            Check(bigLine.TestError.IndexOf("only 3", System.StringComparison.Ordinal) >= 0,
                  "W-2/W-3: the banner names the available quantity (only 3)")
            ' Edit the qty in place (no rebuild) - the error clears and it issues.
            bigLine.TestSetLineQty(0, 3D)
            ' The banner is checked straight after the quantity edit, before any retry, so it has
            ' to clear on the edit itself.
            Check(bigLine.TestError.Length = 0,
                  "W-2: editing the qty clears the shortfall banner (a one-shot cue, not a sustained nag)")
            bigLine.TestIssue()
            ' Issuing exactly the available 3 leaves the widget at 0 on hand. No later check reads
            ' the widget's stock.
            Check(bigLine.TestIssuedId > 0,
                  "W-3: after reducing the qty in place, the line issues")
        Finally
            bigLine.Dispose()
        End Try

        ' =================================================================
        ' F-1 (Calibration I - the Calibration E liability, DISCHARGED at
        ' its source). Locate the WIRED qty-3 blue/Qty line issued above,
        ' which was never returned to (the return sweep below targets the
        ' Non-Stock line, a different line). It still shows Qty 3 / Returned
        ' 0 / Net 3; after ONE good restocked return the GRID DECREMENTS the
        ' Net to 2 (the pre-fix bug: it stayed 3), then after a defective
        ' return it accumulates to Returned 2 / Net 1. The stock math is
        ' proved on-form. This supersedes E's disposition-2 defer (the
        ' un-migrated surface).
        ' =================================================================
        Dim wiredLineId As Long = System.Convert.ToInt64( _
            provider.ExecuteScalar( _
                "SELECT StockIssueLineId FROM tblStockIssueLines " & _
                "WHERE IsCustomerSupplied = 0 ORDER BY StockIssueLineId", _
                New Object() {}))
        ' The line found is the lowest-id line that is not customer-supplied. That is issue1's
        ' 3-unit Alternator line, since it was posted before the widget issues and refused issues
        ' added no rows.
        Dim retForm As New frmPartReturn(provider, guard, wiredLineId, jobId, ownerId, ownerName)
        ShowHidden(retForm)
        Try
            ' This returns 1 unit in condition "Good", and the True argument asks for it to be
            ' restocked.
            retForm.TestReturn(1D, "Good", True)
            Check(retForm.TestReturned, "INV-005: a good part is returned through the form")
        Finally
            retForm.Dispose()
        End Try
        ' The restocked unit goes back on hand, 17 + 1 = 18.
        Check(QoH(provider, itemId) = 18D,
              "INV-005: a good, restocked return raises on-hand (17 -> 18)")

        ' F-1: the JOB grid now shows Returned + Net. After ONE good return
        ' the Net DECREMENTS to 2 (the pre-fix bug: the grid could not
        ' express it - the whole line vanished from Parts-Total-Out), while
        ' Issued still reports the FROZEN at-issue quantity (3, never
        ' decremented - [A-5] voidability intact).
        Dim partsR1 As New frmJobParts(provider, guard, jobId, ownerId, ownerName)
        ShowHidden(partsR1)
        Try
            ' Columns are looked up by header name, so renaming the Returned or Net header breaks
            ' these checks.
            Check(partsR1.TestColumns.Contains("Returned") AndAlso partsR1.TestColumns.Contains("Net"),
                  "F-1: the parts view shows Returned + Net columns (a partial return is legible, not inferred)")
            ' Cells are compared as text, so a display format such as "3.00" would fail these
            ' checks even if the quantity were correct.
            Check(partsR1.TestCellFor(wiredLineId, "Issued") = "3",
                  "F-1: Issued still shows the frozen at-issue quantity (3)")
            Check(partsR1.TestCellFor(wiredLineId, "Returned") = "1",
                  "F-1: Returned shows the 1 unit returned through the form")
            Check(partsR1.TestCellFor(wiredLineId, "Net") = "2",
                  "F-1: NET decrements to 2 after the return (the bug: it stayed 3)")
        Finally
            partsR1.Dispose()
        End Try

        ' A defective (non-restocked) return accumulates: the grid shows
        ' Returned = 2, Net = 1 (wear - no stock back).
        Dim retDefective As New frmPartReturn(provider, guard, wiredLineId, jobId, ownerId, ownerName)
        ShowHidden(retDefective)
        Try
            ' This returns one unit as "Defective" with restock False, so the unit leaves the job
            ' without going back to stock.
            retDefective.TestReturn(1D, "Defective", False)
            Check(retDefective.TestReturned, "INV-005: a defective part is returned through the form")
        Finally
            retDefective.Dispose()
        End Try
        ' On-hand stays 18 because nothing was restocked.
        Check(QoH(provider, itemId) = 18D, "INV-005: a defective (non-restocked) return does not change on-hand")

        Dim partsR2 As New frmJobParts(provider, guard, jobId, ownerId, ownerName)
        ShowHidden(partsR2)
        Try
            ' Returned is 1 + 1 = 2, and Net becomes 3 − 2 = 1, even though only one of the two
            ' units went back to stock.
            Check(partsR2.TestCellFor(wiredLineId, "Returned") = "2", _
                  "F-1: Returned accumulates both returns (good + defective)")
            Check(partsR2.TestCellFor(wiredLineId, "Net") = "1", _
                  "F-1: a defective (non-restocked) return also decrements Net")
        Finally
            partsR2.Dispose()
        End Try

        ' [A-5] append-only: the frozen at-issue quantity was never
        ' decremented - the net lives in the GRID's read.
        Check(System.Convert.ToDecimal( _
            provider.ExecuteScalar( _
                "SELECT Quantity FROM tblStockIssueLines WHERE StockIssueLineId = @a", _
                New Object() {wiredLineId})) = 3D, _
              "F-1: the at-issue line quantity is NOT decremented ([A-5] frozen record; net lives in the read)")
        ' Job consistency is checked after both return paths have posted against the same line.
        Check((New JobCostService(provider)).IsJobConsistent(jobId), _
              "F-1: A5.3 WIP integrity holds after the form-path returns")

        ' -- INV-006: a reasoned adjustment applies through the form --------
        Dim adjust As New frmStockAdjust(provider, guard, ownerId, ownerName)
        ShowHidden(adjust)
        Try
            ' The quantity is passed signed as −1 together with the "Decrease" direction and a
            ' reason text, taking on-hand from 18 to 17.
            adjust.TestApply(itemId, "Decrease", -1D, "cycle count correction")
            Check(adjust.TestApplied, "INV-006: a reasoned adjustment applies through the form")
        Finally
            adjust.Dispose()
        End Try
        ' The adjustment moves on-hand back to the same 17 seen after the issue, but by a
        ' different route.
        Check(QoH(provider, itemId) = 17D, "INV-006: the -1 adjustment lowers on-hand (18 -> 17)")

        ' -- INV-008: a reorder level above on-hand lights the Low Stock -
        '    view. (Stock 17 still >= the default reorder 0, so the reorder
        '    level is raised first, through the real editor.) ---------------
        ' The item is given a default supplier first, which the reorder-only edit must keep.
        Dim withSupplier As InventoryItem = (New InventoryItemRepository(provider)).GetById(itemId)
        withSupplier.DefaultSupplierId = ladipoId
        Call New InventoryItemRepository(provider).Update(withSupplier)
        Dim reorderEdit As New frmInventoryItemEdit(provider, guard, itemId, Nothing, Nothing)
        ' The existing item is reopened by itemId and only the reorder field is set. The level of
        ' 50 is above the 17 on hand, so the item now qualifies as low stock.
        ShowHidden(reorderEdit)
        Try
            reorderEdit.TestReorder = "50"
            reorderEdit.TestSave()
        Finally
            reorderEdit.Dispose()
        End Try
        Check((New InventoryItemRepository(provider)).GetById(itemId).DefaultSupplierId.GetValueOrDefault() = ladipoId,
              "INV-008: editing only the reorder level keeps the item's default supplier")

        Dim low As New frmLowStock(provider, guard)
        ShowHidden(low)
        Try
            ' The check is "at least one" rather than an exact count, so other low items in the
            ' scratch database cannot break it.
            Check(low.TestRowCount >= 1, "INV-008: the Low Stock view lists the item once its reorder level is above on-hand")
        Finally
            low.Dispose()
        End Try

        ' -- INV-002 (finding): searching the stock list by ITEM CODE ------
        '    finds the item. OPEN the frmInventory ListView against the real
        '    item and search it by code, name and supplier part number. ----
        Dim stockList As New frmInventory(provider, guard, ownerId, ownerName)
        ShowHidden(stockList)
        Try
            ' The list is searched by code, name prefix and supplier part-number prefix. Each
            ' search is expected to show exactly the one Alternator row, since none of these
            ' strings occurs in the widget's name or code.
            stockList.TestSearch("ALT-900")
            Check(stockList.TestVisibleCount = 1, "INV-002: searching by item code finds the item")
            stockList.TestSearch("Alternat")
            Check(stockList.TestVisibleCount = 1, "INV-002: searching by name finds the item")
            stockList.TestSearch("BOSCH")
            Check(stockList.TestVisibleCount = 1, "INV-002: searching by supplier part number finds the item")
            stockList.TestSearch("")
            ' Clearing the search should show both active items, the Alternator and the W3 Widget,
            ' hence at least 2.
            Check(stockList.TestVisibleCount >= 2, "INV-002: clearing the search shows all active items")
        Finally
            stockList.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Shows a form with zero opacity and no taskbar entry, so its load-time handlers run without a
    ''' visible window. DoEvents then pumps pending messages so the form is settled before any Test
    ''' hook is called.
    ''' </summary>
    Private Shared Sub ShowHidden(ByVal f As Form)
        f.Opacity = 0
        f.ShowInTaskbar = False
        f.Show()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Builds a licence context with the four features the inventory and job screens need, plus the
    ''' SQLite deployment flag. It pairs this with permissions loaded from the migrated database for
    ''' the given role.
    ''' </summary>
    Private Shared Function GuardFor(ByVal provider As IDbProvider, ByVal role As String) As WorkshopLedgerPro.Licensing.AccessGuard
        Dim ctx As New Syrara.Licensing.LicenseContext()
        ctx.Features.Add("EXPENSES_TRACKING")
        ctx.Features.Add("REPORTS_FINANCIAL")
        ctx.Features.Add("STOCK_ISSUE_TO_JOB")
        ctx.Features.Add("JOB_COSTING_WIP")
        ctx.Deployment("allow_sqlite") = True
        Return New WorkshopLedgerPro.Licensing.AccessGuard( _
            New Syrara.Licensing.FeatureGate(ctx), PermissionChecker.Load(provider), role)
    End Function

    ''' <summary>
    ''' Reads a fresh record through the repository on every call, so each check sees the committed
    ''' quantity rather than anything cached in a form.
    ''' </summary>
    Private Shared Function QoH(ByVal provider As IDbProvider, ByVal itemId As Long) As Decimal
        Return (New InventoryItemRepository(provider)) _
            .GetById(itemId).QuantityOnHand
    End Function

    ''' <summary>
    ''' Likewise reads the stored average cost fresh on each call, so the check tests what the
    ''' receipts actually posted.
    ''' </summary>
    Private Shared Function AvgCost(ByVal provider As IDbProvider, ByVal itemId As Long) As Decimal
        Return (New InventoryItemRepository(provider)) _
            .GetById(itemId).AverageCost
    End Function

    ''' <summary>
    ''' Chains three inserts: a customer, then a vehicle owned by that customer, then a job card
    ''' linking both. Each returned id feeds the next step. The name argument becomes the customer's
    ''' FullName.
    ''' </summary>
    Private Shared Function SeedJob( _
            ByVal provider As IDbProvider, ByVal actorId As Long, _
            ByVal ownerName As String, ByVal plate As String) _
            As Long
        Dim customerId As Long = (New CustomerRepository(provider)) _
            .Insert(New Customer With {.FullName = ownerName, .PhoneNumber = "08030000000", .CustomerType = "Individual"})
        Dim vehicleId As Long = (New VehicleRepository(provider)) _
            .Insert(New Vehicle With {.CustomerId = customerId, .PlateNumber = plate})
        Return (New JobCardService(provider)).CreateJob( _
            New JobCard With {.CustomerId = customerId, .VehicleId = vehicleId, _
                              .CustomerComplaint = "Parts", .Priority = "Normal"}, _
            actorId, "Front Desk")
    End Function
End Class
