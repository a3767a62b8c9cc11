' ============================================================
' UI/Inventory/frmStockAdjust.vb
' ============================================================
Option Strict On
Option Explicit On

Imports WorkshopLedgerPro.Licensing

''' <summary>
''' Dialog: record a gain/loss/recount/damage adjustment to one stock item.
''' Sends a <see cref="StockAdjustment"/> through the InventoryService.
''' </summary>
Public Class frmStockAdjust
    Inherits ThemedForm

    ''' <summary>
    ''' The same provider is handed to InventoryService on Apply, to frmPartPicker when picking, and
    ''' to InventoryItemRepository in TestApply.
    ''' </summary>
    Private ReadOnly _provider As IDbProvider
    ''' <summary>
    ''' When this is Nothing, OnApply skips the permission check entirely and goes straight to the
    ''' input checks.
    ''' </summary>
    Private ReadOnly _guard As AccessGuard
    ''' <summary>
    ''' The actor id and name are passed unchanged to InventoryService.Adjust with every adjustment.
    ''' </summary>
    Private ReadOnly _actorUserId As Long?
    Private ReadOnly _actorName As String

    ''' <summary>
    ''' Set only by OnPickItem or TestApply, and Nothing until then, so OnApply refuses to run
    ''' before a part has been chosen.
    ''' </summary>
    Private _pickedItem As InventoryItem

    Public Sub New(ByVal provider As IDbProvider, ByVal guard As AccessGuard, _
                   ByVal actorUserId As Long?, ByVal actorName As String)
        _provider = provider
        _guard = guard
        _actorUserId = actorUserId
        _actorName = actorName
        ' Controls are created in the constructor rather than on Load, so the Load handler and the
        ' test hooks can rely on every control field being non-null.
        BuildUi()
    End Sub

    Private Sub BuildUi()
        Me.Text = "Adjust Stock"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterParent
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ClientSize = New Size(420, 250)
        Me.Font = UiTheme.BaseFont

        Me.Controls.Add(New Label() With {.Text = "Item", .Location = New Point(20, 20), .AutoSize = True})
        ' This starts as a grey placeholder and OnPickItem turns it black once a part is chosen.
        _lblPickedItem = New Label() With {.Text = "(no part selected)", .Location = New Point(152, 22), .Size = New Size(148, 22), .ForeColor = Color.DimGray}
        Me.Controls.Add(_lblPickedItem)
        _btnPickItem = New Button() With {.Text = "Pick part…", .Location = New Point(306, 16), .Size = New Size(104, 28)}
        AddHandler _btnPickItem.Click, AddressOf OnPickItem
        Me.Controls.Add(_btnPickItem)

        Me.Controls.Add(New Label() With {.Text = "Type", .Location = New Point(20, 58), .AutoSize = True})
        _cboType = New ComboBox() With {.Location = New Point(152, 56), .Width = 238, .DropDownStyle = ComboBoxStyle.DropDownList}
        Me.Controls.Add(_cboType)

        Me.Controls.Add(New Label() With {.Text = "Qty change (+/-)", .Location = New Point(20, 96), .AutoSize = True})
        _txtChange = New TextBox() With {.Location = New Point(152, 94), .Width = 238, .Text = "0"}
        Me.Controls.Add(_txtChange)

        Me.Controls.Add(New Label() With {.Text = "Reason", .Location = New Point(20, 134), .AutoSize = True})
        _txtReason = New TextBox() With {.Location = New Point(152, 132), .Width = 238}
        Me.Controls.Add(_txtReason)

        _lblInfo = New Label() With {.Location = New Point(20, 168), .Size = New Size(370, 24), .ForeColor = Color.DimGray}
        Me.Controls.Add(_lblInfo)

        _btnApply = New Button() With {.Text = "Apply", .Location = New Point(214, 202), .Size = New Size(84, 32)}
        AddHandler _btnApply.Click, AddressOf OnApply
        ' The Cancel button closes the dialog with Cancel through its DialogResult alone, while
        ' Apply sets OK itself and only after the service call succeeds.
        Dim btnCancel = New Button() With {.Text = "Cancel", .Location = New Point(306, 202), .Size = New Size(84, 32), .DialogResult = DialogResult.Cancel}
        Me.Controls.AddRange(New Control() {_btnApply, btnCancel})
        Me.CancelButton = btnCancel
    End Sub

    Private Sub frmStockAdjust_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ' The type list is filled on Load, not in BuildUi, which is why TestInit calls this
        ' handler directly. The chosen text is sent as the AdjustmentType string.
        For Each t In New String() {"Increase", "Decrease", "Recount", "Damage"}
            _cboType.Items.Add(t)
        Next
        ' Index 0 preselects "Increase", so once Load has run the selected type is never empty.
        _cboType.SelectedIndex = 0
    End Sub

    Private Sub OnApply(ByVal sender As Object, ByVal e As EventArgs)
        ' Checks run in a fixed order: permission, picked part, quantity, reason. The first
        ' failure writes its message to _lblInfo and returns, leaving the dialog open.
        If _guard IsNot Nothing AndAlso Not _guard.CanAccess("Inventory.Adjust") Then
            _lblInfo.Text = "You do not have permission to adjust stock."
            Return
        End If
        If _pickedItem Is Nothing Then
            _lblInfo.Text = "Pick a part first."
            Return
        End If
        Dim change As Decimal
        ' The sign is kept as typed, so "-3" gives a change of -3. Text such as "0", "0.00" or
        ' "abc" is rejected.
        If Decimal.TryParse(_txtChange.Text.Trim(), change) = False OrElse change = 0D Then
            _lblInfo.Text = "Enter a non-zero quantity change."
            Return
        End If
        If _txtReason.Text.Trim().Length = 0 Then
            _lblInfo.Text = "A reason is required."
            Return
        End If

        Try
            ' A new service is created on each press. Any exception it raises is shown in
            ' _lblInfo, and the dialog stays open so the user can correct the input and retry.
            Dim svc As New InventoryService(_provider)
            svc.Adjust(New StockAdjustment() With {
                .InventoryItemId = _pickedItem.InventoryItemId,
                .AdjustmentType = Convert.ToString(_cboType.SelectedItem),
                .QuantityChange = change,
                .Reason = _txtReason.Text.Trim()
            }, _actorUserId, _actorName)
            ' OK is set only after Adjust returns without throwing, which is what TestApplied and
            ' the caller rely on.
            Me.DialogResult = DialogResult.OK
            Me.Close()
        Catch ex As Exception
            _lblInfo.Text = ex.Message
        End Try
    End Sub

    Private Sub OnPickItem(ByVal sender As Object, ByVal e As EventArgs)
        ' Disposing the picker happens on every path. Cancelling it, or confirming with no item,
        ' leaves the previous selection untouched.
        Using dlg As New frmPartPicker(_provider)
            If dlg.ShowDialog(Me) = DialogResult.OK AndAlso dlg.PickedItem IsNot Nothing Then
                _pickedItem = dlg.PickedItem
                ' For example, a QuantityOnHand of 12.5 shows "QoH 12.5" and 12 shows "QoH 12".
                _lblPickedItem.Text = _pickedItem.ItemName & "  (QoH " & _pickedItem.QuantityOnHand.ToString("0.##") & ")"
                _lblPickedItem.ForeColor = Color.Black
            End If
        End Using
    End Sub

    Friend Sub TestInit()
        frmStockAdjust_Load(Nothing, EventArgs.Empty)
    End Sub

    Friend Sub TestApply(ByVal itemId As Long, ByVal adjustType As String, ByVal change As Decimal, ByVal reason As String)
        ' Every control the test drives goes through UiInteractable.Guard, with a label naming the
        ' step, before any value is set or Apply is pressed.
        UiInteractable.Guard(_btnPickItem, "frmStockAdjust.TestApply(pick part)", False)
        UiInteractable.Guard(_cboType, "frmStockAdjust.TestApply(type)", False)
        UiInteractable.Guard(_txtChange, "frmStockAdjust.TestApply(change)", False)
        UiInteractable.Guard(_txtReason, "frmStockAdjust.TestApply(reason)", False)
        UiInteractable.Guard(_btnApply, "frmStockAdjust.TestApply(press Apply)", False)
        ' Load the item so the dialog has it before pressing Apply.
        Dim repo As New InventoryItemRepository(_provider)
        ' If no item has this id, _pickedItem keeps its earlier value. With nothing picked before,
        ' OnApply then reports "Pick a part first."
        Dim item = repo.GetById(itemId)
        If item IsNot Nothing Then
            _pickedItem = item
            _lblPickedItem.Text = item.ItemName
        End If
        _cboType.SelectedItem = adjustType
        _txtChange.Text = change.ToString(Globalization.CultureInfo.CurrentCulture)
        _txtReason.Text = reason
        OnApply(Nothing, EventArgs.Empty)
    End Sub
    Friend ReadOnly Property TestApplied As Boolean
        Get
            ' This is true only after an adjustment has gone through OnApply successfully.
            Return Me.DialogResult = DialogResult.OK
        End Get
    End Property
    Friend ReadOnly Property TestError As String
        Get
            ' Returns the last validation or service message, which is empty if none has been
            ' shown.
            Return _lblInfo.Text
        End Get
    End Property
End Class
