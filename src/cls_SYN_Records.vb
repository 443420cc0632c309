' Holds one SYN_Records row as plain public fields, filled and saved by clsSYN_Records.
Imports CentralHandlerLibrary
Imports DBConnector
Imports ICS_Security
Imports ICS_Enums

Public Class cls_SYN_Records

    Public ID As Long
    Public JogLogID As Long
    Public ReferenceTypeID As Long
    Public ReferenceID As Long
    Public SyncDateTime As DateTime

End Class
