' Stand-in for the QuestPDF library (not QuestPDF's code), written from WorkshopLedger Pro's
' callers. This file is the one layout engine: every element measures its height for a width,
' draws itself into a box on an ICanvas, and can split itself where the page runs out.
Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports QuestPDF.Fluent
Imports QuestPDF.Infrastructure

Namespace QuestPDF.Engine
    Friend NotInheritable Class Units
        Private Sub New()
        End Sub
        Friend Shared Function Pt(value As Single, u As Unit) As Single
            Return If(u = Unit.Centimetre, value * 72.0F / 2.54F, value)
        End Function
    End Class

    Friend MustInherit Class Elem
        Friend Const Eps As Single = 0.01F
        ''' <summary>Height taken at width w.</summary>
        Friend MustOverride Function Measure(st As TextStyle, w As Single) As Single
        ''' <summary>Width the element wants when it is not stretched (for alignment).</summary>
        Friend Overridable Function Natural(st As TextStyle, w As Single) As Single
            Return w
        End Function
        Friend MustOverride Sub Draw(st As TextStyle, c As ICanvas, x As Single, y As Single, w As Single, h As Single)
        ''' <summary>
        ''' {part that fits in avail, rest}. Either may be Nothing. With force the first part is
        ''' never Nothing (the top of a fresh page must take something).
        ''' </summary>
        Friend Overridable Function Split(st As TextStyle, w As Single, avail As Single, force As Boolean) As Elem()
            ' With force, a leaf is placed whole even when it is taller than avail, so it runs
            ' past the page bottom; QuestPDF raises a layout exception for content that can never
            ' fit.
            If force OrElse Measure(st, w) <= avail + Eps Then Return {Me, Nothing}
            Return {Nothing, Me}
        End Function
    End Class

    ''' <summary>The container: one decoration (padding, border, background, alignment) and a child.</summary>
    Friend NotInheritable Class Box
        Inherits Elem
        Implements IContainer

        Friend Child As Elem
        Private pl, pt, pr, pb, bl, bt, br, bb As Single
        Private bc As String = "#000000", bg As String
        Private ha As Integer   ' 0 left, 1 centre, 2 right
        Private mid As Boolean

        Private Function Nest() As Box
            Dim b As New Box()
            Child = b
            Return b
        End Function
        Private Function Pad(l As Single, t As Single, r As Single, b As Single) As IContainer
            Dim n = Nest()
            n.pl = l : n.pt = t : n.pr = r : n.pb = b
            Return n
        End Function
        Private Function Brd(l As Single, t As Single, r As Single, b As Single) As IContainer
            Dim n = Nest()
            n.bl = l : n.bt = t : n.br = r : n.bb = b
            Return n
        End Function

        Public Function Padding(value As Single, Optional unit As Unit = Unit.Point) As IContainer Implements IContainer.Padding
            Dim v = Units.Pt(value, unit)
            Return Pad(v, v, v, v)
        End Function
        Public Function PaddingTop(value As Single, Optional unit As Unit = Unit.Point) As IContainer Implements IContainer.PaddingTop
            Return Pad(0, Units.Pt(value, unit), 0, 0)
        End Function
        Public Function PaddingBottom(value As Single, Optional unit As Unit = Unit.Point) As IContainer Implements IContainer.PaddingBottom
            Return Pad(0, 0, 0, Units.Pt(value, unit))
        End Function
        Public Function PaddingVertical(value As Single, Optional unit As Unit = Unit.Point) As IContainer Implements IContainer.PaddingVertical
            Dim v = Units.Pt(value, unit)
            Return Pad(0, v, 0, v)
        End Function
        Public Function PaddingHorizontal(value As Single, Optional unit As Unit = Unit.Point) As IContainer Implements IContainer.PaddingHorizontal
            Dim v = Units.Pt(value, unit)
            Return Pad(v, 0, v, 0)
        End Function
        Public Function Border(value As Single) As IContainer Implements IContainer.Border
            Return Brd(value, value, value, value)
        End Function
        Public Function BorderBottom(value As Single) As IContainer Implements IContainer.BorderBottom
            Return Brd(0, 0, 0, value)
        End Function
        Public Function BorderTop(value As Single) As IContainer Implements IContainer.BorderTop
            Return Brd(0, value, 0, 0)
        End Function
        ''' <summary>Colours the border this box draws (the Border* call just before).</summary>
        Public Function BorderColor(color As String) As IContainer Implements IContainer.BorderColor
            bc = color
            Return Me
        End Function
        Public Function Background(color As String) As IContainer Implements IContainer.Background
            Dim n = Nest()
            n.bg = color
            Return n
        End Function
        Public Function AlignCenter() As IContainer Implements IContainer.AlignCenter
            Dim n = Nest()
            n.ha = 1 : n.mid = mid
            Return n
        End Function
        Public Function AlignRight() As IContainer Implements IContainer.AlignRight
            Dim n = Nest()
            n.ha = 2 : n.mid = mid
            Return n
        End Function
        Public Function AlignMiddle() As IContainer Implements IContainer.AlignMiddle
            Dim n = Nest()
            n.mid = True : n.ha = ha
            Return n
        End Function

        Public Sub Column(handler As Action(Of ColumnDescriptor)) Implements IContainer.Column
            Dim d As New ColumnDescriptor()
            handler(d)
            Child = d.El
        End Sub
        Public Sub Row(handler As Action(Of RowDescriptor)) Implements IContainer.Row
            Dim d As New RowDescriptor()
            handler(d)
            Child = d.El
        End Sub
        Public Sub Table(handler As Action(Of TableDescriptor)) Implements IContainer.Table
            Dim d As New TableDescriptor()
            handler(d)
            Child = d.El
        End Sub
        Public Function Text(value As String) As TextBlockDescriptor Implements IContainer.Text
            Dim d As New TextBlockDescriptor(value)
            Child = New TextEl(New List(Of TextSpanDescriptor) From {d}, ha)
            Return d
        End Function
        Public Sub Text(content As Action(Of TextDescriptor)) Implements IContainer.Text
            Dim d As New TextDescriptor()
            content(d)
            Child = New TextEl(d.Spans, ha)
        End Sub
        Public Sub Element(handler As Action(Of IContainer)) Implements IContainer.Element
            handler(Me)
        End Sub
        Public Function Element(handler As Func(Of IContainer, IContainer)) As IContainer Implements IContainer.Element
            Return handler(Me)
        End Function
        Public Sub LineHorizontal(size As Single, Optional unit As Unit = Unit.Point) Implements IContainer.LineHorizontal
            Child = New LineEl() With {.Thickness = Units.Pt(size, unit)}
        End Sub

        ' ---- layout ----
        Private Function ChildWidth(st As TextStyle, iw As Single) As Single
            Return If(ha = 0, iw, Math.Min(Child.Natural(st, iw), iw))
        End Function
        Friend Overrides Function Measure(st As TextStyle, w As Single) As Single
            If Child Is Nothing Then Return pt + pb
            Return pt + pb + Child.Measure(st, ChildWidth(st, w - pl - pr))
        End Function
        Friend Overrides Function Natural(st As TextStyle, w As Single) As Single
            If Child Is Nothing Then Return pl + pr
            Return pl + pr + Child.Natural(st, w - pl - pr)
        End Function
        Friend Overrides Sub Draw(st As TextStyle, c As ICanvas, x As Single, y As Single, w As Single, h As Single)
            If bg IsNot Nothing Then c.Fill(x, y, w, h, bg)
            If Child IsNot Nothing Then
                Dim iw = w - pl - pr, ih = h - pt - pb
                Dim cw = ChildWidth(st, iw), ch = ih
                Dim cy = y + pt
                If mid Then
                    ch = Child.Measure(st, cw)
                    cy += (ih - ch) / 2
                End If
                Child.Draw(st, c, x + pl + (iw - cw) * ha / 2, cy, cw, ch)
            End If
            If bt > 0 Then c.Fill(x, y, w, bt, bc)
            If bb > 0 Then c.Fill(x, y + h - bb, w, bb, bc)
            If bl > 0 Then c.Fill(x, y, bl, h, bc)
            If br > 0 Then c.Fill(x + w - br, y, br, h, bc)
        End Sub
        Friend Overrides Function Split(st As TextStyle, w As Single, avail As Single, force As Boolean) As Elem()
            If Child Is Nothing Then Return MyBase.Split(st, w, avail, force)
            Dim parts = Child.Split(st, ChildWidth(st, w - pl - pr), avail - pt - pb, force)
            If parts(1) Is Nothing Then Return {Me, Nothing}
            If parts(0) Is Nothing Then Return {Nothing, Me}
            Return {WithChild(parts(0)), WithChild(parts(1))}
        End Function
        Private Function WithChild(e As Elem) As Box
            Dim b = DirectCast(MemberwiseClone(), Box)
            b.Child = e
            Return b
        End Function
    End Class

    ''' <summary>Items stacked top to bottom; a page break may fall between or inside items.</summary>
    Friend NotInheritable Class ColumnEl
        Inherits Elem
        Friend Items As New List(Of Elem)
        Friend Spacing As Single

        Friend Overrides Function Measure(st As TextStyle, w As Single) As Single
            Dim h As Single = 0
            For Each it In Items
                h += it.Measure(st, w)
            Next
            Return h + Spacing * Math.Max(0, Items.Count - 1)
        End Function
        Friend Overrides Function Natural(st As TextStyle, w As Single) As Single
            Dim n As Single = 0
            For Each it In Items
                n = Math.Max(n, it.Natural(st, w))
            Next
            Return n
        End Function
        Friend Overrides Sub Draw(st As TextStyle, c As ICanvas, x As Single, y As Single, w As Single, h As Single)
            For Each it In Items
                Dim ih = it.Measure(st, w)
                it.Draw(st, c, x, y, w, ih)
                y += ih + Spacing
            Next
        End Sub
        Friend Overrides Function Split(st As TextStyle, w As Single, avail As Single, force As Boolean) As Elem()
            Dim used As Single = 0
            Dim placed As New List(Of Elem)
            For i = 0 To Items.Count - 1
                Dim sp = If(placed.Count > 0, Spacing, 0)
                Dim ih = Items(i).Measure(st, w)
                If used + sp + ih <= avail + Eps Then
                    placed.Add(Items(i))
                    used += sp + ih
                    Continue For
                End If
                Dim parts = Items(i).Split(st, w, avail - used - sp, force AndAlso placed.Count = 0)
                If parts(0) IsNot Nothing Then placed.Add(parts(0))
                If placed.Count = 0 Then Return {Nothing, Me}
                Dim rest As New ColumnEl() With {.Spacing = Spacing}
                If parts(1) IsNot Nothing Then rest.Items.Add(parts(1))
                rest.Items.AddRange(Items.GetRange(i + 1, Items.Count - i - 1))
                Return {New ColumnEl() With {.Items = placed, .Spacing = Spacing}, If(rest.Items.Count = 0, Nothing, rest)}
            Next
            Return {Me, Nothing}
        End Function
    End Class

    ''' <summary>Items side by side: constant widths first, the rest shared by relative weight.</summary>
    Friend NotInheritable Class RowEl
        Inherits Elem
        ''' <summary>
        ''' RowEl has no Split override, so a row moves to the next page whole and is never divided,
        ''' whereas QuestPDF can page a row's content.
        ''' </summary>
        Private ReadOnly _items As New List(Of (Rel As Boolean, Size As Single, Box As Box))

        Friend Function Add(rel As Boolean, size As Single) As Box
            Dim b As New Box()
            _items.Add((rel, size, b))
            Return b
        End Function
        Private Function Widths(w As Single) As Single()
            Dim fixedW As Single = 0, rel As Single = 0
            For Each it In _items
                If it.Rel Then rel += it.Size Else fixedW += it.Size
            Next
            Return _items.Select(Function(it) If(it.Rel, Math.Max(0, w - fixedW) * it.Size / rel, it.Size)).ToArray()
        End Function
        Friend Overrides Function Measure(st As TextStyle, w As Single) As Single
            Dim ws = Widths(w), h As Single = 0
            For i = 0 To _items.Count - 1
                h = Math.Max(h, _items(i).Box.Measure(st, ws(i)))
            Next
            Return h
        End Function
        Friend Overrides Function Natural(st As TextStyle, w As Single) As Single
            If _items.Any(Function(it) it.Rel) Then Return w
            Return _items.Sum(Function(it) it.Size)
        End Function
        Friend Overrides Sub Draw(st As TextStyle, c As ICanvas, x As Single, y As Single, w As Single, h As Single)
            Dim ws = Widths(w)
            For i = 0 To _items.Count - 1
                _items(i).Box.Draw(st, c, x, y, ws(i), h)
                x += ws(i)
            Next
        End Sub
    End Class

    ''' <summary>Cells fill the columns row by row; breaks fall between rows, and the header repeats.</summary>
    Friend NotInheritable Class TableEl
        Inherits Elem
        Friend Cols As New List(Of (Rel As Boolean, Size As Single))
        Friend HeadCells As New List(Of Elem), BodyCells As New List(Of Elem)
        Private _head, _body As List(Of Elem())

        Private Sub Prepare()
            If _body IsNot Nothing Then Return
            _head = Chunk(HeadCells) : _body = Chunk(BodyCells)
        End Sub
        Private Function Chunk(cells As List(Of Elem)) As List(Of Elem())
            Dim n = Math.Max(1, Cols.Count), rows As New List(Of Elem())
            For i = 0 To cells.Count - 1 Step n
                rows.Add(cells.GetRange(i, Math.Min(n, cells.Count - i)).ToArray())
            Next
            Return rows
        End Function
        Private Function Widths(w As Single) As Single()
            If Cols.Count = 0 Then Return {w}
            Dim fixedW = Cols.Where(Function(k) Not k.Rel).Sum(Function(k) k.Size)
            Dim rel = Cols.Where(Function(k) k.Rel).Sum(Function(k) k.Size)
            Return Cols.Select(Function(k) If(k.Rel, Math.Max(0, w - fixedW) * k.Size / rel, k.Size)).ToArray()
        End Function
        Private Function RowH(st As TextStyle, r As Elem(), ws As Single()) As Single
            Dim h As Single = 0
            For i = 0 To r.Length - 1
                h = Math.Max(h, r(i).Measure(st, ws(i)))
            Next
            Return h
        End Function
        Friend Overrides Function Measure(st As TextStyle, w As Single) As Single
            Prepare()
            Dim ws = Widths(w)
            Return _head.Concat(_body).Sum(Function(r) RowH(st, r, ws))
        End Function
        Friend Overrides Function Natural(st As TextStyle, w As Single) As Single
            Return If(Cols.Count > 0 AndAlso Cols.All(Function(k) Not k.Rel), Cols.Sum(Function(k) k.Size), w)
        End Function
        Friend Overrides Sub Draw(st As TextStyle, c As ICanvas, x As Single, y As Single, w As Single, h As Single)
            Prepare()
            Dim ws = Widths(w)
            For Each r In _head.Concat(_body)
                Dim rh = RowH(st, r, ws), cx = x
                For i = 0 To r.Length - 1
                    r(i).Draw(st, c, cx, y, ws(i), rh)
                    cx += ws(i)
                Next
                y += rh
            Next
        End Sub
        Friend Overrides Function Split(st As TextStyle, w As Single, avail As Single, force As Boolean) As Elem()
            Prepare()
            Dim ws = Widths(w)
            Dim used = _head.Sum(Function(r) RowH(st, r, ws))
            Dim k = 0
            While k < _body.Count AndAlso used + RowH(st, _body(k), ws) <= avail + Eps
                used += RowH(st, _body(k), ws)
                k += 1
            End While
            If k = _body.Count Then Return {Me, Nothing}
            If k = 0 AndAlso Not force Then Return {Nothing, Me}
            ' A forced split takes at least one body row even if it overflows; breaks fall only
            ' between rows here, while QuestPDF can also split a tall row's cells across pages.
            k = Math.Max(k, 1)
            Return {Part(0, k), Part(k, _body.Count - k)}
        End Function
        Private Function Part(start As Integer, count As Integer) As TableEl
            Dim t As New TableEl() With {.Cols = Cols, ._head = _head}
            t._body = _body.GetRange(start, count)
            Return t
        End Function
    End Class

    Friend NotInheritable Class LineEl
        Inherits Elem
        Friend Thickness As Single
        Friend Overrides Function Measure(st As TextStyle, w As Single) As Single
            Return Thickness
        End Function
        Friend Overrides Sub Draw(st As TextStyle, c As ICanvas, x As Single, y As Single, w As Single, h As Single)
            ' Always black and set by the stub; there is no LineColor as QuestPDF has.
            c.Fill(x, y, w, Thickness, "#000000")
        End Sub
    End Class

    ''' <summary>Spans word-wrapped into lines; a word wider than the line is broken by characters.</summary>
    Friend NotInheritable Class TextEl
        Inherits Elem
        Private Class Seg
            Friend Text As String, Font As FontRef, Color As String, X As Single
        End Class
        Private Class TLine
            Friend Segs As New List(Of Seg)
            Friend Width, Trimmed, Height, Ascent As Single
        End Class
        Private Shared ReadOnly Tokens As New Regex("\S+\s*|\s+")
        Private ReadOnly _spans As List(Of TextSpanDescriptor)
        Private ReadOnly _align As Integer
        Private ReadOnly _cache As New Dictionary(Of Single, List(Of TLine))

        Friend Sub New(spans As List(Of TextSpanDescriptor), align As Integer)
            _spans = spans : _align = align
        End Sub

        Private Function Lay(st As TextStyle, w As Single) As List(Of TLine)
            Dim lines As List(Of TLine) = Nothing
            If _cache.TryGetValue(w, lines) Then Return lines
            lines = New List(Of TLine)
            Dim cur As New TLine()
            Dim f As FontRef = FontBook.Get(st.Family, st.Size, False)
            Dim flush = Sub()
                            If cur.Segs.Count = 0 Then cur.Height = f.LineHeight : cur.Ascent = f.Ascent
                            cur.Width = cur.Trimmed
                            lines.Add(cur)
                            cur = New TLine()
                        End Sub
            For Each sp In _spans
                f = FontBook.Get(If(sp.Family, st.Family), If(sp.Size, st.Size), sp.IsBold)
                Dim color = If(sp.Color, "#000000")
                Dim add = Sub(tok As String)
                              Dim tw = f.Width(tok), ww = f.Width(tok.TrimEnd())
                              Dim last = If(cur.Segs.Count > 0, cur.Segs(cur.Segs.Count - 1), Nothing)
                              If last IsNot Nothing AndAlso last.Font Is f AndAlso last.Color = color Then
                                  last.Text &= tok
                              Else
                                  cur.Segs.Add(New Seg With {.Text = tok, .Font = f, .Color = color, .X = cur.Width})
                              End If
                              cur.Trimmed = cur.Width + ww : cur.Width += tw
                              cur.Height = Math.Max(cur.Height, f.LineHeight) : cur.Ascent = Math.Max(cur.Ascent, f.Ascent)
                          End Sub
                Dim paras = sp.Content.Replace(vbCrLf, vbLf).Split(ChrW(10))
                For p = 0 To paras.Length - 1
                    If p > 0 Then flush()
                    For Each m As Match In Tokens.Matches(paras(p))
                        Dim tok = m.Value, word = tok.TrimEnd()
                        If cur.Segs.Count > 0 AndAlso cur.Width + f.Width(word) > w + Eps Then flush()
                        If f.Width(word) > w + Eps Then
                            Dim piece = ""
                            For Each ch In word
                                If piece.Length > 0 AndAlso f.Width(piece & ch) > w + Eps Then add(piece) : flush() : piece = ""
                                piece &= ch
                            Next
                            tok = piece & tok.Substring(word.Length)
                        End If
                        add(tok)
                    Next
                Next
            Next
            If cur.Segs.Count > 0 OrElse lines.Count = 0 Then flush()
            _cache(w) = lines
            Return lines
        End Function

        ''' <summary>
        ''' TextEl has no Split override, so a text block is kept whole: it moves to the next page,
        ''' or, when forced at a page top, is drawn past the bottom; QuestPDF breaks text between
        ''' lines across pages.
        ''' </summary>
        Friend Overrides Function Measure(st As TextStyle, w As Single) As Single
            Return Lay(st, w).Sum(Function(l) l.Height)
        End Function
        Friend Overrides Function Natural(st As TextStyle, w As Single) As Single
            Return Lay(st, w).Max(Function(l) l.Width)
        End Function
        Friend Overrides Sub Draw(st As TextStyle, c As ICanvas, x As Single, y As Single, w As Single, h As Single)
            For Each l In Lay(st, w)
                Dim off = x + Math.Max(0, w - l.Width) * _align / 2
                For Each s In l.Segs
                    c.Text(s.Text.TrimEnd(), off + s.X, y + l.Ascent, s.Font, s.Color)
                Next
                y += l.Height
            Next
        End Sub
    End Class

    Friend NotInheritable Class DocContainer
        Implements IDocumentContainer
        Friend ReadOnly Pages As New List(Of PageDescriptor)
        Public Sub Page(handler As Action(Of PageDescriptor)) Implements IDocumentContainer.Page
            Dim pd As New PageDescriptor()
            handler(pd)
            Pages.Add(pd)
        End Sub
    End Class
End Namespace
