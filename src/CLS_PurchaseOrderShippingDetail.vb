' Holds the shipping details for one purchase order within a shipment, as public fields with no
' logic of their own.
Imports DBConnector

Public Class cls_PurchaseOrderShippingDetail
    Public ID As Long
    Public ShipmentID As Long
    Public PurchaseOrderID As Long
    Public VesselName As String = ""
    ''' <summary>
    ''' Date fields that are never assigned keep Date.MinValue, which callers can check for.
    ''' </summary>
    Public DespatchDate As Date
    Public DespatchPortID As Long
    Public ArrivalPortID As Long
    Public ETADate As Date
    Public ArrivalDate As Date
    Public BillOfLadingNumber As String = ""
    Public BillOfLadingDate As Date
    Public CopyDocsReceived As Date
    Public OriginalDocsReceived As Date
    Public PassedOnDate As Date
    Public PassedOnNote As String = ""
    Public CustomerDeliveryDate As Date
    Public EnteredDate As Date
    Public EnteredByID As Long
    Public LastUpdated As Date
    Public LastUpdatedByID As Long
    ''' <summary>
    ''' New records start active.
    ''' </summary>
    Public Active As YesNoType = YesNoType.Yes
End Class
