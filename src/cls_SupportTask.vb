' Holds one SupportTask row, filled by clsSupportTask.Populate_SupportTask and written back by its
' SQL builders. Numbers start at 0, dates at the Date default, and strings at String.Empty.
Option Strict On
Option Explicit On 

Public Class cls_SupportTask
	Public ID As Long
	Public SupportNotesID As Long
	Public CodeID As Long
	Public ProgressionID As Long
	Public StatusID As Long
	Public AssignedTo As Long
	Public EnteredBy As Long
	Public UpdatedBy As Long
	Public FollowUpDate As Date
	Public CompletionDate As Date
	Public CompletionDate_Estimation As Date
	Public Detail As String = String.Empty
	Public EnteredDate As Date
	Public LastUpdated As Date
	Public NumRemindersSent As Long
	Public LastReminderSent As Date

	''' <summary>
	''' None of the underscore fields is part of the SQL built by clsSupportTask; only the _Old pair
	''' is ever set there.
	''' </summary>
	Public _TaskCode_Code As String = String.Empty
	Public _TaskCode_Description As String = String.Empty
	Public _ProgressionDescription As String = String.Empty
	Public _EnteredByUsername As String = String.Empty
	Public _UpdatedByUsername As String = String.Empty
	Public _AssignedToUsername As String = String.Empty
	Public _StatusCode As String = String.Empty
	Public _DetailChanged As Boolean = False
  'UCS-579
  Public _OldFollowUpDate As Date
  ''' <summary>
  ''' UpdateSupportTask compares this field and _OldFollowUpDate with the current dates, and resets
  ''' the reminder counts when either differs.
  ''' </summary>
  Public _OldCompletionDate_Estimation As Date

End Class
