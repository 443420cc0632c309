' Defines the synchronised record for one FMS_BAS_Detail row, which clsBASDetail reads and writes.
' Fields marked GUIDLookup are resolved through their lookup tables, and ID itself is not
' synchronised.
Imports icsSync

<cls_Sync.Table("FMS_BAS_Detail", IsSync:=True, SyncType:="icsSync.cls_Sync")> _
Public Class cls_FMS_BAS_Detail
    Inherits cls_Sync

    'Populated by Sql
    <cls_Sync.Field(Sync:=False)> Public ID As Long
    <cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_FMS_BAS_Calendar", GUIDLookup:=True, GUIDLookupTable:="FMS_BAS_Calendar")> Public BASPeriodID As Long
    <cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.BAS_CATEGORY")> Public BASCategoryID As Long
    <cls_Sync.Field(Sync:=True)> Public GrossAmount As Double
    <cls_Sync.Field(Sync:=True)> Public NetAmount As Double
    <cls_Sync.Field(Sync:=True)> Public GSTAmount As Double
    ''' <summary>
    ''' DocTypeID is looked up in BAS_DOCUMENT_TYPE by ID, with NumField2 as the reference field.
    ''' DocID names DocTypeID as its LookUpFieldName, which ties its lookup to this field.
    ''' </summary>
    <cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.BAS_DOCUMENT_TYPE", LookupTableName:="Param.BAS_DOCUMENT_TYPE", LookupTableFieldName:="ID", LookupReferenceTableFieldName:="NumField2")> Public DocTypeID As Long
    <cls_Sync.Field(Sync:=True, LookUpFieldName:="DocTypeID")> Public DocID As Long
    <cls_Sync.Field(Sync:=True)> Public DocDate As DateTime
    <cls_Sync.Field(Sync:=True)> Public RefCode As String = ""
    <cls_Sync.Field(Sync:=True)> Public RefName As String = ""
    <cls_Sync.Field(Sync:=True)> Public ABN As String = ""
    <cls_Sync.Field(Sync:=True)> Public TxnDate As DateTime

End Class
