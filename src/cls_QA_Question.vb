''' <summary>
''' Holds one question record as public fields; text fields start empty, AnswerRequiredFlag starts
''' as No and Active as Yes. The expected answer is held as a From and To pair of Doubles, and
''' MultipleChoiceLines starts as an empty list, so it is never Nothing on a new object.
''' </summary>
Public Class cls_QA_Question
  '*TABLECODE**************************************************
  'Primary Key fields
  'Foreign Key fields
  'Non Key fields
  Public ID As Long
  Public Code As String = ""
  Public Question As String = ""
  Public ReferenceTypeID As Long
  Public AnswerType As Integer
  Public ExpectedAnswerFrom As Double
  Public ExpectedAnswerTo As Double
  Public AnswerRequiredFlag As DBConnector.YesNoType = DBConnector.YesNoType.No
  Public IncorrectPrompt As String = ""
  Public SpawnCorrectQuestionID As Long
  Public SpawnIncorrectQuestionID As Long
  Public EnteredByID As Long
  Public EnteredDate As Date
  Public LastUpdatedByID As Long
  Public LastUpdated As Date
  Public Active As DBConnector.YesNoType = DBConnector.YesNoType.Yes
  Public DataFieldLinkID As Long
  Public MultipleChoiceLines As New List(Of cls_QA_QuestionMultipleChoice)
  '*END**TABLECODE*********************************************
End Class
