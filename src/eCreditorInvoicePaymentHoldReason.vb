''' <summary>
''' Payment hold reasons, implicitly numbered from ExceedsPOAmount at 1 to ManualHold at 5.
''' </summary>
Public Enum eCreditorInvoicePaymentHoldReason
    ExceedsPOAmount = 1
    PONotReceipted
    IncorrectCategory
    AutomaticHold
    ManualHold
End Enum
