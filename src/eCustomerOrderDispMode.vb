''' <summary>
''' Customer order display modes: Service is 1 and Sales is 2.
''' </summary>
Public Enum eCustomerOrderDispMode
    Service = 1
    Sales
End Enum
