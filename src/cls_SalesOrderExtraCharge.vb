''' <summary>
''' Holds one extra charge on a sales order, linked through SalesOrderID to the SalesOrder lookup
''' table and through ChargeID and ChargeTaxID to PARAM lookups. The amounts and ManualOverride are
''' synced, while ID and the underscore fields are not; cls_SalesOrder keeps these objects in its
''' SalesOrderExtraCharges array.
''' </summary>
<icsSync.cls_Sync.Table("SalesOrderExtraCharge", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_SalesOrderExtraCharge
    Inherits icsSync.cls_Sync

    <icsSync.cls_Sync.Field(sync:=False)>
    Public ID As Long
    <icsSync.cls_Sync.Field(sync:=True, DependantClass:="DBStructure.cls_SalesOrder", GUIDLookup:=True, GUIDLookupTable:="SalesOrder")>
    Public SalesOrderID As Long
    <icsSync.cls_Sync.Field(sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.SALES_EXTRA_CHARGES")>
    Public ChargeID As Long
    <icsSync.cls_Sync.Field(sync:=True)>
    Public DiscPercent As Double
    <icsSync.cls_Sync.Field(sync:=True)>
    Public DiscAmount As Double
    <icsSync.cls_Sync.Field(sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.TAX")>
    Public ChargeTaxID As Long
    <icsSync.cls_Sync.Field(sync:=True)>
    Public Tax As Double
    <icsSync.cls_Sync.Field(sync:=True)>
    Public ChargeTotal As Double
    <icsSync.cls_Sync.Field(sync:=True)>
    Public LocalChargeTotal As Double
    <icsSync.cls_Sync.Field(sync:=True)>
    Public OnCostTotal As Double
    ''' <summary>
    ''' ManualOverride starts at No, like the unsynced _IsCost and _IsFreight flags. Nothing in this
    ''' class reads it or computes Tax, ChargeTotal or OnCostTotal.
    ''' </summary>
    <icsSync.cls_Sync.Field(sync:=True)>
    Public ManualOverride As DBConnector.YesNoType = DBConnector.YesNoType.No
    <icsSync.cls_Sync.Field(sync:=False)>
    Public _ChargeCode As String = ""
    <icsSync.cls_Sync.Field(sync:=False)>
    Public _ChargeDesc As String = ""
    <icsSync.cls_Sync.Field(sync:=False)>
    Public _IsCost As DBConnector.YesNoType = DBConnector.YesNoType.No
    <icsSync.cls_Sync.Field(sync:=False)>
    Public _IsFreight As DBConnector.YesNoType = DBConnector.YesNoType.No

End Class
