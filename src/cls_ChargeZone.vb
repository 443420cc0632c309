' Holds a charge zone's origin and destination depot and delivery zone IDs with transit days;
' underscore fields carry depot codes, descriptions and area IDs beside the stored keys.
Imports System.Web
Imports DBConnector


Public Class cls_ChargeZone

    Public ID As Long
    Public Code As String = ""
    Public Description As String = ""
    Public FromDepotID As Long
    Public ToDepotID As Long
    Public FromDeliveryZoneID As Long
    Public ToDeliveryZoneID As Long
    Public Active As DBConnector.YesNoType = DBConnector.YesNoType.Yes
    Public LastUpdated As DateTime
    Public TransitDays As Integer

    Public _FromDepotCode As String = ""
    Public _FromDepotDesc As String = ""
    Public _ToDepotCode As String = ""
    Public _ToDepotDesc As String = ""
    Public _FromAreaID As Long
    Public _ToAreaID As Long

End Class
