' Turns one driver data event (a logon, logoff, start of rest or end of rest, with UTC start and
' end times) into work diary changes and saves them. SaveDataEvent looks up driver, depot time
' zone and fleet details, then GetWorkDiaryDetails loads the diaries for the local dates the event
' touches and merges their quarter-hour lines into one DataView sorted by LineTime. An
' event-specific Process method edits the GPS and working columns of those lines, after which the
' pre-trip answers are reloaded and updated, fatigue validation runs per diary and the hour totals
' are recounted. The shared fields cache setup and lookup values across calls, and
' GetRelatedDetails must run before any line processing because it sets the previous-logoff
' window.
Imports DBConnector
Imports CommonLibrary
Imports CentralHandlerLibrary
Public Class clsDataEvent
    ''' <summary>
    ''' Cached DRIVER_CATEGORY parameter view, loaded on first use and reloaded when the parameter
    ''' is reported as updated since _dteLastCategoryDate; its RowFilter is changed on every call.
    ''' </summary>
    Private Shared _dtvCategories As DataView
    ''' <summary>
    ''' Timestamp passed to IsUpdatedSince to decide whether the category view must be reloaded.
    ''' </summary>
    Private Shared _dteLastCategoryDate As Date
    ''' <summary>
    ''' Fatigue setup read by IsNightWork; fetched again while it is Nothing or has an ID of 0.
    ''' </summary>
    Private Shared _typFatigueSetup As cls_TMS_FatigueSetup
    ''' <summary>
    ''' Question ID whose answer carries a trip plan number; 0 means not yet loaded, so the default
    ''' value is read again on each call until it is non-zero.
    ''' </summary>
    Private Shared _lTripPlanQuestionID As Long
    ''' <summary>
    ''' Width in hours of the look-back window CheckFixPrevLogoff uses to find an earlier GPS
    ''' working line; reset from the default value on every GetRelatedDetails call, with 12 used
    ''' when that value is 0.
    ''' </summary>
    Private Shared _iNumHoursCheckPrevLogin As Integer
    ''' <summary>
    ''' Depot ID to time zone ID cache, filled once per depot so the depot record is read from the
    ''' database only the first time.
    ''' </summary>
    Private Shared _dicDepotTimeZone As New Dictionary(Of Long, Long)
    ''' <summary>
    ''' Returns True when every affected work diary is written or when the driver is casual (nothing
    ''' is written then), False when the driver ID is 0, building or writing fails, or an exception
    ''' is raised.
    ''' </summary>
    Public Shared Function SaveDataEvent(ByVal typDataEvent As DBStructure.cls_TMS_DataEvent, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim bResult As Boolean
            Dim typDetails As cls_DriverFleetDetails
            Dim lstWorkDiaries As New List(Of cls_TMS_WorkDiary)
            ' A zero driver ID means no diary can be found or created, so the event is rejected
            ' before any lookup.
            If typDataEvent.DriverID = 0 Then Return False


            'This is used to retrieve the work diaries:
            typDetails = GetRelatedDetails(typDataEvent, typConnection)
            ' Casual drivers are reported as handled so the caller treats the event as done even
            ' though no diary is touched.
            If typDetails.IsCasual Then Return True

            ' Fills lstWorkDiaries with one or more diaries whose lines, answers and totals
            ' already reflect the event.
            bResult = GetWorkDiaryDetails(typDetails, typDataEvent, lstWorkDiaries, typConnection)

            If bResult Then

                If bResult Then
                    For iIdx As Integer = 0 To lstWorkDiaries.Count - 1
                        ' An ID above 0 means the diary came from the database; a new diary built
                        ' by PopulateDiaryFields still has ID 0 and is inserted.
                        If lstWorkDiaries(iIdx).ID > 0 Then
                            bResult = clsWorkDiary.UpdateTMS_WorkDiary(lstWorkDiaries(iIdx), typConnection, False)
                        Else
                            bResult = clsWorkDiary.InsertTMS_WorkDiary(lstWorkDiaries(iIdx), typConnection, False)
                        End If
                        ' Writing stops at the first failed diary, so later diaries in the list
                        ' are left unsaved.
                        If bResult = False Then Exit For
                    Next
                End If

                ' The event details are attached to whichever error is reported so the failing
                ' event can be identified from the log.
                If Not bResult Then
                    Dim sMessage As String = ""

                    sMessage = "Event details are: " & vbNewLine
                    sMessage &= "ICS DriverID: " & CStr(typDataEvent.DriverID) & ", ICS FleetID: " & CStr(typDataEvent.FleetID) & vbNewLine
                    sMessage &= " StartTime: [" & typDataEvent.StartTime.ToString("dd/MM/yyyy h:mm:ss tt") & "]"
                    sMessage &= " EndTime: [" & typDataEvent.EndTime.ToString("dd/MM/yyyy h:mm:ss tt") & "] " & vbNewLine
                    sMessage &= " EventType: " & CStr(typDataEvent.EventType)
                    sMessage &= " TripPlanID: " & CStr(typDataEvent.TripPlanID)


                    ' A database exception held by the connector is tagged with the event details
                    ' under ExtraInfo, reported, then cleared so it is not picked up again by the
                    ' next save.
                    If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                        typConnection.dbcConnector.GetErrorException.Data.Item("ExtraInfo") = sMessage
                        typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        typConnection.dbcConnector.ClearErrorException()
                    Else

                        Dim sErrorMesssage As String = ""
                        sErrorMesssage = "Work Diaries failed to save for reasons other than database error."
                        sErrorMesssage &= vbNewLine & "No Work Diaries: " & CStr(lstWorkDiaries.Count) & ", num lines in first: " & CStr(lstWorkDiaries(0).DiaryLines.Count)
                        sErrorMesssage &= vbNewLine & sMessage

                        typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, New Exception(sErrorMesssage), MsgBoxStyle.Critical)
                    End If

                End If
            End If

            Return bResult
        Catch ex As Exception
            ' Any unexpected exception is reported and the function returns False.
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            SaveDataEvent = False
        End Try
    End Function
    ''' <summary>
    ''' Builds the diary list for the event: converts its times to local quarter-hour slots, loads a
    ''' diary per distinct date, merges all their lines, applies the event, updates pre-trip answers
    ''' and finally copies lines and totals back onto each diary; returns False at the first failing
    ''' stage or on an exception.
    ''' </summary>
    Private Shared Function GetWorkDiaryDetails(ByVal typDetails As cls_DriverFleetDetails, ByVal typDataEvent As cls_TMS_DataEvent, ByVal lstWorkDiaries As List(Of cls_TMS_WorkDiary), ByVal typConnection As clsConnectionVars) As Boolean

        Try
            Dim dtvWorkDiaryLines As DataView = Nothing
            Dim dtvTemp As DataView
            Dim dteDate As Date
            Dim dteDate2 As Date

            ' Change Start and end times of day to local time zone.
            Select Case typDataEvent.EventType
                ' Only logoff and end-of-rest events use EndTime; for the other two dteDate2 keeps
                ' its default Date, whose year is 1.
                Case eDataEventType.Logon
                    dteDate = typDataEvent.StartTime
                Case eDataEventType.Logoff
                    dteDate = typDataEvent.StartTime
                    dteDate2 = typDataEvent.EndTime
                Case eDataEventType.StartRest
                    dteDate = typDataEvent.StartTime
                Case eDataEventType.EndRest
                    dteDate = typDataEvent.StartTime
                    dteDate2 = typDataEvent.EndTime
            End Select
            ' Converts from UTC to the depot time zone and snaps to the quarter hour so the result
            ' matches a LineTime exactly.
            dteDate = clsTimeZone.GetFromUTCDate(dteDate, typDetails.TimeZoneID, typConnection)
            dteDate = GetNearestLineTime(dteDate, typConnection)


            ' Year 1 marks the unset default Date, so the end time is converted only when the
            ' event type supplied one.
            If dteDate2.Year > 1 Then
                dteDate2 = clsTimeZone.GetFromUTCDate(dteDate2, typDetails.TimeZoneID, typConnection)
                dteDate2 = GetNearestLineTime(dteDate2, typConnection)
            End If

            Dim typWorkDiary As cls_TMS_WorkDiary
            ' PopulateDiaryFields leaves a diary that already has an ID untouched and fills
            ' defaults into a new one.
            typWorkDiary = clsWorkDiary.GetTMS_WorkDiary(typDataEvent.DriverID, "", dteDate.Date, typConnection)
            PopulateDiaryFields(typWorkDiary, dteDate.Date, typDetails, typDataEvent, typConnection)
            lstWorkDiaries.Add(typWorkDiary)
            ' A second diary is loaded only when the converted end falls on a later local date,
            ' e.g. a logoff from 22:00 to 02:00 needs both days.
            If dteDate2.Year > 1 And dteDate2.Date <> dteDate.Date Then
                typWorkDiary = clsWorkDiary.GetTMS_WorkDiary(typDataEvent.DriverID, "", dteDate2.Date, typConnection)
                PopulateDiaryFields(typWorkDiary, dteDate2.Date, typDetails, typDataEvent, typConnection)
                lstWorkDiaries.Add(typWorkDiary)
            End If

            ' All lines end up in the table behind the first view, so later filters and edits see
            ' every affected day at once.
            For iIdx As Integer = 0 To lstWorkDiaries.Count - 1
                dtvTemp = clsWorkDiaryLine.GetWorkDiaryLines(lstWorkDiaries(iIdx).ID, lstWorkDiaries(iIdx).DiaryDate, typConnection)

                If dtvWorkDiaryLines Is Nothing Then
                    dtvWorkDiaryLines = dtvTemp
                    ' Sorting by LineTime lets the Process methods take the last row of a filtered
                    ' view as the latest line before a given time.
                    dtvWorkDiaryLines.Sort = "LineTime"
                Else
                    ' Merging into the first view's table is what lets later edits reach rows
                    ' loaded for the second date.
                    dtvWorkDiaryLines.Table.Merge(dtvTemp.Table)
                End If
            Next

            ' Rest events carry no trip plan of their own, so the trip plan and manifest are
            ' copied from the latest earlier line that has a trip plan and then written to the
            ' lines by PopulateDiaryLineFields.
            If typDataEvent.EventType = eDataEventType.StartRest Or typDataEvent.EventType = eDataEventType.EndRest Then
                'we want to hang on to the previously current tripplanID.

                Dim dteTime As Date = clsTimeZone.GetFromUTCDate(typDataEvent.StartTime, typDetails.TimeZoneID, typConnection)
                dteTime = GetNearestLineTime(dteTime, typConnection)
                ' Only lines strictly before the event's slot count, and the view's sort puts the
                ' latest of them last.
                dtvWorkDiaryLines.RowFilter = " LineTime < " & typConnection.dbcConnector.Date2RowFilter(dteTime) & " AND TripPlanID > 0 "
                If dtvWorkDiaryLines.Count > 0 Then
                    typDataEvent.TripPlanID = dtvWorkDiaryLines(dtvWorkDiaryLines.Count - 1).Item("TripPlanID")
                    typDetails.ManifestID = dtvWorkDiaryLines(dtvWorkDiaryLines.Count - 1).Item("ManifestID")

                End If


            End If

            ' The event-type handler edits rows in dtvWorkDiaryLines directly; its Boolean result
            ' decides whether the later stages run.
            GetWorkDiaryDetails = PopulateDiaryLineDetails(dtvWorkDiaryLines, typDetails, typDataEvent, lstWorkDiaries, typConnection)
            If GetWorkDiaryDetails Then
                ' Existing answers must be reloaded before the new ones are added, because the
                ' reload clears each saved diary's PreTripAnswers list.
                LoadExistingPreTripAnswers(lstWorkDiaries, typConnection)
                PopulatePreTripAnswers(lstWorkDiaries, typDataEvent, typDetails, typConnection)



            End If

            ' Runs validation and copies the edited rows into DiaryLines only after both earlier
            ' stages succeeded.
            If GetWorkDiaryDetails Then
                GetWorkDiaryDetails = PopulateWorkDiaryLines(lstWorkDiaries, dtvWorkDiaryLines, typDataEvent, typConnection)
            End If


        Catch ex As Exception
            ' After an exception the function result stays at its default False.
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
    ''' <summary>
    ''' Dispatches on event type; logoff does not receive the diary list because it never loads
    ''' another day, and any other event type leaves the result False.
    ''' </summary>
    Private Shared Function PopulateDiaryLineDetails(ByVal dtvLines As DataView, ByVal typDetails As cls_DriverFleetDetails, ByVal typDataEvent As cls_TMS_DataEvent, ByVal lstWorkDiaries As List(Of cls_TMS_WorkDiary), ByVal typConnection As clsConnectionVars) As Boolean
        Try

            Select Case typDataEvent.EventType
                Case eDataEventType.Logon
                    PopulateDiaryLineDetails = ProcessLogon(dtvLines, typDetails, typDataEvent, lstWorkDiaries, typConnection)
                Case eDataEventType.Logoff
                    PopulateDiaryLineDetails = ProcessLogoff(dtvLines, typDetails, typDataEvent, typConnection)
                Case eDataEventType.StartRest
                    PopulateDiaryLineDetails = ProcessStartRest(dtvLines, typDetails, typDataEvent, lstWorkDiaries, typConnection)
                Case eDataEventType.EndRest
                    PopulateDiaryLineDetails = ProcessEndRest(dtvLines, typDetails, typDataEvent, lstWorkDiaries, typConnection)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            PopulateDiaryLineDetails = False
        End Try
    End Function
    ''' <summary>
    ''' Records a logon in the line at the converted start slot, first patching a missing logoff
    ''' from an earlier session; returns False when that slot has no line.
    ''' </summary>
    Private Shared Function ProcessLogon(ByVal dtvLines As DataView, ByVal typDetails As cls_DriverFleetDetails, ByVal typDataEvent As cls_TMS_DataEvent, ByVal lstWorkDiaryies As List(Of cls_TMS_WorkDiary), ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim dteTime As Date

            ' Run first because it may merge the previous day's lines into dtvLines and add that
            ' diary to the list.
            If Not CheckFixPrevLogoff(dtvLines, typDetails, typDataEvent, lstWorkDiaryies, typConnection) Then Return False

            ' Same UTC-to-local and quarter-hour snapping as the other handlers, so the slot
            ' matches an existing LineTime.
            dteTime = GetNearestLineTime(clsTimeZone.GetFromUTCDate(typDataEvent.StartTime, typDetails.TimeZoneID, typConnection), typConnection)

            'Check to see if the record already exists:
            dtvLines.RowFilter = "LineTime = " & typConnection.dbcConnector.Date2RowFilter(dteTime)


            ' Lines are expected to exist for every quarter hour of a loaded diary, so a missing
            ' slot is logged and treated as a failure.
            If dtvLines.Count > 0 Then
                dtvLines(0).Item("GPSWorkingFlag") = YesNoType.Yes
                dtvLines(0).Item("GPSLineStartTime") = typDataEvent.StartTime
                dtvLines(0).Item("GPSOdometer") = typDataEvent.StartOdometer
                dtvLines(0).Item("GPSLocation") = typDataEvent.StartLocation
                ' A line already marked Logoff keeps that type, so a logoff and a logon in the
                ' same quarter hour are both recorded.
                If dtvLines(0).Item("GPSLineType") <> eDataEventType.Logoff Then dtvLines(0).Item("GPSLineType") = eDataEventType.Logon
                ProcessLogon = PopulateDiaryLineFields(dtvLines, 0, typDataEvent, typDetails, typConnection)
            Else
                ' The message shows the searched local time so the missing slot can be matched
                ' against the diary.
                LogError(Reflection.MethodBase.GetCurrentMethod.Name, "Cannot find LineTime of: " & dteTime.ToString("dd/MM/yyyy h:mm tt") & " in logon", typDataEvent, typConnection)
                ProcessLogon = False

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
    ''' <summary>
    ''' Looks back from the logon slot for the latest GPS working line within
    ''' _iNumHoursCheckPrevLogin hours, pulling in the previous day's diary if today has none; when
    ''' that line is a logon or end of rest, the lines between it and the new logon are marked
    ''' working. Returns True unless an exception occurs.
    ''' </summary>
    Private Shared Function CheckFixPrevLogoff(ByVal dtvLines As DataView, ByVal typDetails As cls_DriverFleetDetails, ByVal typDataEvent As cls_TMS_DataEvent, ByVal lstWorkDiaries As List(Of cls_TMS_WorkDiary), ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sWhere As String = ""
            Dim dteTime As Date

            dteTime = clsTimeZone.GetFromUTCDate(typDataEvent.StartTime, typDetails.TimeZoneID, typConnection)
            dteTime = GetNearestLineTime(dteTime, typConnection)

            ' The window is (logon − hours, logon], e.g. with 12 hours and a 07:00 logon it covers
            ' 19:00 the day before up to 07:00.
            sWhere = "LineTime <= " & typConnection.dbcConnector.Date2RowFilter(dteTime)
            sWhere &= " AND LineTime > " & typConnection.dbcConnector.Date2RowFilter(dteTime.AddHours(_iNumHoursCheckPrevLogin * -1))
            ' Only lines whose GPSWorkingFlag is above 0 count, so rest lines and lines with no
            ' GPS value are ignored.
            sWhere &= " AND GPSWorkingFlag > 0 "
            dtvLines.RowFilter = sWhere
            ' Nothing in today's lines, so the window may reach into yesterday; yesterday's diary
            ' is added only when its latest matching line is a logon or end of rest.
            If dtvLines.Count = 0 Then

                Dim typWorkDiary As cls_TMS_WorkDiary = clsWorkDiary.GetTMS_WorkDiary(typDataEvent.DriverID, "", dteTime.Date.AddDays(-1), typConnection)
                PopulateDiaryFields(typWorkDiary, dteTime.Date.AddDays(-1), typDetails, typDataEvent, typConnection)

                Dim dtvPreviousDiary As DataView = clsWorkDiaryLine.GetWorkDiaryLines(typWorkDiary.ID, typWorkDiary.DiaryDate, typConnection)
                dtvPreviousDiary.RowFilter = sWhere
                If dtvPreviousDiary.Count > 0 Then
                    ' The same window filter is applied to yesterday's lines, and the latest line
                    ' in it decides whether the merge is needed.
                    Select Case dtvPreviousDiary(dtvPreviousDiary.Count - 1).Item("GPSLineType")
                        Case eDataEventType.Logon, eDataEventType.EndRest
                            dtvLines.Table.Merge(dtvPreviousDiary.Table)
                            dtvLines.Sort = "LineTime"
                            lstWorkDiaries.Add(typWorkDiary)
                    End Select
                End If

            End If

            ' dtvLines still carries the window filter, so after a merge it also counts
            ' yesterday's rows.
            If dtvLines.Count > 0 Then
                'Check that record two places before last is a logoff
                Select Case dtvLines(dtvLines.Count - 1).Item("GPSLineType")
                    Case eDataEventType.Logon, eDataEventType.EndRest
                        ' When the latest working line is the logon slot itself there is no gap to
                        ' fill.
                        If dtvLines(dtvLines.Count - 1).Item("LineTime") = dteTime Then Return True
                        sWhere = "LineTime >"
                        sWhere &= typConnection.dbcConnector.Date2RowFilter(CDate(dtvLines(dtvLines.Count - 1).Item("LineTime")))
                        sWhere &= " AND LineTime < " & typConnection.dbcConnector.Date2RowFilter(dteTime)
                        dtvLines.RowFilter = sWhere
                        For lIdx As Integer = 0 To dtvLines.Count - 1
                            dtvLines(lIdx).Item("GPSWorkingFlag") = YesNoType.Yes
                            If dtvLines(lIdx).Item("ManualEditFlag") = 0 Then dtvLines(lIdx).Item("WorkingFlag") = YesNoType.Yes
                        Next
                End Select
            End If
            ' The filter is cleared so the caller sees every row again.
            dtvLines.RowFilter = ""
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Records a logoff: from the start slot it counts forward a whole number of quarter hours to
    ''' find the slot after the session, stores end odometer and location there, marks every slot of
    ''' the session as working and tags the last one as the logoff.
    ''' </summary>
    Private Shared Function ProcessLogoff(ByVal dtvLines As DataView, ByVal typDetails As cls_DriverFleetDetails, ByVal typDataEvent As cls_TMS_DataEvent, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sWhere As String = ""
            Dim dteTime As Date
            Dim dteTime2 As Date
            Dim iTimeLineCounter As Integer
            Dim lIdx As Integer

            dteTime = clsTimeZone.GetFromUTCDate(typDataEvent.StartTime, typDetails.TimeZoneID, typConnection)

            dteTime = GetNearestLineTime(dteTime, typConnection)

            'First based on start and end times, get the last line time
            Dim lActualNoLines As Integer = (typDataEvent.EndTime.Subtract(typDataEvent.StartTime).TotalMinutes)
            ' Always rounds up to the next full slot, and a length that is already a multiple of
            ' 15 gains an extra one: 50 minutes gives (50 + 10) / 15 = 4, while 60 minutes gives
            ' (60 + 15) / 15 = 5.
            iTimeLineCounter = (lActualNoLines + (15 - (lActualNoLines Mod 15))) / 15

            dteTime2 = dteTime.AddMinutes(iTimeLineCounter * 15)
            ' When the slot after the session is midnight it belongs to the next day's diary,
            ' which is not loaded here, so the end-slot update is skipped and the session slots
            ' are still processed.
            If dteTime2.Hour = 0 And dteTime2.Minute = 0 Then
                ProcessLogoff = True
            Else
                ' With a 08:00 start and 60 minutes, dteTime2 is 09:15 and that slot receives the
                ' end odometer and location.
                dtvLines.RowFilter = "LineTime = " & typConnection.dbcConnector.Date2RowFilter(dteTime2)

                If dtvLines.Count > 0 Then
                    dtvLines(0).Item("GPSOdometer") = typDataEvent.EndOdometer
                    dtvLines(0).Item("GPSLocation") = typDataEvent.FinishLocation

                    ProcessLogoff = PopulateDiaryLineFields(dtvLines, 0, typDataEvent, typDetails, typConnection)
                Else
                    LogError(Reflection.MethodBase.GetCurrentMethod.Name, "Cannot find LineTime of: " & dteTime2.ToString("dd/MM/yyyy h:mm tt") & " in logoff", typDataEvent, typConnection)
                    ProcessLogoff = False
                End If
            End If

            ' The session covers slots from dteTime up to but not including dteTime2, e.g. 08:00
            ' to 09:00 for the example above.
            If ProcessLogoff Then
                sWhere = "LineTime >= " & typConnection.dbcConnector.Date2RowFilter(dteTime)
                sWhere &= " AND LineTime < " & typConnection.dbcConnector.Date2RowFilter(dteTime2)

                dtvLines.RowFilter = sWhere


                For lIdx = 0 To dtvLines.Count - 1

                    ' Only lines with a GPSWorkingFlag of -1 are switched to working here, so a
                    ' GPS value already on the line is kept.
                    If dtvLines(lIdx).Item("GPSWorkingFlag") = -1 Then
                        dtvLines(lIdx).Item("GPSWorkingFlag") = YesNoType.Yes
                        If dtvLines(lIdx).Item("ManualEditFlag") = 0 Then dtvLines(lIdx).Item("WorkingFlag") = YesNoType.Yes
                    End If


                    ' The start slot takes the exact UTC start time, odometer and location, and
                    ' its diary fields are refreshed.
                    If dtvLines(lIdx).Item("LineTime") = dteTime Then
                        'First of the records is used as the start time of that record
                        'the GPS lines all start from 00 minutes past the hour
                        'whereas our first item of lines will be corrected to be on the hour.
                        dtvLines(lIdx).Item("GPSWorkingFlag") = YesNoType.Yes
                        dtvLines(lIdx).Item("GPSLineStartTime") = typDataEvent.StartTime
                        dtvLines(lIdx).Item("GPSOdometer") = typDataEvent.StartOdometer
                        dtvLines(lIdx).Item("GPSLocation") = typDataEvent.StartLocation
                        ProcessLogoff = PopulateDiaryLineFields(dtvLines, lIdx, typDataEvent, typDetails, typConnection)

                        If ProcessLogoff = False Then
                            Exit For
                        End If
                    End If
                    ' The slot just before dteTime2 is the last one worked in the session and gets
                    ' the Logoff type and the exact end time.
                    If dtvLines(lIdx).Item("LineTime") = dteTime2.AddMinutes(-15) Then
                        dtvLines(lIdx).Item("GPSLineType") = eDataEventType.Logoff
                        dtvLines(lIdx).Item("GPSLineEndtime") = typDataEvent.EndTime
                    End If
                Next
                ' An empty range means none of the session's slots are loaded, which is logged as
                ' a failure.
                If dtvLines.Count = 0 Then
                    LogError(Reflection.MethodBase.GetCurrentMethod.Name, "Cannot find LineTimes after: " & dteTime.ToString("dd/MM/yyyy h:mm tt") & " & before " & dteTime2.ToString("dd/MM/yyy h:mm tt"), typDataEvent, typConnection)
                    ProcessLogoff = False
                End If
            Else
                ProcessLogoff = False
            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Handles a rest start at the converted start slot: when that slot is missing or has a
    ''' GPSWorkingFlag of -1, it instead backfills working time from the latest earlier GPS line;
    ''' otherwise it marks the slot as a non-working StartRest. Also called first by ProcessEndRest.
    ''' </summary>
    Private Shared Function ProcessStartRest(ByVal dtvLines As DataView, ByVal typDetails As cls_DriverFleetDetails, ByVal typDataEvent As cls_TMS_DataEvent, ByVal lstWorkDiaries As List(Of cls_TMS_WorkDiary), ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim dteTime As Date
            Dim typWorkDiary As cls_TMS_WorkDiary
            Dim dtvTemp As DataView
            Dim iIdx As Integer
            dteTime = clsTimeZone.GetFromUTCDate(typDataEvent.StartTime, typDetails.TimeZoneID, typConnection)

            dteTime = GetNearestLineTime(dteTime, typConnection)
            dtvLines.RowFilter = "LineTime = " & typConnection.dbcConnector.Date2RowFilter(dteTime)



            ' This branch covers a rest whose slot has no GPS value yet, so the time leading up to
            ' it is treated as work.
            If dtvLines.Count = 0 OrElse dtvLines(0).Item("GPSWorkingFlag") = -1 Then

                'When can we expect to find no lines? We should always be marking the previous rows
                'with a logon, so expect to find some rows somewhere. Only when a split occurs across two days
                'is it likely to be on a different day.
                dtvLines.RowFilter = "GPSWorkingFlag >= 0 AND LineTime < " & typConnection.dbcConnector.Date2RowFilter(dteTime)
                ' No earlier GPS line today, so yesterday's diary is loaded, added to the list and
                ' merged; the existing filter then also covers its rows.
                If dtvLines.Count = 0 Then
                    typWorkDiary = clsWorkDiary.GetTMS_WorkDiary(typDataEvent.DriverID, "", dteTime.Date.AddDays(-1), typConnection)
                    PopulateDiaryFields(typWorkDiary, dteTime.Date.AddDays(-1), typDetails, typDataEvent, typConnection)
                    lstWorkDiaries.Add(typWorkDiary)


                    dtvTemp = clsWorkDiaryLine.GetWorkDiaryLines(typWorkDiary.ID, typWorkDiary.DiaryDate, typConnection)
                    dtvLines.Table.Merge(dtvTemp.Table)

                End If
                ' A driver whose latest earlier GPS line is a logoff, or who has no such line at
                ' all, has nothing to extend, so the event fails.
                If dtvLines.Count = 0 OrElse dtvLines(dtvLines.Count - 1).Item("GPSLineType") = eDataEventType.Logoff Then
                    LogError(Reflection.MethodBase.GetCurrentMethod.Name, "At start of rest cannot find any previous records from GPS today or yesterday.", typDataEvent, typConnection)
                    Return False
                End If
                dtvLines.RowFilter = "LineTime < " & typConnection.dbcConnector.Date2RowFilter(dteTime)
                dtvLines.Sort = "LineTime"

                ' Walks backwards from the slot before the rest start, e.g. rest at 10:00 with the
                ' last GPS line at 09:00 marks 09:45, 09:30 and 09:15 as working.
                For iIdx = dtvLines.Count - 1 To 0 Step -1

                    ' The backfill stops at the first line that already has a GPS value.
                    If dtvLines(iIdx).Item("GPSWorkingFlag") > -1 Then
                        'Only need to backdate until the last GPS line on the screen.
                        Exit For
                    End If
                    dtvLines(iIdx).Item("GPSWorkingFlag") = YesNoType.Yes

                    If dtvLines(iIdx).Item("ManualEditFlag") = 0 Then dtvLines(iIdx).Item("WorkingFlag") = dtvLines(iIdx).Item("GPSWorkingFlag")
                Next
                Return True
            Else
                ' Existing slot with a GPS value: it becomes a non-working StartRest line, but a
                ' Logoff type already on it is kept.
                If dtvLines.Count > 0 Then
                    If dtvLines(0).Item("GPSLineType") <> eDataEventType.Logoff Then dtvLines(0).Item("GPSLineType") = eDataEventType.StartRest
                    dtvLines(0).Item("GPSWorkingFlag") = YesNoType.No
                    If dtvLines(0).Item("ManualEditFlag") = 0 Then dtvLines(iIdx).Item("WorkingFlag") = dtvLines(iIdx).Item("GPSWorkingFlag")
                End If
                Return True
            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
    ''' <summary>
    ''' Handles an end-of-rest event by marking the slots from the rest start through its last full
    ''' quarter hour as GPS non-working, recording the exact start on the first slot and the exact
    ''' end and EndRest type on the last.
    ''' </summary>
    Private Shared Function ProcessEndRest(ByVal dtvLines As DataView, ByVal typDetails As cls_DriverFleetDetails, ByVal typDataEvent As cls_TMS_DataEvent, ByVal lstWorkDiaries As List(Of cls_TMS_WorkDiary), ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim dteTime As Date, dteTime2 As Date
            Dim lActualNoLines As Integer = (typDataEvent.EndTime.Subtract(typDataEvent.StartTime).TotalMinutes)
            Dim iLineCount As Integer
            Dim sWhere As String = ""
            Dim typWorkDiary As cls_TMS_WorkDiary
            Dim dtvTemp As DataView
            Dim lIdx As Integer

            'First check that there is a Start Rest
            If ProcessStartRest(dtvLines, typDetails, typDataEvent, lstWorkDiaries, typConnection) = False Then Return False
            ' Converted and snapped again because ProcessStartRest leaves its own local value out
            ' of reach.
            dteTime = clsTimeZone.GetFromUTCDate(typDataEvent.StartTime, typDetails.TimeZoneID, typConnection)
            dteTime = GetNearestLineTime(dteTime, typConnection)

            ' A rest shorter than 15 minutes fits in the single start slot.
            If lActualNoLines < 15 Then
                'if less than 15 minutes then only one line
                sWhere = "LineTime = " & typConnection.dbcConnector.Date2RowFilter(dteTime)
                dtvLines.RowFilter = sWhere
                If dtvLines.Count > 0 Then
                    dtvLines(0).Item("GPSWorkingFlag") = YesNoType.Yes
                    dtvLines(0).Item("GPSLocation") = typDataEvent.StartLocation
                    dtvLines(0).Item("GPSOdometer") = typDataEvent.StartOdometer
                    ' The start time is replaced only when no earlier start or end is recorded on
                    ' the line, or when the rest begins more than a minute after the recorded end,
                    ' e.g. end 10:03 and rest start 10:04:30 is 1.5 minutes later, so it is
                    ' replaced.
                    If IsDBNull(dtvLines(0).Item("GPSLineStartTime")) Or IsDBNull(dtvLines(0).Item("GPSLineEndTime")) Then
                        dtvLines(0).Item("GPSLineStartTime") = typDataEvent.StartTime
                    Else
                        Dim time As Date = dtvLines(0).Item("GPSLineEndTime")
                        ' The gap is measured from the line's recorded end time to the event's
                        ' start, both as stored values.
                        If typDataEvent.StartTime.Subtract(time).TotalMinutes > 1 Then
                            dtvLines(0).Item("GPSLineStartTime") = typDataEvent.StartTime
                        End If
                    End If

                    dtvLines(0).Item("GPSLineEndTime") = typDataEvent.EndTime
                    ' A rest that starts and ends in one slot leaves no StartRest marker, so the
                    ' type is reset to 0.
                    If dtvLines(0).Item("GPSLineType") = eDataEventType.StartRest Then dtvLines(0).Item("GPSLineType") = 0
                    ProcessEndRest = PopulateDiaryLineFields(dtvLines, 0, typDataEvent, typDetails, typConnection)

                End If

            Else
                'More than 15 minutes
                iLineCount = (lActualNoLines - (lActualNoLines Mod 15)) / 15
                ' Only whole slots count: 50 minutes gives (50 − 5) / 15 = 3 lines, so dteTime2 is
                ' the start plus 30 minutes and the filter covers three slots inclusive.
                dteTime2 = dteTime.AddMinutes((iLineCount - 1) * 15)
                sWhere = "LineTime >= " & typConnection.dbcConnector.Date2RowFilter(dteTime)
                sWhere &= " AND LineTime <= " & typConnection.dbcConnector.Date2RowFilter(dteTime2)


                dtvLines.RowFilter = sWhere
                ' Fewer slots than needed means the rest runs past midnight, so the next day's
                ' diary is loaded, added to the list and merged into the filtered table.
                If dtvLines.Count < iLineCount Then
                    'Add in some lines if we need to.
                    typWorkDiary = clsWorkDiary.GetTMS_WorkDiary(typDataEvent.DriverID, "", dteTime.Date.AddDays(1), typConnection)
                    PopulateDiaryFields(typWorkDiary, dteTime.Date.AddDays(1), typDetails, typDataEvent, typConnection)
                    lstWorkDiaries.Add(typWorkDiary)


                    dtvTemp = clsWorkDiaryLine.GetWorkDiaryLines(typWorkDiary.ID, typWorkDiary.DiaryDate, typConnection)
                    dtvLines.Table.Merge(dtvTemp.Table)

                End If

                ' Uses the first iLineCount rows of the sorted, filtered view, which cover the
                ' rest from its first slot onward.
                For lIdx = 0 To iLineCount - 1
                    dtvLines(lIdx).Item("GPSWorkingFlag") = YesNoType.No
                    If dtvLines(lIdx).Item("ManualEditFlag") = 0 Then dtvLines(lIdx).Item("WorkingFlag") = dtvLines(lIdx).Item("GPSWorkingFlag")
                    ' Only the first slot gets the exact start time, start odometer and location
                    ' and has its diary fields refreshed, which also sets the handler's result.
                    If dtvLines(lIdx).Item("LineTime") = dteTime Then
                        dtvLines(lIdx).Item("GPSLineStartTime") = typDataEvent.StartTime
                        dtvLines(lIdx).Item("GPSOdometer") = typDataEvent.StartOdometer
                        dtvLines(lIdx).Item("GPSLocation") = typDataEvent.StartLocation
                        ProcessEndRest = PopulateDiaryLineFields(dtvLines, lIdx, typDataEvent, typDetails, typConnection)
                        'For the first entry put in the data for the start time but the GPS logon time.
                    End If
                    ' The last slot keeps an existing Logoff type; otherwise it becomes EndRest.
                    If dtvLines(lIdx).Item("LineTime") = dteTime2 Then
                        'For the last entry put in the data for the end time but the GPS logoff time.
                        dtvLines(lIdx).Item("GPSLineEndTime") = typDataEvent.EndTime
                        If dtvLines(lIdx).Item("GPSLineType") <> eDataEventType.Logoff Then dtvLines(lIdx).Item("GPSLineType") = eDataEventType.EndRest
                    End If
                Next
            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Copies the GPS values on one row of the view into its diary fields and stamps trip plan,
    ''' manifest and registration; returns True unless an exception occurs.
    ''' </summary>
    Private Shared Function PopulateDiaryLineFields(ByVal dtvLines As DataView, ByVal iRow As Integer, ByVal typDataEvent As cls_TMS_DataEvent, ByVal typDetails As cls_DriverFleetDetails, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            ' FleetID is written even on lines edited by hand.
            dtvLines(iRow).Item("FleetID") = typDataEvent.FleetID
            ' Lines with a non-zero ManualEditFlag keep their hand-entered values; only the GPS
            ' columns set by the callers change.
            If dtvLines(iRow).Item("ManualEditFlag") = 0 Then
                ' A GPSWorkingFlag below 0 is not copied into WorkingFlag, so only 0 or higher
                ' values reach it.
                If dtvLines(iRow).Item("GPSWorkingFlag") >= 0 Then
                    dtvLines(iRow).Item("WorkingFlag") = dtvLines(iRow).Item("GPSWorkingFlag")
                End If
                dtvLines(iRow).Item("Location") = dtvLines(iRow).Item("GPSLocation")
                dtvLines(iRow).Item("Odometer") = dtvLines(iRow).Item("GPSOdometer")
                dtvLines(iRow).Item("TripPlanID") = typDataEvent.TripPlanID

                dtvLines(iRow).Item("ManifestID") = typDetails.ManifestID
                'Now we can populate all non GPS related information
                dtvLines(iRow).Item("RegistrationNo") = typDetails.FleetRego
            End If
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Merges the event's pre-trip answers into the answer set of the diary for the event's local
    ''' date: a set recorded at the same slot is updated, otherwise a new one is added. An answer to
    ''' the trip plan question sets the event's TripPlanID instead of being stored.
    ''' </summary>
    Private Shared Sub PopulatePreTripAnswers(ByVal lstWorkDiaries As List(Of cls_TMS_WorkDiary), ByVal typDataEvent As cls_TMS_DataEvent, ByVal typDetails As cls_DriverFleetDetails, ByVal typConnection As clsConnectionVars)

        Try

            Dim typWorkDiary As New cls_TMS_WorkDiary
            Dim iIdx1 As Integer, iIdx2 As Integer, iIdx3 As Integer
            Dim typPreTripAnswer As New cls_TMS_PreTripAnswer
            Dim typPreTripAnswerLine As New cls_TMS_PreTripAnswerLine
            Dim typQuestionSetLine As cls_QA_QuestionSetLine
            Dim lQuestionSetID As Long
            Dim bFoundRecord As Boolean
            Dim dteAnswerTime As Date

            ' A QuestionSetID of 0 means the event carries no answers.
            If typDataEvent.PreTripAnswers.QuestionSetID = 0 Then Exit Sub

            ' The trip plan question ID is read from the TRIP_PLAN defaults only while the cached
            ' value is 0.
            If _lTripPlanQuestionID = 0 Then
                Dim typDefault As New clsDefaultValueVar(typConnection, "TRIP_PLAN")
                _lTripPlanQuestionID = Val(typDefault.GetValue("TRIP_PLAN_QUESTION", clsDefaultValueVar.EnumReturnValue.DefaultValue))

            End If

            ' Answer sets are keyed by the event's start converted to a local quarter-hour slot.
            dteAnswerTime = clsTimeZone.GetFromUTCDate(typDataEvent.StartTime, typDetails.TimeZoneID, typConnection)
            dteAnswerTime = GetNearestLineTime(dteAnswerTime, typConnection)


            ' The last diary in the list with a matching date is used; with no match the new
            ' cls_TMS_WorkDiary created above stays in use.
            For iIdx1 = 0 To lstWorkDiaries.Count - 1
                If lstWorkDiaries(iIdx1).DiaryDate = dteAnswerTime.Date Then
                    typWorkDiary = lstWorkDiaries(iIdx1)
                End If
            Next

            ' A saved answer set at the same slot is reused so repeated events update it instead
            ' of adding another.
            For iIdx1 = 0 To typWorkDiary.PreTripAnswers.Count - 1
                If typWorkDiary.PreTripAnswers(iIdx1).AnswerTime = dteAnswerTime Then
                    typPreTripAnswer = typWorkDiary.PreTripAnswers(iIdx1)
                    bFoundRecord = True
                End If
            Next
            ' Set on both reused and new sets so a new set is keyed to the slot too.
            typPreTripAnswer.AnswerTime = dteAnswerTime


            typPreTripAnswer.QuestionSetID = typDataEvent.PreTripAnswers.QuestionSetID
            typPreTripAnswer.SignatureImage = typDataEvent.PreTripAnswers.SignatureImage
            typPreTripAnswer.VehicleTypeID = typDetails.FleetVehicleTypeID
            lQuestionSetID = typDataEvent.PreTripAnswers.QuestionSetID
            ' Each answer line is matched to its question through QuestionSetID and LineNo, one
            ' database query per line.
            For iIdx2 = 0 To typDataEvent.PreTripAnswers.AnswerLines.Count - 1
                With typDataEvent.PreTripAnswers.AnswerLines(iIdx2)
                    typQuestionSetLine = clsQA_QuestionSetLine.GetQA_QuestionSetLine(" WHERE [QuestionSetID] = " & CStr(lQuestionSetID) & " AND [LineNo] = " & CStr(.LineNo), typConnection)
                    'at present there is a record written to the pre trip answers for a tripentry - which includes some weight and volume data
                    'we just ignore it right now
                    If typQuestionSetLine.QuestionID = _lTripPlanQuestionID And _lTripPlanQuestionID > 0 Then
                        ' The answer value is treated as a trip plan number; the lookup also sets
                        ' typDetails.ManifestID.
                        typDataEvent.TripPlanID = GetTripPlanID(.AnswerValue, typDataEvent.StartTime, typDetails, typConnection)
                    Else
                        'First find out if the question has already been answered or not:
                        If typPreTripAnswer.AnswerLines.Count > 0 AndAlso typPreTripAnswer.AnswerLines(0).ID > 0 Then
                            'If the question has already been answered just save the GPS answer
                            For iIdx3 = 0 To typPreTripAnswer.AnswerLines.Count - 1
                                ' Saved answers are left as they are; only the GPS copy of the
                                ' answer changes, matched by question ID.
                                If typPreTripAnswer.AnswerLines(iIdx3).QuestionID = typQuestionSetLine.QuestionID Then
                                    typPreTripAnswer.AnswerLines(iIdx3).GPSAnswerValue = .AnswerValue
                                End If
                            Next
                        Else
                            'If the question has not yet been answered, then set both the answer and the gps answer.
                            typPreTripAnswerLine = New cls_TMS_PreTripAnswerLine
                            ' A new line gets the same value in the answer and in its GPS copy.
                            typPreTripAnswerLine.AnswerValue = .AnswerValue
                            typPreTripAnswerLine.QuestionID = typQuestionSetLine.QuestionID
                            typPreTripAnswerLine.LineNo = .LineNo
                            typPreTripAnswerLine.GPSAnswerValue = .AnswerValue
                            typPreTripAnswer.AnswerLines.Add(typPreTripAnswerLine)
                        End If
                    End If
                End With
            Next
            ' Only a set that was not found in the diary is appended, so a reused set is never
            ' added twice.
            If bFoundRecord = False Then typWorkDiary.PreTripAnswers.Add(typPreTripAnswer)


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Finds the trip plan whose TripPlanNo is the number left-padded with zeros to 8 digits, e.g.
    ''' 123 becomes "00000123", returns its ID and sets typDetails.ManifestID from it.
    ''' </summary>
    Private Shared Function GetTripPlanID(ByVal iTripPlanNo As Integer, ByVal dteUTCStartDate As Date, ByVal typDetails As cls_DriverFleetDetails, ByVal typConnection As clsConnectionVars) As Long
        Try
            Dim typTripPlan As cls_TMS_TripPlan

            clsTimeZone.GetFromUTCDate(dteUTCStartDate, typDetails.TimeZoneID, typConnection)

            ' The padded number is passed through Str2SQL before it is placed in the WHERE clause.
            typTripPlan = clsTripPlan.GetTMS_TripPlan(" WHERE [TripPlanNo] = " & typConnection.dbcConnector.Str2SQL(iTripPlanNo.ToString.PadLeft(8, "0"c)), typConnection, True)

            ' The from-manifest takes precedence; the to-manifest is used only when the
            ' from-manifest ID is 0 or less.
            If typTripPlan.FromManifestID > 0 Then
                typDetails.ManifestID = typTripPlan.FromManifestID
            Else
                typDetails.ManifestID = typTripPlan.ToManifestID
            End If
            Return typTripPlan.ID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' For each diary, validates its day's lines, writes the breach results onto the rows, copies
    ''' the rows into DiaryLines and then totals work, rest and night hours at a quarter hour per
    ''' line. Returns True unless an exception occurs.
    ''' </summary>
    Private Shared Function PopulateWorkDiaryLines(ByVal lstWorkDiary As List(Of cls_TMS_WorkDiary), ByVal dtvLines As DataView, ByVal typDataEvent As cls_TMS_DataEvent, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim iLineCtr As Integer, iDiaryIdx As Integer
            Dim typWorkDiaryLine As cls_TMS_WorkDiaryLine
            Dim dcmWorkingHours As Decimal
            Dim dcmRestHours As Decimal
            Dim dcmNightHours As Decimal

            Dim sWhere As String = ""
            Dim typFatigue As New clsFatigueProcessor
            Dim typScheme As eFatigueScheme
            Dim dtvTempCopy As DataView

            ' Clears any filter left by the handlers so each diary's day filter below starts from
            ' the full table.
            dtvLines.RowFilter = ""
            dtvLines.Sort = "LineTime"
            For iDiaryIdx = 0 To lstWorkDiary.Count - 1


                ' Any BFM flag value other than No selects the BFM fatigue scheme; only No selects
                ' the standard one.
                If lstWorkDiary(iDiaryIdx).BFMFlag <> DBConnector.YesNoType.No Then
                    typScheme = eFatigueScheme.BFM
                Else
                    typScheme = eFatigueScheme.STD
                End If
                ' Selects the rows from the diary's date up to the end-of-day value returned by
                ' DateEndofDay.
                sWhere = "LineTime >= " & typConnection.dbcConnector.Date2RowFilter(lstWorkDiary(iDiaryIdx).DiaryDate)
                sWhere &= " AND LineTime <= " & typConnection.dbcConnector.Date2RowFilter(clsCommonFunctions.DateEndofDay(lstWorkDiary(iDiaryIdx).DiaryDate, typConnection))
                dtvLines.RowFilter = sWhere
                ' When the table holds rows from more than one day, a copy with the other days'
                ' rows deleted is built so validation sees a single day.
                If dtvLines.Count <> dtvLines.Table.Rows.Count Then
                    'We are dealing with more than one diary
                    dtvTempCopy = New DataView(dtvLines.Table.Copy)
                    dtvTempCopy.Sort = "LineTime"
                    sWhere = "LineTime > " & typConnection.dbcConnector.Date2RowFilter(clsCommonFunctions.DateEndofDay(lstWorkDiary(iDiaryIdx).DiaryDate, typConnection))
                    sWhere &= " OR LineTime < " & typConnection.dbcConnector.Date2RowFilter(lstWorkDiary(iDiaryIdx).DiaryDate)
                    dtvTempCopy.RowFilter = sWhere
                    ' Each delete drops the row out of the filtered view, so index 0 always holds
                    ' the next row to remove.
                    While dtvTempCopy.Count > 0
                        dtvTempCopy.Delete(0)
                    End While
                    dtvTempCopy.Table.AcceptChanges()
                    dtvTempCopy.RowFilter = ""
                Else
                    dtvTempCopy = dtvLines
                End If
                With lstWorkDiary(iDiaryIdx)
                    ' Validation runs on the single-day copy, but the results are written to
                    ' dtvLines, so the changes reach the shared table that is copied into
                    ' DiaryLines next.
                    UpdateValidationResults(typFatigue.ValidateWorkDiaryLines(.DriverID, False, dtvTempCopy, typScheme, .TimeZoneID, lstWorkDiary(iDiaryIdx).DiaryDate, typConnection), dtvLines, lstWorkDiary(iDiaryIdx), typDataEvent, typConnection)
                End With
                ' dtvLines still has this diary's day filter, so each diary receives only the rows
                ' for its own date.
                For iLineCtr = 0 To dtvLines.Count - 1
                    typWorkDiaryLine = clsWorkDiaryLine.Populate_TMS_WorkDiaryLine(dtvLines, typConnection, iLineCtr)
                    lstWorkDiary(iDiaryIdx).DiaryLines.Add(typWorkDiaryLine)
                Next
            Next

            ' Every line is one quarter hour, so 32 working lines give 8.0 work hours; a line
            ' counts as rest whenever WorkingFlag is not Yes.
            For iDiaryIdx = 0 To lstWorkDiary.Count - 1
                dcmNightHours = 0
                dcmRestHours = 0
                dcmWorkingHours = 0
                For iLineCtr = 0 To lstWorkDiary(iDiaryIdx).DiaryLines.Count - 1
                    With lstWorkDiary(iDiaryIdx).DiaryLines(iLineCtr)
                        ' Night hours are counted only on working lines that fall inside the
                        ' configured night window.
                        If IsNightWork(.LineTime, typConnection) And lstWorkDiary(iDiaryIdx).DiaryLines(iLineCtr).WorkingFlag = DBConnector.YesNoType.Yes Then dcmNightHours += 0.25
                        If .WorkingFlag = DBConnector.YesNoType.Yes Then

                            dcmWorkingHours += 0.25
                        Else
                            dcmRestHours += 0.25
                        End If
                    End With
                Next
                lstWorkDiary(iDiaryIdx).TotalNightHours = dcmNightHours
                lstWorkDiary(iDiaryIdx).TotalRestHours = dcmRestHours
                lstWorkDiary(iDiaryIdx).TotalWorkHours = dcmWorkingHours

            Next
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Writes one fatigue validation result onto a day's lines and diary: every line is cleared
    ''' except the line at BreachTime, which gets an industry or company breach flag with its
    ''' reason, rule and period. An aborted validation only shows a message and changes nothing.
    ''' </summary>
    Private Shared Sub UpdateValidationResults(ByVal typResults As clsFatigueProcessor.ValidationResults, ByVal dtvLines As DataView, ByVal typWorkDiary As cls_TMS_WorkDiary, ByVal typDataEvent As cls_TMS_DataEvent, ByVal typConnection As clsConnectionVars)
        Try
            Dim iIdx As Integer
            Dim bFoundBreach As Boolean
            ' An aborted result leaves line and diary flags as they were.
            If typResults.Aborted Then
                typConnection.chlHandler.MLMsg_Handler("frmWorkDiary_10", MsgBoxStyle.Exclamation)
            Else
                ' Diary-level breach flags are reset before the lines are scanned, so a diary that
                ' now validates loses an earlier breach.
                typWorkDiary.BreachFlag = 0
                typWorkDiary.CompBreachFlag = 0
                'If it did not validate then we need to update the relevant records.
                For iIdx = 0 To dtvLines.Count - 1
                    ' A valid result clears every line; an invalid one clears every line except
                    ' the one whose LineTime equals BreachTime.
                    If typResults.ValidResult OrElse dtvLines(iIdx).Item("LineTime") <> typResults.BreachTime Then
                        dtvLines(iIdx).Item("ReasonID") = 0
                        dtvLines(iIdx).Item("ReasonDesc") = ""
                        dtvLines(iIdx).Item("TimePeriod") = 0
                        dtvLines(iIdx).Item("BreachFlag") = YesNoType.No
                        dtvLines(iIdx).Item("CompBreachFlag") = YesNoType.No

                    ElseIf typResults.ValidResult = False Then
                        bFoundBreach = True
                        ' An industry breach sets BreachFlag and a non-industry breach sets
                        ' CompBreachFlag; the two are never both Yes on one line.
                        If typResults.IsIndustryBreach Then
                            dtvLines(iIdx).Item("BreachFlag") = YesNoType.Yes
                            dtvLines(iIdx).Item("CompBreachFlag") = YesNoType.No
                        Else
                            dtvLines(iIdx).Item("CompBreachFlag") = YesNoType.Yes
                            dtvLines(iIdx).Item("BreachFlag") = YesNoType.No
                        End If
                        ' The breach reason is resolved to its parameter ID and description, one
                        ' lookup each.
                        dtvLines(iIdx).Item("ReasonID") = Val(clsFatigueReasonVar.GetValue(typResults.BreachReason, typConnection, ManageParameters.ReturnTypes.ID))
                        dtvLines(iIdx).Item("ReasonDesc") = clsFatigueReasonVar.GetValue(typResults.BreachReason, typConnection, ManageParameters.ReturnTypes.Description)
                        dtvLines(iIdx).Item("RuleID") = typResults.RuleID
                        dtvLines(iIdx).Item("TimePeriod") = typResults.TimePeriod

                    End If
                Next

                ' HasValidated is set only when validation was not aborted.
                typWorkDiary.HasValidated = YesNoType.Yes
                If typResults.ValidResult = False Then
                    If typResults.IsIndustryBreach Then
                        typWorkDiary.BreachFlag = YesNoType.Yes
                        typWorkDiary.CompBreachFlag = YesNoType.No
                    Else
                        typWorkDiary.BreachFlag = YesNoType.No
                        typWorkDiary.CompBreachFlag = YesNoType.Yes
                    End If

                    'When can a breach be found but no breach time be established? Only when the processor
                    'is unable to get to the end of the day.
                    If bFoundBreach = False Then
                        ' An invalid result whose BreachTime matches no line is logged with the
                        ' breach time and reason.
                        Dim sMessage As String = ""
                        sMessage = "Cannot find breach time when validate failed, breach time was: "
                        sMessage &= typResults.BreachTime.ToString("dd/MM/yyyy h:mm tt")
                        sMessage &= "Breach Type was: " & CStr(typResults.BreachReason)
                        LogError(Reflection.MethodBase.GetCurrentMethod.Name, sMessage, typDataEvent, typConnection)
                    End If
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds the PreTripAnswers list of every saved diary (ID above 0) from the database, one
    ''' answer set per distinct LineTime, with its signature image; new diaries are left alone.
    ''' </summary>
    Private Shared Sub LoadExistingPreTripAnswers(ByVal lstWorkDiary As List(Of cls_TMS_WorkDiary), ByVal typConnection As clsConnectionVars)
        Try
            Dim iWorkDairyCnt As Integer, iPreTripAnswerCtr As Integer
            Dim typPreTripAnswer As cls_TMS_PreTripAnswer
            Dim dteAnswerTime As Date
            Dim dtvPreTrip As DataView
            Dim typWorkDiary As cls_TMS_WorkDiary

            For iWorkDairyCnt = 0 To lstWorkDiary.Count - 1
                ' Diaries with no ID have nothing stored, so their lists are left as they are.
                If lstWorkDiary(iWorkDairyCnt).ID > 0 Then
                    typWorkDiary = lstWorkDiary(iWorkDairyCnt)
                    dtvPreTrip = clsPreTripAnswerLine.GetPreTripAnswerLines(typWorkDiary.ID, typWorkDiary.TimeZoneID, typConnection)
                    ' Cleared first so answers loaded on an earlier call are not duplicated.
                    typWorkDiary.PreTripAnswers.Clear()
                    dtvPreTrip.RowFilter = ""

                    For iPreTripAnswerCtr = 0 To dtvPreTrip.Count - 1
                        ' A new set starts whenever LineTime differs from the previous row's, so
                        ' rows sharing a time are grouped only when they are adjacent.
                        If dteAnswerTime <> dtvPreTrip(iPreTripAnswerCtr).Item("LineTime") Then
                            dteAnswerTime = dtvPreTrip(iPreTripAnswerCtr).Item("LineTime")
                            typPreTripAnswer = clsPreTripAnswer.PopulatePreTripAnswerDetails(dteAnswerTime, dtvPreTrip, typConnection)
                            If typPreTripAnswer IsNot Nothing Then
                                ' The image is looked up through the first answer line's
                                ' PreTripAnswerID, so a returned set is expected to have at least
                                ' one line.
                                typPreTripAnswer.SignatureImage = clsPreTripAnswer.GetPreTripAnswerImage(typPreTripAnswer.AnswerLines(0).PreTripAnswerID, typConnection)
                                typWorkDiary.PreTripAnswers.Add(typPreTripAnswer)
                            End If

                        End If

                    Next
                    typWorkDiary = Nothing
                End If
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Fills the header fields of a diary that has no ID yet from the event and driver details; a
    ''' diary that already has an ID is left untouched.
    ''' </summary>
    Private Shared Sub PopulateDiaryFields(ByVal typWorkDiary As cls_TMS_WorkDiary, ByVal dteDiaryDate As Date, ByVal typDetails As cls_DriverFleetDetails, ByVal typDataEvent As cls_TMS_DataEvent, ByVal typConnection As clsConnectionVars)

        Try
            'Check if the work diary was already loaded:
            If typWorkDiary.ID > 0 Then Exit Sub

            ' New diaries take the driver's home depot, its time zone and its BFM approval.
            typWorkDiary.DriverID = typDataEvent.DriverID
            typWorkDiary.DiaryDate = dteDiaryDate
            typWorkDiary.DepotID = typDetails.HomeDepotID
            typWorkDiary.TimeZoneID = typDetails.TimeZoneID
            typWorkDiary.BFMFlag = typDetails.BFMApproved
            typWorkDiary.CreatedByID = typConnection.chlHandler.UserID
            typWorkDiary.DateCreated = Now
            typWorkDiary.LastUserID = typConnection.chlHandler.UserID
            ' The Entered status is applied only when no status has been set yet.
            If typWorkDiary.StatusID = 0 Then typWorkDiary.StatusID = clsWorkDiaryStatusVar.GetValue(eWorkDiaryStatus.Entered, typConnection, ManageParameters.ReturnTypes.ID)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Snaps a time to the nearest quarter hour, rounding up from 8 minutes into a slot, then
    ''' strips seconds and milliseconds: 10:37 becomes 10:30, 10:38 becomes 10:45 and 10:53 becomes
    ''' 11:00.
    ''' </summary>
    Private Shared Function GetNearestLineTime(ByVal dteTime As Date, ByVal typConnection As clsConnectionVars) As Date
        Try
            'first ensure the time is cut to overwrite any seconds
            Dim lRemainingMinutes As Integer
            ' Times already on 0, 15, 30 or 45 minutes skip rounding.
            If dteTime.Minute > 0 AndAlso dteTime.Minute Mod 15 <> 0 Then
                lRemainingMinutes = dteTime.Minute Mod 15
                ' Rounding happens before the seconds are removed, so 10:07:50 becomes 10:00:50
                ' and then 10:00.
                If lRemainingMinutes >= 8 Then
                    'Round up to the next 15
                    dteTime = dteTime.AddMinutes(15 - lRemainingMinutes)
                Else
                    'round down - (we can't go up to the next 15 because we might get into the next hour)
                    dteTime = dteTime.AddMinutes(lRemainingMinutes * -1)
                End If
            End If
            ' Whole seconds and milliseconds are subtracted, leaving ticks below a millisecond in
            ' place.
            If dteTime.Second > 0 Then dteTime = dteTime.AddSeconds(dteTime.Second * -1)
            If dteTime.Millisecond > 0 Then dteTime = dteTime.AddMilliseconds(dteTime.Millisecond * -1)

            Return dteTime
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Tells whether a time of day falls inside the night window from the cached fatigue setup;
    ''' both ends are inclusive.
    ''' </summary>
    Private Shared Function IsNightWork(ByVal dteTime As Date, ByVal typConnection As clsConnectionVars) As Boolean
        'So just check against the start and finish night-work times stored in parameters.
        Try
            Dim tspTime As TimeSpan
            tspTime = dteTime.TimeOfDay
            With _typFatigueSetup
                ' A start hour after 12 means the window wraps past midnight: with 22:00 to 06:00,
                ' 23:00 and 05:00 match while 12:00 does not.
                If .StartNightWorkHour.Hour > 12 Then
                    'For fringe times (Late at night) this can be slightly higher or lower.
                    If tspTime.CompareTo(.StartNightWorkHour.TimeOfDay) >= 0 Or tspTime.CompareTo(.FinishNightWorkHour.TimeOfDay) <= 0 Then Return True
                Else
                    ' A start hour of 12 or earlier means a same-day window, so the time must lie
                    ' between start and finish.
                    If tspTime.CompareTo(.StartNightWorkHour.TimeOfDay) >= 0 And tspTime.CompareTo(.FinishNightWorkHour.TimeOfDay) <= 0 Then Return True
                End If

            End With
            Return False

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Gathers per-event driver, depot, category and fleet details and refreshes the shared caches;
    ''' on an exception the details filled so far are returned.
    ''' </summary>
    Private Shared Function GetRelatedDetails(ByVal typDataEvent As cls_TMS_DataEvent, ByVal typConnection As clsConnectionVars) As cls_DriverFleetDetails
        Dim typDetails As New cls_DriverFleetDetails


        Try
            Dim typDriver As cls_TMS_Driver, typFleet As cls_Fleet

            ' Sets the shared look-back hours that CheckFixPrevLogoff reads later, so this method
            ' must run before any logon is processed.
            With New clsDefaultValueVar(typConnection, "WORK_DIARY")
                _iNumHoursCheckPrevLogin = Val(.GetValue("HOURS_PREV_LOGOFF", clsDefaultValueVar.EnumReturnValue.DefaultValue))
                ' A missing or zero setting falls back to 12 hours.
                If _iNumHoursCheckPrevLogin = 0 Then _iNumHoursCheckPrevLogin = 12
            End With

            ' Setup is fetched when missing or when its ID is 0.
            If _typFatigueSetup Is Nothing OrElse _typFatigueSetup.ID = 0 Then _typFatigueSetup = clsFatigueSetup.GetTMS_FatigueSetup("", typConnection)

            ' The category view is loaded once and reloaded only when IsUpdatedSince reports a
            ' change since _dteLastCategoryDate.
            If _dtvCategories Is Nothing Then
                _dtvCategories = typConnection.prmParameters.GetParamDataView("DRIVER_CATEGORY", True, True)
            ElseIf clsCommonFunctions.IsUpdatedSince(_dteLastCategoryDate, "DRIVER_CATEGORY", typConnection) Then
                _dtvCategories = typConnection.prmParameters.GetParamDataView("DRIVER_CATEGORY", True, True)

            End If


            typDriver = clsDriver.GetTMS_Driver(typDataEvent.DriverID, typConnection)
            typDetails.HomeDepotID = typDriver.DepotID
            Dim lTimeZoneID As Long
            ' Time zones are cached per depot for the life of the process, so a depot's time zone
            ' is read from the database only once.
            If _dicDepotTimeZone.ContainsKey(typDriver.DepotID) = False Then
                'save this on the dictionary so that we don't keep getting it from the db.
                lTimeZoneID = clsTMS_Depot.GetTMS_Depot(typDriver.DepotID, typConnection, True).TimeZoneID
                _dicDepotTimeZone.Add(typDriver.DepotID, lTimeZoneID)
            Else
                lTimeZoneID = _dicDepotTimeZone(typDriver.DepotID)
            End If
            typDetails.TimeZoneID = lTimeZoneID
            ' The filter is applied to the shared view, so it stays set until the next call
            ' changes it.
            _dtvCategories.RowFilter = "ID = " & typDriver.CategoryID
            If _dtvCategories.Count > 0 Then
                ' A driver counts as casual when the category's FlagField1 is Yes; an unknown
                ' category counts as not casual.
                typDetails.IsCasual = _dtvCategories(0).Item("FlagField1") = YesNoType.Yes
            Else
                typDetails.IsCasual = False
            End If
            'We only want to process the json file if this driver is a permanent driver. The casual drivers have casual timesheets
            'We also don't want to process it if it is a fleet driver.

            typDetails.BFMApproved = typDriver.CompanyBFMAccr
            ' Registration and vehicle type come from the event's fleet and are later stamped onto
            ' lines and answer sets.
            typFleet = clsFleet.GetFleet(typDataEvent.FleetID, typConnection)
            typDetails.FleetRego = typFleet.RegistrationNo
            typDetails.FleetVehicleTypeID = typFleet.VehicleTypeID


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Returned outside the Try, so a caller receives an object even after a failed lookup.
        Return typDetails

    End Function
    ''' <summary>
    ''' Sends a message through the handler's log with the event's driver, fleet, times, type and
    ''' trip plan appended after a blank line, so every logged failure names its event.
    ''' </summary>
    Private Shared Sub LogError(ByVal sMethodName As String, ByVal sMessage As String, ByVal typDataEvent As cls_TMS_DataEvent, ByVal typConnection As clsConnectionVars)
        Try


            Dim sData As String = ""

            sData = "Event details are: " & vbNewLine
            sData &= "ICS DriverID: " & CStr(typDataEvent.DriverID) & ", ICS FleetID: " & CStr(typDataEvent.FleetID) & vbNewLine
            sData &= " StartTime: [" & typDataEvent.StartTime.ToString("dd/MM/yyyy h:mm:ss tt") & "]"
            sData &= " EndTime: [" & typDataEvent.EndTime.ToString("dd/MM/yyyy h:mm:ss tt") & "] " & vbNewLine
            sData &= " EventType: " & CStr(typDataEvent.EventType)
            sData &= " TripPlanID: " & CStr(typDataEvent.TripPlanID)

            ' The method name supplied by the caller is logged, not this method's own name.
            typConnection.chlHandler.LogError(sMethodName, sMessage & vbNewLine & vbNewLine & sData)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Per-event bundle shared by the handlers; ManifestID can be changed by the rest-event
    ''' carry-over and by GetTripPlanID and is read when lines are populated.
    ''' </summary>
    Private Class cls_DriverFleetDetails
        ''' <summary>
        ''' Depot time zone used for every UTC-to-local conversion in this class.
        ''' </summary>
        Public TimeZoneID As Long

        Public HomeDepotID As Long
        Public IsCasual As Boolean
        Public BFMApproved As DBConnector.YesNoType
        Public FleetRego As String
        Public FleetVehicleTypeID As Long
        ''' <summary>
        ''' Manifest stamped onto non-manual lines by PopulateDiaryLineFields.
        ''' </summary>
        Public ManifestID As Long
    End Class

End Class
