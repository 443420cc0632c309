Imports ICS_Security.cls_User
Imports icsSync.cls_Sync
Imports DBConnector

''' <summary>
''' One bin and batch row of a stocktake. StocktakeID ties it to its header by GUID lookup
''' across databases.
''' </summary>
<Table("StocktakeLine", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_StocktakeLine
    Inherits icsSync.cls_Sync

    <Field(Sync:=False)>
    Public ID As Long

    <Field(Sync:=True, DependantClass:="DBStructure.cls_Stocktake", GUIDLookup:=True, GUIDLookupTable:="Stocktake")>
    Public StocktakeID As Long

    ''' <summary>
    ''' Not synced, unlike the warehouse, bin, product and batch fields that identify the same
    ''' stock.
    ''' </summary>
    <Field(Sync:=False, DependantClass:="DBStructure.cls_WMS_ProdWHBatchBin", GUIDLookup:=True, GUIDLookupTable:="WMS_ProdWHBatchBin")>
    Public WHBatchBinID As Long

    <Field(Sync:=True, DependantClass:="DBStructure.cls_WMS_Warehouse", GUIDLookup:=True, GUIDLookupTable:="WMS_Warehouse", FilterName:="WarehouseId")>
    Public WarehouseID As Long

    <Field(Sync:=True, DependantClass:="DBStructure.cls_WMS_Principal", GUIDLookup:=True, GUIDLookupTable:="WMS_Principal")>
    Public PrincipalID As Long

    <Field(Sync:=True, DependantClass:="DBStructure.cls_WMS_BinLocation", GUIDLookup:=True, GUIDLookupTable:="WMS_BinLocation")>
    Public BinLocationID As Long

    <Field(Sync:=True, DependantClass:="DBStructure.cls_Product", GUIDLookup:=True, GUIDLookupTable:="Product")>
    Public ProductID As Long

    <Field(Sync:=True)>
    Public Serial_Batch As String = ""

    <Field(Sync:=True, DependantClass:="Param.PRODUCT_GRADE", GUIDLookup:=True, GUIDLookupTable:="PARAM")>
    Public GradeID As Long

    ''' <summary>
    ''' Both dates default to Date.MinValue, never Nothing, when no date is set.
    ''' </summary>
    <Field(Sync:=True)>
    Public UseByDate As Date

    <Field(Sync:=True)>
    Public MfgDate As Date

    ''' <summary>
    ''' SOHQty and CountQty are Double while WIPQty is Decimal, so mixed arithmetic yields
    ''' Double.
    ''' </summary>
    <Field(Sync:=True)>
    Public SOHQty As Double

    <Field(Sync:=True)>
    Public CountQty As Double

    <Field(Sync:=True)>
    Public PageNo As Long

    <Field(Sync:=True)>
    Public LineNo As Long

    ''' <summary>
    ''' JobID, BatchCardID and PackageID are not synced.
    ''' </summary>
    <Field(Sync:=False, DependantClass:="DBStructure.cls_MFG_Job", GUIDLookup:=True, GUIDLookupTable:="MFG_Job")>
    Public JobID As Long ' Come up with these IDs when creating the Stocktake Line entries. If entered by the user, update SOH accordingly.

    <Field(Sync:=False, DependantClass:="DBStructure.cls_FML_BatchCard", GUIDLookup:=True, GUIDLookupTable:="FML_BatchCard")>
    Public BatchCardID As Long

    <Field(Sync:=False, DependantClass:="DBStructure.cls_WMS_Package", GUIDLookup:=True, GUIDLookupTable:="WMS_Package")>
    Public PackageID As Long

    <Field(Sync:=True)>
    Public PreCounted As YesNoType = 0    ' Set if this line has been pre-counted from EOM stocktake (SOHQty will be the EOMQty now) SOHQty is not directly used in stocktaking, hidden, used to verify. Updated    ' when a person counts something. added to SOHQty. If not counted, then leave SOHQty 0. this is included into CountQ
    <Field(Sync:=True)>
    Public WIPQty As Decimal ' Locking Quantity in Place

    <Field(Sync:=True, DependantClass:="Param.STOCK_ADJUST_REASON", GUIDLookup:=True, GUIDLookupTable:="PARAM")>
    Public ReasonID As Long

    <Field(Sync:=True)>
    Public LineNotes As String = ""

    <Field(Sync:=True)>
    Public ManualReason As String = ""

    <Field(Sync:=True)>
    Public ProductCost As Double ' Allow user to manually enter product cost

    ''' <summary>
    ''' Starts empty, never Nothing, and is not synced with the line.
    ''' </summary>
    <Field(Sync:=False)>
    Public CountLines As New List(Of cls_StocktakeLineCount)

    Public Sub New()
    End Sub

End Class
