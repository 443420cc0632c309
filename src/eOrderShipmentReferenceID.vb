''' <summary>
''' The kind of order a shipment detail row belongs to.
''' </summary>
Public Enum eOrderShipmentReferenceID
    CustomerOrder = 1
End Enum
