''' <summary>
''' Status of a prompt payment.
''' </summary>
Public Enum ePromptPaymentStatus
    Entered = 0
    Corrected = 1
    Correcting = 2
    Cancelled = 3
End Enum
