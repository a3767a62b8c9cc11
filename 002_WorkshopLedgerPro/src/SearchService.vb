''' <summary>One row in the global search results, whatever it points at.</summary>
Public Class SearchHit
    ''' <summary>
    ''' Only these two literals are ever assigned here: "Customer" by CustomerHit and "Vehicle"
    ''' by VehicleHit.
    ''' </summary>
    Public Property Kind As String           ' "Customer" or "Vehicle"
    ''' <summary>
    ''' For a customer hit this holds the CustomerId, and for a vehicle hit the VehicleId, so it
    ''' only makes sense read together with Kind.
    ''' </summary>
    Public Property EntityId As Long
    Public Property Title As String
    Public Property Subtitle As String
    ''' <summary>
    ''' Filled for both kinds. On a vehicle hit it is the owning customer's id, taken from the
    ''' vehicle row.
    ''' </summary>
    Public Property CustomerId As Long
    ''' <summary>
    ''' Stays Nothing on customer hits, because CustomerHit never sets it.
    ''' </summary>
    Public Property VehicleId As Long?       ' set for vehicle hits
End Class

''' <summary>
''' The front-desk search. A single box accepts a vehicle plate, a customer phone
''' number or a customer name. The term is classified into a plate, a phone or a
''' name and run against the matching lookups.
''' </summary>
Public Class SearchService

    Private ReadOnly _customers As CustomerRepository
    Private ReadOnly _vehicles As VehicleRepository

    Public Sub New(provider As IDbProvider)
        _customers = New CustomerRepository(provider)
        _vehicles = New VehicleRepository(provider)
    End Sub

    ''' <summary>
    ''' Decide what kind of lookup a term represents. A plate normally mixes letters and
    ''' digits (ABC-123XY). A phone number is digits only. Anything else is a name. The
    ''' check is forgiving - it ignores spaces, dashes and a leading plus sign.
    ''' </summary>
    Public Shared Function Classify(term As String) As SearchKind
        ' Null, empty or whitespace-only input returns Empty, and Search turns that into an
        ' empty list without any database lookup.
        If String.IsNullOrWhiteSpace(term) Then Return SearchKind.Empty

        ' Only spaces and dashes are removed. Other punctuation, such as dots or brackets,
        ' stays in t, counts toward its length and is neither a letter nor a digit.
        Dim t As String = term.Trim().Replace(" ", "").Replace("-", "")
        ' A single leading plus is dropped after trimming, so "+234 803-555-0101" becomes
        ' "2348035550101" and classifies as Phone.
        If t.StartsWith("+") Then t = t.Substring(1)
        ' A term made only of spaces, dashes or a lone plus is empty by this point.
        If t.Length = 0 Then Return SearchKind.Empty

        Dim hasLetter As Boolean = False
        Dim hasDigit As Boolean = False
        ' Char.IsDigit and Char.IsLetter are Unicode-aware, so non-Latin letters and digits
        ' count too.
        For Each c As Char In t
            If Char.IsDigit(c) Then
                hasDigit = True
            ElseIf Char.IsLetter(c) Then
                hasLetter = True
            End If
        Next

        ' Pure digits of a reasonable length read as a phone number.
        If hasDigit AndAlso Not hasLetter AndAlso t.Length >= 3 Then
            ' Reached with digits, no letters and at least three characters. One or two
            ' digits, such as "12", fall through to Name because the plate test below also
            ' needs a letter.
            Return SearchKind.Phone
        End If
        ' Letters plus digits read as a plate. (Letters alone is a name.)
        If hasDigit AndAlso hasLetter Then Return SearchKind.Plate
        ' Covers letters only, such as a surname, and terms with neither letters nor digits.
        Return SearchKind.Name
    End Function

    ''' <summary>Run a search. A phone term searches customers by phone; any other term
    ''' searches vehicles by plate and customers by name.</summary>
    Public Function Search(term As String) As List(Of SearchHit)
        Dim results As New List(Of SearchHit)
        Dim kind As SearchKind = Classify(term)
        If kind = SearchKind.Empty Then Return results

        ' Phone terms are reduced by DigitsOnly on the raw term, so the plus, spaces and
        ' dashes are gone, and only customers are searched.
        If kind = SearchKind.Phone Then
            For Each c As Customer In _customers.SearchByPhone(DigitsOnly(term))
                results.Add(CustomerHit(c))
            Next
            Return results
        End If

        ' Plate and Name terms both run the vehicle and the name lookups, with only the outer
        ' whitespace trimmed, so "ABC-123XY" is passed with its dash. Vehicle hits come first
        ' in the list, then customer hits.
        For Each v As Vehicle In _vehicles.SearchByPlate(term.Trim())
            results.Add(VehicleHit(v))
        Next

        For Each c As Customer In _customers.SearchByName(term.Trim())
            results.Add(CustomerHit(c))
        Next
        Return results
    End Function

    Private Shared Function CustomerHit(c As Customer) As SearchHit
        ' The subtitle joins phone and customer code with a spaced middle dot, and a missing
        ' value leaves its side blank.
        Return New SearchHit With {
            .Kind = "Customer", .EntityId = c.CustomerId, .CustomerId = c.CustomerId,
            .Title = c.FullName, .Subtitle = c.PhoneNumber & "  ·  " & c.CustomerCode}
    End Function

    Private Shared Function VehicleHit(v As Vehicle) As SearchHit
        ' String.Join renders Nothing parts as empty, and Trim clears only the outer spaces
        ' left by a missing make or colour.
        Dim desc As String = String.Join(" ", {v.Make, v.Model, v.Colour}).Trim()
        ' When make, model and colour are all missing, the subtitle falls back to the word
        ' "Vehicle".
        Return New SearchHit With {
            .Kind = "Vehicle", .EntityId = v.VehicleId, .VehicleId = v.VehicleId,
            .CustomerId = v.CustomerId, .Title = v.PlateNumber,
            .Subtitle = If(desc.Length = 0, "Vehicle", desc)}
    End Function

    ''' <summary>
    ''' Keeps only the characters Char.IsDigit accepts, so "+234 (803)" yields "234803".
    ''' </summary>
    Private Shared Function DigitsOnly(term As String) As String
        Dim sb As New Text.StringBuilder()
        For Each c As Char In term
            If Char.IsDigit(c) Then sb.Append(c)
        Next
        Return sb.ToString()
    End Function

End Class
