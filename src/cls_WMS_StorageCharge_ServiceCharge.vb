''' <summary>
''' Links one storage charge to one service charge by their IDs.
''' </summary>
Public Class cls_WMS_StorageCharge_ServiceCharge
    Public ID As Long
    Public StorageChargeID As Long
    Public ServiceChargeID As Long
End Class
