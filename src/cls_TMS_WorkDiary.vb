' Plain data holders for a driver's work diary day, its timed lines and its pre-trip checklist
' answers. The header carries the lines and answers as lists. Clone lets a diary be copied so its
' lines can be changed apart from the original.
Option Strict On
Option Explicit On

Imports DBConnector

Public Class cls_TMS_WorkDiary

	Public ID As Long
	Public DriverID As Long
	Public CasualName As String = ""
	Public DiaryDate As Date
	Public SecurityNo As String = ""
	Public BookStateID As Long
	Public TimeZoneID As Long
	Public DepotID As Long
	Public BFMFlag As DBConnector.YesNoType = DBConnector.YesNoType.No
	Public PreTripCheckFlag As Integer
	Public CheckTime As Date
	Public Notes As String = ""
	Public TotalWorkHours As Double
	Public TotalRestHours As Double
	Public TotalNightHours As Double
	Public DateCreated As Date
	Public CreatedByID As Long
	Public LastUpdated As Date
	Public LastUserID As Long
	Public BreachFlag As Integer
	Public CompBreachFlag As Integer
	Public HasValidated As DBConnector.YesNoType = DBConnector.YesNoType.No
	Public StatusID As Long

	Public _OrigDiaryDate As Date
	Public _OrigTimeZoneID As Long
	Public _DriverCasual As Boolean


	Public DiaryLines As New List(Of cls_TMS_WorkDiaryLine)
	Public PreTripAnswers As New List(Of cls_TMS_PreTripAnswer)

	''' <summary>
	''' MemberwiseClone copies every field, so list fields would still point at the original lists.
	''' DiaryLines is replaced with a new list of per-line clones, so changing a copied line leaves
	''' the original untouched. PreTripAnswers is not replaced, and both diaries share that same
	''' list.
	''' </summary>
	Public Function Clone() As cls_TMS_WorkDiary
		Dim clonedWorkDiary As cls_TMS_WorkDiary = CType(Me.MemberwiseClone(), cls_TMS_WorkDiary)

		clonedWorkDiary.DiaryLines = New List(Of cls_TMS_WorkDiaryLine)
		For x As Integer = 0 To Me.DiaryLines.Count - 1
			clonedWorkDiary.DiaryLines.Add(Me.DiaryLines(x).Clone())
		Next

		Return clonedWorkDiary

	End Function

End Class

Public Class cls_TMS_WorkDiaryLine

	Public ID As Long
	Public WorkDiaryID As Long
	Public LineTime As Date
	Public Location As String = ""
	Public Odometer As Integer
	Public FleetID As Long
	Public RegistrationNo As String = ""
	Public TripPlanID As Long
	Public ManifestID As Long
	Public Notes As String = ""
	Public WorkingFlag As Integer
	Public BreachFlag As Integer
	Public CompBreachFlag As Integer
	Public RuleID As Long
	Public ReasonID As Long
	Public PreTripAnswerID As Long
	Public NonCompReasonID As Long
	Public GPSWorkingFlag As Integer = -1
	Public GPSLocation As String = ""
	Public GPSOdometer As Integer
	Public ManualEditFlag As Integer
	Public GPSLineStartTime As Date
	Public GPSLineEndTime As Date
	Public GPSLineType As eDataEventType

	''' <summary>
	''' Every field here is a value type, an enum or an immutable String, so a member-wise copy is
	''' fully independent of the source line.
	''' </summary>
	Public Function Clone() As cls_TMS_WorkDiaryLine
		Return CType(Me.MemberwiseClone(), cls_TMS_WorkDiaryLine)
	End Function

End Class

Public Class cls_TMS_PreTripAnswer
	Public ID As Long
	Public AnswerTime As Date
	Public VehicleTypeID As Long
	Public QuestionSetID As Long
	Public SignatureImage As System.Drawing.Image
	Public AnswerLines As New List(Of cls_TMS_PreTripAnswerLine)

End Class

Public Class cls_TMS_PreTripAnswerLine
	Public ID As Long
	Public LineNo As Integer
	Public QuestionID As Long
	Public AnswerValue As Integer
	Public PreTripAnswerID As Long
	Public GPSAnswerValue As Integer = -1
	Public ManualEditFlag As Integer

End Class
