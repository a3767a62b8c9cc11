' ══════════════════════════════════════════════════════════════════════════════
' JobPhoto — Phase 3 §3.5.
'   Metadata row for a photograph attached to a Job Card. The actual image
'   bytes live on disk under <DataFolder>\JobPhotos\<JobCardId>\*.jpg; this
'   row only stores the path, caption and capture timestamp so queries stay
'   inside SQLite. Path is forward-slash, relative to the data folder.
' ══════════════════════════════════════════════════════════════════════════════
Public Class JobPhoto
    Public Property JobPhotoId As Long
    Public Property JobCardId As Long
    ''' <summary>
    ''' Relative to the data folder, so moving that folder keeps existing rows valid without
    ''' rewriting paths.
    ''' </summary>
    Public Property FilePath As String
    Public Property Caption As String
    ''' <summary>
    ''' Defaults to "Other", so a photo saved without choosing a type still has a value.
    ''' </summary>
    Public Property PhotoType As String = "Other"
    Public Property CapturedAt As String
    Public Property CreatedAt As String
    Public Property UpdatedAt As String
End Class
