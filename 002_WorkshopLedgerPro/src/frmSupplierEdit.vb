Imports System.Drawing
Imports System.Windows.Forms
Imports WorkshopLedgerPro.Licensing

''' <summary>
''' Modal editor for one supplier's name and contact details. Id 0 inserts a new supplier and any
''' other id updates the stored one. Success closes with OK.
''' </summary>
Public Class frmSupplierEdit

    Private ReadOnly _provider As IDbProvider
    Private ReadOnly _guard As AccessGuard
    Private ReadOnly _supplierId As Long

    ' Id of the supplier written by the last successful save, 0 otherwise.
    Public Property SavedSupplierId As Long

    Public Sub New(provider As IDbProvider, guard As AccessGuard, Optional supplierId As Long = 0)
        _provider = provider
        _guard = guard
        _supplierId = supplierId
        BuildUi()
    End Sub

    Private Sub BuildUi()
        Me.Text = If(_supplierId = 0, "New Supplier", "Edit Supplier")
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterParent
        Me.MaximizeBox = False : Me.MinimizeBox = False
        Me.ClientSize = New Size(420, 300)
        Font = UiTheme.BaseFont
        ' Rows are 38 pixels apart. Labels get a fixed 115-pixel width, so every box starts at
        ' 140.
        _txtName = Row("Name", 18)
        _txtContact = Row("Contact person", 56)
        _txtPhone = Row("Phone", 94)
        _txtMarket = Row("Market", 132)
        _txtAddress = Row("Address", 170)
        _lblInfo = New Label With {.Location = New Point(20, 208), .Size = New Size(380, 24), .ForeColor = Color.DimGray}
        Me.Controls.Add(_lblInfo)
        Dim btnSave = New Button With {.Text = "Save", .Location = New Point(224, 256), .Size = New Size(84, 32)}
        AddHandler btnSave.Click, AddressOf OnSave
        Dim btnCancel = New Button With {.Text = "Cancel", .Location = New Point(316, 256), .Size = New Size(84, 32), .DialogResult = DialogResult.Cancel}
        Me.Controls.AddRange(New Control() {btnSave, btnCancel}) : Me.CancelButton = btnCancel
    End Sub
    Private Function Row(caption As String, top As Integer) As TextBox
        Me.Controls.Add(New Label With {.Text = caption, .Location = New Point(20, top + 2), .Size = New Size(115, 22)})
        Dim t = New TextBox With {.Location = New Point(140, top), .Width = 260} : Me.Controls.Add(t) : Return t
    End Function

    Private Sub frmSupplierEdit_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Only an existing supplier loads data. A new supplier, or an id that is not found, leaves
        ' every box empty.
        If _supplierId <> 0 Then
            Dim s = (New SupplierRepository(_provider)).GetById(_supplierId)
            If s IsNot Nothing Then
                _txtName.Text = s.SupplierName : _txtContact.Text = s.ContactPerson
                _txtPhone.Text = s.PhoneNumber : _txtMarket.Text = s.Market : _txtAddress.Text = s.Address
            End If
        End If
    End Sub

    Private Sub OnSave(sender As Object, e As EventArgs)
        ' Skipped when no guard is given; otherwise the user needs "Suppliers.Edit".
        If _guard IsNot Nothing AndAlso Not _guard.CanAccess("Suppliers.Edit") Then
            _lblInfo.Text = "You do not have permission to edit suppliers." : Return
        End If
        ' Only the name is required; the other fields may be saved empty.
        If _txtName.Text.Trim().Length = 0 Then _lblInfo.Text = "Enter a supplier name." : Return
        Try
            Dim repo = New SupplierRepository(_provider)
            If _supplierId = 0 Then
                ' The repository's return value is kept as the new supplier's id.
                SavedSupplierId = repo.Insert(New Supplier() With {.SupplierName = _txtName.Text.Trim(),
                    .ContactPerson = _txtContact.Text.Trim(), .PhoneNumber = _txtPhone.Text.Trim(),
                    .Market = _txtMarket.Text.Trim(), .Address = _txtAddress.Text.Trim()})
            Else
                ' The supplier is reloaded before its fields are overwritten, so stored values
                ' this form does not edit are kept.
                Dim s = repo.GetById(_supplierId)
                s.SupplierName = _txtName.Text.Trim() : s.ContactPerson = _txtContact.Text.Trim()
                s.PhoneNumber = _txtPhone.Text.Trim() : s.Market = _txtMarket.Text.Trim() : s.Address = _txtAddress.Text.Trim()
                ' An update reports the id the form was opened with.
                repo.Update(s) : SavedSupplierId = _supplierId
            End If
            ' Closing with OK makes the list form reload.
            Me.DialogResult = DialogResult.OK : Me.Close()
        Catch ex As Exception
            ' The message of any failure is shown, and the dialog stays open for another try.
            _lblInfo.Text = ex.Message
        End Try
    End Sub
End Class
