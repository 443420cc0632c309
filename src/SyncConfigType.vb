' Sync configuration kinds, Param at 0 and Class at 1, each tagged with a Description attribute.
Imports System.ComponentModel

Public Enum SyncConfigType
    <Description("Param")>
    Param = 0
    <Description("Class")>
    [Class]
End Enum
