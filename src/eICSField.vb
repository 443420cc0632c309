''' <summary>
''' ICS field kinds, implicitly numbered from ProductCode at 1 to MfgDate at 7.
''' </summary>
Public Enum eICSField
    ProductCode = 1
    SerialBatch
    UseByDate
    PalletBarcode
    ProductBarcode
    Qty
    MfgDate
End Enum
