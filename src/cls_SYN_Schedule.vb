' Holds one SYN_Schedule row as public fields; Code and Name start empty and Active starts as Yes
' until clsSYN_Schedule populates them.
Imports CentralHandlerLibrary
Imports DBConnector
Imports ICS_Security
Imports ICS_Enums

Public Class cls_SYN_Schedule

    Public ID As Long
    Public Code As String = ""
    Public Name As String = ""
    Public JobID As Long
    Public StartDateTime As DateTime
    Public EndDateTime As DateTime
    Public FrequencyTypeID As Long
    Public Frequency As Integer
    Public Active As YesNoType = YesNoType.Yes
    Public LastUpdated As DateTime
    Public UserID As Long

End Class
