''' <summary>
''' Seeds a tblNumberSequences row with an explicit starting NextNumber (N-15) for the
''' Service (SVC-) sequence [D-34 sibling fix]. Idempotent insert-if-missing by
''' SequenceName. The startup fallback in DbStartup.CreateDefaultSequences still covers
''' a provider that never ran this migration, so this is safe to apply late (after the
''' Services domain landed) and to a fresh database.
''' </summary>
Public Class Migration006_ServiceSequence
    Implements IMigration

    ''' <summary>
    ''' This is the lookup key and the inserted value for this sequence; it must differ from
    ''' every other seeded SequenceName, because the existence check matches on it alone.
    ''' </summary>
    Private Const SequenceName As String = "Service"
    Private Const Prefix As String = "SVC-"

    Public ReadOnly Property Version As Integer Implements IMigration.Version
        Get
            Return 6
        End Get
    End Property

    Public ReadOnly Property Description As String Implements IMigration.Description
        Get
            Return "Seed the Service (SVC-) number sequence [D-34 sibling fix]"
        End Get
    End Property

    Public Sub Apply(provider As IDbProvider) Implements IMigration.Apply
        ' Counting first means an install that already has a Service row keeps it untouched,
        ' including its current NextNumber and PadWidth.
        Dim existing As Object = provider.ExecuteScalar(
            "SELECT COUNT(*) FROM tblNumberSequences WHERE SequenceName = @a",
            SequenceName)
        If Convert.ToInt32(existing) = 0 Then
            ' A new row starts at NextNumber 1 with PadWidth 6, and CreatedAt is the current
            ' UTC time in round-trip ("o") text form, to suit the text timestamp columns.
            provider.ExecuteNonQuery(
                "INSERT INTO tblNumberSequences (SequenceName, Prefix, NextNumber, PadWidth, CreatedAt) " &
                "VALUES (@a, @b, 1, 6, @c)",
                SequenceName, Prefix, DateTime.UtcNow.ToString("o"))
        End If
    End Sub
End Class
