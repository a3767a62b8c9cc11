Option Strict On

''' <summary>
''' Plain data holder for one catalogue service with no logic of its own, so rules on codes, prices
''' or hours must be kept by whatever code fills or saves it.
''' </summary>
Public Class ServiceCatalogueItem
    Public Property ServiceCatalogueId As Long
    Public Property ServiceCode As String
    Public Property ServiceName As String
    Public Property Category As String
    Public Property StandardLabourPrice As Decimal
    ''' <summary>
    ''' Nullable, so a service with no hour estimate stays distinct from one estimated at zero
    ''' hours.
    ''' </summary>
    Public Property EstimatedHours As Decimal?
    Public Property Description As String
    ''' <summary>
    ''' A new instance starts active, so a service is only inactive once a caller sets this to
    ''' False.
    ''' </summary>
    Public Property IsActive As Boolean = True
    ''' <summary>
    ''' Timestamps here and in the other records are strings rather than DateTime, so their format
    ''' and parsing rest with the code that reads and writes them.
    ''' </summary>
    Public Property CreatedAt As String
    Public Property UpdatedAt As String
End Class

' ============================================================
'  ESTIMATE  (document)
' ============================================================
Public Class Estimate
    Public Property EstimateId As Long
    Public Property EstimateNumber As String
    Public Property JobCardId As Long
    Public Property EstimateDate As String
    ''' <summary>
    ''' Subtotal, discount, VAT and total are each stored as given, and nothing in this class
    ''' derives TotalAmount from the others, so keeping them consistent falls to the caller.
    ''' </summary>
    Public Property Subtotal As Decimal
    Public Property DiscountAmount As Decimal
    Public Property VatAmount As Decimal
    Public Property TotalAmount As Decimal
    '' Pending / Approved / Rejected
    Public Property ApprovalStatus As String
    Public Property ApprovedByCustomerName As String
    Public Property ApprovedAt As String
    '' InPerson / Phone / WhatsApp / Email
    Public Property ApprovalChannel As String
    Public Property Notes As String
    ''' <summary>
    ''' Null while no other estimate is recorded as replacing this one; otherwise it holds that
    ''' estimate's id.
    ''' </summary>
    Public Property SupersededByEstimateId As Long?
    Public Property CreatedAt As String
    Public Property UpdatedAt As String
End Class

' ============================================================
'  ESTIMATE LINE  (part or labour item on an estimate)
' ============================================================
Public Class EstimateLine
    Public Property EstimateLineId As Long
    Public Property EstimateId As Long
    '' Part / Labour / Service / Other
    Public Property LineType As String
    Public Property Description As String
    ''' <summary>
    ''' Defaults to 1, so a line built without setting a quantity counts as one unit.
    ''' </summary>
    Public Property Quantity As Decimal = 1
    Public Property UnitPrice As Decimal
    ''' <summary>
    ''' Stored, not computed here: with Quantity 2 and UnitPrice 15.50 it reads 31.00 only if the
    ''' caller sets it so.
    ''' </summary>
    Public Property LineTotal As Decimal
    ''' <summary>
    ''' Null when the line points at no inventory item.
    ''' </summary>
    Public Property InventoryItemId As Long?
    Public Property IsCustomerSupplied As Boolean
    ''' <summary>
    ''' Null leaves the line tied to no job segment.
    ''' </summary>
    Public Property JobSegmentId As Long?
    Public Property CreatedAt As String
    Public Property UpdatedAt As String
End Class

' ============================================================
'  PAYMENT  (money received from customer)
' ============================================================
Public Class Payment
    Public Property PaymentId As Long
    Public Property ReceiptNumber As String
    Public Property InvoiceId As Long
    Public Property CustomerId As Long
    Public Property PaymentDate As String
    '' Cash / Card / BankTransfer / POS
    Public Property PaymentMethod As String
    ''' <summary>
    ''' Decimal keeps money amounts free of binary floating-point rounding when summed.
    ''' </summary>
    Public Property Amount As Decimal
    Public Property ReferenceNumber As String
    '' User who physically received the payment
    Public Property ReceivedByUserId As Long?
    '' Snapshot of the actor name at time of payment
    Public Property ReceivedByActorName As String
    ''' <summary>
    ''' Voiding is held as a flag and reason on the record itself, so any sum over payments has to
    ''' check IsVoided to leave voided ones out.
    ''' </summary>
    Public Property IsVoided As Boolean
    Public Property VoidReason As String
    Public Property CreatedAt As String
    Public Property UpdatedAt As String
End Class

' ============================================================
'  EXPENSE  (money paid out by the business)
' ============================================================
Public Class Expense
    Public Property ExpenseId As Long
    Public Property ExpenseNumber As String
    Public Property ExpenseDate As String
    '' Rent / Utilities / Stationery / Tools / Transport / Marketing / SupplierSettlement / Other
    Public Property Category As String
    Public Property Description As String
    Public Property Amount As Decimal
    '' Cash / Card / BankTransfer / POS
    Public Property PaymentMethod As String
    '' Generic name for supplier/vendor/person (not linked to SuppliersTable)
    Public Property PaidToName As String
    '' Only populated for SupplierSettlement category
    Public Property SupplierId As Long?
    '' Optional link to a job card (e.g. transport to a customer's vehicle)
    Public Property JobCardId As Long?
    '' User who recorded/paid the expense
    Public Property PaidByUserId As Long?
    ''' <summary>
    ''' Kept beside the nullable PaidByUserId, matching ReceivedByActorName on Payment.
    ''' </summary>
    Public Property PaidByActorName As String
    Public Property IsVoided As Boolean
    Public Property VoidReason As String
    Public Property CreatedAt As String
    Public Property UpdatedAt As String
End Class

' ============================================================
'  INVENTORY ITEM
' ============================================================
Public Class InventoryItem
    Public Property InventoryItemId As Long
    Public Property ItemCode As String
    Public Property ItemName As String
    '' Engine / Body / Electrical / Brakes / Tires / Interior / Other
    Public Property Category As String
    Public Property Brand As String
    Public Property PartCondition As String
    Public Property PartSource As String
    Public Property VehicleCompatibility As String
    Public Property UnitOfMeasure As String
    ''' <summary>
    ''' Decimal, so stock can be held in fractional amounts of whatever UnitOfMeasure names.
    ''' </summary>
    Public Property QuantityOnHand As Decimal
    ''' <summary>
    ''' Nothing in this class compares QuantityOnHand with ReorderLevel; that check belongs to the
    ''' code using both.
    ''' </summary>
    Public Property ReorderLevel As Decimal
    Public Property AverageCost As Decimal
    Public Property SellingPrice As Decimal
    Public Property DefaultSupplierId As Long?
    Public Property SupplierPartNumber As String
    Public Property WarrantyDays As Integer
    ''' <summary>
    ''' Same default as the catalogue: new items are active until set otherwise.
    ''' </summary>
    Public Property IsActive As Boolean = True
    Public Property CreatedAt As String
    Public Property UpdatedAt As String
End Class
