Imports System.Globalization

''' <summary>
''' [D-63]: analytics windows are LOCAL-time-dated, and the boundary
''' arithmetic is correct where "June 30th 23:30" would otherwise live in
''' the wrong month.
'''
''' The bug being driven out: the reports' date filters were
''' 'YYYY-MM-DD%' LIKEs against UTC-stored timestamps; a renewal taken at
''' local 00:30 on the 1st (23:30 UTC on the 30th) was excluded from July
''' and counted in June -- and the Revenue report's TAKINGS were not merely
''' misdated, they were DROPPED. What the catalogue's "this month" means
''' now follows this fixture: half-open windows, [start, end), whose
''' membership is decided by ordinal string comparison against the
''' UTC ISO fence posts a piece of wall-clock arithmetic produced.
'''
''' Every property here runs in a PINNED zone -- the engine's builder takes
''' theirs from the machine. Equivalency: the same check returns the same
''' verdict wherever the suite is read; a default-zone run of these numbers
''' is a race against the developer's clock.
''' </summary>
Public NotInheritable Class DateBasisTest
    Inherits TestSuiteBase

    Public Overrides ReadOnly Property Name As String
        Get
            Return "DateBasis"
        End Get
    End Property

    ''' <summary>
    ''' The named zone is tried first. The fallback custom zone has a fixed one-hour offset and
    ''' no adjustment rules, so either path gives UTC+1 all year, which the first check in
    ''' RunChecks asserts.
    ''' </summary>
    Private Shared Function Lagos() As TimeZoneInfo
        Try
            Return TimeZoneInfo.FindSystemTimeZoneById("W. Central Africa Standard Time")
        Catch
            ' A platform without the id still runs the SAME case [D-48 P2]
            Return TimeZoneInfo.CreateCustomTimeZone(
                "WAT-test", TimeSpan.FromHours(1), "WAT (test)", "WAT (test)")
        End Try
    End Function

    ''' <summary>
    ''' Every window is built against the pinned zone, and membership is always decided by
    ''' ordinal string comparison of ISO timestamps, the same &gt;= start and &lt; end test the
    ''' reports use.
    ''' </summary>
    Protected Overrides Sub RunChecks(provider As IDbProvider)
        Dim tz = Lagos()
        Check(tz.GetUtcOffset(New Date(2026, 7, 1)).TotalHours = 1,
              "[D-63] the pinned zone is UTC+1 (Nigeria, no DST)")

        ' --- the window: local midnight both ends, in UTC instants --------
        Dim since As String = Nothing, untilExclusive As String = Nothing
        ' The end date is inclusive as input but comes back as the next local midnight. Local
        ' 1 July 00:00 at +1 is 2026-06-30T23:00Z, and local 1 August 00:00 is
        ' 2026-07-31T23:00Z, which becomes untilExclusive.
        DateRangeHelper.UtcBoundsForLocalDates(
            "2026-07-01", "2026-07-31", since, untilExclusive, tz)
        Check(since.StartsWith("2026-06-30T23:00:00", StringComparison.Ordinal),
              "[D-63] local 1 July begins at 2026-06-30T23:00:00Z -- got " & since)
        Check(untilExclusive.StartsWith("2026-07-31T23:00:00", StringComparison.Ordinal),
              "[D-63] local 31 July ENDS (exclusive) at 2026-07-31T23:00:00Z -- got " & untilExclusive)

        ' --- the membership property, decided the way the reports decide -
        Dim julySince As String = Nothing, julyUntil As String = Nothing
        ' This recomputes the same July bounds into separate variables so the membership
        ' section reads on its own.
        DateRangeHelper.UtcBoundsForLocalDates(
            "2026-07-01", "2026-07-31", julySince, julyUntil, tz)

        ' 23:30Z on 30 June == 00:30 on 1 July: mid-JULY, by the shop's own clock
        Dim midnightStamp = "2026-06-30T23:30:00.0000000Z"
        ' 22:30Z on 30 June == 23:30 on 30 June: still JUNE, not July
        Dim stillJune = "2026-06-30T22:30:00.0000000Z"

        ' This is an ordinal trace. "2026-06-30T23:30…" and "2026-06-30T23:00…" first differ
        ' at the minute tens digit, and 3 > 0, so the stamp is at or after the start. Its date
        ' part 06-30 sorts before 07-31, so it is also before the end.
        Check(string.CompareOrdinal(midnightStamp, julySince) >= 0 AndAlso
              string.CompareOrdinal(midnightStamp, julyUntil) < 0,
              "[D-63] a row at 23:30Z on 30 June falls INTO July's window (it is 00:30 local on 1 July)")
        ' "22:30" against "23:00" differs at the second hour digit, and 2 < 3, so this stamp
        ' sorts before July's start.
        Check(string.CompareOrdinal(stillJune, julySince) < 0,
              "[D-63] a row at 22:30Z on 30 June does NOT fall into July (it is 23:30 local on 30 June)")

        ' --- ...and the SAME row displaying where it is windowed ---------
        ' The thing the LIKE broke: a takings row in the filter's July
        ' carried a JUNE day header on the statement.
        Dim juneSince As String = Nothing, juneUntil As String = Nothing
        ' By the same rule June runs from 2026-05-31T23:00Z to 2026-06-30T23:00Z exclusive. So
        ' 22:30Z on the 30th is inside and 23:30Z is at or past the end.
        DateRangeHelper.UtcBoundsForLocalDates(
            "2026-06-01", "2026-06-30", juneSince, juneUntil, tz)
        Check(string.CompareOrdinal(stillJune, juneSince) >= 0 AndAlso
              string.CompareOrdinal(stillJune, juneUntil) < 0,
              "[D-63] ... and it DOES fall into June's window")
        Check(string.CompareOrdinal(midnightStamp, juneUntil) >= 0,
              "[D-63] the 23:30Z row is EXCLUDED from June -- this is the after-midnight takings bug, dead")

        ' Display uses the same pinned zone as the filter, which is what lets the day label
        ' and the window agree.
        Dim labelA = LocalDayString(midnightStamp, tz)
        Dim labelB = LocalDayString(stillJune, tz)
        Check(labelA = "2026-07-01",
              "[D-63] the 23:30Z row DISPLAYS as 1 July -- filter and display now agree (they did not before)")
        Check(labelB = "2026-06-30",
              "[D-63] the 22:30Z row displays as 30 June -- filter and display agree")

        ' --- the upper bound is exclusive: live data lives up to ---------
        ' the last instant of the local day.
        Dim lastInstant = "2026-07-31T22:59:59.9999999Z"
        ' This stamp is one tick below the fence post, the latest value a seven-digit-fraction
        ' ISO string can hold inside the window.
        Check(string.CompareOrdinal(lastInstant, untilExclusive) < 0,
              "[D-63] the last local instant of 31 July is INSIDE the window (half-open upper bound)")
        ' A stamp equal to the fence post compares as 0, which passes >= and so is outside.
        ' That is what makes the upper bound exclusive.
        Check(string.CompareOrdinal("2026-07-31T23:00:00.0000000Z", untilExclusive) >= 0,
              "[D-63] local midnight ending 31 July is OUTSIDE (exclusive)")

        ' --- the one-day window is exactly the local day, as UTC instants.
        Dim dayFrom As String = Nothing, dayUntil As String = Nothing
        ' A one-day window takes the same date at both ends. The result is that day's local
        ' midnight and the next, expressed in UTC.
        DateRangeHelper.UtcBoundsForLocalDay("2026-07-01", dayFrom, dayUntil, tz)
        Check(dayFrom.StartsWith("2026-06-30T23:00:00", StringComparison.Ordinal) AndAlso
              dayUntil.StartsWith("2026-07-01T23:00:00", StringComparison.Ordinal),
              "[D-63] a single local day is exactly 24h of UTC instants offset by the zone")

        ' --- and the fence post is ISO round-trip: no re-rendering -------
        ' needed, so the >=/< windowing runs against an INDEXED column
        ' ('YYYY-MM-DD%' LIKEs never could).
        Check(string.CompareOrdinal("2026-06-30T23:00:00.0000000Z", "2026-06-30T23:30:00.1234567Z") < 0,
              "[D-63] ISO round-trip strings compare chronologically -- >= / < keeps the existing indexes honest")

        ' --- the negative CONTROL for the whole regression: the midnight ---
        ' row belongs to July by the shop's clock, yet its UTC prefix says
        ' June, so LIKE '2026-07%' could never match it.
        Check(Not midnightStamp.StartsWith("2026-07", StringComparison.Ordinal),
              "[D-63] a July row whose UTC prefix says JUNE -- exactly what LIKE '2026-07%' could never catch")
    End Sub

    ''' <summary>The local calendar day of a stored UTC timestamp,
    ''' rendered the way the reports render 'YYYY-MM-DD'.</summary>
    Private Shared Function LocalDayString(utcIso As String,
                                           tz As TimeZoneInfo) As String
        ' RoundtripKind makes the trailing "Z" parse as a Utc-kind value, so ToUniversalTime
        ' below does not shift it. ConvertTimeFromUtc then applies the zone: 23:30Z on 30 June
        ' becomes 00:30 on 1 July, rendered "2026-07-01".
        Dim stamp = Date.Parse(utcIso, CultureInfo.InvariantCulture,
                               DateTimeStyles.RoundtripKind)
        stamp = TimeZoneInfo.ConvertTimeFromUtc(stamp.ToUniversalTime(), tz)
        Return stamp.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
    End Function
End Class
