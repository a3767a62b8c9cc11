''' <summary>The cashier's choice when the new plate matches an existing vehicle.</summary>
Public Enum PlateClashChoice
    ''' <summary>
    ''' Zero is the default, so an unset choice reads as None, distinct from the three real
    ''' cashier decisions below.
    ''' </summary>
    None = 0
    OpenExisting = 1     ' Customer is repeat — open the existing vehicle.
    Transfer = 2         ' Transfer ownership; close prior job with reason.
    CorrectPlate = 3     ' Cashier mistyped; correct the new plate.
End Enum
