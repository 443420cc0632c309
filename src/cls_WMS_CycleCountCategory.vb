' Holds one WMS_CycleCountCategory row as read and written by clsCycleCountCategory. Active starts
' at 1, and IsDefault is an integer where 1 makes insert and update clear the flag on the
' principal's other categories.
Imports CentralHandlerLibrary.clsDatabase
Imports CommonLibrary.CreditCardManagementDB
Imports DBConnector
Public Class cls_WMS_CycleCountCategory
    Public ID As Int64
    Public Code As String = ""
    Public Description As String = ""
    Public PrincipalID As Int64
    Public MinCounts As Integer
    Public MinDespatches As Integer
    Public NumOutsideVarianceCounts As Integer
    Public Active As YesNoType = 1
    Public EnteredByID As Int64
    Public DateEntered As Date
    Public LastUserID As Int64
    Public LastUpdated As Date

    Public IsDefault As Integer = 0
End Class
