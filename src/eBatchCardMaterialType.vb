''' <summary>
''' Material types: AdditionalRaw is 1, CleanFilter 2 and Drum 3.
''' </summary>
Public Enum eBatchCardMaterialType
    AdditionalRaw = 1
    CleanFilter
    Drum
End Enum
