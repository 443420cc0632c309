' Holds one WMS_Warehouse record and marks it for icsSync through attributes: the class attribute
' names the table, and each field attribute states whether the field is synced and, for ID links,
' which dependent class and lookup table go with it. Fields marked Sync:=False, among them the ID,
' the branch code and name, several location IDs and the child collections, carry data alongside
' the synced columns. clsWarehouse_ML reads this class's ID and text fields, and
' clsWarehouseTargets.SaveWarehouseTargets reads its ID and WarehouseTargets.
Imports System.Data.SqlClient
Imports DBConnector
Imports CentralHandlerLibrary
Imports icsSync

<icsSync.cls_Sync.Table("WMS_Warehouse", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_WMS_Warehouse
    Inherits cls_Sync

    ''' <summary>
    ''' ID is itself not synced but names WMS_Warehouse as its lookup table, the same table that
    ''' ParentWarehouseID refers to.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=False, GUIDLookupTable:="WMS_Warehouse")> Public ID As Long

    <icsSync.cls_Sync.Field(Sync:=True)> Public Code As String = ""

    <icsSync.cls_Sync.Field(Sync:=True)> Public Description As String = ""

    <icsSync.cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_Address", GUIDLookup:=True, GUIDLookupTable:="Address")> Public AddressID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public ContactPerson As String = ""

    <icsSync.cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_Branch", GUIDLookup:=True, GUIDLookupTable:="Branch")> Public BranchID As Long
    <icsSync.cls_Sync.Field(Sync:=False)> Public _BranchCode As String = ""
    <icsSync.cls_Sync.Field(Sync:=False)> Public _BranchName As String = ""
    <icsSync.cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_Debtor", GUIDLookup:=True, GUIDLookupTable:="Debtor", IgnoreValidation:=True)> Public DebtorID As Long

    <icsSync.cls_Sync.Field(Sync:=True)> Public Notes As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)> Public UserDef1 As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)> Public UserDef2 As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)> Public UserDef3 As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)> Public UserDef4 As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)> Public Active As YesNoType = YesNoType.Yes
    <icsSync.cls_Sync.Field(Sync:=True)> Public LastUpdated As Date

    <icsSync.cls_Sync.Field(Sync:=True)> Public SingleBinProduct As Integer
    <icsSync.cls_Sync.Field(Sync:=True)> Public InStocktake As Integer
    <icsSync.cls_Sync.Field(Sync:=True)> Public RequireDefaultBin As Integer
    <icsSync.cls_Sync.Field(Sync:=False)> Public DepotID As Long
    <icsSync.cls_Sync.Field(Sync:=False)> Public WIPBinLocationID As Long
    <icsSync.cls_Sync.Field(Sync:=False)> Public FGBinLocationID As Long
    <icsSync.cls_Sync.Field(Sync:=False)> Public ReceiptLocationID As Long
    <icsSync.cls_Sync.Field(Sync:=False)> Public DespatchLocationID As Long
    <icsSync.cls_Sync.Field(Sync:=False)> Public CrossDockBinLocationID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public RFBarcodeFlag As YesNoType = YesNoType.No
    <icsSync.cls_Sync.Field(Sync:=True)> Public OperatorPickFlag As YesNoType = YesNoType.No
    <icsSync.cls_Sync.Field(Sync:=True)> Public IsShipper As YesNoType = YesNoType.No
    ''' <summary>
    ''' Refers to another row of this same class and table.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_WMS_Warehouse", GUIDLookup:=True, GUIDLookupTable:="WMS_Warehouse")> Public ParentWarehouseID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public UseCycleCounting As YesNoType = YesNoType.No
    ''' <summary>
    ''' LocalServerMachineName and OrderNumberPrefix have no initializer, so unlike the other
    ''' strings here they start as Nothing rather than empty.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=True)> Public LocalServerMachineName As String
    <icsSync.cls_Sync.Field(Sync:=False)> Public DropShipLocationID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public WarehouseImage As System.Drawing.Image
    <icsSync.cls_Sync.Field(Sync:=True)> Public SenderReceiverID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public OrderNumberPrefix As String
    <icsSync.cls_Sync.Field(Sync:=True)> Public StkTransferAdjustmentsLocationID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> Public AllocationSequence As Integer


    ''' <summary>
    ''' Starts as an empty list, so for a warehouse with no targets SaveWarehouseTargets deletes the
    ''' old rows and inserts none; it is not synced.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=False)> Public WarehouseTargets As List(Of cls_WMS_WarehouseTargets) = New List(Of cls_WMS_WarehouseTargets)

    <icsSync.cls_Sync.Field(Sync:=False)> Public Address As New cls_Address
    ''' <summary>
    ''' The telephone and email arrays start empty rather than Nothing, so their Length can be read
    ''' without a null check.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=False)> Public TelephoneNos() As cls_Telephone = {}
    <icsSync.cls_Sync.Field(Sync:=False)> Public EmailAddresses() As cls_Email = {}
    <icsSync.cls_Sync.Field(Sync:=False)> Public _ImageHasChanged As Boolean = False
End Class
