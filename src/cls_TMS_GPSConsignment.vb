''' <summary>
''' Holds a job as seen on two sides: GPS-prefixed fields for the GPS system and ICS-prefixed fields
''' for the matching consignment, manifest, fleet, unit and order position, each with its own
''' job-found flag. String fields start empty, ICSGPSSystemID and PODObtained start at 0, and date
''' fields keep their type's default value until set.
''' </summary>
Public Class cls_TMS_GPSConsignment
    Public ID As Long
    Public GPSConsignmentID As String = ""
    Public GPSUnitID As String = ""
    Public GPSJobFound As Integer
    Public GPSStatus As String = ""
    Public GPSText As String = ""
    Public GPSDateTime As DateTime
    Public ICSJobFound As Integer
    Public ICSTrackingID As Long
    Public ICSConsignmentID As Long
    Public ICSManifestID As Long
    Public ICSChangedDate As Date
    Public ICSGPSRequest As String = ""
    Public ICSGPSRequestDate As Date
    Public Active As Integer
    Public GPSFleetID As Long
    Public ICSFleetID As Long
    Public ICSUnitID As String = ""
    Public ICSOrderPosition As Integer
    Public GPSOrderPosition As Integer
    Public Processed As Integer
    Public ICSGPSSystemID As Long = 0
    Public GPSVehicle As String = ""
    Public GPSDriver As String = ""
    Public GPSStartTime As DateTime
    Public GPSPickupTime As DateTime
    Public GPSCompleteTime As DateTime
    Public PODRequested As DateTime
    Public PODObtained As Int32 = 0
End Class
