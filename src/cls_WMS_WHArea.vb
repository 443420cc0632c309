' Describes a warehouse area row in the WMS_WHArea table, synced through cls_Sync. Each row places
' an area code and description inside a warehouse and ties it to a temperature zone, a principal
' and a DG class. These links are declared as GUID lookups into WMS_Warehouse, PARAM and
' WMS_Principal. The underscore-prefixed code and description strings are flagged Sync:=False and
' start empty.
Imports icsSync
Imports icsSync.cls_Sync

<Table("WMS_WHArea", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_WMS_WHArea
  Inherits cls_Sync

  <Field(Sync:=False)>
  Public ID As Long
  ''' <summary>
  ''' Only this link carries a FilterName, WarehouseId.
  ''' </summary>
  <Field(Sync:=True, DependantClass:="DBStructure.cls_WMS_Warehouse", GUIDLookup:=True, GUIDLookupTable:="WMS_Warehouse", FilterName:="WarehouseId")>
  Public WarehouseID As Long
  <Field(Sync:=True)>
  Public AreaCode As String = ""
  <Field(Sync:=True)>
  Public Description As String = ""
  <Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.TEMPERATURE_ZONE")> ' By GUID
  Public TemperatureZoneID As Long
  <Field(Sync:=True, DependantClass:="DBStructure.cls_WMS_Principal", GUIDLookup:=True, GUIDLookupTable:="WMS_Principal")>
  Public PrincipalID As Long
  <Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.DG_CLASS")> ' By GUID
  Public DGClassID As Long
  ''' <summary>
  ''' Active is an Integer that defaults to 1, unlike the YesNoType Active field on
  ''' cls_WMS_Principal.
  ''' </summary>
  <Field(Sync:=True)>
  Public Active As Integer = 1
  <Field(Sync:=True)>
  Public LastUpdated As Date
  <Field(Sync:=False)>
  Public _PrincipalCode As String = ""
  <Field(Sync:=False)>
  Public _PrincipalDescription As String = ""
  <Field(Sync:=False)>
  Public _WarehouseCode As String = ""
  <Field(Sync:=False)>
  Public _WarehouseDescription As String = ""
  <Field(Sync:=False)>
  Public _TemperatureZoneCode As String = ""
  <Field(Sync:=False)>
  Public _TemperatureZoneDescription As String = ""
  <Field(Sync:=False)>
  Public _DGClassCode As String = ""
  <Field(Sync:=False)>
  Public _DGClassDescription As String = ""

End Class
