Imports System.Text

''' <summary>
''' Composes a Stress report: the interactive-target timings plus every
''' hard correctness check (with its detail line), pass/miss decisions,
''' a missed-target profiling note, and the result line. Pure — no database
''' access; callers run the checks and pass them in. <see cref="Text"/> is the
''' on-screen text; <see cref="Data"/> holds the same rows structured for printing.
''' <see cref="AllHardPass"/> is the gate (only hard checks gate; a missed
''' timing never fails the verdict).
''' </summary>
Public NotInheritable Class StressReport
    Public Property Text As String
    Public Property Data As ReportData
    Public Property AllHardPass As Boolean

    ''' <summary>
    ''' The private constructor means a StressReport can only be obtained from Compose.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <param name="timings">Each item exposes Name, Ms, ThresholdMs, Ok
    ''' (passing the harness's private T type through as IEnumerable).</param>
    Public Shared Function Compose(db As IDbProvider, timingCount As Integer,
                                   timings As IEnumerable,
                                   hard As List(Of InvariantResult),
                                   durationMs As Long) As StressReport
        Dim r As New StressReport()
        ' TrueForAll returns True for an empty list, so a run with no hard checks reports ALL
        ' PASS.
        r.AllHardPass = hard.TrueForAll(Function(x) x.Ok)
        Dim missCount As Integer = 0
        Dim missed As New List(Of String)()
        Dim rows As New List(Of String())()

        Dim txt As New StringBuilder()
        txt.AppendLine("WorkshopLedger Pro - STRESS REPORT")
        ' Whole seconds come from integer division: 65432 ms prints as "65s".
        txt.AppendLine("provider=" & db.ProviderName &
                       "  duration=" & CStr(durationMs \ 1000) & "s")
        txt.AppendLine(New String("="c, 78))

        txt.AppendLine("TIMINGS (section 37 interactive targets)")
        ' Each item is read by reflection through GetProp, so any object with public Name, Ms,
        ' ThresholdMs and Ok properties works.
        For Each t In timings
            Dim nm As String = Convert.ToString(GetProp(t, "Name"))
            Dim ms As Long = Convert.ToInt64(GetProp(t, "Ms"))
            Dim th As Integer = Convert.ToInt32(GetProp(t, "ThresholdMs"))
            Dim ok As Boolean = Convert.ToBoolean(GetProp(t, "Ok"))
            ' Only the item's Ok flag marks a miss; Ms is not compared with ThresholdMs here.
            If Not ok Then
                missCount += 1
                missed.Add(nm & " (" & CStr(ms) & " ms vs " & CStr(th) & ")")
            End If
            ' PadRight(10) keeps the threshold column aligned; for example "350 ms" is padded
            ' to ten characters.
            txt.AppendLine("  " & If(ok, "OK  ", "MISS") & "  " & (CStr(ms) & " ms").PadRight(10) &
                           " (<= " & CStr(th) & ")  " & nm)
            ' Each row holds four cells in Section, Item, Value, Status order, matching the
            ' columns added to Data below.
            rows.Add({"timing", nm, CStr(ms) & " ms (<= " & CStr(th) & ")",
                      If(ok, "OK", "MISS")})
        Next

        txt.AppendLine()
        txt.AppendLine("HARD CORRECTNESS CHECKS")
        For Each x In hard
            txt.AppendLine("  " & If(x.Ok, "PASS", "FAIL") & "  " & x.Name & "  --  " & x.Detail)
            rows.Add({"correctness", x.Name, x.Detail, If(x.Ok, "PASS", "FAIL")})
        Next

        txt.AppendLine()

        ' The missed-target list and profiling note go into Text only; Data carries just the
        ' rows and totals.
        If missCount > 0 Then
            txt.AppendLine("PERFORMANCE FINDINGS: " & CStr(missCount) &
                           " timing target(s) MISSED (reported for a pilot-era")
            txt.AppendLine("  decision; NOT auto-relaxed by loosening the threshold). Missed:")
            For Each m In missed
                txt.AppendLine("    - " & m)
            Next
            txt.AppendLine("  Profiling note: a per-row correlated-subquery report (e.g. Job Profitability iterates every")
            txt.AppendLine("  Closed job with 3 sub-selects each) is O(n*scans) at volume; the fix is a single set-based")
            txt.AppendLine("  GROUP BY (or a covering index / materialised rollup) -- proposed as a pilot-era perf change.")
        Else
            txt.AppendLine("PERFORMANCE: all section-37 timing targets met.")
        End If

        ' The met count is timingCount minus misses, e.g. 12 timings with 2 misses gives
        ' "10/12". timingCount comes from the caller and is not counted from timings.
        txt.AppendLine("RESULT: hard checks " & If(r.AllHardPass, "ALL PASS", "FAILURE") &
                       "  ·  timings " & CStr(timingCount - missCount) & "/" & CStr(timingCount) & " met")

        Dim d As New ReportData()
        d.Title = "Stress Report — " & db.ProviderName
        d.Subtitle = CStr(durationMs \ 1000) & " s  ·  hard checks " & If(r.AllHardPass, "ALL PASS", "FAILURE") &
                     "  ·  timings " & CStr(timingCount - missCount) & "/" & CStr(timingCount) & " met"
        d.WorkshopName = "WorkshopLedger Pro — stress harness"
        d.GeneratedAt = db.ProviderName
        d.AddColumn("Section", False)
        d.AddColumn("Item", False)
        d.AddColumn("Value", True)
        d.AddColumn("Status", False)
        For Each row In rows
            d.AddRow(row(0), row(1), row(2), row(3))
        Next
        d.TotalsLabel = "RESULT"
        ' The four total cells line up with the four columns, and the Status cell carries the
        ' hard-check verdict.
        d.Totals = {"", "", "timings " & CStr(timingCount - missCount) & "/" & CStr(timingCount),
                    If(r.AllHardPass, "HARD PASS", "HARD FAIL")}
        r.Text = txt.ToString()
        r.Data = d
        Return r
    End Function

    Private Shared Function GetProp(o As Object, name As String) As Object
        ' GetProperty finds a public instance property by exact name. If none matches it
        ' returns Nothing, and the GetValue call then throws.
        Return o.GetType().GetProperty(name).GetValue(o, Nothing)
    End Function
End Class
