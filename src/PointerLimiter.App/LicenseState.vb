''' <summary>Current license status.</summary>
Public Enum LicenseState
    ''' <summary>
    ''' Explicit values keep each number fixed if members are reordered.
    ''' </summary>
    Licensed = 0
    Trial = 1
    Locked = 2
End Enum
