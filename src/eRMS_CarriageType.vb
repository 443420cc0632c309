''' <summary>
''' Kind of carriage holding a storage unit.
''' </summary>
Public Enum eRMS_CarriageType
    Undefined = 0
End Enum
