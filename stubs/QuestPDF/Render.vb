' Stand-in for the QuestPDF library (not QuestPDF's code), written from WorkshopLedger Pro's
' callers. Fonts (a PDFsharp IFontResolver over Debian's TTF files), page breaking, and the two
' drawing back ends: PDFsharp 6.2.4 for PDF and System.Drawing for PNG page images.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Text
Imports System.IO
Imports PdfSharp.Drawing
Imports PdfSharp.Fonts
Imports PdfSharp.Pdf
Imports QuestPDF.Fluent
Imports QuestPDF.Infrastructure

Namespace QuestPDF.Engine
    ''' <summary>What the layout draws with; one implementation per output format.</summary>
    Friend Interface ICanvas
        Sub Fill(x As Single, y As Single, w As Single, h As Single, color As String)
        ''' <summary>Draws s with its baseline at y.</summary>
        Sub Text(s As String, x As Single, y As Single, f As FontRef, color As String)
    End Interface

    ''' <summary>A font face at a size. Widths come from PDFsharp for both back ends.</summary>
    Friend NotInheritable Class FontRef
        Friend XFont As XFont, GdiName As String, Bold As Boolean, Size As Single, Ascent As Single, LineHeight As Single
        Friend Function Width(s As String) As Single
            If s.Length = 0 Then Return 0
            SyncLock FontBook.Lock
                Return CSng(FontBook.Measurer.MeasureString(s, XFont).Width)
            End SyncLock
        End Function
    End Class

    Friend NotInheritable Class FontBook
        Implements IFontResolver
        Friend Shared ReadOnly Lock As New Object()
        Friend Shared Measurer As XGraphics
        Private Shared ReadOnly Fonts As New Dictionary(Of String, FontRef)
        Private Shared ReadOnly Files As New Dictionary(Of String, Byte())
        Private Shared ReadOnly Dirs As String() = {"/usr/share/fonts/truetype/dejavu", "/usr/share/fonts/truetype/liberation",
                                                    Environment.GetFolderPath(Environment.SpecialFolder.Fonts)}

        ''' <summary>{GDI family name, regular file, bold file} for a requested family.</summary>
        Private Shared Function Face(family As String) As String()
            Dim f = If(family, "").ToLowerInvariant()
            Dim pick As String()
            If f.Contains("courier") Then
                pick = {"Liberation Mono", "LiberationMono-Regular.ttf", "LiberationMono-Bold.ttf"}
            ElseIf f.Contains("consolas") OrElse f.Contains("mono") Then
                pick = {"DejaVu Sans Mono", "DejaVuSansMono.ttf", "DejaVuSansMono-Bold.ttf"}
            ElseIf f.Contains("times") OrElse f.Contains("serif") Then
                pick = {"Liberation Serif", "LiberationSerif-Regular.ttf", "LiberationSerif-Bold.ttf"}
            ElseIf f.Contains("arial") OrElse f.Contains("helvetica") OrElse f.Contains("liberation") Then
                pick = {"Liberation Sans", "LiberationSans-Regular.ttf", "LiberationSans-Bold.ttf"}
            Else
                pick = {"DejaVu Sans", "DejaVuSans.ttf", "DejaVuSans-Bold.ttf"}
            End If
            If Find(pick(1)) Is Nothing Then pick = {"DejaVu Sans", "DejaVuSans.ttf", "DejaVuSans-Bold.ttf"}
            If Find(pick(1)) Is Nothing Then pick = {"Arial", "arial.ttf", "arialbd.ttf"}    ' a Windows machine
            Return pick
        End Function
        Private Shared Function Find(file As String) As String
            For Each d In Dirs
                If Not String.IsNullOrEmpty(d) AndAlso System.IO.File.Exists(Path.Combine(d, file)) Then Return Path.Combine(d, file)
            Next
            Return Nothing
        End Function

        Public Function ResolveTypeface(familyName As String, bold As Boolean, italic As Boolean) As FontResolverInfo Implements IFontResolver.ResolveTypeface
            Dim p = Face(familyName)
            Dim file = If(bold, Find(p(2)), Nothing)
            If file IsNot Nothing Then Return New FontResolverInfo(file)
            Return New FontResolverInfo(Find(p(1)), bold, False)
        End Function
        Public Function GetFont(faceName As String) As Byte() Implements IFontResolver.GetFont
            SyncLock Files
                If Not Files.ContainsKey(faceName) Then Files(faceName) = System.IO.File.ReadAllBytes(faceName)
                Return Files(faceName)
            End SyncLock
        End Function

        ''' <summary>Installs the resolver (once per process) and the measuring context.</summary>
        Friend Shared Sub Init()
            SyncLock Lock
                If Measurer IsNot Nothing Then Return
                If GlobalFontSettings.FontResolver Is Nothing Then GlobalFontSettings.FontResolver = New FontBook()
                Measurer = XGraphics.CreateMeasureContext(New XSize(2000, 2000), XGraphicsUnit.Point, XPageDirection.Downwards)
            End SyncLock
        End Sub

        Friend Shared Function [Get](family As String, size As Single, bold As Boolean) As FontRef
            Dim p = Face(family)
            Dim key = p(0) & "|" & size.ToString(Globalization.CultureInfo.InvariantCulture) & "|" & bold.ToString()
            SyncLock Lock
                Dim r As FontRef = Nothing
                If Fonts.TryGetValue(key, r) Then Return r
                Dim xf As New XFont(p(0), size, If(bold, XFontStyleEx.Bold, XFontStyleEx.Regular))
                Dim em As Single = xf.Metrics.UnitsPerEm
                r = New FontRef With {.XFont = xf, .GdiName = p(0), .Bold = bold, .Size = size,
                                      .Ascent = xf.CellAscent * size / em, .LineHeight = xf.CellSpace * size / em}
                Fonts(key) = r
                Return r
            End SyncLock
        End Function
    End Class

    Friend NotInheritable Class PdfCanvas
        Implements ICanvas
        Private ReadOnly _g As XGraphics
        Friend Sub New(g As XGraphics)
            _g = g
        End Sub
        Private Shared Function Brush(color As String) As XSolidBrush
            Dim a = Renderer.Argb(color)
            Return New XSolidBrush(XColor.FromArgb(a(0), a(1), a(2), a(3)))
        End Function
        Public Sub Fill(x As Single, y As Single, w As Single, h As Single, color As String) Implements ICanvas.Fill
            _g.DrawRectangle(Brush(color), x, y, w, h)
        End Sub
        Public Sub Text(s As String, x As Single, y As Single, f As FontRef, color As String) Implements ICanvas.Text
            If s.Length > 0 Then _g.DrawString(s, f.XFont, Brush(color), x, y, XStringFormats.BaseLineLeft)
        End Sub
    End Class

    Friend NotInheritable Class GdiCanvas
        Implements ICanvas, IDisposable
        Private ReadOnly _g As Graphics
        Private ReadOnly _fonts As New Dictionary(Of FontRef, Tuple(Of Font, Single))
        Friend Sub New(g As Graphics)
            _g = g
        End Sub
        Private Shared Function Col(color As String) As Color
            Dim a = Renderer.Argb(color)
            Return Drawing.Color.FromArgb(a(0), a(1), a(2), a(3))
        End Function
        Public Sub Fill(x As Single, y As Single, w As Single, h As Single, color As String) Implements ICanvas.Fill
            Using b As New SolidBrush(Col(color))
                _g.FillRectangle(b, x, y, w, h)
            End Using
        End Sub
        Public Sub Text(s As String, x As Single, y As Single, f As FontRef, color As String) Implements ICanvas.Text
            If s.Length = 0 Then Return
            Dim ft As Tuple(Of Font, Single) = Nothing
            If Not _fonts.TryGetValue(f, ft) Then
                ' Fonts in World units: with the page scaled to points they take the point size.
                Dim style = If(f.Bold, FontStyle.Bold, FontStyle.Regular)
                Dim font As New Font(f.GdiName, f.Size, style, GraphicsUnit.World)
                Dim fam = font.FontFamily
                ft = Tuple.Create(font, f.Size * fam.GetCellAscent(style) / CSng(fam.GetEmHeight(style)))
                _fonts(f) = ft
            End If
            Using b As New SolidBrush(Col(color))
                _g.DrawString(s, ft.Item1, b, x, y - ft.Item2, StringFormat.GenericTypographic)
            End Using
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            For Each ft In _fonts.Values
                ft.Item1.Dispose()
            Next
        End Sub
    End Class

    ''' <summary>Composes a document, breaks it into pages, and draws the pages.</summary>
    Friend NotInheritable Class Renderer
        Private Sub New()
        End Sub
        Private Const Dpi As Single = 150

        Private Class PageJob
            Friend Page As PageDescriptor, Body As Elem, H As Single
        End Class

        ''' <summary>"#RRGGBB" or "#AARRGGBB" (alpha first) to {a, r, g, b}.</summary>
        Friend Shared Function Argb(color As String) As Integer()
            ' Only six- and eight-digit hex strings are read here: a null color, or any other
            ' length such as the three- and four-digit short forms, becomes opaque black. QuestPDF
            ' itself parses the short forms as colors.
            Dim hex = If(color, "000000").TrimStart("#"c)
            If hex.Length = 6 Then hex = "FF" & hex
            If hex.Length <> 8 Then hex = "FF000000"
            Return Enumerable.Range(0, 4).Select(Function(i) Convert.ToInt32(hex.Substring(i * 2, 2), 16)).ToArray()
        End Function

        Private Shared Function Layout(doc As IDocument) As List(Of PageJob)
            FontBook.Init()
            Dim dc As New DocContainer()
            doc.Compose(dc)
            Dim jobs As New List(Of PageJob)
            For Each pd In dc.Pages
                Dim st = pd.Style, cw = pd.W - pd.ML - pd.MR
                Dim fixedH = pd.MT + pd.MB + pd.HeaderBox.Measure(st, cw) + pd.FooterBox.Measure(st, cw)
                If pd.Continuous Then
                    jobs.Add(New PageJob With {.Page = pd, .Body = pd.ContentBox, .H = fixedH + pd.ContentBox.Measure(st, cw)})
                    Continue For
                End If
                Dim rest As Elem = pd.ContentBox
                Do
                    Dim parts = rest.Split(st, cw, pd.H - fixedH, True)
                    jobs.Add(New PageJob With {.Page = pd, .Body = parts(0), .H = pd.H})
                    rest = parts(1)
                Loop While rest IsNot Nothing
            Next
            Return jobs
        End Function

        Private Shared Sub DrawPage(j As PageJob, c As ICanvas)
            Dim pd = j.Page, st = pd.Style, cw = pd.W - pd.ML - pd.MR
            Dim hh = pd.HeaderBox.Measure(st, cw), fh = pd.FooterBox.Measure(st, cw)
            pd.HeaderBox.Draw(st, c, pd.ML, pd.MT, cw, hh)
            j.Body.Draw(st, c, pd.ML, pd.MT + hh, cw, j.Body.Measure(st, cw))
            pd.FooterBox.Draw(st, c, pd.ML, j.H - pd.MB - fh, cw, fh)
            pd.ForegroundBox.Draw(st, c, 0, 0, pd.W, j.H)
        End Sub

        Friend Shared Function Pdf(doc As IDocument) As Byte()
            Dim jobs = Layout(doc)
            Using pdfDoc As New PdfDocument()
                For Each j In jobs
                    Dim page = pdfDoc.AddPage()
                    page.Width = XUnit.FromPoint(j.Page.W)
                    page.Height = XUnit.FromPoint(j.H)
                    Using g = XGraphics.FromPdfPage(page)
                        DrawPage(j, New PdfCanvas(g))
                    End Using
                Next
                Using ms As New MemoryStream()
                    pdfDoc.Save(ms, False)
                    Return ms.ToArray()
                End Using
            End Using
        End Function

        Friend Shared Function Images(doc As IDocument) As List(Of Byte())
            Dim result As New List(Of Byte())
            For Each j In Layout(doc)
                Dim wpx = CInt(Math.Round(j.Page.W * Dpi / 72)), hpx = CInt(Math.Round(j.H * Dpi / 72))
                Using bmp As New Bitmap(wpx, hpx, PixelFormat.Format32bppArgb)
                    bmp.SetResolution(Dpi, Dpi)
                    Using g = Graphics.FromImage(bmp), c As New GdiCanvas(g)
                        g.Clear(Color.White)
                        ' libgdiplus does not scale DrawString under PageUnit Point: use pixels and a transform.
                        g.PageUnit = GraphicsUnit.Pixel
                        g.ScaleTransform(Dpi / 72, Dpi / 72)
                        g.TextRenderingHint = TextRenderingHint.AntiAlias
                        DrawPage(j, c)
                    End Using
                    Using ms As New MemoryStream()
                        bmp.Save(ms, ImageFormat.Png)
                        result.Add(ms.ToArray())
                    End Using
                End Using
            Next
            Return result
        End Function
    End Class
End Namespace
