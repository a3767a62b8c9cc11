Option Strict On
Option Explicit On

Public Class InventoryItemRepository
    ''' <summary>
    ''' Database provider shared by every query here and by the sequence service, so item codes
    ''' are issued against the same database the items are written to.
    ''' </summary>
    Private ReadOnly _db As IDbProvider
    Private ReadOnly _seq As NumberSequenceService

    ''' <summary>
    ''' Column list reused by every full-row read so that each query returns exactly the columns
    ''' MapAll reads by name; adding a column means updating both this list and MapAll.
    ''' </summary>
    Private Const Cols As String = "InventoryItemId, ItemCode, ItemName, Category, Brand, PartCondition, PartSource, " &
                                    "VehicleCompatibility, UnitOfMeasure, QuantityOnHand, ReorderLevel, AverageCost, " &
                                    "SellingPrice, DefaultSupplierId, SupplierPartNumber, WarrantyDays, IsActive, CreatedAt, UpdatedAt"

    Public Sub New(provider As IDbProvider)
        _db = provider
        _seq = New NumberSequenceService(provider)
    End Sub

    ' ===== writes =====

    Public Function Insert(item As InventoryItem) As Long
        ' A blank or missing code is replaced by the next value from the "InventoryItem"
        ' sequence before the insert, so a newly stored item normally has a code; a
        ' caller-supplied code is stored unchanged.
        If String.IsNullOrEmpty(item.ItemCode) Then item.ItemCode = _seq.NextCode("InventoryItem")
        ' One UTC round-trip ("o") timestamp is taken so the stored CreatedAt and the value
        ' copied back onto the item are identical.
        Dim nowStamp = DateTime.UtcNow.ToString("o")
        ' Nothing-valued text fields are sent as DBNull, while blank PartCondition and
        ' UnitOfMeasure fall back to "New" and "each". A blank supplier part number is stored
        ' as NULL rather than an empty string. IsActive is written as 1 or 0.
        Dim id = _db.ExecuteInsert(
            "INSERT INTO tblInventoryItems (ItemCode, ItemName, Category, Brand, PartCondition, PartSource, " &
            "VehicleCompatibility, UnitOfMeasure, QuantityOnHand, ReorderLevel, AverageCost, SellingPrice, " &
            "DefaultSupplierId, SupplierPartNumber, WarrantyDays, IsActive, CreatedAt) " &
            "VALUES (@a, @b, @c, @d, @e, @f, @g, @h, @i, @j, @k, @l, @m, @n, @o, @p, @q)",
            If(CObj(item.ItemCode), DBNull.Value), item.ItemName, If(CObj(item.Category), DBNull.Value), If(CObj(item.Brand), DBNull.Value),
            If(String.IsNullOrEmpty(item.PartCondition), "New", item.PartCondition),
            If(CObj(item.PartSource), DBNull.Value), If(CObj(item.VehicleCompatibility), DBNull.Value),
            If(String.IsNullOrEmpty(item.UnitOfMeasure), "each", item.UnitOfMeasure),
            item.QuantityOnHand, item.ReorderLevel, item.AverageCost, item.SellingPrice,
            CObj(If(item.DefaultSupplierId IsNot Nothing, CObj(item.DefaultSupplierId.Value), DBNull.Value)),
            CObj(If(String.IsNullOrEmpty(item.SupplierPartNumber), DBNull.Value, CObj(item.SupplierPartNumber))),
            item.WarrantyDays, If(item.IsActive, 1, 0), nowStamp)
        ' The generated key and creation stamp are written back onto the caller's object so it
        ' can be used as a saved record straight away; UpdatedAt stays unset.
        item.InventoryItemId = id : item.CreatedAt = nowStamp
        Return id
    End Function

    ''' <summary>
    ''' Rewrites the descriptive and pricing fields only: QuantityOnHand and AverageCost are not
    ''' in the SET list, so stock levels and cost change only through the transactional methods
    ''' below.
    ''' </summary>
    Public Sub Update(item As InventoryItem)
        _db.ExecuteNonQuery(
            "UPDATE tblInventoryItems SET ItemCode = @a, ItemName = @b, Category = @c, Brand = @d, " &
            "PartCondition = @e, PartSource = @f, VehicleCompatibility = @g, UnitOfMeasure = @h, " &
            "ReorderLevel = @i, SellingPrice = @j, DefaultSupplierId = @k, SupplierPartNumber = @l, " &
            "WarrantyDays = @m, IsActive = @n, UpdatedAt = @o " &
            "WHERE InventoryItemId = @p",
            item.ItemCode, item.ItemName, If(CObj(item.Category), DBNull.Value), If(CObj(item.Brand), DBNull.Value), item.PartCondition,
            If(CObj(item.PartSource), DBNull.Value), If(CObj(item.VehicleCompatibility), DBNull.Value), item.UnitOfMeasure,
            item.ReorderLevel, item.SellingPrice,
            CObj(If(item.DefaultSupplierId IsNot Nothing, CObj(item.DefaultSupplierId.Value), DBNull.Value)),
            CObj(If(String.IsNullOrEmpty(item.SupplierPartNumber), DBNull.Value, CObj(item.SupplierPartNumber))),
            item.WarrantyDays, If(item.IsActive, 1, 0), DateTime.UtcNow.ToString("o"), item.InventoryItemId)
    End Sub

    ''' <summary>
    ''' Soft delete: the row stays in the table, but the active-only reads, low-stock list,
    ''' valuation and search no longer include it.
    ''' </summary>
    Public Sub Deactivate(itemId As Long)
        _db.ExecuteNonQuery("UPDATE tblInventoryItems SET IsActive = 0, UpdatedAt = @a WHERE InventoryItemId = @b",
            DateTime.UtcNow.ToString("o"), itemId)
    End Sub

    ' ===== transactional stock mutation =====

    Public Function GetForUpdate(conn As IDbConnection, tx As IDbTransaction, itemId As Long) As InventoryItem
        ' Reads just the three stock and price figures inside the caller's transaction so a
        ' following decrement or receipt works from the same transactional view; other
        ' properties of the returned item stay at their defaults.
        Using cmd = _db.CreateCommand(conn,
            "SELECT QuantityOnHand, AverageCost, SellingPrice FROM tblInventoryItems WHERE InventoryItemId = @a")
            cmd.Transaction = tx : _db.AddParam(cmd, "@a", itemId)
            Using rd = cmd.ExecuteReader()
                ' An unknown id yields Nothing rather than an exception, so callers must check
                ' before using the result.
                If Not rd.Read() Then Return Nothing
                Return New InventoryItem With {
                    .InventoryItemId = itemId,
                    .QuantityOnHand = Convert.ToDecimal(rd("QuantityOnHand")),
                    .AverageCost = Convert.ToDecimal(rd("AverageCost")),
                    .SellingPrice = Convert.ToDecimal(rd("SellingPrice"))
                }
            End Using
        End Using
    End Function

    ''' <returns>True if stock was available (so decremented); False if insufficient.</returns>
    Public Function TryDecrement(conn As IDbConnection, tx As IDbTransaction, itemId As Long, qty As Decimal) As Boolean
        ' The availability check and the subtraction happen in one statement: the WHERE clause
        ' only matches when enough stock exists, so this path never takes the quantity below
        ' zero. With 3 on hand, asking for 5 matches no row and returns False with nothing
        ' changed, while asking for 3 leaves 0 and returns True.
        Using cmd = _db.CreateCommand(conn, 
            "UPDATE tblInventoryItems SET QuantityOnHand = QuantityOnHand - @a, UpdatedAt = @b WHERE InventoryItemId = @c AND QuantityOnHand >= @a")
            cmd.Transaction = tx : _db.AddParam(cmd, "@a", qty) : _db.AddParam(cmd, "@b", DateTime.UtcNow.ToString("o"))
            _db.AddParam(cmd, "@c", itemId)
            ' Zero affected rows covers both insufficient stock and a nonexistent item id; the
            ' caller cannot tell these apart from the result.
            Return cmd.ExecuteNonQuery() > 0
        End Using
    End Function

    ''' <summary>
    ''' Adds the received quantity and overwrites AverageCost with the caller's already-computed
    ''' figure. No new cost is calculated here, and a missing id changes nothing silently.
    ''' </summary>
    Public Sub ApplyReceipt(conn As IDbConnection, tx As IDbTransaction, itemId As Long, qty As Decimal, newAverageCost As Decimal)
        Using cmd = _db.CreateCommand(conn, 
            "UPDATE tblInventoryItems SET QuantityOnHand = QuantityOnHand + @a, AverageCost = @b, UpdatedAt = @c WHERE InventoryItemId = @d")
            cmd.Transaction = tx : _db.AddParam(cmd, "@a", qty) : _db.AddParam(cmd, "@b", newAverageCost)
            _db.AddParam(cmd, "@c", DateTime.UtcNow.ToString("o")) : _db.AddParam(cmd, "@d", itemId)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Adds quantity back without touching AverageCost, unlike ApplyReceipt, so returned stock
    ''' keeps the existing cost basis.
    ''' </summary>
    Public Sub Restock(conn As IDbConnection, tx As IDbTransaction, itemId As Long, qty As Decimal)
        Using cmd = _db.CreateCommand(conn, 
            "UPDATE tblInventoryItems SET QuantityOnHand = QuantityOnHand + @a, UpdatedAt = @b WHERE InventoryItemId = @c")
            cmd.Transaction = tx : _db.AddParam(cmd, "@a", qty) : _db.AddParam(cmd, "@b", DateTime.UtcNow.ToString("o"))
            _db.AddParam(cmd, "@c", itemId)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Overwrites the quantity with an absolute value instead of adjusting it, so a count of 7
    ''' becomes exactly 7 whatever was on hand before.
    ''' </summary>
    Public Sub SetQuantity(conn As IDbConnection, tx As IDbTransaction, itemId As Long, qty As Decimal)
        Using cmd = _db.CreateCommand(conn, 
            "UPDATE tblInventoryItems SET QuantityOnHand = @a, UpdatedAt = @b WHERE InventoryItemId = @c")
            cmd.Transaction = tx : _db.AddParam(cmd, "@a", qty) : _db.AddParam(cmd, "@b", DateTime.UtcNow.ToString("o"))
            _db.AddParam(cmd, "@c", itemId)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' ===== reads =====

    Public Function GetById(itemId As Long) As InventoryItem
        ' The lookup uses the primary key, so at most one row is expected; an empty result
        ' maps to Nothing.
        Dim list = MapAll(_db.ExecuteQuery("SELECT " & Cols & " FROM tblInventoryItems WHERE InventoryItemId = @a", itemId))
        Return If(list.Count = 0, Nothing, list(0))
    End Function

    Public Function GetActive() As List(Of InventoryItem)
        Return MapAll(_db.ExecuteQuery(
            "SELECT " & Cols & " FROM tblInventoryItems WHERE IsActive = 1 ORDER BY ItemName"))
    End Function

    ''' <summary>
    ''' The comparison is inclusive: an item with ReorderLevel 4 appears when exactly 4 are on
    ''' hand, and an item with ReorderLevel 0 appears once it reaches 0.
    ''' </summary>
    Public Function LowStock() As List(Of InventoryItem)
        Return MapAll(_db.ExecuteQuery(
            "SELECT " & Cols & " FROM tblInventoryItems WHERE IsActive = 1 AND QuantityOnHand <= ReorderLevel ORDER BY ItemName"))
    End Function

    Public Function ValuationAtCost() As Decimal
        ' Totals quantity times average cost over active items only; items 3 × 10.00 and 2 ×
        ' 4.50 give 39.00.
        Dim v = _db.ExecuteScalar("SELECT SUM(QuantityOnHand * AverageCost) FROM tblInventoryItems WHERE IsActive = 1")
        ' SUM over no matching rows returns NULL, which is reported as zero rather than
        ' failing the conversion.
        If v Is Nothing OrElse Convert.IsDBNull(v) Then Return 0D
        Return Convert.ToDecimal(v)
    End Function

    ''' <summary>Live search of inventory by name / code / part no. — part sale
    ''' picking a part by name is the norm, so lookup happens on name and not on any
    ''' code the technician would otherwise have to memorise.</summary>
    Public Function Search(term As String, maxRows As Integer) As List(Of InventoryItem)
        ' A null or whitespace-only term is treated as empty and returns an empty list without
        ' querying, so an empty search box never lists the whole catalogue.
        Dim t As String = If(term, "").Trim()
        If t.Length = 0 Then Return New List(Of InventoryItem)()
        ' Wildcards on both sides make this a contains-match, so "pad" finds "Brake Pad Set";
        ' SQLite's LIKE ignores case for ASCII letters.
        Dim pattern As String = "%" & t & "%"
        ' The one pattern parameter is bound to all three LIKE tests, and a row matches if any
        ' of them does; a NULL supplier part number simply fails that test.
        Dim rows = MapAll(_db.ExecuteQuery(
            "SELECT " & Cols & " FROM tblInventoryItems " &
            "WHERE IsActive = 1 AND (ItemCode LIKE @a OR ItemName LIKE @a OR SupplierPartNumber LIKE @a) " &
            "ORDER BY ItemName", CObj(pattern)))
        ' The full name-ordered result is fetched first and then cut, so with 30 matches and
        ' maxRows 20 the first 20 by name are returned.
        If rows.Count <= maxRows Then Return rows
        Return rows.GetRange(0, maxRows)
    End Function

    ''' <summary>Exact (case-insensitive) part-code lookup.</summary>
    Public Function FindByCode(itemCode As String) As InventoryItem
        ' A null or empty code returns Nothing at once, before any query runs.
        If String.IsNullOrEmpty(itemCode) Then Return Nothing
        ' Every row is loaded, including inactive ones, and the case-insensitive comparison is
        ' done in memory; the first match in returned row order wins if codes differ only by
        ' case.
        For Each item In MapAll(_db.ExecuteQuery("SELECT " & Cols & " FROM tblInventoryItems"))
            If String.Equals(item.ItemCode, itemCode, StringComparison.OrdinalIgnoreCase) Then Return item
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Converts each DataRow into an InventoryItem by column name via RowMap; a nullable
    ''' supplier id keeps its empty state and an empty table gives an empty list.
    ''' </summary>
    Private Shared Function MapAll(t As DataTable) As List(Of InventoryItem)
        Dim list As New List(Of InventoryItem)
        For Each r As DataRow In t.Rows
            list.Add(New InventoryItem With {
                .InventoryItemId = RowMap.GetLong(r, "InventoryItemId"),
                .ItemCode = RowMap.GetString(r, "ItemCode"),
                .ItemName = RowMap.GetString(r, "ItemName"),
                .Category = RowMap.GetString(r, "Category"),
                .Brand = RowMap.GetString(r, "Brand"),
                .PartCondition = RowMap.GetString(r, "PartCondition"),
                .PartSource = RowMap.GetString(r, "PartSource"),
                .VehicleCompatibility = RowMap.GetString(r, "VehicleCompatibility"),
                .UnitOfMeasure = RowMap.GetString(r, "UnitOfMeasure"),
                .QuantityOnHand = RowMap.GetDecimal(r, "QuantityOnHand"),
                .ReorderLevel = RowMap.GetDecimal(r, "ReorderLevel"),
                .AverageCost = RowMap.GetDecimal(r, "AverageCost"),
                .SellingPrice = RowMap.GetDecimal(r, "SellingPrice"),
                .DefaultSupplierId = RowMap.GetNullableLong(r, "DefaultSupplierId"),
                .SupplierPartNumber = RowMap.GetString(r, "SupplierPartNumber"),
                .WarrantyDays = RowMap.GetInt(r, "WarrantyDays"),
                .IsActive = RowMap.GetBool(r, "IsActive"),
                .CreatedAt = RowMap.GetString(r, "CreatedAt"),
                .UpdatedAt = RowMap.GetString(r, "UpdatedAt")
            })
        Next
        Return list
    End Function
End Class
