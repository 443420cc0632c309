''' <summary>
''' The kind of place a manifest starts or ends at (cls_TMS_Manifest.FromLocationType and
''' ToLocationType), numbered as ReferenceType.
''' </summary>
Public Enum e_LocationType
    PickupArea = 2
    Depot = 3
    SenderReceiver = 4
End Enum
