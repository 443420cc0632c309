''' <summary>
''' The NumField1 of a service charge code: which kind of service it charges.
''' </summary>
Public Enum eServiceCodeType
    Warehouse_Services = 1
    Transport_Services = 2
End Enum
