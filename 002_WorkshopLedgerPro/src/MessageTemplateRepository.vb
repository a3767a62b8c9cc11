''' <summary>
''' Reads message template bodies from tblMessageTemplates by key and channel, through the
''' IDbProvider it is given.
''' </summary>
Public Class MessageTemplateRepository
    Private ReadOnly _db As IDbProvider
    Public Sub New(provider As IDbProvider)
        _db = provider
    End Sub

    ' Body of an active template on a channel; Nothing if no such template.
    Public Function Body(templateKey As String, channel As String) As String
        Dim result As Object = _db.ExecuteScalar(
            "SELECT BodyText FROM tblMessageTemplates WHERE TemplateKey = @a AND Channel = @b AND IsActive = 1",
            templateKey, channel)
        ' Both "no row" and a NULL BodyText become Nothing, which EmailDispatchService treats
        ' as a missing template. An empty body comes back as "".
        If result Is Nothing OrElse Convert.IsDBNull(result) Then Return Nothing
        Return Convert.ToString(result)
    End Function
End Class
