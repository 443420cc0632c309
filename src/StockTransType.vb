Public Enum StockTransType
    ''' <summary>
    ''' Every value is explicit and runs 1 to 23 without gaps, so reordering members leaves the
    ''' stored numbers unchanged.
    ''' </summary>
    STOCKRECEIPT = 1
    STOCKDESPATCH = 2
    STOCKMOVEMENT = 3
    RMJOB = 4
    STOCKADJUST = 5
    MFGJOBCOMPLETION = 6
    MFGJOBISSUE = 7
    BATCHCARDCOMPLETION = 8
    BATCHCARDISSUE = 9
    STOCKTAKE = 10
    STOCKPICK = 11
    PUTAWAY = 12
    PALLETDESPATCH = 13
    PURCHASECREDIT = 14
    STOCKREGRADE = 15
    REMOVESHIPPER = 16
    RETURNSHIPPER = 17
    TYREENTRY = 18
    REVERSEDESPATCH = 19
    STOCKRETURN = 20
    KITASSEMBLY = 21
    PALLETADJUST = 22
    PICKINGPROCESS = 23
End Enum
