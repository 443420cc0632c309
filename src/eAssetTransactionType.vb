''' <summary>
''' Asset transaction kinds numbered 1 to 6, from Initial to ReverseDisposal.
''' </summary>
Public Enum eAssetTransactionType
    Initial = 1
    Update = 2
    Disposal = 3
    Depreciation = 4
    Transfer = 5
    ReverseDisposal = 6
End Enum
