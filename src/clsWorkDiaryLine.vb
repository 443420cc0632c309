Imports ICS_Enums

''' <summary>
''' Loads and saves work diary lines and rebuilds each trip plan's actuals from them.
''' </summary>
Public Class clsWorkDiaryLine

    Public Shared Function Populate_TMS_WorkDiaryLine(ByVal dtvView As DataView, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_WorkDiaryLine
        Dim typTMS_WorkDiaryLine As New cls_TMS_WorkDiaryLine
        Dim drvDataView As DataRowView
        Try
            ' A missing view reports the connector's last error. A row index past the end
            ' returns an empty object without a report.
            If dtvView Is Nothing OrElse dtvView.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Exit Try
            ElseIf dtvView.Count <= lRow Then
                Exit Try
            End If

            drvDataView = dtvView(lRow)

            ' Only the three date columns are checked for DBNull. String columns turn DBNull
            ' into an empty string. A DBNull in any other column throws, and the partly filled
            ' object is returned after the error is reported.
            typTMS_WorkDiaryLine.ID = drvDataView("ID")
            typTMS_WorkDiaryLine.WorkDiaryID = drvDataView("WorkDiaryID")
            If Not (IsDBNull(drvDataView("LineTime"))) Then
                typTMS_WorkDiaryLine.LineTime = drvDataView("LineTime")
            End If
            typTMS_WorkDiaryLine.Location = drvDataView("Location").ToString
            typTMS_WorkDiaryLine.Odometer = drvDataView("Odometer")
            typTMS_WorkDiaryLine.FleetID = drvDataView("FleetID")
            typTMS_WorkDiaryLine.RegistrationNo = drvDataView("RegistrationNo").ToString
            typTMS_WorkDiaryLine.TripPlanID = drvDataView("TripPlanID")
            typTMS_WorkDiaryLine.ManifestID = drvDataView("ManifestID")
            typTMS_WorkDiaryLine.Notes = drvDataView("Notes").ToString
            typTMS_WorkDiaryLine.WorkingFlag = drvDataView("WorkingFlag")
            typTMS_WorkDiaryLine.BreachFlag = drvDataView("BreachFlag")
            typTMS_WorkDiaryLine.CompBreachFlag = drvDataView("CompBreachFlag")
            typTMS_WorkDiaryLine.RuleID = drvDataView("RuleID")
            typTMS_WorkDiaryLine.ReasonID = drvDataView("ReasonID")
            typTMS_WorkDiaryLine.PreTripAnswerID = drvDataView("PreTripAnswerID")
            typTMS_WorkDiaryLine.NonCompReasonID = drvDataView("NonCompReasonID")
            typTMS_WorkDiaryLine.GPSWorkingFlag = drvDataView("GPSWorkingFlag")
            typTMS_WorkDiaryLine.GPSOdometer = drvDataView("GPSOdometer")
            typTMS_WorkDiaryLine.GPSLocation = drvDataView("GPSLocation").ToString
            typTMS_WorkDiaryLine.ManualEditFlag = drvDataView("ManualEditFlag")
            If Not (IsDBNull(drvDataView("GPSLineStartTime"))) Then
                typTMS_WorkDiaryLine.GPSLineStartTime = drvDataView("GPSLineStartTime")
            End If
            If Not (IsDBNull(drvDataView("GPSLineEndTime"))) Then
                typTMS_WorkDiaryLine.GPSLineEndTime = drvDataView("GPSLineEndTime")
            End If
            typTMS_WorkDiaryLine.GPSLineType = drvDataView("GPSLineType")


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Populate_TMS_WorkDiaryLine = typTMS_WorkDiaryLine
    End Function

    ''' <summary>
    ''' Returns False at the first failed statement, and the remaining lines and the trip
    ''' actuals are then skipped. An exception rolls the transaction back.
    ''' </summary>
    Public Shared Function SaveWorkDiaryLines(ByVal typWorkDiary As cls_TMS_WorkDiary, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean
        Dim sSQL As String = ""
        Dim i As Integer
        Try

            ' The rollback must run before the lines are rewritten. Its subquery reads the
            ' trip plan IDs stored on this diary's lines in the database, so a trip removed
            ' from the diary in this edit still has its actuals for the original day cleared.
            sSQL = GetSQL_RollbackTripPlanActuals(typWorkDiary, typConnection) & vbNewLine
            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

            For i = 0 To typWorkDiary.DiaryLines.Count - 1
                ' Every line is stamped with the diary's ID so added lines belong to it. Lines
                ' with ID 0 or less are inserted, others updated.
                typWorkDiary.DiaryLines(i).WorkDiaryID = typWorkDiary.ID
                If typWorkDiary.DiaryLines(i).ID > 0 Then
                    sSQL = GetSQL_Update_TMS_WorkDiaryLine(typWorkDiary.DiaryLines(i), typWorkDiary.TimeZoneID, typConnection)
                Else
                    sSQL = GetSQL_Insert_TMS_WorkDiaryLine(typWorkDiary.DiaryLines(i), typWorkDiary.TimeZoneID, typConnection)
                End If
                If bResult Then bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                If Not bResult Then Exit For
            Next
            If bResult Then
                'Save trip actuals
                bResult = SaveTripActuals(typWorkDiary, typConnection)
            End If
            SaveWorkDiaryLines = bResult

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            SaveWorkDiaryLines = False
        End Try
    End Function

    ' ======================================================================================
    ' Name:     SaveTripActuals
    ' Inputs:   typWorkDiary: clsWorkDiary; typConnection: clsConnectionVars
    ' Returns:  Boolean
    ' Abstract: Save trip actuals based on the refueling information on clsWorkDiary
    ' ======================================================================================
    Private Shared Function SaveTripActuals(ByVal typWorkDiary As cls_TMS_WorkDiary, ByVal typConnection As clsConnectionVars) As Boolean
        Dim i As Integer
        Dim lstTripPlanID As New List(Of Long)
        Dim bResult As Boolean
        Dim typLocWorkDiary As cls_TMS_WorkDiary

        Try
            ' Make a copy of the work diary so we can manipulate it without altering the original.
            typLocWorkDiary = typWorkDiary.Clone
            ' find all the unique trip plan IDs used in this work diary.
            For i = 0 To typLocWorkDiary.DiaryLines.Count - 1
                With typLocWorkDiary.DiaryLines(i)
                    ' The copy's times are moved to UTC because SaveOneTripActuals compares
                    ' them with UTC times from the database. DiaryDate is not converted here;
                    ' SaveOneTripActuals converts it itself.
                    .LineTime = clsTimeZone.GetDateInUTC(.LineTime, typLocWorkDiary.TimeZoneID, typConnection)
                    ' Unassigned lines (TripPlanID 0) are skipped. The list keeps the order in
                    ' which trips first appear.
                    If .TripPlanID > 0 AndAlso Not (lstTripPlanID.Contains(.TripPlanID)) Then
                        lstTripPlanID.Add(.TripPlanID)
                    End If
                End With
            Next i
            If lstTripPlanID.Count > 0 Then
                ' save the trip actuals for each trip ID
                For i = 0 To lstTripPlanID.Count - 1
                    ' Stops at the first trip whose actuals fail to save.
                    bResult = SaveOneTripActuals(lstTripPlanID(i), typLocWorkDiary, typConnection)
                    If Not bResult Then Exit For
                Next i
            Else
                ' A diary with no trip lines saves no actuals and still succeeds.
                Return True
            End If
            Return bResult
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ' ======================================================================================
    ' Name:     SaveOneTripActuals
    ' Inputs:   lTripPlanID: Long, typWorkDiary: clsWorkDiary, typConnection: clsConnectionVars
    ' Returns:  Boolean
    ' Abstract: Save trip actuals for one trip based on the refueling information on 
    '           clsWorkDiary
    ' !!! Note that typDiary should always be in UTC time !!!
    ' ======================================================================================
    Private Shared Function SaveOneTripActuals(ByVal lTripPlanID As Long, ByVal typWorkDiary As cls_TMS_WorkDiary, ByVal typConnection As clsConnectionVars) As Boolean
        ' Rebuilds the actuals of one trip for this diary day: a Rest or JourneyStart at its
        ' start, a Rest at each switch to not working, and a Rest or Destination at its end.
        ' Nothing is written until all are built, except the two deletes below.
        Dim bWorkingReset As DBConnector.YesNoType
        Dim bResult As Boolean = True
        Dim dteBreachTime As DateTime, lRuleID As Long, bIndustryBreach As Boolean, lReasonID As Long, lPreTripAnswerID As Long
        Dim sSQL As String = ""
        Dim i As Integer
        Dim decDuration As Decimal
        Dim typFirstLine As cls_TMS_WorkDiaryLine
        Dim typLastLine As cls_TMS_WorkDiaryLine
        Dim lstActualLine As New List(Of cls_TMS_TripPlanActLine)
        Dim typActLine As cls_TMS_TripPlanActLine, typPreviousActualLine As cls_TMS_TripPlanActLine, typJourneyStartLine As cls_TMS_TripPlanActLine
        Dim typNextWorkingLine As cls_TMS_WorkDiaryLine
        Dim endOfDayTime As DateTime
        Dim lstPreTripAnswers As New List(Of Long)

        Try
            'Initialize variables to provide default values.
            bWorkingReset = 0
            sSQL = ""

            'Update actuals from the first line
            typFirstLine = GetDiaryLine(typWorkDiary, lTripPlanID, True, typConnection)
            typLastLine = GetDiaryLine(typWorkDiary, lTripPlanID, False, typConnection)
            'Get the day before
            endOfDayTime = typWorkDiary.DiaryDate.AddDays(-1)
            ' Example: for DiaryDate 10 March this is 9 March 23:59:59 local time, converted
            ' to UTC. A Destination break found exactly at this time is treated below as
            ' closing the previous day.
            endOfDayTime = clsTimeZone.GetDateInUTC(New Date(endOfDayTime.Year, endOfDayTime.Month, endOfDayTime.Day, 23, 59, 59), typWorkDiary.TimeZoneID, typConnection)

            ' If there is a break on the final day, it will have a start time of 1 second past midnight, so they are not deleted first
            ' Get the first actual after midnight on the DiaryDate. The first actual before midnight on the DiaryDate can always be deleted
            typJourneyStartLine = clsTripPlanActLine.GetTMS_TripPlanActLine(" WHERE TripPlanID = " & lTripPlanID _
                                                                 & " AND LineTime >= " & typConnection.dbcConnector.Date2SQL(clsTimeZone.GetDateInUTC(typWorkDiary.DiaryDate.AddDays(1), typWorkDiary.TimeZoneID, typConnection)) _
                                                                 & " ORDER BY LineTime ", typConnection, True)

            ' First remove any actuals that have been recorded for the start of this line, as the user may have changed the working status of this line
            ' Do not overwrite JourneyStart
            typPreviousActualLine = clsTripPlanActLine.GetTMS_TripPlanActLine(" WHERE TripPlanID = " & lTripPlanID _
                                                                 & " AND LineTime <= " & typConnection.dbcConnector.Date2SQL(endOfDayTime) _
                                                                 & " ORDER BY LineTime DESC ", typConnection, True)
            ' Both neighbour lookups skip the diary day itself, whose actuals
            ' SaveWorkDiaryLines clears first for the original date. This one is the latest
            ' actual of the trip at or before the end of the previous day.
            If typPreviousActualLine.ID > 0 Then
                If typPreviousActualLine.LineTime = endOfDayTime And typPreviousActualLine.BreakTypeID = Val(clsTripPlanBreakTypeVar.GetValue(eTripPlanBreakType.Destination, typConnection)) Then
                    ' On the previous day just delete the Destination break. The break on the current line will be saved later on.
                    sSQL = clsTripPlanActLine.GetSQL_Delete_TMS_TripPlanActLine(typPreviousActualLine, typConnection)
                    bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                    If Not bResult Then
                        Exit Try
                    End If
                    If typWorkDiary.DiaryLines(0).WorkingFlag = 0 Then
                        ' If day starts as not working, then the actual for the day before will be Destination, and we need to add a Rest line for the break.
                        ' The previous day sets the break type to 'Destination'. The DurationFlag needs to be set so that the
                        ' break is correctly recorded
                        typPreviousActualLine = New cls_TMS_TripPlanActLine
                        With typPreviousActualLine
                            .LineTime = typWorkDiary.DiaryLines(0).LineTime
                            .BreakTypeID = Val(clsTripPlanBreakTypeVar.GetValue(eTripPlanBreakType.Rest, typConnection))
                            .BreakLength = typFirstLine.LineTime.Subtract(typWorkDiary.DiaryLines(0).LineTime).TotalHours
                            lstActualLine.Add(typPreviousActualLine)
                        End With
                    End If
                Else
                    If typPreviousActualLine.BreakTypeID = clsTripPlanBreakTypeVar.GetValue(eTripPlanBreakType.Destination, typConnection) Then
                        ' The break time will be 23:59:XX. Make it 00:00:01 - the following day.
                        ' Do not set the actual line to JourneyStart - change it to rest
                        ' This is to make sure the viewing, printing etc is done to the trip sheet not the work diary
                        Dim dteTime As DateTime
                        dteTime = clsTimeZone.GetFromUTCDate(typPreviousActualLine.LineTime, typWorkDiary.TimeZoneID, typConnection)
                        ' This matches any hh:59 local time. Adding one second to 23:59:59
                        ' gives 00:00:00 of the next day. The same actual is kept and retyped
                        ' as Rest below.
                        If dteTime.Minute = 59 Then
                            ' If 23:59 or 00:00
                            typPreviousActualLine.LineTime = typPreviousActualLine.LineTime.AddSeconds(1)
                        End If
                    ElseIf typPreviousActualLine.LineTime.AddHours(typPreviousActualLine.BreakLength) < typWorkDiary.DiaryLines(0).LineTime Then
                        ' A previous break exists and should be altered to end here and a new line added for it
                        typPreviousActualLine = New cls_TMS_TripPlanActLine
                        ' The old break ended before this diary's first slot, so a new Rest
                        ' starts at that slot rather than stretching the old one. Example: a 2
                        ' hour Rest at 20:00 ends at 22:00, before 00:00.
                        typPreviousActualLine.LineTime = typWorkDiary.DiaryLines(0).LineTime
                    End If
                    typPreviousActualLine.BreakTypeID = Val(clsTripPlanBreakTypeVar.GetValue(eTripPlanBreakType.Rest, typConnection))
                    ' When no new actual was made, the earlier one is stretched from its own
                    ' time to the trip's first line. Example: Rest at 20:00 the previous
                    ' evening and first line at 06:00 give 10 hours.
                    typPreviousActualLine.BreakLength = typFirstLine.LineTime.Subtract(typPreviousActualLine.LineTime).TotalHours
                    If typFirstLine.PreTripAnswerID > 0 Then
                        typPreviousActualLine.PreTripAnswerID = typFirstLine.PreTripAnswerID
                    End If
                    ' The length is zero when the trip's first line is at the break's own
                    ' time, and no actual is added then.
                    If typPreviousActualLine.BreakLength > 0 Then
                        lstActualLine.Add(typPreviousActualLine)
                    End If

                    ' Store the pre-trip answer id in case the same one needs to go onto subsequent actuals
                    lstPreTripAnswers.Add(typFirstLine.PreTripAnswerID)
                End If
            Else
                ' No earlier actual for this trip, so the first line starts the journey
                typActLine = PopulateActLine(lTripPlanID, eTripPlanBreakType.JourneyStart, 0, typFirstLine, Nothing, 0, False, 0, typFirstLine.PreTripAnswerID, typConnection)
                lstActualLine.Add(typActLine)
                lstPreTripAnswers.Add(typFirstLine.PreTripAnswerID)
            End If

            ' Create the actuals for the remaining lines on each of the following days
            For i = 0 To typWorkDiary.DiaryLines.Count - 1
                With typWorkDiary.DiaryLines(i)
                    ' Lines from the trip's last line on are left to the end-of-trip handling
                    ' below. i keeps this index for the breach scan there.
                    If .LineTime = typLastLine.LineTime Then
                        ' Reached the last day's data
                        Exit For
                    End If

                    ' Answers already placed on an actual are skipped. A newer unused answer
                    ' replaces a held one before the next rest actual takes it.
                    If .PreTripAnswerID > 0 AndAlso Not (lstPreTripAnswers.Contains(.PreTripAnswerID)) Then
                        ' Keep track of the pre-trip answer to put it against the next actual line that is created
                        lPreTripAnswerID = .PreTripAnswerID
                    End If

                    If .BreachFlag = 1 Or .CompBreachFlag = 1 Then
                        ' Breach information on this line, add to breach variables used in this loop
                        dteBreachTime = .LineTime
                        lRuleID = .RuleID
                        bIndustryBreach = (.CompBreachFlag = 1)
                        lReasonID = .ReasonID
                    End If

                    ' bWorkingReset starts at 0, so a diary that starts not working gives no
                    ' switch at its first line. It follows every line, including lines of
                    ' other trips.
                    If .WorkingFlag <> bWorkingReset Then
                        ' If the current working state is different from this line then add a break line on
                        ' the previous line's date
                        bWorkingReset = .WorkingFlag
                        ' A Rest is built only for a switch to not working that is not the
                        ' trip's first line and is on this trip or unassigned (TripPlanID 0).
                        If .LineTime <> typFirstLine.LineTime And .WorkingFlag = 0 And (.TripPlanID = lTripPlanID Or .TripPlanID = 0) Then
                            decDuration = GetRestLength(typWorkDiary, i, typConnection)
                            typActLine = PopulateActLine(lTripPlanID, eTripPlanBreakType.Rest, decDuration, typWorkDiary.DiaryLines(i), dteBreachTime, lRuleID, bIndustryBreach, lReasonID, lPreTripAnswerID, typConnection)
                            lstActualLine.Add(typActLine)
                            ' Once the actual line has been added, remove the breach details so that they are not
                            ' added again (if the working flag on the line has changed more than once)
                            dteBreachTime = Nothing
                            lPreTripAnswerID = 0
                        End If
                    End If
                End With
            Next i

            ' A pre-trip answer on the trip's last line replaces any held answer for the
            ' closing actual.
            If typLastLine.PreTripAnswerID > 0 Then
                lPreTripAnswerID = typLastLine.PreTripAnswerID
            End If

            ' An actual from the midnight after the diary day means the trip goes on past this
            ' diary. Otherwise this day ends the trip and gets a Destination break.
            If typJourneyStartLine.ID > 0 Then
                If typJourneyStartLine.BreakTypeID = clsTripPlanBreakTypeVar.GetValue(eTripPlanBreakType.JourneyStart, typConnection) Then
                    ' Delete journey start break if it is existing, and we do not need it, due to the new loading time
                    sSQL = clsTripPlanActLine.GetSQL_Delete_TMS_TripPlanActLine(typJourneyStartLine, typConnection)
                    ' This result is not checked here, but a failed delete stops the save of
                    ' the built actuals.
                    bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                End If

                If typLastLine.LineTime <> typFirstLine.LineTime Then
                    ' Look for the next working line after the current line but BEFORE the following JourneyStart
                    ' This means it will be within the current trip plan
                    sSQL = " WHERE (TripPlanID = " & lTripPlanID & " OR TripPlanID = 0) " _
                          & " AND LineTime >= " & typConnection.dbcConnector.Date2SQL(clsTimeZone.GetDateInUTC(typWorkDiary.DiaryDate.AddDays(1), typWorkDiary.TimeZoneID, typConnection))
                    'Changed code so that the sSQL condition for datetime field comparison is DB Independent as opposed to Native (SQL Server) only predicate.(Version :- 3.57.040)
                    typNextWorkingLine = GetTMS_WorkDiaryLine(sSQL & " AND LineTime <= " & typConnection.dbcConnector.Date2SQL(clsTimeZone.GetDateInUTC(New Date(typWorkDiary.DiaryDate.AddDays(1).Year, typWorkDiary.DiaryDate.AddDays(1).Month, typWorkDiary.DiaryDate.AddDays(1).Day, 23, 59, 59), typWorkDiary.TimeZoneID, typConnection)) _
                         & " AND WorkingFlag = " & CInt(1) _
                         & " ORDER BY LineTime ", typConnection, True)

                    ' The rest line for a day adds on actuals after the given time until the next working line
                    If typNextWorkingLine.ID > 0 Then
                        decDuration = CDec(typNextWorkingLine.LineTime.Subtract(typLastLine.LineTime).TotalHours)
                    Else
                        decDuration = CDec(typJourneyStartLine.LineTime.Subtract(typLastLine.LineTime).TotalHours)
                    End If
                    ' The closing Rest sits at the trip's last line and runs until the
                    ' earliest working line of the next day on this trip or unassigned, or
                    ' when there is none, until the trip's next actual. The
                    ' breach reason is passed as 0 here.
                    typActLine = PopulateActLine(lTripPlanID, eTripPlanBreakType.Rest, decDuration, typLastLine, dteBreachTime, lRuleID, bIndustryBreach, 0, lPreTripAnswerID, typConnection)
                    lstActualLine.Add(typActLine)
                End If
            Else
                ' if the last working state for the day is working, then add in a destination break for the rest of the day
                If typLastLine.WorkingFlag = 1 And dteBreachTime.Year = 1 Then
                    ' Firstly, find out if there were any breaches on any day after the current one in this loop for this trip
                    For i = i To typWorkDiary.DiaryLines.Count - 1
                        ' i still holds the index where the main loop stopped, at the trip's
                        ' last line. This scan therefore runs from that line to the end of the
                        ' diary, over lines of any trip, and the latest breach found wins.
                        With typWorkDiary.DiaryLines(i)
                            If .BreachFlag = 1 Or .CompBreachFlag = 1 Then
                                dteBreachTime = .LineTime
                                lRuleID = .RuleID
                                bIndustryBreach = (.CompBreachFlag = 1)
                                lReasonID = .ReasonID
                            End If
                        End With
                    Next
                End If
                ' Destination breaks are built with length 0.
                typActLine = PopulateActLine(lTripPlanID, eTripPlanBreakType.Destination, 0, typLastLine, dteBreachTime, lRuleID, bIndustryBreach, lReasonID, lPreTripAnswerID, typConnection)
                If typLastLine.WorkingFlag = 1 Then
                    With typLastLine
                        ' A working last line gets its Destination at 23:59:59 local time on
                        ' that line's date, converted to UTC. A not-working last line keeps
                        ' its own time. The following day's save deletes a Destination found
                        ' exactly at its endOfDayTime.
                        typActLine.LineTime = clsTimeZone.GetDateInUTC(New Date(.LineTime.Year, .LineTime.Month, .LineTime.Day, 23, 59, 59), typWorkDiary.TimeZoneID, typConnection)
                    End With
                End If
                lstActualLine.Add(typActLine)
            End If

            If bResult Then
                bResult = clsTripPlanActLine.SaveTripPlanActLines(lstActualLine, typWorkDiary.TimeZoneID, typConnection, True)
            End If
            ' dteBreachTime keeps its default (year 1) when no breach is pending. Only a
            ' breach still held here sets the trip's flags. Breaches already attached to a
            ' rest actual in the loop were cleared there.
            If bResult AndAlso dteBreachTime.Year > 1 Then
                sSQL = clsTripPlan.GetSQL_UpdateTripActualBreachFlags(lTripPlanID, bIndustryBreach, typConnection)
                bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If
            Return bResult
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
        ' Reached only through Exit Try, when deleting the previous day's Destination break
        ' fails. Every other path returns inside the Try.
        Return False
    End Function

    ' ======================================================================================
    ' Name:     PopulateActLine
    ' Inputs:   lTripPlanID, eBreakType, decDuration, typDiaryLine, breach details, lPreTripAnswerID
    ' Returns:  cls_TMS_TripPlanActLine
    ' Abstract: Build a trip plan actual line from a work diary line
    ' ======================================================================================
    Private Shared Function PopulateActLine(ByVal lTripPlanID As Long, ByVal eBreakType As eTripPlanBreakType, ByVal decDuration As Decimal, ByVal typDiaryLine As cls_TMS_WorkDiaryLine, ByVal dteBreachTime As DateTime, ByVal lRuleID As Long, ByVal bIndustryBreach As Boolean, ByVal lReasonID As Long, ByVal lPreTripAnswerID As Long, ByVal typConnection As clsConnectionVars) As cls_TMS_TripPlanActLine
        Dim typActualLine As New cls_TMS_TripPlanActLine
        Try
            With typActualLine
                .TripPlanID = lTripPlanID
                .BreakTypeID = Val(clsTripPlanBreakTypeVar.GetValue(eBreakType, typConnection))
                .BreakLength = decDuration
                .LineTime = typDiaryLine.LineTime
                .Location = typDiaryLine.Location
                .Odometer = typDiaryLine.Odometer
                .Notes = typDiaryLine.Notes
                .PreTripAnswerID = lPreTripAnswerID
                ' Both flags start at 1 and a breach clears only one of them: CompCompliesFlag
                ' for a CompBreachFlag breach, otherwise CompliesFlag. RuleID and ReasonID are
                ' copied only with a breach.
                .CompCompliesFlag = 1
                .CompliesFlag = 1
                If dteBreachTime.Year > 1 Then
                    .BreachTime = dteBreachTime
                    If bIndustryBreach Then
                        .CompCompliesFlag = 0
                    Else
                        .CompliesFlag = 0
                    End If
                    .RuleID = lRuleID
                    .ReasonID = lReasonID
                End If
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typActualLine
    End Function

    ' ======================================================================================
    ' Name:     GetRestLength
    ' Inputs:   typWorkDiary, iFirstLine: first not working line
    ' Returns:  Decimal: length of the rest in hours
    ' Abstract: Length of the not working period starting at iFirstLine
    ' ======================================================================================
    Private Shared Function GetRestLength(ByVal typWorkDiary As cls_TMS_WorkDiary, ByVal iFirstLine As Integer, ByVal typConnection As clsConnectionVars) As Decimal
        Dim i As Integer
        Dim dteStart As DateTime, dteEnd As DateTime
        Try

            ' iFirstLine must be a not-working line, which the only caller ensures. Returns 0
            ' after a reported exception.
            dteStart = typWorkDiary.DiaryLines(iFirstLine).LineTime
            For i = iFirstLine To typWorkDiary.DiaryLines.Count - 1
                With typWorkDiary.DiaryLines(i)
                    ' Any nonzero WorkingFlag counts as working and ends the rest.
                    If .WorkingFlag Then Exit For
                    dteEnd = .LineTime
                End With
            Next i
            If dteEnd = dteStart Then
                Return 0.25 '15 minutes'
            Else
                ' The 0.25 adds the last slot's own 15 minutes. Example: not working at 22:00,
                ' 22:15 and 22:30, then working at 22:45, gives 0.5 + 0.25 = 0.75 hours.
                Return CDec(dteEnd.Subtract(dteStart).TotalHours + 0.25)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ' ======================================================================================
    ' Name:     GetDiaryLine
    ' Inputs:   typWorkDiary, lTripPlanID, bFirst: True for the first line, False for the last
    ' Returns:  cls_TMS_WorkDiaryLine
    ' Abstract: Find the first or last work diary line of a trip plan
    ' ======================================================================================
    Private Shared Function GetDiaryLine(ByVal typWorkDiary As cls_TMS_WorkDiary, ByVal lTripPlanID As Long, ByVal bFirst As Boolean, ByVal typConnection As clsConnectionVars) As cls_TMS_WorkDiaryLine
        Dim i As Integer, iStart As Integer, iEnd As Integer, iStep As Integer
        Dim typTMS_WorkDiaryLine As New cls_TMS_WorkDiaryLine
        Try
            ' for the first line search forward, for last line search backwards
            If bFirst Then
                iStart = 0
                iEnd = typWorkDiary.DiaryLines.Count - 1
                iStep = 1
                ' When the diary starts working and the first line carrying any trip ID
                ' belongs to this trip, the diary's first slot is returned even if its
                ' TripPlanID is 0. Working time before the ID appears then counts toward this
                ' trip.
                If typWorkDiary.DiaryLines(0).WorkingFlag = 1 Then
                    For i = 0 To typWorkDiary.DiaryLines.Count - 1
                        If typWorkDiary.DiaryLines(i).TripPlanID > 0 Then
                            If typWorkDiary.DiaryLines(i).TripPlanID <> lTripPlanID Then
                                Exit For
                            Else
                                ' The first trip on this work diary is this trip so use first work diary line
                                Return typWorkDiary.DiaryLines(0)
                            End If
                        End If
                    Next
                End If

            Else
                iStart = typWorkDiary.DiaryLines.Count - 1
                iEnd = 0
                iStep = -1
            End If
            ' find the first matching trip plan ID
            For i = iStart To iEnd Step iStep
                ' When no line has the ID, an empty new line is returned. With no diary lines,
                ' DiaryLines(0) throws for bFirst, and the empty line is returned after the
                ' error is reported.
                If typWorkDiary.DiaryLines(i).TripPlanID = lTripPlanID Then
                    typTMS_WorkDiaryLine = typWorkDiary.DiaryLines(i)
                    Exit For
                End If
            Next i
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTMS_WorkDiaryLine
    End Function

    Public Shared Function GetSQL_Insert_TMS_WorkDiaryLine(ByVal typTMS_WorkDiaryLine As cls_TMS_WorkDiaryLine, ByVal lTimeZoneID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Dim typTMS_WorkDiaryLineLoc As cls_TMS_WorkDiaryLine
        Try

            typTMS_WorkDiaryLineLoc = typTMS_WorkDiaryLine
            'NB: please ensure the fields addedd to the insert statement are added in the same order for update statement
            sSQL = " INSERT INTO [TMS_WorkDiaryLine] "
            sSQL &= " ( "
            sSQL &= "  [WorkDiaryID] "
            sSQL &= ", [LineTime] "
            sSQL &= ", [Location] "
            sSQL &= ", [Odometer] "
            sSQL &= ", [FleetID] "
            sSQL &= ", [RegistrationNo] "
            sSQL &= ", [TripPlanID] "
            sSQL &= ", [ManifestID] "
            sSQL &= ", [Notes] "
            sSQL &= ", [WorkingFlag] "
            sSQL &= ", [BreachFlag] "
            sSQL &= ", [CompBreachFlag] "
            sSQL &= ", [RuleID] "
            sSQL &= ", [ReasonID] "
            sSQL &= ", [PreTripAnswerID] "
            sSQL &= ", [NonCompReasonID] "
            sSQL &= ", [GPSWorkingFlag] "
            sSQL &= ", [GPSLocation] "
            sSQL &= ", [GPSOdometer] "
            sSQL &= ", [ManualEditFlag] "
            sSQL &= ", [GPSLineStartTime] "
            sSQL &= ", [GPSLineEndTime] "
            sSQL &= ", [GPSLineType] "
            sSQL &= " ) "

            sSQL &= " VALUES "
            sSQL &= " ( "

            With typTMS_WorkDiaryLineLoc
                sSQL &= "  " & .WorkDiaryID
                ' LineTime is converted from the diary's local time to UTC. The GPS times
                ' below are written unconverted.
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(clsTimeZone.GetDateInUTC(.LineTime, lTimeZoneID, typConnection))
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Location)
                sSQL &= ", " & .Odometer
                sSQL &= ", " & .FleetID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.RegistrationNo)
                sSQL &= ", " & .TripPlanID
                sSQL &= ", " & .ManifestID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL &= ", " & .WorkingFlag
                sSQL &= ", " & .BreachFlag
                sSQL &= ", " & .CompBreachFlag
                sSQL &= ", " & .RuleID
                sSQL &= ", " & .ReasonID
                sSQL &= ", " & .PreTripAnswerID
                sSQL &= ", " & .NonCompReasonID
                sSQL &= ", " & .GPSWorkingFlag
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.GPSLocation)
                sSQL &= ", " & .GPSOdometer
                sSQL &= ", " & .ManualEditFlag
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.GPSLineStartTime)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.GPSLineEndTime)
                sSQL &= ", " & .GPSLineType
            End With
            sSQL &= " ) "
        Catch ex As Exception
            ' On failure the returned statement logs the failing method instead of running a
            ' partial statement. The update, delete and select builders do the same.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetSQL_Insert_TMS_WorkDiaryLine = sSQL
    End Function

    Public Shared Function GetSQL_Update_TMS_WorkDiaryLine(ByVal typTMS_WorkDiaryLine As cls_TMS_WorkDiaryLine, ByVal lTimeZoneID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Dim typTMS_WorkDiaryLineLoc As cls_TMS_WorkDiaryLine
        Try

            typTMS_WorkDiaryLineLoc = typTMS_WorkDiaryLine
            'NB: please ensure the fields addedd to the update statement are added in the same order for insert statementdd
            sSQL = " UPDATE [TMS_WorkDiaryLine] "
            sSQL &= " SET "
            With typTMS_WorkDiaryLineLoc
                sSQL &= "  [WorkDiaryID] = " & .WorkDiaryID
                sSQL &= ", [LineTime] = " & typConnection.dbcConnector.Date2SQL(clsTimeZone.GetDateInUTC(.LineTime, lTimeZoneID, typConnection))
                sSQL &= ", [Location] = " & typConnection.dbcConnector.Str2SQL(.Location)
                sSQL &= ", [Odometer] = " & .Odometer
                sSQL &= ", [FleetID] = " & .FleetID
                sSQL &= ", [RegistrationNo] = " & typConnection.dbcConnector.Str2SQL(.RegistrationNo)
                sSQL &= ", [TripPlanID] = " & .TripPlanID
                sSQL &= ", [ManifestID] = " & .ManifestID
                sSQL &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL &= ", [WorkingFlag] = " & .WorkingFlag
                sSQL &= ", [BreachFlag] = " & .BreachFlag
                sSQL &= ", [CompBreachFlag] = " & .CompBreachFlag
                sSQL &= ", [RuleID] = " & .RuleID
                sSQL &= ", [ReasonID] = " & .ReasonID
                sSQL &= ", [PreTripAnswerID] = " & .PreTripAnswerID
                sSQL &= ", [NonCompReasonID] = " & .NonCompReasonID
                sSQL &= ", [GPSWorkingFlag] = " & .GPSWorkingFlag
                sSQL &= ", [GPSLocation] = " & typConnection.dbcConnector.Str2SQL(.GPSLocation)
                sSQL &= ", [GPSOdometer] = " & .GPSOdometer
                sSQL &= ", [ManualEditFlag] = " & .ManualEditFlag
                sSQL &= ", [GPSLineStartTime] = " & typConnection.dbcConnector.Date2SQL(.GPSLineStartTime)
                sSQL &= ", [GPSLineEndTime] = " & typConnection.dbcConnector.Date2SQL(.GPSLineEndTime)
                sSQL &= ", [GPSLineType] = " & .GPSLineType

                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                ' Only the row with this ID is changed.
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetSQL_Update_TMS_WorkDiaryLine = sSQL
    End Function

    ''' <summary>
    ''' Builds a statement that removes every line of one diary.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_WorkDiaryLine(ByVal lWorkDiaryID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try

            sSQL = " DELETE [TMS_WorkDiaryLine] "
            sSQL &= " WHERE "
            sSQL &= " [WorkDiaryID] = " & lWorkDiaryID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetSQL_Delete_TMS_WorkDiaryLine = sSQL
    End Function

    Public Shared Function GetSQL_TMS_WorkDiaryLine(ByVal sCondition As String, ByVal typConnection As clsConnectionVars, Optional ByVal iTopRows As Integer = -1, Optional ByVal bDoNotConvertDates As Boolean = False) As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            ' iTopRows of 0 or less returns all matching rows.
            If iTopRows > 0 Then
                sSQL = sSQL & " TOP " & iTopRows
            End If

            sSQL &= "  [TMS_WorkDiaryLine].[ID] "
            sSQL &= ", [TMS_WorkDiaryLine].[WorkDiaryID] "
            If bDoNotConvertDates Then
                sSQL &= ", [TMS_WorkDiaryLine].[LineTime] "
            Else
                ' Stored UTC times are shown in the diary's time zone through the joins below.
                ' With bDoNotConvertDates the raw UTC value is returned and the joins are left
                ' out.
                sSQL &= ", dbo.ConvertFromUTCDate([LineTime], TMS_WorkDiary.TimeZoneID, TimeZone.Offset, TimeZone.DSTUsedFlag) AS [LineTime] "
            End If
            sSQL &= ", [TMS_WorkDiaryLine].[Location] "
            sSQL &= ", [TMS_WorkDiaryLine].[Odometer] "
            sSQL &= ", [TMS_WorkDiaryLine].[FleetID] "
            sSQL &= ", [TMS_WorkDiaryLine].[RegistrationNo] "
            sSQL &= ", [TMS_WorkDiaryLine].[TripPlanID] "
            sSQL &= ", [TMS_WorkDiaryLine].[ManifestID] "
            sSQL &= ", [TMS_WorkDiaryLine].[Notes] "
            sSQL &= ", [TMS_WorkDiaryLine].[WorkingFlag] "
            sSQL &= ", [TMS_WorkDiaryLine].[BreachFlag] "
            sSQL &= ", [TMS_WorkDiaryLine].[CompBreachFlag] "
            sSQL &= ", [TMS_WorkDiaryLine].[RuleID] "
            sSQL &= ", [TMS_WorkDiaryLine].[ReasonID] "
            sSQL &= ", [TMS_WorkDiaryLine].[PreTripAnswerID] "
            sSQL &= ", [TMS_WorkDiaryLine].[NonCompReasonID] "
            sSQL &= ", [TMS_WorkDiaryLine].[GPSWorkingFlag] "
            sSQL &= ", [TMS_WorkDiaryLine].[GPSLocation] "
            sSQL &= ", [TMS_WorkDiaryLine].[GPSOdometer] "
            sSQL &= ", [TMS_WorkDiaryLine].[ManualEditFlag] "
            sSQL &= ", [TMS_WorkDiaryLine].[GPSLineStartTime] "
            sSQL &= ", [TMS_WorkDiaryLine].[GPSLineEndTime] "
            sSQL &= ", [TMS_WorkDiaryLine].[GPSLineType] "


            sSQL = sSQL & " FROM [TMS_WorkDiaryLine] "
            If bDoNotConvertDates = False Then
                sSQL = sSQL & " LEFT JOIN TMS_WorkDiary ON TMS_WorkDiary.ID = TMS_WorkDiaryLine.WorkDiaryID "
                sSQL = sSQL & " LEFT JOIN TimeZone ON TimeZone.ID = TMS_WorkDiary.TimeZoneID "
            End If
            ' sCondition is appended as given, so it must start with WHERE or ORDER BY. It may
            ' refer to TMS_WorkDiary or TimeZone only when dates are converted.
            sSQL &= sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetSQL_TMS_WorkDiaryLine = sSQL
    End Function

    Public Shared Function GetTMS_WorkDiaryLine(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars, Optional ByVal bDoNotConvertDates As Boolean = False) As cls_TMS_WorkDiaryLine
        Dim sSQL As String = ""
        Dim typTMS_WorkDiaryLine As New cls_TMS_WorkDiaryLine
        Try

            ' Only the first row is read. When no row matches, an empty object is returned.
            sSQL = GetSQL_TMS_WorkDiaryLine(sSearchClause, typConnection, 1, bDoNotConvertDates)
            typTMS_WorkDiaryLine = Populate_TMS_WorkDiaryLine(typConnection.dbcConnector.GetDataView(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetTMS_WorkDiaryLine = typTMS_WorkDiaryLine
    End Function

    Public Shared Function GetWorkDiaryLines(ByVal lWorkDiaryID As Long, ByVal dteDiaryDate As Date, typConnection As clsConnectionVars) As DataView
        Dim sSQL As String = ""
        Dim typGridInfo As cls_SQLStatements
        Dim dvWorkDiaryLines As New DataView
        Dim dteRecordDate As Date
        Dim drwDiaryLine As DataRow
        Dim i As Integer
        Try
            sSQL = ""

            ' Populate the grid from SQL held in the database
            typGridInfo = clsGridInfo.GetSQLStatement("WHERE [Name] = 'grdWorkDiary'", typConnection)
            sSQL = typGridInfo.SQL_Statement
            ' The grid SQL is stored under the name grdWorkDiary with %WorkDiaryID% and
            ' %LangID% placeholders. ORDER BY is appended below, so the stored statement must
            ' end where that is valid.
            sSQL = sSQL.Replace("%WorkDiaryID%", lWorkDiaryID)
            ' Replacing the language id with the current language id.
            sSQL = sSQL.Replace("%LangID%", typConnection.chlHandler.Language.CurrentLanguageID)

            sSQL &= " ORDER BY LineTime "

            dvWorkDiaryLines = typConnection.dbcConnector.GetDataView(sSQL)
            If dvWorkDiaryLines Is Nothing OrElse dvWorkDiaryLines.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
            dteRecordDate = dteDiaryDate.Date
            If dvWorkDiaryLines.Count = 0 Then
                Call gcmlFunction.SetDefault(dvWorkDiaryLines.Table.DataSet, "")
                ' Set after SetDefault so the generated rows get -1.
                dvWorkDiaryLines.Table.Columns("GPSWorkingFlag").DefaultValue = -1
                ' need to add 96 records to populate drivers working times 7.30am to 7.30am etc.
                For i = 0 To 95
                    ' 96 rows of 15 minutes cover 24 hours, starting at midnight of
                    ' dteDiaryDate: 00:00 to 23:45.
                    drwDiaryLine = dvWorkDiaryLines.Table.NewRow
                    drwDiaryLine("LineTime") = dteRecordDate
                    dvWorkDiaryLines.Table.Rows.Add(drwDiaryLine)
                    dteRecordDate = dteRecordDate.AddMinutes(15)
                Next
            Else
                Call gcmlFunction.SetDefault(dvWorkDiaryLines.Table.DataSet, "")
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetWorkDiaryLines = dvWorkDiaryLines
    End Function


    ' ======================================================================================
    ' Name:     GetSQL_RollbackTripPlanActuals
    ' Inputs:   typWorkDiary: clsWorkDiary; typConnection: clsConnectionVars
    ' Returns:  String
    ' Abstract: Get SQL to rollback trip plan actuals for the original date and time zone
    ' ======================================================================================
    Friend Shared Function GetSQL_RollbackTripPlanActuals(ByVal typWorkDiary As cls_TMS_WorkDiary, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = "DELETE FROM TMS_TripPlanActLine "
            ' The original date and time zone are used so that a changed date or zone removes
            ' the actuals saved for the old day. The range runs from 00:00:00 to 23:59:59 of
            ' that local day, converted to UTC.
            sSQL &= " WHERE TMS_TripPlanActLine.LineTime >= " & typConnection.dbcConnector.Date2SQL(clsTimeZone.GetDateInUTC(typWorkDiary._OrigDiaryDate, typWorkDiary._OrigTimeZoneID, typConnection)) & vbNewLine
            'Changed code so that the sSQL condition for datetime field comparison is DB Independent as opposed to Native (SQL Server) only predicate.(Version :- 3.57.040)
            With typWorkDiary
                sSQL &= " AND TMS_TripPlanActLine.LineTime <= " & typConnection.dbcConnector.Date2SQL(clsTimeZone.GetDateInUTC(New Date(._OrigDiaryDate.Year, ._OrigDiaryDate.Month, ._OrigDiaryDate.Day, 23, 59, 59), typWorkDiary._OrigTimeZoneID, typConnection)) & vbNewLine
            End With
            ' The subquery reads the lines as stored, before this save rewrites them.
            sSQL &= " AND TripPlanID IN (SELECT DISTINCT TripPlanID FROM TMS_WorkDiaryLine WHERE WorkDiaryID = " & typWorkDiary.ID & ")" & vbNewLine
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function


End Class
