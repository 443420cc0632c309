' Holds one ComPortCommands row as public fields, which Populate_ComPortCommands fills and the SQL
' builders in clsComPortCommands read. The Table and Field attributes describe the class and each
' field to the cls_Sync base class, and ID is the only field marked Sync False. Serial settings
' are kept as strings and written as quoted text.
Imports DBConnector
Imports ICS_Security

<icsSync.cls_Sync.Table("ComPortCommands", IsSync:=True, SyncType:="icsSync.cls_Sync")> _
Public Class cls_ComPortCommands
    Inherits icsSync.cls_Sync

    <icsSync.cls_Sync.Field(Sync:=False)> _
    Public ID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> _
    Public Code As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)> _
    Public Description As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)> _
    Public ComPort As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)> _
    Public BaudRate As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)> _
    Public Databits As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)> _
    Public Parity As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)> _
    Public StopBits As String = ""
    <icsSync.cls_Sync.Field(Sync:=True)> _
    Public BufferSize As Integer
    <icsSync.cls_Sync.Field(Sync:=True)> _
    Public ComMessage As String = ""
    ''' <summary>
    ''' Unlike the other synced fields, UserID carries lookup settings naming ICS_Security.cls_User
    ''' and the User table.
    ''' </summary>
    <icsSync.cls_Sync.Field(Sync:=True, DependantClass:="ICS_Security.cls_User", GUIDLookup:=True, GUIDLookupTable:="User")> _
    Public UserID As Long
    <icsSync.cls_Sync.Field(Sync:=True)> _
    Public LastUpdated As Date
    <icsSync.cls_Sync.Field(Sync:=True)> _
    Public Created As Date
    <icsSync.cls_Sync.Field(Sync:=True)> _
    Public Active As YesNoType = YesNoType.Yes
End Class
