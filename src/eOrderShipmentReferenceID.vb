''' <summary>
''' The kind of order a shipment detail row belongs to: the ReferenceType value its readers filter on.
''' </summary>
Public Enum eOrderShipmentReferenceID
    CustomerOrder = ReferenceType.CUSTOMERORDER
End Enum
