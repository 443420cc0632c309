''' <summary>
''' Holds one manifest line's IDs, status, order position, planning links and times as public
''' fields; the empty constructor leaves every field at its type default.
''' </summary>
Public Class cls_TMS_ManifestLine
    Public ID As Long
    Public ManifestID As Long
    Public ConsignmentID As Long
    Public CNItemLineID As Long
    Public LineStatusID As Long
    Public OrderPosition As Integer
    Public ManifestActivityID As Long
    Public LocalManifestCalculationMethodID As Long
    Public GPSStatusID As Long
    Public ManifestType As Integer
    Public ManifestFleetID As Long
    Public ActualArrivalTime As Date
    Public PrevPlanningID As Long
    Public NextPlanningID As Long
    Public LastMovementDate As Date

    Public Sub New()

    End Sub

End Class
