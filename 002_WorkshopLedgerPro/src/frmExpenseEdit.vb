''' <summary>Small dialog to record an <see cref="Expense"/>.</summary>
Public Class frmExpenseEdit
    Inherits ThemedForm

    Private ReadOnly _provider As IDbProvider
    ''' <summary>
    ''' Optional. When it is Nothing, OnSave skips the permission check entirely.
    ''' </summary>
    Private ReadOnly _guard As WorkshopLedgerPro.Licensing.AccessGuard
    ''' <summary>
    ''' This value and _actorName are passed unchanged to ExpenseService.Record with the expense.
    ''' </summary>
    Private ReadOnly _actorUserId As Long?
    Private ReadOnly _actorName As String
    ''' <summary>
    ''' Nothing means a general expense. A value is copied onto the saved Expense and named in the
    ''' info line.
    ''' </summary>
    Private ReadOnly _jobCardId As Long?

    Private _cboCategory As ComboBox
    Private _txtAmount As TextBox
    Private _txtDescription As TextBox
    Private _cboMethod As ComboBox
    Private _txtPaidTo As TextBox
    ''' <summary>
    ''' Shows the job or general note at first, then validation and save errors; TestError reads it.
    ''' </summary>
    Private _lblInfo As Label
    Private _btnSave As Button

    ''' <summary>The recorded expense id, or 0 if cancelled.</summary>
    Public Property SavedExpenseId As Long

    ''' <param name="jobCardId">Supplied to book the expense against a specific job
    ''' (WIP); omit for a general, non-job expense.</param>
    Public Sub New(provider As IDbProvider, guard As WorkshopLedgerPro.Licensing.AccessGuard,
                   actorUserId As Long?, actorName As String, Optional jobCardId As Long? = Nothing)
        _provider = provider
        _guard = guard
        _actorUserId = actorUserId
        _actorName = actorName
        _jobCardId = jobCardId
        BuildUi()
    End Sub

    Private Sub BuildUi()
        Text = "Record Expense"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MaximizeBox = False : MinimizeBox = False
        ClientSize = New Size(420, 320)
        Font = UiTheme.BaseFont

        ' Rows are 38 px apart. Each label sits 3 px below its row value (Category at 23) while
        ' its input sits 2 px above it (18), roughly lining up their text.
        AddRow("Category", 20)
        ' DropDownList stops free typing, so Category can only be one of the names loaded in Load,
        ' or empty when none were loaded.
        _cboCategory = New ComboBox() With {.Location = New Point(160, 18), .Width = 230,
            .DropDownStyle = ComboBoxStyle.DropDownList}
        AddRow("Amount (₦)", 58)
        _txtAmount = New TextBox() With {.Location = New Point(160, 56), .Width = 230}
        AddRow("Description", 96)
        _txtDescription = New TextBox() With {.Location = New Point(160, 94), .Width = 230}
        AddRow("Payment method", 134)
        _cboMethod = New ComboBox() With {.Location = New Point(160, 132), .Width = 230,
            .DropDownStyle = ComboBoxStyle.DropDownList}
        AddRow("Paid to", 172)
        _txtPaidTo = New TextBox() With {.Location = New Point(160, 170), .Width = 230}
        _lblInfo = New Label() With {.Location = New Point(20, 210), .Size = New Size(370, 40),
            .ForeColor = Color.DimGray}

        _btnSave = New Button() With {.Text = "Save", .Location = New Point(214, 262), .Size = New Size(84, 32)}
        ' Save has no DialogResult. OnSave closes the form itself, and only after a successful
        ' record, so validation errors keep the dialog open.
        AddHandler _btnSave.Click, AddressOf OnSave
        ' Cancel closes with DialogResult.Cancel and leaves SavedExpenseId at 0.
        Dim btnCancel As New Button() With {.Text = "Cancel", .Location = New Point(306, 262),
            .Size = New Size(84, 32), .DialogResult = DialogResult.Cancel}

        Controls.AddRange({_cboCategory, _txtAmount, _txtDescription, _cboMethod, _txtPaidTo,
                            _lblInfo, _btnSave, btnCancel})
        CancelButton = btnCancel
    End Sub

    ''' <summary>
    ''' Creates only the caption; the caller creates the matching input at the same row position.
    ''' </summary>
    Private Sub AddRow(caption As String, top As Integer)
        Controls.Add(New Label() With {.Text = caption, .Location = New Point(20, top + 3), .AutoSize = True})
    End Sub

#Region "Testing seams"

    Friend Sub TestInit()
        ' Load does not fire on a form that is never shown. Calling the handler fills both combo
        ' boxes and the info line, and it must come before TestRecord.
        frmExpenseEdit_Load(Nothing, EventArgs.Empty)
    End Sub

    Friend Sub TestRecord(category As String, amount As Decimal, description As String, paidTo As String)
        UiInteractable.Guard(_cboCategory, "frmExpenseEdit.TestRecord(category)", False)
        UiInteractable.Guard(_txtAmount, "frmExpenseEdit.TestRecord(amount)", False)
        UiInteractable.Guard(_txtDescription, "frmExpenseEdit.TestRecord(description)", False)
        UiInteractable.Guard(_txtPaidTo, "frmExpenseEdit.TestRecord(paidTo)", False)
        UiInteractable.Guard(_btnSave, "frmExpenseEdit.TestRecord(press Save)", False)
        ' Payment method is not set here and keeps what Load selected, "Cash".
        _cboCategory.SelectedItem = category
        ' Current-culture formatting writes the same decimal separator that OnSave parses.
        _txtAmount.Text = amount.ToString(System.Globalization.CultureInfo.CurrentCulture)
        _txtDescription.Text = description
        _txtPaidTo.Text = paidTo
        ' Calls the handler directly, so the same permission and input checks run as for pressing
        ' Save.
        OnSave(Nothing, EventArgs.Empty)
    End Sub

    Friend ReadOnly Property TestSavedId As Long
        Get
            Return SavedExpenseId
        End Get
    End Property

    Friend ReadOnly Property TestError As String
        Get
            Return _lblInfo.Text
        End Get
    End Property

#End Region

    Private Sub frmExpenseEdit_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The category list holds CashCategoryService's active "Expense" names, in the order it
        ' returns them.
        For Each n In New CashCategoryService(_provider).ActiveNames("Expense")
            _cboCategory.Items.Add(n)
        Next
        ' With no active categories the combo box stays empty and unselected.
        If _cboCategory.Items.Count > 0 Then _cboCategory.SelectedIndex = 0
        For Each m In {"Cash", "BankTransfer", "POS", "Cheque", "MobileTransfer"}
            _cboMethod.Items.Add(m)
        Next
        ' The method list always has five items, so index 0 ("Cash") is valid.
        _cboMethod.SelectedIndex = 0
        ' Example: job 42 shows "This expense will be booked to job #42 (adds to its WIP)."
        _lblInfo.Text = If(_jobCardId.HasValue, "This expense will be booked to job #" &
                           _jobCardId.Value & " (adds to its WIP).", "General (non-job) expense.")
    End Sub

    Private Sub OnSave(sender As Object, e As EventArgs)
        ' The checks run in order and stop at the first failure, so only one message shows at a
        ' time.
        If _guard IsNot Nothing AndAlso Not _guard.CanAccess("Expenses.Record") Then
            _lblInfo.Text = "You do not have permission to record expenses." : Return
        End If
        Dim amount As Decimal
        ' Parsed with the current culture after trimming. "abc", "0" and "-10" all fail, while "
        ' 250.00 " passes as 250 where '.' is the decimal separator.
        If Not Decimal.TryParse(_txtAmount.Text.Trim(), amount) OrElse amount <= 0D Then
            _lblInfo.Text = "Enter a valid amount greater than zero." : Return
        End If
        If _txtDescription.Text.Trim().Length = 0 Then
            _lblInfo.Text = "Enter a description." : Return
        End If
        Try
            ' Convert.ToString turns a missing selection into an empty string. SavedExpenseId is
            ' assigned only if Record returns without throwing.
            SavedExpenseId = New ExpenseService(_provider).Record(
                New Expense() With {.JobCardId = _jobCardId, .Amount = amount,
                    .Category = Convert.ToString(_cboCategory.SelectedItem), .Description = _txtDescription.Text.Trim(),
                    .PaymentMethod = Convert.ToString(_cboMethod.SelectedItem), .PaidToName = _txtPaidTo.Text.Trim()},
                _actorUserId, _actorName)
            ' The owner can read SavedExpenseId once it sees DialogResult.OK.
            DialogResult = DialogResult.OK : Close()
        Catch ex As Exception
            ' The dialog stays open showing the error so the user can correct it and retry, with
            ' SavedExpenseId unchanged.
            _lblInfo.Text = ex.Message
        End Try
    End Sub
End Class
