''' <summary>
''' Why an odometer was read: the NumField1 of its ODOMETER_READ_TYPE row (a fuel transaction's reading 3,
''' an install 11, a retirement 12, as clsFleet and clsOdometer look them up).
''' </summary>
Public Enum eOdomReadingType
    Other = 3
    OdometerInstall = 11
    OdometerRetire = 12
End Enum
