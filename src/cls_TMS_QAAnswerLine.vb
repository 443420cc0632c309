' Holds one TMS QA answer line as public fields, with the same question, answer, display order and
' audit data as the FML answer line, keyed to its header by QAAnswerID; _IsChanged starts at No.
Imports DBConnector

Public Class cls_TMS_QAAnswerLine
	Public ID As Long
	Public QAAnswerID As Long
	Public QuestionSetLineID As Long
	Public QuestionSetLineNo As Integer
	Public SpawnedFromQuestionID As Long
	Public QuestionID As Long
	Public Question As String = ""
	Public AnswerType As Integer
	Public AnswerText As String = ""
	Public AnswerNumber As Decimal
	Public DisplayOrder As Integer
	Public EnteredByID As Long
	Public EnteredDate As Date
	Public LastUpdatedByID As Long
	Public LastUpdated As Date
	'UPGRADE_NOTE: IsChanged was upgraded to _IsChanged. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="A9E4979A-37FA-4718-9994-97DD76ED70A7"'
	Public _IsChanged As YesNoType = YesNoType.No
End Class
