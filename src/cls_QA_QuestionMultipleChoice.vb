''' <summary>
''' Holds one option row's fields, mirroring the table's columns; both text fields start as empty
''' strings rather than Nothing.
''' </summary>
Public Class cls_QA_QuestionMultipleChoice
    Public ID As Long
    Public QuestionID As Long
    Public DisplayOrder As Integer
    Public OptionText As String = ""
    Public CorrectFlag As Integer
    Public IncorrectFlag As Integer
    Public IncorrectPrompt As String = ""
    Public SelectedQuestionID As Long
    Public UnSelectedQuestionID As Long

End Class
