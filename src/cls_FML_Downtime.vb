''' <summary>
''' Holds one FML_Downtime row as plain fields. clsDowntime fills it from SQL and writes it back,
''' and dates that were never set stay at the Date default.
''' </summary>
Public Class cls_FML_Downtime

    Public ID As Long
    Public ShiftStartTime As Date
    Public WorkCentreID As Long
    Public ShiftID As Long
    Public StartTime As Date
    Public EndTime As Date
    Public DurationMinutes As Long
    Public Reason As String = ""
    Public ReasonCodePID As Long
    Public DateCreated As Date
    Public CreatedByID As Long
    Public LastUpdated As Date
    Public UpdatedByID As Long
    Public QuestionSetID As Long
    Public FML_QAAnswerID As Long

End Class
