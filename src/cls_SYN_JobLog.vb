' Holds one [SYN_JobLog] row as public fields that clsSYN_JobLog fills from queries and writes
' back.
Imports DBConnector


Public Class cls_SYN_JobLog
  '[SYN_JobLog] Table:
  Public ID As Long
  Public JobID As Long
  Public ScheduleID As Long
  Public DatabaseID As Long
  Public StartDateTime As DateTime
  Public EndDateTime As DateTime
  Public RecordCount As Integer
  Public Successful As YesNoType = CType(0, YesNoType)
End Class
