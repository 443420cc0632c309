''' <summary>
''' Holds a pickup/delivery area. Its ID, Code, Description, Notes and UserDef1–4 are the values
''' clsPickupDeliveryArea_ML writes to the per-language table, with ID stored there as
''' PickupDeliveryAreaID.
''' </summary>
Public Class cls_PickupDeliveryArea

    Public ID As Long
    Public Code As String = ""
    Public Description As String = ""
    Public DepotID As Long
    Public DeliveryZoneID As Long
    Public Notes As String = ""
    Public Active As DBConnector.YesNoType = DBConnector.YesNoType.Yes
    Public LastUpdated As DateTime
    Public UserDef1 As String = ""
    Public UserDef2 As String = ""
    Public UserDef3 As String = ""
    Public UserDef4 As String = ""
    ''' <summary>
    ''' OnforwardFlag and DepotFlag start as No, while Active starts as Yes.
    ''' </summary>
    Public OnforwardFlag As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public OnforwarderID As Long
    Public DepotFlag As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public SubcontractorID As Long
    Public DeliveryRunID As Long

    ''' <summary>
    ''' Created empty with the object; the underscore fields after it hold depot and delivery zone
    ''' codes and names beside DepotID and DeliveryZoneID.
    ''' </summary>
    Public Depots As List(Of cls_PickupDeliveryAreaDepot) = New List(Of cls_PickupDeliveryAreaDepot)()
    Public _DepotCode As String = ""
    Public _DepotName As String = ""
    Public _DeliveryZoneCode As String = ""
    Public _DeliveryZoneDesc As String = ""

    ' ************************************************************************
    '   NEW FIELDS DEVELOPER
    '   ATTENTION ! Please ensure these are registered in the table listing
    '   ************************************************************************
End Class
