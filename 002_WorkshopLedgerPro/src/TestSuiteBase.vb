''' <summary>
''' A regression suite that has to run unchanged against both database engines. A suite
''' is handed an already-open <see cref="IDbProvider"/> and simply exercises it. It never
''' builds a connection itself, so SQLite and SQL Server both run the same code path.
''' </summary>
Public MustInherit Class TestSuiteBase
    ''' <summary>
    ''' The sink is set at the start of each Run, so Check and Skip may only be called from inside
    ''' RunChecks.
    ''' </summary>
    Private _log As Action(Of String)

    ''' <summary>
    ''' Both counters are reset by Run, so a suite instance reports only the checks from its latest
    ''' run.
    ''' </summary>
    Protected Passed As Integer
    Protected Failed As Integer

    Public MustOverride ReadOnly Property Name As String

    ''' <summary>Runs the suite against one prepared provider and returns True when every
    ''' check passed.</summary>
    Public Function Run(ByVal provider As IDbProvider, ByVal log As Action(Of String)) As Boolean
        _log = log
        Passed = 0
        Failed = 0

        ' An exception ends the remaining checks and counts as one extra failure, so the suite
        ' fails even if every earlier Check passed.
        Try
            RunChecks(provider)
        Catch ex As Exception
            Failed += 1
            _log("  FAIL  unexpected error: " & ex.Message)
        End Try

        ' Passed is never consulted: a suite that records no checks and throws nothing reports
        ' success.
        Return Failed = 0
    End Function

    Protected MustOverride Sub RunChecks(ByVal provider As IDbProvider)

    Protected Sub Check(ByVal condition As Boolean, ByVal name As String)
        If condition Then
            Passed += 1
            _log("  PASS  " & name)
        Else
            Failed += 1
            _log("  FAIL  " & name)
        End If
    End Sub

    ''' <summary>Records a deliberately out-of-scope check in the report, so a gap is
    ''' never silently counted as coverage.</summary>
    Protected Sub Skip(ByVal name As String)
        ' Skip changes neither counter, so a skipped check cannot make a suite pass or fail.
        _log("  SKIP  " & name)
    End Sub
End Class
