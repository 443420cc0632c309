''' <summary>
''' Consignment display modes, zero-based, from Normal at 0 to ReturnRequest at 5.
''' </summary>
Public Enum eConsignDispMode
    Normal = 0
    Pricing
    Quote
    ZeroCost
    Consolidated
    ReturnRequest
End Enum
