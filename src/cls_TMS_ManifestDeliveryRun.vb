''' <summary>
''' Holds one link row between a manifest and a delivery run.
''' </summary>
Public Class cls_TMS_ManifestDeliveryRun
    Public ID As Long
    Public ManifestID As Long
    Public DeliveryRunID As Long
End Class
