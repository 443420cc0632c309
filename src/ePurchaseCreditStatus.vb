''' <summary>
''' Status of a purchase credit.
''' </summary>
Public Enum ePurchaseCreditStatus
    None = 0
    Entered = 1
    Requested = 2
    PickJobGenerated = 3
    Despatched = 4
End Enum
