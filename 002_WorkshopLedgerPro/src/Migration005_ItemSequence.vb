''' <summary>
''' Seeds a tblNumberSequences row with an explicit starting NextNumber (N-15) for the
''' InventoryItem (ITM-) sequence. Idempotent insert-if-missing by SequenceName. The
''' startup fallback in DbStartup.CreateDefaultSequences still covers a provider that
''' never ran this migration, so this is safe to apply late (after the Items domain
''' landed) and to a fresh database.
''' </summary>
Public Class Migration005_ItemSequence
    Implements IMigration

    ''' <summary>
    ''' The sequence name is both the key of the COUNT check and the value inserted, so the two
    ''' statements always agree on which row they mean.
    ''' </summary>
    Private Const SequenceName As String = "InventoryItem"
    Private Const Prefix As String = "ITM-"

    Public ReadOnly Property Version As Integer Implements IMigration.Version
        Get
            Return 5
        End Get
    End Property

    Public ReadOnly Property Description As String Implements IMigration.Description
        Get
            Return "Seed the InventoryItem (ITM-) number sequence"
        End Get
    End Property

    Public Sub Apply(provider As IDbProvider) Implements IMigration.Apply
        ' The placeholders @a, @b and @c bind to the trailing arguments in order; here only
        ' the sequence name is passed.
        Dim existing As Object = provider.ExecuteScalar(
            "SELECT COUNT(*) FROM tblNumberSequences WHERE SequenceName = @a",
            SequenceName)
        ' Convert.ToInt32 accepts whichever integer type the engine returns for COUNT(*). Only
        ' a count of zero inserts; an existing row is left as it is, so a sequence that has
        ' already advanced is never reset to 1.
        If Convert.ToInt32(existing) = 0 Then
            provider.ExecuteNonQuery(
                "INSERT INTO tblNumberSequences (SequenceName, Prefix, NextNumber, PadWidth, CreatedAt) " &
                "VALUES (@a, @b, 1, 6, @c)",
                SequenceName, Prefix, DateTime.UtcNow.ToString("o"))
        End If
    End Sub
End Class
