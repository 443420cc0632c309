' Holds one stock transaction as public fields, each tagged with a field attribute that says
' whether it syncs and, for most ID fields, the dependant class and GUIDLookupTable used to
' resolve it. The class-level attribute names the table and a class-level dependant, and sync
' behaviour comes from the inherited cls_Sync. ID, PackageID, ReferenceDetailLineID,
' ReceiptDetails and every underscore-prefixed field are marked Sync:=False. Clone returns a
' shallow copy.
Imports CentralHandlerLibrary
Imports DBConnector
<icsSync.cls_Sync.Table("WMS_StockTransaction", IsSync:=True, SyncType:="icsSync.cls_Sync", ClassLevelDependants:="DBStructure.cls_WMS_ProdWH")>
Public Class cls_WMS_StockTransaction
    Inherits icsSync.cls_Sync

    ''' <summary>
    ''' The row ID is excluded from sync, unlike the foreign-key fields below, which each name a
    ''' dependant class and a GUIDLookupTable.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=False)>
    Public ID As Long '         WMS_StockTransaction.ID
    
    <icsSync.cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_WMS_Principal", GUIDLookup:=True, GUIDLookupTable:="WMS_Principal")>
    Public PrincipalID As Long '         WMS_StockTransaction.PrincipalID
    
    <icsSync.cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_Product", GUIDLookup:=True, GUIDLookupTable:="Product")>
    Public ProductID As Long '         WMS_StockTransaction.ProductID
    
    ''' <summary>
    ''' WarehouseID is the only field that also sets a FilterName.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_WMS_Warehouse", GUIDLookup:=True, GUIDLookupTable:="WMS_Warehouse", FilterName:="WarehouseId")>
    Public WarehouseID As Long '         WMS_StockTransaction.WarehouseID

    <icsSync.cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_WMS_BinLocation", GUIDLookup:=True, GUIDLookupTable:="WMS_BinLocation")>
    Public BinLocationID As Long '         WMS_StockTransaction.BinLocationID

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public Serial_Batch As String = "" '  WMS_StockTransaction.Serial_Batch
    
    <icsSync.cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.PRODUCT_GRADE")>
    Public GradeID As Long '   WMS_StockTransaction.GradeID

    ''' <summary>
    ''' Qty is a Double while the two opening-balance quantities below are Decimal, so arithmetic
    ''' that mixes them converts between the two types.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=True)>
    Public Qty As Double '            WMS_StockTransaction.Qty

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public DocDateOpenBalQty As Decimal '       WMS_StockTransaction.DocDateOpenBalQty

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public TxnDateOpenBalQty As Decimal '       WMS_StockTransaction.TxnDateOpenBalQty

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public TransactionDate As Date '         WMS_StockTransaction.TransactionDate

    ''' <summary>
    ''' This field uses a lookup table and two field names instead of a dependant class with a GUID
    ''' lookup.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=True, LookupTableName:="Param.STOCK_TRANSACTION_TYPE", LookupTableFieldName:="NumField1", LookupReferenceTableFieldName:="NumField2")>
    Public TransactionType As StockTransType '        WMS_StockTransaction.TransactionType (What - Tbl.Param.ID StockTransactionType)

    ''' <summary>
    ''' ReferenceID and UserID are the only fields that set IgnoreValidation:=True. ReferenceID
    ''' names TransactionType as its LookUpFieldName.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=True, LookUpFieldName:="TransactionType", IgnoreValidation:=True)>
    Public ReferenceID As Long '           WMS_StockTransaction.ReferenceID (LookUpField: TransactionType)

    <icsSync.cls_Sync.Field(Sync:=True, DependantClass:="ICS_Security.cls_User", GUIDLookup:=True, GUIDLookupTable:="User", IgnoreValidation:=True)>
    Public UserID As Long '         WMS_StockTransaction.UserID

    <icsSync.cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.STOCK_ADJUST_REASON")>
    Public ReasonID As Long '        WMS_StockTransaction.ReasonID

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public ManualReason As String = "" '     WMS_StockTransaction.ManualReason

    <icsSync.cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="ProdAltUOM", DependantClass:="DBStructure.cls_ProdAltUOM")>
    Public UOMID As Long '             WMS_StockTransaction.UOMID

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public TransactionQty As Double '    WMS_StockTransaction.TransactionQty

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public DocumentDate As Date '   WMS_StockTransaction.DocumentDate

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public UseByDate As Date '   WMS_StockTransaction.UseByDate

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public MfgDate As Date '   WMS_StockTransaction.MfgDate

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public Reference As String = "" '         WMS_StockTransaction.Reference

    ''' <summary>
    ''' PackageID carries GUID lookup settings but is not synced.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=False, DependantClass:="DBStructure.cls_WMS_Package", GUIDLookup:=True, GUIDLookupTable:="WMS_Package")>
    Public PackageID As Long
    
    <icsSync.cls_Sync.Field(Sync:=False)>
    Public ReferenceDetailLineID As Long '     WMS_StockTransaction.ReferenceDetailLineID

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public NonTraceSerialBatch As String = ""

    ''' <summary>
    ''' isImported and isExported both default to No on a new instance.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=True)>
    Public isImported As YesNoType = YesNoType.No '     WMS_StockTransaction.isImported

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public DateExported As Date '           WMS_StockTransaction.DateExported

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public isExported As YesNoType = YesNoType.No '           WMS_StockTransaction.isExported

    ' Additional fields required.

    <icsSync.cls_Sync.Field(Sync:=False)>
    Public ReceiptDetails As New List(Of cls_WMS_ProdWHBatchBinReceipt)

    ''' <summary>
    ''' The underscore-prefixed fields below hold extra working values and are all excluded from
    ''' sync.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=False)>
    Public _SQL_ReferenceID As String = ""

    <icsSync.cls_Sync.Field(Sync:=False)>
    Public _UOMID As Long

    <icsSync.cls_Sync.Field(Sync:=False)>
    Public _IsStockOrderLineID As Boolean

    ''' <summary>
    ''' These quantities are Long, so a fractional value assigned to them is rounded to a whole
    ''' number.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=False)>
    Public _StockOrderedQty As Long

    <icsSync.cls_Sync.Field(Sync:=False)>
    Public _StockReceivedQty As Long

    <icsSync.cls_Sync.Field(Sync:=False)>
    Public _LastReceiptDate As Date

    <icsSync.cls_Sync.Field(Sync:=False)>
    Public _ReasonDesc As String = ""

    <icsSync.cls_Sync.Field(Sync:=False)>
    Public _IsWIPLocation As Boolean

    <icsSync.cls_Sync.Field(Sync:=False)>
    Public _PackageNumberID As Long

    ''' <summary>
    ''' typConnection is used only to reach the error handler. Because the copy is shallow, the
    ''' original and the clone share the same ReceiptDetails list, so adding a receipt to one shows
    ''' up in the other.
    ''' </summary>
    Public Function Clone(ByVal typConnection As clsConnectionVars) As cls_WMS_StockTransaction
        ' This new, default instance is returned if MemberwiseClone throws, so callers get an
        ' empty transaction rather than Nothing.
        Dim conStockTxn As New cls_WMS_StockTransaction
        Try
            conStockTxn = DirectCast(Me.MemberwiseClone, cls_WMS_StockTransaction)  'A shallow copy
        Catch ex As Exception
            ' The failure is reported under this method's name with critical style, and execution
            ' then continues to return the fallback instance.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return conStockTxn
    End Function
    
End Class
