Imports System.Globalization

''' <summary>
''' Resolves a job card fully - customer, vehicle, technician, history, segments - and
''' emits a printable PDF via QuestPDF.
''' </summary>
Public Class JobCardPrintService

    ''' <summary>
    ''' Each source gets its own repository, and the constructor builds all of them from the
    ''' same provider.
    ''' </summary>
    Private ReadOnly _jobs As JobCardRepository
    Private ReadOnly _customers As CustomerRepository
    Private ReadOnly _vehicles As VehicleRepository
    Private ReadOnly _technicians As TechnicianRepository
    Private ReadOnly _profiles As WorkshopProfileRepository
    Private ReadOnly _segments As JobSegmentRepository

    Public Sub New(provider As IDbProvider)
        _jobs = New JobCardRepository(provider)
        _customers = New CustomerRepository(provider)
        _vehicles = New VehicleRepository(provider)
        _technicians = New TechnicianRepository(provider)
        _profiles = New WorkshopProfileRepository(provider)
        _segments = New JobSegmentRepository(provider)
    End Sub

    ''' <summary>Build the display model from a persisted record.</summary>
    Public Function BuildModel(jobCardId As Long) As JobCardPrintModel
        ' Only the job card is required. A missing customer, vehicle, profile or technician
        ' leaves its fields Nothing instead of throwing.
        Dim card As JobCard = _jobs.GetById(jobCardId)
        If card Is Nothing Then Throw New InvalidOperationException("Job card not found.")

        Dim customer As Customer = _customers.GetById(card.CustomerId)
        Dim vehicle As Vehicle = _vehicles.GetById(card.VehicleId)
        Dim profile As WorkshopProfile = _profiles.GetProfile()

        Dim techname As String = Nothing
        ' The technician is looked up only when one is assigned. An id whose technician no
        ' longer loads prints as no technician.
        If card.AssignedTechnicianId.HasValue Then
            Dim t As Technician = _technicians.GetById(card.AssignedTechnicianId.Value)
            If t IsNot Nothing Then techname = t.FullName
        End If

        ' Unlike the billing models, missing text here stays Nothing, not an empty string. The
        ' workshop name falls back to "WorkshopLedger Pro". The odometer uses invariant N0
        ' with " km", so 123456 prints "123,456 km" whatever the machine culture. The vehicle
        ' line joins make, model, year and colour. PrintedAt uses the local clock.
        Dim model As New JobCardPrintModel With {
            .WorkshopName = If(profile IsNot Nothing AndAlso Not String.IsNullOrEmpty(profile.WorkshopName), profile.WorkshopName, "WorkshopLedger Pro"),
            .WorkshopAddress = If(profile IsNot Nothing, profile.Address, Nothing),
            .WorkshopPhone = If(profile IsNot Nothing, profile.Phone1, Nothing),
            .JobCardNumber = card.JobCardNumber,
            .Status = card.CurrentStatus,
            .DateOpened = FormatTimestamp(card.DateOpened),
            .ExpectedCompletion = FormatTimestamp(card.ExpectedCompletionDate),
            .Priority = card.Priority,
            .Category = card.JobCategory,
            .Odometer = If(Not card.OdometerReading.HasValue, Nothing,
                            card.OdometerReading.Value.ToString("N0", CultureInfo.InvariantCulture) & " km"),
            .FuelLevel = card.FuelLevel,
            .CustomerName = If(customer IsNot Nothing, customer.FullName, Nothing),
            .CustomerPhone = If(customer IsNot Nothing, customer.PhoneNumber, Nothing),
            .CustomerCode = If(customer IsNot Nothing, customer.CustomerCode, Nothing),
            .Plate = If(vehicle IsNot Nothing, vehicle.PlateNumber, Nothing),
            .VehicleDesc = If(vehicle IsNot Nothing,
                                String.Join(" ", {vehicle.Make, vehicle.Model, vehicle.YearOfMake,
                                                    vehicle.Colour}).Trim(), Nothing),
            .Vin = If(vehicle IsNot Nothing, vehicle.VIN, Nothing),
            .TechnicianName = techname,
            .Complaint = card.CustomerComplaint,
            .Diagnosis = card.DiagnosisSummary,
            .PrintedAt = DateTime.Now.ToString("yyyy-MM-dd HH:mm")}

        ' Status history.
        For Each h As JobStatusHistory In _jobs.ListHistory(jobCardId)
            ' An entry with no FromStatus shows only the arrow and the new status, such as "→
            ' Open". Later entries read "Open → In Progress". Dates pass through
            ' FormatTimestamp, so a blank one prints as Nothing.
            model.History.Add(New JobCardPrintHistory With {
                .ChangedAt = FormatTimestamp(h.ChangedAt),
                .Transition = If(String.IsNullOrEmpty(h.FromStatus), "→ " & h.ToStatus, h.FromStatus & " → " & h.ToStatus),
                .ActorName = h.ActorName,
                .Note = h.Note})
        Next

        ' Render every segment so the card shows the workshop's work plan.
        For Each s As JobSegment In _segments.ListByJob(jobCardId)
            ' Segments appear in the order the repository returns them. A blank technician
            ' name prints "(unassigned)" so the column never looks empty.
            model.Segments.Add(New JobCardPrintSegment With {
                .Number = s.SegmentNumber.ToString(),
                .Title = s.Title,
                .Category = s.JobCategory,
                .Technician = If(String.IsNullOrEmpty(s.AssignedTechnicianName), "(unassigned)", s.AssignedTechnicianName),
                .Status = s.SegmentStatus})
        Next

        Return model
    End Function

    ''' <summary>Generate the PDF at <paramref name="outputPath"/>.</summary>
    Public Sub GeneratePdf(jobCardId As Long, outputPath As String)
        ' GetDirectoryName gives an empty string for a bare file name. In that case no folder
        ' is created and the file is written relative to the current directory.
        Dim folder As String = System.IO.Path.GetDirectoryName(outputPath)
        If Not String.IsNullOrEmpty(folder) AndAlso Not System.IO.Directory.Exists(folder) Then
            System.IO.Directory.CreateDirectory(folder)
        End If
        ' The model is built while this call's arguments are evaluated, so an unknown job card
        ' throws before QuestPDF writes any file.
        QuestPDF.Fluent.GenerateExtensions.GeneratePdf(New JobCardDocument(BuildModel(jobCardId)), outputPath)
    End Sub

    ''' <summary>Generate into the dated daily-reports folder.</summary>
    Public Function GenerateToReports(jobCardId As Long) As String
        ' The model is built first because the file name needs the job card number.
        Dim model As JobCardPrintModel = BuildModel(jobCardId)
        ' The stem is the job card number, or "JobCard" when it is blank, followed by a dash
        ' and the local time in yyyyMMdd-HHmmss form, down to the second.
        Dim stem As String = (If(String.IsNullOrEmpty(model.JobCardNumber), "JobCard", model.JobCardNumber)) &
                             "-" & DateTime.Now.ToString("yyyyMMdd-HHmmss")
        ' The path comes from UniqueOutputPath.Reserve inside today's reports folder, and the
        ' same path is returned to the caller after the PDF is written there.
        Dim path As String = UniqueOutputPath.Reserve(AppPaths.ReportsFolderForToday(), stem, ".pdf")
        QuestPDF.Fluent.GenerateExtensions.GeneratePdf(New JobCardDocument(model), path)
        Return path
    End Function

    Private Shared Function FormatTimestamp(iso As String) As String
        ' Null or empty timestamps become Nothing, so optional dates such as expected
        ' completion print blank and never reach FriendlyDate.
        If String.IsNullOrEmpty(iso) Then Return Nothing
        Return UiTheme.FriendlyDate(iso)
    End Function

End Class
