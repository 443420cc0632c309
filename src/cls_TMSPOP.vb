''' <summary>
''' Plain data holder for a POP record: driver, reason, position, signature image and timestamps.
''' POPCNItemLines is Nothing until a caller assigns a list.
''' </summary>
Public Class cls_TMSPOP
    Public ID As Long
    Public DriverID As Long
    Public ReasonID As Long
    Public ReasonNote As String = ""
    Public Lat As Double
    Public [Long] As Double
    Public Signature As Image
    Public ConsignmentID As Long
    Public ManifestID As Long
    Public DateTime As DateTime
    Public DateArrived As DateTime
    Public ProcessedDatetime As DateTime
    Public POPCNItemLines As List(Of cls_TMS_POP_CNItemLine)

End Class
