Public Class frmChangePassword

    Private ReadOnly _sec As SecurityService
    Private ReadOnly _userId As Long
    ''' <summary>
    ''' Forced mode changes the title and hint text, and takes away both the Cancel button and the
    ''' Esc key.
    ''' </summary>
    Private ReadOnly _forced As Boolean

    ''' <summary>
    ''' This constant drives both the length check and its error message.
    ''' </summary>
    Public Const MinPasswordLength As Integer = 6

    Public Sub New(sec As SecurityService, userId As Long, forced As Boolean)
        _sec = sec
        _userId = userId
        _forced = forced
        BuildUi()
    End Sub

    Private Sub BuildUi()
        Me.Text = If(_forced, "Set a new password", "Change password")
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterParent
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ClientSize = New Size(380, 268)
        Me.Font = UiTheme.BaseFont

        Dim lblHint As New Label With {
            .Text = If(_forced,
                       "Your password must be changed before you continue.",
                       "Enter your current and new password."),
            .Location = New Point(16, 14), .AutoSize = True,
            .MaximumSize = New Size(348, 0)
        }

        Dim lblCur As New Label With {.Text = "Current password", .Location = New Point(16, 66), .Size = New Size(140, 22)}
        _txtCurrent = New TextBox With {.Location = New Point(160, 64), .Size = New Size(200, 24), .UseSystemPasswordChar = True}

        Dim lblNew As New Label With {.Text = "New password", .Location = New Point(16, 98), .Size = New Size(140, 22)}
        _txtNew = New TextBox With {.Location = New Point(160, 96), .Size = New Size(200, 24), .UseSystemPasswordChar = True}

        Dim lblCon As New Label With {.Text = "Confirm new", .Location = New Point(16, 130), .Size = New Size(140, 22)}
        _txtConfirm = New TextBox With {.Location = New Point(160, 128), .Size = New Size(200, 24), .UseSystemPasswordChar = True}

        _lblError = New Label With {
            .Location = New Point(16, 162), .Size = New Size(348, 34),
            .ForeColor = Color.Firebrick
        }

        ' DialogResult None keeps Save from closing the dialog by itself; OnSave sets OK only
        ' after the service accepts the change.
        Dim btnSave As New Button With {
            .Text = "Save", .Location = New Point(160, 208), .Size = New Size(96, 30),
            .DialogResult = DialogResult.None
        }
        AddHandler btnSave.Click, AddressOf OnSave

        Dim btnCancel As New Button With {
            .Text = "Cancel", .Location = New Point(264, 208), .Size = New Size(96, 30),
            .DialogResult = DialogResult.Cancel
        }
        ' In forced mode Cancel is disabled and is never made CancelButton, so Esc does not
        ' dismiss the dialog.
        btnCancel.Enabled = Not _forced

        Me.Controls.AddRange({lblHint, lblCur, _txtCurrent, lblNew, _txtNew,
                              lblCon, _txtConfirm, _lblError, btnSave, btnCancel})
        Me.AcceptButton = btnSave
        If Not _forced Then Me.CancelButton = btnCancel
    End Sub

    ''' <summary>
    ''' The local checks run before the service is called. Each failure shows one message and leaves
    ''' the dialog open.
    ''' </summary>
    Private Sub OnSave(sender As Object, e As EventArgs)
        _lblError.Text = ""
        ' Length is counted in characters. "abc12" (5) is rejected and "abc123" (6) passes.
        If _txtNew.Text.Length < MinPasswordLength Then
            _lblError.Text = $"New password must be at least {MinPasswordLength} characters."
            Return
        End If
        If _txtNew.Text <> _txtConfirm.Text Then
            _lblError.Text = "New password and confirmation do not match."
            Return
        End If
        ' This check runs after the confirmation check, so it is reached only when the new
        ' password and its confirmation already agree.
        If _txtNew.Text = _txtCurrent.Text Then
            _lblError.Text = "New password must be different from the current one."
            Return
        End If

        ' A False result from ChangePassword is shown as an incorrect current password, and the
        ' fields keep their text.
        If Not _sec.ChangePassword(_userId, _txtCurrent.Text, _txtNew.Text) Then
            _lblError.Text = "Current password is incorrect."
            Return
        End If

        ' OK is how frmLogin learns that a forced change succeeded and that sign-in may continue.
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

End Class
