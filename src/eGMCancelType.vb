''' <summary>
''' Cancel types: Delivery is 1 and Pickup is 2.
''' </summary>
Public Enum eGMCancelType
    Delivery = 1
    Pickup
End Enum
