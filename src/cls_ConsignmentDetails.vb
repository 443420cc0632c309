''' <summary>
''' Consignment details for a manifest; Position and ContainerID start at -1 rather than 0, and
''' PlanningIDs starts as an empty, non-null list.
''' </summary>
Public Class cls_ConsignmentDetails
    Public ConsignmentID As Long
    Public ConsignmentNo As String = ""
    Public ReferenceNo As String = ""
    Public ManifestLineType As e_ManifestType
    Public PlanningIDs As New List(Of Long)
    Public ManifestID As Long
    Public ManifestFleetID As Long
    Public ManifestStatusID As Long
    Public Position As Integer = -1
    Public ContainerID As Long = -1
End Class
