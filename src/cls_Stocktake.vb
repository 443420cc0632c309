Imports ICS_Security.cls_User
Imports icsSync.cls_Sync
Imports DBConnector

''' <summary>
''' Header row for one stocktake. Its lines are stored in the separate StocktakeLine table and
''' point back here through StocktakeID, not through Lines.
''' </summary>
<Table("Stocktake", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_Stocktake
    Inherits icsSync.cls_Sync

    ''' <summary>
    ''' Not synced. Other tables link to this header through a GUID lookup, as
    ''' StocktakeLine.StocktakeID does.
    ''' </summary>
    <Field(Sync:=False)>
    Public ID As Long

    <Field(Sync:=True)>
    Public Description As String = ""

    <Field(Sync:=True)>
    Public SnapshotNo As String = ""

    <Field(Sync:=True, DependantClass:="DBStructure.cls_WMS_Warehouse", GUIDLookup:=True, GUIDLookupTable:="WMS_Warehouse", FilterName:="WarehouseId")>
    Public WarehouseID As Long

    <Field(Sync:=True, DependantClass:="Param.PRODUCT_GROUP", GUIDLookup:=True, GUIDLookupTable:="PARAM")>
    Public ProductGroupID As Long

    <Field(Sync:=True, DependantClass:="DBStructure.cls_WMS_WHArea", GUIDLookup:=True, GUIDLookupTable:="WMS_WHArea")>
    Public AreaID As Long


    <Field(Sync:=True, DependantClass:="DBStructure.cls_WMS_BinLocation", GUIDLookup:=True, GUIDLookupTable:="WMS_BinLocation")>
    Public BinLocationID_From As Long

    <Field(Sync:=True, DependantClass:="DBStructure.cls_WMS_BinLocation", GUIDLookup:=True, GUIDLookupTable:="WMS_BinLocation")>
    Public BinLocationID_To As Long

    <Field(Sync:=True, DependantClass:="DBStructure.cls_Product", GUIDLookup:=True, GUIDLookupTable:="Product")>
    Public ProductID As Long

    <Field(Sync:=True, DependantClass:="DBStructure.cls_WMS_Principal", GUIDLookup:=True, GUIDLookupTable:="WMS_Principal")>
    Public PrincipalID As Long

    <Field(Sync:=True, DependantClass:="Param.PRODUCT_REPORTING_GROUP", GUIDLookup:=True, GUIDLookupTable:="PARAM")>
    Public ReportGroupID As Long

    <Field(Sync:=True, DependantClass:="Param.STOCKTAKE_STATUS", GUIDLookup:=True, GUIDLookupTable:="PARAM")>
    Public StocktakeStatusID As Long

    <Field(Sync:=True)>
    Public Printed As Integer

    <Field(Sync:=True)>
    Public Notes As String = ""

    <Field(Sync:=True, DependantClass:="ICS_Security.cls_User", GUIDLookup:=True, GUIDLookupTable:="User")>
    Public CreatedBy As Long

    <Field(Sync:=True)>
    Public LastUpdated As Date

    <Field(Sync:=True, DependantClass:="ICS_Security.cls_User", GUIDLookup:=True, GUIDLookupTable:="User")>
    Public LastUserID As Long

    <Field(Sync:=True)>
    Public DateCreated As Date

    <Field(Sync:=True, DependantClass:="DBStructure.cls_Debtor", GUIDLookup:=True, GUIDLookupTable:="Debtor")>
    Public CustomerID As Long

    <Field(Sync:=True)>
    Public OnlyOwnStock As YesNoType = 0 ' CONSIGNMENT STOCK: Only include stock that is owned by the customer. Exclude consignment stock owned by others

    ''' <summary>
    ''' Date is a value type, so an unset date is Date.MinValue and never Nothing. The "blank"
    ''' test in the rule below has to compare against that value.
    ''' </summary>
    <Field(Sync:=True)>
    Public NoTransUntilDate As Date    ' CONSIGNMENT STOCK: NO Movements until this Date

    '#### MOVEMENT SHEET RULE
    '4.     End of Month Stocktake
    '•	When entering an End of Month Stocktake or any stocktake from the end of the previous month, all movements between the end of the previous month and the current date will be blocked.
    '•	Therefore, for an End of Month Stocktake or any Stocktake from end of previous month the system will enter the following:
    'o	If No Transactions until Date is blank, then No Transactions until Date will be system date + 1.
    'o	If No Transactions until Date has a date in it, then the value in No Transactions until Date will not change.
    <Field(Sync:=True)>
    Public EndOfMonthFlag As YesNoType = 0 ' Set if this stock is to be checked into SOH as at end of month...

    <Field(Sync:=True)>
    Public ExcludeAlreadyCounted As YesNoType = 0  ' This is an Annual Bin Location CycleCount. Header created from cycle count allocation, not from product stocktake screen.

    <Field(Sync:=True)>
    Public AisleFrom As Integer = 0      ' Aisle - WMS add-on

    <Field(Sync:=True)>
    Public AisleTo As Integer = 0      ' Aisle - WMS add-on

    <Field(Sync:=True)>
    Public ExcludeFinishedStock As Integer    ' Exclude Finished Stock. 0==Not set 1==Exclude non-finished 2==Exclude finished.

    ''' <summary>
    ''' Unlike the other references, this link is marked Sync:=False, so it does not travel with
    ''' the synced header.
    ''' </summary>
    <Field(Sync:=False, DependantClass:="DBStructure.cls_WMS_CycleCountHeader", GUIDLookup:=True, GUIDLookupTable:="WMS_CycleCountHeader")>
    Public CycleCountID As Long              ' Cycle Count system has generated this - needs to be updated when completed

    ''' <summary>
    ''' Holds the enum's zero value unless assigned.
    ''' </summary>
    <Field(Sync:=True)>
    Public GradedStockCountEnum As eStocktakeGradeType   'THIS VALUE DETERMINES How and when the Grade is used - this enum


    ' In the past, we've made 3 stocktake types: 
    '* Criteria / Full warehouse / Full warehouse by principal
    '* Now developed: Full warehouse stocktake (**new SP for quanity queries - post zero stock changes)
    <Field(Sync:=True)>
    Public IsFullWarehouseStocktake As YesNoType = 0

    <Field(Sync:=True)>
    Public IsFullWarehouseByPrincipal As YesNoType = 0

    <Field(Sync:=True, DependantClass:="Param.PRODUCT_GRADE", GUIDLookup:=True, GUIDLookupTable:="PARAM")>
    Public GradeID As Long

    <Field(Sync:=True)>
    Public ZeroStockFlag As YesNoType = 0

    ''' <summary>
    ''' Defaults to Date.MinValue when no zero-stock date is given.
    ''' </summary>
    <Field(Sync:=True)>
    Public ZeroStockSinceDate As Date    'Variable for selecting Qty Query - Zerro stock since date

    ''' <summary>
    ''' Not synced, because each line syncs by itself through the StocktakeLine table. This is
    ''' Nothing when the parameterless constructor is used.
    ''' </summary>
    <Field(Sync:=False)>
    Public Lines() As cls_StocktakeLine

    ''' <summary>
    ''' Field initialisers run in both constructors, so this list and DepartmentIDs start empty,
    ''' never Nothing.
    ''' </summary>
    <Field(Sync:=False)>
    Public ProductSelections As New List(Of Long)

    <Field(Sync:=False)>
    Public DepartmentIDs As New List(Of Long)

    ''' <summary>
    ''' The underscore fields are not synced and hold looked-up codes, descriptions and options
    ''' beside the synced IDs. Changing an ID or StocktakeStatusID here refreshes none of them.
    ''' </summary>
    <Field(Sync:=False)>
    Public _PrevStocktakeStatusID As Long

    <Field(Sync:=False)>
    Public _WarehouseCode As String = ""

    <Field(Sync:=False)>
    Public _WarehouseDesc As String = ""

    <Field(Sync:=False)>
    Public _WarehouseSingleBin As Boolean

    <Field(Sync:=False)>
    Public _ProductGroupCode As String = ""

    <Field(Sync:=False)>
    Public _AreaCode As String = ""

    <Field(Sync:=False)>
    Public _BinLocationCode_From As String = ""

    <Field(Sync:=False)>
    Public _BinLocationCode_To As String = ""

    <Field(Sync:=False)>
    Public _ProductCode As String = ""

    <Field(Sync:=False)>
    Public _PrincipalCode As String = ""

    <Field(Sync:=False)>
    Public _ReportGroupCode As String = ""

    <Field(Sync:=False)>
    Public _CustomerCode As String = ""

    <Field(Sync:=False)>
    Public _CustomerDesc As String = ""

    <Field(Sync:=False)>
    Public _UsePackages As Boolean

    <Field(Sync:=False)>
    Public _DoNotCountWIP As Boolean

    <Field(Sync:=False)>
    Public _IgnoreReceipts As Boolean

    <Field(Sync:=False)>
    Public _DoNotPrecountFromEOMCount As Boolean

    <Field(Sync:=False)>
    Public _AddFinStockToStocktake As Boolean

    <Field(Sync:=False)>
    Public _ExistEOMStocktakeID As Long

    ''' <summary>
    ''' Gives Lines a zero-length array, so Lines.Length is 0 and loops over it need no Nothing
    ''' check.
    ''' </summary>
    Public Sub New(typConnection As clsConnectionVars)

        Try
            ReDim Lines(-1)
        Catch ex As Exception
            ' A failure is reported through the connection's handler and swallowed, so the
            ' object is still constructed.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub
    ''' <summary>
    ''' Leaves Lines as Nothing, so callers must allocate it before reading Length.
    ''' </summary>
    Public Sub New()
    End Sub

End Class
