''' <summary>
''' Consignment event kinds: Pickup is 0, Delivery 1 and Audit 2.
''' </summary>
Public Enum eConsignmentEventType
    Pickup = 0
    Delivery = 1
    Audit = 2
End Enum
