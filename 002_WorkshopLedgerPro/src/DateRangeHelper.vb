Imports System

''' <summary>
''' Converts LOCAL calendar dates to the UTC instants they span.
''' <para>
''' The rule this exists to enforce: every date/time is stored in UTC (ISO-8601 ending in
''' "Z"), and SQLite compares those strings LEXICOGRAPHICALLY. So a "today" / "this month" /
''' custom range must be expressed as a UTC instant range -- never as a bare local date
''' string, which would compare the wrong set of rows.
''' </para>
''' <para>Pure and deterministic; the shop timezone defaults to the machine's.</para>
''' </summary>
Public NotInheritable Class DateRangeHelper

    ''' <summary>The timezone a local date is resolved in.</summary>
    Public Shared Property Zone As TimeZoneInfo = TimeZoneInfo.Local

    ''' <summary>
    ''' Turns local calendar days into half-open UTC ranges by converting each boundary's local
    ''' midnight to UTC in the chosen zone. The string overloads parse date-picker text and pass it
    ''' to the Date overload, and the single-day form uses the same day for both ends. The end bound
    ''' is the midnight after the last day, so whole local days are covered even when a
    ''' daylight-saving change alters their length. Zone is shared by every caller, and zoneOverride
    ''' takes precedence over it. The private constructor prevents instances.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>Given an inclusive local date range, returns a half-open UTC ISO range
    ''' [<paramref name="fromUtcIso"/>, <paramref name="toExclusiveUtcIso"/>) -- a row whose
    ''' timestamp is in the range compares as fromUtcIso &lt;= ts &lt; toExclusiveUtcIso.</summary>
    Public Shared Sub UtcBoundsForLocalDates(fromDate As Date, toDate As Date,
                                             ByRef fromUtcIso As String, ByRef toExclusiveUtcIso As String,
                                             Optional zoneOverride As TimeZoneInfo = Nothing)
        ' A non-null zoneOverride wins; otherwise the shared Zone is used.
        Dim tz As TimeZoneInfo = If(zoneOverride, Zone)
        fromUtcIso = LocalMidnightAsUtcIso(fromDate, tz)
        ' Any time part of toDate is dropped before adding a day. Example: one day in a zone at
        ' UTC+2 gives 22:00 UTC on the previous day up to 22:00 UTC on that day.
        toExclusiveUtcIso = LocalMidnightAsUtcIso(toDate.Date.AddDays(1), tz)
    End Sub

    ''' <summary>Same, taking the range as strings straight from date pickers.</summary>
    Public Shared Sub UtcBoundsForLocalDates(fromYmd As String, toYmd As String,
                                             ByRef fromUtcIso As String, ByRef toExclusiveUtcIso As String,
                                             Optional zoneOverride As TimeZoneInfo = Nothing)
        UtcBoundsForLocalDates(ParseYmd(fromYmd), ParseYmd(toYmd), fromUtcIso, toExclusiveUtcIso, zoneOverride)
    End Sub

    Public Shared Sub UtcBoundsForLocalDay(dayYmd As String, ByRef fromUtcIso As String,
                                           ByRef toExclusiveUtcIso As String, Optional zoneOverride As TimeZoneInfo = Nothing)
        UtcBoundsForLocalDates(dayYmd, dayYmd, fromUtcIso, toExclusiveUtcIso, zoneOverride)
    End Sub

    Private Shared Function LocalMidnightAsUtcIso(localDate As Date, tz As TimeZoneInfo) As String
        ' The midnight is built with Unspecified kind so ConvertTimeToUtc reads it as a time in
        ' tz. The UTC result formatted with "o" ends in "Z". ConvertTimeToUtc throws if that local
        ' midnight does not exist in tz.
        Return TimeZoneInfo.ConvertTimeToUtc(New Date(localDate.Year, localDate.Month, localDate.Day,
                                                      0, 0, 0, DateTimeKind.Unspecified), tz).ToString("o")
    End Function

    Private Shared Function ParseYmd(ymd As String) As Date
        Dim d As Date
        ' Parsing follows the current culture. Empty or unreadable text silently falls back to
        ' today rather than failing.
        If Date.TryParse(ymd, d) Then Return d.Date
        Return Date.Today
    End Function

End Class
