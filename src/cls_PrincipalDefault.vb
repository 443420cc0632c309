''' <summary>
''' Holds one principal default row: its keys, the two charging UOM IDs, audit fields and Active,
''' which starts as Yes. The underscored UOM code and description fields are filled only by reads
''' and are never written back.
''' </summary>
Public Class cls_PrincipalDefault

    Public ID As Long
    Public PrincipalID As Long
    Public WarehouseID As Long
    Public ProductGroupID As Long
    Public CustOrderChargingUOM As Long
    Public StockOrderChargingUOM As Long
    Public CreatedByID As Long
    Public UpdatedByID As Long
    Public DateCreated As Date
    Public DateUpdated As Date
    Public Active As DBConnector.YesNoType = DBConnector.YesNoType.Yes

    Public _CO_ChargingUOMCode As String
    Public _CO_ChargingUOMDesc As String
    Public _SO_ChargingUOMCode As String
    Public _SO_ChargingUOMDesc As String

End Class
