''' <summary>
''' Holds one TMS_GPSDriver row, with _OrigFleetID keeping the loaded fleet.
''' </summary>
Public Class cls_TMS_GPSDriver
    Public ID As Long
    Public DriverID As Long
    Public GPSDriverID As Long
    Public FleetID As Long

    Public _OrigFleetID As Long


End Class
