Imports System.IO
Imports QuestPDF.Fluent
Imports QuestPDF.Infrastructure

''' <summary>
''' Rasterises a generated QuestPDF document to page images so tests can interrogate the real
''' rendered output rather than mock it.
''' </summary>
Public NotInheritable Class PdfInspect

    ''' <summary>
    ''' A private constructor leaves only the Shared members usable.
    ''' </summary>
    Private Sub New()
        ' No instances -- static helper only.
    End Sub

    ''' <summary>
    ''' True when the document contains the void watermark. The watermark is a red stamp drawn
    ''' over every content page, and it is the only red in an otherwise black design, so the
    ''' first rendered page carrying a perceptible amount of red ink carries the watermark.
    ''' </summary>
    Public Shared Function HasRedWatermark(document As IDocument) As Boolean
        ' The Return inside the loop exits on the first page, so only the first rendered page
        ' is measured, and a document with no pages yields False.
        For Each page As Byte() In document.GenerateImages()
            Using stream As New MemoryStream(page)
                Using bmp As New Bitmap(stream)
                    ' Example: a 1240 × 1754 pixel page gives steps of 7 and 7, so 178 × 251 =
                    ' 44,678 samples, and at least 54 of them must be red to pass 0.0012.
                    Return ReddishFraction(bmp) > 0.0012
                End Using
            End Using
        Next
        Return False
    End Function

    ''' <summary>
    ''' Fraction of sampled pixels that are clearly red: the red channel is strong and dominates
    ''' green and blue by a wide margin, which white and grey pixels fail. A coarse grid of
    ''' roughly 160 x 220 samples keeps the scan fast on a full page.
    ''' </summary>
    Private Shared Function ReddishFraction(bmp As Bitmap) As Double
        Dim w As Integer = bmp.Width
        Dim h As Integer = bmp.Height
        Dim stepX As Integer = Math.Max(1, w \ 160)
        Dim stepY As Integer = Math.Max(1, h \ 220)
        Dim red As Long = 0
        Dim total As Long = 0
        For y As Integer = 0 To h - 1 Step stepY
            For x As Integer = 0 To w - 1 Step stepX
                Dim c As Color = bmp.GetPixel(x, y)
                total += 1
                ' Bytes are widened with CInt before subtracting, since a Byte difference that
                ' goes negative would overflow; e.g. (200, 40, 40) counts as red while grey
                ' (180, 180, 180) fails the R minus G test.
                If c.R > 120 AndAlso (CInt(c.R) - CInt(c.G)) > 25 AndAlso (CInt(c.R) - CInt(c.B)) > 25 Then
                    red += 1
                End If
            Next
        Next
        ' Guards the division for an image with no sampled pixels.
        If total = 0 Then Return 0.0
        Return CDbl(red) / CDbl(total)
    End Function

End Class
