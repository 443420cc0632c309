''' <summary>
''' Which products a product lookup offers.
''' </summary>
Public Enum eProdSearchType
    AllStockGroupNonSerial = 1
    MakeOnly = 2
    PurchaseOnly = 3
    NonSaleableOnly = 4
End Enum
