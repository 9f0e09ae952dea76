''' <summary>
''' Lists four license levels with implicit values 0 through 3, Free first.
''' </summary>
Public Enum LicenseTier
    Free
    Pro
    Business
    Enterprise
End Enum
