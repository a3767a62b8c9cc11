Imports System.Globalization

''' <summary>
''' The Backups page "last / next backup" line and staleness hint are pure
''' date math, so the decision logic lives here in a form containing no UI dependencies.
''' The successful-backup time comes from the config; the form only formats the result.
''' </summary>
Public NotInheritable Class BackupReminder

    ''' <summary>The rendered reminder line plus whether it should be highlighted as stale.</summary>
    Public Structure Status
        Public Text As String
        Public IsStale As Boolean
    End Structure

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Evaluates the backup schedule against the last successful backup time
    ''' (an ISO-8601 round-trip string, as written by config).
    ''' No successful backup yet means a backup is "due". A gap of
    ''' reminderDays days or more is due.
    ''' </summary>
    Public Shared Function Evaluate(lastBackupIso As String, reminderDays As Integer, nowUtc As DateTime) As Status
        ' Status is a structure, so result starts with Text as Nothing and IsStale as False
        ' until a branch sets them.
        Dim result As Status
        Dim last As DateTime
        ' RoundtripKind keeps a Z or an offset, while a string with neither parses as
        ' unspecified, which ToUniversalTime below treats as local time. Text that cannot be
        ' parsed is handled exactly like no backup.
        If String.IsNullOrEmpty(lastBackupIso) OrElse Not DateTime.TryParse(lastBackupIso, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, last) Then
            result.Text = "No backup yet — back up now to protect your data."
            result.IsStale = True
            Return result
        End If

        ' Elapsed days are floored. For example, 6.9 days gives 6, which with reminderDays 7
        ' is not due, and 7.0 gives 7, which is due. A last time in the future floors to a
        ' negative number and is clamped to 0, which reads today.
        Dim days As Integer = CInt(Math.Floor((nowUtc - last.ToUniversalTime()).TotalDays))
        If days < 0 Then days = 0
        ' A reminderDays of zero or less makes every recorded backup due.
        If days >= reminderDays Then
            result.Text = "Last backup " & DescribeDays(days) & " — a backup is due."
            result.IsStale = True
        Else
            result.Text = "Last backup " & DescribeDays(days) & "."
            result.IsStale = False
        End If
        Return result
    End Function

    Private Shared Function DescribeDays(days As Integer) As String
        ' Zero reads today, one reads yesterday, and any larger count reads as, for example, 3
        ' days ago.
        If days <= 0 Then Return "today"
        If days = 1 Then Return "yesterday"
        Return days & " days ago"
    End Function
End Class
