''' <summary>
''' Holds a manifest container row linked by ManifestID and ContainerID.
''' </summary>
Public Class cls_TMS_ManifestContainer
	Public ID As Long
	Public ContainerNo As String = ""
	Public SealNo As String = ""
	Public ManifestID As Long
	Public DeHire As String = ""
	Public ContainerID As Long
End Class
