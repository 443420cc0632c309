''' <summary>
''' Transport codes of manifest lines, as the TRACKING_STATUS Param rows hold them in NumField1.
''' They continue the codes of e_TrackingStatus.
''' </summary>
Public Class TMSDBEnums
    ''' <summary>
    ''' A line that is tracked but not yet under way: the manifest going in transit sets it Active.
    ''' </summary>
    Public Enum TrackingStatus
        Tracking = 32
    End Enum

    ''' <summary>
    ''' Where a manifest line currently stands on its trip.
    ''' </summary>
    Public Enum ManifestLineCurrentStatus
        AtPickup = 33
        AtDelivery = 34
    End Enum
End Class
