''' <summary>
''' Pick methods. Unknown is 0 and the rest follow implicitly, from FIFO at 1 to BinFullPick at 11.
''' </summary>
Public Enum EnumPickMethod
    Unknown = 0
    FIFO
    BinRangesRanking
    MatchesFullPickQty
    MatchesFullPallet
    PickClean
    DateUseBy
    DateManufactured
    ReceiptDate
    MinimumShelfLife
    PickFace
    BinFullPick
End Enum
