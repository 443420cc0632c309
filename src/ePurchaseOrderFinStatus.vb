''' <summary>
''' Financial status of a purchase order.
''' </summary>
Public Enum ePurchaseOrderFinStatus
    Entered = 1
    Priced = 2
    Invoiced = 3
    Cancelled = 4
End Enum
