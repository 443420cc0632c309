''' <summary>
''' Point-of-sale payment types, each explicitly numbered from 1 to 12 with no gaps.
''' </summary>
Public Enum EnumPOSPaymentType
    Cash = 1
    Visa = 2
    MasterCard = 3
    Diners = 4
    Amex = 5
    EFTPOS = 6
    Cheque = 7
    Voucher = 8
    Other = 9
    CreditNote = 10
    Tyro = 11
    Afterpay = 12
End Enum
