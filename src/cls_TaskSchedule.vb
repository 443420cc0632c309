' Models task schedules: cls_TaskSchedule holds one scheduled task's identity, run timestamps,
' frequency and key/value configuration, and cls_TaskScheduleDayTime holds one day and time window
' with actions for short months and weekends. Setting TaskType looks up the task's parameter
' record through the connection passed to the constructor and copies its code, name, DLL and class
' into the schedule, so that connection must be stored before the setter runs. The description
' methods delegate to a TaskFrequency that is created on first access. Day-time entries parse
' their "hh:mm" strings into hours, minutes and Date values, and send any exception to the
' connection's error handler.
Imports System.Reflection
Imports ManageParameters

Public Class cls_TaskScheduleDayTime
    Implements ICloneable
    ''' <summary>
    ''' Unique numeric ID
    ''' </summary>
    ''' <remarks></remarks>
    Public ID As Long
    ''' <summary>
    ''' Reference to Schedule(cls_TaskSchedule)
    ''' </summary>
    ''' <remarks></remarks>
    Public TaskScheduleID As Long
    ''' <summary>
    ''' Represents the Day of the month as a number 1 .. 31
    ''' </summary>
    Public SchedDay As Int32
    ''' <summary>
    ''' Weekday for the entry; no method shown here reads it.
    ''' </summary>
    Public DayOfWeek As DayOfWeek
    ''' <summary>
    ''' Time of day in 24 Hour format hh:mm
    ''' </summary>
    ''' <remarks></remarks>
    Public TimeFrom As String = String.Empty

    ''' <summary>
    ''' End of the time window, in the same "hh:mm" form as TimeFrom and parsed by the GetTimeTo
    ''' methods.
    ''' </summary>
    Public TimeTo As String = String.Empty
    Public ShortMonthDayActionID As Long
    Public WeekendActionID As Long
    Public _DOW_Code As String = String.Empty
    Public _DOW_Description As String = String.Empty
    ''' <summary>
    ''' Code and description for the short-month action, filled by the ValidDayAction getter when it
    ''' defaults the action to LastDay.
    ''' </summary>
    Public _DayActionCode As String = String.Empty
    Public _DayActionDesc As String = String.Empty
    Public _WeekendActionCode As String = String.Empty
    Public _WeekendActionDesc As String = String.Empty

    ''' <summary>
    ''' Backing value for ValidDayAction; the getter may overwrite it depending on SchedDay.
    ''' </summary>
    Private _DayActionEnum As eShortMonthDayAction = eShortMonthDayAction.Undefined
    Private _WeekendActionEnum As eTaskWeekendType = eTaskWeekendType.RunAsNormal

    ''' <summary>
    ''' A shallow copy is enough here because every field is a value type or an immutable string, so
    ''' the copy shares nothing that can change.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Return Me.MemberwiseClone
    End Function
    ''' <summary>
    ''' Default property, so an entry can be read as entry(connection). Reading it can change state:
    ''' for SchedDay 15 it always returns Undefined, even after a setter call. For SchedDay 30 with
    ''' nothing set, it stores LastDay and fetches that action's code and description. The setter
    ''' ignores the connection argument.
    ''' </summary>
    Default Public Property ValidDayAction(typConnection As clsConnectionVars) As eShortMonthDayAction
        Get
            ' Only days 29 to 31 can be missing in a short month, so every other day has no
            ' short-month action.
            If SchedDay < 29 Or SchedDay > 31 Then
                _DayActionEnum = eShortMonthDayAction.Undefined
            Else
                ' A zero value means no action was chosen yet, so LastDay becomes the default and
                ' the parameter table is asked once for its code and description; later reads skip
                ' the lookup.
                If _DayActionEnum = 0 Then
                    _DayActionEnum = eShortMonthDayAction.LastDay
                    _DayActionCode = typConnection.prmParameters.GetParamID("SHORT_MONTH_DAY_ACTION", SearchParam_Types.Code, CInt(_DayActionEnum).ToString, SearchParam_SortByTypes.ID)
                    _DayActionDesc = typConnection.prmParameters.GetParamID("SHORT_MONTH_DAY_ACTION", SearchParam_Types.Code, CInt(_DayActionEnum).ToString, SearchParam_SortByTypes.Description)
                End If
            End If
            Return _DayActionEnum
        End Get
        Set(value As eShortMonthDayAction)
            _DayActionEnum = value
        End Set
    End Property
    Public Property ValidWeekendAction As eTaskWeekendType
        Get
            Return _WeekendActionEnum
        End Get
        Set(value As eTaskWeekendType)
            _WeekendActionEnum = value
        End Set
    End Property
    ''' <summary>
    ''' With no date passed, the result falls on day 1 of the current month: TimeFrom "14:30" gives
    ''' 14:30:00 on the first. With a date passed, its year, month and day are kept and its time is
    ''' replaced. An hour above 23 makes the Date constructor throw; the handler is called and the
    ''' default Date (Nothing) is returned.
    ''' </summary>
    Public Function GetTimeFromAsDate(typConnection As clsConnectionVars, Optional dtUseDatePart As Date? = Nothing) As Date
        Dim dtTimeStamp As Date = Nothing
        Try
            If dtUseDatePart Is Nothing Then
                Dim dtNow As Date = Now()
                dtTimeStamp = New Date(dtNow.Year, dtNow.Month, 1, GetTimeFromHours(typConnection), GetTimeFromMinutes(typConnection), 0)
            Else
                dtTimeStamp = New Date(dtUseDatePart.Value.Year, dtUseDatePart.Value.Month, dtUseDatePart.Value.Day, GetTimeFromHours(typConnection), GetTimeFromMinutes(typConnection), 0)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dtTimeStamp
    End Function
    ''' <summary>
    ''' Same as GetTimeFromAsDate but built from TimeTo, so a window's two ends can be compared on
    ''' the same day when both get the same dtUseDatePart.
    ''' </summary>
    Public Function GetTimeToAsDate(typConnection As clsConnectionVars, Optional dtUseDatePart As Date? = Nothing) As Date
        Dim dtTimeStamp As Date = Nothing
        Try
            If dtUseDatePart Is Nothing Then
                Dim dtNow As Date = Now()
                dtTimeStamp = New Date(dtNow.Year, dtNow.Month, 1, GetTimeToHours(typConnection), GetTimeToMinutes(typConnection), 0)
            Else
                dtTimeStamp = New Date(dtUseDatePart.Value.Year, dtUseDatePart.Value.Month, dtUseDatePart.Value.Day, GetTimeToHours(typConnection), GetTimeToMinutes(typConnection), 0)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dtTimeStamp
    End Function
    ''' <summary>
    ''' Takes the text before the first colon: "07:45" gives 7, and an empty or non-numeric part
    ''' gives 0. No range check is made here, so "25:00" returns 25 and only fails later when a Date
    ''' is built.
    ''' </summary>
    Public Function GetTimeFromHours(typConnection As clsConnectionVars) As Int32
        Dim iHours As Integer
        Try
            ' A null TimeFrom throws on ToString; the exception goes to the handler and 0 is
            ' returned.
            If Not Integer.TryParse(Me.TimeFrom.ToString.Split(CChar(":"))(0), iHours) Then
                iHours = 0
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return iHours
    End Function
    ''' <summary>
    ''' Takes the text between the first and second colons: "07:45" gives 45. A string with no
    ''' colon, such as "7", has no element 1; the exception goes to the handler and the value stays
    ''' 0.
    ''' </summary>
    Public Function GetTimeFromMinutes(typConnection As clsConnectionVars) As Int32
        Dim iMinutes As Integer
        Try
            If Not Integer.TryParse(Me.TimeFrom.ToString.Split(CChar(":"))(1), iMinutes) Then
                iMinutes = 0
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return iMinutes
    End Function
    ''' <summary>
    ''' Hour part of TimeTo, parsed as in GetTimeFromHours.
    ''' </summary>
    Public Function GetTimeToHours(typConnection As clsConnectionVars) As Int32
        Dim iHours As Integer
        Try
            If Not Integer.TryParse(Me.TimeTo.ToString.Split(CChar(":"))(0), iHours) Then
                iHours = 0
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return iHours
    End Function
    ''' <summary>
    ''' Minute part of TimeTo, parsed as in GetTimeFromMinutes, including the error path for a
    ''' string with no colon.
    ''' </summary>
    Public Function GetTimeToMinutes(typConnection As clsConnectionVars) As Int32
        Dim iMinutes As Integer
        Try
            If Not Integer.TryParse(Me.TimeTo.ToString.Split(CChar(":"))(1), iMinutes) Then
                iMinutes = 0
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return iMinutes
    End Function

End Class


''' <summary>
''' One scheduled run of a task: the TaskType setter fills the task details, TaskFrequency decides
''' timing and wording, and TaskScheduleConfig carries per-schedule settings read through
''' GetConfigValue.
''' </summary>
Public Class cls_TaskSchedule
    Implements ICloneable
    ''' <summary>
    ''' Unique numeric ID
    ''' </summary>
    ''' <remarks></remarks>
    Public ID As Long
    ''' <summary>
    ''' Name of Schedule
    ''' </summary>
    ''' <remarks></remarks>
    Public ScheduleName As String = ""
    Public Description As String = ""
    ''' <summary>
    ''' The Task to be executed(Identifies the DLL and Class to be executed by Self_Scheduler(ICS_Service))
    ''' </summary>
    ''' <remarks></remarks>
    Public TaskID As Long
    ''' <summary>
    ''' If not enabled, task will not be executed by schedule service
    ''' </summary>
    ''' <remarks></remarks>
    Public Enabled As DBConnector.YesNoType = DBConnector.YesNoType.Yes
    ''' <summary>
    ''' If enabled - the schedule should be automatically generated
    ''' </summary>
    ''' <remarks></remarks>
    Public AutoSchedule As DBConnector.YesNoType = DBConnector.YesNoType.No
    ''' <summary>
    ''' Backing value for TaskType; set it only through the property so the task details stay in
    ''' step.
    ''' </summary>
    Private _TaskType As eTaskType
    Public Property TaskType As eTaskType
        Get
            Return _TaskType
        End Get
        Set(value As eTaskType)
            _TaskType = value
            ' A non-zero type selects the parameter row whose NumField1 equals the type; its text
            ' fields give the task name, DLL and class.
            If _TaskType <> 0 Then
                Dim prmTask As New cls_Param
                prmTask = clsParamVar.GetClass(_typConnection, "TASKSCHEDULE", ReturnTypes.NumField1, _TaskType, False)
                ' An explicit TaskID is kept; only an unset one (0) is taken from the parameter
                ' row.
                If TaskID = 0 Then
                    TaskID = prmTask.ID
                End If
                _TaskCode = prmTask.Code
                _TaskDescription = prmTask.Description
                _TaskName = prmTask.TextField1
                _DLLName = prmTask.TextField2
                _ClassName = prmTask.TextField3
                _Active = DBConnector.YesNoType.Yes
                Select Case _TaskType
                    Case eTaskType.StandingJournal
                        ' A standing journal defaults to a day-of-month schedule, but a schedule
                        ' type already set is left as it is. Reading TaskFrequency here creates it
                        ' if needed, using _typConnection.
                        If TaskFrequency.ScheduleType = 0 Then
                            TaskFrequency.ScheduleType = eTaskScheduleType.DayOfMonth
                        End If
                End Select
            Else
                ' Clearing the type empties the task details and marks the schedule inactive, but
                ' TaskID keeps its value.
                _TaskCode = ""
                _TaskDescription = ""
                _TaskName = ""
                _DLLName = ""
                _ClassName = ""
                _Active = DBConnector.YesNoType.No
            End If
        End Set
    End Property
    ''' <summary>
    ''' Can be used with the Task(Like to create a number of schedules for a GL_SYSTEM with the same TaskID)
    ''' </summary>
    ''' <remarks></remarks>
    Public ReferenceID As Long
    ''' <summary>
    ''' Contains the Instance of the Scheduler that last handled this schedule item in sequence returned
    ''' </summary>
    ''' <remarks></remarks>
    Public SchedulerInstance As Int32 = 0
    ''' <summary>
    ''' Date and time that the schedule was last updated and user updating
    ''' </summary>
    ''' <remarks></remarks>
    Public LastUpdated As Date
    Public UserID As Long
    Public DateCreated As Date
    Public CreatedByID As Long
    ''' <summary>
    ''' Datetime for next start of scheduled task
    ''' </summary>
    ''' <remarks></remarks>
    Public ScheduleStartTime As Date
    ''' <summary>
    ''' Datetime for last end run of scheduled task
    ''' </summary>
    ''' <remarks></remarks>
    Public ScheduleEndTime As Date
    ''' <summary>
    ''' Datetime when scheduled task last ran
    ''' </summary>
    ''' <remarks></remarks>
    Public DateLastRun As Date
    ''' <summary>
    ''' Datetime when scheduled task last completed
    ''' </summary>
    ''' <remarks></remarks>
    Public DateLastRunCompleted As Date

    ''' <summary>
    ''' RunNow, AbortNow and MaxInstances are plain fields; no method shown here reads them.
    ''' </summary>
    Public RunNow As Int32 = 0
    Public MaxRunTimeSeconds As Int64 = 0
    Public AbortNow As Int32 = 0
    Public MaxInstances As Int32 = 1
    ''' <summary>
    ''' MemberwiseClone copies only this array reference, so a clone and its source share the same
    ''' array.
    ''' </summary>
    Public ReportingGroups() As cls_TaskScheduleGroups
    Private _TaskFrequency As cls_TaskFrequency
    ''' <summary>
    ''' Created on first read with the stored connection, so callers never see Nothing unless they
    ''' assign it themselves.
    ''' </summary>
    Public Property TaskFrequency As cls_TaskFrequency
        Get
            If _TaskFrequency Is Nothing Then
                _TaskFrequency = New cls_TaskFrequency(_typConnection)
            End If
            Return _TaskFrequency
        End Get
        Set(value As cls_TaskFrequency)
            _TaskFrequency = value
        End Set
    End Property
    ''' <summary>
    ''' Related configuration for the scheduled task import from Schedule_Config
    ''' </summary>
    Public TaskScheduleConfig As New List(Of cls_TaskScheduleConfig)
    ''' <summary>
    ''' Task details written by the TaskType setter; they are public, so other code can also change
    ''' them directly.
    ''' </summary>
    Public _TaskCode As String = ""
    Public _TaskDescription As String = ""
    Public _TaskName As String = ""
    Public _DLLName As String = ""
    Public _ClassName As String = ""
    Public _Active As DBConnector.YesNoType = DBConnector.YesNoType.No
    ''' <summary>
    ''' Database connection parameter array
    ''' </summary>
    ''' <remarks></remarks>
    Private _typConnection As clsConnectionVars
    ''' <summary>
    ''' Deep-copies the config list and the frequency, so changes to either on the clone leave the
    ''' source unchanged. Reading Me.TaskFrequency also creates a frequency on the source if it had
    ''' none. The connection and ReportingGroups stay shared.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Dim retClass As cls_TaskSchedule = Me.MemberwiseClone
        Try
            retClass.TaskScheduleConfig = Me.TaskScheduleConfig.Select(Function(x) x.Clone()).Cast(Of cls_TaskScheduleConfig).ToList
            retClass._TaskFrequency = Me.TaskFrequency.Clone
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return retClass
    End Function
    Public Sub New(typConnection As clsConnectionVars, Optional eTaskRefType As eTaskType = eTaskType.Undefined)
        Try
            _typConnection = typConnection
            ' _typConnection is set first because the TaskType setter uses it for the parameter
            ' lookup and the frequency creation.
            If eTaskRefType <> eTaskType.Undefined Then TaskType = eTaskRefType
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Wraps _TaskName, which a later TaskType assignment overwrites.
    ''' </summary>
    Public Property TaskName As String
        Get
            Return _TaskName
        End Get
        Set(value As String)
            _TaskName = value
        End Set
    End Property
    ''' <summary>
    ''' Allows for automatic determination of schedule name based on the Task and passed _reference_ item like Company_Name, Supplier_Name, Task Period Name(Month_Name) or Name of the SJ(_Name)
    ''' </summary>
    ''' <returns></returns>
    Public Function BuildScheduleName(sUniqueIdentifier As String) As String
        ' Also stores the result in ScheduleName. For task name "Month End" and identifier "March"
        ' it gives "Month End March"; if the task name is empty, the result starts with a space.
        Dim rVal As String = ""
        Try
            Me.ScheduleName = _TaskName & " " & sUniqueIdentifier
            rVal = Me.ScheduleName
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return rVal
    End Function
    Public Function DescribeEnabled() As String
        Dim rVal As String = ""
        Try
            If Enabled = DBConnector.YesNoType.No Then
                rVal = "Schedule not enabled"
            Else
                rVal = "Schedule enabled"
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return rVal
    End Function
    ''' <summary>
    ''' Provides a descriptive precis of the schedule condition
    ''' </summary>
    ''' <returns></returns>
    Public Function DescribePrecis() As String
        Dim rVal As String = ""
        Try
            ' Passing True to TaskFrequency.Describe asks for the short wording; Describe passes
            ' False for the full text.
            If Enabled = DBConnector.YesNoType.No Then
                rVal = "Schedule not enabled"
            Else
                rVal = TaskFrequency.Describe(True)
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return rVal
    End Function
    ''' <summary>
    ''' Provides a descriptive precis of the schedule condition
    ''' </summary>
    ''' <returns></returns>
    Public Function DescribePrecis(bEnabled As Boolean) As String
        Dim rVal As String = ""
        Try
            If Not bEnabled Then
                rVal = "Schedule not enabled"
            Else
                rVal = TaskFrequency.Describe(True)
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return rVal
    End Function
    ''' <summary>
    ''' Provides a descriptive of the schedule condition
    ''' </summary>
    ''' <returns></returns>
    Public Function Describe() As String
        Dim rVal As String = ""
        Try
            If Enabled = DBConnector.YesNoType.No Then
                rVal = "Schedule not enabled"
            Else
                rVal = TaskFrequency.Describe(False)
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return rVal
    End Function
    ''' <summary>
    ''' Provides a descriptive of the schedule condition
    ''' </summary>
    ''' <returns></returns>
    Public Function Describe(bEnabled As Boolean) As String
        Dim rVal As String = ""
        Try
            If Not bEnabled Then
                rVal = "Schedule not enabled"
            Else
                rVal = TaskFrequency.Describe(False)
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return rVal
    End Function
    ''' <summary>
    ''' Used to get the current setting for a required config key
    ''' </summary>
    ''' <returns></returns>
    Public Function GetConfigValue(sConfigKey As String) As String
        Dim sVal As String = ""
        Try
            If TaskScheduleConfig Is Nothing OrElse TaskScheduleConfig.Count = 0 Then Return ""
            ' The match is held as Object, so ConfigValue is resolved late-bound at run time. A
            ' null sConfigKey throws inside the lambda and ends in the handler, which returns "".
            Dim xfValue As Object = TaskScheduleConfig.Where(Function(x) x._ConfigKey.ToUpper = sConfigKey.ToUpper).FirstOrDefault
            If xfValue Is Nothing Then Return ""
            sVal = xfValue.ConfigValue
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sVal
    End Function
End Class
