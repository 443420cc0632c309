''' <summary>
''' STOCK_MOVEMENT_STATUS codes (NumField1). Transferred is the status whose stock has been posted.
''' </summary>
Public Enum StockMovementStatus
    Transferred = 2
End Enum
