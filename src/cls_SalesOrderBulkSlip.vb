' Describes a bulk picking slip record for the SalesOrderBulkSlip table, derived from the sync
' base class. A second small class links one slip to one delivery run, and a slip keeps those
' links in DeliveryRuns.
Imports icsSync.cls_Sync
Imports System.Data.SqlClient
Imports DBConnector

<Table("SalesOrderBulkSlip", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_SalesOrderBulkSlip
    Inherits icsSync.cls_Sync

    <Field(Sync:=False)> Public ID As Long
    <Field(Sync:=True)> Public SlipNumber As String = ""
    <Field(Sync:=True)> Public DateCreated As Date
    <Field(Sync:=True, DependantClass:="ICS_Security.cls_User", GUIDLookup:=True, GUIDLookupTable:="User")> Public CreatedByID As Long
    <Field(Sync:=True, DependantClass:="DBStructure.cls_Debtor", GUIDLookup:=True, GUIDLookupTable:="Debtor")> Public CustomerID As Long
    <Field(Sync:=True)> Public DateWanted As Date
    ''' <summary>
    ''' Besides its GUID lookup, WarehouseID is the only field here that carries a FilterName, set
    ''' to WarehouseId.
    ''' </summary>
    <Field(Sync:=True, DependantClass:="DBStructure.cls_WMS_Warehouse", GUIDLookup:=True, GUIDLookupTable:="WMS_Warehouse", FilterName:="WarehouseId")> Public WarehouseID As Long
    <Field(Sync:=True)> Public ManifestID As Long
    <Field(Sync:=True)> Public PrintNumber As Integer
    <Field(Sync:=True)> Public PrintNeededFlag As YesNoType = YesNoType.No
    <Field(Sync:=True)> Public ManifestCounter As Integer
    ''' <summary>
    ''' The list is created empty with each instance and flagged Sync:=False, so it is not among the
    ''' synced fields.
    ''' </summary>
    <Field(Sync:=False)> Public DeliveryRuns As New List(Of cls_SalesOrderBulkSlipDelivRun)

    <Field(Sync:=False)> Public _AllowPartialPicks As Boolean
    <Field(Sync:=False)> Public _OverPickStock As Boolean
    ''' <summary>
    ''' Unlike SlipNumber, this string has no initial value, so it starts as Nothing rather than an
    ''' empty string.
    ''' </summary>
    <Field(Sync:=False)> Public _DeliveryRunCodes As String


End Class

Public Class cls_SalesOrderBulkSlipDelivRun
    Public ID As Long
    Public SalesOrderBulkSlipID As Long
    Public DeliveryRunID As Long
End Class
