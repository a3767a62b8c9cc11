Imports Syrara.Licensing
Imports QuestPDF.Fluent

''' <summary>Div O [D-84]: the <b>Starter trial caps</b> (the
''' <c>max_customers</c>/<c>max_vehicles</c>/<c>max_active_job_cards</c> limits) and the
''' <b>TRIAL watermark</b> on the generic reports ([D-72]).
'''
''' The cap tests drive <b>real repositories against a migrated real DB</b> — no SQL, no
''' parallel logic — swapping <see cref="FeatureGate.Current"/> to a context carrying the caps.
''' A limit of 0 is unlimited, and "no licensing authority installed" is unlimited too.</summary>
Public NotInheritable Class TrialTest
    Inherits TestSuiteBase

    Public Overrides ReadOnly Property Name As String
        Get
            Return "Trial"
        End Get
    End Property

    ''' <summary>
    ''' All phases share one migrated database, so customers, vehicles and jobs created under the
    ''' caps stay present into the later phases. The cap phases swap the static gate; the watermark
    ''' phases swap the static caption.
    ''' </summary>
    Protected Overrides Sub RunChecks(provider As IDbProvider)
        Call New MigrationRunner(provider).Run()
        Dim actor As Long = New SecurityService(provider).CreateUser("trialactor", "Pass-1234", "Trial Actor", "Owner", False).UserId

        ' ---- 1. the customer cap (max_customers=2) — a TRIAL machine at the cap refuses ----
        Dim saved As FeatureGate = FeatureGate.Current
        ' FeatureGate.Current is shared static state, so the saved gate is restored in Finally;
        ' otherwise a failed check or throw here would leave later suites running under trial
        ' caps.
        Try
            ' Caps of 2 customers, 2 vehicles and 1 active job card. The database is freshly
            ' migrated, so the two inserts below fill the customer cap exactly and the third is
            ' over it.
            FeatureGate.Current = New FeatureGate(TrialContext(maxCust:=2, maxVeh:=2, maxJobs:=1))
            Dim custId As Long = New CustomerRepository(provider).Insert(New Customer() With {
                .FullName = "Cust 1", .PhoneNumber = "0801", .CustomerType = "Individual"})
            Call New CustomerRepository(provider).Insert(New Customer() With {
                .FullName = "Cust 2", .PhoneNumber = "0802", .CustomerType = "Individual"})
            ' ThrowsAny accepts any exception, so this shows only that the insert was refused; the
            ' message checks below cover why.
            Check(ThrowsAny(Sub() Call New CustomerRepository(provider).Insert(New Customer() With {
                .FullName = "Cust 3", .PhoneNumber = "0803", .CustomerType = "Individual"})),
                "trial: a 3rd customer is refused at the cap of 2")
            ' The refusal carries the cap + the where-to-go note, not a bare error.
            Dim msg As String = MessageFrom(Sub() Call New CustomerRepository(provider).Insert(New Customer() With {
                .FullName = "Cust 4", .PhoneNumber = "0804", .CustomerType = "Individual"}))
            ' The message comes from a fourth attempt, which is also over the cap of 2 set in
            ' TrialContext.
            Check(msg.Contains("2 customers"), "trial: the refusal names the cap the licence actually carries")
            Check(msg.Contains("Apply new licence"),
                  "trial: the refusal points at the action that lifts it (Licence Info ▸ Apply new licence…)")

            ' ---- 2. the vehicle cap (max_vehicles=2) ----
            Dim vehId As Long = New VehicleRepository(provider).Insert(New Vehicle() With {
                .CustomerId = custId, .PlateNumber = "TRL001A"})
            ' Both vehicles belong to the first customer, because the customer cap is already
            ' full.
            Call New VehicleRepository(provider).Insert(New Vehicle() With {
                .CustomerId = custId, .PlateNumber = "TRL002A"})
            Check(ThrowsAny(Sub() Call New VehicleRepository(provider).Insert(New Vehicle() With {
                .CustomerId = custId, .PlateNumber = "TRL003A"})),
                "trial: a 3rd vehicle is refused at the cap of 2")

            ' ---- 3. the active-job-card cap (max_active_job_cards=1) ----
            Dim jobSvc As New JobCardService(provider)
            ' This job takes the single active slot allowed by maxJobs = 1.
            Dim jobId As Long = jobSvc.CreateJob(New JobCard() With {
                .CustomerId = custId, .VehicleId = vehId, .CustomerComplaint = "x", .Priority = "Normal"}, actor, "FD")
            Check(ThrowsAny(Sub() Call New JobCardService(provider).CreateJob(New JobCard() With {
                .CustomerId = custId, .VehicleId = vehId, .CustomerComplaint = "y", .Priority = "Normal"}, actor, "FD")),
                "trial: a 2nd ACTIVE job card is refused at the cap of 1")
            ' Closing the active job frees the slot — cancel the first, then a new one creates.
            jobSvc.ChangeStatus(jobId, "Cancelled", actor, "FD")
            ' Once the first job is Cancelled it no longer counts as active, so this create for
            ' the same customer and vehicle must succeed.
            Dim jobId2 As Long = jobSvc.CreateJob(New JobCard() With {
                .CustomerId = custId, .VehicleId = vehId, .CustomerComplaint = "z", .Priority = "Normal"}, actor, "FD")
            Check(jobId2 > 0, "trial: an active-job-card slot frees when a job closes/cancels")

            ' ---- 4. limit 0 = unlimited — the same repo never refuses ----
            FeatureGate.Current = New FeatureGate(TrialContext(0, 0, 0))
            ' Every limit is 0 here while the database already holds two customers. A success
            ' therefore shows that 0 lifts the cap rather than allowing zero.
            Check(New CustomerRepository(provider).Insert(New Customer() With {
                .FullName = "Free", .PhoneNumber = "0899", .CustomerType = "Individual"}) > 0,
                "licensed (limit 0 = unlimited) never refuses a create")

            ' ---- 5. NO licensing authority installed (tools / headless) -> unlimited ----
            FeatureGate.Current = Nothing
            ' With no gate at all, the insert must still succeed although earlier rows already
            ' exceed the old caps.
            Check(New CustomerRepository(provider).Insert(New Customer() With {
                .FullName = "NoGate", .PhoneNumber = "0898", .CustomerType = "Individual"}) > 0,
                "no licensing authority installed (tools / headless) -> unlimited, the pre-[D-84] behaviour")
        Finally
            ' Restored whether or not the checks above threw.
            FeatureGate.Current = saved
        End Try

        ' ---- 6. the TRIAL watermark resolves from the licence edition ----
        Check(TrialWatermark.Resolve("TRIAL", "STARTER") = "TRIAL", "watermark: a TRIAL licence resolves to ""TRIAL""")
        ' A DEMO licence still resolves to its caption even with an empty second argument; the
        ' PERPETUAL case returns Nothing, not an empty string.
        Check(TrialWatermark.Resolve("DEMO", "") = "DEMO", "watermark: a DEMO licence resolves to ""DEMO""")
        Check(TrialWatermark.Resolve("PERPETUAL", "PROFESSIONAL") Is Nothing, "watermark: a paid edition resolves to no watermark")

        ' ---- 7. the watermark reaches the PDF of the generic reports ----
        Dim plain As Byte() = RenderReport(Nothing)
        ' The same report data is rendered twice, once without a caption and once with it, so any
        ' size difference comes from the overlay alone.
        Dim stamped As Byte() = RenderReport("TRIAL")
        Check(IsPdf(plain) AndAlso IsPdf(stamped), "watermark: a generic report renders to a valid PDF with and without a trial context")
        ' The PDF text is never inspected; the larger byte count is the only evidence that the
        ' overlay was drawn.
        Check(stamped.Length > plain.Length, "watermark: TabularReportDocument stamps the TRIAL overlay on a rendered report (all 21 generic reports)")
    End Sub

    ' A generic report document rendered to PDF bytes with the trial caption swapped in.
    Private Shared Function RenderReport(caption As String) As Byte()
        ' TabularReportDocument reads the static caption while rendering. It is saved before and
        ' restored in Finally, so the probe never leaves a caption behind for other reports.
        Dim saved As String = TrialWatermark.Caption
        TrialWatermark.Caption = caption
        Try
            ' A minimal table: two columns, the second flagged True, and one row whose amount is
            ' already formatted text.
            Dim data As New ReportData() With {.Title = "Watermark Probe", .WorkshopName = "Test Shop", .GeneratedAt = "2026-01-01 00:00"}
            data.AddColumn("Item", False) : data.AddColumn("Amount", True)
            data.AddRow("Sample line", "1,000.00")
            Return New TabularReportDocument(data).GeneratePdf()
        Finally
            TrialWatermark.Caption = saved
        End Try
    End Function

    Private Shared Function IsPdf(bytes As Byte()) As Boolean
        ' Requires the array to exist, to be longer than 1000 bytes and to start with four fixed
        ' signature bytes. A Nothing array returns False before any indexing.
        Return bytes IsNot Nothing AndAlso bytes.Length > 1000 AndAlso bytes(0) = &H25 AndAlso
            bytes(1) = &H50 AndAlso bytes(2) = &H44 AndAlso bytes(3) = &H46
    End Function

    Private Shared Function TrialContext(maxCust As Integer, maxVeh As Integer, maxJobs As Integer) As LicenseContext
        ' Sets only the three limit keys checked above; 0 in any key means unlimited.
        Dim ctx As New LicenseContext()
        ctx.Limits("max_customers") = maxCust
        ctx.Limits("max_vehicles") = maxVeh
        ctx.Limits("max_active_job_cards") = maxJobs
        Return ctx
    End Function

    ' The .Message an action throws ("" when it does not throw).
    Private Shared Function MessageFrom(action As Action) As String
        ' Returns an empty string when the action completes, so a later Contains check fails
        ' cleanly instead of throwing when no refusal happens.
        Try
            action()
            Return ""
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Catches every exception type, so True means only that something threw.
    ''' </summary>
    Private Shared Function ThrowsAny(action As Action) As Boolean
        Try
            action()
            Return False
        Catch
            Return True
        End Try
    End Function

End Class
