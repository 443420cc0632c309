' Sync-mapped link row joining an employee group to an employee. ID stays local, while both
' foreign keys are synced and resolved through GUID lookups on their own tables.
Imports icsSync

<cls_Sync.Table("POSEmployeeGroupEmployee", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_POSEmployeeGroupEmployee
    Inherits icsSync.cls_Sync

#Region "Property-Private"

    <cls_Sync.Field(Sync:=False)>
    Public ID As Long
    <cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_POSEmployeeGroup", GUIDLookup:=True, GUIDLookupTable:="POSEmployeeGroup")>
    Public POSEmployeeGroupID As Long
    <cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_Employee", GUIDLookup:=True, GUIDLookupTable:="Employee")>
    Public EmployeeID As Long

#End Region

End Class
