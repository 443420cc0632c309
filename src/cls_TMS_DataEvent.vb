' Plain data holders for a driver's recorded event, covering its times, locations, odometer
' readings and trip. Pre-trip checklist answers are kept as a question set, a signature image and
' numbered answer values.
Option Strict On
Option Explicit On

Public Class cls_TMS_DataEvent

	Public DriverID As Long
	Public FleetID As Long
	Public StartLocation As String = ""
	Public FinishLocation As String = ""
	Public StartTime As Date
	Public EndTime As Date
	Public EventType As eDataEventType
	Public TripPlanID As Long
	Public StartOdometer As Long
	Public EndOdometer As Long

	Public PreTripAnswers As New cls_TMS_DataEventAnswer

End Class

Public Class cls_TMS_DataEventAnswer
	Public QuestionSetID As Long
	Public SignatureImage As System.Drawing.Image
	Public AnswerLines As New List(Of cls_TMS_DataEventAnswerLine)

End Class

Public Class cls_TMS_DataEventAnswerLine
	Public LineNo As Integer
	Public AnswerValue As Integer

End Class
