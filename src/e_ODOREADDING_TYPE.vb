''' <summary>
''' ODOMETER reading type codes (NumField1) of a fuel transaction's reading, continuing
''' eOdomReadingType (install 1, retire 2).
''' </summary>
Public Enum e_ODOREADDING_TYPE
    e_OdoReadType_OTHER = 3
End Enum
