Imports System.Collections.Generic

''' <summary>
''' CRUD layer for tblJobPhotos.
''' </summary>
Public Class JobPhotoRepository

    ''' <summary>
    ''' Provider used for every photo query.
    ''' </summary>
    Private ReadOnly _db As IDbProvider

    ''' <summary>
    ''' Column list read by Map. Keep the two in step.
    ''' </summary>
    Private Const Cols As String =
        "JobPhotoId, JobCardId, FilePath, Caption, PhotoType, CapturedAt, CreatedAt, UpdatedAt"

    Public Sub New(provider As IDbProvider)
        _db = provider
    End Sub

    Private Shared Function Map(row As Data.DataRow) As JobPhoto
        Return New JobPhoto With {
            .JobPhotoId = RowMap.GetLong(row, "JobPhotoId"),
            .JobCardId = RowMap.GetLong(row, "JobCardId"),
            .FilePath = RowMap.GetString(row, "FilePath"),
            .Caption = RowMap.GetString(row, "Caption"),
            .PhotoType = RowMap.GetString(row, "PhotoType"),
            .CapturedAt = RowMap.GetString(row, "CapturedAt"),
            .CreatedAt = RowMap.GetString(row, "CreatedAt"),
            .UpdatedAt = RowMap.GetString(row, "UpdatedAt")
        }
    End Function

    Public Function Insert(photo As JobPhoto) As Long
        ' One UTC timestamp serves as CreatedAt and also as CapturedAt when the photo has none.
        ' The key returned by ExecuteInsert and the CreatedAt are copied back onto the photo.
        Dim now As String = DateTime.UtcNow.ToString("o")
        Dim id = _db.ExecuteInsert(
            "INSERT INTO tblJobPhotos (JobCardId, FilePath, Caption, PhotoType, CapturedAt, CreatedAt) " &
            "VALUES (@a, @b, @c, @d, @e, @f)",
            photo.JobCardId, photo.FilePath, photo.Caption, photo.PhotoType,
            If(String.IsNullOrEmpty(photo.CapturedAt), now, photo.CapturedAt), now)
        photo.JobPhotoId = id
        photo.CreatedAt = now
        Return id
    End Function

    Public Function ListByJob(jobCardId As Long) As List(Of JobPhoto)
        ' A job's photos are returned in key order, and a job with no photos gives an empty list.
        Dim dt = _db.ExecuteQuery("SELECT " & Cols & " FROM tblJobPhotos WHERE JobCardId = @a ORDER BY JobPhotoId", jobCardId)
        Dim result As New List(Of JobPhoto)
        For Each row As Data.DataRow In dt.Rows
            result.Add(Map(row))
        Next
        Return result
    End Function

End Class
