''' <summary>
''' One TaskScheduleGroups row, linking a task schedule to one group.
''' </summary>
Public Class cls_TaskScheduleGroups
    Public ID As Long 'Key Value - mandatory
    Public TaskScheduleID As Long 'Mandatory - ID of the cls_TaskSchedule 
    Public ScheduledTaskGroupID As Long 'Identify the id of the Scheduled Task Group
End Class
