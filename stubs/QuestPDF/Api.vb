' Stand-in for the QuestPDF library (not QuestPDF's code). It was written from the calls that
' WorkshopLedger Pro makes and offers only those members. This file holds the public surface;
' Engine.vb lays pages out and Render.vb draws them to PDF and PNG.
Imports System.Collections.Generic
Imports System.Runtime.CompilerServices
Imports QuestPDF.Engine
Imports QuestPDF.Fluent
Imports QuestPDF.Helpers
Imports QuestPDF.Infrastructure

Namespace QuestPDF
    Public NotInheritable Class Settings
        Private Sub New()
        End Sub
        ''' <summary>Accepted and kept; the stand-in has no licence rules.</summary>
        Public Shared Property License As LicenseType?
    End Class
End Namespace

Namespace QuestPDF.Infrastructure
    ''' <summary>
    ''' Only Community exists here; QuestPDF's LicenseType also has Professional and Enterprise.
    ''' </summary>
    Public Enum LicenseType
        Community
    End Enum

    ''' <summary>
    ''' Only points and centimetres exist here; QuestPDF's Unit also offers millimetres, inches and
    ''' other units.
    ''' </summary>
    Public Enum Unit
        Point
        Centimetre
    End Enum

    Public Interface IDocument
        Function GetMetadata() As DocumentMetadata
        Function GetSettings() As DocumentSettings
        Sub Compose(container As IDocumentContainer)
    End Interface

    Public Interface IDocumentContainer
        Sub Page(handler As Action(Of PageDescriptor))
    End Interface

    ''' <summary>
    ''' Holds no values in this stub, whereas QuestPDF's DocumentMetadata carries title, author and
    ''' similar fields written into the PDF.
    ''' </summary>
    Public NotInheritable Class DocumentMetadata
        Public Shared ReadOnly Property [Default] As New DocumentMetadata()
    End Class

    ''' <summary>
    ''' Holds no values in this stub, whereas QuestPDF's DocumentSettings carries options such as
    ''' PDF/A conformance and compression.
    ''' </summary>
    Public NotInheritable Class DocumentSettings
        Public Shared ReadOnly Property [Default] As New DocumentSettings()
    End Class

    ''' <summary>
    ''' The container API is an interface (not a Module of extension methods, whose members VB
    ''' would promote into every importing file). Each call nests a new element and returns it.
    ''' </summary>
    Public Interface IContainer
        Function Padding(value As Single, Optional unit As Unit = Unit.Point) As IContainer
        Function PaddingTop(value As Single, Optional unit As Unit = Unit.Point) As IContainer
        Function PaddingBottom(value As Single, Optional unit As Unit = Unit.Point) As IContainer
        Function PaddingVertical(value As Single, Optional unit As Unit = Unit.Point) As IContainer
        Function PaddingHorizontal(value As Single, Optional unit As Unit = Unit.Point) As IContainer
        Function Border(value As Single) As IContainer
        Function BorderBottom(value As Single) As IContainer
        Function BorderTop(value As Single) As IContainer
        Function BorderColor(color As String) As IContainer
        Function Background(color As String) As IContainer
        Function AlignCenter() As IContainer
        Function AlignRight() As IContainer
        Function AlignMiddle() As IContainer
        Sub Column(handler As Action(Of ColumnDescriptor))
        Sub Row(handler As Action(Of RowDescriptor))
        Sub Table(handler As Action(Of TableDescriptor))
        Function Text(value As String) As TextBlockDescriptor
        Sub Text(content As Action(Of TextDescriptor))
        Sub Element(handler As Action(Of IContainer))
        Function Element(handler As Func(Of IContainer, IContainer)) As IContainer
        Sub LineHorizontal(size As Single, Optional unit As Unit = Unit.Point)
    End Interface

    ''' <summary>A page's default text style: size (12 unless set) and font family.</summary>
    Public NotInheritable Class TextStyle
        Friend Size As Single = 12
        Friend Family As String
        Friend Sub New()
        End Sub
        Public Function FontSize(size As Single) As TextStyle
            Dim c = DirectCast(MemberwiseClone(), TextStyle)
            c.Size = size
            Return c
        End Function
        Public Function FontFamily(name As String) As TextStyle
            Dim c = DirectCast(MemberwiseClone(), TextStyle)
            c.Family = name
            Return c
        End Function
    End Class
End Namespace

Namespace QuestPDF.Helpers
    Public NotInheritable Class PageSize
        Friend ReadOnly Width As Single, Height As Single
        Friend Sub New(width As Single, height As Single)
            Me.Width = width
            Me.Height = height
        End Sub
        Public Function Landscape() As PageSize
            Return New PageSize(Math.Max(Width, Height), Math.Min(Width, Height))
        End Function
    End Class

    ''' <summary>
    ''' Only A4 and A5 exist here; QuestPDF defines many more sizes, such as Letter and the rest of
    ''' the A series.
    ''' </summary>
    Public NotInheritable Class PageSizes
        Private Sub New()
        End Sub
        Public Shared ReadOnly A4 As New PageSize(595.28F, 841.89F)
        Public Shared ReadOnly A5 As New PageSize(419.53F, 595.28F)
    End Class

    ''' <summary>The few Material palette colours the program names.</summary>
    Public NotInheritable Class Colors
        Private Sub New()
        End Sub
        Public NotInheritable Class Grey
            Private Sub New()
            End Sub
            Public Const Medium As String = "#9E9E9E"
            Public Const Lighten1 As String = "#BDBDBD"
            Public Const Lighten2 As String = "#E0E0E0"
            Public Const Lighten3 As String = "#EEEEEE"
            Public Const Lighten4 As String = "#F5F5F5"
            Public Const Darken1 As String = "#757575"
            Public Const Darken2 As String = "#616161"
        End Class
        Public NotInheritable Class Blue
            Private Sub New()
            End Sub
            Public Const Darken2 As String = "#1976D2"
        End Class
        Public NotInheritable Class Green
            Private Sub New()
            End Sub
            Public Const Darken2 As String = "#388E3C"
        End Class
    End Class
End Namespace

Namespace QuestPDF.Fluent
    Public NotInheritable Class Document
        Implements IDocument
        Private ReadOnly _handler As Action(Of IDocumentContainer)
        Private Sub New(handler As Action(Of IDocumentContainer))
            _handler = handler
        End Sub
        Public Shared Function Create(handler As Action(Of IDocumentContainer)) As Document
            Return New Document(handler)
        End Function
        ''' <summary>
        ''' Always the shared defaults: this stub has no WithMetadata or WithSettings, which
        ''' QuestPDF's Document offers.
        ''' </summary>
        Public Function GetMetadata() As DocumentMetadata Implements IDocument.GetMetadata
            Return DocumentMetadata.Default
        End Function
        Public Function GetSettings() As DocumentSettings Implements IDocument.GetSettings
            Return DocumentSettings.Default
        End Function
        Public Sub Compose(container As IDocumentContainer) Implements IDocument.Compose
            _handler(container)
        End Sub
    End Class

    Public Module GenerateExtensions
        ''' <summary>Lays the document out and writes the PDF, replacing any existing file.</summary>
        <Extension>
        Public Sub GeneratePdf(document As IDocument, filePath As String)
            IO.File.WriteAllBytes(filePath, Renderer.Pdf(document))
        End Sub
        <Extension>
        Public Function GeneratePdf(document As IDocument) As Byte()
            Return Renderer.Pdf(document)
        End Function
        ''' <summary>One PNG (150 dpi) per page of the same layout.</summary>
        <Extension>
        Public Function GenerateImages(document As IDocument) As IEnumerable(Of Byte())
            Return Renderer.Images(document)
        End Function
    End Module

    Public NotInheritable Class PageDescriptor
        Friend W As Single = 595.28F, H As Single = 841.89F, Continuous As Boolean
        Friend ML, MT, MR, MB As Single
        Friend Style As New TextStyle()
        Friend ReadOnly HeaderBox As New Box(), ContentBox As New Box(), FooterBox As New Box(), ForegroundBox As New Box()
        Friend Sub New()
        End Sub
        Public Sub Size(pageSize As PageSize)
            W = pageSize.Width : H = pageSize.Height : Continuous = False
        End Sub
        Public Sub ContinuousSize(width As Single, Optional unit As Unit = Unit.Point)
            W = Units.Pt(width, unit) : Continuous = True
        End Sub
        Public Sub Margin(value As Single, Optional unit As Unit = Unit.Point)
            MarginHorizontal(value, unit) : MarginVertical(value, unit)
        End Sub
        Public Sub MarginHorizontal(value As Single, Optional unit As Unit = Unit.Point)
            ML = Units.Pt(value, unit) : MR = ML
        End Sub
        Public Sub MarginVertical(value As Single, Optional unit As Unit = Unit.Point)
            MT = Units.Pt(value, unit) : MB = MT
        End Sub
        Public Sub DefaultTextStyle(handler As Func(Of TextStyle, TextStyle))
            Style = handler(Style)
        End Sub
        Public Function Header() As IContainer
            Return HeaderBox
        End Function
        Public Function Content() As IContainer
            Return ContentBox
        End Function
        Public Function Footer() As IContainer
            Return FooterBox
        End Function
        ''' <summary>Layer drawn over the whole page, after header, content and footer.</summary>
        Public Function Foreground() As IContainer
            Return ForegroundBox
        End Function
    End Class

    Public NotInheritable Class ColumnDescriptor
        Friend ReadOnly El As New ColumnEl()
        Friend Sub New()
        End Sub
        Public Function Item() As IContainer
            Dim b As New Box()
            El.Items.Add(b)
            Return b
        End Function
        Public Sub Spacing(value As Single, Optional unit As Unit = Unit.Point)
            El.Spacing = Units.Pt(value, unit)
        End Sub
    End Class

    ''' <summary>
    ''' Only relative and constant items exist here; QuestPDF's RowDescriptor also has Spacing and
    ''' AutoItem.
    ''' </summary>
    Public NotInheritable Class RowDescriptor
        Friend ReadOnly El As New RowEl()
        Friend Sub New()
        End Sub
        Public Function RelativeItem(Optional size As Single = 1) As IContainer
            Return El.Add(True, size)
        End Function
        Public Function ConstantItem(size As Single, Optional unit As Unit = Unit.Point) As IContainer
            Return El.Add(False, Units.Pt(size, unit))
        End Function
    End Class

    Public NotInheritable Class TableDescriptor
        Friend ReadOnly El As New TableEl()
        Friend Sub New()
        End Sub
        Public Sub ColumnsDefinition(handler As Action(Of TableColumnsDefinitionDescriptor))
            handler(New TableColumnsDefinitionDescriptor(El))
        End Sub
        ''' <summary>Header cells; the header row repeats on every page the table spans.</summary>
        Public Sub Header(handler As Action(Of TableCellDescriptor))
            handler(New TableCellDescriptor(El))
        End Sub
        Public Function Cell() As IContainer
            Dim b As New Box()
            El.BodyCells.Add(b)
            Return b
        End Function
    End Class

    Public NotInheritable Class TableColumnsDefinitionDescriptor
        Private ReadOnly _t As TableEl
        Friend Sub New(t As TableEl)
            _t = t
        End Sub
        Public Sub RelativeColumn(Optional size As Single = 1)
            _t.Cols.Add((True, size))
        End Sub
        Public Sub ConstantColumn(size As Single, Optional unit As Unit = Unit.Point)
            _t.Cols.Add((False, Units.Pt(size, unit)))
        End Sub
    End Class

    Public NotInheritable Class TableCellDescriptor
        Private ReadOnly _t As TableEl
        Friend Sub New(t As TableEl)
            _t = t
        End Sub
        Public Function Cell() As IContainer
            Dim b As New Box()
            _t.HeadCells.Add(b)
            Return b
        End Function
    End Class

    Public NotInheritable Class TextDescriptor
        Friend ReadOnly Spans As New List(Of TextSpanDescriptor)
        Friend Sub New()
        End Sub
        Public Function Span(text As String) As TextSpanDescriptor
            Dim s As New TextSpanDescriptor(text)
            Spans.Add(s)
            Return s
        End Function
    End Class

    ''' <summary>One run of text with its own style; unset values come from the page default.</summary>
    Public Class TextSpanDescriptor
        Friend Content As String, Size As Single?, IsBold As Boolean, Color As String, Family As String
        Friend Sub New(text As String)
            Content = If(text, "")
        End Sub
        Public Function FontSize(size As Single) As TextSpanDescriptor
            Me.Size = size
            Return Me
        End Function
        Public Function FontColor(color As String) As TextSpanDescriptor
            Me.Color = color
            Return Me
        End Function
        Public Function Bold() As TextSpanDescriptor
            IsBold = True
            Return Me
        End Function
        ''' <summary>The fonts here have no semibold face, so this is bold.</summary>
        Public Function SemiBold() As TextSpanDescriptor
            IsBold = True
            Return Me
        End Function
        Public Function FontFamily(name As String) As TextSpanDescriptor
            Family = name
            Return Me
        End Function
    End Class

    ''' <summary>What IContainer.Text(String) returns: the block's single span.</summary>
    Public NotInheritable Class TextBlockDescriptor
        Inherits TextSpanDescriptor
        Friend Sub New(text As String)
            MyBase.New(text)
        End Sub
    End Class
End Namespace
