''' <summary>
''' The NumField1 of an OFFSITE_TYPE parameter row: where a container goes when it leaves the depot.
''' </summary>
Public Enum eOffsiteType
    FreightExit = 1
End Enum
