''' <summary>
''' Supplier part number (N-7, FR-03.2): adds one nullable column to
''' tblInventoryItems — a plain additive ALTER on a live table (no UUID, no
''' soft-delete, no new table). Mirrors Migration004's supersede-link ALTER. The
''' supplier's own part code for the item; CatalogNumber (N-29) stamps a received
''' item's CURRENT part code, SupplierPartNumber records the supplier's code at
''' Add/Request time. Backs the supplier+part lookup index.
''' </summary>
Public Class Migration008_SupplierPartNumber
    Implements IMigration

    Public ReadOnly Property Version As Integer Implements IMigration.Version
        Get
            Return 8
        End Get
    End Property

    Public ReadOnly Property Description As String Implements IMigration.Description
        Get
            Return "Supplier part number (tblInventoryItems.SupplierPartNumber + index)"
        End Get
    End Property

    ''' <summary>
    ''' The two statements must run in this order, because the index references the new column.
    ''' Existing items read NULL for it. The index is non-unique, so several items may share one
    ''' supplier part number or have none.
    ''' </summary>
    Public Sub Apply(provider As IDbProvider) Implements IMigration.Apply
        provider.ExecuteNonQuery("ALTER TABLE tblInventoryItems ADD SupplierPartNumber NVARCHAR(60) NULL")
        ' Creating an index that already exists fails, so this step, like the ALTER, expects
        ' to run only once.
        provider.ExecuteNonQuery("CREATE INDEX ix_items_supplierpart ON tblInventoryItems (SupplierPartNumber)")
    End Sub
End Class
