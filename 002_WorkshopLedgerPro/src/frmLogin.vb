Public Class frmLogin

    ''' <summary>
    ''' The same service verifies the login and is handed to the change-password dialog.
    ''' </summary>
    Private ReadOnly _sec As SecurityService

    ''' <summary>
    ''' This is set only after verification and any required password change succeed. When the
    ''' dialog closes any other way it is never assigned.
    ''' </summary>
    Public Property AuthenticatedUser As AppUser

    Public Sub New(sec As SecurityService)
        _sec = sec
        BuildUi()
    End Sub

    Private Sub BuildUi()
        Me.Text = "WorkshopLedger Pro - Sign in"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ClientSize = New Size(380, 230)
        Me.Font = UiTheme.BaseFont

        Dim lblTitle As New Label With {
            .Text = "WorkshopLedger Pro",
            .Font = New Font("Segoe UI", 14F, FontStyle.Bold),
            .Location = New Point(16, 14),
            .Size = New Size(348, 32)
        }

        Dim lblU As New Label With {
            .Text = "Username", .Location = New Point(16, 60), .Size = New Size(100, 22)
        }
        _txtUsername = New TextBox With {.Location = New Point(120, 58), .Size = New Size(240, 24)}

        Dim lblP As New Label With {
            .Text = "Password", .Location = New Point(16, 92), .Size = New Size(100, 22)
        }
        _txtPassword = New TextBox With {
            .Location = New Point(120, 90), .Size = New Size(240, 24),
            .UseSystemPasswordChar = True
        }

        _lblMessage = New Label With {
            .Location = New Point(16, 124), .Size = New Size(344, 40),
            .ForeColor = Color.Firebrick
        }

        _btnLogin = New Button With {
            .Text = "Sign in", .Location = New Point(120, 176), .Size = New Size(112, 32)
        }
        ' Sign in is handled in code instead of through a DialogResult, so a failed attempt leaves
        ' the dialog open.
        AddHandler _btnLogin.Click, AddressOf OnLogin

        ' Exit closes the dialog with Cancel through its DialogResult alone and leaves
        ' AuthenticatedUser unset.
        Dim btnExit As New Button With {
            .Text = "Exit", .Location = New Point(248, 176), .Size = New Size(112, 32),
            .DialogResult = DialogResult.Cancel
        }

        Me.Controls.AddRange({lblTitle, lblU, _txtUsername, lblP, _txtPassword,
                              _lblMessage, _btnLogin, btnExit})
        Me.AcceptButton = _btnLogin
        Me.CancelButton = btnExit
    End Sub

    Private Sub OnLogin(sender As Object, e As EventArgs)
        _lblMessage.Text = ""
        ' Only the username is trimmed, so spaces in a password are kept and sent as typed. Empty
        ' input never reaches the service.
        If _txtUsername.Text.Trim().Length = 0 OrElse _txtPassword.Text.Length = 0 Then
            _lblMessage.Text = "Enter your username and password."
            Return
        End If

        Dim result = _sec.VerifyLogin(_txtUsername.Text.Trim(), _txtPassword.Text)
        ' The message comes from the service. Only the password is cleared, so the user can retry
        ' without retyping the username.
        If Not result.Success Then
            _lblMessage.Text = result.Message
            _txtPassword.Clear()
            _txtPassword.Focus()
            Return
        End If

        ' Valid credentials are not enough when a change is required. If the forced dialog closes
        ' without OK, for example through its window close button, login is refused and the user
        ' must sign in again.
        If result.MustChangePassword Then
            Using dlg As New frmChangePassword(_sec, result.User.UserId, forced:=True)
                If dlg.ShowDialog(Me) <> DialogResult.OK Then
                    _lblMessage.Text = "Password change is required to continue."
                    _txtPassword.Clear()
                    Return
                End If
            End Using
        End If

        ' The user is assigned before DialogResult is set, so a caller reading it after ShowDialog
        ' returns OK finds it filled.
        AuthenticatedUser = result.User
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

End Class
