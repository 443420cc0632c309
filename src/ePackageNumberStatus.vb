''' <summary>
''' PACKAGE_NUMBER_STATUS values (NumField1).
''' </summary>
Public Enum ePackageNumberStatus
    Available = 1
    Reserved = 2
    Used = 3
    Void = 4
    Cancelled = 5
    Deconstructed = 6
End Enum
