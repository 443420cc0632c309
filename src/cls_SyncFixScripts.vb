' Holds one stored SQL fix script with its name, statement text and notes, plus who entered and
' last changed it and when. Both user fields resolve through a GUID lookup on the User table, and
' every field but ID is flagged Sync:=True.
Imports icsSync
Imports icsSync.cls_Sync

<Table("SyncFixScripts", IsSync:=True, SyncType:="lantaviaSync.cls_Sync")>
Public Class cls_SyncFixScripts
    Inherits icsSync.cls_Sync

    <Field(Sync:=False)> Public ID As Long
    <Field(Sync:=True)> Public Name As String = ""
    <Field(Sync:=True)> Public SQLStatement As String = ""
    <Field(Sync:=True, DependantClass:="ICS_Security.cls_User", GUIDLookup:=True, GUIDLookupTable:="User")> Public EnteredByID As Long
    <field(sync:=True)> Public DateEntered As Date
    <field(sync:=True)> Public LastUpdated As Date
    <Field(Sync:=True, DependantClass:="ICS_Security.cls_User", GUIDLookup:=True, GUIDLookupTable:="User")> Public LastUserID As Long
    <field(sync:=True)> Public LastExecuted As Date
    <Field(Sync:=True)> Public Notes As String = ""

    Public Sub New()
    End Sub
End Class
