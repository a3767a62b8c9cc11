''' <summary>Persists one audit row to tblMessageLog per template send.</summary>
Public Class MessageLogRepository

    Private ReadOnly _db As IDbProvider

    Public Sub New(provider As IDbProvider)
        _db = provider
    End Sub

    ''' <summary>Records a message action into the audit log.
    ''' sendStatus is recorded on every row so failures are auditable too.</summary>
    Public Function Log(ByVal templateKey As String,
                        ByVal channel As String,
                        ByVal customerId As Long?,
                        ByVal jobCardId As Long?,
                        ByVal recipient As String,
                        ByVal renderedBody As String,
                        ByVal action As String,
                        ByVal sentByUserId As Long?,
                        ByVal sentByActorName As String,
                        Optional ByVal sendStatus As String = "Sent",
                        Optional ByVal errorDetail As String = Nothing) As Long

        ' The timestamp is taken once and used for both SentAt and CreatedAt, so the two columns
        ' of a row are always equal.
        Dim now As String = DateTime.UtcNow.ToString("o")
        ' Arguments bind positionally to @a through @m, and Nothing strings and empty ids become
        ' NULL. The exceptions are channel, which is passed as it is, and sendStatus, which falls
        ' back to "Sent" even when Nothing is passed explicitly, so a failed send must name its
        ' status. The Long returned is whatever ExecuteInsert yields.
        Return _db.ExecuteInsert(
            "INSERT INTO tblMessageLog " &
            "(TemplateKey, Channel, CustomerId, JobCardId, Recipient, " &
            "RenderedBody, Action, SentByUserId, SentByActorName, " &
            "SentAt, CreatedAt, SendStatus, ErrorDetail) " &
            "VALUES (@a, @b, @c, @d, @e, @f, @g, @h, @i, @j, @k, @l, @m)",
            If(templateKey, CObj(DBNull.Value)), channel,
            If(customerId.HasValue, CObj(customerId.Value), DBNull.Value),
            If(jobCardId.HasValue, CObj(jobCardId.Value), DBNull.Value),
            If(recipient, CObj(DBNull.Value)),
            If(renderedBody, CObj(DBNull.Value)),
            If(action, CObj(DBNull.Value)),
            If(sentByUserId.HasValue, CObj(sentByUserId.Value), DBNull.Value),
            If(sentByActorName, CObj(DBNull.Value)),
            now, now, If(sendStatus, "Sent"), If(errorDetail, CObj(DBNull.Value)))
    End Function

End Class
