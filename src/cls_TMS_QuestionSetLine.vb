' Holds one question's position within a question set.
Imports DBConnector.DBConnector


Public Class cls_TMS_QuestionSetLine
    Public ID As Long
    Public QuestionSetID As Long
    Public LineNo As Integer
    Public QuestionID As Long


End Class
