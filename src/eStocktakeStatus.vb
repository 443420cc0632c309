''' <summary>
''' Stages of a stocktake, in order.
''' </summary>
Public Enum eStocktakeStatus
    Generated = 1
    CountSheetPrinted = 2
    CountCompleted = 3
    EntryCompleted = 4
    Updated = 5
    Cancelled = 6
    CreatedTransCancelled = 7
End Enum
