' Holds one SQL_Triggers row as public fields with empty-string and zero defaults, which
' clsSQL_Triggers fills from a data row and turns back into SQL.
Imports CommonLibrary
Public Class cls_SQL_Triggers
    Public Shared Prefix As String = "_tr"
    Public ID As Int64
    Public Name As String = ""
    Public Description As String = ""
    Public SQL_Statement As String = ""
    Public Notes As String = ""
    Public EnteredByID As Int64
    Public LastUserID As Int64
    Public LastUpdated As Date
    Public DateEntered As Date
    Public ReleaseFromBase As Integer = 0
    Public ReleaseFromCustomerHere As Integer = 0
    Public Active As Integer = 0
End Class
