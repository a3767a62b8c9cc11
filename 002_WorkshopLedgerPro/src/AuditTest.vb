''' <summary>Every-event-identity increment ([T1], [D-21]/[D-22]): the
''' <c>tblAuditLog</c> table stores the actor's <i>name + workstation + event type</i>
''' per event, working on SQLite and SQL Server.</summary>
Public NotInheritable Class AuditTest
    Inherits TestSuiteBase

    Public Overrides ReadOnly Property Name As String
        Get
            Return "Audit"
        End Get
    End Property

    ''' <summary>
    ''' All entries accumulate in one migrated database, so every count below includes the writes
    ''' made before it.
    ''' </summary>
    Protected Overrides Sub RunChecks(provider As IDbProvider)
        Call New MigrationRunner(provider).Run()
        Dim repo As New AuditRepository(provider)

        ' The core contract: an explicit actor name + entity is persisted
        Dim logId As Long = repo.Write("Update", "Jane Cashier", 5, "Invoice", 42, "Voided invoice", "Issued", "Void")
        ' The returned id must be positive for the write to count as persisted.
        Check(logId > 0, "Write returns a persisted identity")

        ' On a fresh database this is the only entry, so row 0 is it.
        Dim dt As DataTable = repo.Recent(10)
        Check(dt.Rows.Count = 1, "the entry is readable back")
        Check(RowMap.GetString(dt.Rows(0), "ActorName") = "Jane Cashier", "ActorName is stored denormalised")
        Check(RowMap.GetString(dt.Rows(0), "EventType") = "Update", "EventType round-trips")
        Check(RowMap.GetLong(dt.Rows(0), "EntityId") = 42, "EntityId round-trips")
        ' WorkstationName is always stamped.
        Check(Not String.IsNullOrEmpty(RowMap.GetString(dt.Rows(0), "WorkstationName")), "WorkstationName is stamped")

        ' An entry written for the "system" actor with no user id keeps UserId NULL
        ' -- the honest account, never a spoofed person.
        repo.Write("Insert", "system", Nothing, "RecoveryExported")
        ' Row 0 must be the system entry just written, so Recent must list the newest entry first.
        Dim dt2 As DataTable = repo.Recent(10)
        Check(dt2.Rows(0).IsNull("UserId"), "UserId is NULL for an unknown actor")

        ' The C5 failed-login events (CONTRACT.md §6) -- first real producer of the
        ' taxonomy: SecurityService.VerifyLogin audits success / failure / lockout.
        Dim security As New SecurityService(provider)
        ' Creating the user must not write a Login event; the success count below expects exactly
        ' 1.
        security.CreateUser("auditee", "Good-Pass-1", "Audit Ee", "Cashier", False)

        security.VerifyLogin("auditee", "Good-Pass-1")
        Check(repo.CountByEventType("Login.Success") = 1, "a successful login writes Login.Success")

        ' A failure via a known user AND via an unknown one (C5 #2: nothing short of
        ' success may leave the log silent -- hostile probing is the event).
        security.VerifyLogin("auditee", "wrong")
        ' An unknown username must still produce a Failure row, making two in total.
        security.VerifyLogin("ghost", "whatever")
        Check(repo.CountByEventType("Login.Failure") = 2, "bad passwords (known + unknown user) write Login.Failure")

        ' The threshold of failures trips the lockout -- Lockout, not one more Failure.
        For i As Integer = 1 To 4  ' failures 2..5 -> the 5th trips the lockout
            ' The user already has one failure, so these four make five in all; the check after
            ' the loop counts only Lockout rows.
            security.VerifyLogin("auditee", "wrong")
        Next
        Check(repo.CountByEventType("Login.Lockout") = 1, "the 5th failure writes Login.Lockout")
    End Sub

End Class
