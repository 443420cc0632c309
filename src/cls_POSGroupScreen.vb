' Represents one link between a POS screen and a POS group in table POSGroupScreen. cls_POSGroup
' creates one on insert and deletes all of a group's links on delete.
Imports icsSync

<cls_Sync.Table("POSGroupScreen", IsSync:=True, SyncType:="lantaviaSync.cls_Sync")>
Public Class cls_POSGroupScreen
    Inherits cls_POSAttributeBase

    <cls_Sync.Field(Sync:=True,
                    DependantClass:="DBStructure.cls_POSScreen",
                    GUIDLookup:=True,
                    GUIDLookupTable:="POSScreen")>
    Public POSScreenID As Long

    <cls_Sync.Field(Sync:=True,
                    DependantClass:="DBStructure.cls_POSGroup",
                    GUIDLookup:=True,
                    GUIDLookupTable:="POSGroup")>
    Public POSGroupID As Long

End Class
