' ============================================================
' UI/Inventory/frmPartReturn.vb
' ============================================================
Option Strict On
Option Explicit On

Imports WorkshopLedgerPro.Licensing

''' <summary>
''' Dialog: return (or reject) part(s) against a stock-issue line, optionally
''' restocking the quantity to inventory. Sends a <see cref="PartReturn"/>.
''' </summary>
Public Class frmPartReturn
    Inherits ThemedForm

    Private ReadOnly _provider As IDbProvider
    ''' <summary>
    ''' When this is Nothing, the permission check in OnReturn is skipped.
    ''' </summary>
    Private ReadOnly _guard As AccessGuard
    ''' <summary>
    ''' The stock-issue line is fixed at construction, and the dialog offers no way to choose
    ''' another line.
    ''' </summary>
    Private ReadOnly _stockIssueLineId As Long
    ''' <summary>
    ''' The nullable job card id is copied unchanged into the PartReturn.
    ''' </summary>
    Private ReadOnly _jobCardId As Long?
    Private ReadOnly _actorUserId As Long?
    Private ReadOnly _actorName As String

    Public Sub New(ByVal provider As IDbProvider, ByVal guard As AccessGuard, _
                   ByVal stockIssueLineId As Long, ByVal jobCardId As Long?, _
                   ByVal actorUserId As Long?, ByVal actorName As String)
        _provider = provider
        _guard = guard
        _stockIssueLineId = stockIssueLineId
        _jobCardId = jobCardId
        _actorUserId = actorUserId
        _actorName = actorName
        BuildUi()
    End Sub

    Private Sub BuildUi()
        Me.Text = "Return Part"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterParent
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ClientSize = New Size(420, 250)
        Me.Font = UiTheme.BaseFont

        Me.Controls.Add(New Label() With {.Text = "Quantity", .Location = New Point(20, 20), .Size = New Size(100, 22)})
        ' The quantity defaults to one part.
        _txtQty = New TextBox() With {.Location = New Point(130, 18), .Width = 120, .Text = "1"}
        Me.Controls.Add(_txtQty)

        Me.Controls.Add(New Label() With {.Text = "Type", .Location = New Point(20, 58), .Size = New Size(100, 22)})
        _cboType = New ComboBox() With {.Location = New Point(130, 56), .Width = 260, .DropDownStyle = ComboBoxStyle.DropDownList}
        Me.Controls.Add(_cboType)

        ' Restocking is ticked by default and passed as the RestockToInventory flag. Choosing a
        ' return type here does not change it.
        _chkRestock = New CheckBox() With {.Text = "Restock to inventory (good part)", .Location = New Point(130, 94), .Width = 260, .Checked = True}
        Me.Controls.Add(_chkRestock)

        Me.Controls.Add(New Label() With {.Text = "Reason", .Location = New Point(20, 128), .Size = New Size(100, 22)})
        _txtReason = New TextBox() With {.Location = New Point(130, 126), .Width = 260}
        Me.Controls.Add(_txtReason)

        _lblInfo = New Label() With {.Location = New Point(20, 162), .Size = New Size(370, 24), .ForeColor = Color.DimGray}
        Me.Controls.Add(_lblInfo)

        _btnReturn = New Button() With {.Text = "Return", .Location = New Point(214, 202), .Size = New Size(84, 32)}
        AddHandler _btnReturn.Click, AddressOf OnReturn
        Dim btnCancel = New Button() With {.Text = "Cancel", .Location = New Point(306, 202), .Size = New Size(84, 32), .DialogResult = DialogResult.Cancel}
        Me.Controls.AddRange(New Control() {_btnReturn, btnCancel})
        Me.CancelButton = btnCancel
    End Sub

    Private Sub frmPartReturn_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ' "Good" is preselected on Load, so the return type sent is never empty once Load has run.
        For Each t In New String() {"Good", "Defective", "Warranty"}
            _cboType.Items.Add(t)
        Next
        _cboType.SelectedIndex = 0
    End Sub

    Private Sub OnReturn(ByVal sender As Object, ByVal e As EventArgs)
        ' Only permission and quantity are checked here. Unlike the stock adjustment, an empty
        ' reason is allowed and sent as an empty string.
        If _guard IsNot Nothing AndAlso Not _guard.CanAccess("Inventory.Return") Then
            _lblInfo.Text = "You do not have permission to return parts."
            Return
        End If
        Dim qty As Decimal
        ' The quantity must be strictly positive. For example, "0", "-1" and blank are rejected,
        ' while "2.5" is accepted.
        If Decimal.TryParse(_txtQty.Text.Trim(), qty) = False OrElse qty <= 0D Then
            _lblInfo.Text = "Enter a quantity greater than zero."
            Return
        End If

        ' Any exception from ReturnPart is shown in _lblInfo, and the dialog stays open for
        ' another try.
        Try
            Dim svc As New InventoryService(_provider)
            svc.ReturnPart(New PartReturn() With {
                .StockIssueLineId = _stockIssueLineId,
                .JobCardId = _jobCardId,
                .Quantity = qty,
                .ReturnType = Convert.ToString(_cboType.SelectedItem),
                .ReturnReason = _txtReason.Text.Trim(),
                .RestockToInventory = _chkRestock.Checked
            }, _actorUserId, _actorName)
            ' OK is set only after ReturnPart succeeds, which is what TestReturned reports.
            Me.DialogResult = DialogResult.OK
            Me.Close()
        Catch ex As Exception
            _lblInfo.Text = ex.Message
        End Try
    End Sub

    Friend Sub TestInit()
        frmPartReturn_Load(Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' The reason box is never set here, so the return is sent with whatever reason text is already
    ''' present, which is empty on a fresh dialog.
    ''' </summary>
    Friend Sub TestReturn(ByVal qty As Decimal, ByVal returnType As String, ByVal restock As Boolean)
        UiInteractable.Guard(_txtQty, "frmPartReturn.TestReturn(qty)", False)
        UiInteractable.Guard(_cboType, "frmPartReturn.TestReturn(type)", False)
        UiInteractable.Guard(_chkRestock, "frmPartReturn.TestReturn(restock)", False)
        UiInteractable.Guard(_btnReturn, "frmPartReturn.TestReturn(press Return)", False)
        _txtQty.Text = qty.ToString(Globalization.CultureInfo.CurrentCulture)
        _cboType.SelectedItem = returnType
        _chkRestock.Checked = restock
        OnReturn(Nothing, EventArgs.Empty)
    End Sub
    Friend ReadOnly Property TestReturned As Boolean
        Get
            Return Me.DialogResult = DialogResult.OK
        End Get
    End Property
    Friend ReadOnly Property TestError As String
        Get
            Return _lblInfo.Text
        End Get
    End Property
End Class
