''' <summary>
''' Who a purchase credit is charged to; 0 means not set.
''' </summary>
Public Enum ePurchaseCreditCharged
    Customer = 1
End Enum
