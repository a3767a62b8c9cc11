''' <summary>
''' S46g: shows the Recovery Key (generated or returning) and offers to print /
''' save it as a PDF. When mandatory (first-run of a new install) an
''' acknowledgment checkbox gates the OK button.
''' </summary>
Public Class frmRecoveryKey
    Inherits ThemedForm

    ''' <summary>
    ''' The code is shown in the text box and written into the PDF, and is never changed after
    ''' construction.
    ''' </summary>
    Private ReadOnly _code As String
    Private ReadOnly _workshopName As String
    ''' <summary>
    ''' Controls whether the checkbox is shown, whether OK starts disabled, and whether the close
    ''' button reads "Cancel" or "Close".
    ''' </summary>
    Private ReadOnly _mandatory As Boolean
    Private _chkStored As CheckBox
    Private _btnOk As Button

    Public Sub New(code As String, workshopName As String, mandatory As Boolean)
        _code = code
        _workshopName = workshopName
        _mandatory = mandatory
        BuildUi()
    End Sub

    Private Sub BuildUi()
        Text = "Recovery Key"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MaximizeBox = False
        MinimizeBox = False
        ClientSize = New Size(560, 320)

        Controls.Add(New Label With {
            .Text = "Your database is encrypted at rest. This Recovery Key is the only way " &
                    "to open it on a new computer if this one is lost.",
            .AutoSize = False, .Location = New Point(16, 16), .Size = New Size(528, 44)})

        ' The passphrase itself -- selectable for copy, big and readable.
        Dim txtCode As New TextBox With {
            .Text = _code, .ReadOnly = True, .Location = New Point(16, 64), .Size = New Size(400, 30),
            .Font = New Font("Consolas", 13, FontStyle.Bold)}
        Controls.Add(txtCode)

        Dim btnPrint As New Button With {.Text = "Print / save Recovery Key", .Location = New Point(16, 104), .Size = New Size(220, 32)}
        AddHandler btnPrint.Click, AddressOf OnPrint
        Controls.Add(btnPrint)

        Controls.Add(New Label With {
            .Text = "WARNING: if you lose BOTH this computer and this Recovery Key, the data " &
                    "cannot be recovered by anyone -- by design. Keep it safe and private.",
            .AutoSize = False, .Location = New Point(16, 150), .Size = New Size(528, 44),
            .ForeColor = Color.Firebrick})

        _chkStored = New CheckBox With {
            .Text = "I have printed or saved my Recovery Key and stored it safely.",
            .Location = New Point(16, 206), .Size = New Size(528, 24), .Visible = _mandatory}
        ' Outside mandatory mode OK stays enabled; in mandatory mode it follows the checkbox.
        AddHandler _chkStored.CheckedChanged,
            Sub(s, e)
                _btnOk.Enabled = Not _mandatory OrElse _chkStored.Checked
            End Sub
        Controls.Add(_chkStored)

        ' OK closes the dialog with DialogResult.OK and starts disabled only in mandatory mode.
        _btnOk = New Button With {.Text = "OK", .Location = New Point(360, 262), .Size = New Size(90, 32),
                                  .DialogResult = DialogResult.OK, .Enabled = Not _mandatory}
        Dim btnClose As New Button With {.Text = If(_mandatory, "Cancel", "Close"),
                                         .Location = New Point(456, 262), .Size = New Size(90, 32),
                                         .DialogResult = DialogResult.Cancel}
        Controls.AddRange(New Control() {_btnOk, btnClose})
        AcceptButton = _btnOk
        ' Escape triggers the close button, which returns DialogResult.Cancel in both modes.
        CancelButton = btnClose
    End Sub

    Private Sub OnPrint(sender As Object, e As EventArgs)
        Using dlg As New SaveFileDialog With {.Filter = "PDF document (*.pdf)|*.pdf",
                                              .FileName = "WorkshopLedgerPro-RecoveryKey.pdf"}
            ' If the user cancels the file picker, nothing changes.
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                RecoveryKeyService.WritePdf(dlg.FileName, _workshopName, _code)
                ' A successful write ticks the acknowledgment, which fires CheckedChanged and so
                ' enables OK.
                If _mandatory Then _chkStored.Checked = True
                MessageBox.Show(Me, "Recovery Key saved to:" & Environment.NewLine & dlg.FileName,
                                "Recovery Key", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                ' A failed write leaves the checkbox as it was, so in mandatory mode OK stays
                ' disabled until a save succeeds or the user ticks the box.
                MessageBox.Show(Me, "Could not write the Recovery Key PDF: " & ex.Message,
                                "Recovery Key", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub
End Class
