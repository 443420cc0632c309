''' <summary>
''' How storage is charged (STORAGE_CALC_TYPE); -9999 from the parameter means none is set.
''' </summary>
Public Enum eStorageCalcType
    VirtualPalletByProductBin = 1
    BinClass = 2
    ActualPallets = 3
    Cubic = 4
End Enum
