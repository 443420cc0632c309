' Holds the data for scheduled tasks: a frequency definition that can render itself as readable
' text, per-task configuration values, and the header and exception records of a task run.
' cls_TaskFrequency keeps the connection given to its constructor and uses it both for date
' formatting and for reporting each caught error through chlHandler.Err_Handler, so it has to be
' built with that connection before Describe or Clone is called. Describe chooses its wording by
' ScheduleType and then appends the date window text from DescribeDateWindow. Both cloneable types
' start from MemberwiseClone, and cls_TaskFrequency also gives its copy a schedule list of its
' own.
Imports ICS_Enums
Imports DBConnector

Public Class cls_TaskFrequency : Implements ICloneable

    Public ScheduleStart As Date
    Public ScheduleEnd As Date
    Public ScheduleType As eTaskScheduleType
    Public Seconds As Long
    Public ExcludeWeekends As YesNoType = YesNoType.No
    Public WeekendType As eTaskWeekendType
    Public RunLastFirstDOM As YesNoType = YesNoType.No
    Public PrevFollMonth As eTaskPrevFollMonth
    Public ScheduleStartTime As Date
    Public ScheduleEndTime As Date
    ''' <summary>
    ''' Day and time entries for the schedule; Describe sorts them itself, so the list order doesn't
    ''' matter.
    ''' </summary>
    Public TaskScheduleDayTime As New List(Of cls_TaskScheduleDayTime)
    Private _typConnection As clsConnectionVars

    Public Function Clone() As Object Implements ICloneable.Clone
        'Clones the object
        '==================

        Dim objClone As cls_TaskFrequency

        ' MemberwiseClone copies the list reference, so without the next step the copy and the
        ' original would share one TaskScheduleDayTime list.
        objClone = MemberwiseClone()
        Try
            Dim oTSDL As List(Of cls_TaskScheduleDayTime) = TaskScheduleDayTime
            ' Builds a new list from each entry's own Clone, so changes to the copy's entries
            ' leave the original untouched; _typConnection stays a shared reference.
            objClone.TaskScheduleDayTime = oTSDL.Select(Of Object)(Function(x As cls_TaskScheduleDayTime) x.Clone).Cast(Of cls_TaskScheduleDayTime).ToList
        Catch Excep As System.Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Excep, MsgBoxStyle.Critical)
        End Try
        Return objClone
    End Function

    ''' <summary>
    ''' With bShortAsPossible set the heading line is dropped and the text starts directly with the
    ''' "Executes task..." sentence; the result is "" for Undefined and for the interval-range,
    ''' last-day and last-named-day types.
    ''' </summary>
    Public Function Describe(bShortAsPossible As Boolean) As String
        'Describes the Task Frequency in plain words
        '===========================================
        Dim sRet As String = ""
        Try
            Dim sDays As String = ""
            Select Case ScheduleType
                Case eTaskScheduleType.Undefined
                    sRet = ""
                Case eTaskScheduleType.RunManuallyOnRequest
                    sDays = "Run Manually"
                    sRet = sDays
                Case eTaskScheduleType.IntervalSeconds
                    'An interval every X seconds
                    If Not bShortAsPossible Then sRet = "Interval of seconds"
                    ' A line break is added only after a heading, so the short form has no leading
                    ' blank line.
                    If sRet <> "" Then sRet &= vbCrLf
                    sRet &= "Executes task every " & Seconds
                    If ExcludeWeekends = YesNoType.Yes Then
                        sRet &= " seconds, except on Weekends."
                    Else
                        sRet &= " seconds."
                    End If
                    ' A time of 00:00 counts as unset, so the window is shown only when both times
                    ' are set; for example 08:30 and 17:00 add " From 08:30 until 17:00.", but a
                    ' start of 00:00 adds nothing.
                    If (ScheduleStartTime.Hour > 0 Or ScheduleStartTime.Minute > 0) And (ScheduleEndTime.Hour > 0 Or ScheduleEndTime.Minute > 0) Then
                        sRet &= " From " & Format(ScheduleStartTime, "HH:mm") & " until " & Format(ScheduleEndTime, "HH:mm") & "."
                    End If

                    ' The line break is appended even when DescribeDateWindow returns "", leaving
                    ' a trailing vbCrLf.
                    sRet &= vbCrLf & DescribeDateWindow()
                Case eTaskScheduleType.DayOfWeek
                    'No specific time, just the day(s) of the week
                    For Each A In From tsd As cls_TaskScheduleDayTime In TaskScheduleDayTime Order By tsd.DayOfWeek
                        If sDays <> "" Then sDays &= ", "
                        sDays &= A._DOW_Description.ToString & " at " & A.TimeFrom
                    Next

                    If Not bShortAsPossible Then sRet = "Day of the week frequency"
                    If sRet <> "" Then sRet &= vbCrLf

                    If sDays = "" Then
                        sRet &= " (no days defined) "
                    Else
                        sRet &= "Executes task every " & sDays
                    End If
                    sRet &= vbCrLf & DescribeDateWindow()
                Case eTaskScheduleType.DayOfMonth
                    'Specific time
                    For Each A In From tsd As cls_TaskScheduleDayTime In TaskScheduleDayTime Order By tsd.SchedDay
                        ' Only days 1 to 31 that have a TimeFrom are described; entries outside
                        ' that range or without a time are left out silently.
                        If A.SchedDay > 0 And A.SchedDay < 32 And A.TimeFrom <> "" Then
                            If sDays <> "" Then sDays &= ", "
                            sDays &= clsCommonFunctions.DayWithSuffix(A.SchedDay, _typConnection) & " day at " & A.TimeFrom
                            ' The day-action text in brackets is added unless the value read from
                            ' A with the connection is NoShortMonthAdjust.
                            If A(_typConnection) <> eShortMonthDayAction.NoShortMonthAdjust Then sDays &= " (" & A._DayActionDesc & ")"
                            If A.ValidWeekendAction <> eTaskWeekendType.Undefined Then sDays &= " (" & A._WeekendActionDesc & ")"
                        End If
                    Next
                    If Not bShortAsPossible Then sRet = "Day of month frequency"
                    If sRet <> "" Then sRet &= vbCrLf

                    If sDays = "" Then
                        sRet &= " (no days defined) "
                    Else
                        sRet &= "Executes task on the " & sDays & " of each month."
                    End If

                    sRet &= vbCrLf & DescribeDateWindow()
                Case eTaskScheduleType.NamedDayOfMonth
                    If Not bShortAsPossible Then sRet = "Named Day of month frequency"
                    If sRet <> "" Then sRet &= vbCrLf
                    sRet &= "Executes task every " & Seconds & " day of the month."

                    sRet &= vbCrLf & DescribeDateWindow()
                ' These schedule types match but add no text, so Describe returns "" for them
                ' rather than throwing.
                Case eTaskScheduleType.IntervalDailyRange, eTaskScheduleType.IntervalDOWRange, eTaskScheduleType.IntervalDOMRange, eTaskScheduleType.IntervalLastDOMRange, eTaskScheduleType.IntervalLastNamedDOMRange, eTaskScheduleType.IntervalNamedDOMRange
                Case eTaskScheduleType.LastDayOfMonth
                Case eTaskScheduleType.LastNamedDayOfMonth
                Case Else
                    ' The throw is caught below and reported, and Describe then returns the
                    ' still-empty sRet.
                    Throw New System.Exception("Schedule Type not described (missing)")
            End Select
        Catch Excep As System.Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Excep, MsgBoxStyle.Critical)
        End Try
        Return sRet
    End Function

    ''' <summary>
    ''' Returns "" when neither date is set, so callers can append the result unconditionally.
    ''' </summary>
    Private Function DescribeDateWindow() As String
        'Adds a Date window description
        '==============================
        Dim sRet As String = ""

        Try
            ' A year above 1900 is the test for a set date; an unassigned Date has year 1 and so
            ' counts as unset.
            If ScheduleStart.Year > 1900 And ScheduleEnd.Year > 1900 Then
                sRet = "Runs between " & _typConnection.mlpProcessor.FormatDate(ScheduleStart, "DATE_AndTime")
                sRet &= " and " & _typConnection.mlpProcessor.FormatDate(ScheduleEnd, "DATE_AndTime")
            ElseIf ScheduleEnd.Year > 1900 Then
                sRet = "Runs until " & _typConnection.mlpProcessor.FormatDate(ScheduleEnd, "DATE_AndTime")
            ElseIf ScheduleStart.Year > 1900 Then
                sRet = "Runs from " & _typConnection.mlpProcessor.FormatDate(ScheduleStart, "DATE_AndTime") & " onwards"
            End If
        Catch Excep As System.Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Excep, MsgBoxStyle.Critical)
        End Try

        Return sRet
    End Function

    Public Sub New(typConnection As clsConnectionVars)
        Try
            ' Every other method reports its errors through this connection, so it must not be
            ' Nothing.
            _typConnection = typConnection
        Catch Excep As System.Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Excep, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class

Public Class cls_TaskScheduleConfig : Implements ICloneable

    Public ID As Long
    Public TaskScheduleID As Long
    Public TaskID As Long
    Public TaskConfigID As Long
    Public ConfigValue As String = ""

    Public Template As YesNoType = YesNoType.No
    Public _Active As YesNoType = YesNoType.Yes
    Public _ConfigKey As String = ""
    Public _ConfigDesc As String = ""

    Public Function Clone() As Object Implements ICloneable.Clone
        'Clones the object
        '==================

        Dim objClone As cls_TaskScheduleConfig

        ' All fields are value types or strings, so this shallow copy is already independent of
        ' the source.
        objClone = MemberwiseClone()
        Return objClone
    End Function

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Non-numeric or empty parameter text gives TaskConfigID 0, because Val returns 0 for it.
    ''' </summary>
    Public Sub New(sConfigKeyName As String, typConnection As clsConnectionVars)
        'Reads the Configuration setting for the TASKSCHEDULECONFIG parameter set
        'and stores the ID of the corresponding task configuration.
        '========================================================================
        MyBase.New()

        Try
            ' Looks up the TASKSCHEDULECONFIG row whose code matches sConfigKeyName and converts
            ' its value to the ID.
            TaskConfigID = Val(clsParamVar.GetValue(typConnection, "TASKSCHEDULECONFIG", ManageParameters.ReturnTypes.Code, sConfigKeyName, ManageParameters.ReturnTypes.Value, False, False).ToString)
            _ConfigKey = sConfigKeyName
            _Active = YesNoType.Yes
        Catch Excep As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Excep, MsgBoxStyle.Critical)
        End Try

    End Sub

End Class
Public Class cls_TaskHeader

    Public ID As Long
    Public TaskTypeID As Long
    Public TaskScheduleID As Long
    Public ProcessStart As Date
    Public ProcessEnd As Date
    Public FileName As String = ""
    Public Processed As Integer = 0
    Public Exceptions As Integer = 0
    Public Warnings As Integer = 0
    Public Report As String = ""
    Public StatusID As Long
    Public ThreadID As String
    ''' <summary>
    ''' Created empty so that items can be added without a null check.
    ''' </summary>
    Public TaskExceptions As List(Of cls_TaskException) = New List(Of cls_TaskException)

End Class

Public Class cls_TaskException

    Public ID As Long
    Public TaskHeaderID As Long
    Public FileLineNo As Integer
    Public Exception As String = ""

End Class
