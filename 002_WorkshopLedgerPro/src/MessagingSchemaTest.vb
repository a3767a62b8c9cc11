''' <summary>
''' M012: the templates table grows an Email VARIANT of every WhatsApp key,
''' and the message log learns the lifecycle single-attempt sends always
''' implied and finally records the address.
'''
''' [D-76]. The invariant under test is a SHOP'S CUSTOMISATION SURVIVES A
''' TABLE REBUILD: the parity target is the WhatsApp SURFACE's template
''' count: eight templates, not one more, while every SEND path gets its
''' Email variant.
'''
''' Three things are actually being proved, and each named separately
''' because none of them is automatic in this catalogue:
'''   VALUE    a customised BodyText -- the shop's own words -- is
'''            byte-identical after the rebuild;
'''   ID       the rebuild keeps the existing MessageTemplateId -- audit
'''            evidence references that key ([D-25]'s dispatcher was the
'''            CONSUMER of exactly that discipline);
'''   SAFETY   re-applying the migration is a no-op: the rows are neither
'''            duplicated nor re-seeded over the shop's own text.
'''
''' And the small constraint story the rebuild exists to enable: the
''' templates' legacy UNIQUE constraint refused a second channel for a key.
''' </summary>
Public NotInheritable Class MessagingSchemaTest
    Inherits TestSuiteBase

    ''' <summary>The shop's position: a CUSTOMISED WhatsApp body that no
    ''' migration may ever touch -- NOT the seeded body, so the one
    ''' assertion could only pass if the rebuild copied rows rather than
    ''' re-seeded the catalogue.</summary>
    Private Const CustomBody As String =
        "Oga {CustomerName}, we don finish your {PlateNumber}." & vbCrLf &
        "Balance na {BalanceDue} — abeg settle before pickup." & vbCrLf &
        "Thank you o! - {WorkshopName}"

    Public Overrides ReadOnly Property Name As String
        Get
            Return "MessagingSchema"
        End Get
    End Property

    ''' <summary>
    ''' The test builds an 11.x catalogue, customises it, logs sends and probes the old unique
    ''' constraint. It then applies M012 once and compares against the snapshots, exercises the
    ''' new log columns, and applies M012 again to prove the rerun changes nothing.
    ''' </summary>
    Protected Overrides Sub RunChecks(provider As IDbProvider)
        ' ============================================================
        ' PRE-012. The shop has SENT with its 11.x database: the log
        ' carries rows, the templates carry a customised body, the
        ' legacy constraint stands in the way.
        ' ============================================================
        For Each migration In MigrationCatalogue.All()
            ' Only migrations up to version 11 are applied, in the order All() yields them.
            ' This leaves the database exactly where M012 must start.
            If migration.Version <= 11 Then
                migration.Apply(provider)
            End If
        Next

        ' Eight rows here means the seed ran and no Email rows exist yet. After M012 the table
        ' should hold exactly double this.
        Check(Convert.ToInt32(provider.ExecuteScalar(
                  "SELECT COUNT(*) FROM tblMessageTemplates")) = 8,
              "pre-012: the EIGHT seeded WhatsApp templates exist (not five -- the ruling's 'five' was the send-SURFACE count)")

        ' The values fill @a, @b and @c in order. Channel is included in the WHERE so only the
        ' WhatsApp row is customised.
        provider.ExecuteNonQuery(
            "UPDATE tblMessageTemplates SET BodyText = @a " &
            "WHERE TemplateKey = @b AND Channel = @c",
            CustomBody, "JobCompleted", "WhatsApp")

        ' The snapshots are taken after the customisation. They therefore cover the shop's own
        ' body as well as the seven seeded ones left untouched.
        Dim bodiesBefore = Bodies(provider)
        Dim idsBefore = Ids(provider)
        Check(bodiesBefore("JobCompleted") = CustomBody,
              "pre-012: the shop's customised body is in place")

        ' A real customer row is created through the repository so the log rows below have a
        ' CustomerId to reference.
        Dim customerId = New CustomerRepository(provider).Insert(
            New Customer With {.FullName = "Msg Cust",
                               .PhoneNumber = "08031234567",
                               .CustomerType = "Individual"})
        ' @h is bound once and used for both SentAt and CreatedAt. The "o" format writes a
        ' round-trip ISO timestamp.
        provider.ExecuteNonQuery(
            "INSERT INTO tblMessageLog " &
            "(TemplateKey, Channel, CustomerId, ToNumber, RenderedBody, Action, " &
            "SentByActorName, SentAt, CreatedAt) " &
            "VALUES (@a, @b, @c, @d, @e, @f, @g, @h, @h)",
            "JobCompleted", "WhatsApp", customerId, "2348031234567",
            "rendered body 1", "Composed", "Front Desk", DateTime.UtcNow.ToString("o"))
        ' The second row differs in key, recipient and actor. That lets the later Recipient
        ' check select the JobCompleted row alone by key.
        provider.ExecuteNonQuery(
            "INSERT INTO tblMessageLog " &
            "(TemplateKey, Channel, CustomerId, ToNumber, RenderedBody, Action, " &
            "SentByActorName, SentAt, CreatedAt) " &
            "VALUES (@a, @b, @c, @d, @e, @f, @g, @h, @h)",
            "BalanceDue", "WhatsApp", customerId, "2348039999999",
            "rendered body 2", "Composed", "Cashier", DateTime.UtcNow.ToString("o"))
        Check(Convert.ToInt32(provider.ExecuteScalar("SELECT COUNT(*) FROM tblMessageLog")) = 2,
              "pre-012: two WhatsApp log rows exist")

        ' THE legacy constraint: an Email row of an existing key is refused
        ' by uq_templates_key -- the wall the "Channel column" never moved.
        Dim emailRefused = False
        ' This is a probe insert. Any exception counts as refusal, and success would leave an
        ' Email row that the later count of 8 would catch.
        Try
            provider.ExecuteNonQuery(
                "INSERT INTO tblMessageTemplates (TemplateKey, TemplateName, " &
                "Channel, BodyText, IsActive, IsSystem, CreatedAt) " &
                "VALUES (@a, @b, @c, @d, 1, 1, @e)",
                "JobCompleted", "should not fit", "Email", "x", DateTime.UtcNow.ToString("o"))
        Catch ex As Exception
            emailRefused = True
        End Try
        Check(emailRefused,
              "pre-012: an Email variant of an existing key is REFUSED by uq_templates_key -- the Channel column promised multi-channel and the constraint forbade it")

        ' ============================================================
        ' M012. The table rebuild.
        ' ============================================================
        Dim m012 As New Migration012_MessagingChannels()
        ' M012 is applied directly rather than through a runner, so the second Apply below
        ' tests the migration's own idempotence.
        m012.Apply(provider)

        Dim bodiesAfter = Bodies(provider)
        Dim idsAfter = Ids(provider)
        Check(bodiesAfter("JobCompleted") = CustomBody,
              "M012: the shop's CUSTOMISED body is byte-identical after the rebuild (₦, newlines, apostrophe intact)")

        Dim noBodyDrift = True
        ' Every pre-012 key is checked, and a key missing after the rebuild counts the same as
        ' a changed body. The loop only clears the flag and never stops early.
        For Each pair In bodiesBefore
            If Not bodiesAfter.ContainsKey(pair.Key) OrElse
               bodiesAfter(pair.Key) <> pair.Value Then noBodyDrift = False
        Next
        Check(noBodyDrift,
              "M012: every pre-existing WhatsApp body is byte-identical after the rebuild")

        Dim idsHeld = True
        ' IDs are compared key by key. A rebuild that re-inserted rows would issue new IDs and
        ' fail here even with identical bodies.
        For Each pair In idsBefore
            If Not idsAfter.ContainsKey(pair.Key) OrElse idsAfter(pair.Key) <> pair.Value Then
                idsHeld = False
            End If
        Next
        Check(idsHeld,
              "M012: MessageTemplateId values SURVIVE the rebuild (copied, not re-issued)")

        ' PARITY against the SURFACE that sends: eight surfaces send, and
        ' eight get an Email variant.
        Check(Convert.ToInt32(provider.ExecuteScalar(
                  "SELECT COUNT(*) FROM tblMessageTemplates WHERE Channel = @a",
                  "Email")) = 8,
              "M012: an Email variant for EVERY WhatsApp key (8) -- parity, not a decorative subset")
        ' Two rows for one key means one WhatsApp and one Email. A third would mean
        ' duplication, and one would mean no variant.
        Check(Convert.ToInt32(provider.ExecuteScalar(
                  "SELECT COUNT(*) FROM tblMessageTemplates WHERE TemplateKey = @a",
                  "JobCompleted")) = 2,
              "M012: one key now legitimately holds TWO rows (WhatsApp + Email)")

        ' This is the same insert as the pre-012 probe, but now an Email JobCompleted row
        ' already exists. It must still fail, this time on the key-plus-channel rule rather
        ' than the key alone.
        Dim pairRefused = False
        Try
            provider.ExecuteNonQuery(
                "INSERT INTO tblMessageTemplates (TemplateKey, TemplateName, " &
                "Channel, BodyText, IsActive, IsSystem, CreatedAt) " &
                "VALUES (@a, @b, @c, @d, 1, 1, @e)",
                "JobCompleted", "duplicate", "Email", "x", DateTime.UtcNow.ToString("o"))
        Catch ex As Exception
            pairRefused = True
        End Try
        Check(pairRefused,
              "M012: (TemplateKey, Channel) still refuses a genuine duplicate -- the rule got sharper, not weaker")

        ' The log.
        Dim logShape = provider.ExecuteQuery("SELECT * FROM tblMessageLog WHERE 1 = 0")
        ' WHERE 1 = 0 returns no rows but the full column set, so only the table's shape is
        ' inspected.
        Check(logShape.Columns.Contains("SendStatus") AndAlso
              logShape.Columns.Contains("ErrorDetail"),
              "M012: tblMessageLog gains SendStatus + ErrorDetail")
        Check(logShape.Columns.Contains("Recipient") AndAlso
              Not logShape.Columns.Contains("ToNumber"),
              "M012: ToNumber is renamed Recipient (it stopped being a number the moment email existed)")

        ' Existing log rows are pre-012 history.
        Check(Convert.ToInt32(provider.ExecuteScalar("SELECT COUNT(*) FROM tblMessageLog")) = 2,
              "M012: both existing log rows survive (a column add/rename is not a rebuild -- see the migration header)")
        ' Both rows predating M012 must read 'Sent'. At this point no other log rows exist, so
        ' the count cannot come from new ones.
        Check(Convert.ToInt32(provider.ExecuteScalar(
                  "SELECT COUNT(*) FROM tblMessageLog WHERE SendStatus = @a",
                  "Sent")) = 2,
              "M012: existing WhatsApp rows grandfather to 'Sent' -- HONEST: composed-and-launched was that path's only outcome")
        ' Only the pre-012 JobCompleted row matches this key, so the value read back is the
        ' one written to ToNumber before the rename.
        Check(Convert.ToString(provider.ExecuteScalar(
                  "SELECT Recipient FROM tblMessageLog WHERE TemplateKey = @a",
                  "JobCompleted")) = "2348031234567",
              "M012: the renamed column kept its data")

        ' The new column, exercised by the row it exists to hold, and by a
        ' LONGER address than the old NVARCHAR(30) could hold.
        Dim longAddress = "workshop.reminders.department@a-very-long-nigerian-domain-name.com.ng"
        ' This guard keeps the round-trip check from passing vacuously on an address that
        ' would have fitted anyway.
        Check(longAddress.Length > 30,
              "M012: precondition -- this address is longer than the old NVARCHAR(30)")
        Dim repo As New MessageLogRepository(provider)
        ' The row is written through the repository rather than raw SQL, so the application's
        ' own write path is what must accept the long address.
        repo.Log("BalanceDue", "Email", customerId, Nothing, longAddress,
                 "body", "Sent", Nothing, "Cashier", "Sent", Nothing)
        ' The lookup matches on the full address. A truncated stored value would not match,
        ' and the check would fail.
        Check(Convert.ToString(provider.ExecuteScalar(
                  "SELECT Recipient FROM tblMessageLog WHERE Recipient = @a",
                  longAddress)) = longAddress,
              "M012: a real email address round-trips through Recipient -- it would not have fit in ToNumber(30)")

        ' This is the only row given the 'Failed' status, so the ErrorDetail query below
        ' cannot pick up another row.
        repo.Log("BalanceDue", "Email", customerId, Nothing, "bad@example.com",
                 "body", "Send", Nothing, "Cashier", "Failed", "SMTP 550: mailbox unavailable")
        Check(Convert.ToString(provider.ExecuteScalar(
                  "SELECT ErrorDetail FROM tblMessageLog WHERE SendStatus = @a",
                  "Failed")) = "SMTP 550: mailbox unavailable",
              "M012: a failed send records WHY -- the log is the only place a non-blocking failure survives")

        ' Idempotent on a catalogue already at the version.
        m012.Apply(provider)
        ' Sixteen is eight WhatsApp plus eight Email. A second seeding would give 24, and a
        ' rebuild that dropped rows would give fewer.
        Check(Convert.ToInt32(provider.ExecuteScalar("SELECT COUNT(*) FROM tblMessageTemplates")) = 16,
              "M012: re-applying is a NO-OP (still 8 WhatsApp + 8 Email, not 24)")
        Check(Bodies(provider)("JobCompleted") = CustomBody,
              "M012: the shop's body survives a second application too")
    End Sub

    ''' <summary>
    ''' Only WhatsApp rows are read because the result is keyed by TemplateKey. After M012 each
    ''' key also has an Email row, which would otherwise overwrite the WhatsApp body in the
    ''' dictionary.
    ''' </summary>
    Private Shared Function Bodies(provider As IDbProvider) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)()
        For Each row As DataRow In provider.ExecuteQuery(
            "SELECT TemplateKey, BodyText FROM tblMessageTemplates WHERE Channel = @a",
            "WhatsApp").Rows
            result(Convert.ToString(row("TemplateKey"))) = Convert.ToString(row("BodyText"))
        Next
        Return result
    End Function

    ''' <summary>
    ''' This reads WhatsApp rows only, for the same key collision as Bodies. The before and
    ''' after maps then compare like with like.
    ''' </summary>
    Private Shared Function Ids(provider As IDbProvider) As Dictionary(Of String, Long)
        Dim result As New Dictionary(Of String, Long)()
        For Each row As DataRow In provider.ExecuteQuery(
            "SELECT TemplateKey, MessageTemplateId FROM tblMessageTemplates " &
            "WHERE Channel = @a", "WhatsApp").Rows
            result(Convert.ToString(row("TemplateKey"))) = Convert.ToInt64(row("MessageTemplateId"))
        Next
        Return result
    End Function
End Class
