''' <summary>
''' Financial status of a purchase credit.
''' </summary>
Public Enum ePurchaseCreditFinStatus
    Entered = 1
    Priced = 2
    Invoiced = 3
End Enum
