''' <summary>
''' What kind of thing a search box was asked to find. Detected
''' automatically from a single input string so callers don't have
''' to ask the user "is this a phone number or a name?".
''' </summary>
Public Enum SearchKind
    ''' <summary>
    ''' Zero, so an unset SearchKind reads as Empty; the search checks expect whitespace-only
    ''' input to classify here.
    ''' </summary>
    Empty = 0
    Phone = 1
    Plate = 2
    Name = 3
End Enum
