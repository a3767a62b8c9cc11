''' <summary>
''' Hands out formatted document numbers from per-name counters in tblNumberSequences. Each call
''' claims one number by incrementing the stored counter.
''' </summary>
Public Class NumberSequenceService

    ' Constants prevent typos and enable IntelliSense.
    Public Const Customer As String = "Customer"
    Public Const Vehicle As String = "Vehicle"
    Public Const JobCard As String = "JobCard"
    Public Const Estimate As String = "Estimate"
    Public Const Invoice As String = "Invoice"
    Public Const Receipt As String = "Receipt"
    Public Const StockReceipt As String = "StockReceipt"
    Public Const StockIssue As String = "StockIssue"
    Public Const Supplier As String = "Supplier"
    Public Const Technician As String = "Technician"
    Public Const Expense As String = "Expense"
    Public Const InventoryItem As String = "InventoryItem"
    Public Const Service As String = "Service"
    Public Const OtherIncome As String = "OtherIncome"

    Private ReadOnly _db As IDbProvider

    Public Sub New(provider As IDbProvider)
        _db = provider
    End Sub

    ''' <summary>
    ''' Owns its own unit of work: the allocation runs inside RunInTransaction, and the result
    ''' is lifted out of the lambda through the captured local.
    ''' </summary>
    Public Function NextCode(sequenceName As String) As String
        Dim result As String = Nothing
        _db.RunInTransaction(Sub(conn, tx)
                                 result = NextCode(conn, tx, sequenceName)
                             End Sub)
        Return result
    End Function

    ' Allocation inside a caller-owned read-write transaction. The ONLY sanctioned wrap is
    ' RunInTransaction: ADO.NET - and Microsoft.Data.Sqlite - do not support true nested
    ' transactions, so a plain BeginTransaction on a connection the caller already holds an open
    ' transaction on THROWS (InvalidOperationException "Cannot begin more than one transaction..."
    ' on the shared connection; SqlConnection does the same with its parallel-transaction
    ' restriction - a real error, not silent nesting). A drop-in `New NumberSequenceService(_db)
    ' .NextCode(name)` one-liner uses the parameterless overload above, which owns its own
    ' unit of work - that is NOT a raw BeginTransaction from a phase module, it is the
    ' sanctioned provider-agnostic path (RunInTransaction).
    Public Function NextCode(conn As IDbConnection, tx As IDbTransaction, sequenceName As String) As String
        ' Increment first, then read: the update claims the number before anything is read, so
        ' another allocation on the same sequence cannot claim the same value while this
        ' transaction holds the write.
        Using updateCmd = _db.CreateCommand(conn, "UPDATE tblNumberSequences SET NextNumber = NextNumber + 1, UpdatedAt = @a WHERE SequenceName = @b")
            updateCmd.Transaction = tx
            _db.AddParam(updateCmd, "@a", DateTime.UtcNow.ToString("o"))
            _db.AddParam(updateCmd, "@b", sequenceName)

            Dim affected = updateCmd.ExecuteNonQuery()
            ' No row matched, so the name is not a configured sequence. Nothing has been
            ' incremented, and the exception goes to the caller.
            If affected = 0 Then
                Throw New InvalidOperationException("Unknown number sequence: " & sequenceName)
            End If
        End Using

        Using readCmd = _db.CreateCommand(conn, "SELECT NextNumber, Prefix, PadWidth FROM tblNumberSequences WHERE SequenceName = @a")
            readCmd.Transaction = tx
            _db.AddParam(readCmd, "@a", sequenceName)

            Using r = readCmd.ExecuteReader()
                r.Read()
                ' NextNumber now holds the already-incremented value, so the number assigned
                ' to this call is one less. Example: stored 42, the update makes it 43, and
                ' this call gets 42.
                Dim assigned As Long = Convert.ToInt64(r("NextNumber")) - 1
                Dim prefix As String = Convert.ToString(r("Prefix"))
                Dim pad As Integer = Convert.ToInt32(r("PadWidth"))

                ' PadLeft pads with zeros but never truncates. With prefix X and width 5, 42
                ' becomes X00042 and 123456 stays X123456; a width of 0 means no padding.
                Return prefix & assigned.ToString().PadLeft(pad, "0"c)
            End Using
        End Using
    End Function

End Class
