Option Strict On
Option Explicit On

''' <summary>
''' Searchable customer/vehicle picker for starting a job card. Type a name
''' or a phone-number prefix to narrow the customer list, pick a customer,
''' then pick one of their vehicles (the customer must already exist). New
''' customers go through frmCustomerEdit; new vehicles for the chosen
''' customer go through frmVehicleEdit and land straight back here.
''' </summary>
Public Class frmPickCustomerVehicle

    Private ReadOnly _provider As IDbProvider
    Private ReadOnly _custRepo As CustomerRepository
    Private ReadOnly _vehRepo As VehicleRepository

    ''' <summary>
    ''' Stays 0 until OnOk accepts a selection, so callers can read it only after the dialog returns
    ''' OK.
    ''' </summary>
    Public Property PickedCustomerId As Long
    ''' <summary>
    ''' Stays 0 when the dialog runs in customer-only mode and no vehicle row is current.
    ''' </summary>
    Public Property PickedVehicleId As Long
    ''' <summary>
    ''' Not used by this form itself; it is handed to the customer and vehicle edit dialogs along
    ''' with _actorName.
    ''' </summary>
    Private ReadOnly _actorUserId As Long?
    Private ReadOnly _actorName As String
    Private ReadOnly _allowCustomerOnly As Boolean

    ''' <param name="allowCustomerOnly">When True (receipt flow), picking a
    ''' customer (with no specific vehicle) is allowed; PickedVehicleId just
    ''' stays 0. Job-start keeps the default (requires a vehicle).</param>
    Public Sub New(provider As IDbProvider, Optional actorUserId As Long? = Nothing,
                   Optional actorName As String = Nothing, Optional allowCustomerOnly As Boolean = False)
        _provider = provider
        _custRepo = New CustomerRepository(provider)
        _vehRepo = New VehicleRepository(provider)
        _actorUserId = actorUserId
        _actorName = actorName
        _allowCustomerOnly = allowCustomerOnly
        ' Controls are built here rather than on Load, so the first customer query (run from the
        ' Load handler) always finds the search box and both grids in place.
        BuildUi()
    End Sub

    Private Sub BuildUi()
        Text = "Select customer and vehicle"
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Drawing.Size(720, 460)
        MyBase.Font = UiTheme.BaseFont

        ' --- Search bar (name or phone prefix) + New customer ---------------
        _txtSearch = New TextBox() With {.Location = New Drawing.Point(12, 12), .Size = New Drawing.Size(360, 24)}
        ' Every keystroke re-runs the repository search and rebinds both grids.
        AddHandler _txtSearch.TextChanged, Sub(s, e) RefreshCustomers()
        Dim btnNewCust As New Button() With {.Text = "New customer", .Location = New Drawing.Point(380, 10), .Size = New Drawing.Size(120, 28)}
        AddHandler btnNewCust.Click, AddressOf OnNewCustomer
        Controls.AddRange(New Control() {_txtSearch, btnNewCust})

        ' --- Two grids side by side -----------------------------------------
        Controls.Add(New Label() With {.Text = "Customers", .Location = New Drawing.Point(12, 44), .Size = New Drawing.Size(200, 20)})
        _gridCustomers = Grid(12, 66, 344)
        ' Moving the customer selection reloads the vehicle list, so the vehicle grid only ever
        ' shows the current customer's vehicles.
        AddHandler _gridCustomers.SelectionChanged, Sub(s, e) RefreshVehicles()
        Controls.Add(_gridCustomers)

        Controls.Add(New Label() With {.Text = "Vehicles", .Location = New Drawing.Point(368, 44), .Size = New Drawing.Size(200, 20)})
        _gridVehicles = Grid(368, 66, 340)
        Controls.Add(_gridVehicles)

        Dim btnAddVehicle As New Button() With {.Text = "Add vehicle", .Location = New Drawing.Point(368, 372), .Size = New Drawing.Size(120, 30)}
        AddHandler btnAddVehicle.Click, AddressOf OnAddVehicle

        ' --- Bottom bar -------------------------------------------------------
        _lblError = New Label() With {.Location = New Drawing.Point(12, 420), .Size = New Drawing.Size(440, 24), .ForeColor = Drawing.Color.Firebrick}
        ' The label follows the mode: "Continue" for customer-only, "Start job" when a vehicle is
        ' required.
        _btnOk = New Button() With {.Text = If(_allowCustomerOnly, "Continue", "Start job"), .Location = New Drawing.Point(500, 416), .Size = New Drawing.Size(100, 30)}
        AddHandler _btnOk.Click, AddressOf OnOk
        ' A button with DialogResult Cancel closes the modal form without running OnOk, so the
        ' Picked ids stay 0.
        Dim btnCancel As New Button() With {.Text = "Cancel", .Location = New Drawing.Point(608, 416), .Size = New Drawing.Size(100, 30), .DialogResult = DialogResult.Cancel}
        Controls.AddRange(New Control() {btnAddVehicle, _lblError, _btnOk, btnCancel})
        CancelButton = btnCancel
    End Sub

    ''' <summary>
    ''' Both grids share this setup: read-only, fixed 300 height, one full-row selection, so
    ''' CurrentRow identifies exactly one record.
    ''' </summary>
    Private Function Grid(x As Integer, y As Integer, w As Integer) As DataGridView
        Dim g As New DataGridView() With {
            .Location = New Drawing.Point(x, y), .Size = New Drawing.Size(w, 300),
            .ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        }
        Return g
    End Function

    Private Sub frmPickCustomerVehicle_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        RefreshCustomers()
    End Sub

    Private Sub RefreshCustomers()
        Dim term As String = _txtSearch.Text.Trim()
        ' A mostly-digit search (at least three digits) is treated as a phone
        ' prefix; everything else falls back to a name search.
        Dim matches As List(Of Customer)
        ' Example: "555-12" has 5 digits in 6 characters, so it goes to SearchByPhone; "12a" has
        ' only 2 digits, so it goes to SearchByName.
        If term.Length > 0 AndAlso IsMostlyDigits(term) Then
            matches = _custRepo.SearchByPhone(term)
        Else
            matches = _custRepo.SearchByName(term)
        End If
        Dim dt As New DataTable()
        dt.Columns.Add("CustomerId", GetType(Long))
        dt.Columns.Add("Name", GetType(String))
        dt.Columns.Add("Phone", GetType(String))
        ' The list is cut after 200 rows; the check follows the add, so at most 200 rows are
        ' shown.
        Dim shown As Integer = 0
        For Each c As Customer In matches
            dt.Rows.Add(c.CustomerId, c.FullName, c.PhoneNumber)
            shown = shown + 1
            If shown >= 200 Then Exit For
        Next
        _gridCustomers.DataSource = dt
        ' The id column only exists after binding, and it stays hidden but readable by SelectedId.
        If _gridCustomers.Columns.Contains("CustomerId") Then _gridCustomers.Columns("CustomerId").Visible = False
        ' Called explicitly so the vehicle grid matches whatever customer is current after the
        ' rebind.
        RefreshVehicles()
    End Sub

    Private Sub RefreshVehicles()
        Dim dt As New DataTable()
        dt.Columns.Add("VehicleId", GetType(Long))
        dt.Columns.Add("Plate", GetType(String))
        dt.Columns.Add("Make", GetType(String))
        dt.Columns.Add("Model", GetType(String))
        Dim custId As Long = SelectedId(_gridCustomers, "CustomerId")
        ' With no current customer the table keeps its columns but no rows, so the vehicle grid
        ' shows empty headers.
        If custId <> 0 Then
            Dim vehicles = _vehRepo.ListByCustomer(custId)
            For Each v As Vehicle In vehicles
                dt.Rows.Add(v.VehicleId, v.PlateNumber, v.Make, v.Model)
            Next
        End If
        _gridVehicles.DataSource = dt
        If _gridVehicles.Columns.Contains("VehicleId") Then _gridVehicles.Columns("VehicleId").Visible = False
    End Sub

    Private Sub OnNewCustomer(sender As Object, e As EventArgs)
        Using frm As New frmCustomerEdit(_provider, 0, _actorUserId, _actorName)
            frm.ShowDialog(Me)
            ' Runs whatever the dialog result is; a newly saved customer appears only if it
            ' matches the current search text.
            RefreshCustomers()
        End Using
    End Sub

    Private Sub OnAddVehicle(sender As Object, e As EventArgs)
        Dim custId As Long = SelectedId(_gridCustomers, "CustomerId")
        ' Without a current customer there is no owner for a new vehicle, so the edit dialog is
        ' never opened.
        If custId = 0 Then
            _lblError.Text = "Select a customer first."
            Return
        End If
        Using frm As New frmVehicleEdit(_provider, custId, 0, _actorUserId, _actorName)
            ' Only a confirmed save reloads the list; cancelling leaves the grid as it was.
            If frm.ShowDialog(Me) = DialogResult.OK Then
                RefreshVehicles()
            End If
        End Using
    End Sub

    Private Sub OnOk(sender As Object, e As EventArgs)
        Dim cid As Long = SelectedId(_gridCustomers, "CustomerId")
        Dim vid As Long = SelectedId(_gridVehicles, "VehicleId")
        ' The customer check runs first, so with nothing selected the message depends on the mode
        ' even when a vehicle is also missing.
        If cid = 0 Then
            _lblError.Text = If(_allowCustomerOnly, "Select a customer.", "Select a customer and one of their vehicles.")
            Return
        End If
        ' Example: cid 42, vid 0 passes in customer-only mode with PickedVehicleId 0, but is
        ' rejected in job-start mode.
        If vid = 0 AndAlso Not _allowCustomerOnly Then
            _lblError.Text = "Select one of the customer's vehicles."
            Return
        End If
        PickedCustomerId = cid
        PickedVehicleId = vid
        ' Setting DialogResult on a modal form ends ShowDialog with OK.
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Friend Sub TestSearch(term As String)
        ' Setting Text raises TextChanged, so the customer search runs before this returns.
        _txtSearch.Text = term
    End Sub

    Friend Sub TestSelectCustomer(customerId As Long)
        For Each row As DataGridViewRow In _gridCustomers.Rows
            If row.IsNewRow Then Continue For
            If row.Cells("CustomerId").Value Is Nothing Then Continue For
            ' Ids are compared as Int64 because the bound cell holds a boxed Long from the
            ' DataTable.
            If Convert.ToInt64(row.Cells("CustomerId").Value) = customerId Then
                ' First visible cell — the CustomerId column is hidden.
                For Each col As DataGridViewColumn In _gridCustomers.Columns
                    If col.Visible Then
                        ' A hidden cell cannot become the current cell, so the first visible one
                        ' is used; the change in current row reloads the vehicle grid. An id that
                        ' is not found leaves the selection unchanged.
                        _gridCustomers.CurrentCell = row.Cells(col.Index)
                        Return
                    End If
                Next
                Return
            End If
        Next
    End Sub

    Friend Function TestConfirm() As Boolean
        UiInteractable.Guard(_btnOk, "frmPickCustomerVehicle.TestConfirm(press OK)", False)
        OnOk(Nothing, EventArgs.Empty)
        ' True only when OnOk passed validation; on failure the reason is readable through
        ' TestError.
        Return DialogResult = DialogResult.OK
    End Function

    Friend ReadOnly Property TestError As String
        Get
            Return _lblError.Text
        End Get
    End Property

    Friend ReadOnly Property TestAllowCustomerOnly As Boolean
        Get
            Return _allowCustomerOnly
        End Get
    End Property

    Private Shared Function SelectedId(grid As DataGridView, column As String) As Long
        ' Zero doubles as "nothing selected" for every caller, so a record whose id is really 0
        ' could never be picked.
        If grid.CurrentRow Is Nothing Then Return 0
        If Not grid.Columns.Contains(column) Then Return 0
        Dim v As Object = grid.CurrentRow.Cells(column).Value
        ' Rows without a value, including DBNull from the bound table, also count as no selection.
        If v Is Nothing OrElse Convert.IsDBNull(v) Then Return 0
        Return Convert.ToInt64(v)
    End Function

    ' True when the search term is a (nearly) pure phone-number entry --
    ' at most one non-digit character and at least three digits.
    Private Shared Function IsMostlyDigits(term As String) As Boolean
        Dim digits As Integer = 0
        For Each ch As Char In term
            If Char.IsDigit(ch) Then digits = digits + 1
        Next
        ' Example: "+61 4" has 3 digits in 5 characters; 3 is less than 4, so it is searched by
        ' name.
        Return digits >= term.Length - 1 AndAlso digits >= 3
    End Function
End Class
