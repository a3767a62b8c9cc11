Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Messaging channels [A10.4]: Email alongside WhatsApp.
'''
'''   - tblMessageTemplates: the UNIQUE(TemplateKey) constraint is retargeted to
'''     UNIQUE(TemplateKey, Channel) so a template can exist once per channel.
'''     SQLite cannot drop a constraint in place, so the table is rebuilt:
'''     create tblMessageTemplates_new with the new constraint, copy the rows,
'''     drop, rename. This runs inside RunInTransaction, and the rebuild checks
'''     the row count and each row's BodyText hash after the copy, throwing on
'''     any mismatch. On MSSQL the existing constraint is dropped and the new
'''     one added in place.
'''
'''   - tblMessageLog: gains SendStatus NVARCHAR(20) NOT NULL DEFAULT 'Sent'
'''     and a nullable ErrorDetail column. ToNumber is renamed to Recipient
'''     (SQLite RENAME COLUMN / MSSQL sp_rename). Existing rows are preserved.
'''
'''   - tblMessageTemplates seed: eight Email body variants under the same
'''     TemplateKey alongside the existing rows. INSERT-if-missing per
'''     (TemplateKey, Channel). No template body text is rewritten.
''' </summary>
Public Class Migration012_MessagingChannels
    Implements IMigration

    ''' <summary>
    ''' Lets each message template exist once per channel and adds Email versions, in three steps
    ''' Apply runs in order: widen the templates unique key, extend the message log, then seed. On
    ''' SQLite the key change rebuilds the table inside one transaction and compares per-row
    ''' BodyText hashes taken before and after, so any lost or altered row rolls the whole rebuild
    ''' back. Every step checks the current schema or rows first, so a rerun changes only what is
    ''' missing. Each EmailTemplates entry is {TemplateKey, TemplateName, BodyText}, read by index
    ''' in SeedEmailTemplates; the brace placeholders are stored as plain text.
    ''' </summary>
    Private Shared ReadOnly EmailTemplates As String()() = {
        New String() {"EstimateApproval", "Estimate for approval (email)",
                      "Dear {CustomerName}," & vbCrLf & vbCrLf &
                      "Your estimate for {VehicleDesc} ({PlateNumber}) on job {JobCardNumber} totals {EstimateTotal}." & vbCrLf &
                      "Please reply to approve, or call us to discuss." & vbCrLf & vbCrLf &
                      "{WorkshopName}"},
        New String() {"ApprovalReminder", "Approval reminder (email)",
                      "Dear {CustomerName}," & vbCrLf & vbCrLf &
                      "A gentle reminder to approve estimate {JobCardNumber} ({EstimateTotal}) for {PlateNumber}," & vbCrLf &
                      "so we can begin work." & vbCrLf & vbCrLf &
                      "{WorkshopName}"},
        New String() {"JobStarted", "Job started (email)",
                      "Dear {CustomerName}," & vbCrLf & vbCrLf &
                      "Work has started on your {VehicleDesc} ({PlateNumber}), job {JobCardNumber}." & vbCrLf &
                      "Expected completion: {ExpectedDate}." & vbCrLf & vbCrLf &
                      "{WorkshopName}"},
        New String() {"PartsNeeded", "Parts needed (email)",
                      "Dear {CustomerName}," & vbCrLf & vbCrLf &
                      "Your {PlateNumber} needs parts before we can proceed on job {JobCardNumber}." & vbCrLf &
                      "Please call us on {WorkshopPhone} so we can advise." & vbCrLf & vbCrLf &
                      "{WorkshopName}"},
        New String() {"JobCompleted", "Job completed / ready (email)",
                      "Dear {CustomerName}," & vbCrLf & vbCrLf &
                      "Your {VehicleDesc} ({PlateNumber}) is ready for collection." & vbCrLf &
                      "Job {JobCardNumber}. Total: {InvoiceTotal}." & vbCrLf & vbCrLf &
                      "{WorkshopName}"},
        New String() {"PaymentReceived", "Payment receipt (email)",
                      "Dear {CustomerName}," & vbCrLf & vbCrLf &
                      "We have received {AmountPaid} for job {JobCardNumber}." & vbCrLf &
                      "Balance outstanding: {BalanceDue}." & vbCrLf & vbCrLf &
                      "Thank you." & vbCrLf &
                      "{WorkshopName}"},
        New String() {"BalanceDue", "Balance due reminder (email)",
                      "Dear {CustomerName}," & vbCrLf & vbCrLf &
                      "Your balance on job {JobCardNumber} is {BalanceDue}." & vbCrLf &
                      "Kindly complete payment at your convenience." & vbCrLf & vbCrLf &
                      "{WorkshopName}"},
        New String() {"ServiceReminder", "Next-service reminder (email)",
                      "Dear {CustomerName}," & vbCrLf & vbCrLf &
                      "Your {VehicleDesc} ({PlateNumber}) is due for service." & vbCrLf &
                      "Book with us on {WorkshopPhone}." & vbCrLf & vbCrLf &
                      "{WorkshopName}"}
    }

    ''' <summary>
    ''' Constant version number for this step; the sibling steps in this set return 13 to 16.
    ''' </summary>
    Public ReadOnly Property Version As Integer Implements IMigration.Version
        Get
            Return 12
        End Get
    End Property

    Public ReadOnly Property Description As String Implements IMigration.Description
        Get
            Return "Messaging channels [A10.4]: templates unique (TemplateKey, Channel) via " &
                   "§28 rebuild (verified row-count + body-hash; pre-migration backup " &
                   "taken by MigrationRunner), log SendStatus/ErrorDetail, ToNumber -> " &
                   "Recipient(200), seed Email variants"
        End Get
    End Property

    ''' <summary>
    ''' <para>
    ''' Apply order:
    ''' <list type="number">
    ''' <item>Retarget tblMessageTemplates' UNIQUE constraint to (TemplateKey, Channel).</item>
    ''' <item>Extend tblMessageLog (SendStatus, ErrorDetail, Recipient).</item>
    ''' <item>Seed Email template variants.</item>
    ''' </list>
    ''' </para>
    ''' </summary>
    Public Sub Apply(provider As IDbProvider) Implements IMigration.Apply
        ' Any provider name other than SQLite, in any letter case, takes the SQL Server statements
        ' below (sys.key_constraints, sp_rename).
        Dim isSqlite = String.Equals(provider.ProviderName, "SQLite", StringComparison.OrdinalIgnoreCase)
        ' Order matters: the Email seed inserts rows whose TemplateKey already exists on another
        ' channel, which the old UNIQUE(TemplateKey) key would reject, so the key is retargeted
        ' first. ExtendMessageLog works on a different table and does not depend on the other two
        ' steps.
        RetargetTemplateUnique(provider, isSqlite)
        ExtendMessageLog(provider, isSqlite)
        SeedEmailTemplates(provider)
    End Sub

    ''' <summary>
    ''' The unique key was (TemplateKey) — a template existed once regardless of
    ''' channel. The new key is (TemplateKey, Channel) so a template can exist
    ''' once on WhatsApp AND once on Email.
    ''' </summary>
    Private Shared Sub RetargetTemplateUnique(provider As IDbProvider, isSqlite As Boolean)
        ' Each SQL Server statement has its own existence check on the named constraint, so a
        ' rerun after either one has run skips it.
        If Not isSqlite Then
            provider.ExecuteNonQuery(
                "IF EXISTS (SELECT 1 FROM sys.key_constraints WHERE name = 'uq_templates_key') " &
                "ALTER TABLE tblMessageTemplates DROP CONSTRAINT uq_templates_key", New Object() {})
            provider.ExecuteNonQuery(
                "IF NOT EXISTS (SELECT 1 FROM sys.key_constraints WHERE name = 'uq_templates_key_channel') " &
                "ALTER TABLE tblMessageTemplates ADD CONSTRAINT uq_templates_key_channel UNIQUE (TemplateKey, Channel)",
                New Object() {})
            Return
        End If

        ' SQLite cannot drop a constraint in place, so the table is rebuilt
        ' with the new constraint and the copy is verified (row count +
        ' body-text hash) before the transaction completes.
        Dim sql As String = Convert.ToString(provider.ExecuteScalar(
            "SELECT sql FROM sqlite_master WHERE type = 'table' AND name = 'tblMessageTemplates'",
            New Object() {}))
        ' Ensure-on-rerun: skip if the (TemplateKey, Channel) constraint is
        ' already present.
        If sql IsNot Nothing AndAlso sql.IndexOf("uq_templates_key_channel", StringComparison.OrdinalIgnoreCase) >= 0 Then Return

        ' The body-hash snapshot is taken before the rebuild transaction starts.
        Dim identityPk As String = DirectCast(provider, DbProviderBase).IdentityPkType
        ' Reaching here means the stored CREATE TABLE text of tblMessageTemplates does not mention
        ' uq_templates_key_channel. The identity and long-text type strings come from
        ' DbProviderBase, so the rebuilt table uses the provider's own column types; DirectCast
        ' throws InvalidCastException if the provider does not derive from it.
        Dim textMax As String = DirectCast(provider, DbProviderBase).TextMaxType
        ' Baseline read through the provider's own query path, before the transaction opens. For
        ' example, templates with ids 1 to 8 give eight id-to-hash entries, and after the rebuild
        ' the same eight ids must map to the same hash strings.
        Dim templateBodyHashes = BodyHashes(provider)
        ' All rebuild statements run on the conn and tx handed to this lambda, so create, copy,
        ' drop and rename commit or roll back as one unit.
        provider.RunInTransaction(
            Sub(conn As IDbConnection, tx As IDbTransaction)
                ' The new constraint — (TemplateKey, Channel) — is built into the
                ' new table before the copy.
                Exec(provider, conn, tx, "CREATE TABLE tblMessageTemplates_new (" &
                    " MessageTemplateId " & identityPk & "," &
                    " TemplateKey NVARCHAR(40) NOT NULL," &
                    " TemplateName NVARCHAR(120) NOT NULL," &
                    " Channel NVARCHAR(20) NOT NULL," &
                    " BodyText " & textMax & " NOT NULL," &
                    " IsActive BIT NOT NULL DEFAULT 1," &
                    " IsSystem BIT NOT NULL DEFAULT 0," &
                    " CreatedAt NVARCHAR(40) NOT NULL," &
                    " UpdatedAt NVARCHAR(40) NULL," &
                    " CONSTRAINT uq_templates_key_channel UNIQUE (TemplateKey, Channel)" &
                    ")")
                ' MessageTemplateId is copied explicitly so every row keeps its id; the post-check
                ' looks rows up by id and would report them missing otherwise. The copy cannot
                ' break the new key, because rows unique on TemplateKey alone are also unique on
                ' (TemplateKey, Channel).
                Exec(provider, conn, tx,
                    "INSERT INTO tblMessageTemplates_new (" &
                    "MessageTemplateId, TemplateKey, TemplateName, Channel, BodyText, IsActive, IsSystem, CreatedAt, UpdatedAt)" & " " &
                    "SELECT MessageTemplateId, TemplateKey, TemplateName, Channel, BodyText, IsActive, IsSystem, CreatedAt, UpdatedAt" & " " &
                    "FROM tblMessageTemplates")
                ' The old table is dropped before the rename because the name tblMessageTemplates
                ' must be free for the new table to take it.
                Exec(provider, conn, tx, "DROP TABLE tblMessageTemplates")
                Exec(provider, conn, tx, "ALTER TABLE tblMessageTemplates_new RENAME TO tblMessageTemplates")
                ' Post-verify within the same transaction: every template row
                ' survives the rebuild, and each row's BodyText hash matches its
                ' pre-rebuild value. Throwing here aborts the transaction.
                Dim postHashes = BodyHashes(provider, conn, tx)
                ' The count check catches lost or extra rows in one step; eight rows before and
                ' seven after produces a message reading 8 -> 7.
                If postHashes.Count <> templateBodyHashes.Count Then
                    Throw New InvalidOperationException(
                        "Migration012 ABORTED: template row count changed during rebuild (" _
                        & templateBodyHashes.Count & " -> " & postHashes.Count _
                        & "). The database is unchanged; restore is not required.")
                End If
                ' Equal counts with a different id set still fail here, because each snapshot id
                ' must be found after the rebuild.
                For Each kvp In templateBodyHashes
                    Dim after As String = Nothing
                    If Not postHashes.TryGetValue(kvp.Key, after) Then
                        Throw New InvalidOperationException(
                            "Migration012 ABORTED: template #" & kvp.Key &
                            " missing after rebuild. Rolled back.")
                    End If
                    ' Any change to a body's characters gives a different digest string, so an
                    ' altered row throws here.
                    If after <> kvp.Value Then
                        Throw New InvalidOperationException(
                            "Migration012 ABORTED: template #" & kvp.Key &
                            " body changed during rebuild (hash mismatch). Rolled back.")
                    End If
                Next
            End Sub)
    End Sub

    ''' <summary>
    ''' SendStatus records how each send went. ErrorDetail carries the failure
    ''' text. ToNumber is renamed to Recipient to reflect that it holds an email
    ''' address or a WhatsApp number, not necessarily a phone number.
    ''' </summary>
    Private Shared Sub ExtendMessageLog(provider As IDbProvider, isSqlite As Boolean)
        ' A query that returns no rows still fills the DataTable's columns from the result schema,
        ' so column presence is read without loading any log data.
        Dim probe = provider.ExecuteQuery("SELECT * FROM tblMessageLog WHERE 1 = 0")
        ' The DEFAULT is what lets a NOT NULL column be added to a table that already holds rows
        ' (SQLite refuses otherwise); every existing log row becomes Sent.
        If Not probe.Columns.Contains("SendStatus") Then
            provider.ExecuteNonQuery(
                "ALTER TABLE tblMessageLog ADD SendStatus NVARCHAR(20) NOT NULL DEFAULT 'Sent'",
                New Object() {})
        End If
        If Not probe.Columns.Contains("ErrorDetail") Then
            Dim textMax As String = DirectCast(provider, DbProviderBase).TextMaxType
            ' Nullable: rows that were sent successfully carry no error detail.
            provider.ExecuteNonQuery(
                "ALTER TABLE tblMessageLog ADD ErrorDetail " & textMax & " NULL",
                New Object() {})
        End If
        ' The schema is read again after the adds. The rename runs only when ToNumber exists and
        ' Recipient does not, so a rerun, or a table that already has Recipient, is left alone.
        Dim afterAdds = provider.ExecuteQuery("SELECT * FROM tblMessageLog WHERE 1 = 0")
        If afterAdds.Columns.Contains("ToNumber") AndAlso Not afterAdds.Columns.Contains("Recipient") Then
            If isSqlite Then
                ' RENAME COLUMN preserves rows and the column type.
                provider.ExecuteNonQuery(
                    "ALTER TABLE tblMessageLog RENAME COLUMN ToNumber TO Recipient",
                    New Object() {})
            Else
                ' On SQL Server the renamed column is then redefined as NVARCHAR(200) NULL; the
                ' SQLite branch keeps whatever type ToNumber had.
                provider.ExecuteNonQuery(
                    "EXEC sp_rename 'tblMessageLog.ToNumber', 'Recipient', 'COLUMN'",
                    New Object() {})
                provider.ExecuteNonQuery(
                    "ALTER TABLE tblMessageLog ALTER COLUMN Recipient NVARCHAR(200) NULL",
                    New Object() {})
            End If
        End If
    End Sub

    ''' <summary>
    ''' Seed eight Email body variants under the same TemplateKey alongside the
    ''' existing rows. Idempotent INSERT-if-missing per (TemplateKey, Channel).
    ''' No template body text is rewritten.
    ''' </summary>
    Private Shared Sub SeedEmailTemplates(provider As IDbProvider)
        ' One UTC timestamp in round-trip ISO 8601 form is shared by every row seeded in this
        ' call.
        Dim timestamp As String = DateTime.UtcNow.ToString("o")
        For Each row In EmailTemplates
            ' The check is per key on the Email channel only. A key that exists on another channel
            ' still gets its Email row, and a key that already has an Email row, seeded or
            ' owner-made, keeps that row untouched.
            Dim existing As Integer = Convert.ToInt32(
                provider.ExecuteScalar(
                    "SELECT COUNT(*) FROM tblMessageTemplates WHERE TemplateKey = @a AND Channel = @b",
                    New Object() {row(0), "Email"}))
            If existing = 0 Then
                ' Seeded rows are marked IsSystem = 1 and active; MessageTemplateId comes from the
                ' identity column and UpdatedAt stays NULL.
                provider.ExecuteNonQuery(
                    "INSERT INTO tblMessageTemplates (TemplateKey, TemplateName, Channel, BodyText, IsActive, IsSystem, CreatedAt) " &
                    "VALUES (@a, @b, @c, @d, 1, 1, @e)",
                    New Object() {row(0), row(1), "Email", row(2), timestamp})
            End If
        Next
    End Sub

    ''' <summary>
    ''' Per-row MessageTemplateId -> hash of BodyText (SHA-256 hex of UTF-8 bytes).
    ''' Snapshotted before the rebuild and re-verified after. When reading on a
    ''' given connection, the data is materialized first (DataTable.Load) so the
    ''' reader is closed.
    ''' </summary>
    Private Shared Function BodyHashes(provider As IDbProvider,
                                       Optional conn As IDbConnection = Nothing,
                                       Optional tx As IDbTransaction = Nothing) As Dictionary(Of Long, String)
        ' The map is keyed by template id, so each row adds one entry and the entry count equals
        ' the table's row count.
        Dim map As New Dictionary(Of Long, String)()
        Dim sql As String = "SELECT MessageTemplateId, BodyText FROM tblMessageTemplates"
        Dim table As DataTable
        ' Without a connection the read goes through ExecuteQuery, outside the rebuild. With one,
        ' it runs on the transaction's connection so it sees the uncommitted rebuilt table.
        If conn Is Nothing Then
            table = provider.ExecuteQuery(sql)
        Else
            table = New DataTable()
            Using cmd As IDbCommand = provider.CreateCommand(conn, sql)
                ' A command on a connection with a pending local transaction must carry that
                ' transaction, or both Microsoft.Data.Sqlite and SqlClient refuse to execute it.
                cmd.Transaction = tx
                Using reader As IDataReader = cmd.ExecuteReader()
                    table.Load(reader)
                End Using
            End Using
        End If
        For Each row As DataRow In table.Rows
            ' Convert.ToInt64 gives the same key type whichever integer type the provider returns,
            ' so ids from before and after the rebuild compare equal.
            map(Convert.ToInt64(row("MessageTemplateId"))) = HashOf(Convert.ToString(row("BodyText")))
        Next
        Return map
    End Function

    ''' <summary>
    ''' Null bodies hash as the empty string. Text is encoded as UTF-8 without a byte-order mark,
    ''' and BitConverter.ToString renders the 32-byte digest as uppercase hex pairs joined by
    ''' hyphens; only equality between two results is used.
    ''' </summary>
    Private Shared Function HashOf(s As String) As String
        Using sha As SHA256 = SHA256.Create()
            Return BitConverter.ToString(sha.ComputeHash(New UTF8Encoding(False).GetBytes(If(s, ""))))
        End Using
    End Function

    ''' <summary>
    ''' Runs one parameterless statement on the given connection, attaching tx for the same reason
    ''' as in BodyHashes.
    ''' </summary>
    Private Shared Sub Exec(provider As IDbProvider, conn As IDbConnection, tx As IDbTransaction, sql As String)
        Using cmd As IDbCommand = provider.CreateCommand(conn, sql)
            cmd.Transaction = tx
            cmd.ExecuteNonQuery()
        End Using
    End Sub

End Class
