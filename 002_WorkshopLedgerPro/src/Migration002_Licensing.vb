''' <summary>
''' Licensing tables (N-3, FR-09.x / FR-15). Three plain append tables — no UUIDs, no
''' soft-delete (no Status/IsDeleted columns), so nothing needs to be added by
''' InitialSchema.CreateIndexes. The signed licence package (tblAppLicence) is the raw
''' text blob produced by the dedicated license tool — this app only stores and validates
''' it offline (ADR 0001); it never parses the signature.
''' </summary>
Public Class Migration002_Licensing
    Implements IMigration

    ''' <summary>
    ''' Version 2 matches this class's second slot in MigrationCatalogue.All, which lists
    ''' migrations in ascending Version order; a new migration takes the next unused number
    ''' rather than reusing this one.
    ''' </summary>
    Public ReadOnly Property Version As Integer Implements IMigration.Version
        Get
            Return 2
        End Get
    End Property

    Public ReadOnly Property Description As String Implements IMigration.Description
        Get
            Return "Licensing tables (tblAppLicence, tblRegisteredWorkstations, tblLicenceEvents) [A-4]"
        End Get
    End Property

    ''' <summary>
    ''' Apply runs plain CREATE statements with no existence checks, so it expects a database
    ''' where none of these three tables exists yet; if one CREATE fails, the statements after
    ''' it are not reached. The UNIQUE constraint on LicenceNumber means a second package
    ''' carrying the same licence number cannot be stored as an extra row.
    ''' </summary>
    Public Sub Apply(provider As IDbProvider) Implements IMigration.Apply
        ' The provider supplies the identity primary-key definition, so one DDL text works
        ' across the supported database engines; each table here uses it as its first column.
        Dim pk As String = provider.IdentityPkType

        ' The single, co-located signed package. Stored whole — the signed string travels
        ' intact from the tool (PackageText in the real path; the bare licence JSON in the
        ' legacy-key fallback, see LicenceService.GenerateLicenceString).
        provider.ExecuteNonQuery(
            "CREATE TABLE tblAppLicence (" &
            " AppLicenceId " & pk & ", " &
            " LicenceNumber NVARCHAR(40) NOT NULL, " &
            " EditionCode NVARCHAR(30) NULL, " &
            " SignedPackageText " & provider.TextMaxType & " NOT NULL, " &
            " PackageFingerprint NVARCHAR(100) NULL, " &
            " ImportedAt NVARCHAR(40) NOT NULL, " &
            " ImportedByUserId BIGINT NULL, " &
            " ImportedByActorName NVARCHAR(200) NULL, " &
            " CreatedAt NVARCHAR(40) NOT NULL, " &
            " UpdatedAt NVARCHAR(40) NULL, " &
            " CONSTRAINT uq_applicence_number UNIQUE (LicenceNumber))")

        ' A workstation is identified by its fingerprint hash, which must be unique, while its
        ' display name may be NULL; IsActive defaults to 1, so an insert that omits it records
        ' an active machine.
        provider.ExecuteNonQuery(
            "CREATE TABLE tblRegisteredWorkstations (" &
            " WorkstationId " & pk & ", " &
            " WorkstationName NVARCHAR(100) NULL, " &
            " MachineFingerprintHash NVARCHAR(100) NOT NULL, " &
            " FirstSeenAt NVARCHAR(40) NOT NULL, " &
            " LastSeenAt NVARCHAR(40) NOT NULL, " &
            " IsActive BIT NOT NULL DEFAULT 1, " &
            " CreatedAt NVARCHAR(40) NOT NULL, " &
            " UpdatedAt NVARCHAR(40) NULL, " &
            " CONSTRAINT uq_workstations_fingerprint UNIQUE (MachineFingerprintHash))")

        ' Append-only audit trail of licence-lifecycle events.
        provider.ExecuteNonQuery(
            "CREATE TABLE tblLicenceEvents (" &
            " LicenceEventId " & pk & ", " &
            " EventAt NVARCHAR(40) NOT NULL, " &
            " EventType NVARCHAR(60) NOT NULL, " &
            " LicenceNumber NVARCHAR(40) NULL, " &
            " UserId BIGINT NULL, " &
            " ActorName NVARCHAR(200) NULL, " &
            " WorkstationName NVARCHAR(100) NULL, " &
            " Details " & provider.TextMaxType & " NULL, " &
            " CreatedAt NVARCHAR(40) NOT NULL)")
        ' Events are read by time, so EventAt is indexed; it is a text column, so ordering and
        ' range filters depend on every writer using one sortable timestamp format.
        provider.ExecuteNonQuery("CREATE INDEX ix_licenceevents_eventat ON tblLicenceEvents (EventAt)")
    End Sub
End Class
