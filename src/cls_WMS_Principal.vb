' Describes a warehouse principal as a row of the WMS_WHArea-style WMS_Principal table, marked for
' synchronisation through its cls_Sync base. Fields flagged Sync:=True hold the principal's
' settings, mostly YesNoType switches plus a few counts and IDs. The ID, the Customer object, the
' per-product default list and _OrigUseCycleCounting are flagged Sync:=False. Links to the debtor
' and to the storage-calculation parameter are declared as GUID lookups into the Debtor and PARAM
' tables.
Imports icsSync
Imports icsSync.cls_Sync
Imports DBConnector

<Table("WMS_Principal", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_WMS_Principal
	Inherits cls_Sync
	''' <summary>
	''' ID is the one key field flagged Sync:=False; the cross-table links below are declared with
	''' GUID lookups instead.
	''' </summary>
	<Field(Sync:=False)>
	Public ID As Long
	''' <summary>
	''' Link to DEBTOR table.
	''' </summary>
	<Field(Sync:=True, DependantClass:="DBStructure.cls_Debtor", GUIDLookup:=True, GUIDLookupTable:="Debtor")>
	Public CustomerID As Long
	''' <summary>
	''' Active starts at Yes, while every other YesNoType field in this class starts at No.
	''' </summary>
	<Field(Sync:=True)>
	Public Active As YesNoType = YesNoType.Yes
	<Field(Sync:=True)>
  Public RFBarcodeFlag As YesNoType = YesNoType.No
  <Field(Sync:=True)>
  Public FreeStorageDays As Integer
  <Field(Sync:=True)>
  Public AllowPickSlipWithoutStock As YesNoType = YesNoType.No
  <Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.WMS_STORAGECALC_METHOD")> ' By GUID
  Public StorageCalcMethodID As Long
	<Field(Sync:=True)>
	Public RequireSecurity As YesNoType = YesNoType.No
	<Field(Sync:=True)>
  Public UseCycleCounting As YesNoType = YesNoType.No
  ''' <summary>
  ''' CycleCountLength starts at zero when nothing sets it.
  ''' </summary>
  <Field(Sync:=True)>
  Public CycleCountLength As Integer
  <Field(Sync:=True)>
  Public DespatchDocketFormatID As Long
  <Field(Sync:=True)>
	Public BinScanPickFlag As YesNoType = YesNoType.No
  <Field(Sync:=True)>
  Public BinScanReceiptFlag As YesNoType = YesNoType.No
  <Field(Sync:=True)>
  Public BinScanMovementFlag As YesNoType = YesNoType.No
  <Field(Sync:=True)>
  Public WarnBinNotEmpty As YesNoType = YesNoType.No
  <Field(Sync:=True)>
  Public AllowCreateProduct As YesNoType = YesNoType.No
  <Field(Sync:=True)>
  Public HoldPickupInvoicesUntilDeliveryFlag As YesNoType = YesNoType.No
  <Field(Sync:=True)>
  Public PromptForShippingDetails As YesNoType = YesNoType.No
  <Field(Sync:=True)>
  Public ChargeReceiverForStorage As YesNoType = YesNoType.No
  <Field(Sync:=True)>
  Public DontPrintDeliveryDocket As YesNoType = YesNoType.No
  <Field(Sync:=True)>
  Public ExcludeFromStorageCharges As YesNoType = YesNoType.No
  <Field(Sync:=True)>
  Public AutoEmailDespatchDocket As YesNoType = YesNoType.No
  <Field(Sync:=False)>
	Public Customer As New cls_Debtor
	<Field(Sync:=False)>
	Public ProductDefaultValues As New List(Of cls_WMS_PrincipalProdFieldDefault)
	''' <summary>
	''' Kept out of sync, it starts at No, the same default as UseCycleCounting.
	''' </summary>
	<Field(Sync:=False)>
	Public _OrigUseCycleCounting As YesNoType = YesNoType.No
End Class
