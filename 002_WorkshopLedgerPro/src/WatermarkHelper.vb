Imports QuestPDF.Fluent
Imports QuestPDF.Helpers

''' <summary>
''' Stamps the TrialWatermark.Caption diagonal across every page when it
''' is set; a licensed build prints clean.
''' </summary>
Public Module WatermarkHelper

    ''' <summary>
    ''' Renders the watermark layer on the given page descriptor.
    ''' No-op when TrialWatermark.Caption is Nothing (clean licensed prints).
    ''' </summary>
    Public Sub Apply(page As PageDescriptor)
        ' The caption is read on every call, so a change to it affects every page composed
        ' afterwards. An empty string is treated the same as Nothing.
        Dim txt As String = TrialWatermark.Caption
        If String.IsNullOrEmpty(txt) Then Return

        ' One line of 96-point bold text is centred both ways on the Foreground layer, above the
        ' page content.
        page.Foreground().AlignCenter().AlignMiddle() _
            .Text(txt).FontSize(96F).Bold().FontColor("#28FF0000")
    End Sub

End Module
