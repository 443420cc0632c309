' Declares the TillRegister record, one opening of a till, synced through icsSync.Cls_Sync, with
' GUID lookups from TillID to Till and from UserID to User. InsertRegisterTransaction copies
' TillID, ID, RegisterDateTime and UserID from it into a till transaction.
Imports icsSync
Imports DBConnector
<Cls_Sync.Table("TillRegister", IsSync:=True, SyncType:=GetType(icsSync.Cls_Sync))> _
Public Class cls_TillRegister
Inherits icsSync.Cls_Sync

    <Cls_Sync.Field(Sync:=False)> Public ID As Long
    <Cls_Sync.Field(Sync:=True, _
                    DependantClass:=GetType(cls_Till), _
                    GUIDLookup:=True, _
                    GUIDLookupTable:="Till")> Public TillID As Long
    <Cls_Sync.Field(Sync:=True)> Public MachineName As String = ""
    <Cls_Sync.Field(Sync:=True)> Public RegisterDateTime As Date
    <Cls_Sync.Field(Sync:=True, _
               DependantClass:=GetType(ICS_Security.cls_User), _
               GUIDLookup:=True, _
               GUIDLookupTable:="User")> Public UserID As Long
    <Cls_Sync.Field(Sync:=True)> Public Active As YesNoType = YesNoType.Yes
    ''' <summary>
    ''' Unlike every other field here, EmployeeID has no Cls_Sync.Field attribute.
    ''' </summary>
    Public EmployeeID As Long

End Class
