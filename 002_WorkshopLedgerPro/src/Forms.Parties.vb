Imports System.Globalization

''' <summary>Add / edit a price-book entry: description, category,
''' default price, notes and active flag.</summary>
Public Class frmServiceCatalogueEdit
    Inherits ThemedForm

    ''' <summary>
    ''' Connection source handed to every repository and service this form creates. Each lookup
    ''' or save builds a fresh repository or service around it rather than keeping one.
    ''' </summary>
    Private ReadOnly _provider As IDbProvider
    ''' <summary>
    ''' May be Nothing, in which case OnSave skips the permission check entirely.
    ''' </summary>
    Private ReadOnly _guard As Licensing.AccessGuard
    ''' <summary>
    ''' Zero means a new entry; any other value is the key of the entry to load and overwrite.
    ''' It also picks the window caption and decides whether Load reads from the database.
    ''' </summary>
    Private ReadOnly _id As Long
    ''' <summary>
    ''' Passed through, with _actorName, to PriceBookService.Save on every save; the user id may
    ''' be Nothing.
    ''' </summary>
    Private ReadOnly _actorUserId As Long?
    Private ReadOnly _actorName As String

    Private _txtName As TextBox
    Private _cboCategory As ComboBox
    Private _txtPrice As TextBox
    Private _txtDescription As TextBox
    Private _chkActive As CheckBox
    Private _lblError As Label

    ''' <summary>
    ''' Holds the key returned by PriceBookService.Save after a successful save. It stays at its
    ''' default 0 when validation fails or the save throws, so callers should read it only after
    ''' DialogResult is OK.
    ''' </summary>
    Public Property SavedId As Long

    Public Sub New(provider As IDbProvider, guard As Licensing.AccessGuard,
                   actorUserId As Long?, actorName As String, Optional id As Long = 0)
        _provider = provider
        _guard = guard
        _actorUserId = actorUserId
        _actorName = actorName
        _id = id
        ' Controls are built in the constructor so that Load and the test hooks can reach
        ' them; Load fills them in afterwards.
        BuildUi()
    End Sub

    Private Sub BuildUi()
        Text = If(_id = 0, "New price-book entry", "Edit price-book entry")
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MaximizeBox = False : MinimizeBox = False
        ClientSize = New Size(460, 300)
        Font = UiTheme.BaseFont

        ' Lbl draws each caption two pixels below the given y while the matching input uses
        ' the y itself, so the caption text lines up with the text inside the box.
        Lbl("Description", 18)
        _txtName = New TextBox With {.Location = New Point(150, 16), .Width = 292}
        Lbl("Category", 54)
        ' DropDown rather than DropDownList lets Text hold any typed value. OnSave reads Text,
        ' not SelectedItem, so a category outside the active list is saved exactly as typed.
        _cboCategory = New ComboBox With {.Location = New Point(150, 52), .Width = 292,
            .DropDownStyle = ComboBoxStyle.DropDown}
        ' Source the category list from JobCategoryService.
        _cboCategory.Items.AddRange(New JobCategoryService(_provider).ActiveNames().ToArray())
        Lbl("Default price (₦)", 90)
        ' Starts at "0" so a new entry passes price validation without typing; OnSave parses
        ' it with the current culture.
        _txtPrice = New TextBox With {.Location = New Point(150, 88), .Width = 140,
                                      .TextAlign = HorizontalAlignment.Right, .Text = "0"}
        Lbl("Notes", 126)
        _txtDescription = New TextBox With {.Location = New Point(150, 124), .Size = New Size(292, 56),
                                            .Multiline = True}
        _chkActive = New CheckBox With {.Text = "Active (uncheck to deactivate)",
                                        .Location = New Point(150, 190), .AutoSize = True, .Checked = True}
        Controls.AddRange({_txtName, _cboCategory, _txtPrice, _txtDescription, _chkActive})

        ' Single place for permission, validation and save errors. OnSave clears it first, so
        ' only the latest problem shows.
        _lblError = New Label With {.Location = New Point(20, 218), .Size = New Size(420, 26),
                                    .ForeColor = Color.Firebrick}
        ' Save carries no DialogResult, so the dialog stays open when validation fails; OnSave
        ' sets OK itself only after a successful save.
        Dim btnSave = New Button With {.Text = "Save", .Location = New Point(256, 254), .Size = New Size(84, 32)}
        AddHandler btnSave.Click, AddressOf OnSave
        Dim btnCancel = New Button With {.Text = "Cancel", .Location = New Point(348, 254),
                                         .Size = New Size(94, 32), .DialogResult = DialogResult.Cancel}
        Controls.AddRange({_lblError, btnSave, btnCancel})
        ' Escape presses Cancel, which closes the dialog through its DialogResult without
        ' running any handler; Enter presses Save through AcceptButton.
        CancelButton = btnCancel
        AcceptButton = btnSave
    End Sub

    Private Sub Lbl(caption As String, top As Integer)
        Controls.Add(New Label With {.Text = caption, .Location = New Point(20, top + 2), .AutoSize = True})
    End Sub

    Private Sub frmServiceCatalogueEdit_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' New entries keep the BuildUi defaults: empty text, price "0" and Active checked.
        If _id = 0 Then Return
        Dim item = New ServiceCatalogueRepository(_provider).GetById(_id)
        ' A missing record leaves the blank form showing, without an error.
        If item Is Nothing Then Return
        _txtName.Text = item.ServiceName
        ' Category is loaded by exact text; free-form names are allowed.
        _cboCategory.Text = item.Category
        ' Written with the current culture, matching the culture-sensitive Decimal.TryParse in
        ' OnSave, so the shown value parses back unchanged on save.
        _txtPrice.Text = item.StandardLabourPrice.ToString()
        _txtDescription.Text = item.Description
        _chkActive.Checked = item.IsActive
    End Sub

    Private Sub OnSave(sender As Object, e As EventArgs)
        _lblError.Text = ""
        ' Checks run in the order permission, description, price. The first failure sets the
        ' message and returns before anything is written.
        If _guard IsNot Nothing AndAlso Not _guard.CanAccess("PriceBook.Manage") Then
            _lblError.Text = "You do not have permission to maintain the price book."
            Return
        End If
        If _txtName.Text.Trim().Length = 0 Then
            _lblError.Text = "Enter a description." : Return
        End If
        Dim price As Decimal
        ' Any text that parses as a decimal in the current culture is accepted, including
        ' zero.
        If Not Decimal.TryParse(_txtPrice.Text.Trim(), price) Then
            _lblError.Text = "Enter a valid price." : Return
        End If
        Try
            ' An edit re-reads the entry from the database instead of reusing the copy shown
            ' at Load, then overwrites only these five fields with the trimmed form values.
            ' Any other stored fields of the entry keep their values.
            Dim item = If(_id = 0, New ServiceCatalogueItem(), New ServiceCatalogueRepository(_provider).GetById(_id))
            item.ServiceName = _txtName.Text.Trim()
            item.Category = _cboCategory.Text.Trim()
            item.StandardLabourPrice = price
            item.Description = _txtDescription.Text.Trim()
            item.IsActive = _chkActive.Checked
            ' The service, not the repository, performs the write and receives the actor; its
            ' returned key becomes SavedId.
            SavedId = New PriceBookService(_provider).Save(item, _actorUserId, _actorName)
            DialogResult = DialogResult.OK : Close()
        Catch ex As Exception
            ' Any exception from loading or saving is shown on the form, and the dialog stays
            ' open with DialogResult unset.
            _lblError.Text = ex.Message
        End Try
    End Sub

    ' ---------- Test hooks ----------
    Friend WriteOnly Property TestName As String
        Set(value As String)
            _txtName.Text = value
        End Set
    End Property
    Friend WriteOnly Property TestCategory As String
        Set(value As String)
            _cboCategory.Text = value
        End Set
    End Property
    Friend WriteOnly Property TestPrice As String
        Set(value As String)
            _txtPrice.Text = value
        End Set
    End Property
    Friend WriteOnly Property TestActive As Boolean
        Set(value As Boolean)
            _chkActive.Checked = value
        End Set
    End Property
    Friend ReadOnly Property TestError As String
        Get
            Return _lblError.Text
        End Get
    End Property
    ''' <summary>The category dropdown contents — no hardcoded
    ''' service-type list is allowed to diverge from JobCategoryService.</summary>
    Friend ReadOnly Property TestCategoryNames As List(Of String)
        Get
            ' Reads back the combo's actual items so a test can compare them with
            ' JobCategoryService.ActiveNames.
            Dim names = New List(Of String)()
            For Each o In _cboCategory.Items
                names.Add(Convert.ToString(o))
            Next
            Return names
        End Get
    End Property
    Friend Function TestSave() As Long
        ' Runs the same permission, validation and save path as the Save button, with a null
        ' sender. It returns 0 when a new entry was not saved.
        OnSave(Nothing, EventArgs.Empty)
        Return SavedId
    End Function

End Class
''' <summary>Browse + search customers, add new, reactivate.</summary>
Public Class frmCustomers : Inherits ThemedForm

    ''' <summary>
    ''' Upper limit on grid rows. RefreshList stops adding once this many are rendered, so any
    ''' further matches from the repository are not shown.
    ''' </summary>
    Private Const MaxRows As Integer = 200

    Private ReadOnly _provider As IDbProvider
    ''' <summary>
    ''' One repository serves the form's whole lifetime for search, lookup and update; audit
    ''' writes create their own repository from _provider.
    ''' </summary>
    Private ReadOnly _repo As CustomerRepository
    Private _txtSearch As TextBox
    Private _grid As DataGridView
    Private _chkInactive As CheckBox
    Private _btnReactivate As Button
    Private ReadOnly _actorUserId As Long?
    Private ReadOnly _actorName As String
    ''' <summary>
    ''' Optional; when Nothing, OnReactivate does no permission check.
    ''' </summary>
    Private ReadOnly _guard As Licensing.AccessGuard

    Public Sub New(provider As IDbProvider,
                   Optional actorUserId As Long? = Nothing,
                   Optional actorName As String = Nothing,
                   Optional guard As Licensing.AccessGuard = Nothing)
        _provider = provider
        _repo = New CustomerRepository(provider)
        _actorUserId = actorUserId
        _actorName = actorName
        _guard = guard
        BuildUi()
    End Sub

    Private Sub BuildUi()
        Text = "Customers"
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(820, 480)
        Font = UiTheme.BaseFont

        ' The Fill panel is added before the Top panel because WinForms docks controls in
        ' reverse order of addition. The later Top panel claims the top edge first and the
        ' grid fills what remains; the 8-pixel top padding separates them.
        Dim body = New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(0, 8, 0, 0)}
        _grid = New DataGridView With {
            .Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False,
            .RowHeadersVisible = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        ' Double-clicking a row opens the same editor as the Open button.
        AddHandler _grid.CellDoubleClick, Sub(s, e) If e.RowIndex >= 0 Then OpenSelected()
        body.Controls.Add(_grid)
        Controls.Add(body)

        Dim top = New Panel With {.Dock = DockStyle.Top, .Height = 48}
        _txtSearch = New TextBox With {.Location = New Point(8, 12), .Size = New Size(300, 24)}
        ' Every keystroke re-runs the search against the repository and rebuilds the grid.
        AddHandler _txtSearch.TextChanged, Sub(s, e) RefreshList()
        Dim btnNew = New Button With {.Text = "New customer", .Location = New Point(320, 10), .Size = New Size(120, 30)}
        Dim btnOpen = New Button With {.Text = "Open", .Location = New Point(448, 10), .Size = New Size(90, 30)}
        ' Id 0 asks frmCustomerEdit for a new customer.
        AddHandler btnNew.Click, Sub(s, e) OpenEditor(0)
        AddHandler btnOpen.Click, Sub(s, e) OpenSelected()
        _chkInactive = New CheckBox With {.Text = "Show inactive", .Location = New Point(548, 14), .AutoSize = True}
        AddHandler _chkInactive.CheckedChanged, Sub(s, e) RefreshList()
        _btnReactivate = New Button With {.Text = "Reactivate", .Location = New Point(692, 10), .Size = New Size(120, 30)}
        AddHandler _btnReactivate.Click, AddressOf OnReactivate
        top.Controls.AddRange({_txtSearch, btnNew, btnOpen, _chkInactive, _btnReactivate})
        Controls.Add(top)
    End Sub

    Private Sub OnReactivate(sender As Object, e As EventArgs)
        ' Without permission the click returns silently, showing no message.
        If _guard IsNot Nothing AndAlso Not _guard.CanAccess("Customers.Edit") Then Return
        Dim id = SelectedCustomerId()
        If id = 0 Then Return
        Dim cust = _repo.GetById(id)
        ' Only inactive customers are changed. A click on an active or vanished record does
        ' nothing, so repeated clicks write no extra audit entries.
        If cust Is Nothing OrElse cust.IsActive Then Return
        cust.IsActive = True
        _repo.Update(cust)
        ' The audit entry records the actor name, falling back to "system" when none was
        ' passed, the optional user id, and the customer's key and name.
        Call New AuditRepository(_provider).Write("Update", If(_actorName, "system"), _actorUserId,
                                                  "Customer", id, "Customer '" & cust.FullName & "' reactivated", Nothing, Nothing)
        ' Re-queries so the row's Status column now reads Active.
        RefreshList()
    End Sub

    Private Function SelectedCustomerId() As Long
        ' Zero doubles as the "no selection" result, and OnReactivate stops on it.
        Return If(_grid.CurrentRow Is Nothing OrElse _grid.CurrentRow.Cells("CustomerId").Value Is Nothing,
                  0L, Convert.ToInt64(_grid.CurrentRow.Cells("CustomerId").Value))
    End Function

    Private Sub frmCustomers_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        RefreshList()
    End Sub

    Private Sub RefreshList()
        Dim term = _txtSearch.Text.Trim()
        ' The Nothing check lets RefreshList run even if it is called before BuildUi has
        ' created the checkbox.
        Dim showInactive As Boolean = _chkInactive IsNot Nothing AndAlso _chkInactive.Checked
        Dim matches As List(Of Customer)
        ' Picks a phone search or a name search. An empty term always goes to SearchByName
        ' with an empty string.
        If term.Length > 0 AndAlso IsMostlyDigits(term) Then
            matches = _repo.SearchByPhone(term, showInactive)
        Else
            matches = _repo.SearchByName(term, showInactive)
        End If
        ' Each refresh binds a fresh DataTable, and the grid regenerates its columns from it,
        ' so the id column has to be hidden again after every bind.
        Dim dt = New DataTable()
        dt.Columns.Add("CustomerId", GetType(Long))
        dt.Columns.Add("Code", GetType(String))
        dt.Columns.Add("Name", GetType(String))
        dt.Columns.Add("Phone", GetType(String))
        dt.Columns.Add("Type", GetType(String))
        dt.Columns.Add("Status", GetType(String))
        ' The count is checked after each add, so exactly MaxRows rows show when more match;
        ' for example, 250 matches give 200 rows.
        Dim rendered As Integer = 0
        For Each c In matches
            dt.Rows.Add(c.CustomerId, c.CustomerCode, c.FullName, c.PhoneNumber, c.CustomerType,
                        If(c.IsActive, "Active", "Inactive"))
            rendered += 1
            If rendered >= MaxRows Then Exit For
        Next
        _grid.DataSource = dt
        ' The id stays in the bound row so SelectedCustomerId and OpenSelected can read it by
        ' column name, while users never see it.
        If _grid.Columns.Contains("CustomerId") Then _grid.Columns("CustomerId").Visible = False
    End Sub

    Private Shared Function IsMostlyDigits(term As String) As Boolean
        ' A term counts as a phone number when at most one character
        ' is not a digit and it holds at least three digits.
        Dim digits As Integer = 0
        ' Char.IsDigit accepts any Unicode decimal digit, not only ASCII 0 to 9.
        For Each ch In term
            If Char.IsDigit(ch) Then digits += 1
        Next
        ' Worked examples: "080-1234" has 7 digits in 8 characters, and 7 >= 7 and 7 >= 3, so
        ' it is searched as a phone. "080 123 4567" has 10 digits in 12 characters, and 10 <
        ' 11, so it is searched as a name. "12" has fewer than 3 digits, so it is a name too.
        Return digits >= term.Length - 1 AndAlso digits >= 3
    End Function

    Private Sub OpenSelected()
        If _grid.CurrentRow Is Nothing Then Return
        Dim id = _grid.CurrentRow.Cells("CustomerId").Value
        ' Both Nothing and DBNull are rejected before the value is converted.
        If id Is Nothing OrElse IsDBNull(id) Then Return
        OpenEditor(Convert.ToInt64(id))
    End Sub

    Private Sub OpenEditor(customerId As Long)
        ' Using disposes the dialog after it closes. The list is refreshed whatever the dialog
        ' result, so a cancelled edit also re-queries.
        Using edit = New frmCustomerEdit(_provider, customerId, _actorUserId, _actorName)
            edit.ShowDialog(Me)
            RefreshList()
        End Using
    End Sub

    ''' <summary>
    ''' Lets tests fill the grid without showing the form, since Load fires only when the form
    ''' is shown.
    ''' </summary>
    Friend Sub TestInit()
        RefreshList()
    End Sub

    Friend Sub TestSetShowInactive(show As Boolean)
        ' Goes through UiInteractable.Guard before changing the checkbox. Setting Checked
        ' fires CheckedChanged, which refreshes the list.
        UiInteractable.Guard(_chkInactive, "frmCustomers.TestSetShowInactive", False)
        _chkInactive.Checked = show
    End Sub

    Friend Sub TestSearch(term As String)
        ' Setting Text fires TextChanged, so the search runs immediately.
        _txtSearch.Text = term
    End Sub

    Friend ReadOnly Property TestRowCount As Integer
        Get
            ' AllowUserToAddRows is off, so this counts data rows only, at most MaxRows.
            Return _grid.Rows.Count
        End Get
    End Property

    Friend Sub TestReactivate(customerId As Long)
        ' Mirror the UI path: select row by grid focus, then press
        ' the button.
        UiInteractable.Guard(_btnReactivate, "frmCustomers.TestReactivate(press Reactivate)", False)
        ' Selection goes through CurrentCell because OnReactivate reads CurrentRow, which
        ' follows the current cell. A hidden cell cannot be made current, so the visible Name
        ' cell is used rather than the id cell.
        For Each row As DataGridViewRow In _grid.Rows
            If row.IsNewRow OrElse row.Cells("CustomerId").Value Is Nothing Then Continue For
            If Convert.ToInt64(row.Cells("CustomerId").Value) = customerId Then
                _grid.CurrentCell = row.Cells("Name")
                Exit For
            End If
        Next
        OnReactivate(Nothing, EventArgs.Empty)
    End Sub
End Class
' ---- Technicians -------------------------------------------------------
Public Class frmTechnicianEdit : Inherits ThemedForm
    ''' <summary>
    ''' Together with _current, keeps the record read at Load; OnSave edits that same object, so
    ''' fields not on this form keep their loaded values.
    ''' </summary>
    Private ReadOnly _repo As TechnicianRepository
    Private ReadOnly _technicianId As Long
    Private _current As Technician
    Private _txtName, _txtPhone, _txtSpec, _txtCommission As TextBox
    Private _chkActive As CheckBox
    Private _lblError As Label

    ''' <summary>
    ''' Built with no guard or actor, so this form runs no permission check and writes no audit
    ''' entry of its own.
    ''' </summary>
    Public Sub New(provider As IDbProvider, Optional technicianId As Long = 0)
        _repo = New TechnicianRepository(provider)
        _technicianId = technicianId
        BuildUi()
    End Sub

    Private Sub BuildUi()
        Text = If(_technicianId = 0, "Add technician", "Edit technician")
        FormBorderStyle = FormBorderStyle.FixedDialog : StartPosition = FormStartPosition.CenterParent
        MaximizeBox = False : MinimizeBox = False : ClientSize = New Size(400, 250)
        Font = UiTheme.BaseFont
        ' Field adds the caption and box in one step and returns the box; rows step down by 36
        ' pixels.
        _txtName = Field("Full name", 16) : _txtPhone = Field("Phone", 52)
        _txtSpec = Field("Specialisation", 88) : _txtCommission = Field("Commission %", 124)
        _chkActive = New CheckBox With {.Text = "Active", .Location = New Point(140, 158), .Size = New Size(120, 24), .Checked = True}
        Controls.Add(_chkActive)
        _lblError = New Label With {.Location = New Point(16, 186), .Size = New Size(240, 24), .ForeColor = Color.Firebrick}
        Dim save = New Button With {.Text = "Save", .Location = New Point(180, 210), .Size = New Size(100, 30)}
        AddHandler save.Click, AddressOf OnSave
        Dim cancel = New Button With {.Text = "Cancel", .Location = New Point(288, 210), .Size = New Size(100, 30), .DialogResult = DialogResult.Cancel}
        Controls.AddRange({_lblError, save, cancel})
        AcceptButton = save : CancelButton = cancel
    End Sub

    Private Function Field(label As String, y As Integer) As TextBox
        Controls.Add(New Label With {.Text = label, .Location = New Point(16, y + 2), .Size = New Size(120, 22)})
        Dim t As New TextBox With {.Location = New Point(140, y), .Size = New Size(240, 24)}
        Controls.Add(t) : Return t
    End Function

    Private Sub frmTechnicianEdit_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If _technicianId = 0 Then Return
        _current = _repo.GetById(_technicianId)
        If _current Is Nothing Then Return
        _txtName.Text = _current.FullName : _txtPhone.Text = _current.PhoneNumber
        _txtSpec.Text = _current.Specialisation
        ' Uses the invariant culture, matching the parse in OnSave, so a rate such as 12.5
        ' reads back as "12.5" on any machine locale. A rate with no value leaves the box
        ' blank.
        If _current.CommissionRate.HasValue Then _txtCommission.Text = _current.CommissionRate.Value.ToString(CultureInfo.InvariantCulture)
        _chkActive.Checked = _current.IsActive
    End Sub

    Private Sub OnSave(sender As Object, e As EventArgs)
        _lblError.Text = ""
        ' The name is checked trimmed but is saved as typed in OnSave.
        If _txtName.Text.Trim().Length = 0 Then _lblError.Text = "Full name is required." : Return
        Dim commission As Decimal?
        ' A blank commission box is stored as Nothing rather than zero.
        If _txtCommission.Text.Trim().Length > 0 Then
            Dim c As Decimal
            ' With NumberStyles.Any and the invariant culture, "." is the decimal separator,
            ' and signs, surrounding spaces, currency symbols and thousands separators are
            ' also accepted.
            If Not Decimal.TryParse(_txtCommission.Text.Trim(), NumberStyles.Any, CultureInfo.InvariantCulture, c) Then _lblError.Text = "Commission must be a number." : Return
            commission = c
        End If
        Try
            ' The two-argument If takes the record loaded for an edit, or a new Technician for
            ' an add.
            Dim item = If(_current, New Technician())
            item.FullName = _txtName.Text : item.PhoneNumber = _txtPhone.Text
            item.Specialisation = _txtSpec.Text : item.CommissionRate = commission
            item.IsActive = _chkActive.Checked
            ' Insert or Update is chosen by the constructor id, not by whether a record was
            ' loaded.
            If _technicianId = 0 Then _repo.Insert(item) Else _repo.Update(item)
            DialogResult = DialogResult.OK : Close()
        Catch ex As Exception
            ' On error the dialog stays open with the message shown.
            _lblError.Text = ex.Message
        End Try
    End Sub
End Class

Public Class frmTechnicians : Inherits ThemedForm
    ''' <summary>
    ''' _repo is built from _provider in the constructor; the editor dialog creates its own
    ''' repository.
    ''' </summary>
    Private ReadOnly _provider As IDbProvider, _repo As TechnicianRepository
    Private _grid As DataGridView
    Private _chkInactive As CheckBox
    Private _btnReactivate As Button
    Private ReadOnly _guard As Licensing.AccessGuard
    Private ReadOnly _actorUserId As Long?
    Private ReadOnly _actorName As String

    Public Sub New(provider As IDbProvider,
                   Optional guard As Licensing.AccessGuard = Nothing,
                   Optional actorUserId As Long? = Nothing,
                   Optional actorName As String = Nothing)
        _provider = provider : _repo = New TechnicianRepository(provider)
        _guard = guard
        _actorUserId = actorUserId
        _actorName = actorName
        BuildUi()
    End Sub

    Private Sub BuildUi()
        Text = "Technicians" : StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(680, 460) : Font = UiTheme.BaseFont
        Dim body = New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(0, 8, 0, 0)}
        _grid = New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        AddHandler _grid.CellDoubleClick, Sub(s, e) If e.RowIndex >= 0 Then EditSelected()
        body.Controls.Add(_grid) : Controls.Add(body)
        Dim top As New Panel With {.Dock = DockStyle.Top, .Height = 44}
        Dim add = New Button With {.Text = "Add", .Location = New Point(8, 8), .Size = New Size(90, 30)}
        Dim edit = New Button With {.Text = "Edit", .Location = New Point(104, 8), .Size = New Size(90, 30)}
        AddHandler add.Click, Sub(s, e) OpenEditor(0)
        AddHandler edit.Click, Sub(s, e) EditSelected()
        _chkInactive = New CheckBox With {.Text = "Show inactive", .Location = New Point(210, 12), .AutoSize = True}
        AddHandler _chkInactive.CheckedChanged, Sub(s, e) RefreshList()
        _btnReactivate = New Button With {.Text = "Reactivate", .Location = New Point(354, 8), .Size = New Size(120, 30)}
        AddHandler _btnReactivate.Click, AddressOf OnReactivate
        top.Controls.AddRange({add, edit, _chkInactive, _btnReactivate}) : Controls.Add(top)
    End Sub

    Private Sub OnReactivate(sender As Object, e As EventArgs)
        ' As in the customer list, no guard means no check, and a denied user gets no message.
        If _guard IsNot Nothing AndAlso Not _guard.CanAccess("Technicians.Edit") Then Return
        ' Returns when no row is current; the id is read from the hidden TechnicianId column.
        If _grid.CurrentRow Is Nothing OrElse _grid.CurrentRow.Cells("TechnicianId").Value Is Nothing Then Return
        Dim id = Convert.ToInt64(_grid.CurrentRow.Cells("TechnicianId").Value)
        Dim tech = _repo.GetById(id)
        ' Active or missing technicians are left alone, so repeated clicks write no extra
        ' audit entries.
        If tech Is Nothing OrElse tech.IsActive Then Return
        tech.IsActive = True : _repo.Update(tech)
        ' Mirrors the customer audit entry, with "Technician" as the entity and the actor
        ' falling back to "system".
        Call New AuditRepository(_provider).Write("Update", If(_actorName, "system"), _actorUserId,
                                                  "Technician", id, "Technician '" & tech.FullName & "' reactivated", Nothing, Nothing)
        RefreshList()
    End Sub

    Private Sub frmTechnicians_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        RefreshList()
    End Sub

    Private Sub RefreshList()
        Dim dt As New DataTable()
        dt.Columns.Add("TechnicianId", GetType(Long)) : dt.Columns.Add("Code", GetType(String)) : dt.Columns.Add("Name", GetType(String))
        dt.Columns.Add("Phone", GetType(String)) : dt.Columns.Add("Specialisation", GetType(String)) : dt.Columns.Add("Status", GetType(String))
        Dim showInactive As Boolean = _chkInactive IsNot Nothing AndAlso _chkInactive.Checked
        ' There is no search or row cap here: every technician the repository lists for the
        ' inactive flag is shown.
        For Each t In _repo.List(showInactive)
            dt.Rows.Add(t.TechnicianId, t.TechnicianCode, t.FullName, t.PhoneNumber, t.Specialisation, If(t.IsActive, "Active", "Inactive"))
        Next
        _grid.DataSource = dt
        ' Hidden again after each bind because the grid regenerates its columns from the new
        ' table.
        If _grid.Columns.Contains("TechnicianId") Then _grid.Columns("TechnicianId").Visible = False
    End Sub

    Private Sub EditSelected()
        If _grid.CurrentRow Is Nothing Then Return
        Dim id = _grid.CurrentRow.Cells("TechnicianId").Value
        If id Is Nothing OrElse IsDBNull(id) Then Return
        OpenEditor(Convert.ToInt64(id))
    End Sub

    Private Sub OpenEditor(technicianId As Long)
        If _guard IsNot Nothing AndAlso Not _guard.CanAccess("Technicians.Edit") Then Return
        Using dlg = New frmTechnicianEdit(_provider, technicianId)
            ' Unlike the customer list, only an OK result reloads the grid; cancelling leaves
            ' the grid as it was.
            If dlg.ShowDialog(Me) = DialogResult.OK Then RefreshList()
        End Using
    End Sub

    ''' <summary>
    ''' Fills the grid for tests without showing the form.
    ''' </summary>
    Friend Sub TestInit()
        RefreshList()
    End Sub

    Friend Sub TestSetShowInactive(show As Boolean)
        ' Changing Checked fires CheckedChanged, which reloads the list with the new flag.
        UiInteractable.Guard(_chkInactive, "frmTechnicians.TestSetShowInactive", False)
        _chkInactive.Checked = show
    End Sub

    Friend ReadOnly Property TestRowCount As Integer
        Get
            Return _grid.Rows.Count
        End Get
    End Property

    Friend Sub TestReactivate(technicianId As Long)
        UiInteractable.Guard(_btnReactivate, "frmTechnicians.TestReactivate(press Reactivate)", False)
        ' Same selection path as the customer list: the visible Name cell is made current so
        ' that CurrentRow points at the matching technician.
        For Each row As DataGridViewRow In _grid.Rows
            If row.IsNewRow OrElse row.Cells("TechnicianId").Value Is Nothing Then Continue For
            If Convert.ToInt64(row.Cells("TechnicianId").Value) = technicianId Then
                _grid.CurrentCell = row.Cells("Name")
                Exit For
            End If
        Next
        OnReactivate(Nothing, EventArgs.Empty)
    End Sub
End Class
