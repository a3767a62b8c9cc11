''' <summary>
''' Job card photos. The service copies each picture into a folder named after the
''' job card, gives the copy a unique name so file names never collide, and records
''' the copy's path in the database.
''' </summary>
Public Class PhotoService

    ''' <summary>
    ''' The only repository here. The database keeps file paths, and the images themselves stay
    ''' on disk.
    ''' </summary>
    Private ReadOnly _photos As JobPhotoRepository

    Public Sub New(provider As IDbProvider)
        _photos = New JobPhotoRepository(provider)
    End Sub

    ''' <summary>Make sure a photo folder exists for this job card and return it.</summary>
    Public Shared Function FolderFor(jobCardNumber As String) As String
        ' Job card numbers may hold characters that folder names forbid. MakeSafe turns, for
        ' example, "JC/0042" into "JC_0042".
        Dim safe As String = MakeSafe(jobCardNumber)
        Dim folder As String = System.IO.Path.Combine(AppPaths.PhotosFolder, safe)
        ' CreateDirectory also creates any missing parent folders, so the photos root need not
        ' exist beforehand.
        If Not System.IO.Directory.Exists(folder) Then
            System.IO.Directory.CreateDirectory(folder)
        End If
        Return folder
    End Function

    ''' <summary>Copy a picture into the job card's folder and record it.</summary>
    Public Function AddPhoto(jobCardId As Long, jobCardNumber As String,
                             sourceFilePath As String, caption As String,
                             photoType As String) As JobPhoto
        ' The check comes first, so a missing source raises a clear message before any folder
        ' is created.
        If Not System.IO.File.Exists(sourceFilePath) Then
            Throw New System.IO.FileNotFoundException("The selected photo could not be found.", sourceFilePath)
        End If

        Dim folder As String = FolderFor(jobCardNumber)
        Dim ext As String = System.IO.Path.GetExtension(sourceFilePath)
        ' The "N" format gives 32 hex characters without hyphens, and the source extension is
        ' kept, so "brake.JPG" becomes 32 hex characters followed by ".JPG".
        Dim newName As String = Guid.NewGuid().ToString("N") & ext
        Dim destPath As String = System.IO.Path.Combine(folder, newName)
        ' With overwrite set to False, an existing file at the target makes Copy throw instead
        ' of replacing it. The copy runs before the insert, so a failed copy leaves no
        ' database record.
        System.IO.File.Copy(sourceFilePath, destPath, False)

        ' A null or empty type is stored as "Other", and the caption is stored as given.
        ' CapturedAt is the UTC time as an ISO 8601 round-trip string.
        Dim photo As New JobPhoto With {
            .JobCardId = jobCardId,
            .FilePath = destPath,
            .Caption = caption,
            .PhotoType = If(String.IsNullOrEmpty(photoType), "Other", photoType),
            .CapturedAt = DateTime.UtcNow.ToString("o")
        }
        _photos.Insert(photo)
        ' The instance returned is the same object that was handed to Insert.
        Return photo
    End Function

    Public Function ListPhotos(jobCardId As Long) As List(Of JobPhoto)
        Return _photos.ListByJob(jobCardId)
    End Function

    Private Shared Function MakeSafe(name As String) As String
        ' GetInvalidFileNameChars, not the path list, is used, so slashes and colons are
        ' replaced as well.
        Dim invalid() As Char = System.IO.Path.GetInvalidFileNameChars()
        Dim sb As New System.Text.StringBuilder()
        For Each c As Char In name
            sb.Append(If(Array.IndexOf(invalid, c) >= 0, "_"c, c))
        Next
        Return sb.ToString()
    End Function

End Class
