''' <summary>Category of outcome from validating a signed licence package on-device.</summary>
Public Enum LicenseOutcome
    ''' <summary>
    ''' Ok is zero, so a default-initialised LicenseOutcome reads as Ok; the values are fixed
    ''' explicitly.
    ''' </summary>
    Ok = 0
    NoLicence = 1
    Invalid = 2
    Expired = 3
    ClockRollback = 4
    UpgradeRequired = 5
    ''' <summary>The licence is blocked for this deployment.</summary>
    DeploymentBlocked = 6
End Enum
