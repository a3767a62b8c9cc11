Imports System
Imports System.Collections.Generic
Imports System.IO

''' <summary>Job-card photo attachment — file handling under Photos\{JobCardNumber}\.</summary>
Public NotInheritable Class PhotoTest
    Inherits TestSuiteBase

    Public Overrides ReadOnly Property Name As String
        Get
            Return "Photo"
        End Get
    End Property

    Protected Overrides Sub RunChecks(provider As IDbProvider)
        ' Schema first, since the user, customer, vehicle, job and photo rows below all need
        ' their tables.
        Call New MigrationRunner(provider, Nothing).Run()

        ' CreateJob takes an acting user id, so a user is created first and only its UserId is
        ' kept.
        Dim ownerId As Long = New SecurityService(provider).CreateUser("photoactor", "Pass-1234", "Photo Actor", "Owner", False).UserId
        Dim customerId As Long = New CustomerRepository(provider).Insert(New Customer With {.FullName = "Photo Owner", .PhoneNumber = "08012340000", .CustomerType = "Individual"})
        Dim vehicleId As Long = New VehicleRepository(provider).Insert(New Vehicle With {.CustomerId = customerId, .PlateNumber = "PIC200BB"})
        Dim jobs As New JobCardService(provider)
        Dim jobId As Long = jobs.CreateJob(New JobCard With {.CustomerId = customerId, .VehicleId = vehicleId, .CustomerComplaint = "Dent on door", .Priority = "Normal"}, ownerId, "Front Desk")
        ' CreateJob returns only the id, so the job number is read back from the stored row to
        ' check the photo folder path.
        Dim jobNumber As String = New JobCardRepository(provider).GetById(jobId).JobCardNumber

        ' Stage a source image somewhere outside the managed folder.
        Dim source As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "WLPphoto_" & Guid.NewGuid().ToString("N") & ".jpg")
        ' Six bytes suffice here because the checks inspect only the stored path and row,
        ' never the image content.
        File.WriteAllBytes(source, New Byte() {&HFF, &HD8, &HFF, &HE0, 0, 16}) ' tiny JPEG header
        Try
            Dim photos As New PhotoService(provider)

            Dim photo As JobPhoto = photos.AddPhoto(jobId, jobNumber, source, "Front damage", "Damage")
            Check(photo.JobPhotoId > 0, "photo row is persisted")
            Check(File.Exists(photo.FilePath), "the stored path points at a real file")
            ' Contains rather than a full path compare, so the check holds wherever the job
            ' folder sits under the root.
            Check(photo.FilePath.Contains(jobNumber), "the file lives under the job's folder (Photos\{JobCardNumber}\)")
            ' Prefix compare ignores case because Windows paths are case-insensitive.
            Check(photo.FilePath.StartsWith(AppPaths.PhotosFolder, StringComparison.OrdinalIgnoreCase), "the file is under the managed Photos root")

            Dim listed As List(Of JobPhoto) = photos.ListPhotos(jobId)
            Check(listed.Count = 1, "ListPhotos reads the photo back")
            Check(listed(0).Caption = "Front damage" AndAlso listed(0).PhotoType = "Damage", "caption + type round-trip")
        Finally
            ' Only the temporary source is removed; the copy under the managed Photos root is
            ' left in place.
            Try
                ' Cleanup errors are swallowed so a locked temp file cannot mask the outcome
                ' of the checks above.
                If File.Exists(source) Then File.Delete(source)
            Catch
            End Try
        End Try
    End Sub

End Class
