Imports System
Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' Plate-clash prompt — shown when a customer save lands on a plate already held by a different
''' customer. Three explicit choices; no silent ghost record.
''' </summary>
Public Class frmPlateClash
    Inherits ThemedForm

    ''' <summary>
    ''' Starts as None and changes only through Pick. If the dialog closes some other way, such as
    ''' the title-bar close box, it stays None.
    ''' </summary>
    Private _choice As PlateClashChoice = PlateClashChoice.None
    Private _btnOpen As Button
    Private _btnTransfer As Button
    Private _btnCorrect As Button

    Public ReadOnly Property Choice As PlateClashChoice
        Get
            Return _choice
        End Get
    End Property

    Public Sub New(plate As String, existingOwnerName As String)
        ' The plate and owner name are used only to build the message and the Correct button's
        ' caption; nothing is looked up here.
        BuildUi(plate, existingOwnerName)
    End Sub

    Private Sub BuildUi(plate As String, existingOwnerName As String)
        Text = "Vehicle already on record"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MinimizeBox = False
        MaximizeBox = False
        ClientSize = New Size(520, 232)
        Font = UiTheme.BaseFont

        Dim lblWarn As New Label
        lblWarn.Text = "Plate '" & plate & "' is already on record for " & existingOwnerName & "." & Environment.NewLine &
            "What would you like to do? A vehicle's full service history stays with the car."
        lblWarn.Location = New Point(16, 16)
        lblWarn.Size = New Size(488, 48)
        Controls.Add(lblWarn)

        _btnTransfer = New Button With {.Text = "Transfer it to this customer", .Location = New Point(16, 76), .Size = New Size(488, 40)}
        ' Each button routes through Pick with its own choice, so the three buttons differ only in
        ' the value they record.
        AddHandler _btnTransfer.Click, Sub(s, e) Pick(PlateClashChoice.Transfer)
        _btnOpen = New Button With {.Text = "Open the existing vehicle's record", .Location = New Point(16, 122), .Size = New Size(488, 40)}
        AddHandler _btnOpen.Click, Sub(s, e) Pick(PlateClashChoice.OpenExisting)
        _btnCorrect = New Button With {.Text = "Correct the plate (leave the car with " & existingOwnerName & ")", .Location = New Point(16, 168), .Size = New Size(488, 40)}
        AddHandler _btnCorrect.Click, Sub(s, e) Pick(PlateClashChoice.CorrectPlate)

        Controls.AddRange(New Control() {_btnTransfer, _btnOpen, _btnCorrect})

        ' ESC is the safe path — it corrects the plate, never transfers.
        ' A cancel button must be visible for Escape to press it, so it is the Correct button.
        Me.CancelButton = _btnCorrect
    End Sub

    Private Sub Pick(picked As PlateClashChoice)
        ' The choice is stored before the dialog result is set, so a caller that reads Choice
        ' after ShowDialog returns sees it. Every pick yields OK, so callers must branch on
        ' Choice, not on DialogResult.
        _choice = picked
        DialogResult = DialogResult.OK
        Close()
    End Sub

    ''' <summary>
    ''' Drives the user interaction: press the named choice. Guards first — a choice the user cannot
    ''' reach may not be pressed by a test.
    ''' </summary>
    Friend Function TestChoose(picked As PlateClashChoice) As PlateClashChoice
        ' Any value other than OpenExisting or Transfer, including None, is checked against the
        ' Correct button and then recorded exactly as passed.
        Select Case picked
            Case PlateClashChoice.OpenExisting
                UiInteractable.Guard(_btnOpen, "frmPlateClash.OpenExisting")
            Case PlateClashChoice.Transfer
                UiInteractable.Guard(_btnTransfer, "frmPlateClash.Transfer")
            Case Else
                UiInteractable.Guard(_btnCorrect, "frmPlateClash.CorrectPlate")
        End Select
        Pick(picked)
        ' Pick has just stored picked, so this returns the argument once the guard has passed. A
        ' failed guard throws before anything is recorded.
        Return _choice
    End Function

End Class
