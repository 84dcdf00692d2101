''' <summary>
''' Licence kinds and deactivation methods start at 1; restriction flags combine bitwise from None.
''' </summary>
Public Enum LicenceType
    Trial = 1
    Demo = 2
    Perpetual = 3
    PerpetualLimited = 4
End Enum

Public Enum DeactivationMethod
    Online = 1
    Offline = 2
End Enum

<Flags>
Public Enum LicenceRestrictions
    None = 0
    NoUpgradeAllowed = 1
End Enum
