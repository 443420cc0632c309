''' <summary>
''' Why an odometer was read.
''' </summary>
Public Enum eOdomReadingType
    OdometerInstall = 1
    OdometerRetire = 2
End Enum
