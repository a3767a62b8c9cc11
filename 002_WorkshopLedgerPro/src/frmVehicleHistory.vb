Imports System.IO
Imports Syrara.Messaging
Imports WorkshopLedgerPro.Licensing

''' <summary>
''' Every job ever done on one vehicle. Lets the user print the history as a PDF,
''' or send it to the customer via WhatsApp/Email.
''' </summary>
Public Class frmVehicleHistory

    ''' <summary>
    ''' Database access shared by every load, report and send below; each call builds a fresh
    ''' repository or service over it.
    ''' </summary>
    Private ReadOnly _provider As IDbProvider
    ''' <summary>
    ''' The one vehicle this form shows; it keys the job query, the PDF file name and the owner
    ''' lookup used for sending.
    ''' </summary>
    Private ReadOnly _vehicleId As Long
    ''' <summary>
    ''' Optional; when Nothing, the "Messaging.Send" permission check in ComposeWhatsApp and
    ''' EmailHistoryCore is skipped entirely.
    ''' </summary>
    Private ReadOnly _guard As AccessGuard
    ''' <summary>
    ''' Passed through to the WhatsApp composer and the email dispatcher as the acting user;
    ''' Nothing is allowed.
    ''' </summary>
    Private ReadOnly _actorUserId As Long?
    Private ReadOnly _actorName As String

    ''' <summary>
    ''' Only the controls are built here; data is loaded in the Load handler, so the grid stays
    ''' empty until the form is shown or TestInit runs.
    ''' </summary>
    Public Sub New(provider As IDbProvider, vehicleId As Long,
                   Optional guard As AccessGuard = Nothing,
                   Optional actorUserId As Long? = Nothing, Optional actorName As String = Nothing)
        _provider = provider : _vehicleId = vehicleId : _guard = guard : _actorUserId = actorUserId : _actorName = actorName
        BuildUi()
    End Sub

    Private Sub BuildUi()
        Text = "Vehicle service history"
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(620, 400)
        MinimumSize = New Size(520, 320)
        Font = UiTheme.BaseFont

        _lblHeader = New Label() With {.Dock = DockStyle.Top, .Height = 30,
            .Font = New Font("Segoe UI", 11, FontStyle.Bold), .Padding = New Padding(4, 4, 0, 0)}

        _grid = New DataGridView() With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False,
            .RowHeadersVisible = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        ' Colours and bolds only cells in the column named "Status", a name that comes from
        ' the DataTable column in LoadHistory; the index check skips calls with a negative
        ' column index.
        AddHandler _grid.CellFormatting, Sub(s, e)
                                             If e.ColumnIndex >= 0 AndAlso _grid.Columns(e.ColumnIndex).Name = "Status" AndAlso e.Value IsNot Nothing Then
                                                 e.CellStyle.ForeColor = UiTheme.StatusColor(Convert.ToString(e.Value))
                                                 e.CellStyle.Font = UiTheme.BoldFont
                                             End If
                                         End Sub

        ' With RightToLeft flow the first button added, Close, sits at the far right and Print
        ' sits at the far left.
        Dim bar = New FlowLayoutPanel() With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft,
            .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .Padding = New Padding(0, 6, 8, 6)}
        ' Close is both AcceptButton and CancelButton, so Enter and Esc both end the dialog
        ' with DialogResult.OK.
        Dim btnClose = New Button() With {.Text = "Close", .Size = New Size(100, 30), .DialogResult = DialogResult.OK}
        _btnEmail = New Button() With {.Text = "Email", .Size = New Size(100, 30)}
        _btnWhatsApp = New Button() With {.Text = "WhatsApp", .Size = New Size(110, 30)}
        _btnPrint = New Button() With {.Text = "Print history…", .Size = New Size(130, 30)}
        AddHandler _btnEmail.Click, AddressOf OnEmail
        AddHandler _btnWhatsApp.Click, AddressOf OnWhatsApp
        AddHandler _btnPrint.Click, Sub(s, e) PrintHistory()
        bar.Controls.AddRange(New Control() {btnClose, _btnEmail, _btnWhatsApp, _btnPrint})

        ' Shared status line; every action clears it first and then writes either its outcome
        ' or the exception text.
        _lblInfo = New Label() With {.Dock = DockStyle.Bottom, .Height = 22, .Padding = New Padding(6, 2, 0, 0),
            .ForeColor = Color.FromArgb(52, 66, 88)}

        ' Docking is resolved from the last-added control inward, so the header and button bar
        ' take their edges first, the info label sits just above the bar, and the grid, added
        ' first, fills what is left.
        Controls.Add(_grid)
        Controls.Add(_lblInfo)
        Controls.Add(bar)
        Controls.Add(_lblHeader)

        Me.CancelButton = btnClose
        Me.AcceptButton = btnClose
    End Sub

    Private Sub frmVehicleHistory_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        LoadHistory()
    End Sub

    ''' <summary>
    ''' Rebuilds the whole grid from the job-card repository on every call; a vehicle that
    ''' cannot be loaded still has its jobs listed, with an empty plate and model in the header.
    ''' </summary>
    Private Sub LoadHistory()
        Dim vehicle = (New VehicleRepository(_provider)).GetById(_vehicleId)
        Dim plate As String = If(vehicle Is Nothing, "", vehicle.PlateNumber)
        ' Make and Model are joined with a space and then trimmed, so a make of "Toyota" with
        ' an empty model gives "Toyota" without a trailing space.
        Dim model As String = If(vehicle Is Nothing, "", (vehicle.Make & " " & vehicle.Model).Trim)

        ' Every column is a string, so dates go into the table already formatted by
        ' FriendlyDateOnly.
        Dim dt = New DataTable()
        dt.Columns.Add("Number", GetType(String))
        dt.Columns.Add("Opened", GetType(String))
        dt.Columns.Add("Status", GetType(String))
        dt.Columns.Add("Priority", GetType(String))
        dt.Columns.Add("Complaint", GetType(String))

        Dim jobs = (New JobCardRepository(_provider)).ListByVehicle(_vehicleId)
        For Each j As JobCard In jobs
            dt.Rows.Add(j.JobCardNumber, UiTheme.FriendlyDateOnly(j.DateOpened), j.CurrentStatus, j.Priority, j.CustomerComplaint)
        Next
        _grid.DataSource = dt

        ' Example: plate "ABC123", model "Toyota Corolla" and one job give "ABC123  ·  Toyota
        ' Corolla   —   1 job"; with no vehicle the trimmed part is empty and the text starts
        ' with the dash, as in "   —   3 jobs".
        _lblHeader.Text = ((plate & If(model.Length > 0, "  ·  " & model, "")).Trim) & "   —   " & jobs.Count & If(jobs.Count = 1, " job", " jobs")
    End Sub

#Region "Print / share"

    ''' <summary>
    ''' The path depends only on the vehicle id, so every build for the same vehicle targets the
    ''' same file in the temp folder; printing, emailing and the test hook all go through here.
    ''' </summary>
    Private Function BuildHistoryPdf() As String
        Dim dest = Path.Combine(Path.GetTempPath(), "WLP-service-history-" & CStr(_vehicleId) & ".pdf")
        Call (New ReportService(_provider)).GenerateServiceHistoryPdf(_vehicleId, dest)
        Return dest
    End Function

    ''' <summary>
    ''' Opens the PDF with whatever program the shell associates with .pdf files; a failure in
    ''' either generating or opening is shown in the info label instead of being thrown.
    ''' </summary>
    Private Sub PrintHistory()
        _lblInfo.Text = ""
        Try
            Dim pdfFile = BuildHistoryPdf()
            Process.Start(New ProcessStartInfo(pdfFile) With {.UseShellExecute = True})
        Catch ex As Exception
            _lblInfo.Text = "Could not create or open the service-history PDF — " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' The body is copied to the clipboard before the launch, so the text can be pasted whether
    ''' or not WhatsApp opens; exceptions from ComposeWhatsApp end up in the info label.
    ''' </summary>
    Private Sub OnWhatsApp(sender As Object, e As EventArgs)
        _lblInfo.Text = ""
        Try
            Dim m = ComposeWhatsApp()
            MessageLauncher.CopyToClipboard(m.Body)
            Dim launch = MessageLauncher.LaunchWaMe(m.Url)
            ' m.E164 is the destination number as the composer returns it, and it is shown in
            ' both outcomes.
            _lblInfo.Text = If(launch = LaunchResult.Launched,
                "WhatsApp opened for " & m.E164 & " (message copied to clipboard).",
                "WhatsApp could not be opened; the message was copied to the clipboard for " & m.E164 & ".")
        Catch ex As Exception
            _lblInfo.Text = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Throws InvalidOperationException with a user-facing message for the first failing
    ''' precondition, checked in this order: permission, vehicle, owner, phone number.
    ''' </summary>
    Private Function ComposeWhatsApp() As WhatsAppComposer.Composed
        If _guard IsNot Nothing AndAlso Not _guard.CanAccess("Messaging.Send") Then Throw New InvalidOperationException("You do not have permission to send messages.")

        Dim vehicle = (New VehicleRepository(_provider)).GetById(_vehicleId)
        If vehicle Is Nothing Then Throw New InvalidOperationException("Vehicle not found.")
        Dim customer = (New CustomerRepository(_provider)).GetById(vehicle.CustomerId)
        If customer Is Nothing Then Throw New InvalidOperationException("This vehicle has no current owner on file.")
        ' The WhatsApp number is preferred; a blank or whitespace-only one falls back to the
        ' general phone number.
        Dim dest = If(String.IsNullOrWhiteSpace(customer.WhatsAppNumber), customer.PhoneNumber, customer.WhatsAppNumber)
        If String.IsNullOrWhiteSpace(dest) Then Throw New InvalidOperationException("This customer has no phone number on file.")

        ' Keys match the placeholders in the template text passed to Compose; a vehicle with
        ' no plate fills {PlateNumber} with an empty string.
        Dim vars = New Dictionary(Of String, String) From {
            {"CustomerName", customer.FullName}, {"PlateNumber", If(vehicle.PlateNumber, "")}, {"WorkshopName", WorkshopName()}}
        Return (New WhatsAppComposer(_provider)).Compose("ServiceHistory",
            "Hello {CustomerName}, here is the service history for {PlateNumber} from {WorkshopName}.",
            dest, vars, vehicle.CustomerId, Nothing, _actorUserId, _actorName)
    End Function

    ''' <summary>
    ''' EmailHistoryCore reports its precondition and PDF failures through SendResult, and the
    ''' label shows ErrorDetail whenever Ok is False.
    ''' </summary>
    Private Sub OnEmail(sender As Object, e As EventArgs)
        _lblInfo.Text = ""
        Dim result = EmailHistoryCore()
        _lblInfo.Text = If(result.Ok, "Service history emailed.", "Email failed: " & result.ErrorDetail)
    End Sub

    ''' <summary>
    ''' Runs the same checks as ComposeWhatsApp but returns failed results instead of throwing;
    ''' the address must also pass InputRules.IsEmail, so a missing or malformed address stops
    ''' before any PDF is built.
    ''' </summary>
    Private Function EmailHistoryCore() As SendResult
        If _guard IsNot Nothing AndAlso Not _guard.CanAccess("Messaging.Send") Then Return SendResult.Failed("You do not have permission to send messages.")

        Dim vehicle = (New VehicleRepository(_provider)).GetById(_vehicleId)
        If vehicle Is Nothing Then Return SendResult.Failed("Vehicle not found.")
        Dim customer = (New CustomerRepository(_provider)).GetById(vehicle.CustomerId)
        If customer Is Nothing Then Return SendResult.Failed("This vehicle has no current owner on file.")
        If Not InputRules.IsEmail(customer.EmailAddress) Then Return SendResult.Failed("This customer has no valid email address on file.")

        ' Build the history PDF first, so a report-generation fault is reported on its own.
        Dim pdfPath As String
        Try
            pdfPath = BuildHistoryPdf()
        Catch ex As Exception
            Return SendResult.Failed("Could not create the service-history PDF — " & ex.Message)
        End Try

        Dim plate As String = If(vehicle.PlateNumber, "")
        ' Configuration is loaded on each send, and WorkshopName is queried twice here, once
        ' for the subject and once for the body.
        Return (New EmailDispatchService(_provider, ConfigService.Load())).SendDirect(
            customer.EmailAddress,
            "Service history — " & plate & " — " & WorkshopName(),
            "Please find attached the service history for " & plate & " from " & WorkshopName() & ".",
            pdfPath, vehicle.CustomerId, Nothing, _actorUserId, _actorName)
    End Function

    ''' <summary>
    ''' Reads WorkshopName from tblWorkshopProfile with no filter and uses the single value the
    ''' provider returns; Nothing or DBNull yields "Our workshop".
    ''' </summary>
    Private Function WorkshopName() As String
        Dim namev = _provider.ExecuteScalar("SELECT WorkshopName FROM tblWorkshopProfile")
        Return If(namev IsNot Nothing AndAlso Not Convert.IsDBNull(namev), Convert.ToString(namev), "Our workshop")
    End Function

#End Region

#Region "Test hooks"

    ''' <summary>Runs the history load without showing the form (tests).</summary>
    Friend Sub TestInit()
        ' Calls the Load handler directly so tests can fill the grid without showing the form.
        frmVehicleHistory_Load(Nothing, EventArgs.Empty)
    End Sub

    Friend ReadOnly Property TestRowCount As Integer
        Get
            ' AllowUserToAddRows is False, so this equals the number of jobs loaded, with no
            ' blank new-row line.
            Return _grid.Rows.Count
        End Get
    End Property

    ''' <summary>
    ''' Builds the PDF through the same path as the Print button but does not open it.
    ''' </summary>
    Friend Function TestBuildHistoryPdf() As String
        UiInteractable.Guard(_btnPrint, "frmVehicleHistory.TestPrint", False)
        Return BuildHistoryPdf()
    End Function

    ''' <summary>
    ''' Runs the composition the WhatsApp button uses and returns it, without copying to the
    ''' clipboard or launching anything.
    ''' </summary>
    Friend Function TestWhatsApp() As WhatsAppComposer.Composed
        UiInteractable.Guard(_btnWhatsApp, "frmVehicleHistory.TestWhatsApp", False)
        Return ComposeWhatsApp()
    End Function

    ''' <summary>
    ''' Returns the raw SendResult instead of writing it to the info label.
    ''' </summary>
    Friend Function TestEmailHistory() As SendResult
        UiInteractable.Guard(_btnEmail, "frmVehicleHistory.TestEmailHistory", False)
        Return EmailHistoryCore()
    End Function

#End Region

End Class
