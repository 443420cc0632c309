''' <summary>
''' TRACKING_LOCATION codes (NumField1) of the depots an item is tracked at, numbered as
''' e_LocationReferenceType where the place is the same (as e_TrackingLocations is).
''' </summary>
Public Enum TrackingLocationType
    DeliveryDepot = 2
    PickupDepot = 3
End Enum
