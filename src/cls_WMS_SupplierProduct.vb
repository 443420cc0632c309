' Holds one row of the WMS_SupplierProduct table as public fields. It has no methods, so its
' behaviour comes from the inherited icsSync.cls_Sync base and the attributes on each field. Each
' attribute says whether that field is carried, and for key fields it names the table and class
' its GUID is looked up through. Fields marked Sync:=False are ID and the underscore-prefixed
' values at the end.
Imports System.Reflection.Emit
Imports CBLanguage
Imports VB = Microsoft.VisualBasic
Imports DBConnector
Imports CentralHandler
Imports CommonLibrary

''' <summary>
''' SyncType names the same type the class inherits from, so keep this attribute in step with the
''' Inherits line if either changes.
''' </summary>
<icsSync.cls_Sync.Table("WMS_SupplierProduct", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_WMS_SupplierProduct
	Inherits icsSync.cls_Sync

	''' <summary>
	''' Unlike the Int64 key fields below, ID has no GUIDLookup and is marked Sync:=False.
	''' </summary>
	<icsSync.cls_Sync.Field(Sync:=False)>
	Public ID As Int64

	''' <summary>
	''' ProductID and SupplierID resolve through the Product and Creditor tables. UOMID, both
	''' currency IDs and ApprovalStatusID all resolve through the shared PARAM table, each naming
	''' its own Param class.
	''' </summary>
	<icsSync.cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="Product", DependantClass:="DBStructure.cls_Product")>
	Public ProductID As Int64

	<icsSync.cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="Creditor", DependantClass:="DBStructure.cls_Creditor")>
	Public SupplierID As Int64

	<icsSync.cls_Sync.Field(Sync:=True, GUIDLookup:=True, DependantClass:="Param.UNIT_OF_MEASURE", GUIDLookupTable:="PARAM")>
	Public UOMID As Int64

	<icsSync.cls_Sync.Field(Sync:=True)>
	Public ProductCode As String = ""

	<icsSync.cls_Sync.Field(Sync:=True)>
	Public ProductDescription As String = ""

	''' <summary>
	''' CurrentPrice, CurrentDate and CurCurrencyID form one price set, mirrored by PreviousPrice,
	''' PreviousDate and PrevCurrencyID.
	''' </summary>
	<icsSync.cls_Sync.Field(Sync:=True)>
	Public CurrentPrice As Double

	<icsSync.cls_Sync.Field(Sync:=True)>
	Public CurrentDate As Date

	<icsSync.cls_Sync.Field(Sync:=True, GUIDLookup:=True, DependantClass:="Param.CURRENCY_TYPE", GUIDLookupTable:="PARAM")>
	Public CurCurrencyID As Int64

	<icsSync.cls_Sync.Field(Sync:=True)>
	Public PreviousPrice As Double

	<icsSync.cls_Sync.Field(Sync:=True)>
	Public PreviousDate As Date

	<icsSync.cls_Sync.Field(Sync:=True, GUIDLookup:=True, DependantClass:="Param.CURRENCY_TYPE", GUIDLookupTable:="PARAM")>
	Public PrevCurrencyID As Int64

	''' <summary>
	''' A new record starts with Ranking 1 rather than 0.
	''' </summary>
	<icsSync.cls_Sync.Field(Sync:=True)>
	Public Ranking As Integer = 1

	<icsSync.cls_Sync.Field(Sync:=True)>
	Public MinOrderQty As Double

	<icsSync.cls_Sync.Field(Sync:=True)>
	Public LeadTime As Decimal

	<icsSync.cls_Sync.Field(Sync:=True)>
	Public OrderMultiple As Double

	<icsSync.cls_Sync.Field(Sync:=True)>
	Public FreightDetails As String = ""

	<icsSync.cls_Sync.Field(Sync:=True)>
	Public Comments As String = ""

	''' <summary>
	''' A new record starts as Active=Yes, while DirectDelivery below has no initializer and so
	''' starts at the enum's zero value.
	''' </summary>
	<icsSync.cls_Sync.Field(Sync:=True)>
	Public Active As DBConnector.YesNoType = DBConnector.YesNoType.Yes

	<icsSync.cls_Sync.Field(Sync:=True)>
	Public LastUpdated As Date

	<icsSync.cls_Sync.Field(Sync:=True, GUIDLookup:=True, DependantClass:="Param.SUPP_PROD_APPROVAL_STATUS", GUIDLookupTable:="PARAM")>
	Public ApprovalStatusID As Int64

	<icsSync.cls_Sync.Field(Sync:=True)>
	Public ApprovedDate As Date

	<icsSync.cls_Sync.Field(Sync:=True)>
	Public ReviewDate As Date

	<icsSync.cls_Sync.Field(Sync:=True)>
	Public ApprovalNotes As String = ""

	''' <summary>
	''' The seven Deliv fields, suffixed Mo through Su, each start at 0.
	''' </summary>
	<icsSync.cls_Sync.Field(Sync:=True)>
	Public DelivMo As Integer = 0

	<icsSync.cls_Sync.Field(Sync:=True)>
	Public DelivTu As Integer = 0

	<icsSync.cls_Sync.Field(Sync:=True)>
	Public DelivWe As Integer = 0

	<icsSync.cls_Sync.Field(Sync:=True)>
	Public DelivTh As Integer = 0

	<icsSync.cls_Sync.Field(Sync:=True)>
	Public DelivFr As Integer = 0

	<icsSync.cls_Sync.Field(Sync:=True)>
	Public DelivSa As Integer = 0

	<icsSync.cls_Sync.Field(Sync:=True)>
	Public DelivSu As Integer = 0

	<icsSync.cls_Sync.Field(Sync:=True)>
	Public DirectDelivery As DBConnector.YesNoType

       '20428 Changes
       <icsSync.cls_Sync.Field(Sync:=True)>
	Public TariffCode As String = ""

	''' <summary>
	''' Both percentage fields start at 0.
	''' </summary>
	<icsSync.cls_Sync.Field(Sync:=True)>
	Public ImportDutyPct As Double = 0

	<icsSync.cls_Sync.Field(Sync:=True)>
	Public PurchaseFreightPct As Double = 0

	<icsSync.cls_Sync.Field(Sync:=True)>
       Public Barcode As String = ""

       'Non-persistent values....

       <icsSync.cls_Sync.Field(Sync:=False)>
	Public _OrigCurrentPrice As Double

	''' <summary>
	''' _OrigCurrentPrice, _OrigCurrentDate and _OrigCurCurrencyID shadow the three current-price
	''' fields and, like _CurrencyCode and _UpdateOtherRankings, are marked Sync:=False.
	''' </summary>
	<icsSync.cls_Sync.Field(Sync:=False)>
	Public _OrigCurrentDate As Date

	<icsSync.cls_Sync.Field(Sync:=False)>
	Public _OrigCurCurrencyID As Int64

	'Used to assist displayed currency
	<icsSync.cls_Sync.Field(Sync:=False)>
	Public _CurrencyCode As String

	''' <summary>
	''' This is to determin if the rankings of other products should be updated when this record is updated <br/>
	''' </summary>
	<icsSync.cls_Sync.Field(Sync:=False)>
	Public _UpdateOtherRankings As Boolean


End Class
