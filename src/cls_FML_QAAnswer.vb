' Holds one QA answer header as public fields: the warehouse, shift, batch card, product and
' equipment it applies to, the question set used, and entry, update and supervisor sign-off
' stamps. AllAnswersAcceptable starts at No.
Option Strict Off
Option Explicit On

Imports DBConnector

Public Class cls_FML_QAAnswer
	Public ID As Long
	Public WarehouseID As Long
	Public WorkCentreID As Long
	Public ShiftID As Long
	Public AnswerDate As Date
	Public BatchCardID As Long
	Public ProductID As Long
	Public EquipmentID As Long
	Public PositiveReleaseHeaderID As Long
	Public ReferenceType As Long
	Public QuestionSetID As Long
	Public AnswerIndex As Integer
	Public AllAnswersAcceptable As YesNoType = YesNoType.No
	Public EnteredByID As Long
	Public EnteredDate As Date
	Public LastUpdatedByID As Long
	Public LastUpdated As Date
	Public SupervisorSignID As Long
	Public SupervisorSignDate As Date
End Class
