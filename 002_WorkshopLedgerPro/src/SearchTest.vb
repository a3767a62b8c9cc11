Imports System
Imports System.Collections.Generic
Imports System.Diagnostics

''' <summary>Universal global search — classification + a volume performance benchmark.</summary>
Public NotInheritable Class SearchTest
    Inherits TestSuiteBase

#Region "Configuration"

    ''' <summary>
    ''' Row count seeded for both customers and vehicles; the count checks and timing messages
    ''' reuse it, so raising it loads more rows under the same 2-second limits.
    ''' </summary>
    Private Const Volume As Integer = 2500

#End Region

    Public Overrides ReadOnly Property Name As String
        Get
            Return "Search"
        End Get
    End Property

    Protected Overrides Sub RunChecks(provider As IDbProvider)
        ' Migrations run first because the seed below writes straight into tblCustomers and
        ' tblVehicles, which must already exist.
        Call New MigrationRunner(provider, Nothing).Run()

        ' Classification first — small database, no performance implications.
        Check(SearchService.Classify("08031234567") = SearchKind.Phone, "all-digits -> Phone")
        ' A leading plus must not push an international-format number into Plate or Name.
        Check(SearchService.Classify("+2348031234567") = SearchKind.Phone, "leading + then digits -> Phone")
        Check(SearchService.Classify("ABC123DE") = SearchKind.Plate, "letters+digits -> Plate")
        ' Internal spaces must not stop recognition, so a plate typed with gaps still
        ' classifies as Plate.
        Check(SearchService.Classify("LAG 456 XY") = SearchKind.Plate, "spaced letters+digits -> Plate")
        Check(SearchService.Classify("Ada Obi") = SearchKind.Name, "letters/spaces -> Name")
        ' Whitespace-only input counts as Empty, so Classify must disregard spaces before
        ' deciding the kind.
        Check(SearchService.Classify("   ") = SearchKind.Empty, "blank -> Empty")

        ' ---- Email validation ----
        ' The email field is OPTIONAL: a blank value is always acceptable.
        ' But once a cashier types an address it must actually look like
        ' one, so a typo or a pasted fragment is caught before it is used.
        Check(InputRules.IsEmail("ada@example.com"), "email: a plain address is valid")
        Check(InputRules.IsEmail("ada.obi+jobs@mail.example.co.uk"), "email: dots, plus-tags and multi-label domains are valid")
        Check(Not InputRules.IsEmail("ada@gmail"), "email: a bare domain with no TLD is rejected (the classic typo)")
        Check(Not InputRules.IsEmail("ada example.com"), "email: a missing @ is rejected")
        Check(Not InputRules.IsEmail("ada @example.com"), "email: embedded whitespace is rejected (the classic paste error)")
        Check(Not InputRules.IsEmail("ada@@example.com"), "email: a second @ is rejected")
        Check(Not InputRules.IsEmail("@example.com"), "email: an empty local part is rejected")
        Check(Not InputRules.IsEmail("ada@example..com"), "email: an empty domain label is rejected")
        Check(Not InputRules.IsEmail("ada@example.c"), "email: a one-letter TLD is rejected")
        Check(Not InputRules.IsEmail("ada@-example.com"), "email: a domain label may not start with a hyphen")
        ' IsEmail itself rejects blank; acceptance of an empty optional field lives only in
        ' IsEmailOrBlank, so callers on optional fields must use that one.
        Check(Not InputRules.IsEmail(""), "email: blank is not a valid ADDRESS...")
        Check(InputRules.IsEmailOrBlank(""), "...but blank IS acceptable where the field is optional")
        Check(InputRules.IsEmailOrBlank("   "), "email: whitespace-only is treated as blank (optional field)")
        ' IsEmailOrBlank must fall through to the full address rules for any non-blank input
        ' rather than accept anything non-empty.
        Check(Not InputRules.IsEmailOrBlank("ada@gmail"), "email: an optional field still rejects a WRONG address")

        ' ----- Volume seed: bulk transactions, not per-row round trips. -----
        SeedVolume(provider, Volume)

        ' Uses >= rather than = so rows already in the table cannot fail the check; it only
        ' proves the seed landed.
        Check(New CustomerRepository(provider).CountAll() >= Volume, CStr(Volume) & " customers seeded for the timing check")
        Check(New VehicleRepository(provider).CountAll() >= Volume, CStr(Volume) & " vehicles seeded for the timing check")

        ' ----- Phone lookup must be sub-2s on the loaded database. -----
        Dim service As New SearchService(provider)
        ' 1234 formatted with D7 is 0001234, giving 08030001234, exactly the phone SeedVolume
        ' wrote for row 1234, so the lookup has a known target.
        Dim phone As String = "0803" & 1234.ToString("D7")
        ' The stopwatch wraps only the Search call, so seeding and classification time are
        ' excluded from the 2000 ms limit.
        Dim watch As Stopwatch = Stopwatch.StartNew()
        Dim byPhone As List(Of SearchHit) = service.Search(phone)
        watch.Stop()
        Check(byPhone.Count >= 1, "phone lookup finds the seeded customer")
        ' The measured milliseconds go into the message, so a slow run reports its actual time
        ' rather than only failing.
        Check(watch.ElapsedMilliseconds < 2000, "phone search under 2s at " & CStr(Volume) & " rows (" & CStr(watch.ElapsedMilliseconds) & " ms)")

        ' ----- Plate lookup likewise. -----
        Dim plate As String = "SRCH1234AA"
        ' SRCH1234AA is the plate SeedVolume wrote for row 1234, and 1234 is within Volume, so
        ' this plate exists.
        watch = Stopwatch.StartNew()
        Dim byPlate As List(Of SearchHit) = service.Search(plate)
        watch.Stop()
        Check(byPlate.Count >= 1, "plate lookup finds the seeded vehicle")
        ' Only the first hit is inspected, so Search is expected to put the vehicle match
        ' ahead of any other hit for this plate.
        Check(byPlate(0).Kind = "Vehicle", "plate lookup returns a Vehicle hit")
        Check(watch.ElapsedMilliseconds < 2000, "plate search under 2s at " & CStr(Volume) & " rows (" & CStr(watch.ElapsedMilliseconds) & " ms)")

        ' ----- Name lookup. -----
        watch = Stopwatch.StartNew()
        ' SeedVolume named row 900 exactly this; only the hit count is checked, not which
        ' customer came back.
        Dim byName As List(Of SearchHit) = service.Search("Volume Customer 900")
        watch.Stop()
        Check(byName.Count >= 1, "name lookup finds a seeded customer")
        Check(watch.ElapsedMilliseconds < 2000, "name search under 2s at " & CStr(Volume) & " rows (" & CStr(watch.ElapsedMilliseconds) & " ms)")
    End Sub

#Region "Volume seeding"

    ''' <summary>
    ''' Insert <paramref name="count"/> customers and vehicles in two bulk
    ''' transactions. Vehicle FK points at the first customer; that
    ''' avoids per-row CustomerId lookups during the seed.
    ''' </summary>
    Private Shared Sub SeedVolume(provider As IDbProvider, count As Integer)
        ' One timestamp for every seeded row, taken once in round-trip ISO 8601 form by the o
        ' specifier.
        Dim nowText As String = DateTime.UtcNow.ToString("o")
        ' Each row still runs its own INSERT, but all of them share one transaction, so the
        ' customer seed commits once rather than once per row.
        provider.RunInTransaction(Sub(conn, tx)
                                      For i As Integer = 1 To count
                                          ' A fresh command per row, disposed by Using at the
                                          ' end of each iteration.
                                          Using cmd = provider.CreateCommand(conn,
                                                "INSERT INTO tblCustomers (CustomerCode, FullName, PhoneNumber, CustomerType, IsActive, CreatedAt) " &
                                                "VALUES (@a, @b, @c, @d, @e, @f)")
                                              ' The command must be enlisted in tx explicitly,
                                              ' because CreateCommand only receives the
                                              ' connection.
                                              cmd.Transaction = tx
                                              ' Row i gets code CUS-V{i}, name Volume Customer {i}
                                              ' and phone 0803 plus i padded to seven digits, e.g.
                                              ' i = 7 gives 08030000007; the phone and name
                                              ' lookups depend on these patterns.
                                              provider.AddParam(cmd, "@a", "CUS-V" & CStr(i))
                                              provider.AddParam(cmd, "@b", "Volume Customer " & CStr(i))
                                              provider.AddParam(cmd, "@c", "0803" & i.ToString("D7"))
                                              provider.AddParam(cmd, "@d", "Individual")
                                              provider.AddParam(cmd, "@e", 1)
                                              provider.AddParam(cmd, "@f", nowText)
                                              cmd.ExecuteNonQuery()
                                          End Using
                                      Next
                                  End Sub)
        ' Pick the first CustomerId as the vehicle owner.
        Dim firstCustomerId As Long = Convert.ToInt64(
            provider.ExecuteScalar("SELECT MIN(CustomerId) FROM tblCustomers"))
        ' A second transaction for vehicles, all owned by the single customer id read above,
        ' so the loop needs no per-row owner lookup.
        provider.RunInTransaction(Sub(conn, tx)
                                      For i As Integer = 1 To count
                                          Using cmd = provider.CreateCommand(conn,
                                                "INSERT INTO tblVehicles (CustomerId, PlateNumber, Make, Model, IsActive, CreatedAt) " &
                                                "VALUES (@a, @b, @c, @d, @e, @f)")
                                              cmd.Transaction = tx
                                              provider.AddParam(cmd, "@a", firstCustomerId)
                                              ' Plates run from SRCH1AA to SRCH2500AA at the
                                              ' default Volume; the plate lookup searches the one
                                              ' written for row 1234.
                                              provider.AddParam(cmd, "@b", "SRCH" & CStr(i) & "AA")
                                              provider.AddParam(cmd, "@c", "Toyota")
                                              provider.AddParam(cmd, "@d", "Corolla")
                                              provider.AddParam(cmd, "@e", 1)
                                              provider.AddParam(cmd, "@f", nowText)
                                              cmd.ExecuteNonQuery()
                                          End Using
                                      Next
                                  End Sub)
    End Sub

#End Region

End Class
