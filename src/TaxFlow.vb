''' <summary>
''' A journal's SalePurchaseFlag: a positive amount is a sale, a negative one a purchase.
''' </summary>
Public Enum TaxFlow
    Purchase = 1
End Enum
