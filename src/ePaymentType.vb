''' <summary>
''' How a payment is made.
''' </summary>
Public Enum ePaymentType
    Unspecified = 0
    Cash = 1
    Cheque_Manual = 2
    Cheque_Auto = 3
    CreditCard = 4
    EFT_Manual = 5
    EFT_Auto = 6
    Voucher = 7
    Afterpay = 8
End Enum
