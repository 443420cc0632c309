''' <summary>
''' Holds one DT_Job row plus its list of actions; Active defaults to 1 and Actions starts empty.
''' </summary>
Public Class cls_DT_Job
    Public ID As Long
    Public Code As String = ""
    Public Description As String = ""
    Public Active As DBConnector.YesNoType = 1
    Public LastUpdatedBy As Long
    Public LastUpdated As Date
    Public Notes As String = ""
    Public Actions As New List(Of cls_DT_Action)
End Class
