' Holds one QA answer line as public fields. clsFMLQAAnswerLine loads and saves the first fifteen,
' but not the correct/incorrect flags or the spawn question IDs. _IsChanged decides whether a save
' also writes a user update stamp.
Option Strict Off
Option Explicit On

Imports DBConnector

Public Class cls_FML_QAAnswerLine
	Public ID As Long
	Public FML_QAAnswerID As Long
    Public QuestionSetLineID As Long
    Public QuestionSetLineNo As Long
    Public QuestionID As Long
	Public Question As String = ""
	Public AnswerType As Integer
	Public AnswerText As String = ""
	Public AnswerNumber As Decimal
	Public SpawnedFromQuestionID As Long
	Public DisplayOrder As Integer
	Public EnteredByID As Long
	Public EnteredDate As Date
	Public LastUpdatedByID As Long
	Public LastUpdated As Date
	Public IsCorrectFlag As Integer
	Public IsInCorrectFlag As Integer
	Public SpawnCorrectQuestionID As Long
	Public SpawnIncorrectQuestionID As Long
	' Not in database.
	' Flag used to stamp record for change.
	Public _IsChanged As YesNoType = YesNoType.No
End Class
