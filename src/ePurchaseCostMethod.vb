''' <summary>
''' How a purchase order cost is spread over the order.
''' </summary>
Public Enum ePurchaseCostMethod
    RatePerOrder = 1
    RatePerOrderLine = 2
    RatePerUnit = 3
    RatePerWeightUnit = 4
    RatePerVolumeUnit = 5
    RatePerLengthUnit = 6
    PercentOnProductCost = 7
    PercentOnCostsSubTotal = 8
    PercentOnProductPlusOrderCosts = 9
    IsPurchaseValue = 10
    IsPurchaseCosts = 11
    IsPurchaseCosts3rdParty = 12
End Enum
