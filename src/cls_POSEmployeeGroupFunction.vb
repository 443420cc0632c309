' Maps one row of POSEmployeeGroupFunction, linking an employee group to a reference identified by
' a type and an ID. Both foreign keys carry GUID lookup settings in their cls_Sync.Field
' attributes, which name the table each local ID points into.
Imports icsSync

<cls_Sync.Table("POSEmployeeGroupFunction", IsSync:=True, SyncType:="lantaviaSync.cls_Sync")>
Public Class cls_POSEmployeeGroupFunction
    Inherits cls_Sync

    <cls_Sync.Field(Sync:=False)>
    Public ID As Long

    <cls_Sync.Field(Sync:=True,
                    DependantClass:="DBStructure.cls_POSEmployeeGroup",
                    GUIDLookup:=True,
                    GUIDLookupTable:="POSEmployeeGroup")>
    Public POSEmployeeGroupID As Long

    <cls_Sync.Field(Sync:=True,
                    GUIDLookup:=True,
                    GUIDLookupTable:="PARAM",
                    DependantClass:="Param.POS_ATTRIBUTE_REFERENCE",
                    LookupTableName:="Param.POS_ATTRIBUTE_REFERENCE",
                    LookupTableFieldName:="ID",
                    LookupReferenceTableFieldName:="NumField2")>
    Public ReferenceTypeID As Long

    ''' <summary>
    ''' LookUpFieldName names ReferenceTypeID as a string, so renaming that field means changing
    ''' this literal too.
    ''' </summary>
    <cls_Sync.Field(Sync:=True, LookUpFieldName:="ReferenceTypeID")>
    Public ReferenceID As Long

End Class
