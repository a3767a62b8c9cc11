Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms
Imports WorkshopLedgerPro.Licensing

''' <summary>
''' Job categories screen: list, add, rename, deactivate/reactivate. The screen does not check
''' permissions itself.
''' </summary>
Public Class frmJobCategories
    Inherits ThemedForm

    Private ReadOnly _provider As IDbProvider
    Private ReadOnly _guard As AccessGuard
    Private ReadOnly _actorUserId As Long?
    Private ReadOnly _actorName As String
    ''' <summary>
    ''' One service instance, built from the provider, serves every list, add, rename and activation
    ''' change made on this screen.
    ''' </summary>
    Private ReadOnly _svc As JobCategoryService
    Private _grid As DataGridView
    Private _txtNew As TextBox
    Private _btnAdd As Button
    Private _btnRename As Button
    Private _btnToggle As Button
    Private _lblInfo As Label

    Public Sub New(provider As IDbProvider, guard As AccessGuard, actorUserId As Long?, actorName As String)
        _provider = provider
        _guard = guard
        _actorUserId = actorUserId
        _actorName = actorName
        _svc = New JobCategoryService(provider)
        ' Controls are built in the constructor rather than on Load, so the test hooks and
        ' UiInteractable.Guard find real controls even before the Load handler runs.
        BuildUi()
    End Sub

    Private Sub BuildUi()
        Text = "Job categories"
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(520, 460)
        Font = UiTheme.BaseFont

        ' The body is added before the bottom panel. WinForms docks later-added controls first, so
        ' the bottom panel takes its 92 pixels and the grid fills only the space above it.
        Dim body As New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(0, 4, 0, 0)}
        _grid = New DataGridView With {
            .Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False,
            .RowHeadersVisible = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        }
        ' The hidden Id column carries each category's key. SelectedId and SelectRow read it back
        ' by the column name "Id", so renaming that column breaks both.
        _grid.Columns.Add("Id", "Id")
        _grid.Columns("Id").Visible = False
        _grid.Columns.Add("Name", "Category")
        _grid.Columns.Add("Kind", "Kind")
        ' Fill weights are relative to the Category column's default of 100. With Kind at 40 and
        ' Active at 30, Category gets 100/170 of the width, about 59 percent.
        _grid.Columns("Kind").FillWeight = 40
        ' Active holds the display text "Yes" or "No", and OnToggle reads that same text back to
        ' decide which way to switch.
        _grid.Columns.Add("Active", "Active")
        _grid.Columns("Active").FillWeight = 30
        body.Controls.Add(_grid)
        Controls.Add(body)

        Dim bottomPanel As New Panel With {.Dock = DockStyle.Bottom, .Height = 92, .Padding = New Padding(10, 6, 10, 8)}
        bottomPanel.Controls.Add(New Label With {.Text = "New category", .Location = New Point(0, 10), .Size = New Size(112, 22)})
        _txtNew = New TextBox With {.Location = New Point(118, 8), .Width = 226}
        _btnAdd = New Button With {.Text = "Add", .Location = New Point(354, 6), .Size = New Size(90, 28)}
        AddHandler _btnAdd.Click, AddressOf OnAdd

        _btnRename = New Button With {.Text = "Rename", .Location = New Point(0, 48), .Size = New Size(120, 30)}
        AddHandler _btnRename.Click, AddressOf OnRename
        _btnToggle = New Button With {.Text = "Deactivate / Reactivate", .Location = New Point(130, 48), .Size = New Size(200, 30)}
        AddHandler _btnToggle.Click, AddressOf OnToggle
        _lblInfo = New Label With {.Location = New Point(340, 54), .Size = New Size(170, 30), .ForeColor = Color.DimGray}

        bottomPanel.Controls.AddRange(New Control() {_txtNew, _btnAdd, _btnRename, _btnToggle, _lblInfo})
        Controls.Add(bottomPanel)
    End Sub

    Private Sub frmJobCategories_Load(sender As Object, e As EventArgs) Handles Me.Load
        LoadGrid()
    End Sub

    Private Sub LoadGrid()
        If _grid Is Nothing Then
            Return
        End If
        ' The grid is rebuilt from scratch on every call, so after an add, rename or toggle it
        ' shows what the service now returns.
        _grid.Rows.Clear()
        For Each jc As JobCategory In _svc.List(False)
            _grid.Rows.Add(jc.JobCategoryId, jc.Name, If(jc.IsBuiltIn, "Built-in", "Custom"), If(jc.IsActive, "Yes", "No"))
        Next
    End Sub

    Private Function SelectedId() As Long
        If _grid.CurrentRow Is Nothing OrElse _grid.CurrentRow.IsNewRow Then
            Return 0
        End If
        ' Zero stands for no selection, and both callers test for it before using the id.
        Return Convert.ToInt64(_grid.CurrentRow.Cells("Id").Value)
    End Function

    Private Sub OnAdd(sender As Object, e As EventArgs)
        Try
            ' The raw text goes to the service unchecked, so rejecting empty or duplicate names is
            ' up to JobCategoryService. The box is cleared only after a successful add, so failed
            ' input stays for correction.
            _svc.Add(_txtNew.Text, _actorUserId, _actorName)
            _txtNew.Text = ""
            _lblInfo.Text = "Added."
            LoadGrid()
        Catch ex As Exception
            _lblInfo.Text = ex.Message
        End Try
    End Sub

    Private Sub OnRename(sender As Object, e As EventArgs)
        Dim id As Long = SelectedId()
        If id = 0 Then
            _lblInfo.Text = "Select a category first."
            Return
        End If
        ' InputBox returns an empty string when the user cancels, so the whitespace check below
        ' treats cancelling and a blank name alike: nothing is sent.
        Dim newName As String = InputBox("Rename category to:", "Rename", _grid.CurrentRow.Cells("Name").Value.ToString())
        If String.IsNullOrWhiteSpace(newName) Then
            Return
        End If
        Try
            _svc.Rename(id, newName, _actorUserId, _actorName)
            _lblInfo.Text = "Renamed."
            LoadGrid()
        Catch ex As Exception
            _lblInfo.Text = ex.Message
        End Try
    End Sub

    Private Sub OnToggle(sender As Object, e As EventArgs)
        Dim id As Long = SelectedId()
        If id = 0 Then
            _lblInfo.Text = "Select a category first."
            Return
        End If
        ' The new state is the opposite of what the grid shows. A row showing "Yes" is sent
        ' SetActive(id, False) and reports "Deactivated."; a row showing "No" is sent True and
        ' reports "Reactivated."
        Dim currentlyActive As Boolean = (Convert.ToString(_grid.CurrentRow.Cells("Active").Value) = "Yes")
        Try
            _svc.SetActive(id, Not currentlyActive, _actorUserId, _actorName)
            _lblInfo.Text = If(currentlyActive, "Deactivated.", "Reactivated.")
            LoadGrid()
        Catch ex As Exception
            _lblInfo.Text = ex.Message
        End Try
    End Sub

    Friend Sub TestInit()
        ' Runs the Load handler directly so a test can fill the grid without showing the form.
        frmJobCategories_Load(Nothing, EventArgs.Empty)
    End Sub

    Friend Function TestAdd(categoryName As String) As String
        ' Both the text box and the Add button are checked before anything is typed, so a failed
        ' guard leaves the form untouched. The returned label is either "Added." or the service's
        ' error message.
        UiInteractable.Guard(_txtNew, "frmJobCategories.TestAdd(name)")
        UiInteractable.Guard(_btnAdd, "frmJobCategories.TestAdd(press Add)")
        _txtNew.Text = categoryName
        OnAdd(Nothing, EventArgs.Empty)
        Return _lblInfo.Text
    End Function

    ''' <summary>Drives the user interaction: select a row by Id, press Deactivate/Reactivate, and
    ''' return the resulting info label. UiInteractable.Guard first.</summary>
    Friend Function TestToggleById(id As Long) As String
        ' Only the button is guarded. The row is chosen by SelectRow, and OnToggle then reads the
        ' Active text of whatever row is current.
        UiInteractable.Guard(_btnToggle, "frmJobCategories.TestToggle(press)")
        SelectRow(id)
        If SelectedId() <> id Then
            _lblInfo.Text = "Select a category first."
            Return _lblInfo.Text
        End If
        OnToggle(Nothing, EventArgs.Empty)
        Return _lblInfo.Text
    End Function

    ''' <summary>
    ''' Selects the row by Id and renames it to the given name through the category service, bypassing
    ''' the input box, then returns the info label. UiInteractable.Guard first.
    ''' </summary>
    Friend Function TestRenameById(id As Long, newName As String) As String
        ' Unlike OnRename, the name goes straight to the service with no whitespace check, and the
        ' id sent is the argument itself rather than one read from the selected row.
        UiInteractable.Guard(_btnRename, "frmJobCategories.TestRename(press)")
        SelectRow(id)
        Try
            _svc.Rename(id, newName, _actorUserId, _actorName)
            _lblInfo.Text = "Renamed."
            LoadGrid()
        Catch ex As Exception
            _lblInfo.Text = ex.Message
        End Try
        Return _lblInfo.Text
    End Function

    Friend ReadOnly Property TestRowCount As Integer
        Get
            ' AllowUserToAddRows is off, so the count holds only category rows and no placeholder
            ' row.
            Return _grid.Rows.Count
        End Get
    End Property

    ''' <summary>Makes the grid row carrying the given category Id the current row, so the next
    ''' button press acts on it. Does nothing if no row has that Id.</summary>
    Private Sub SelectRow(id As Long)
        For Each r As DataGridViewRow In _grid.Rows
            If Not r.IsNewRow AndAlso Convert.ToInt64(r.Cells("Id").Value) = id Then
                ' The Name cell is used because the Id column is hidden, and a hidden cell cannot
                ' be made current.
                _grid.CurrentCell = r.Cells("Name")
                Return
            End If
        Next
    End Sub

End Class
