Imports System.Drawing.Printing

''' <summary>
''' Edits three stores in one form: the workshop profile repository, the JSON config read and
''' written by ConfigService, and the prefixes in tblNumberSequences. Load fills the controls from
''' all three, and OnSave writes them back in that same order inside one Try block.
''' </summary>
Public Class frmSettings
    Inherits ThemedForm

    Private ReadOnly _provider As IDbProvider
    ''' <summary>
    ''' When this is Nothing, OnSave skips the permission check; it is also passed on to the email
    ''' settings dialog.
    ''' </summary>
    Private ReadOnly _guard As Licensing.AccessGuard

    ' Workshop profile group (prefilled from tblWorkshopProfile).
    Private _txtName As TextBox
    Private _txtAddress As TextBox
    Private _txtPhone As TextBox
    Private _txtLogo As TextBox
    ''' <summary>
    ''' Parsed as a Decimal on save; text that does not parse stops the save with a message.
    ''' </summary>
    Private _txtVatRate As TextBox
    ''' <summary>
    ''' Holds days; zero, negative or unparsable input is saved as 14.
    ''' </summary>
    Private _txtEstimateValidity As TextBox
    Private _btnBrowseLogo As Button
    Private _chkVat As CheckBox

    ' Printers (JSON config).
    Private _cboA4 As ComboBox
    Private _cboReceipt As ComboBox
    ''' <summary>
    ''' Holds only "58" or "80", which OnSave maps back to ReceiptWidthMm.
    ''' </summary>
    Private _cboWidth As ComboBox

    ' Numbering prefixes grid.
    Private _grid As DataGridView

    Private _lblInfo As Label

    Public Sub New(provider As IDbProvider, guard As Licensing.AccessGuard)
        _provider = provider
        _guard = guard
        BuildUi()
    End Sub

    Private Sub BuildUi()
        Text = "Settings"
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(580, 600)
        Font = UiTheme.BaseFont

        ' --- Workshop profile group ---
        _txtName = Row("Workshop name", 16)
        ' The rows sit 34 pixels apart (16, 50, 84, 118), and Row places each caption 2 pixels
        ' lower than its box.
        _txtAddress = Row("Address", 50)
        _txtPhone = Row("Phone", 84)
        _txtLogo = Row("Logo path", 118)
        ' Narrowed from 406 to 306 so the box ends at x 456, leaving a 6-pixel gap before the
        ' Browse button at x 462.
        _txtLogo.Width = 306
        _btnBrowseLogo = New Button With {.Text = "Browse…",
                                          .Location = New Point(462, 117), .Size = New Size(94, 26)}
        AddHandler _btnBrowseLogo.Click, AddressOf OnBrowseLogo
        Controls.Add(_btnBrowseLogo)
        _chkVat = New CheckBox With {.Text = "VAT enabled", .Location = New Point(150, 152), .Width = 120}
        Controls.Add(_chkVat)
        Controls.Add(New Label With {.Text = "VAT rate (%)", .Location = New Point(300, 154), .AutoSize = True})
        ' Shows 7.5 only until Load overwrites it, which happens when a profile exists.
        _txtVatRate = New TextBox With {.Location = New Point(402, 150), .Width = 70, .Text = "7.5"}
        Controls.Add(_txtVatRate)

        ' --- Printers group ---
        Controls.Add(New Label With {.Text = "Printers", .Location = New Point(20, 184), .Size = New Size(200, 22),
                                     .Font = New Font("Segoe UI", 14, FontStyle.Bold)})
        Controls.Add(New Label With {.Text = "A4 printer", .Location = New Point(20, 210), .Size = New Size(125, 22)})
        ' DropDownList allows only listed names; index 0 is always the "(OS default)" entry added
        ' first in Load.
        _cboA4 = New ComboBox With {.Location = New Point(150, 208), .Width = 400, .DropDownStyle = ComboBoxStyle.DropDownList}
        Controls.Add(_cboA4)
        Controls.Add(New Label With {.Text = "Receipt printer", .Location = New Point(20, 244), .Size = New Size(125, 22)})
        _cboReceipt = New ComboBox With {.Location = New Point(150, 242), .Width = 400, .DropDownStyle = ComboBoxStyle.DropDownList}
        Controls.Add(_cboReceipt)
        Controls.Add(New Label With {.Text = "Receipt width (mm)", .Location = New Point(20, 278), .AutoSize = True})
        _cboWidth = New ComboBox With {.Location = New Point(174, 276), .Width = 120, .DropDownStyle = ComboBoxStyle.DropDownList}
        Controls.Add(_cboWidth)
        Controls.Add(New Label With {.Text = "Estimate valid (days)", .Location = New Point(320, 278), .AutoSize = True})
        _txtEstimateValidity = New TextBox With {.Location = New Point(492, 276), .Width = 56, .Text = "14"}
        Controls.Add(_txtEstimateValidity)

        ' --- Numbering prefixes grid ---
        Controls.Add(New Label With {.Text = "Numbering prefixes:", .Location = New Point(20, 312), .Size = New Size(200, 22),
                                     .Font = New Font("Segoe UI", 14, FontStyle.Bold)})
        ' At 536 wide from x 20, the grid ends at x 556, the same right edge as the text boxes
        ' (150 + 406).
        _grid = New DataGridView With {.Location = New Point(20, 336), .Size = New Size(536, 180),
                                       .AllowUserToAddRows = False, .RowHeadersVisible = False,
                                       .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        Controls.Add(_grid)

        _lblInfo = New Label With {.Location = New Point(20, 524), .Size = New Size(540, 20), .ForeColor = Color.DimGray}
        Controls.Add(_lblInfo)

        Dim btnSave As New Button With {.Text = "Save", .Location = New Point(472, 552), .Size = New Size(84, 32)}
        AddHandler btnSave.Click, AddressOf OnSave
        Controls.Add(btnSave)

        Dim btnRecovery As New Button With {.Text = "Print / save Recovery Key",
                                            .Location = New Point(20, 552), .Size = New Size(210, 32)}
        AddHandler btnRecovery.Click, AddressOf OnRecoveryKey
        Controls.Add(btnRecovery)

        Dim btnEmail As New Button With {.Text = "Email settings…",
                                         .Location = New Point(244, 552), .Size = New Size(140, 32)}
        AddHandler btnEmail.Click, AddressOf OnEmailSettings
        Controls.Add(btnEmail)
    End Sub

    Private Sub OnEmailSettings(sender As Object, e As EventArgs)
        Using frm As New frmEmailSettings(_provider, _guard, Nothing, Nothing)
            frm.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' The dialog opens only when a key exists and its code could be read; either failure shows a
    ''' message and returns.
    ''' </summary>
    Private Sub OnRecoveryKey(sender As Object, e As EventArgs)
        If Not RecoveryKeyService.HasRecoveryKey() Then
            _lblInfo.Text = "No Recovery Key on this install (SQL Server mode uses server-side at-rest protection)."
            Return
        End If
        Dim code = RecoveryKeyService.LoadCode()
        If String.IsNullOrEmpty(code) Then
            _lblInfo.Text = "The Recovery Key could not be read on this machine."
            Return
        End If
        ' Uses the workshop name as currently typed, even if unsaved; mandatory:=False lets the
        ' user close the dialog without ticking the acknowledgment.
        Using frm As New frmRecoveryKey(code, _txtName.Text.Trim(), mandatory:=False)
            frm.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Test seam: writes the Recovery Key PDF without showing a SaveFileDialog.
    ''' Returns True when the file was produced.
    ''' </summary>
    Friend Function TestWriteRecoveryPdf(pdfPath As String, code As String) As Boolean
        ' Uses a fixed workshop name; any exception from WritePdf reaches the caller, and the
        ' result only reports whether the file exists afterwards.
        RecoveryKeyService.WritePdf(pdfPath, "Settings Test Workshop", code)
        Return System.IO.File.Exists(pdfPath)
    End Function

    ''' <summary>Opens a file picker for the workshop logo, defaulting to the
    ''' directory of the currently-saved path when it still exists.</summary>
    Private Sub OnBrowseLogo(sender As Object, e As EventArgs)
        Using dlg As New OpenFileDialog
            dlg.Title = "Choose the workshop logo"
            dlg.Filter = "Image files (*.png;*.jpg;*.jpeg;*.bmp)|*.png;*.jpg;*.jpeg;*.bmp|All files (*.*)|*.*"
            dlg.CheckFileExists = True
            Dim existing = _txtLogo.Text.Trim()
            If existing.Length > 0 Then
                Try
                    ' The directory and the file name are applied separately, so a deleted logo in
                    ' a folder that still exists opens the dialog in that folder.
                    Dim dir = System.IO.Path.GetDirectoryName(existing)
                    If Not String.IsNullOrEmpty(dir) AndAlso System.IO.Directory.Exists(dir) Then
                        dlg.InitialDirectory = dir
                    End If
                    If System.IO.File.Exists(existing) Then
                        dlg.FileName = System.IO.Path.GetFileName(existing)
                    End If
                Catch
                    ' Ignore invalid paths; fall back to the default dialog state.
                End Try
            End If
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                _txtLogo.Text = dlg.FileName
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Adds a caption at x 20 and a 406-wide text box at x 150 on the given top, and returns the
    ''' box so the caller can keep it in a field.
    ''' </summary>
    Private Function Row(caption As String, top As Integer) As TextBox
        Controls.Add(New Label With {.Text = caption, .Location = New Point(20, top + 2), .Size = New Size(125, 22)})
        Dim tb As New TextBox With {.Location = New Point(150, top), .Width = 406}
        Controls.Add(tb)
        Return tb
    End Function

    Private Sub frmSettings_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Prefill the workshop profile group from tblWorkshopProfile.
        Dim profile = New WorkshopProfileRepository(_provider).GetProfile()
        ' Without a stored profile, the controls keep the defaults set in BuildUi (7.5, 14,
        ' blanks).
        If profile IsNot Nothing Then
            _txtName.Text = profile.WorkshopName
            _txtAddress.Text = profile.Address
            _txtPhone.Text = profile.Phone1
            _txtLogo.Text = profile.LogoPath
            _chkVat.Checked = profile.VatEnabled
            ' Both this ToString and the Decimal.TryParse in OnSave use the current culture, so
            ' the rate round-trips consistently.
            _txtVatRate.Text = profile.VatRate.ToString()
            _txtEstimateValidity.Text = profile.EstimateValidityDays.ToString()
        End If

        ' Populate printer dropdowns.
        _cboA4.Items.Add("(OS default)")
        _cboReceipt.Items.Add("(OS default)")
        ' Both lists get the same printer names after the fallback, so index 0 means "(OS
        ' default)" in each.
        Try
            For Each p As String In PrinterSettings.InstalledPrinters
                _cboA4.Items.Add(p)
                _cboReceipt.Items.Add(p)
            Next
        Catch
            ' No printer subsystem (e.g. headless CI) -- leave the fallback only.
        End Try
        _cboWidth.Items.AddRange(New Object() {"58", "80"})
        Dim cfg = ConfigService.Load()
        SelectOrDefault(_cboA4, cfg.DefaultPrinter)
        SelectOrDefault(_cboReceipt, cfg.ReceiptPrinter)
        ' Any stored width other than 58, including 0, is shown as 80.
        _cboWidth.SelectedItem = If(cfg.ReceiptWidthMm = 58, "58", "80")

        ' Populate the numbering prefixes grid.
        _grid.Columns.Add(New DataGridViewTextBoxColumn With {.HeaderText = "Sequence", .ReadOnly = True})
        _grid.Columns.Add(New DataGridViewTextBoxColumn With {.HeaderText = "Prefix"})
        ' Only existing sequences are listed and their names are read-only, because OnSave updates
        ' prefixes by name and never inserts rows.
        For Each seqRow As DataRow In _provider.ExecuteQuery(
            "SELECT SequenceName, Prefix FROM tblNumberSequences ORDER BY SequenceName").Rows
            _grid.Rows.Add(RowMap.GetString(seqRow, "SequenceName"), RowMap.GetString(seqRow, "Prefix"))
        Next
    End Sub

    ''' <summary>Selects the stored value, or the "(OS default)" entry (index 0)
    ''' when the stored value is empty or no longer installed.</summary>
    Private Shared Sub SelectOrDefault(combo As ComboBox, value As String)
        ' Contains matches the stored printer name exactly, so a renamed or removed printer falls
        ' back to index 0.
        If Not String.IsNullOrEmpty(value) AndAlso combo.Items.Contains(value) Then
            combo.SelectedItem = value
        Else
            combo.SelectedIndex = 0
        End If
    End Sub

    Private Sub OnSave(sender As Object, e As EventArgs)
        If _guard IsNot Nothing AndAlso Not _guard.CanAccess("Settings.Manage") Then
            _lblInfo.Text = "You do not have permission to change settings."
            Return
        End If
        ' Validate numeric inputs before touching the DB.
        Dim vatRate As Decimal
        ' A failed parse shows a message and returns before any store is written.
        If Not Decimal.TryParse(_txtVatRate.Text.Trim(), vatRate) Then
            _lblInfo.Text = "Enter a valid VAT rate."
            Return
        End If
        Dim days As Integer
        ' For example, "0" or "abc" become 14, while "30" stays 30.
        If Not Integer.TryParse(_txtEstimateValidity.Text.Trim(), days) OrElse days <= 0 Then days = 14

        Try
            ' Workshop profile group -> tblWorkshopProfile.
            Dim repo = New WorkshopProfileRepository(_provider)
            ' When no profile is stored yet, a new one is filled and saved.
            Dim profile = If(repo.GetProfile(), New WorkshopProfile())
            profile.WorkshopName = _txtName.Text.Trim()
            profile.Address = _txtAddress.Text.Trim()
            profile.Phone1 = _txtPhone.Text.Trim()
            profile.LogoPath = _txtLogo.Text.Trim()
            profile.VatEnabled = _chkVat.Checked
            profile.VatRate = vatRate
            profile.EstimateValidityDays = days
            repo.Save(profile)

            ' Printers + VAT flag -> JSON config.
            Dim cfg = ConfigService.Load()
            ' Index 0 or no selection is stored as an empty string, which SelectOrDefault maps
            ' back to "(OS default)" on the next load.
            cfg.DefaultPrinter = If(_cboA4.SelectedIndex <= 0, "", Convert.ToString(_cboA4.SelectedItem))
            cfg.ReceiptPrinter = If(_cboReceipt.SelectedIndex <= 0, "", Convert.ToString(_cboReceipt.SelectedItem))
            cfg.ReceiptWidthMm = If(Convert.ToString(_cboWidth.SelectedItem) = "58", 58, 80)
            ' The VAT flag is written to both the profile and the config.
            cfg.VatEnabled = _chkVat.Checked
            ConfigService.Save(cfg)
            ' Replacing Startup.Config lets the running session use the new printer settings
            ' without reloading the file.
            Startup.Config = cfg

            ' Numbering sequence prefixes -> tblNumberSequences.
            Dim nowStr As String = DateTime.UtcNow.ToString("o")
            For Each gridRow As DataGridViewRow In _grid.Rows
                If gridRow.IsNewRow Then Continue For
                ' An emptied prefix cell is saved as an empty string, because Convert.ToString of
                ' Nothing gives "".
                _provider.ExecuteNonQuery(
                    "UPDATE tblNumberSequences SET Prefix = @a, UpdatedAt = @b WHERE SequenceName = @c",
                    Convert.ToString(gridRow.Cells(1).Value), nowStr, Convert.ToString(gridRow.Cells(0).Value))
            Next

            _lblInfo.Text = "Settings saved (profile, printers, numbering)."
        Catch ex As Exception
            _lblInfo.Text = ex.Message
        End Try
    End Sub
End Class
