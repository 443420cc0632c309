''' <summary>
''' One TMS_ContainerTracking row as public fields, filled and written by clsTMS_ContainerTracking.
''' </summary>
Public Class cls_TMS_ContainerTracking

    Public ID As Long
    Public ContainerID As Long
    Public StatusID As Long
    Public DepotID As Long
    Public ManifestID As Long
    Public ArrivedDate As Date
    Public SenderReceiverID As Long
    Public ConsignmentID As Long

End Class
