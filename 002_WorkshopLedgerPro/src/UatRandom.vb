''' <summary>
''' Seeded random-data source for UAT seeding. Deterministic given the
''' same seed, so a seeded UAT database can be regenerated identically.
''' All picks are shaped to the real domain (Nigerian spare-parts
''' sourcing markets, phone/plate formats, a value-weighted workshop
''' repair mix) and to "today is the anchor, not now" realism: every
''' dated row falls on or before <see cref="AnchorUtc"/>.
''' </summary>
Public NotInheritable Class UatRandom

    ''' <summary>
    ''' Every generated timestamp is measured back from this fixed UTC instant rather than from
    ''' the clock, so a run produces the same dates whenever it executes.
    ''' </summary>
    Public Shared ReadOnly AnchorUtc As DateTime = New DateTime(2026, 7, 1, 9, 0, 0, DateTimeKind.Utc)
    ''' <summary>Seeded history spread across this many days back from <see cref="AnchorUtc"/>.</summary>
    Public Const HistoryDays As Integer = 547

    ''' <summary>
    ''' One stream serves every method, and each call consumes values from it, so the order of
    ''' calls fixes the output: adding or removing a single draw shifts every value after it for
    ''' the same seed. System.Random is not thread-safe, so one instance should not be shared
    ''' across threads.
    ''' </summary>
    Private ReadOnly _r As Random

    Public Sub New(seed As Integer)
        _r = New Random(seed)
    End Sub

    ''' <summary>
    ''' The upper bound is excluded, so NextInt(1, 4) yields 1, 2 or 3. Equal bounds return
    ''' minInclusive, and min greater than max throws ArgumentOutOfRangeException.
    ''' </summary>
    Public Function NextInt(minInclusive As Integer, maxExclusive As Integer) As Integer
        Return _r.Next(minInclusive, maxExclusive)
    End Function

    Public Function NextDouble() As Double
        Return _r.NextDouble()
    End Function

    ''' <summary>
    ''' NextDouble lies in [0, 1), so p of 0 or less is never true and p of 1 or more is always
    ''' true.
    ''' </summary>
    Public Function Chance(p As Double) As Boolean
        Return _r.NextDouble() < p
    End Function

    ''' <summary>
    ''' The span goes through Double and back, then rounds to two places. For example, 1000 to
    ''' 2000 with a roll of 0.25 gives 1250.00.
    ''' </summary>
    Public Function NextMoney(minInclusive As Decimal, maxInclusive As Decimal) As Decimal
        Dim span = CDbl(maxInclusive - minInclusive)
        Return Math.Round(minInclusive + CDec(_r.NextDouble() * span), 2)
    End Function

    ''' <summary> Round-NGN amounts (multiples of 500) — workshop money doesn't need kobo noise. </summary>
    Public Function NextRoundMoney(minInclusive As Decimal, maxInclusive As Decimal, step500 As Decimal) As Decimal
        ' For example, min 1000, max 3400 and step 500 give floor(2400 / 500) = 4 buckets.
        ' NextInt(0, 5) then yields 1000 to 3000 in 500s. When the range is narrower than one
        ' step, Max forces one bucket, so the result is min or min + step. A step of zero
        ' throws on the division.
        Dim buckets = CInt(Math.Floor(CDbl((maxInclusive - minInclusive) / step500)))
        Return minInclusive + step500 * NextInt(0, Math.Max(1, buckets) + 1)
    End Function

    Public Function Pick(Of T)(pool As IList(Of T)) As T
        ' An empty pool makes Next(0, 0) return 0, and indexing it throws.
        Return pool(_r.Next(0, pool.Count))
    End Function

    ''' <summary> Index chosen by relative weight (e.g. service mix, fuel, condition). </summary>
    Public Function WeightedIndex(weights As IList(Of Integer)) As Integer
        Dim total = 0
        For Each w In weights : total += w : Next
        ' The roll lies in [0, total). Each index owns the slice of rolls that its weight adds
        ' to the running sum. For example, weights {40, 22, 16, 12, 10} with roll 45 pass 40,
        ' then stop at 62, returning 1.
        Dim roll = _r.Next(0, total), acc = 0
        For i = 0 To weights.Count - 1
            acc += weights(i)
            If roll < acc Then Return i
        Next
        ' The loop always returns while total is positive. This line is reached only when
        ' total is zero: all-zero weights return the last index, and an empty list returns -1.
        Return weights.Count - 1
    End Function

    ''' <summary>
    ''' A random instant up to <paramref name="sliceDays"/> back from the
    ''' anchor. <paramref name="newestSlice"/> picks the most recent days
    ''' (demand sits in the recent past); otherwise ages spread across the
    ''' whole 547-day history. Always at or before <see cref="AnchorUtc"/>.
    ''' </summary>
    Public Function OpenedInstant(Optional newestSlice As Boolean = False, Optional sliceDays As Integer = 30) As DateTime
        Dim daysBack As Double
        If newestSlice Then
            daysBack = _r.NextDouble() * sliceDays
        Else
            ' Square the roll so rows cluster toward the anchor.
            Dim u = _r.NextDouble()
            ' For example, u = 0.5 gives 0.25 × 547 = 136.75 days back, while u = 0.9 gives
            ' about 443. Half of all rows fall within the newest quarter of the history.
            daysBack = u * u * HistoryDays
        End If
        ' Up to nine extra hours are subtracted, so results can reach slightly beyond
        ' sliceDays or HistoryDays, but never past the anchor.
        Dim hoursBack = _r.NextDouble() * 9
        Return AnchorUtc.AddDays(-daysBack).AddHours(-hoursBack)
    End Function

    ''' <summary>Stage timestamp <paramref name="minHours"/>–<paramref name="maxHours"/> later, but clamped to the anchor so nothing lands in the future.</summary>
    Public Function AdvanceHours(from As DateTime, minHours As Double, maxHours As Double) As DateTime
        Dim next_ = from.AddHours(minHours + _r.NextDouble() * (maxHours - minHours))
        ' The clamp means several stages of one job can share the anchor timestamp exactly
        ' when the job was opened close to it.
        Return If(next_ > AnchorUtc, AnchorUtc, next_)
    End Function

    Public Shared ReadOnly FirstNames As String() = {
        "Adebayo", "Oluwaseun", "Folake", "Yetunde", "Babatunde", "Ayodele", "Funmilayo", "Segun",
        "Bukola", "Kehinde", "Taiwo", "Wale", "Ronke", "Tunde", "Gbenga", "Sade", "Femi", "Bisi",
        "Chidi", "Ngozi", "Emeka", "Chinedu", "Ifeoma", "Obiora", "Adaeze", "Nnamdi", "Chiamaka",
        "Uche", "Okechukwu", "Amaka", "Ikenna", "Chinelo", "Obinna",
        "Aisha", "Musa", "Fatima", "Ibrahim", "Yusuf", "Zainab", "Sani", "Halima", "Abubakar",
        "Amina", "Bello", "Hadiza", "Usman", "Maryam", "Sadiq",
        "Grace", "Samuel", "Blessing", "Daniel", "Mercy", "Peter", "Joy", "Victor", "Faith", "John"
    }
    Public Shared ReadOnly LastNames As String() = {
        "Okafor", "Bello", "Nwosu", "Eze", "Adeyemi", "Okonkwo", "Abubakar", "Balogun", "Chukwu",
        "Danjuma", "Obi", "Yakubu", "Afolabi", "Ogunleye", "Ibrahim", "Mohammed", "Nwachukwu",
        "Oladipo", "Sanni", "Uzoma", "Adekunle", "Okoro", "Aliyu", "Bassey", "Etim", "Lawal",
        "Mustapha", "Ojo", "Umeh", "Waziri"
    }

    ''' <summary>
    ''' A prefix listed more than once is picked proportionally more often by Pick.
    ''' </summary>
    Public Shared ReadOnly PhonePrefixes As String() = {"0803", "0805", "0806", "0807", "0808", "0810", "0813", "0814", "0816", "0703", "0706", "0708", "0902", "0903", "0904", "0905", "0708", "0815"}
    Public Shared ReadOnly PlateCodes As String() = {"LAG", "ABC", "KJA", "AAA", "KRD", "EPE", "FKJ", "GGE", "IKD", "MUS", "SMK", "BEN", "ENU", "KAN", "PHC", "ABJ", "OYO", "OSG"}
    Public Shared ReadOnly PlateTail As String() = {"AB", "CD", "DE", "FG", "JK", "LM", "NP", "QR", "ST", "VW", "XY", "ZA"}
    Public Shared ReadOnly Makes As String() = {"Toyota", "Honda", "Lexus", "Mercedes", "Kia"}
    ''' <summary>
    ''' Each weight pairs by index with Makes, and the weights total 100, so Toyota comes up
    ''' about 40% of the time. Both arrays must stay the same length and order.
    ''' </summary>
    Public Shared ReadOnly MakeWeights As Integer() = {40, 22, 16, 12, 10}
    ''' <summary>
    ''' Keys must match the spellings in Makes exactly, or a lookup by a picked make will fail.
    ''' </summary>
    Public Shared ReadOnly ModelsByMake As New Dictionary(Of String, String()) From {
        {"Toyota", {"Corolla", "Camry", "Hilux", "RAV4", "Highlander", "Avensis"}},
        {"Honda", {"Accord", "Civic", "CR-V", "Pilot", "City"}},
        {"Lexus", {"RX330", "RX350", "ES350", "GX460", "LX570"}},
        {"Mercedes", {"C300", "E350", "ML350", "GLK", "GLE"}},
        {"Kia", {"Rio", "Sportage", "Sorento", "Optima", "Cerato"}}
    }
    Public Shared ReadOnly Colours As String() = {"Silver", "Black", "White", "Grey", "Red", "Blue", "Gold", "Green"}

    Public Shared ReadOnly PartNames As String() = {
        "Brake pad set", "Alternator", "Oil filter", "Air filter", "Fuel pump", "Radiator",
        "Shock absorber", "Clutch plate", "Spark plug set", "Timing belt", "Water pump", "Battery",
        "Starter motor", "Control arm", "Wheel bearing", "Engine mount", "CV joint", "Brake disc",
        "Fan belt", "Tie rod end", "Ball joint", "Fuel filter", "AC compressor", "Wiper blade set",
        "Headlamp assembly"
    }
    Public Shared ReadOnly PartSources As String() = {"Ladipo", "ASPMDA"}
    Public Shared ReadOnly PartConditions As String() = {"Tokunbo", "OEM", "New"}
    ''' <summary>
    ''' Pairs by index with PartConditions, so Tokunbo is about 55%.
    ''' </summary>
    Public Shared ReadOnly ConditionWeights As Integer() = {55, 20, 25}

    Public Shared ReadOnly JobCategories As String() = {"General Service", "Brakes", "Air Conditioning", "Electrical", "Suspension", "Engine", "Transmission", "Bodywork", "Diagnostics", "Tyres"}
    ''' <summary>
    ''' Pairs by index with JobCategories and totals 100, so General Service comes up about 28%
    ''' of the time.
    ''' </summary>
    Public Shared ReadOnly JobCategoryWeights As Integer() = {28, 16, 14, 13, 8, 7, 5, 4, 3, 2}

    Public Shared ReadOnly Markets As String() = {"Ladipo", "ASPMDA", "Mushin", "Trade Fair"}

    Public Function FullName() As String
        Return Pick(FirstNames) & " " & Pick(LastNames)
    End Function

    Public Function Phone() As String
        Dim digits As String = ""
        ' Seven random digits after a four-character prefix make an eleven-character local
        ' number.
        For i = 0 To 6 : digits &= NextInt(0, 10).ToString() : Next
        ' The international form drops the leading zero, so 0803 followed by seven digits
        ' becomes +234803 followed by the same seven digits.
        Dim local = Pick(PhonePrefixes) & digits
        ' A minority of customers record the +234 international shape.
        Return If(Chance(0.3), "+234" & local.Substring(1), local)
    End Function

    Public Function Plate() As String
        ' The middle block is 100 to 999 because the upper bound is exclusive, giving shapes
        ' such as LAG-123-AB.
        Return Pick(PlateCodes) & "-" & NextInt(100, 1000).ToString() & "-" & Pick(PlateTail)
    End Function

    Public Function VehicleYear() As String
        ' Workshop mix: mostly mid-era cars, some newer, a few old.
        Select Case WeightedIndex({6, 60, 24, 10})
            ' The weights total 100, and each upper year is exclusive. That gives 6% for 1998
            ' to 2004, 60% for 2005 to 2012, 24% for 2013 to 2016 and 10% for 2017 to 2024.
            Case 0 : Return NextInt(1998, 2005).ToString()
            Case 1 : Return NextInt(2005, 2013).ToString()
            Case 2 : Return NextInt(2013, 2017).ToString()
            Case Else : Return NextInt(2017, 2025).ToString()
        End Select
    End Function

End Class
