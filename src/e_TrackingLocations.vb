''' <summary>
''' Where a consignment's planning row sits in the depot: the NumField1 of a TRACKING_LOCATION row,
''' numbered as e_LocationReferenceType where the place is the same (PickupBay 1, Entered 6).
''' </summary>
Public Enum e_TrackingLocations
    PickupBay = 1
    Entered = 6
    ArrivalBay = 9
    OffSite = 10
End Enum
