''' <summary>
''' Purchase credit date fields: DeliverByDate is 0, DespatchDate 1 and CreditDate 2.
''' </summary>
Public Enum EnumPurchaseCreditDateNames
    DeliverByDate = 0
    DespatchDate
    CreditDate
End Enum
