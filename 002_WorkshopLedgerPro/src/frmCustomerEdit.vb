Imports System.Data
Imports System.Windows.Forms

''' <summary>
''' Dialog for adding or editing a customer. Vehicle actions stay disabled until the customer has an
''' id. After the first save of a new customer, _customerId takes the new id and the form stays
''' open, now working as an edit.
''' </summary>
Public Class frmCustomerEdit
    Inherits ThemedForm

    Private ReadOnly _provider As IDbProvider
    Private ReadOnly _repo As CustomerRepository
    Private ReadOnly _vehicles As VehicleRepository
    ''' <summary>
    ''' Not ReadOnly because OnSaveCustomer replaces 0 with the inserted id. 0 means unsaved, and it
    ''' blocks RefreshVehicles, OnToggleActive and the history button.
    ''' </summary>
    Private _customerId As Long
    ''' <summary>
    ''' Holds the loaded or just-inserted customer. Both save and toggle reuse this object, so
    ''' fields the form does not show, such as IsActive, carry across updates.
    ''' </summary>
    Private _current As Customer

    ' Detail controls.
    Private _txtName As TextBox
    Private _btnSaveCustomer As Button
    Private _txtPhone As TextBox
    Private _txtWhatsApp As TextBox
    Private _txtEmail As TextBox
    Private _txtAddress As TextBox
    Private _cboType As ComboBox
    Private _grid As DataGridView
    Private _btnAddVehicle As Button
    Private _btnEditVehicle As Button
    Private _btnHistory As Button
    Private _btnActive As Button
    Private _lblError As Label

    ''' <summary>
    ''' Set only after a successful insert or update, so it stays 0 if the dialog closes before any
    ''' save.
    ''' </summary>
    Public Property SavedCustomerId As Long
    Private ReadOnly _actorUserId As Long?
    Private ReadOnly _actorName As String

    ''' <summary>Pass 0 to add a new customer, or an existing id to edit.</summary>
    Public Sub New(provider As IDbProvider, Optional customerId As Long = 0,
                   Optional actorUserId As Long? = Nothing, Optional actorName As String = Nothing)
        _provider = provider
        _repo = New CustomerRepository(provider)
        _vehicles = New VehicleRepository(provider)
        _customerId = customerId
        _actorUserId = actorUserId
        _actorName = actorName
        ' Controls exist from here on. Field values are filled later by the Load handler.
        BuildUi()
    End Sub

    Private Sub BuildUi()
        ' The title reflects the mode at construction and is not changed after a new customer's
        ' first save.
        Text = If(_customerId = 0, "New customer", "Customer")
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(600, 524)
        MinimumSize = New Size(560, 484)
        Font = UiTheme.BaseFont

        ' ---- customer details ----
        _txtName = Field("Full name", 16)
        ' Rows are 36 px apart from y 16, which puts Type at 196 beside the two action buttons.
        _txtPhone = Field("Phone", 52)
        _txtWhatsApp = Field("WhatsApp", 88)
        _txtEmail = Field("Email", 124)
        _txtAddress = Field("Address", 160)
        Controls.Add(New Label With {.Text = "Type", .Location = New Point(16, 198),
                                     .AutoSize = True})
        _cboType = New ComboBox With {.Location = New Point(118, 196), .Size = New Size(180, 24),
                                      .DropDownStyle = ComboBoxStyle.DropDown}
        _cboType.Items.AddRange({"Individual", "Company", "Fleet"})
        ' Default for a new customer. Load overwrites it when editing.
        _cboType.Text = "Individual"
        Controls.Add(_cboType)

        _btnSaveCustomer = New Button With {.Text = "Save customer", .Location = New Point(306, 194),
                                            .Size = New Size(130, 30)}
        AddHandler _btnSaveCustomer.Click, AddressOf OnSaveCustomer
        ' Disabled until EnableVehicles(True) runs, after the customer exists.
        _btnActive = New Button With {.Text = "Deactivate", .Location = New Point(446, 194),
                                      .Size = New Size(140, 30), .Enabled = False}
        AddHandler _btnActive.Click, AddressOf OnToggleActive
        Controls.AddRange({_btnSaveCustomer, _btnActive})

        ' ---- vehicles for this customer ----
        Controls.Add(New Label With {.Text = "Vehicles", .Location = New Point(16, 236),
                                     .AutoSize = True, .Font = New Font("Segoe UI", 10.5F, FontStyle.Bold)})
        ' Read-only with single full-row selection, so CurrentRow identifies exactly one vehicle
        ' for edit and history.
        _grid = New DataGridView With {.Location = New Point(16, 262), .Size = New Size(568, 150),
                                       .ReadOnly = True, .AllowUserToAddRows = False,
                                       .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
                                       .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
                                       .RowHeadersVisible = False, .MultiSelect = False}
        ' History is enabled only when the customer is saved and the current row yields a nonzero
        ' VehicleId.
        AddHandler _grid.SelectionChanged, Sub(s, e) _btnHistory.Enabled =
            (_customerId <> 0 AndAlso SelectedVehicleId() <> 0)
        Controls.Add(_grid)

        _btnAddVehicle = New Button With {.Text = "Add vehicle", .Location = New Point(16, 420),
                                          .Size = New Size(120, 30), .Enabled = False}
        _btnEditVehicle = New Button With {.Text = "Edit vehicle", .Location = New Point(142, 420),
                                           .Size = New Size(120, 30), .Enabled = False}
        _btnHistory = New Button With {.Text = "Service history", .Location = New Point(268, 420),
                                       .Size = New Size(140, 30), .Enabled = False}
        AddHandler _btnAddVehicle.Click, AddressOf OnAddVehicle
        AddHandler _btnEditVehicle.Click, AddressOf OnEditVehicle
        AddHandler _btnHistory.Click, AddressOf OnVehicleHistory

        _lblError = New Label With {.Location = New Point(16, 456), .Size = New Size(470, 52),
                                    .ForeColor = Color.Firebrick}

        ' Close always returns OK, whether or not anything was saved. SavedCustomerId is what
        ' shows whether a save happened.
        Dim close As New Button With {.Text = "Close", .Location = New Point(484, 420),
                                       .Size = New Size(100, 30), .DialogResult = DialogResult.OK}
        Controls.AddRange({_btnAddVehicle, _btnEditVehicle, _btnHistory, _lblError, close})
    End Sub

    ''' <summary>
    ''' Label is AutoSize. The text box starts at x 118 with width 466, so it ends at the 584 right
    ''' edge used by the grid.
    ''' </summary>
    Private Function Field(label As String, y As Integer) As TextBox
        Controls.Add(New Label With {.Text = label, .Location = New Point(16, y + 2),
                                     .AutoSize = True})
        Dim tb As New TextBox With {.Location = New Point(118, y), .Size = New Size(466, 24)}
        Controls.Add(tb)
        Return tb
    End Function

    Private Sub frmCustomerEdit_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Vehicle actions are enabled for any nonzero id, even when GetById returns Nothing.
        If _customerId <> 0 Then
            _current = _repo.GetById(_customerId)
            If _current IsNot Nothing Then
                _txtName.Text = _current.FullName
                _txtPhone.Text = _current.PhoneNumber
                _txtWhatsApp.Text = _current.WhatsAppNumber
                _txtEmail.Text = _current.EmailAddress
                _txtAddress.Text = _current.Address
                _cboType.Text = _current.CustomerType
            End If
            EnableVehicles(True)
            RefreshVehicles()
        End If
    End Sub

    Private Sub OnSaveCustomer(sender As Object, e As EventArgs)
        ' The colour is reset because a previous toggle may have left the label DimGray for an
        ' info message.
        _lblError.Text = "" : _lblError.ForeColor = Color.Firebrick
        ' Whitespace-only counts as empty for name and phone, but the values are stored untrimmed.
        If _txtName.Text.Trim().Length = 0 OrElse _txtPhone.Text.Trim().Length = 0 Then
            _lblError.Text = "Name and phone are required."
            Return
        End If
        ' Reject an un-routable email before touching the database.
        If Not InputRules.IsEmailOrBlank(_txtEmail.Text) Then
            _lblError.Text = "Enter a valid email address (for example ada@example.com), " &
                             "or leave it blank."
            Return
        End If

        Try
            ' Reusing _current keeps IsActive and any unshown fields intact on update.
            Dim c As Customer = If(_current, New Customer())
            c.FullName = _txtName.Text
            c.PhoneNumber = _txtPhone.Text
            c.WhatsAppNumber = _txtWhatsApp.Text
            c.EmailAddress = _txtEmail.Text
            c.Address = _txtAddress.Text
            c.CustomerType = _cboType.Text

            If _customerId = 0 Then
                _customerId = _repo.Insert(c)
                ' Storing the id and object makes the next save an Update rather than a second
                ' Insert, and makes the active toggle usable.
                _current = c
            Else
                _repo.Update(c)
            End If

            SavedCustomerId = _customerId
            EnableVehicles(True)
            RefreshVehicles()
        Catch ex As Exception
            _lblError.Text = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' The history button is not set here, because only the grid selection handler drives it.
    ''' </summary>
    Private Sub EnableVehicles(enabled As Boolean)
        _btnAddVehicle.Enabled = enabled
        _btnEditVehicle.Enabled = enabled
        _btnActive.Enabled = enabled
        RefreshActiveButton()
    End Sub

    Private Sub RefreshActiveButton()
        ' The label reads Reactivate only for a loaded customer whose IsActive is False. With no
        ' customer it reads Deactivate.
        _btnActive.Text = If(_current IsNot Nothing AndAlso Not _current.IsActive,
                             "Reactivate", "Deactivate")
    End Sub

    ''' <summary>
    ''' Flips IsActive on _current and writes the whole object. That object holds the last loaded or
    ''' saved values, so unsaved text box edits are not written by this update.
    ''' </summary>
    Private Sub OnToggleActive(sender As Object, e As EventArgs)
        _lblError.Text = ""
        If _current Is Nothing OrElse _customerId = 0 Then Return
        Dim wasActive As Boolean = _current.IsActive
        Try
            _current.IsActive = Not _current.IsActive
            _repo.Update(_current)
            RefreshActiveButton()
            ' DimGray marks an information message. Errors use Firebrick.
            _lblError.ForeColor = Color.DimGray
            _lblError.Text = If(_current.IsActive,
                "Customer reactivated.",
                "Customer deactivated — hidden from pickers; existing history is kept.")
        Catch ex As Exception
            _current.IsActive = wasActive
            _lblError.ForeColor = Color.Firebrick
            _lblError.Text = ex.Message
        End Try
    End Sub

    Private Sub OnVehicleHistory(sender As Object, e As EventArgs)
        Dim id = SelectedVehicleId()
        If id <> 0 Then
            Using hist As New frmVehicleHistory(_provider, id, Nothing, Nothing, Nothing)
                hist.ShowDialog(Me)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds a fresh table on each call. The hidden VehicleId column carries the id that
    ''' SelectedVehicleId reads back from the current row.
    ''' </summary>
    Private Sub RefreshVehicles()
        If _customerId = 0 Then Return
        Dim dt As New DataTable()
        dt.Columns.Add("VehicleId", GetType(Long))
        dt.Columns.Add("Plate", GetType(String))
        dt.Columns.Add("Make", GetType(String))
        dt.Columns.Add("Model", GetType(String))
        dt.Columns.Add("Colour", GetType(String))
        For Each v In _vehicles.ListByCustomer(_customerId)
            dt.Rows.Add(v.VehicleId, v.PlateNumber, v.Make, v.Model, v.Colour)
        Next
        _grid.DataSource = dt
        ' Columns are generated from the DataSource, so the existence check runs before hiding the
        ' column.
        If _grid.Columns.Contains("VehicleId") Then _grid.Columns("VehicleId").Visible = False
    End Sub

    ''' <summary>
    ''' The actor is passed through so the vehicle dialog can offer a transfer. A transfer also
    ''' returns OK, so the refresh shows the moved vehicle under this customer.
    ''' </summary>
    Private Sub OnAddVehicle(sender As Object, e As EventArgs)
        Using dlg As New frmVehicleEdit(_provider, _customerId, 0, _actorUserId, _actorName)
            If dlg.ShowDialog(Me) = DialogResult.OK Then RefreshVehicles()
        End Using
    End Sub

    Private Sub OnEditVehicle(sender As Object, e As EventArgs)
        ' Edit stays enabled without a selection, so a missing row gives id 0 and nothing opens.
        Dim id = SelectedVehicleId()
        If id <> 0 Then
            Using dlg As New frmVehicleEdit(_provider, _customerId, id, _actorUserId, _actorName)
                If dlg.ShowDialog(Me) = DialogResult.OK Then RefreshVehicles()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Returns 0 when there is no current row or the cell holds Nothing or DBNull. Otherwise it
    ''' converts the cell to Long.
    ''' </summary>
    Private Function SelectedVehicleId() As Long
        If _grid.CurrentRow Is Nothing Then Return 0
        Dim value = _grid.CurrentRow.Cells("VehicleId").Value
        If value Is Nothing OrElse Convert.IsDBNull(value) Then Return 0
        Return Convert.ToInt64(value)
    End Function

    ' ====================================================================
    ' Test-only hooks (Interaction coverage).
    ' ====================================================================
    Friend WriteOnly Property TestName As String
        Set(value As String)
            ' Writes only the text box. Nothing is stored until TestSave runs the save path.
            _txtName.Text = value
        End Set
    End Property
    Friend WriteOnly Property TestPhone As String
        Set(value As String)
            _txtPhone.Text = value
        End Set
    End Property
    Friend Sub TestSave()
        ' Checks the Save button through UiInteractable.Guard before calling the click handler
        ' directly.
        UiInteractable.Guard(_btnSaveCustomer, "frmCustomerEdit.TestSave(press Save customer)", False)
        OnSaveCustomer(Nothing, EventArgs.Empty)
    End Sub
    Friend ReadOnly Property TestErrorText As String
        Get
            Return If(_lblError IsNot Nothing, _lblError.Text, "")
        End Get
    End Property
    Friend ReadOnly Property TestSavedId As Long
        Get
            Return SavedCustomerId
        End Get
    End Property
    Friend ReadOnly Property TestIsActive As Boolean
        Get
            ' Reads from the repository rather than _current, so it reports the persisted state.
            Dim c As Customer = _repo.GetById(_customerId)
            Return c IsNot Nothing AndAlso c.IsActive
        End Get
    End Property
    Friend ReadOnly Property TestActiveButtonText As String
        Get
            Return _btnActive.Text
        End Get
    End Property
    Friend Sub TestToggleActive()
        OnToggleActive(Nothing, EventArgs.Empty)
    End Sub
    Friend ReadOnly Property TestVehicleCount As Integer
        Get
            ' AllowUserToAddRows is False, so this counts only vehicle rows.
            Return _grid.Rows.Count
        End Get
    End Property
    Friend Sub TestSelectVehicle(index As Integer)
        ' Out-of-range indexes are ignored. The Plate cell is used because a cell in the hidden
        ' VehicleId column cannot become the current cell.
        If index >= 0 AndAlso index < _grid.Rows.Count Then
            _grid.CurrentCell = _grid.Rows(index).Cells("Plate")
        End If
    End Sub
    Friend ReadOnly Property TestHistoryEnabled As Boolean
        Get
            Return _btnHistory.Enabled
        End Get
    End Property
End Class
