''' <summary>
''' Holds one procedure line. The first nine fields map to FML_ProcedureLine columns, and the three
''' reference fields are filled only from the joined display query.
''' </summary>
Public Class cls_FML_ProcedureLine
    Public ID As Long
    Public LineNumber As Integer
    Public LineTypeID As Long
    Public ProductID As Long
    Public CommentID As Long
    Public Description As String = ""
    Public Quantity As Double
    Public ProcedureID As Long
    Public BlockText As String = ""
    Public _ReferenceCode As String = ""
    Public _ReferenceDesc As String = ""
    Public _DisplayBlockText As String = ""
    Public _IsHeadingLine As Boolean
    Public _IssueNo As Integer
    Public _VersionNo As Integer
End Class
