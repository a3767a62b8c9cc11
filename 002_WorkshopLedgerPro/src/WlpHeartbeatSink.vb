Imports System.Globalization
Imports Syrara.Licensing

Namespace Licensing

    ''' <summary>
    ''' WorkshopLedger Pro's heartbeat bookkeeping for <see cref="HeartbeatClient"/>: every beat is a
    ''' "Heartbeat" row in tblLicenceEvents, and the latest such row is the last beat.
    ''' </summary>
    Public Class WlpHeartbeatSink
        Implements IHeartbeatSink

        ''' <summary>
        ''' The EventType of every row this sink writes and the only one it reads back.
        ''' </summary>
        Private Const EventHeartbeat As String = "Heartbeat"

        Private ReadOnly _db As IDbProvider

        Public Sub New(provider As IDbProvider)
            _db = provider
        End Sub

        ''' <summary>
        ''' EventAt values are UTC round-trip strings of one fixed width, so the largest text is
        ''' also the latest time. Nothing when no beat has been recorded or the stored text does
        ''' not parse.
        ''' </summary>
        Public Function LastBeatUtc() As DateTime? Implements IHeartbeatSink.LastBeatUtc
            Dim raw = _db.ExecuteScalar(
                "SELECT MAX(EventAt) FROM tblLicenceEvents WHERE EventType = @a", EventHeartbeat)
            If raw Is Nothing OrElse Convert.IsDBNull(raw) Then Return Nothing
            Dim parsed As DateTime
            ' The trailing Z marks the text as UTC; a value without a zone is taken as UTC too.
            ' The result comes back with Kind Utc, the kind HeartbeatClient compares with
            ' DateTime.UtcNow.
            If DateTime.TryParse(Convert.ToString(raw, CultureInfo.InvariantCulture), CultureInfo.InvariantCulture,
                                 DateTimeStyles.AssumeUniversal Or DateTimeStyles.AdjustToUniversal, parsed) Then
                Return parsed
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Appends one row; advisory ("acknowledged; licence_status=…" or "unreachable") goes to
        ''' Details. One UTC timestamp fills both EventAt and CreatedAt, and WorkstationName is the
        ''' machine that writes the row.
        ''' </summary>
        Public Sub RecordBeat(licenceNumber As String, advisory As String, userId As Long?, actorName As String) Implements IHeartbeatSink.RecordBeat
            Dim now As String = DateTime.UtcNow.ToString("o")
            _db.ExecuteNonQuery(
                "INSERT INTO tblLicenceEvents " &
                "(EventAt, EventType, LicenceNumber, UserId, ActorName, WorkstationName, Details, CreatedAt) " &
                "VALUES (@a, @b, @c, @d, @e, @f, @g, @h)",
                now, EventHeartbeat,
                If(licenceNumber, CObj(DBNull.Value)),
                If(userId.HasValue, CObj(userId.Value), DBNull.Value),
                If(actorName, CObj(DBNull.Value)),
                Environment.MachineName,
                If(advisory, CObj(DBNull.Value)),
                now)
        End Sub

    End Class

End Namespace
