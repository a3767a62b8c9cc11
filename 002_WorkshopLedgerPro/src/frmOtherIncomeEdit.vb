Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Globalization
Imports System.Windows.Forms
Imports WorkshopLedgerPro.Licensing

''' <summary>
''' Record income — banked money that is not a customer payment (grant, loan, scrap sale, etc.).
''' The category comes from the active income categories. Requires OtherIncome.Record permission.
''' </summary>
Public Class frmOtherIncomeEdit
    Inherits ThemedForm

    Private ReadOnly _provider As IDbProvider
    ''' <summary>
    ''' When the guard is Nothing, OnSave skips the permission check entirely.
    ''' </summary>
    Private ReadOnly _guard As AccessGuard
    Private ReadOnly _actorUserId As Long?
    Private ReadOnly _actorName As String

    Private _cboCategory As ComboBox
    Private _txtAmount As TextBox
    Private _txtDescription As TextBox
    Private _cboMethod As ComboBox
    Private _txtFrom As TextBox
    Private _btnSave As Button
    Private _lblInfo As Label

    ''' <summary>The id of the income row recorded by a successful save (read after DialogResult=OK).</summary>
    Public Property SavedIncomeId As Long

    Public Sub New(provider As IDbProvider, guard As AccessGuard, actorUserId As Long?, actorName As String)
        _provider = provider
        _guard = guard
        _actorUserId = actorUserId
        _actorName = actorName
        ' The lists are left empty here and filled on Load.
        BuildUi()
    End Sub

    Private Sub BuildUi()
        Text = "Record income"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MaximizeBox = False
        MinimizeBox = False
        ClientSize = New Size(460, 300)
        Font = UiTheme.BaseFont

        Controls.Add(New Label With {.Text = "Category", .Location = New Point(20, 22), .Size = New Size(120, 22)})
        ' DropDownList limits both lists to their loaded items. With nothing selected,
        ' Convert.ToString on the empty SelectedItem yields an empty string, and OnSave sends
        ' that.
        _cboCategory = New ComboBox With {.Location = New Point(150, 20), .Width = 280, .DropDownStyle = ComboBoxStyle.DropDownList}
        Controls.Add(New Label With {.Text = "Amount (₦)", .Location = New Point(20, 60), .Size = New Size(120, 22)})
        _txtAmount = New TextBox With {.Location = New Point(150, 58), .Width = 140}
        Controls.Add(New Label With {.Text = "Description", .Location = New Point(20, 98), .Size = New Size(120, 22)})
        _txtDescription = New TextBox With {.Location = New Point(150, 96), .Width = 280}
        Controls.Add(New Label With {.Text = "Method", .Location = New Point(20, 136), .Size = New Size(120, 22)})
        _cboMethod = New ComboBox With {.Location = New Point(150, 134), .Width = 180, .DropDownStyle = ComboBoxStyle.DropDownList}
        Controls.Add(New Label With {.Text = "Received from", .Location = New Point(20, 174), .Size = New Size(120, 22)})
        _txtFrom = New TextBox With {.Location = New Point(150, 172), .Width = 280}

        ' Shows validation and service errors. OnSave clears it first, so after a successful save
        ' it is empty.
        _lblInfo = New Label With {.Location = New Point(20, 212), .Size = New Size(410, 34), .ForeColor = Color.Firebrick}

        _btnSave = New Button With {.Text = "Record", .Location = New Point(236, 252), .Size = New Size(94, 32)}
        AddHandler _btnSave.Click, AddressOf OnSave
        ' Its DialogResult closes the modal dialog with Cancel and without saving.
        Dim btnCancel As New Button With {.Text = "Cancel", .Location = New Point(338, 252), .Size = New Size(94, 32), .DialogResult = DialogResult.Cancel}

        Controls.AddRange(New Control() {_cboCategory, _txtAmount, _txtDescription, _cboMethod, _txtFrom, _lblInfo, _btnSave, btnCancel})
        Me.CancelButton = btnCancel
    End Sub

    Private Sub frmOtherIncomeEdit_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Only the categories CashCategoryService lists as active for "Income" are offered, in the
        ' order it returns them.
        For Each c As String In New CashCategoryService(_provider).ActiveNames("Income")
            _cboCategory.Items.Add(c)
        Next
        ' With no active income categories, the list stays empty and nothing is selected.
        If _cboCategory.Items.Count > 0 Then
            _cboCategory.SelectedIndex = 0
        End If
        ' These strings are stored verbatim as the payment method, so the spellings here are what
        ' end up in the record. "Cash", at index 0, is the default.
        For Each m As String In {"Cash", "BankTransfer", "POS", "Cheque", "MobileTransfer"}
            _cboMethod.Items.Add(m)
        Next
        _cboMethod.SelectedIndex = 0
    End Sub

    Private Sub OnSave(sender As Object, e As EventArgs)
        _lblInfo.Text = ""
        ' Permission is checked at save time, not on open, so a user without OtherIncome.Record
        ' can still open and fill the form but cannot record.
        If _guard IsNot Nothing AndAlso Not _guard.CanAccess("OtherIncome.Record") Then
            _lblInfo.Text = "You do not have permission to record income."
            Return
        End If
        Dim amount As Decimal
        ' The amount is trimmed and parsed with the current culture. "abc", "0" and "-5" all get
        ' the same message, while "250.75" passes as 250.75 where the culture uses a dot for
        ' decimals.
        If Not Decimal.TryParse(_txtAmount.Text.Trim(), amount) OrElse amount <= 0 Then
            _lblInfo.Text = "Enter an amount greater than zero."
            Return
        End If
        Try
            Dim oi As New OtherIncome() With {
                .Category = Convert.ToString(_cboCategory.SelectedItem), .Amount = amount,
                .Description = _txtDescription.Text.Trim(), .PaymentMethod = Convert.ToString(_cboMethod.SelectedItem),
                .ReceivedFromName = _txtFrom.Text.Trim()
            }
            ' Record's returned id is stored before the dialog closes, so the caller can read it
            ' after OK. If Record throws, the form stays open, shows the message and leaves
            ' SavedIncomeId unchanged.
            Me.SavedIncomeId = (New OtherIncomeService(_provider)).Record(oi, _actorUserId, _actorName)
            Me.DialogResult = DialogResult.OK
            Me.Close()
        Catch ex As Exception
            _lblInfo.Text = ex.Message
        End Try
    End Sub

    Friend Sub TestInit()
        ' Fills both lists without showing the form.
        frmOtherIncomeEdit_Load(Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>Drives the user interaction: pick category / enter amount and description / pick
    ''' method, type received-from, press Record, read the result. UiInteractable.Guard every control.</summary>
    Friend Sub TestRecord(category As String, amount As Decimal, description As String,
                          method As String, receivedFrom As String)
        ' Every control is guarded before any value is set, so a blocked control throws while the
        ' form is still untouched.
        UiInteractable.Guard(_cboCategory, "frmOtherIncomeEdit.TestRecord(category)")
        UiInteractable.Guard(_txtAmount, "frmOtherIncomeEdit.TestRecord(amount)")
        UiInteractable.Guard(_txtDescription, "frmOtherIncomeEdit.TestRecord(description)")
        UiInteractable.Guard(_cboMethod, "frmOtherIncomeEdit.TestRecord(method)")
        UiInteractable.Guard(_txtFrom, "frmOtherIncomeEdit.TestRecord(receivedFrom)")
        UiInteractable.Guard(_btnSave, "frmOtherIncomeEdit.TestRecord(press Record)")
        _cboCategory.SelectedItem = category
        ' Current-culture formatting writes 1500.5 with the same decimal separator OnSave parses.
        _txtAmount.Text = amount.ToString(CultureInfo.CurrentCulture)
        _txtDescription.Text = description
        _cboMethod.SelectedItem = method
        _txtFrom.Text = receivedFrom
        ' The values go through the same checks as a real press. The outcome is read through
        ' TestError, which is empty on success, or through SavedIncomeId.
        OnSave(Nothing, EventArgs.Empty)
    End Sub

    Friend ReadOnly Property TestError As String
        Get
            Return _lblInfo.Text
        End Get
    End Property

End Class
