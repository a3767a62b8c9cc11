''' <summary>
''' Save keys licence rows on LicenceNumber, while LoadText reads the row with the highest
''' AppLicenceId. Importing a different licence number therefore adds a row, and that row becomes
''' the one loaded.
''' </summary>
Public Class AppLicenceRepository
    Private ReadOnly _db As IDbProvider

    Public Sub New(provider As IDbProvider)
        _db = provider
    End Sub

    Public Function Exists() As Boolean
        ' True when any licence row exists, whatever its number.
        Return Convert.ToInt32(_db.ExecuteScalar("SELECT COUNT(*) FROM tblAppLicence")) > 0
    End Function

    ''' <summary>
    ''' Upsert the licence row keyed by LicenceNumber.
    ''' </summary>
    Public Sub Save(licenceNumber As String, editionCode As String, signedPackageText As String, packageFingerprint As String, importedByUserId As Long?, importedByActorName As String)
        Dim now = DateTime.UtcNow.ToString("o")
        ' Checks first, then writes. If the LicenceNumber already exists, its package, fingerprint
        ' and import details are replaced in place and its CreatedAt is kept. Otherwise a new row
        ' is inserted with ImportedAt and CreatedAt set to the same UTC time.
        If Convert.ToInt32(_db.ExecuteScalar("SELECT COUNT(*) FROM tblAppLicence WHERE LicenceNumber = @a", licenceNumber)) > 0 Then
            _db.ExecuteNonQuery("UPDATE tblAppLicence SET EditionCode = @a, SignedPackageText = @b, PackageFingerprint = @c, ImportedAt = @d, ImportedByUserId = @e, ImportedByActorName = @f, UpdatedAt = @g WHERE LicenceNumber = @h",
                If(editionCode, DirectCast(DBNull.Value, Object)), signedPackageText, If(packageFingerprint, DirectCast(DBNull.Value, Object)), now,
                If(importedByUserId.HasValue, CObj(importedByUserId.Value), DBNull.Value), If(importedByActorName, DirectCast(DBNull.Value, Object)), now, licenceNumber)
        Else
            _db.ExecuteNonQuery("INSERT INTO tblAppLicence (LicenceNumber, EditionCode, SignedPackageText, PackageFingerprint, ImportedAt, ImportedByUserId, ImportedByActorName, CreatedAt) VALUES (@a, @b, @c, @d, @e, @f, @g, @h)",
                licenceNumber, If(editionCode, DirectCast(DBNull.Value, Object)), signedPackageText, If(packageFingerprint, DirectCast(DBNull.Value, Object)), now,
                If(importedByUserId.HasValue, CObj(importedByUserId.Value), DBNull.Value), If(importedByActorName, DirectCast(DBNull.Value, Object)), now)
        End If
    End Sub

    ''' <summary>The package text of the most recently added licence row.</summary>
    Public Function LoadText() As String
        ' An empty table or a NULL package text yields an empty string, never Nothing.
        Dim value = _db.ExecuteScalar("SELECT SignedPackageText FROM tblAppLicence ORDER BY AppLicenceId DESC")
        If value Is Nothing OrElse Convert.IsDBNull(value) Then Return ""
        Return Convert.ToString(value)
    End Function
End Class

''' <summary>
''' Tracks machines by MachineFingerprintHash. Every update matches on the hash, so all rows sharing
''' a hash change together.
''' </summary>
Public Class WorkstationRepository
    Private ReadOnly _db As IDbProvider

    Public Sub New(provider As IDbProvider)
        _db = provider
    End Sub

    Public Function GetByFingerprint(hash As String) As RegisteredWorkstation
        ' Returns the first row for the hash, or Nothing when that hash has not been registered.
        Dim dt = _db.ExecuteQuery("SELECT WorkstationId, WorkstationName, MachineFingerprintHash, FirstSeenAt, LastSeenAt, IsActive, CreatedAt, UpdatedAt FROM tblRegisteredWorkstations WHERE MachineFingerprintHash = @a", hash)
        If dt.Rows.Count = 0 Then Return Nothing
        Dim row = dt.Rows(0)
        Return New RegisteredWorkstation With {
            .WorkstationId = RowMap.GetLong(row, "WorkstationId"),
            .WorkstationName = RowMap.GetString(row, "WorkstationName"),
            .MachineFingerprintHash = RowMap.GetString(row, "MachineFingerprintHash"),
            .FirstSeenAt = RowMap.GetString(row, "FirstSeenAt"),
            .LastSeenAt = RowMap.GetString(row, "LastSeenAt"),
            .IsActive = RowMap.GetBool(row, "IsActive"),
            .CreatedAt = RowMap.GetString(row, "CreatedAt"),
            .UpdatedAt = RowMap.GetString(row, "UpdatedAt")
        }
    End Function

    Public Function CountActive() As Integer
        ' Counts only rows whose IsActive is 1, the value that Insert and SetActive write.
        Return Convert.ToInt32(_db.ExecuteScalar("SELECT COUNT(*) FROM tblRegisteredWorkstations WHERE IsActive = 1"))
    End Function

    Public Function Insert(workstationName As String, hash As String) As Long
        Dim now = DateTime.UtcNow.ToString("o")
        ' A new workstation starts active, with FirstSeenAt, LastSeenAt and CreatedAt all set to
        ' one UTC time. The key comes back from ExecuteInsert.
        Return _db.ExecuteInsert("INSERT INTO tblRegisteredWorkstations (WorkstationName, MachineFingerprintHash, FirstSeenAt, LastSeenAt, IsActive, CreatedAt) VALUES (@a, @b, @c, @d, @e, @f)",
            If(workstationName, DirectCast(DBNull.Value, Object)), hash, now, now, 1, now)
    End Function

    Public Sub TouchLastSeen(hash As String)
        ' Because @a appears twice, one timestamp fills both LastSeenAt and UpdatedAt.
        _db.ExecuteNonQuery("UPDATE tblRegisteredWorkstations SET LastSeenAt = @a, UpdatedAt = @a WHERE MachineFingerprintHash = @b",
            DateTime.UtcNow.ToString("o"), hash)
    End Sub

    Public Sub SetActive(hash As String, active As Boolean)
        ' Changing the active flag also counts as a sighting, so LastSeenAt moves along with
        ' UpdatedAt.
        _db.ExecuteNonQuery("UPDATE tblRegisteredWorkstations SET IsActive = @a, LastSeenAt = @b, UpdatedAt = @b WHERE MachineFingerprintHash = @c",
            If(active, 1, 0), DateTime.UtcNow.ToString("o"), hash)
    End Sub
End Class
