''' <summary>
''' Database reference scope: All is 0, Group 1 and Database 2.
''' </summary>
Public Enum eDBReferenceType
    All = 0
    Group
    Database
End Enum
