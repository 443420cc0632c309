' Holds one question set row and its lines, in List order, for saving together.
Imports DBConnector

Public Class cls_TMS_QuestionSet
    Public ID As Long
    Public Code As String = ""
    Public Description As String = ""
    Public EnteredByID As Long
    Public EnteredDate As Date
    Public LastUpdatedByID As Long
    Public LastUpdated As Date
    Public Active As YesNoType = YesNoType.Yes
    Public QuestionSetID As Long

    Public Lines As New List(Of cls_TMS_QuestionSetLine)

End Class
