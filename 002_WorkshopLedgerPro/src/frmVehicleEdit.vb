Imports System.Windows.Forms

''' <summary>
''' Dialog for adding a vehicle (vehicleId 0) or editing one for the customer passed in. It closes
''' with OK only after a successful insert, update or transfer, and each of those paths sets
''' SavedVehicleId to the affected vehicle's id.
''' </summary>
Public Class frmVehicleEdit
    Inherits ThemedForm

    Private ReadOnly _repo As VehicleRepository
    Private ReadOnly _customerId As Long
    Private ReadOnly _vehicleId As Long
    ''' <summary>
    ''' Loaded in the Load handler only when editing, and it stays Nothing when adding. OnSave
    ''' writes the form's values into this same object, so any properties the form does not show
    ''' keep their loaded values.
    ''' </summary>
    Private _existing As Vehicle

    Private _txtPlate As TextBox
    Private _txtMake As TextBox
    Private _txtModel As TextBox
    Private _txtYear As TextBox
    Private _txtColour As TextBox
    Private _txtVin As TextBox
    Private _txtEngine As TextBox
    Private _cboFuel As ComboBox
    Private _cboTrans As ComboBox
    Private _lblError As Label
    Private _btnSave As Button

    ''' <summary>
    ''' Insert sets this to the new id, and update sets it to the edited id. A transfer sets it to
    ''' the moved vehicle's id. A clash with this same customer also sets it, even though the dialog
    ''' stays open.
    ''' </summary>
    Public Property SavedVehicleId As Long

    ''' <summary>
    ''' When it has a value, OfferForClash uses it instead of showing frmPlateClash, and it also
    ''' skips the history dialog for OpenExisting. Only TestSetClashChoice sets it.
    ''' </summary>
    Private _testClashChoice As PlateClashChoice?

    Private ReadOnly _provider As IDbProvider
    Private ReadOnly _actorUserId As Long?
    ''' <summary>
    ''' Passed through to Insert, Update and Transfer. A blank or whitespace-only name makes
    ''' OfferForClash refuse to offer a transfer.
    ''' </summary>
    Private ReadOnly _actorName As String

    Public Sub New(provider As IDbProvider, customerId As Long, Optional vehicleId As Long = 0,
                   Optional actorUserId As Long? = Nothing, Optional actorName As String = Nothing)
        _provider = provider
        _repo = New VehicleRepository(provider)
        _customerId = customerId
        _vehicleId = vehicleId
        _actorUserId = actorUserId
        _actorName = actorName
        ' Controls are built here so they exist before Load fills them and before the Friend hooks
        ' use them.
        BuildUi()
    End Sub

    Private Sub BuildUi()
        Text = If(_vehicleId = 0, "Add vehicle", "Edit vehicle")
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MaximizeBox = False : MinimizeBox = False
        ClientSize = New Size(420, 360)
        Font = UiTheme.BaseFont

        ' Rows are 36 px apart starting at y 12, so Engine no. sits at 228 and the Fuel row
        ' continues at 264.
        _txtPlate = Field("Plate number", 12)
        _txtMake = Field("Make", 48)
        _txtModel = Field("Model", 84)
        _txtYear = Field("Year", 120)
        _txtColour = Field("Colour", 156)
        _txtVin = Field("VIN", 192)
        _txtEngine = Field("Engine no.", 228)

        Controls.Add(New Label With {.Text = "Fuel", .Location = New Point(16, 266),
                                      .Size = New Size(110, 22)})
        ' DropDown style lets the user type a value that is not in the list. OnSave reads .Text,
        ' so typed values are stored as typed, and Load can show a stored value that is not
        ' listed.
        _cboFuel = New ComboBox With {.Location = New Point(132, 264), .Size = New Size(160, 24),
                                      .DropDownStyle = ComboBoxStyle.DropDown}
        _cboFuel.Items.AddRange({"Petrol", "Diesel", "Hybrid", "Electric", "CNG"})
        Controls.Add(_cboFuel)

        Controls.Add(New Label With {.Text = "Transmission", .Location = New Point(16, 298),
                                      .Size = New Size(110, 22)})
        _cboTrans = New ComboBox With {.Location = New Point(132, 296), .Size = New Size(160, 24),
                                       .DropDownStyle = ComboBoxStyle.DropDown}
        _cboTrans.Items.AddRange({"Manual", "Automatic", "CVT"})
        Controls.Add(_cboTrans)

        _lblError = New Label With {.Location = New Point(16, 328), .Size = New Size(280, 24),
                                    .ForeColor = Color.Firebrick}

        ' Save has no DialogResult, so only OnSave decides whether the dialog closes. Cancel's
        ' DialogResult closes the modal dialog without a handler.
        _btnSave = New Button With {.Text = "Save", .Location = New Point(300, 300), .Size = New Size(100, 30)}
        AddHandler _btnSave.Click, AddressOf OnSave
        Dim cancel = New Button With {.Text = "Cancel", .Location = New Point(300, 264),
                                      .Size = New Size(100, 30), .DialogResult = DialogResult.Cancel}

        Controls.AddRange({_lblError, _btnSave, cancel})
        AcceptButton = _btnSave
        CancelButton = cancel
    End Sub

    ''' <summary>
    ''' Adds a label 2 px lower than its text box so the text lines up, puts the box at x 132 with
    ''' width 268, and returns the box.
    ''' </summary>
    Private Function Field(label As String, y As Integer) As TextBox
        Controls.Add(New Label With {.Text = label, .Location = New Point(16, y + 2),
                                     .Size = New Size(110, 22)})
        Dim tb = New TextBox With {.Location = New Point(132, y), .Size = New Size(268, 24)}
        Controls.Add(tb)
        Return tb
    End Function

    Private Sub frmVehicleEdit_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If _vehicleId <> 0 Then
            _existing = _repo.GetById(_vehicleId)
            ' If the id is not found, the fields stay blank and _existing stays Nothing.
            If _existing IsNot Nothing Then
                _txtPlate.Text = _existing.PlateNumber
                _txtMake.Text = _existing.Make
                _txtModel.Text = _existing.Model
                _txtYear.Text = _existing.YearOfMake
                _txtColour.Text = _existing.Colour
                _txtVin.Text = _existing.VIN
                _txtEngine.Text = _existing.EngineNumber
                _cboFuel.Text = _existing.FuelType
                _cboTrans.Text = _existing.TransmissionType
            End If
        End If
    End Sub

    Private Sub OnSave(sender As Object, e As EventArgs)
        _lblError.Text = ""
        ' Trim is used only for the emptiness test, so the plate is stored exactly as typed.
        If _txtPlate.Text.Trim().Length = 0 Then
            _lblError.Text = "Plate number is required."
            Return
        End If

        Dim svc = New VehicleService(_provider)
        ' Receives the untrimmed plate and this dialog's own vehicle id (0 when adding). Any
        ' non-Nothing result is handled as a clash, and nothing is written on that path except a
        ' transfer.
        Dim clash = svc.CheckPlate(_txtPlate.Text, _vehicleId)
        If clash IsNot Nothing Then
            ' Only a successful transfer closes the dialog. Every other clash outcome returns here
            ' with a message and leaves the form open.
            If OfferForClash(svc, clash) Then
                DialogResult = DialogResult.OK
                Close()
            End If
            Return
        End If

        Try
            Dim v As Vehicle = If(_existing, New Vehicle())
            ' Always overwritten, so saving an edited vehicle assigns it to the dialog's customer.
            v.CustomerId = _customerId
            v.PlateNumber = _txtPlate.Text
            v.Make = _txtMake.Text
            v.Model = _txtModel.Text
            v.YearOfMake = _txtYear.Text
            v.Colour = _txtColour.Text
            v.VIN = _txtVin.Text
            v.EngineNumber = _txtEngine.Text
            v.FuelType = _cboFuel.Text
            v.TransmissionType = _cboTrans.Text

            If _vehicleId = 0 Then
                SavedVehicleId = svc.Insert(v, _actorUserId, _actorName)
            Else
                svc.Update(v, _actorUserId, _actorName)
                SavedVehicleId = v.VehicleId
            End If

            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            _lblError.Text = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only after Transfer succeeds. A clash with the dialog's own customer, a missing
    ''' actor name, OpenExisting, a failed transfer or any other choice all leave an explanatory
    ''' message and return False.
    ''' </summary>
    Private Function OfferForClash(svc As VehicleService, clash As PlateClash) As Boolean
        If clash.ExistingOwnerId = _customerId Then
            _lblError.Text = "This customer already has vehicle '" & clash.Existing.PlateNumber &
                             "' on record."
            SavedVehicleId = clash.Existing.VehicleId
            Return False
        End If

        ' Without an actor name, no prompt is shown and a transfer cannot be started from here.
        If String.IsNullOrWhiteSpace(_actorName) Then
            _lblError.Text = "Plate '" & clash.Existing.PlateNumber & "' is already on record for " & clash.ExistingOwnerName &
                             ". Correct the plate, or transfer the vehicle from that customer's record."
            Return False
        End If

        Dim choice As PlateClashChoice
        If _testClashChoice.HasValue Then
            choice = _testClashChoice.Value
        Else
            ' The prompt is modal and owned by this form. Choice is read before the Using block
            ' disposes it.
            Using prompt As New frmPlateClash(clash.Existing.PlateNumber, clash.ExistingOwnerName)
                prompt.ShowDialog(Me)
                choice = prompt.Choice
            End Using
        End If

        If choice = PlateClashChoice.OpenExisting Then
            If Not _testClashChoice.HasValue Then
                ' After the history dialog closes, the method still returns False, so the user
                ' must correct the plate or choose a transfer.
                Using hist As New frmVehicleHistory(_provider, clash.Existing.VehicleId, Nothing, Nothing, Nothing)
                    hist.ShowDialog(Me)
                End Using
            End If
            _lblError.Text = "Plate '" & clash.Existing.PlateNumber & "' belongs to " & clash.ExistingOwnerName &
                             ". Correct the plate, or transfer the vehicle."
            Return False
        End If

        If choice = PlateClashChoice.Transfer Then
            Try
                ' Moves the existing vehicle to this customer. The make, model and other fields
                ' typed in this form are not saved on this path.
                svc.Transfer(clash.Existing.VehicleId, _customerId, _actorUserId, _actorName)
                SavedVehicleId = clash.Existing.VehicleId
                Return True
            Catch ex As Exception
                _lblError.Text = ex.Message
                Return False
            End Try
        End If

        ' Reached for any other choice, such as closing the prompt without picking an option.
        _lblError.Text = "Plate '" & clash.Existing.PlateNumber & "' belongs to " & clash.ExistingOwnerName &
                         ". Correct the plate, or transfer the vehicle."
        Return False
    End Function

    Friend Sub TestSetClashChoice(choice As PlateClashChoice)
        _testClashChoice = choice
    End Sub

    ''' <summary>
    ''' Checks the plate box and Save button through UiInteractable.Guard, then runs the same path a
    ''' Save click would.
    ''' </summary>
    Friend Sub TestSaveWithPlate(plate As String)
        UiInteractable.Guard(_txtPlate, "frmVehicleEdit.TestSaveWithPlate(plate)", False)
        UiInteractable.Guard(_btnSave, "frmVehicleEdit.TestSaveWithPlate(press Save)", False)
        _txtPlate.Text = plate
        OnSave(Nothing, EventArgs.Empty)
    End Sub

    Friend ReadOnly Property TestError As String
        Get
            Return _lblError.Text
        End Get
    End Property
End Class
