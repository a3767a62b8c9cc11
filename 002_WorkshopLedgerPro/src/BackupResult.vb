''' <summary>Outcome of a backup run (manual or recurring).</summary>
Public Class BackupResult
    Public Property Success As Boolean
    Public Property DestinationPath As String
    ''' <summary>
    ''' A Long, so sizes above 2 GB fit.
    ''' </summary>
    Public Property SizeBytes As Long
    ''' <summary>
    ''' Kept separate from Success, so each outcome can be reported on its own.
    ''' </summary>
    Public Property IntegrityOk As Boolean
    Public Property Message As String
End Class
