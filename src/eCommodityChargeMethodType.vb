''' <summary>
''' Charge bases: Unit is 1, Cubic 2, Weight 3 and Length 4.
''' </summary>
Public Enum eCommodityChargeMethodType
    Unit = 1
    Cubic
    Weight
    Length
End Enum
