' Defines the purchase order record, its extra-charge rows, and a cached lookup that maps purchase
' order status enum values to rows of the PURCHASE_ORDER_STATUS parameter table and back. The
' status helper loads its DataView on first use, keeps it in a shared field and re-filters it on
' every call. The two record classes derive from the sync base class and carry Table and Field
' attributes that name their table and flag which fields are synced and which resolve through a
' GUID lookup to another table. A purchase order holds its lines and extra charges in arrays,
' which Clone copies element by element so the copy can be edited apart from the original.
Imports DBConnector
Imports icsSync.cls_Sync

Public Class clsPurchaseOrderStatusVar
	''' <summary>
	''' Shared across all callers and loaded lazily. It is only assigned in LoadData, which runs
	''' only while it is Nothing, so once loaded it is kept for the life of the process and later
	''' parameter rows are not seen.
	''' </summary>
	Shared _dtvView As DataView

	''' <summary>
	''' Fetches the PURCHASE_ORDER_STATUS rows as a DataView. Any exception goes to the connection's
	''' error handler before the assignment happens, so _dtvView stays Nothing and the next lookup
	''' tries to load again.
	''' </summary>
	Private Shared Sub LoadData(ByVal typConnection As clsConnectionVars)
		Try
			_dtvView = typConnection.prmParameters.GetParamDataView("PURCHASE_ORDER_STATUS", True, False)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	'Purpose: Returns the requested field from the purchase_order_status lookup for the given status
	'Accepts: eStatus - the status to look in
	'Returns: the field's value, or an empty string if not found
	Public Shared Function GetValue(ByVal eStatus As ePurchaseOrderStatus, ByVal typConnection As clsConnectionVars, Optional ByVal eField As ManageParameters.ReturnTypes = ManageParameters.ReturnTypes.ID) As String
		Dim sReturnValue As String = ""

		Try
			If _dtvView Is Nothing Then
				LoadData(typConnection)
			End If
			' Reached when loading failed. The caller gets an empty string rather than an
			' exception.
			If _dtvView Is Nothing Then Return ""

			' NumField1 holds the enum's integer value, so status 3 becomes the filter "NumField1
			' = 3". The filter stays on the shared view after return, so every call sets its own
			' before reading.
			_dtvView.RowFilter = "NumField1 = " & CInt(eStatus)
			If _dtvView.Count > 0 Then
				' The enum member's name is used as the column name, so the default ReturnTypes.ID
				' reads the ID column. When several rows match, the first in view order wins.
				sReturnValue = CStr(_dtvView(0).Item(eField.ToString))
			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sReturnValue
	End Function

	''' <summary>
	''' Works as the reverse of GetValue: it takes a parameter-row ID, such as a purchase order's
	''' StatusID, and returns the enum value stored in that row's NumField1.
	''' </summary>
	Public Shared Function GetEnumValue(ByVal lStatusID As Int64, ByVal typConnection As clsConnectionVars) As ePurchaseOrderStatus
		' Left at its default of 0 when no row matches, the view cannot be loaded or the
		' conversion throws. A result of 0 therefore cannot be told apart from a status whose
		' NumField1 is 0.
		Dim ePOStatus As ePurchaseOrderStatus

		Try
			If _dtvView Is Nothing Then
				LoadData(typConnection)
			End If
			If _dtvView Is Nothing Then Return 0

			' IDs are matched directly, e.g. lStatusID 12 gives the filter "ID = 12". This
			' replaces whatever filter GetValue left on the view.
			_dtvView.RowFilter = "ID = " & lStatusID
			If _dtvView.Count > 0 Then
				ePOStatus = CType(_dtvView(0).Item("NumField1"), ePurchaseOrderStatus)
			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return ePOStatus

	End Function

End Class

''' <summary>
''' Maps the class to the PurchaseOrder table and marks it for synchronisation.
''' </summary>
<Table("PurchaseOrder", IsSync:=True, SyncType:="lantaviaSync.cls_Sync")>
Public Class cls_PurchaseOrder
	Inherits icsSync.cls_Sync

	''' <summary>
	''' Fields marked Sync:=True are flagged for synchronisation, while ID and the working fields
	''' further down are not. GUIDLookup fields hold a local row ID and name the table and class
	''' that row belongs to. IgnoreValidation is set only on the user and creditor invoice
	''' references.
	''' </summary>
	<Field(Sync:=False)> Public ID As Int64
	<Field(Sync:=True)> Public OrderNo As String = ""
	<Field(Sync:=True)> Public BackOrderNo As String = ""
	<Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="WMS_Principal", DependantClass:="DBStructure.cls_WMS_Principal")> Public PrincipalID As Int64
	<Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="Creditor", DependantClass:="DBStructure.cls_Creditor")> Public SupplierID As Int64
	<Field(Sync:=True)> Public SupplierManFlag As YesNoType = YesNoType.No
	<Field(Sync:=True)> Public SupplierName As String = ""
	<Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="Address", DependantClass:="DBStructure.cls_Address")> Public SupplierAddressID As Int64
	<Field(GUIDLookup:=True, GUIDLookupTable:="SenderReceiver", DependantClass:="DBStructure.cls_SenderReceiver", Sync:=False)> Public SupplierSenderReceiverID As Int64 = 0
	<Field(Sync:=True)> Public SupplierContact As String = ""
	<Field(Sync:=True)> Public SupplierTelephone As String = ""
	<Field(Sync:=True)> Public SupplierFax As String = ""
	<Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="WMS_Warehouse", FilterName:="WarehouseId", DependantClass:="DBStructure.cls_WMS_Warehouse")> Public WarehouseID As Int64
	<Field(Sync:=True)> Public ReceiverManFlag As YesNoType = YesNoType.No
	<Field(Sync:=True)> Public ReceiverName As String = ""
	<Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="Address", DependantClass:="DBStructure.cls_Address")> Public ReceiverAddressID As Int64
	<Field(Sync:=True)> Public ReceiverContact As String = ""
	<Field(Sync:=True)> Public ReceiverTelephone As String = ""
	<Field(Sync:=True)> Public OrderDate As Date
	<Field(Sync:=True)> Public DateWanted As Date
	<Field(Sync:=True)> Public AllowEarlyFlag As YesNoType = YesNoType.Yes
	<Field(Sync:=True)> Public AllowBackorderFlag As YesNoType = YesNoType.Yes
	<Field(Sync:=True)> Public ShipVia As String = ""
	<Field(GUIDLookup:=True, GUIDLookupTable:="CustomerOrder", DependantClass:="DBStructure.cls_CustomerOrder", Sync:=False)> Public CustomerOrderID As Int64
	<Field(Sync:=True)> Public Reference As String = ""
	<Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.PURCHASE_ORDER_TYPE")> Public OrderTypeID As Int64
	<Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="User", DependantClass:="ICS_Security.cls_User", IgnoreValidation:=True)> Public EnteredByID As Int64
	<Field(Sync:=True)> Public PrintedFlag As YesNoType = YesNoType.No
	<Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.CURRENCY_TYPE")> Public CurrencyID As Int64
	<Field(Sync:=True)> Public BuyExchangeRate As Double
	<Field(Sync:=True)> Public BuyExchangeRateOrig As Double
	<Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.CURRENCY_TYPE")>
	Public OrigCurrencyID As Int64
	<Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.PURCHASE_ORDER_STATUS")>
	Public StatusID As Int64
	<Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.PURCHASE_ORDER_FIN_STATUS")>
	Public FinancialStatusID As Int64
	<Field(Sync:=True)> Public ETADate As Date
	<Field(Sync:=True)> Public Instructions As String = ""
	<Field(Sync:=True)> Public OrderNotes As String = ""
	<Field(Sync:=True)> Public DeliveryDocketNo As String = ""
	<Field(Sync:=True)> Public ReceiptDate As Date
	<Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="User", DependantClass:="ICS_Security.cls_User", IgnoreValidation:=True)> Public ReceiptedByID As Int64
	<Field(Sync:=True)> Public ReceiptNotes As String = ""
	<Field(Sync:=True)> Public SubTotal As Double
	<Field(Sync:=True)> Public TotalExtraCharges As Double
	<Field(Sync:=True)> Public Tax As Double
	<Field(Sync:=True)> Public TotalAmount As Double

	''' <summary>
	''' A second set of totals alongside SubTotal, TotalExtraCharges, Tax and TotalAmount, kept and
	''' synced as separate columns.
	''' </summary>
	<Field(Sync:=True)> Public LocalSubTotal As Double
	<Field(Sync:=True)> Public LocalTotalExtraCharges As Double
	<Field(Sync:=True)> Public LocalTax As Double
	<Field(Sync:=True)> Public LocalTotalAmount As Double

	<Field(GUIDLookup:=True, GUIDLookupTable:="ChargeZone", DependantClass:="DBStructure.cls_ChargeZone", Sync:=False)> Public ChargeZoneID As Int64
	<Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="User", DependantClass:="ICS_Security.cls_User", IgnoreValidation:=True)> Public LastUpdatedByID As Int64
	<Field(Sync:=True)> Public LastUpdated As Date
	<Field(Sync:=True)> Public OverseasOrder As YesNoType = YesNoType.No
	<Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="FMS_CreditorInvoice", DependantClass:="DBStructure.cls_FMS_CreditorInvoice", IgnoreValidation:=True)> Public InvoiceID As Int64
	<Field(Sync:=True)> Public MaxNumberUsed As Integer
	<Field(Sync:=True)> Public ExtMovementFlag As YesNoType = YesNoType.No

	<Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="User", DependantClass:="ICS_Security.cls_User", IgnoreValidation:=True)> Public AuthorisedByID As Int64

	<Field(Sync:=True)> Public ExportedDate As Date
	<Field(Sync:=True)> Public CostsNotUpdated As YesNoType = YesNoType.No

	<Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.INCOTERMS")> Public IncotermID As Int64
	<Field(Sync:=True)> Public CostPort As String
	<Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.PURCHASE_PAYMENT_TERMS")> Public PaymentTermsID As Int64

	<Field(Sync:=True)> Public SalesOrderID As Int64
	<Field(Sync:=True)> Public DateCreated As Date

	<Field(Sync:=False)> Public IsReCalcExchangeRate As Integer

	<Field(Sync:=True)> Public AllowReceiptByCarton As YesNoType = YesNoType.No
	<Field(Sync:=True)> Public ExpectedCartons As Integer
	<Field(Sync:=True)> Public TotalCartons As Integer
	<Field(Sync:=True)> Public ActualReceiptDate As Date

	''' <summary>
	''' The child collections, the address objects and all underscore-prefixed working values are
	''' flagged Sync:=False. Unlike the two arrays, the Lists and addresses are created here and are
	''' not replaced by Clone.
	''' </summary>
	<Field(Sync:=False)> Public PurchaseOrderLines() As cls_PurchaseOrderLine
	<Field(Sync:=False)> Public PurchaseOrderExtraCharges() As cls_PurchaseOrderExtraCharges
	<Field(Sync:=False)> Public PalletTrackingLines As New List(Of cls_WMS_PalletTracking)
	<Field(Sync:=False)> Public SupplierAddress As New cls_Address
	<Field(Sync:=False)> Public ReceiverAddress As New cls_Address
	<Field(Sync:=False)> Public _IsReceipt As Boolean
	<Field(Sync:=False)> Public _ReceiptDetailsChanged As Boolean
	<Field(Sync:=False)> Public _CreateBackOrder As Boolean
	<Field(Sync:=False)> Public _DebtorID As Int64
	<Field(Sync:=False)> Public _IsSundry As Boolean
	''' <summary>Order-level discount; nothing stores it, so it stays 0.</summary>
	<Field(Sync:=False)> Public Discount As Double
	<Field(Sync:=False)> Public _WarehouseSingleBin As Boolean
	<Field(Sync:=False)> Public _WarehouseInStocktake As Boolean = False
	<Field(Sync:=False)> Public _OrigStatusID As Int64
	<Field(Sync:=False)> Public _SupplierCode As String
	<Field(Sync:=False)> Public _OrigLinesReceived As DataView
	<Field(Sync:=False)> Public _SuppCreditorGroupID As Int64
	<Field(Sync:=False)> Public _UsePromotionPricing As Boolean
	<Field(Sync:=False)> Public _PromotionProductID As Int64
	<Field(Sync:=False)> Public _bIsImport As Boolean = False
	<Field(Sync:=False)> Public PurchaseOrderCostDetails As New List(Of cls_PurchaseOrderCostDetail)

	<Field(Sync:=False)> Public _AutoPrintInstruction1 As String = ""
	<Field(Sync:=False)> Public _AutoPrintInstruction2 As String = ""
	<Field(Sync:=False)> Public _UpdateExchangeRate As Boolean = False

	''' <summary>
	''' Starts both arrays empty rather than Nothing, so Clone can take their Count without a null
	''' check.
	''' </summary>
	Public Sub New()
		PurchaseOrderLines = New cls_PurchaseOrderLine() {}
		PurchaseOrderExtraCharges = New cls_PurchaseOrderExtraCharges() {}
	End Sub

	''' <summary>
	''' Returns a shallow MemberwiseClone with new arrays of cloned lines and extra charges. The
	''' Lists, address objects and _OrigLinesReceived are still shared with the original, so changes
	''' to them show in both.
	''' </summary>
	Public Function Clone(ByVal typConnection As clsConnectionVars) As cls_PurchaseOrder
		Dim cLinesCopy As cls_PurchaseOrder
		cLinesCopy = Me.MemberwiseClone()

		Try
			'Deep clone on array of lines and extra charges
			Dim typLines(Me.PurchaseOrderLines.Count - 1) As cls_PurchaseOrderLine
			For i As Integer = 0 To typLines.Count - 1
				' Each line is cloned through its own Clone, which needs the connection, whereas
				' extra charges are cloned without it.
				typLines(i) = Me.PurchaseOrderLines(i).Clone(typConnection)
			Next
			cLinesCopy.PurchaseOrderLines = typLines

			Dim typCharges(Me.PurchaseOrderExtraCharges.Count - 1) As cls_PurchaseOrderExtraCharges
			For i As Integer = 0 To typCharges.Count - 1
				typCharges(i) = Me.PurchaseOrderExtraCharges(i).Clone
			Next
			cLinesCopy.PurchaseOrderExtraCharges = typCharges

		Catch ex As Exception
			' If a Clone call throws, the error is reported and the copy is still returned. It
			' then refers to the original's array for any collection not yet replaced.
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return cLinesCopy
	End Function

End Class

''' <summary>
''' Maps extra-charge rows to the PurchaseOrderExtraCharges table. PurchaseOrderID links each row
''' back to its order through a GUID lookup.
''' </summary>
<Table("PurchaseOrderExtraCharges", IsSync:=True, SyncType:="lantaviaSync.cls_Sync")>
Public Class cls_PurchaseOrderExtraCharges
	Inherits icsSync.cls_Sync

	<Field(Sync:=False)> Public ID As Int64
	<Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PurchaseOrder", DependantClass:="DBStructure.cls_PurchaseOrder")> Public PurchaseOrderID As Int64
	<Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="ExtraCharge", DependantClass:="DBStructure.cls_ExtraCharge")> Public ChargeID As Int64
	<Field(Sync:=True)> Public ChargePriority As Integer
	<Field(Sync:=True)> Public ChargeQuantity As Integer
	<Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.TAX")> Public ChargeTaxID As Int64
	<Field(Sync:=True)> Public TaxRate As Double
	<Field(Sync:=True)> Public Tax As Double
	<Field(Sync:=True)> Public ChargeTotal As Double
	<Field(Sync:=True)> Public Comment As String = ""
	<Field(Sync:=True)> Public ManualOverride As Integer
	<Field(Sync:=True)> Public ChargeRate As Decimal
	<Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.UNIT_OF_MEASURE")> Public ChargeUOMID As Int64
	<Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.PRODUCT_GROUP")> Public ProductGroupID As Int64
	<Field(Sync:=True)> Public LocalChargeTotal As Double

	<Field(Sync:=False)> Public _ChargeCode As String = ""
	<Field(Sync:=False)> Public _ChargeDesc As String = ""

	''' <summary>
	''' MemberwiseClone is enough here because every field is a number or an immutable String, so
	''' the copy shares no mutable state with the original.
	''' </summary>
	Public Function Clone() As cls_PurchaseOrderExtraCharges
		Return DirectCast(MemberwiseClone(), cls_PurchaseOrderExtraCharges)
	End Function

End Class
