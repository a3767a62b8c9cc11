Imports System.Drawing
Imports System.Windows.Forms
Imports WorkshopLedgerPro.Licensing

''' <summary>
''' Modal editor for one inventory item. Id 0 creates a new item and any other id loads that item. A
''' successful save sets SavedItemId and closes with OK.
''' </summary>
Public Class frmInventoryItemEdit

    Private ReadOnly _provider As IDbProvider
    Private ReadOnly _guard As AccessGuard
    Private ReadOnly _itemId As Long
    Private ReadOnly _actorUserId As Long?
    Private ReadOnly _actorName As String

    ''' <summary>
    ''' Active suppliers in the same order as the supplier combo after its leading "(none)" entry,
    ''' so combo index n maps to _suppliers(n - 1).
    ''' </summary>
    Private _suppliers As List(Of Supplier)

    ' Id of the item written by the last successful save, 0 otherwise.
    Public Property SavedItemId As Long

    Public Sub New(provider As IDbProvider, guard As AccessGuard, Optional itemId As Long = 0, Optional actorUserId As Long? = Nothing, Optional actorName As String = Nothing)
        _provider = provider
        _guard = guard
        _itemId = itemId
        _actorUserId = actorUserId
        _actorName = actorName
        BuildUi()
    End Sub

    Private Sub BuildUi()
        Me.Text = If(_itemId = 0, "New Inventory Item", "Edit Inventory Item")
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterParent
        Me.MaximizeBox = False : Me.MinimizeBox = False
        Me.ClientSize = New Size(440, 442)
        Font = UiTheme.BaseFont
        ' Fields sit 34 pixels apart starting at 18. The two combo boxes are placed by hand at the
        ' same spacing because Row only makes text boxes.
        _txtName = Row("Item name", 18)
        _txtCode = Row("Item code", 52)
        _cboCondition = New ComboBox With {.Location = New Point(152, 88), .Width = 258, .DropDownStyle = ComboBoxStyle.DropDownList}
        Lbl("Condition", 90) : Me.Controls.Add(_cboCondition)
        _txtSource = Row("Source", 122)
        _txtSupplierPart = Row("Supplier part no", 156)
        _txtUnit = Row("Unit of measure", 190)
        _txtReorder = Row("Reorder level", 224)
        _txtPrice = Row("Selling price (₦)", 258)
        _cboSupplier = New ComboBox With {.Location = New Point(152, 292), .Width = 258, .DropDownStyle = ComboBoxStyle.DropDownList}
        Lbl("Default supplier", 294) : Me.Controls.Add(_cboSupplier)
        _txtWarranty = Row("Warranty (days)", 326)
        _lblInfo = New Label With {.Location = New Point(20, 366), .Size = New Size(400, 24), .ForeColor = Color.DimGray}
        Me.Controls.Add(_lblInfo)
        Dim btnSave = New Button With {.Text = "Save", .Location = New Point(234, 398), .Size = New Size(84, 32)}
        AddHandler btnSave.Click, AddressOf OnSave
        Dim btnCancel = New Button With {.Text = "Cancel", .Location = New Point(326, 398), .Size = New Size(84, 32), .DialogResult = DialogResult.Cancel}
        ' Cancel returns DialogResult.Cancel and is also triggered by Esc, so the calling form
        ' skips its refresh.
        Me.Controls.AddRange(New Control() {btnSave, btnCancel}) : Me.CancelButton = btnCancel
    End Sub
    Private Function Row(caption As String, top As Integer) As TextBox
        ' The caption sits 2 pixels lower than its box so the text lines up.
        Lbl(caption, top + 2)
        Dim t = New TextBox With {.Location = New Point(152, top), .Width = 248} : Me.Controls.Add(t) : Return t
    End Function
    Private Sub Lbl(caption As String, top As Integer)
        Me.Controls.Add(New Label With {.Text = caption, .Location = New Point(20, top), .AutoSize = True})
    End Sub

    ' test seam
    Friend Sub TestInit()
        ' Runs the Load handler directly, so tests can fill the lists and fields without showing
        ' the form.
        frmInventoryItemEdit_Load(Nothing, EventArgs.Empty)
    End Sub
    Friend WriteOnly Property TestName As String
        Set(value As String)
            _txtName.Text = value
        End Set
    End Property
    Friend WriteOnly Property TestCondition As String
        Set(value As String)
            _cboCondition.SelectedItem = value
        End Set
    End Property
    Friend WriteOnly Property TestSource As String
        Set(value As String)
            _txtSource.Text = value
        End Set
    End Property
    Friend WriteOnly Property TestPrice As String
        Set(value As String)
            _txtPrice.Text = value
        End Set
    End Property
    Friend WriteOnly Property TestReorder As String
        Set(value As String)
            _txtReorder.Text = value
        End Set
    End Property
    ''' <summary>
    ''' Also readable, so tests can see the code loaded for an existing item.
    ''' </summary>
    Friend Property TestCode As String
        Get
            Return _txtCode.Text
        End Get
        Set(value As String)
            _txtCode.Text = value
        End Set
    End Property
    Friend WriteOnly Property TestSupplierPart As String
        Set(value As String)
            _txtSupplierPart.Text = value
        End Set
    End Property
    Friend WriteOnly Property TestWarranty As String
        Set(value As String)
            _txtWarranty.Text = value
        End Set
    End Property
    Friend ReadOnly Property TestError As String
        Get
            Return _lblInfo.Text
        End Get
    End Property
    Friend Sub TestSave()
        ' Goes through the same path as the Save button, including the permission check.
        OnSave(Nothing, EventArgs.Empty)
    End Sub

    Private Sub frmInventoryItemEdit_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        For Each c In {"New", "Tokunbo", "Refurbished", "OEM", "Aftermarket"}
            _cboCondition.Items.Add(c)
        Next
        ' A new item starts with "New", the first condition.
        _cboCondition.SelectedIndex = 0
        _suppliers = (New SupplierRepository(_provider)).GetActive()
        ' Index 0 is the "no default supplier" choice that OnSave turns into Nothing.
        _cboSupplier.Items.Add("(none)")
        For Each s In _suppliers : _cboSupplier.Items.Add(s.SupplierName) : Next
        _cboSupplier.SelectedIndex = 0
        ' Defaults are set first, so a new item keeps them and an existing item overwrites them
        ' below.
        _txtUnit.Text = "each" : _txtReorder.Text = "0" : _txtPrice.Text = "0" : _txtWarranty.Text = "0"
        If _itemId <> 0 Then
            ' If no item is found, the boxes keep the defaults of a new item.
            Dim it = (New InventoryItemRepository(_provider)).GetById(_itemId)
            If it IsNot Nothing Then
                _txtName.Text = it.ItemName : _txtCode.Text = it.ItemCode
                _txtSource.Text = it.PartSource : _txtUnit.Text = it.UnitOfMeasure
                _txtSupplierPart.Text = it.SupplierPartNumber
                _txtReorder.Text = it.ReorderLevel.ToString() : _txtPrice.Text = it.SellingPrice.ToString()
                _txtWarranty.Text = it.WarrantyDays.ToString()
                ' A stored condition that is not one of the five choices leaves the first one
                ' selected.
                If _cboCondition.Items.Contains(it.PartCondition) Then _cboCondition.SelectedItem = it.PartCondition
                ' A stored supplier that is not listed leaves "(none)" selected.
                _cboSupplier.SelectedIndex = _suppliers.FindIndex(Function(s) it.DefaultSupplierId.Equals(s.SupplierId)) + 1
            End If
        Else
            _lblInfo.Text = "Leave code blank to auto-assign."
        End If
    End Sub

    Private Sub OnSave(sender As Object, e As EventArgs)
        ' A form built without a guard skips this check; with a guard, the user needs
        ' "Inventory.Edit".
        If _guard IsNot Nothing AndAlso Not _guard.CanAccess("Inventory.Edit") Then
            _lblInfo.Text = "You do not have permission to edit inventory." : Return
        End If
        If _txtName.Text.Trim().Length = 0 Then _lblInfo.Text = "Enter an item name." : Return
        ' A failed parse leaves 0, so bad text saves as zero. For example, "12x" gives 0, and for
        ' the whole-number warranty "7.5" gives 0 as well. Parsing follows the current culture.
        Dim reorder As Decimal = 0 : Decimal.TryParse(_txtReorder.Text.Trim(), reorder)
        Dim price As Decimal = 0 : Decimal.TryParse(_txtPrice.Text.Trim(), price)
        Dim warranty As Integer = 0 : Integer.TryParse(_txtWarranty.Text.Trim(), warranty)
        Dim sup As Long? = Nothing
        ' The index is shifted by one to skip "(none)": index 3 picks _suppliers(2), and index 0
        ' leaves the supplier as Nothing.
        If _cboSupplier.SelectedIndex > 0 Then sup = _suppliers(_cboSupplier.SelectedIndex - 1).SupplierId
        Try
            ' An existing item is reloaded and only the fields on this form are overwritten, so
            ' values the form does not show keep what is stored. A new item starts with id 0.
            Dim item = If(_itemId <> 0, (New InventoryItemRepository(_provider)).GetById(_itemId), New InventoryItem() With {.InventoryItemId = 0})
            item.ItemName = _txtName.Text.Trim()
            item.ItemCode = _txtCode.Text.Trim()
            item.SupplierPartNumber = _txtSupplierPart.Text.Trim()
            item.PartCondition = Convert.ToString(_cboCondition.SelectedItem)
            item.PartSource = _txtSource.Text.Trim()
            item.UnitOfMeasure = _txtUnit.Text.Trim()
            item.ReorderLevel = reorder
            item.SellingPrice = price
            item.DefaultSupplierId = sup
            item.WarrantyDays = warranty
            ' The service gets the actor's id and name along with the item, and returns the saved
            ' item's id.
            SavedItemId = (New InventoryService(_provider)).SaveItem(item, _actorUserId, _actorName)
            ' Closing with OK tells the list form to refresh.
            Me.DialogResult = DialogResult.OK : Me.Close()
        Catch ex As Exception
            ' Any exception from loading or saving is shown here, and the dialog stays open for
            ' another try.
            _lblInfo.Text = ex.Message
        End Try
    End Sub
End Class
