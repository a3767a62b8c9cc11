Option Strict On
Option Explicit On

Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Globalization

''' <summary>
''' The single source of truth for the look of the system. Call <see cref="Apply"/> so
''' every form inherits — legible Segoe UI sizes, a calm surface palette (white panels,
''' light grey canvas, deep-blue accent), a hairline gridline selection style and
''' Segoe MDL2 Assets glyphs for the navigation. Changing a value here repaints the
''' entire application.
'''
''' Controls carry generous text size, a high-contrast palette and a calm, quiet colour
''' language. Red is NOT used as emphasis; colour is reserved to describe real STATES
''' (amber = waiting, green = nothing left outstanding, blue = actively in the workshop)
''' and to flag a customer who owes money.
''' </summary>
Public NotInheritable Class UiTheme
    Public Const Family As String = "Segoe UI"
    ''' <summary>
    ''' The glyph constants below draw as icons only when rendered in this family, as GlyphImage and
    ''' the rail and tile glyph fonts do.
    ''' </summary>
    Public Const GlyphFamily As String = "Segoe MDL2 Assets"

    ' Navigation glyphs (Segoe MDL2 Assets code points, no SVG assets required).
    Public Const GlyphJobs As String = ChrW(&HE821)
    Public Const GlyphCustomers As String = ChrW(&HE716)
    Public Const GlyphInventory As String = ChrW(&HE7B8)
    Public Const GlyphBilling As String = ChrW(&HE8C7)
    Public Const GlyphReports As String = ChrW(&HE9D9)
    Public Const GlyphAdmin As String = ChrW(&HE713)
    Public Const GlyphDocumentation As String = ChrW(&HE8A5)

    ' --- type scale (points). Base 12, headings 14, banner 15; grid 12; status 11 ---
    Public Shared ReadOnly BaseFont As New Font(Family, 12.0F, FontStyle.Regular)
    ''' <summary>
    ''' Each field is a single shared Font instance that is assigned directly to many controls.
    ''' StyleOne's label rule relies on BoldFont staying bold below 12.5pt and HeaderFont staying
    ''' bold at or above it.
    ''' </summary>
    Public Shared ReadOnly BoldFont As New Font(Family, 12.0F, FontStyle.Bold)
    Public Shared ReadOnly HeaderFont As New Font(Family, 14.0F, FontStyle.Bold)
    Public Shared ReadOnly BannerFont As New Font(Family, 15.0F, FontStyle.Bold)
    Public Shared ReadOnly GridFont As New Font(Family, 12.0F, FontStyle.Regular)
    Public Shared ReadOnly GridHeaderFont As New Font(Family, 12.0F, FontStyle.Bold)
    Public Shared ReadOnly StatusFont As New Font(Family, 11.0F, FontStyle.Regular)
    Public Shared ReadOnly RailFont As New Font(Family, 12.0F, FontStyle.Regular)
    Public Shared ReadOnly RailGlyph As New Font(GlyphFamily, 16.0F, FontStyle.Regular)
    Public Shared ReadOnly TileFont As New Font(Family, 12.0F, FontStyle.Bold)
    Public Shared ReadOnly TileGlyph As New Font(GlyphFamily, 30.0F, FontStyle.Regular)

    ' --- palette: white/light surfaces, deep calm blue for emphasis, RED reserved ---
    Public Shared ReadOnly Surface As Color = Color.White
    Public Shared ReadOnly SurfaceAlt As Color = Color.FromArgb(245, 247, 250)             ' zebra row + light panel wash
    Public Shared ReadOnly Ink As Color = Color.FromArgb(28, 33, 40)                       ' primary text
    Public Shared ReadOnly InkMuted As Color = Color.FromArgb(92, 102, 112)                ' secondary text
    Public Shared ReadOnly Accent As Color = Color.FromArgb(19, 63, 122)                   ' deep calm blue — emphasis
    Public Shared ReadOnly AccentDark As Color = Color.FromArgb(14, 47, 92)                ' rail hover / pressed
    Public Shared ReadOnly AccentText As Color = Color.White
    Public Shared ReadOnly Line As Color = Color.FromArgb(224, 229, 235)                   ' hairline gridlines
    Public Shared ReadOnly GridHeaderBack As Color = Color.FromArgb(232, 237, 244)         ' sunken header band
    Public Shared ReadOnly SelectionBack As Color = Color.FromArgb(208, 224, 247)          ' calm selection tint
    Public Shared ReadOnly SelectionText As Color = Color.FromArgb(20, 30, 45)

    ' --- state colours: describe what something IS, never a demand for attention ---
    Public Shared ReadOnly StateAmber As Color = Color.FromArgb(176, 122, 0)               ' waiting on someone else
    Public Shared ReadOnly StateGreen As Color = Color.FromArgb(28, 128, 66)               ' settled / nothing outstanding
    Public Shared ReadOnly StateBlue As Color = Color.FromArgb(30, 92, 170)                ' actively in the workshop
    Public Shared ReadOnly StateGrey As Color = Color.FromArgb(120, 128, 136)              ' closed / inactive
    Public Shared ReadOnly DebtRed As Color = Color.FromArgb(158, 33, 33)                  ' owed money: the one place red still belongs

    Private Sub New()
    End Sub

    ''' <summary>The foreground colour that makes a job's CURRENT state readable at a
    ''' glance — the single state colour language for anything that displays a job.</summary>
    Public Shared Function StatusColor(state As String) As Color
        ' A null state is treated as empty and surrounding spaces are trimmed, so " Delivered "
        ' gives StateGreen. An unrecognised or empty state falls back to plain Ink rather than to
        ' a state colour.
        Select Case (If(state, "")).Trim()
            Case "AwaitingParts", "AwaitingApproval", "AwaitingInspection" : Return StateAmber
            Case "Completed" : Return StateAmber          ' handed over, still owed — not yet settled
            Case "ReadyForDelivery", "Delivered", "Invoiced", "Closed" : Return StateGreen
            Case "WorkInProgress", "InspectionInProgress", "QualityCheck" : Return StateBlue
            Case "Cancelled" : Return StateGrey
            Case Else : Return Ink
        End Select
    End Function

    ''' <summary>Money colour: owed money (positive) is the reddened debt signal; credit
    ''' is green; zero reads as plain ink. Never used as decoration.</summary>
    Public Shared Function MoneyColor(amount As Decimal) As Color
        ' Only the sign decides: 0.01 owed gives DebtRed, -5 (a credit) gives StateGreen, and
        ' exactly zero gives Ink.
        If amount > 0 Then Return DebtRed
        If amount < 0 Then Return StateGreen
        Return Ink
    End Function

    ''' <summary>Renders a stored ISO date for a human reader: "09-Jul-2025", with a
    ''' time component only when it is really present. DISPLAY ONLY — the database keeps
    ''' the sortable ISO form. Anything that is not a recognisable date passes through
    ''' untouched, so free text is never clobbered.</summary>
    Public Shared Function FriendlyDate(iso As String) As String
        ' The cheap shape test runs first, so ordinary text never reaches the parser. Text that
        ' has the shape but fails to parse, such as a date followed by a note, is also returned
        ' unchanged.
        If Not LooksLikeIso(iso) Then Return iso
        Dim d As Date
        If Not Date.TryParse(iso, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, d) Then Return iso
        ' RoundtripKind marks a trailing Z as UTC, and only those values are shifted to local
        ' time. A value with no zone is shown exactly as stored.
        Dim local As Date = If(d.Kind = DateTimeKind.Utc, d.ToLocalTime(), d)
        ' A bare ten-character date, or any value that falls on local midnight, drops the time;
        ' otherwise hours and minutes are shown, e.g. T14:30:00 reads 14:30. The invariant culture
        ' keeps English month abbreviations whatever the machine's locale.
        If iso.Trim().Length = 10 OrElse local.TimeOfDay = TimeSpan.Zero Then
            Return local.ToString("dd-MMM-yyyy", CultureInfo.InvariantCulture)
        End If
        Return local.ToString("dd-MMM-yyyy HH:mm", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Date-only variant for fields that hold nothing but the day (delivery
    ''' dates): "09-Jul-2025", never a stray "00:00".</summary>
    Public Shared Function FriendlyDateOnly(iso As String) As String
        If Not LooksLikeIso(iso) Then Return iso
        Dim d As Date
        If Not Date.TryParse(iso, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, d) Then Return iso
        ' The shift to local time happens before the time is dropped. A late-evening UTC value can
        ' therefore show the next day in a zone ahead of UTC, e.g. 23:30Z read at UTC+2.
        Return (If(d.Kind = DateTimeKind.Utc, d.ToLocalTime(), d)).ToString("dd-MMM-yyyy", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>True for a canonical ISO-8601 date/date-time string. At least ten
    ''' characters with the dash separators of yyyy-MM-dd / yyyy-MM-ddTHH:mm:ssZ in
    ''' exactly those positions — the shape every stored date has and free text is
    ''' unlikely to wear by accident.</summary>
    Public Shared Function LooksLikeIso(s As String) As Boolean
        ' Only the first ten characters are inspected, so anything may follow them. Nothing and
        ' strings shorter than ten characters are rejected.
        If s Is Nothing OrElse s.Length < 10 Then Return False
        Return Char.IsDigit(s(0)) AndAlso Char.IsDigit(s(1)) AndAlso Char.IsDigit(s(2)) AndAlso Char.IsDigit(s(3)) AndAlso
               s(4) = "-"c AndAlso Char.IsDigit(s(5)) AndAlso Char.IsDigit(s(6)) AndAlso
               s(7) = "-"c AndAlso Char.IsDigit(s(8)) AndAlso Char.IsDigit(s(9))
    End Function

    ''' <summary>Wires a grid once so every ISO date/date-time cell shows the operator
    ''' form. The underlying VALUE is never altered.</summary>
    Public Shared Sub AttachIsoDateFormatting(g As DataGridView)
        ' Removing the handler before adding it keeps exactly one subscription, however many times
        ' this runs. StyleGrid calls it on every Apply, and removing a handler that was never
        ' added does nothing.
        RemoveHandler g.CellFormatting, AddressOf IsoCellFormat
        AddHandler g.CellFormatting, AddressOf IsoCellFormat
    End Sub

    Private Shared Sub IsoCellFormat(sender As Object, e As DataGridViewCellFormattingEventArgs)
        ' Only string cell values are rewritten; typed Date values and other objects keep the
        ' grid's normal formatting. FormattingApplied tells the grid that the display value is
        ' final.
        Dim s As String = TryCast(e.Value, String)
        If s IsNot Nothing AndAlso LooksLikeIso(s) Then
            e.Value = FriendlyDate(s)
            e.FormattingApplied = True
        End If
    End Sub

    ''' <summary>Styles a form and (recursively) every control in it. Safe to call
    ''' again.</summary>
    Public Shared Sub Apply(root As Control)
        If root Is Nothing Then Return
        ' Only a Form root gets the base font and the surface colour. Its background changes only
        ' while it is still the default control colour, so a colour set on purpose survives.
        If TypeOf root Is Form Then
            root.Font = BaseFont
            If root.BackColor = SystemColors.Control Then root.BackColor = Surface
        End If
        Walk(root)
    End Sub

    Private Shared Sub Walk(parent As Control)
        ' Each child is styled before its own children are walked. An early return inside StyleOne
        ' does not stop the descent, so controls nested in panels, group boxes or grids are
        ' reached too.
        For Each c As Control In parent.Controls
            StyleOne(c)
            If c.HasChildren Then Walk(c)
        Next
    End Sub

    Private Shared Sub StyleOne(c As Control)
        ' Checks run in order and the first match wins: grids, then status strips, then menu and
        ' tool strips, then labels, then everything else.
        Dim g = TryCast(c, DataGridView)
        If g IsNot Nothing Then StyleGrid(g) : Return
        If TypeOf c Is StatusStrip Then c.Font = StatusFont : Return
        If TypeOf c Is MenuStrip OrElse TypeOf c Is ToolStrip Then c.Font = BaseFont : Return
        Dim lb = TryCast(c, Label)
        If lb IsNot Nothing Then
            ' Bold labels of at least 12.5pt become headers, and other bold labels get BoldFont.
            ' HeaderFont is 14pt and BoldFont 12pt, so a second Apply maps each label back to the
            ' same font.
            If lb.Font.Bold AndAlso lb.Font.SizeInPoints >= 12.5F Then
                lb.Font = HeaderFont
            ElseIf lb.Font.Bold Then
                lb.Font = BoldFont
            Else
                lb.Font = BaseFont
            End If
            Return
        End If
        ' Other controls are only ever enlarged: a 9pt text box becomes 12pt, while anything at
        ' 11pt or more keeps its font. That includes a button already given BoldFont by Primary.
        If c.Font Is Nothing OrElse c.Font.SizeInPoints < 11.0F Then c.Font = BaseFont
    End Sub

    ''' <summary>A calm, clean grid. Zebra rows for scan-ability, a sunken header band,
    ''' a comfortable row height so a reader's finger can follow a row, and a full-row
    ''' selection that does not scream.</summary>
    Private Shared Sub StyleGrid(g As DataGridView)
        ' The header colours below take effect only when header visual styles are off. The fixed
        ' 42-pixel header height needs DisableResizing so that automatic sizing cannot override
        ' it.
        g.EnableHeadersVisualStyles = False
        g.BackgroundColor = Surface
        g.BorderStyle = BorderStyle.None
        g.GridColor = Line
        g.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
        g.RowHeadersVisible = False
        g.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        g.MultiSelect = False
        g.AllowUserToResizeRows = False
        g.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        g.ColumnHeadersHeight = 42
        ' The template affects only rows added later, so existing rows are resized below. Grids
        ' with more than 5000 rows skip that loop, and their existing rows keep their previous
        ' height.
        g.RowTemplate.Height = 34

        g.DefaultCellStyle.Font = GridFont
        g.DefaultCellStyle.Padding = New Padding(6, 3, 6, 3)
        g.DefaultCellStyle.ForeColor = Ink
        g.DefaultCellStyle.BackColor = Surface
        g.DefaultCellStyle.SelectionBackColor = SelectionBack
        g.DefaultCellStyle.SelectionForeColor = SelectionText
        g.AlternatingRowsDefaultCellStyle.BackColor = SurfaceAlt
        g.AlternatingRowsDefaultCellStyle.SelectionBackColor = SelectionBack
        g.AlternatingRowsDefaultCellStyle.SelectionForeColor = SelectionText

        g.ColumnHeadersDefaultCellStyle.Font = GridHeaderFont
        g.ColumnHeadersDefaultCellStyle.BackColor = GridHeaderBack
        g.ColumnHeadersDefaultCellStyle.ForeColor = Ink
        g.ColumnHeadersDefaultCellStyle.Padding = New Padding(6, 0, 6, 0)

        AttachIsoDateFormatting(g)

        If g.Rows.Count > 0 AndAlso g.Rows.Count <= 5000 Then
            For Each r As DataGridViewRow In g.Rows
                r.Height = 34
            Next
        End If
        g.Invalidate()
    End Sub

    ''' <summary>A small bitmap of one Segoe MDL2 Assets glyph (nav rail / quick tiles).</summary>
    Public Shared Function GlyphImage(glyph As String, sizePt As Single, color As Color) As Bitmap
        ' The bitmap is a square slightly larger than the glyph, with the glyph centred in it:
        ' 16pt gives CInt(27.2) + 6 = 33 pixels, and 30pt gives 57.
        Dim px As Integer = CInt(sizePt * 1.7F) + 6
        Dim bmp As New Bitmap(px, px)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.TextRenderingHint = TextRenderingHint.ClearTypeGridFit
            ' The font and brush are created and disposed on each call. The returned bitmap is
            ' left for the caller to dispose.
            Using f As New Font(GlyphFamily, sizePt, FontStyle.Regular), br As New SolidBrush(color)
                Using sf As New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
                    g.DrawString(glyph, f, br, New RectangleF(0, 0, px, px), sf)
                End Using
            End Using
        End Using
        Return bmp
    End Function

    ''' <summary>Styles any Button as a flat accent (primary) action. Optional call per button.</summary>
    Public Shared Sub Primary(b As Button)
        ' Apply never calls this, so each primary button needs its own call. A flat style with a
        ' zero border leaves a solid accent block.
        b.FlatStyle = FlatStyle.Flat
        b.FlatAppearance.BorderSize = 0
        b.BackColor = Accent
        b.ForeColor = AccentText
        b.Font = BoldFont
    End Sub

End Class
