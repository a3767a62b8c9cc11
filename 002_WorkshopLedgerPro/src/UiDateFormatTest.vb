Imports System.Windows.Forms

''' <summary>
''' The UI-layer date-format contract: a grid themed by UiTheme shows a cell
''' whose value is an ISO date in the friendly form, while the stored value
''' stays the raw ISO string. Also checks FriendlyDate, FriendlyDateOnly and
''' LooksLikeIso directly.
''' </summary>
Public NotInheritable Class UiDateFormatTest
    Inherits TestSuiteBase

    Public Overrides ReadOnly Property Name As String
        Get
            Return "UiDateFormat"
        End Get
    End Property

    Protected Overrides Sub RunChecks(provider As IDbProvider)
        ' Both results are kept in variables so the actual text can go into the check labels.
        Dim probeDate As String = Nothing
        Dim probeStamp As String = Nothing

        ' 1) A themed grid renders an ISO cell as the friendly form, while
        '    the STORED value stays the raw ISO string (display copy only).
        Using panel As New Panel()
            ' Turning off the new-row placeholder leaves the one added row as the grid's only
            ' row.
            Dim grid As New DataGridView() With {.AllowUserToAddRows = False}
            grid.Columns.Add("When", "When")
            grid.Rows.Add("2026-03-14")          ' an ISO date
            panel.Controls.Add(grid)
            ' Apply is called on the panel, not the grid, so the formatting must reach a grid
            ' nested inside a container.
            UiTheme.Apply(panel)

            ' FormattedValue is the text the cell displays, while Value is the stored object;
            ' comparing both separates display from storage.
            Dim shown As String = Convert.ToString(grid.Rows(0).Cells(0).FormattedValue)
            ' Worked example: '2026-03-14' becomes day '14', abbreviated month 'Mar',
            ' four-digit year '2026', joined by hyphens.
            Check(shown = "14-Mar-2026",
                  "themed grid renders ISO '2026-03-14' as friendly '14-Mar-2026' " &
                  "(got '" & shown & "')")
            Check(Convert.ToString(grid.Rows(0).Cells(0).Value) = "2026-03-14",
                  "themed grid leaves the stored ISO string untouched")
        End Using

        ' 2) FriendlyDate keeps the time-of-day for a timestamp;
        '    FriendlyDateOnly drops the time for a date column.
        probeStamp = UiTheme.FriendlyDate("2026-03-14T09:37:00Z")
        ' Only fragments are checked, the date part and a colon for the time, so the exact
        ' time text is not pinned.
        Check(probeStamp.Contains("-Mar-2026") AndAlso probeStamp.Contains(":"),
              "FriendlyDate keeps time-of-day for a real timestamp (got '" &
              probeStamp & "')")

        probeDate = UiTheme.FriendlyDateOnly("2026-03-14T09:37:00Z")
        ' A missing ':' is the only sign tested that the time was dropped.
        Check(probeDate.Contains("-Mar-2026") AndAlso Not probeDate.Contains(":"),
              "FriendlyDateOnly drops the noise time (got '" & probeDate & "')")

        ' A date-only input must produce exactly the date form, with nothing appended.
        Check(UiTheme.FriendlyDate("2026-03-14") = "14-Mar-2026",
              "FriendlyDate on a date-only ISO shows no time")

        ' 3) Non-ISO text passes through untouched.
        Check(UiTheme.FriendlyDate("Opened") = "Opened",
              "non-ISO text passes through the formatter unchanged")
        ' LooksLikeIso is checked directly so a wrong pass-through can be told apart from a
        ' wrong match.
        Check(Not UiTheme.LooksLikeIso("Opened"),
              "LooksLikeIso rejects a plain word")
        Check(UiTheme.LooksLikeIso("2026-03-14"), "LooksLikeIso accepts a yyyy-MM-dd prefix")
    End Sub

End Class
