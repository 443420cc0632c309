' cls_WMS_ProdWH holds one product's stock settings and quantities in one warehouse. Its icsSync
' attributes map it to the WMS_ProdWH table and flag each field as synced or not, and foreign keys
' name a DependantClass and a GUIDLookupTable. Clone copies a record and gives the copy its own
' BinRanges array. cls_WMS_ProdWHBinRange is a plain record of one bin range per
' product-warehouse. clsCostUpdateMethodVar keeps the COST_UPDATE_METHOD parameter view in a
' shared field, loads it on first use, and translates between eCostUpdateMethod values and
' parameter rows.
Imports icsSync


<icsSync.cls_Sync.Table("WMS_ProdWH", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_WMS_ProdWH
	Inherits icsSync.cls_Sync
	Implements ICloneable


	''' <summary>
	''' ID is not synced, while the linked IDs below are synced with GUIDLookup on their named
	''' tables.
	''' </summary>
	<icsSync.cls_Sync.Field(Sync:=False)> Public ID As Long
	<icsSync.cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_WMS_Principal", GUIDLookup:=True, GUIDLookupTable:="WMS_Principal")> Public PrincipalID As Long
	<icsSync.cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_Product", GUIDLookup:=True, GUIDLookupTable:="Product")> Public ProductID As Long
	<icsSync.cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_WMS_Warehouse", GUIDLookup:=True, GUIDLookupTable:="WMS_Warehouse", FilterName:="WarehouseId")> Public WarehouseID As Long
	''' <summary>
	''' The running quantities are Sync:=False. SOHQty minus CommittedQty is the free stock that
	''' GetSubstituteProductSOH tests against a requested quantity.
	''' </summary>
	<icsSync.cls_Sync.Field(Sync:=False)> Public SOHQty As Double
	<icsSync.cls_Sync.Field(Sync:=False)> Public CommittedQty As Double
	<icsSync.cls_Sync.Field(Sync:=False)> Public MFGCommittedQty As Double
	<icsSync.cls_Sync.Field(Sync:=False)> Public FcstCommittedQty As Double
	<icsSync.cls_Sync.Field(Sync:=False)> Public OnOrderQty As Double
	<icsSync.cls_Sync.Field(Sync:=False)> Public MFGOnOrderQty As Double
	<icsSync.cls_Sync.Field(Sync:=False)> Public FcstOnOrderQty As Double
	<icsSync.cls_Sync.Field(Sync:=False)> Public InTransitQty As Double
	<icsSync.cls_Sync.Field(Sync:=True)> Public MinStockLevel As Double
	<icsSync.cls_Sync.Field(Sync:=True)> Public MinStockLevelDays As Double
	<icsSync.cls_Sync.Field(Sync:=True)> Public MaxStockLevel As Double
	<icsSync.cls_Sync.Field(Sync:=True)> Public DateCreated As Date
	<icsSync.cls_Sync.Field(Sync:=True)> Public DateLastMovement As Date
	<icsSync.cls_Sync.Field(Sync:=True)> Public DateLastStocktake As Date
	<icsSync.cls_Sync.Field(Sync:=True)> Public MinOrderQty As Double
	<icsSync.cls_Sync.Field(Sync:=True)> Public OrderMultiple As Double
	<icsSync.cls_Sync.Field(Sync:=True)> Public LeadTime As Long
	''' <summary>
	''' New instances start as active.
	''' </summary>
	<icsSync.cls_Sync.Field(Sync:=True)> Public Active As DBConnector.YesNoType = DBConnector.YesNoType.Yes
	<icsSync.cls_Sync.Field(Sync:=True)> Public LastUpdated As Date
	<icsSync.cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_WMS_BinLocation", GUIDLookup:=True, GUIDLookupTable:="WMS_BinLocation")> Public BinLocationID As Long
	<icsSync.cls_Sync.Field(Sync:=True)> Public StocktakeQty As Double
	<icsSync.cls_Sync.Field(Sync:=True)> Public WIPQty As Double
	<icsSync.cls_Sync.Field(Sync:=True)> Public BinMinCapacity As Decimal
	<icsSync.cls_Sync.Field(Sync:=True)> Public UseDefaultBinOnly As DBConnector.YesNoType
	<icsSync.cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_WMS_BinLocation", GUIDLookup:=True, GUIDLookupTable:="WMS_BinLocation")> Public ReceiptBinLocationID As Long
	<icsSync.cls_Sync.Field(Sync:=True)> Public GradedSOHQty As Decimal
	<icsSync.cls_Sync.Field(Sync:=True)> Public ReservedQty As Decimal
	<icsSync.cls_Sync.Field(Sync:=True)> Public GradedReservedQty As Decimal
	<icsSync.cls_Sync.Field(Sync:=True)> Public BinStorageType As Integer
	<icsSync.cls_Sync.Field(Sync:=True)> Public FcstAvgDailyUseMFG As Decimal = 0.00
	<icsSync.cls_Sync.Field(Sync:=True)> Public FcstAvgDailyUseSales As Decimal = 0.00
	<icsSync.cls_Sync.Field(Sync:=True)> Public CycleCountCategoryID As Long
	<icsSync.cls_Sync.Field(Sync:=False)> Public BinRanges() As cls_WMS_ProdWHBinRange
	''' <summary>
	''' The underscore fields are not synced. The strings default to empty rather than Nothing, and
	''' _ProductCustomerID starts at -1.
	''' </summary>
	<icsSync.cls_Sync.Field(Sync:=False)> Public _PrincipalCode As String = ""
	<icsSync.cls_Sync.Field(Sync:=False)> Public _PrincipalDescription As String = ""
	<icsSync.cls_Sync.Field(Sync:=False)> Public _ProductCode As String = ""
	<icsSync.cls_Sync.Field(Sync:=False)> Public _ProductDescription As String = ""
	<icsSync.cls_Sync.Field(Sync:=False)> Public _WarehouseCode As String = ""
	<icsSync.cls_Sync.Field(Sync:=False)> Public _WarehouseDescription As String = ""
	<icsSync.cls_Sync.Field(Sync:=False)> Public _OrigBinLocationID As Long
	<icsSync.cls_Sync.Field(Sync:=False)> Public _ProductCustomerID As Long = -1

	''' <summary>
	''' MemberwiseClone copies every field, so reference fields would still point at the original's
	''' objects. BinRanges is then replaced with a copied array, so adding or replacing entries in
	''' one record does not affect the other. Array.Clone copies element references, though, so both
	''' arrays still hold the same cls_WMS_ProdWHBinRange objects.
	''' </summary>
	Public Function Clone() As Object Implements ICloneable.Clone
		' Making a SHALLOW copy of the default data
		Dim retVal As cls_WMS_ProdWH = CType(Me.MemberwiseClone(), cls_WMS_ProdWH)

		' Make a DEEP copy of all objects in this class
		If (BinRanges IsNot Nothing) Then
			retVal.BinRanges = CType(BinRanges.Clone(), cls_WMS_ProdWHBinRange())
		End If
		Return retVal
	End Function

End Class


Public Class cls_WMS_ProdWHBinRange
	Public ID As Long
	Public ProductWarehouseID As Long
	Public Ranking As Integer
	Public BinLocationFromID As Long
	Public BinLocationToID As Long
	Public MinStockLevel As Decimal
	Public MaxStockLevel As Decimal
	Public ReplenishMethodID As Long
	Public _IsDeleted As Boolean
End Class

Public Class clsCostUpdateMethodVar
	''' <summary>
	''' One view is shared by every caller and connection. Each lookup overwrites its RowFilter
	''' before reading it.
	''' </summary>
	Private Shared _dtvView As DataView

	''' <summary>
	''' If loading throws, _dtvView stays Nothing, and the next GetValue or GetEnumValue call tries
	''' to load it again.
	''' </summary>
	Private Shared Sub LoadData(ByVal typConnection As clsConnectionVars)
		Try
			_dtvView = typConnection.prmParameters.GetParamDataView("COST_UPDATE_METHOD", True, False)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub
	''' <summary>
	''' Filters the view to the row whose NumField1 matches eStatus and returns the column named by
	''' eField.ToString, which is Description by default. Returns "" when the view cannot be loaded,
	''' no row matches, or an error occurs.
	''' </summary>
	Public Shared Function GetValue(ByVal eStatus As DBStructure.eCostUpdateMethod, ByVal typConnection As clsConnectionVars, Optional ByVal eField As ManageParameters.ReturnTypes = ManageParameters.ReturnTypes.Description) As String
		Dim sRetVal As String = ""

		Try
			If _dtvView Is Nothing Then LoadData(typConnection)

			If _dtvView Is Nothing Then Return ""

			_dtvView.RowFilter = "NumField1 = " & eStatus

			If _dtvView.Count > 0 Then
				sRetVal = _dtvView(0)(eField.ToString)
			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sRetVal
	End Function
	''' <summary>
	''' Looks the row up by its ID and casts its NumField1 to eCostUpdateMethod. Standard is
	''' returned when the view cannot be loaded, the ID is not found, or an exception is thrown.
	''' </summary>
	Public Shared Function GetEnumValue(ByVal lStatusID As Long, ByVal typConnection As clsConnectionVars) As eCostUpdateMethod
		Dim retVal As eCostUpdateMethod = eCostUpdateMethod.Standard

		Try
			If _dtvView Is Nothing Then LoadData(typConnection)

			If _dtvView Is Nothing Then Return eCostUpdateMethod.Standard

			_dtvView.RowFilter = "ID = " & lStatusID

			If _dtvView.Count > 0 Then
				retVal = CType(_dtvView(0)("NumField1"), DBStructure.eCostUpdateMethod)
			Else
				retVal = eCostUpdateMethod.Standard
			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return retVal
	End Function
End Class
