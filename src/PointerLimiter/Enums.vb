''' <summary>
''' Declares four Integer-backed enums of named option values, each numbered from zero upward
''' without gaps.
''' </summary>
Public Enum HoldDetectionMode As Integer
    MovementTimeout = 0
    HidPattern = 1
    HidPlusPlus = 2
End Enum

''' <summary>
''' SpotlightOverlay draws any value other than Highlight or Magnify as Circle, and uses a cast -1
''' to mean nothing shown.
''' </summary>
Public Enum PointerStyle As Integer
    Circle = 0
    Highlight = 1
    Magnify = 2
End Enum

Public Enum TargetScreenMode As Integer
    AutoSlideShow = 0
    FirstSecondary = 1
    SpecificDevice = 2
    Primary = 3
End Enum

Public Enum TiltMode As Integer
    Off = 0
    Auto = 1
    Fixed = 2
End Enum
