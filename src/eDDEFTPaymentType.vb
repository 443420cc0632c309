''' <summary>
''' EFT payment kinds: Payment is 1 and PromptPayment is 2.
''' </summary>
Public Enum eDDEFTPaymentType
    Payment = 1
    PromptPayment
End Enum
