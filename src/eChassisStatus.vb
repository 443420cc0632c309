''' <summary>
''' Chassis states, implicitly numbered from CreditNote at 1 to Void at 10.
''' </summary>
Public Enum eChassisStatus
    CreditNote = 1
    Invoice
    InStock
    Consignment
    OnOrder
    Production
    Repair
    Scrapped
    Returned
    Void
End Enum
