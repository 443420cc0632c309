''' <summary>
''' Finds Data Wizard report and form tasks that are due to run now and delivers each one by email,
''' by an exported file, or both. ProcessDWZSchedule builds one query over TaskScheduleDayTime and
''' TaskSchedule. For each returned row it fills the shared _typTaskHeader through
''' CreateNewTaskHeader, re-reads the task's last run time, and loads the report or form. LogTask
''' stamps start, end or skip times on the TaskSchedule row, and WriteProcessLog inserts one task
''' header record per delivery attempt. Both read _typTaskHeader, so it must be set for the current
''' row before either is called. Passing a nonzero ID runs that one task at once, bypassing the day,
''' time, enabled and recent-run checks.
''' </summary>
Public Class cls_DWZ_Schedule
    Implements IDisposable

#Region "Declarations"

    ''' <summary>
    ''' Connection bundle supplying the database connector, the error handler and parameter lookups;
    ''' it is set only by the constructor and is used for all database work here.
    ''' </summary>
    Private _typConnection As clsConnectionVars
    ''' <summary>
    ''' Header for the schedule row being processed now; ProcessDWZSchedule replaces it for each
    ''' row, and LogTask and WriteProcessLog read its TaskScheduleID and fill its result fields.
    ''' </summary>
    Private _typTaskHeader As cls_TaskHeader
    Private _dteLastRun As Date

#End Region

#Region "Public Methods"

    ' Normal process: Run after Sheduled Time and not already run
    '     Must use ReportFormat with OutputType configured
    '     DataWizzard type
    '     Only run once a Day
    ' Run Now process only for the task passed in lOneTaskNowID,
    '     don't worry about run once a Day test.
    '      Ignore Process Start Time
    Public Sub ProcessDWZSchedule(Optional lOneTaskNowID As Long = 0)
        Dim intDayOfWeek As Integer
        ' Lateness limit: a slot scheduled more than 180 minutes (3 hours) before now counts as
        ' missed, e.g. at 14:00 anything scheduled before 11:00 is skipped rather than run late.
        Dim intMinutes As Integer = 180
        ' Recent-run window: a task started or completed within the last 10 minutes is left out,
        ' e.g. at 14:00 the cutoff is 13:50, so a completion at 13:55 keeps the task from running
        ' again.
        Dim intMinutesToCover As Integer = 10
        Dim sSQL As String = ""
        Dim dst_DWZSchedule As DataSet
        Dim dst_NewReport As DataSet
        Dim sOutputFile As String = ""
        Dim sErrNotes As String = ""

        Try
            ' .NET DayOfWeek numbering (Sunday = 0 through Saturday = 6), compared directly with
            ' TaskScheduleDayTime.DayOfWeek in the query.
            intDayOfWeek = Now.DayOfWeek

            sOutputFile = ""
            sErrNotes = ""

            Dim bEmailConfigured As Boolean = False
            Dim dtDateTimeNow_Check As Date = DateTime.Now
            dtDateTimeNow_Check.AddYears(-1)
            Dim dtScheduledTime_Check As Date = DateTime.Now
            dtScheduledTime_Check = dtScheduledTime_Check.AddMinutes(intMinutes * -1)
            Dim dtRunCheckTime As Date = DateTime.Now
            ' Used both in the SQL filter and again per task after the query, against a fresh read
            ' of the last run time.
            dtRunCheckTime = dtRunCheckTime.AddMinutes(intMinutesToCover * -1)


            sSQL = "DECLARE @LastDayInMonth AS Int " & vbNewLine
            ' DATEADD(mm, DATEDIFF(mm, 0, GETDATE()) + 1, 0) is the first day of next month, and
            ' one day earlier is the last day of this month. The flag is therefore 1 only on that
            ' day, e.g. 30 April or 28 February in a non-leap year.
            sSQL &= "SET @LastDayInMonth = (CASE WHEN DAY(GetDate()) = DAY(DATEADD (dd, -1, DATEADD(mm, DATEDIFF(mm, 0, GETDATE()) + 1, 0))) THEN 1 ELSE 0 END) " & vbNewLine
            sSQL &= "SELECT "
            ' Run-now mode returns at most one row.
            If lOneTaskNowID > 0 Then
                sSQL &= " TOP 1 "
            End If
            sSQL &= " TaskScheduleID " & vbNewLine
            sSQL &= " , TaskSchedule.TaskType " & vbNewLine
            sSQL &= " , TaskSchedule.ReferenceID as DWZObjectID " & vbNewLine
            sSQL &= " , TaskSchedule.Description " & vbNewLine
            ' Today's date in style 102 (yyyy.mm.dd) joined to the slot's TimeFrom in style 108
            ' (hh:mi:ss), giving the slot's scheduled date and time for today as text.
            sSQL &= " , (CONVERT(varchar, GETDATE(),102) + ' ' + CONVERT(varchar,TaskScheduleDayTime.TimeFrom, 108)) as ShedDateTime "
            sSQL &= " FROM TaskScheduleDayTime" & vbNewLine
            sSQL &= " LEFT JOIN TaskSchedule ON TaskSchedule.ID=TaskScheduleDayTime.TaskScheduleID " & vbNewLine
            ' Only the two Data Wizard task types are picked up, in both modes.
            sSQL &= " WHERE TaskSchedule.TaskType in (" & eTaskType.DataWizardReport & ", " & eTaskType.DataWizardForm & ")" & vbNewLine
            If lOneTaskNowID = 0 Then
                ' Both last-run stamps must be older than the 10-minute cutoff or empty, so a task
                ' that started or finished moments ago is not picked up again.
                sSQL &= " AND (TaskSchedule.DateLastRun < " & _typConnection.dbcConnector.Date2SQL(dtRunCheckTime) & " OR Taskschedule.DateLastRun is null)"
                sSQL &= " AND (TaskSchedule.DateLastRunCompleted < " & _typConnection.dbcConnector.Date2SQL(dtRunCheckTime) & " OR Taskschedule.DateLastRunCompleted is null)"
                ' The slot's time of day must already have passed today.
                sSQL &= " AND (CONVERT(time,TaskScheduleDayTime.TimeFrom, 108)) <= (CONVERT(time,Getdate(), 108))"
                ' DateLastRun earlier than today's scheduled time for this slot means the slot has
                ' not yet run today, which limits each slot to one run a day.
                sSQL &= " AND (DateLastRun < (CONVERT(varchar, GETDATE(),102) + ' ' + CONVERT(varchar,TaskScheduleDayTime.TimeFrom, 108)) OR DateLastRun is null)"
                ' SchedDay 0 means a weekly slot matched on the day of the week; any other
                ' SchedDay is a day of the month. A SchedDay of 31 also matches the last day of a
                ' shorter month, e.g. 30 June.
                sSQL &= " AND ((TaskScheduleDayTime.DayOfWeek=" & intDayOfWeek & " AND TaskScheduleDayTime.SchedDay = 0) OR TaskScheduleDayTime.SchedDay=DATEPART(dd,GETDATE())"
                sSQL &= " OR (TaskScheduleDayTime.SchedDay = 31 AND @LastDayInMonth = 1) )" & vbNewLine
                ' Disabled schedules are excluded only in normal mode.
                sSQL &= " AND TaskSchedule.Enabled=1"
            Else
                ' Run-now matches the Data Wizard object ID held in ReferenceID, not
                ' TaskScheduleID, and applies none of the date, time or enabled filters.
                sSQL &= " AND ReferenceID = " & lOneTaskNowID
            End If
            dst_DWZSchedule = _typConnection.dbcConnector.GetDataSet(sSQL)
            ' DatasetIsEmpty returns Error, False (rows present) or another value for no rows;
            ' only False goes on to process tasks.
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dst_DWZSchedule)
                Case DBConnector.TrueFalseErrorType.Error
                    Call _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, _typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Exit Sub
                Case DBConnector.TrueFalseErrorType.False
                    'continue with rest of processing
                Case Else 'No Schedule configured to run
                    Exit Sub
            End Select

            For Each taskRow As DataRow In dst_DWZSchedule.Tables(0).Rows
                ' Must happen first in each row, because LogTask and WriteProcessLog below take
                ' the task ID from this header.
                _typTaskHeader = CreateNewTaskHeader(taskRow)
                bEmailConfigured = False
                ' Fresh value per task, so a task whose stamps changed after the batch query ran
                ' is still caught before it runs again.
                Dim dtScheduledTime_ThisTask As Date = GetDateTaskLastRun(_typTaskHeader.TaskScheduleID)

                ' Normal mode only: a run or completion later than the 10-minute cutoff skips the
                ' task without logging anything.
                If dtScheduledTime_ThisTask > dtRunCheckTime And lOneTaskNowID = 0 Then
                    Continue For
                End If
                If IsDate(taskRow("ShedDateTime")) And lOneTaskNowID = 0 Then
                    ' A skip stamps only DateLastRunSkipped and leaves DateLastRun unchanged.
                    If CDate(taskRow("ShedDateTime")) < dtScheduledTime_Check Then
                        'Then it is too late to run this one
                        LogTask("skip")
                        Continue For
                    End If
                End If

                'process the Task
                Using copyEmail = New clsEmailLog.DataWizard(_typConnection)
                    'Reports According to type
                    Select Case taskRow("TaskType")
                        Case eTaskType.DataWizardReport
                            ' Stamped before the report is loaded; every path out of this case
                            ' except an exception also writes "end", so DateLastRunCompleted is
                            ' set even when nothing is sent.
                            LogTask("start")
                            Dim dwzReport As cls_DWZ_Report = New cls_DWZ_Report(_typConnection)
                            dwzReport = clsDWZ_Report.GetDWZReport(taskRow("DWZObjectID"), _typConnection)
                            ' An ID of 0 on the returned object means no report exists for that
                            ' object ID.
                            If dwzReport.ID = 0 Then 'ID is ReportID
                                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name,
                                                              "Could not find Data Wizard Report with ID=" &
                                                              taskRow("DWZObjectID") & ". No email was sent")
                                LogTask("end")
                                Continue For
                            End If
                            'ict-324 If Supress if No Data flag is set to True, then if no data is returned then drop out of this entry
                            '  and don;t email a blank report 
                            If dwzReport._TaskSchedule.GetConfigValue("DATAWIZARDREPORT_SUPRESS_IF_NO_DATA").Trim.ToUpper = "TRUE" Then
                                ' Runs the report's own query with both arguments 0 only to test
                                ' for data. Any result other than False, a database error
                                ' included, ends the task without sending.
                                dst_NewReport = _typConnection.dbcConnector.GetDataSet(dwzReport.GetSQLStatement(0, 0))
                                'ict-439 more tables than the main table get added if there is sub-summary columns
                                Select Case _typConnection.dbcConnector.DatasetIsEmpty(dst_NewReport)
                                    Case DBConnector.TrueFalseErrorType.False
                                        'continue with processing
                                    Case Else
                                        LogTask("end")
                                        Continue For
                                End Select
                            End If


                            'get receipents
                            For Each config In dwzReport._TaskSchedule.TaskScheduleConfig
                                ' Only the first DATAWIZARDREPORT_EMAIL_RECIPIENTS entry is
                                ' considered; an empty value leaves email delivery off.
                                If config._ConfigKey = "DATAWIZARDREPORT_EMAIL_RECIPIENTS" Then
                                    If config.ConfigValue = "" Then
                                        Exit For
                                    End If
                                    bEmailConfigured = True
                                    Exit For
                                End If
                            Next

                            'deliver as email?
                            If bEmailConfigured Then
                                'Send the email
                                sErrNotes = "DataWizard Report" &
                                                vbNewLine & vbNewLine &
                                                "Name: " & dwzReport.Name
                                ' Each delivery writes its own task header row, so a report sent
                                ' by email and also exported records two rows.
                                If Not copyEmail.EmailDataWizardDocument(dwzReport, EnumEmailLogRunType.DataWizard_Report) Then
                                    Call _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, _typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                                    WriteProcessLog(False, "Email failed to create", sErrNotes)
                                Else
                                    WriteProcessLog(True, "Email created", sErrNotes)
                                End If
                            End If

                            'deliver as a file?
                            If dwzReport.ExportFilePath <> "" Then
                                ' Returns the generated file name, or an empty string when the
                                ' export threw.
                                sOutputFile = DeployOutputFileReport(dwzReport)
                                If sOutputFile <> "" Then
                                    sErrNotes = "DataWizard Report" &
                                                    vbNewLine & vbNewLine &
                                                    "Name: " & dwzReport.Name &
                                                    vbNewLine & vbNewLine &
                                                    "File created: " & dwzReport.ExportFilePath & sOutputFile
                                    WriteProcessLog(True, "File created: " & sOutputFile, sErrNotes)
                                Else
                                    sErrNotes = "DataWizard Report" &
                                                    vbNewLine & vbNewLine &
                                                    "Name: " & dwzReport.Name &
                                                    vbNewLine & vbNewLine &
                                                    "File failed to create in folder: " & dwzReport.ExportFilePath
                                    WriteProcessLog(False, "File failed to create", sErrNotes)
                                End If
                            End If

                            LogTask("end")
                        ' Forms get no suppression or recipient check; every form that is found
                        ' goes straight to EmailDataWizardDocument.
                        Case eTaskType.DataWizardForm
                            LogTask("start")
                            Dim dwzFormLoader As New clsDWZ_Form(_typConnection)
                            Dim dwzForm As cls_DWZ_Form = New cls_DWZ_Form()
                            dwzForm = dwzFormLoader.GetDWZ_Form(taskRow("DWZObjectID"))
                            If dwzForm.ID = 0 Then
                                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name,
                                                              "Could not find Data Wizard Form with ID=" &
                                                              taskRow("DWZObjectID") & ". No email was sent")
                                LogTask("end")
                                Continue For
                            End If
                            'send the email
                            If Not copyEmail.EmailDataWizardDocument(dwzForm, EnumEmailLogRunType.DataWizard_Form) Then
                                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, _typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                                WriteProcessLog(False, "Email failed to create", "DataWizard Form" &
                                                        vbNewLine & vbNewLine &
                                                        "Name: " & dwzForm.Name)
                            Else
                                WriteProcessLog(True, "Email created", "DataWizard Form" &
                                                            vbNewLine & vbNewLine &
                                                            "Name: " & dwzForm.Name)
                            End If

                            LogTask("end")
                    End Select
                End Using
            Next

        Catch ex As Exception
            ' An exception anywhere ends the whole run, so the remaining rows wait for the next
            ' call.
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' ProcessStart is the moment the row is picked up and stays on the header for every log row
    ''' that task writes. TaskTypeID receives the Data Wizard object ID. On an exception the handler
    ''' is called and the function returns Nothing.
    ''' </summary>
    Private Function CreateNewTaskHeader(ByVal row As DataRow) As cls_TaskHeader

        Try
            Dim retval As New cls_TaskHeader
            With retval
                .TaskScheduleID = row("TaskScheduleID")
                .TaskTypeID = row("DWZObjectID")
                .ProcessStart = Now
            End With
            Return retval
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    Private Function GetDateTaskLastRun(ByVal lTaskScheduleID As Long) As Date
        Dim sSQL As String = ""
        Dim dst_DateLastRun As New DataSet
        ' One year ago is older than any 10-minute cutoff, so a schedule with no stamps, no row or
        ' a failed read is never held back; exceptions are swallowed and this default is returned.
        Dim dtDateLastRun As Date = DateTime.Now.AddYears(-1)

        Try
            ' Prefers the completion time, so a finished run counts from when it ended and an
            ' unfinished start counts from when it began.
            sSQL = "SELECT isnull(DateLastRunCompleted, DateLastRun) As DateLastRun " &
                " From TaskSchedule" &
                " Where ID = " & lTaskScheduleID
            dst_DateLastRun = _typConnection.dbcConnector.GetDataSet(sSQL)
            If _typConnection.dbcConnector.DatasetIsEmpty(dst_DateLastRun) = DBConnector.TrueFalseErrorType.False Then
                If IsDate(dst_DateLastRun.Tables(0).Rows(0).Item("DateLastRun")) Then
                    dtDateLastRun = dst_DateLastRun.Tables(0).Rows(0).Item("DateLastRun")
                End If
            End If

        Catch ex As Exception

        End Try
        Return dtDateLastRun
    End Function

    ''' <summary>
    ''' Writes the report into ExportFilePath in the configured output type and returns the file
    ''' name. An empty export path exits without creating a file; an exception returns an empty
    ''' string.
    ''' </summary>
    Private Function DeployOutputFileReport(ByVal typReport As cls_DWZ_Report) As String
        Dim bFileCreated As Boolean = False
        Dim sFilename As String = ""

        Try
            Dim myMemoryStream As New System.IO.MemoryStream
            Dim sDocFilename As String = ""
            Dim sFullPathname As String = ""
            Dim enEmailAttachFileType As eEmailAttachFileType = eEmailAttachFileType.None
            Dim sOutputType As String
            Dim sDocumentPath As String = ""

            'TaskScheduleConfig
            sDocumentPath = typReport.ExportFilePath
            sFilename = typReport.ExportFileNameWithReplacements

            'if DocumentPath is empty, then the output is an email (don;t create a file)
            If sDocumentPath = "" Then
                Exit Try
            End If

            sOutputType = typReport._TaskSchedule.GetConfigValue("DATAWIZARDREPORT_OUTPUT_TYPE").Trim
            ' The DATAWIZARDREPORT_OUTPUT_TYPE text is looked up as a code among the
            ' EMAIL_ATTACH_FILE_TYPE parameters, and that parameter's ID becomes the attachment
            ' file-type value.
            enEmailAttachFileType = CInt(_typConnection.prmParameters.GetParamID("EMAIL_ATTACH_FILE_TYPE", ManageParameters.SearchParam_Types.Code, sOutputType, ManageParameters.SearchParam_SortByTypes.ID))

            Using dwzCommon = New clsDWZ_Common(_typConnection)
                'Has filename extension, filename, memory stream
                bFileCreated = dwzCommon.BuildExportDocument(typReport, enEmailAttachFileType, myMemoryStream, sFilename, sDocFilename, "", "")
            End Using

            ' Joins the export folder with the name taken from ExportFileNameWithReplacements,
            ' after BuildExportDocument has had it.
            sFullPathname = IO.Path.Combine(sDocumentPath, sFilename)

            If bFileCreated Then
                Dim file As System.IO.Stream
                ' File.Create overwrites an existing file of the same name, and WriteTo copies the
                ' whole memory stream whatever its position.
                file = System.IO.File.Create(sFullPathname)
                myMemoryStream.WriteTo(file)
                myMemoryStream.Close()
                file.Close()
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return ""
        End Try

        Return sFilename

    End Function


    Private Sub UpdateDateLastRun(ByVal lTaskScheduleID As Long)
        Dim sSQL As String

        Try
            ' Sets DateLastRun to the current time for the given schedule ID.
            sSQL = "UPDATE TaskSchedule " &
                   "SET DateLastRun=" & _typConnection.dbcConnector.Date2SQL(Now) &
                   " WHERE ID=" & lTaskScheduleID
            _typConnection.dbcConnector.ExecSQL(sSQL)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ' Handles start, end and skip
    Public Sub LogTask(ByVal sStartEnd As String)
        Try
            ' Lowercased and trimmed, so "Start" or " end " are accepted.
            sStartEnd = sStartEnd.ToLower.Trim
            Dim lTaskScheduleID As Long = _typTaskHeader.TaskScheduleID

            ' A header without a positive schedule ID writes nothing.
            If lTaskScheduleID <= 0 Then
                Exit Sub
            End If
            Dim dtDateTimeNow As Date = DateTime.Now
            Dim sSql As String = ""
            'Record the start or end of process in the TaskSchedule 
            sSql = "UPDATE TaskSchedule SET "
            ' "start" clears the completion and skip stamps, so an unfinished run shows
            ' DateLastRun with no DateLastRunCompleted. "end" stamps completion and clears
            ' RunNowRequested. "skip" touches only DateLastRunSkipped.
            If sStartEnd = "start" Then
                sSql &= " DateLastRun = " & _typConnection.dbcConnector.Date2SQL(dtDateTimeNow)
                sSql &= ", DateLastRunCompleted = NULL "
                sSql &= ", DateLastRunSkipped = NULL "
                sSql &= ", RunNow = 0 "
            ElseIf sStartEnd = "end" Then
                sSql &= " DateLastRunCompleted = " & _typConnection.dbcConnector.Date2SQL(dtDateTimeNow)
                sSql &= ", DateLastRunSkipped = NULL "
                sSql &= ", RunNowRequested = NULL "
                sSql &= ", RunNow = 0 "
            ElseIf sStartEnd = "skip" Then
                sSql &= " DateLastRunSkipped = " & _typConnection.dbcConnector.Date2SQL(dtDateTimeNow)
            End If
            sSql &= " WHERE ID = " & lTaskScheduleID

            _typConnection.dbcConnector.ExecSQL(sSql)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub

    ''' <summary>
    ''' Records one outcome on the shared header: success sets Processed 1 and Exceptions 0, and
    ''' failure the reverse. The FileName field receives the short message passed as sFilename.
    ''' Returns whether InsertTaskHeader added the row.
    ''' </summary>
    Private Function WriteProcessLog(ByVal bSuccess As Boolean, ByVal sFilename As String, ByVal sReport As String) As Boolean
        Dim bInserted As Boolean = False

        Try
            With _typTaskHeader
                If bSuccess Then
                    .Processed = 1 'True
                    .Exceptions = 0
                Else
                    .Processed = 0
                    .Exceptions = 1 'True
                End If
                .ProcessEnd = Now
                .FileName = sFilename
                .Report = sReport
            End With

            bInserted = clsTaskHeader.InsertTaskHeader(_typTaskHeader, _typConnection)
            If Not bInserted Then
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, "Insert Task Header failed", MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bInserted
    End Function


#End Region

#Region "Constructor"
    ''' <summary>
    ''' The connection must be supplied here, because all database work and error reporting in the
    ''' class go through it.
    ''' </summary>
    Public Sub New(ByVal typConnection As clsConnectionVars)
        Try
            _typConnection = typConnection

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region "Finalizer IDisposable support"

    Private disposedValue As Boolean
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The flag turns True on the first call; the disposing argument does not change what
        ' happens.
        If Not Me.disposedValue Then

        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
