' Holds one HelpText row in public fields; the cls_Sync attributes mark the table for sync and
' every column except ID as synced.
Imports icsSync

<cls_Sync.Table("HelpText", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_HelpText
  Inherits cls_Sync
  <cls_Sync.Field(Sync:=False)> Public ID As Long
  <cls_Sync.Field(Sync:=True)> Public ControlName As String = ""
  <cls_Sync.Field(Sync:=True)> Public icsDefault As String = ""
  <cls_Sync.Field(Sync:=True)> Public icsClientSpecific As String = ""
  <cls_Sync.Field(Sync:=True)> Public CustomisedByClient As String = ""
  <cls_Sync.Field(Sync:=True)> Public LastUpdated As Date
  <cls_Sync.Field(Sync:=True)> Public LastUserId As Long
End Class
