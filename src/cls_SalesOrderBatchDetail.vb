' Holds one batch or serial allocation row of a sales order line, as a record class for the
' SalesOrderBatchDetail table that derives from the sync base class. Field attributes flag each
' member as synced or not. They also tie ID columns to other tables through GUID lookups. Clone
' gives a shallow copy.
Option Explicit On
Imports icsSync.cls_Sync
Imports System.Data.SqlClient
Imports DBConnector

<Table("SalesOrderBatchDetail", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_SalesOrderBatchDetail
    Inherits icsSync.cls_Sync

    ''' <summary>
    ''' The local ID is flagged Sync:=False, while the foreign keys below carry GUIDLookup settings
    ''' that name the table their value is matched in.
    ''' </summary>
    <Field(Sync:=False)> Public ID As Long
    <Field(Sync:=True, DependantClass:="DBStructure.cls_SalesOrder", GUIDLookup:=True, GUIDLookupTable:="SalesOrder")> Public SalesOrderID As Long
    <Field(Sync:=True, DependantClass:="DBStructure.cls_SalesOrderLine", GUIDLookup:=True, GUIDLookupTable:="SalesOrderLine")> Public SalesOrderLineID As Long
    <Field(Sync:=True, DependantClass:="DBStructure.cls_Product", GUIDLookup:=True, GUIDLookupTable:="Product")> Public ProductID As Long
    ''' <summary>
    ''' The batch link itself is flagged Sync:=False, while the SerialBatch text beside it is
    ''' flagged Sync:=True.
    ''' </summary>
    <Field(Sync:=False, DependantClass:="DBStructure.cls_WMS_ProdWHBatch", GUIDLookup:=True, GUIDLookupTable:="WMS_ProdWHBatch")> Public SerialBatchID As Long
    <Field(Sync:=True)> Public SerialBatch As String = ""
    <Field(Sync:=True)> Public QtyOrdered As Double
    <Field(Sync:=True)> Public QtyShipped As Double
    <Field(Sync:=True)> Public UseByDate As Date
    <Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.PRODUCT_GRADE")> Public GradeID As Long
    <Field(Sync:=True)> Public MfgDate As Date
    ''' <summary>
    ''' This bin link is still synced, but the Compare attribute excludes it from comparison and
    ''' IgnoreValidation skips its validation.
    ''' </summary>
    <Compare(Ignore:=True)>
    <Field(Sync:=True, DependantClass:="DBStructure.cls_WMS_ProdWHBatchBin", GUIDLookup:=True, GUIDLookupTable:="WMS_ProdWHBatchBin", IgnoreValidation:=True)> Public ProdWHBatchBinID As Long
    <Field(Sync:=True)> Public SOHQtyOrdered As Double
    <Field(Sync:=True)> Public SOHQtyShipped As Double
    <Field(Sync:=False, DependantClass:="DBStructure.cls_WMS_Package", GUIDLookup:=True, GUIDLookupTable:="WMS_Package")> Public PackageID As Long
    <Field(Sync:=True)> Public QtyPicked As Double
    <Field(Sync:=True)> Public PickedFlag As YesNoType = YesNoType.No
    <Field(Sync:=True)> Public ScannedFlag As YesNoType = YesNoType.No

    ''' <summary>
    ''' Every underscore field is flagged Sync:=False. _OrigSOHQtyShipped is Decimal while
    ''' SOHQtyShipped is Double, so comparing them needs a conversion.
    ''' </summary>
    <Field(Sync:=False)> Public _BinLocationID As Long
    <Field(Sync:=False)> Public _OrigProdWHBatchBinID As Long
    <Field(Sync:=False)> Public _OrigPackageID As Long
    <Field(Sync:=False)> Public _OrigSOHQtyShipped As Decimal
    <Field(Sync:=False)> Public _GradeCode As String = ""

    Public Function Clone(ByVal typConnection As clsConnectionVars) As cls_SalesOrderBatchDetail
        Try
            ' MemberwiseClone copies each field value directly, so any reference-typed field in
            ' the copy points at the same object as the original.
            Clone = CType(MemberwiseClone(), cls_SalesOrderBatchDetail)
        Catch ex As Exception
            ' On failure the error goes to the connection's handler as critical, and Clone returns
            ' Nothing because its result was never assigned.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
