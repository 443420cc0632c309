''' <summary>
''' Asset processing modes, explicitly numbered 1 to 4.
''' </summary>
Public Enum eAssetProcessMode
    Asset = 1
    Transfer = 2
    Depreciation = 3
    Disposal = 4
End Enum
