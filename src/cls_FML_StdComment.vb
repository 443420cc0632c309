''' <summary>
''' Holds one standard comment, whose Code, Description and BlockText the procedure-line query shows
''' for standard-comment lines.
''' </summary>
Public Class cls_FML_StdComment
    Public ID As Long
    Public Code As String = ""
    Public Description As String = ""
    Public BlockText As String = ""
    Public CategoryID As Long
    Public LastUpdated As DateTime
    Public LastUserID As Long
    Public Active As DBConnector.YesNoType = DBConnector.YesNoType.Yes

End Class
