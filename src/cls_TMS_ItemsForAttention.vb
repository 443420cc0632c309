' Declares a maintenance item raised against a fleet unit, and a lighter selection entry with two
' Boolean flags that default to False. cls_TMS_ServiceJob keeps these selection entries in its
' _ItemsForAttention dictionary, keyed by a Long.
Imports ICS_Enums
Imports ICS_Enums.ICSEnums
Imports DBConnector
Imports ICS_Security.cls_ICSSecurity
Imports ManageParameters
Imports CommonLibrary.IFMessage

Public Class cls_TMS_ItemForAttention
    Public ID As Long
    Public FleetID As Long
    Public EnteredDate As Date
    Public RequiredDate As Date
    Public CompletedDate As Date
    Public ItemDesc As String = ""
    Public ItemDetail As String = ""
    Public PriorityID As Long
    Public JobID As Long
    Public UserID As Long
    Public StatusID As Long
    Public LastUpdated As Date
End Class

Public Class cls_ItemForAttentionSelection
    Public ItemForAttentionID As Long
    Public Description As String = ""
    Public Original As Boolean
    Public Deleted As Boolean
End Class
