''' <summary>
''' Stock order states numbered 1 to 10. Cancelled and Exception are written as bracketed names.
''' </summary>
Public Enum StockOrderStatus
    Entered = 1
    Receipted = 2
    [Cancelled] = 3
    PartReceived = 4
    [Exception] = 5
    OnHold = 6
    PendingPickup = 7
    PickupCancelled = 8
    ReceiptedInternally = 9
    BatchComplete = 10
End Enum
