' Holds one SYN_Job record as public fields, with strings starting empty and Active starting as
' YesNoType.Yes, so a fresh instance has no null strings.
Imports CentralHandlerLibrary
Imports DBConnector
Imports ICS_Security
Imports ICS_Enums

Public Class cls_SYN_Job

    Public ID As Long
    Public Code As String = ""
    Public Description As String = ""
    Public DBReferenceTypeID As Long
    Public DBReferenceID As Long
    Public ReferenceTypeID As Long
    Public SQLStatement As String = ""
    Public Notes As String = ""
    Public Active As YesNoType = YesNoType.Yes
    Public LastUpdated As DateTime
    Public UserID As Long

End Class
