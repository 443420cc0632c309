''' <summary>
''' Holds one manifest-to-driver link row and its MainDriver value.
''' </summary>
Public Class cls_TMS_ManifestDriver
    Public ID As Long
    Public ManifestID As Long
    Public DriverID As Long
    Public MainDriver As Integer
End Class
