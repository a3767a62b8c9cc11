''' <summary>Reads and saves the single workshop contact/branding row.</summary>
Public Class WorkshopProfileRepository
    Private ReadOnly _db As IDbProvider

    ''' <summary>
    ''' GetProfile selects this shared column list, so its query returns exactly the names that the
    ''' RowMap calls read.
    ''' </summary>
    Private Const SelectColumns As String = "WorkshopId, WorkshopName, Address, Phone1, Phone2, WhatsAppNumber, Email, RcNumber, TinNumber, LogoPath, VatEnabled, VatRate, DefaultCountryCode, EstimateValidityDays, CreatedAt, UpdatedAt"

    Public Sub New(provider As IDbProvider)
        _db = provider
    End Sub

    Public Function GetProfile() As WorkshopProfile
        ' Ordering by WorkshopId means that, if several rows exist, the lowest id is the one read
        ' here and the one Save later updates. An empty table returns Nothing.
        Dim dt = _db.ExecuteQuery("SELECT " & SelectColumns & " FROM tblWorkshopProfile ORDER BY WorkshopId")
        If dt.Rows.Count = 0 Then Return Nothing
        Dim row = dt.Rows(0)
        ' EstimateValidityDays is read as Long and narrowed with CInt, which throws
        ' OverflowException if the stored value is outside the Integer range.
        Return New WorkshopProfile With {
            .WorkshopId = RowMap.GetLong(row, "WorkshopId"),
            .WorkshopName = RowMap.GetString(row, "WorkshopName"),
            .Address = RowMap.GetString(row, "Address"),
            .Phone1 = RowMap.GetString(row, "Phone1"),
            .Phone2 = RowMap.GetString(row, "Phone2"),
            .WhatsAppNumber = RowMap.GetString(row, "WhatsAppNumber"),
            .Email = RowMap.GetString(row, "Email"),
            .RcNumber = RowMap.GetString(row, "RcNumber"),
            .TinNumber = RowMap.GetString(row, "TinNumber"),
            .LogoPath = RowMap.GetString(row, "LogoPath"),
            .VatEnabled = RowMap.GetBool(row, "VatEnabled"),
            .VatRate = RowMap.GetDecimal(row, "VatRate"),
            .DefaultCountryCode = RowMap.GetString(row, "DefaultCountryCode"),
            .EstimateValidityDays = CInt(RowMap.GetLong(row, "EstimateValidityDays")),
            .CreatedAt = RowMap.GetString(row, "CreatedAt"),
            .UpdatedAt = RowMap.GetString(row, "UpdatedAt")
        }
    End Function

    Public Sub Save(profile As WorkshopProfile)
        ' GetProfile decides between insert and update. The update targets the stored row's
        ' WorkshopId and ignores profile.WorkshopId.
        Dim existing = GetProfile()
        Dim now = DateTime.UtcNow.ToString("o")
        If existing Is Nothing Then
            ' The first save sets CreatedAt only. VatEnabled goes in as 1 or 0, and the other
            ' fields are passed through unchanged.
            _db.ExecuteNonQuery("INSERT INTO tblWorkshopProfile (WorkshopName, Address, Phone1, Phone2, WhatsAppNumber, Email, RcNumber, TinNumber, LogoPath, VatEnabled, VatRate, DefaultCountryCode, EstimateValidityDays, CreatedAt) VALUES (@a, @b, @c, @d, @e, @f, @g, @h, @i, @j, @k, @l, @m, @n)",
                profile.WorkshopName, profile.Address, profile.Phone1, profile.Phone2, profile.WhatsAppNumber, profile.Email, profile.RcNumber, profile.TinNumber, profile.LogoPath,
                If(profile.VatEnabled, 1, 0), profile.VatRate, profile.DefaultCountryCode, profile.EstimateValidityDays, now)
        Else
            ' Later saves overwrite every editable column from profile and stamp UpdatedAt, while
            ' CreatedAt stays as first written.
            _db.ExecuteNonQuery("UPDATE tblWorkshopProfile SET WorkshopName = @a, Address = @b, Phone1 = @c, Phone2 = @d, WhatsAppNumber = @e, Email = @f, RcNumber = @g, TinNumber = @h, LogoPath = @i, VatEnabled = @j, VatRate = @k, DefaultCountryCode = @l, EstimateValidityDays = @m, UpdatedAt = @n WHERE WorkshopId = @o",
                profile.WorkshopName, profile.Address, profile.Phone1, profile.Phone2, profile.WhatsAppNumber, profile.Email, profile.RcNumber, profile.TinNumber, profile.LogoPath,
                If(profile.VatEnabled, 1, 0), profile.VatRate, profile.DefaultCountryCode, profile.EstimateValidityDays, now, existing.WorkshopId)
        End If
    End Sub
End Class
