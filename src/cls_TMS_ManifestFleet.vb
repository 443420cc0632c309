''' <summary>
''' Object form of one TMS_ManifestFleet row, filled by Populate_TMS_ManifestFleet and written by
''' the insert and update builders; _VehicleType is loaded but never written back.
''' </summary>
Public Class cls_TMS_ManifestFleet

    Public ID As Long
    Public ManifestID As Long
    Public FleetID As Long
    Public Weight As Double
    Public Cubic As Double
    Public Items As Double
    Public Pallets As Double
    Public PalletSpaces As Double
    Public Consignments As Integer

    Public _VehicleType As String = ""

End Class
