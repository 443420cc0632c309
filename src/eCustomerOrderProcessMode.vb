''' <summary>
''' Customer order process modes: Order is 1 and Despatch is 2.
''' </summary>
Public Enum eCustomerOrderProcessMode
    Order = 1
    Despatch
End Enum
