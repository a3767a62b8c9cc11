Imports System
Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' DPAPI-protected clock-rollback guard. Keeps a UTC high-water mark in a
''' file under the given folder; a missing or unreadable mark is treated
''' as absent and never throws. The DPAPI entropy is read from the bound
''' <see cref="LicenseProductProfile.ClockGuardEntropy"/>, with a fixed
''' fallback.
''' </summary>
Public Class LicenseClockGuard
    ''' <summary>
    ''' There is one mark file per folder, so apps that point at the same folder share a
    ''' high-water mark.
    ''' </summary>
    Private Const FileName As String = "clock.hwm"
    ''' <summary>
    ''' This is the slack allowed before a backward clock counts as a rollback.
    ''' </summary>
    Public Const ToleranceHours As Double = 24

    Private ReadOnly _folder As String
    ''' <summary>
    ''' The entropy must be the same when the mark is written and when it is read. Changing it
    ''' makes the existing mark unreadable, and ReadHighWater then treats the mark as absent.
    ''' </summary>
    Private ReadOnly _entropy As Byte()

    ''' <summary>folder = where the mark file is kept; the entropy bytes
    ''' are built from the profile's ClockGuardEntropy at construction.</summary>
    Public Sub New(ByVal folder As String, Optional ByVal profile As LicenseProductProfile = Nothing)
        ' The folder must be non-null, because MarkPath passes it to Path.Combine.
        _folder = folder
        Dim p = If(profile, LicenseProductProfile.Current)
        Dim e = If(p IsNot Nothing AndAlso Not String.IsNullOrEmpty(p.ClockGuardEntropy),
            p.ClockGuardEntropy,
            "Syrara.Licensing.ClockGuard.v1")
        _entropy = Encoding.UTF8.GetBytes(e)
    End Sub

    Private Function MarkPath() As String
        Return Path.Combine(_folder, FileName)
    End Function

    ''' <summary>High-water mark, UTC; a missing or corrupt mark returns
    ''' Nothing and never throws.</summary>
    Public Function ReadHighWater() As Date?
        Dim markFile = MarkPath()
        ' With no mark file, IsRollback can never fire, as on a first run.
        If Not File.Exists(markFile) Then Return Nothing
        Try
            ' LocalMachine scope ties the mark to this computer rather than to the current
            ' user, so every account on the machine reads the same mark.
            Dim bytes = ProtectedData.Unprotect(System.IO.File.ReadAllBytes(markFile), _entropy, DataProtectionScope.LocalMachine)
            Dim text = Encoding.UTF8.GetString(bytes)
            Dim parsed As DateTime
            ' RoundtripKind keeps the UTC marker from the "o" text that Update writes, so the
            ' parsed value is already UTC and ToUniversalTime leaves it unchanged.
            If DateTime.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, parsed) Then
                Return parsed.ToUniversalTime()
            End If
        Catch
            ' corrupt / unreadable mark -> treated as absent
        End Try
        Return Nothing
    End Function

    Public Function IsRollback(ByVal nowUtc As Date) As Boolean
        Dim hw = ReadHighWater()
        If Not hw.HasValue Then Return False
        ' With a mark at time T, a clock reading of T minus 30 hours is a rollback. A reading
        ' of T minus 20 hours falls within the 24-hour tolerance and is not.
        Return nowUtc.ToUniversalTime() < hw.Value.AddHours(-ToleranceHours)
    End Function

    ''' <summary>The high-water mark is written only when the new time is
    ''' later than the stored one.</summary>
    Public Sub Update(ByVal nowUtc As Date)
        Dim candidate = nowUtc.ToUniversalTime()
        Dim existing = ReadHighWater()
        ' This keeps the mark monotonic: an earlier or equal time, including one inside the
        ' tolerance window, never lowers it.
        If existing.HasValue AndAlso candidate <= existing.Value Then Return
        If Not Directory.Exists(_folder) Then Directory.CreateDirectory(_folder)
        Dim bytes = Encoding.UTF8.GetBytes(candidate.ToString("o"))
        ' The file is replaced whole, and a failure to write throws from here, unlike the read
        ' path, which never throws.
        File.WriteAllBytes(MarkPath(), ProtectedData.Protect(bytes, _entropy, DataProtectionScope.LocalMachine))
    End Sub
End Class
