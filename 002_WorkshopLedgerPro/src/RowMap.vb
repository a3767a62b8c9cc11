''' <summary>
''' Tiny, consistent DataRow -> scalar reader used by every domain repository's
''' MapRow projection (Phase 0). Lives in Data/Mapping so ExecuteQuery stays
''' untyped (a generic DataRow) and this shared concern stays at the data layer.
''' </summary>
Public NotInheritable Class RowMap

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Indexing a DataRow by name throws ArgumentException when the column is absent, in every
    ''' method here; only a NULL value is handled. A database NULL returns Nothing, not an empty
    ''' string.
    ''' </summary>
    Public Shared Function GetString(row As DataRow, column As String) As String
        Dim v As Object = row(column)
        If v Is Nothing OrElse Convert.IsDBNull(v) Then Return Nothing
        Return Convert.ToString(v)
    End Function

    ''' <summary>
    ''' NULL returns 0, which cannot be told apart from a stored 0; use GetNullableLong, or test
    ''' IsNull, when the difference matters.
    ''' </summary>
    Public Shared Function GetLong(row As DataRow, column As String) As Long
        Dim v As Object = row(column)
        If v Is Nothing OrElse Convert.IsDBNull(v) Then Return 0
        Return Convert.ToInt64(v)
    End Function

    Public Shared Function GetNullableLong(row As DataRow, column As String) As Long?
        Dim v As Object = row(column)
        If v Is Nothing OrElse Convert.IsDBNull(v) Then Return Nothing
        Return Convert.ToInt64(v)
    End Function

    ''' <summary>
    ''' Convert.ToInt32 throws OverflowException for a stored value outside the Int32 range.
    ''' </summary>
    Public Shared Function GetInt(row As DataRow, column As String) As Integer
        Dim v As Object = row(column)
        If v Is Nothing OrElse Convert.IsDBNull(v) Then Return 0
        Return Convert.ToInt32(v)
    End Function

    ''' <summary>
    ''' A NULL amount reads as zero.
    ''' </summary>
    Public Shared Function GetDecimal(row As DataRow, column As String) As Decimal
        Dim v As Object = row(column)
        If v Is Nothing OrElse Convert.IsDBNull(v) Then Return 0D
        Return Convert.ToDecimal(v)
    End Function

    ''' <summary>
    ''' The value goes through Int64, so integer 0/1 columns and Boolean values both work; any
    ''' non-zero number is True, and NULL is False.
    ''' </summary>
    Public Shared Function GetBool(row As DataRow, column As String) As Boolean
        Dim v As Object = row(column)
        If v Is Nothing OrElse Convert.IsDBNull(v) Then Return False
        Return Convert.ToInt64(v) <> 0
    End Function

    ''' <summary>
    ''' DirectCast throws InvalidCastException unless the stored value is already a byte array;
    ''' NULL returns Nothing.
    ''' </summary>
    Public Shared Function GetBytes(row As DataRow, column As String) As Byte()
        Dim v As Object = row(column)
        If v Is Nothing OrElse Convert.IsDBNull(v) Then Return Nothing
        Return DirectCast(v, Byte())
    End Function

End Class
