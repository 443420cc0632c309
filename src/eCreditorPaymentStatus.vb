''' <summary>
''' Payment states: Entered is 0 (the default), Corrected 1 and Correcting 2.
''' </summary>
Public Enum eCreditorPaymentStatus
    Entered = 0
    Corrected = 1
    Correcting = 2
End Enum
