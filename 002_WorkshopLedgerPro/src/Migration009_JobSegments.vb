''' <summary>
''' Job Segments (A-7). Adds the tblJobSegments table (a distinct "chapter"
''' subdivision of a job — Repair / Service / Fabrication etc. — recorded against
''' JobCardId), then ADDs a nullable JobSegmentId column to tblEstimateLines,
''' tblInvoiceLines and tblStockIssues so a confirmed detail row can be attributed
''' to the chapter it belongs to. A live invoice, once posted, can span MULTIPLE
''' chapters — so the column lives on the CONFIRMED detail rows (invoice lines,
''' stock issued) and NOT on the one-at-a-time intake/arrival capture (estimate
''' lines carry it for parity — an estimate is a plan for one chapter).
''' </summary>
''' <remarks>
''' Backfill: each EXISTING tblJobCards row gets ONE segment with SegmentNumber=1
''' (Title = the job's JobCategory when present, else 'General'; JobCategory = the
''' job's JobCategory or NULL; AssignedTechnician = the job's technician; Description
''' = the job's CustomerComplaint). SegmentStatus is derived from the job's live
''' CurrentStatus via an inline map — 'Closed' / 'Delivered' -> 'Completed',
''' 'Cancelled' -> 'Cancelled' (with the "Migrated: job was cancelled" reason),
''' anything else -> 'InProgress'. DateCompleted is set only for a Completed/Cancelled
''' chapter (the job's DateClosed, else its DateOpened). The backfill INSERT is plain
''' parameterised DML — NO DDL.
''' </remarks>
Public Class Migration009_JobSegments
    Implements IMigration

    ''' <summary>
    ''' Version 9. The backfill reads tblJobCards and tblTechnicians as they stand when this
    ''' migration runs.
    ''' </summary>
    Public ReadOnly Property Version As Integer Implements IMigration.Version
        Get
            Return 9
        End Get
    End Property

    Public ReadOnly Property Description As String Implements IMigration.Description
        Get
            Return "Job Segments (tblJobSegments + line/issue attribution columns + backfill) [A-7]"
        End Get
    End Property

    ''' <summary>
    ''' Apply runs in a fixed order: the segment table and its index, then the three attribution
    ''' columns, then the backfill, which needs tblJobSegments to exist. The foreign keys also
    ''' require tblJobCards and tblTechnicians to be present already.
    ''' </summary>
    Public Sub Apply(provider As IDbProvider) Implements IMigration.Apply
        ' This is the same provider-specific identity column, used here as JobSegmentId.
        Dim pk As String = provider.IdentityPkType

        ' ---- 1. The segment (chapter) table -----------------------------------
        ' UNIQUE(JobCardId, SegmentNumber): a job's chapters number 1..N and each
        ' number is held once. SegmentStatus is open-vocabulary (Open/InProgress/
        ' OnHold/Completed/Cancelled) so the list can grow without a migration.
        provider.ExecuteNonQuery(
            "CREATE TABLE tblJobSegments (" &
            " JobSegmentId " & pk & ", " &
            " JobCardId BIGINT NOT NULL, " &
            " SegmentNumber INT NOT NULL, " &
            " Title NVARCHAR(120) NOT NULL, " &
            " JobCategory NVARCHAR(40) NULL, " &
            " Description " & provider.TextMaxType & " NULL, " &
            " AssignedTechnicianId BIGINT NULL, " &
            " AssignedTechnicianName NVARCHAR(200) NULL, " &
            " SegmentStatus NVARCHAR(20) NOT NULL, " &
            " DateOpened NVARCHAR(40) NOT NULL, " &
            " DateCompleted NVARCHAR(40) NULL, " &
            " CancelReason NVARCHAR(400) NULL, " &
            " Notes " & provider.TextMaxType & " NULL, " &
            " CreatedAt NVARCHAR(40) NOT NULL, " &
            " UpdatedAt NVARCHAR(40) NULL, " &
            " CONSTRAINT uq_jobsegments_job_seq UNIQUE (JobCardId, SegmentNumber), " &
            " CONSTRAINT fk_jobsegments_jobcard FOREIGN KEY (JobCardId) REFERENCES tblJobCards(JobCardId), " &
            " CONSTRAINT fk_jobsegments_technician FOREIGN KEY (AssignedTechnicianId) REFERENCES tblTechnicians(TechnicianId))")
        ' This index supports reading all chapters of one job.
        provider.ExecuteNonQuery("CREATE INDEX ix_jobsegments_job ON tblJobSegments (JobCardId)")

        ' ---- 2. Attribution columns on the CONFIRMED detail rows --------------
        ' Nullable, constraint-free — a segment id is a plain reference, no live
        ' object. CREATE-first would be wrong here: these tables already hold rows;
        ' a nullable ADD is safe for every existing row (new column reads as NULL).
        provider.ExecuteNonQuery("ALTER TABLE tblEstimateLines ADD JobSegmentId BIGINT NULL")
        ' After these ADDs, every existing estimate line, invoice line and stock issue has a
        ' NULL JobSegmentId; the backfill below does not attribute them to the new chapter 1.
        provider.ExecuteNonQuery("ALTER TABLE tblInvoiceLines ADD JobSegmentId BIGINT NULL")
        provider.ExecuteNonQuery("ALTER TABLE tblStockIssues ADD JobSegmentId BIGINT NULL")

        ' ---- 3. Backfill one Seg_1 segment per EXISTING job -------------------
        Backfill(provider)
    End Sub

    ''' <summary>
    ''' Reads every job once and inserts exactly one chapter per job with SegmentNumber 1.
    ''' Nothing checks for an existing segment, so running this where a job already has chapter
    ''' 1 breaks the UNIQUE(JobCardId, SegmentNumber) rule and the insert fails. The LEFT JOIN
    ''' keeps jobs that have no technician, or a technician id matching no row, and gives them a
    ''' NULL TechName.
    ''' </summary>
    Private Shared Sub Backfill(provider As IDbProvider)
        ' One UTC timestamp serves as CreatedAt for every segment and as the fallback for
        ' DateOpened.
        Dim utcNow As String = DateTime.UtcNow.ToString("o")
        ' The AS aliases fix the column names used by the RowMap lookups below.
        Dim res As DataTable = provider.ExecuteQuery(
            "SELECT j.JobCardId AS JobCardId, j.JobCategory AS JobCategory, " &
            "j.AssignedTechnicianId AS AssignedTechnicianId, " &
            "j.CustomerComplaint AS CustomerComplaint, j.CurrentStatus AS CurrentStatus, " &
            "j.DateOpened AS DateOpened, j.DateClosed AS DateClosed, " &
            "t.FullName AS TechName " &
            "FROM tblJobCards j LEFT JOIN tblTechnicians t ON t.TechnicianId = j.AssignedTechnicianId")

        ' Each Seg_1 takes its segment status from the live job status.
        For Each r As DataRow In res.Rows
            ' A NULL status reaches MapStatus as Nothing, matches no case and becomes
            ' InProgress.
            Dim jobStatus As String = MapStatus(RowMap.GetString(r, "CurrentStatus"))
            Dim jobCategory As String = RowMap.GetString(r, "JobCategory")
            ' Title is NOT NULL, so a NULL, empty or whitespace category gives 'General'; for
            ' example, JobCategory '  ' yields Title 'General' and a NULL JobCategory column.
            Dim title As String = If(String.IsNullOrWhiteSpace(jobCategory), "General", jobCategory)
            Dim dateOpened As String = RowMap.GetString(r, "DateOpened")
            ' DateOpened is NOT NULL in the new table, so a job without an opening date gets
            ' the migration time.
            If String.IsNullOrEmpty(dateOpened) Then dateOpened = utcNow

            ' DateCompleted only for a terminal chapter (Completed / Cancelled).
            Dim isTerminal As Boolean = (jobStatus = "Completed") OrElse (jobStatus = "Cancelled")
            Dim dateClosed As String = RowMap.GetString(r, "DateClosed")
            ' Terminal chapters take DateClosed and fall back to DateOpened. For example, a
            ' Delivered job with no DateClosed gets DateCompleted equal to its DateOpened,
            ' which may itself be the fallback. An InProgress job gets NULL even if DateClosed
            ' is set.
            Dim completedVal As Object =
                If(isTerminal, If(Not String.IsNullOrEmpty(dateClosed), CType(dateClosed, Object), CType(dateOpened, Object)), CType(DBNull.Value, Object))
            ' Only a Cancelled chapter gets a CancelReason; Completed and InProgress rows
            ' store NULL.
            Dim cancelReasonVal As Object =
                If(jobStatus = "Cancelled", CType("Migrated: job was cancelled", Object), CType(DBNull.Value, Object))

            ' GetLong turns a NULL technician into 0, so the insert decides on NULL by testing
            ' r.IsNull on the column rather than comparing tech with 0.
            Dim tech As Long = RowMap.GetLong(r, "AssignedTechnicianId")
            Dim complaint As String = RowMap.GetString(r, "CustomerComplaint")

            ' Values bind to @a through @l in order. A blank category, an empty complaint and
            ' an empty technician name are written as NULL rather than empty text. Notes and
            ' UpdatedAt are left NULL.
            provider.ExecuteNonQuery(
                "INSERT INTO tblJobSegments (JobCardId, SegmentNumber, Title, JobCategory, Description, " &
                "AssignedTechnicianId, AssignedTechnicianName, SegmentStatus, DateOpened, DateCompleted, " &
                "CancelReason, CreatedAt) " &
                "VALUES (@a, @b, @c, @d, @e, @f, @g, @h, @i, @j, @k, @l)",
                RowMap.GetLong(r, "JobCardId"), 1, title,
                If(Not String.IsNullOrWhiteSpace(jobCategory), CType(jobCategory, Object), CType(DBNull.Value, Object)),
                If(Not String.IsNullOrEmpty(complaint), CType(complaint, Object), CType(DBNull.Value, Object)),
                If(Not r.IsNull("AssignedTechnicianId"), CType(tech, Object), CType(DBNull.Value, Object)),
                If(Not String.IsNullOrEmpty(RowMap.GetString(r, "TechName")), CType(RowMap.GetString(r, "TechName"), Object), CType(DBNull.Value, Object)),
                jobStatus, dateOpened, completedVal, cancelReasonVal, utcNow)
        Next
    End Sub

    ''' <summary>The job-status -> segment-status map: a settled job seeds a terminal
    ''' chapter; anything else seeds an open in-progress one.</summary>
    Private Shared Function MapStatus(jobStatus As String) As String
        ' Matching ignores case, so 'closed' or 'DELIVERED' also map to Completed.
        If String.Equals(jobStatus, "Closed", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(jobStatus, "Delivered", StringComparison.OrdinalIgnoreCase) Then
            Return "Completed"
        End If
        If String.Equals(jobStatus, "Cancelled", StringComparison.OrdinalIgnoreCase) Then
            Return "Cancelled"
        End If
        ' Any other status, including unrecognised values, seeds an open InProgress chapter.
        Return "InProgress"
    End Function
End Class
