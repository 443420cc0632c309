''' <summary>
''' WMS_BIN_LOCATION_TYPE codes (NumField1): a bin's normal type, and the type it is given back.
''' </summary>
Public Enum eBinLocationType
    NormalType = 1
    OriginalType = 2
End Enum
