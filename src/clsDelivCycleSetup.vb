''' <summary>
''' Reads and writes TMS_DelivCycleSetup records and builds the example delivery schedule from
''' them.
''' </summary>
Public Class clsDelivCycleSetup

#Region "Populate Function"
    ''' <summary>
    ''' Maps one DataSet row to a cls_TMS_DelivCycleSetup. StartDate and LastUpdated are the
    ''' only columns checked for DBNull. A null in any other column throws, and the error is
    ''' reported through Err_Handler.
    ''' </summary>
    Public Shared Function Populate_TMS_DelivCycleSetup(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_DelivCycleSetup
        Dim typTMS_DelivCycleSetup As New cls_TMS_DelivCycleSetup
        Try
            ' The result is three-way. True leaves a blank object, False reads the row, and
            ' anything else reports the connector's error.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.True
                    'No data
                Case DBConnector.TrueFalseErrorType.False
                    ' Reads only the single row at lRow. CInt throws for values beyond the
                    ' Integer range, and the Catch below handles that.
                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        typTMS_DelivCycleSetup.ID = CLng(.Item("ID"))
                        ' A null StartDate leaves the default Date, whose Year is 1.
                        ' GetExampleSchedule treats that as "not set".
                        If Not IsDBNull(.Item("StartDate")) Then typTMS_DelivCycleSetup.StartDate = CDate(.Item("StartDate"))
                        typTMS_DelivCycleSetup.NumCycleWeeks = CInt(.Item("NumCycleWeeks"))
                        typTMS_DelivCycleSetup.Monday_Valid = CType(.Item("Monday_Valid"), DBConnector.YesNoType)
                        typTMS_DelivCycleSetup.Tuesday_Valid = CType(.Item("Tuesday_Valid"), DBConnector.YesNoType)
                        typTMS_DelivCycleSetup.Wednesday_Valid = CType(.Item("Wednesday_Valid"), DBConnector.YesNoType)
                        typTMS_DelivCycleSetup.Thursday_Valid = CType(.Item("Thursday_Valid"), DBConnector.YesNoType)
                        typTMS_DelivCycleSetup.Friday_valid = CType(.Item("Friday_valid"), DBConnector.YesNoType)
                        typTMS_DelivCycleSetup.Saturday_valid = CType(.Item("Saturday_valid"), DBConnector.YesNoType)
                        typTMS_DelivCycleSetup.Sunday_valid = CType(.Item("Sunday_valid"), DBConnector.YesNoType)
                        If Not IsDBNull(.Item("LastUpdated")) Then typTMS_DelivCycleSetup.LastUpdated = CDate(.Item("LastUpdated"))
                        typTMS_DelivCycleSetup.LastUserID = CLng(.Item("LastUserID"))

                    End With
                Case Else
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' An object is always returned. It is blank when there are no rows, and may be only
        ' partly filled if a cast failed part way through.
        Return typTMS_DelivCycleSetup
    End Function
#End Region

#Region "Update Functions"
    ''' <summary>
    ''' Returns True only when the statement ran. Failures are reported through Err_Handler, not
    ''' thrown.
    ''' </summary>
    Public Shared Function UpdateTMS_DelivCycleSetup(ByVal typTMS_DelivCycleSetup As cls_TMS_DelivCycleSetup, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_Update_TMS_DelivCycleSetup(typTMS_DelivCycleSetup, typConnection)

            bResult = typConnection.dbcConnector.ExecSQL(strSQL)

            If Not bResult Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function
#End Region

#Region "Insert Functions"
    ''' <summary>
    ''' Returns True only when the statement ran. Failures are reported through Err_Handler, not
    ''' thrown.
    ''' </summary>
    Public Shared Function InsertTMS_DelivCycleSetup(ByVal typTMS_DelivCycleSetup As cls_TMS_DelivCycleSetup, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_Insert_TMS_DelivCycleSetup(typTMS_DelivCycleSetup, typConnection)

            bResult = typConnection.dbcConnector.ExecSQL(strSQL)

            ' ID is taken from Identity() only after a successful insert. On failure the
            ' object keeps its previous ID.
            If bResult = True Then typTMS_DelivCycleSetup.ID = typConnection.dbcConnector.Identity()
            If Not bResult Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function
#End Region


#Region "Get SQL Insert Functions"
    '------------------------------------------------------------
    'GetSQL_Insert_<table>
    'Purpose :	Returns SQL to insert a <table> record
    'Inputs :	Class
    'Returns :	SQL String
    '------------------------------------------------------------
    Public Shared Function GetSQL_Insert_TMS_DelivCycleSetup(ByVal typTMS_DelivCycleSetup As cls_TMS_DelivCycleSetup, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Insert_TMS_DelivCycleSetup = ""
        Try
            With typTMS_DelivCycleSetup
                GetSQL_Insert_TMS_DelivCycleSetup = " INSERT INTO [TMS_DelivCycleSetup] "
                GetSQL_Insert_TMS_DelivCycleSetup &= " ( "
                GetSQL_Insert_TMS_DelivCycleSetup &= "  [StartDate] "
                GetSQL_Insert_TMS_DelivCycleSetup &= ", [NumCycleWeeks] "
                GetSQL_Insert_TMS_DelivCycleSetup &= ", [Monday_Valid] "
                GetSQL_Insert_TMS_DelivCycleSetup &= ", [Tuesday_Valid] "
                GetSQL_Insert_TMS_DelivCycleSetup &= ", [Wednesday_Valid] "
                GetSQL_Insert_TMS_DelivCycleSetup &= ", [Thursday_Valid] "
                GetSQL_Insert_TMS_DelivCycleSetup &= ", [Friday_valid] "
                GetSQL_Insert_TMS_DelivCycleSetup &= ", [Saturday_valid] "
                GetSQL_Insert_TMS_DelivCycleSetup &= ", [Sunday_valid] "
                GetSQL_Insert_TMS_DelivCycleSetup &= ", [LastUpdated] "
                GetSQL_Insert_TMS_DelivCycleSetup &= ", [LastUserID] "
                GetSQL_Insert_TMS_DelivCycleSetup &= " ) "
                GetSQL_Insert_TMS_DelivCycleSetup &= " VALUES "
                GetSQL_Insert_TMS_DelivCycleSetup &= " ( "
                GetSQL_Insert_TMS_DelivCycleSetup &= "  " & typConnection.dbcConnector.Date2SQL(.StartDate)
                GetSQL_Insert_TMS_DelivCycleSetup &= ", " & .NumCycleWeeks
                ' Concatenating the YesNoType enum writes its underlying number into the SQL.
                GetSQL_Insert_TMS_DelivCycleSetup &= ", " & .Monday_Valid
                GetSQL_Insert_TMS_DelivCycleSetup &= ", " & .Tuesday_Valid
                GetSQL_Insert_TMS_DelivCycleSetup &= ", " & .Wednesday_Valid
                GetSQL_Insert_TMS_DelivCycleSetup &= ", " & .Thursday_Valid
                GetSQL_Insert_TMS_DelivCycleSetup &= ", " & .Friday_valid
                GetSQL_Insert_TMS_DelivCycleSetup &= ", " & .Saturday_valid
                GetSQL_Insert_TMS_DelivCycleSetup &= ", " & .Sunday_valid
                ' The server sets the timestamp, and the user comes from the handler, so the
                ' object's LastUpdated and LastUserID are not written.
                GetSQL_Insert_TMS_DelivCycleSetup &= ", getdate() "
                GetSQL_Insert_TMS_DelivCycleSetup &= ", " & typConnection.chlHandler.UserID
                GetSQL_Insert_TMS_DelivCycleSetup &= " ) "
            End With

        Catch ex As Exception
            ' On error this returns a logging call in place of partial SQL, so a caller that
            ' runs the result executes LogCriticalError instead.
            GetSQL_Insert_TMS_DelivCycleSetup = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

#Region "Get SQL Update Functions"

    '------------------------------------------------------------
    'GetSQL_Update_<Table>
    'Purpose :	Returns SQL to update a <table> record
    'Inputs :	Class
    'Returns :	SQL String
    '------------------------------------------------------------
    Public Shared Function GetSQL_Update_TMS_DelivCycleSetup(ByVal typTMS_DelivCycleSetup As cls_TMS_DelivCycleSetup, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Update_TMS_DelivCycleSetup = ""
        Try
            With typTMS_DelivCycleSetup
                GetSQL_Update_TMS_DelivCycleSetup = " UPDATE [TMS_DelivCycleSetup] "
                GetSQL_Update_TMS_DelivCycleSetup &= " SET "
                GetSQL_Update_TMS_DelivCycleSetup &= "  [StartDate] = " & typConnection.dbcConnector.Date2SQL(.StartDate)
                GetSQL_Update_TMS_DelivCycleSetup &= ", [NumCycleWeeks] = " & .NumCycleWeeks
                GetSQL_Update_TMS_DelivCycleSetup &= ", [Monday_Valid] = " & .Monday_Valid
                GetSQL_Update_TMS_DelivCycleSetup &= ", [Tuesday_Valid] = " & .Tuesday_Valid
                GetSQL_Update_TMS_DelivCycleSetup &= ", [Wednesday_Valid] = " & .Wednesday_Valid
                GetSQL_Update_TMS_DelivCycleSetup &= ", [Thursday_Valid] = " & .Thursday_Valid
                GetSQL_Update_TMS_DelivCycleSetup &= ", [Friday_valid] = " & .Friday_valid
                GetSQL_Update_TMS_DelivCycleSetup &= ", [Saturday_valid] = " & .Saturday_valid
                GetSQL_Update_TMS_DelivCycleSetup &= ", [Sunday_valid] = " & .Sunday_valid
                ' The server sets the timestamp, and the user comes from the handler, so the
                ' object's LastUpdated and LastUserID are not written.
                GetSQL_Update_TMS_DelivCycleSetup &= ", [LastUpdated] = getdate() "
                GetSQL_Update_TMS_DelivCycleSetup &= ", [LastUserID] = " & typConnection.chlHandler.UserID
                GetSQL_Update_TMS_DelivCycleSetup &= " WHERE "
                GetSQL_Update_TMS_DelivCycleSetup &= " [ID] "
                GetSQL_Update_TMS_DelivCycleSetup &= " = "
                ' The row is matched by ID alone, so the object must carry the ID that
                ' Populate or the insert set.
                GetSQL_Update_TMS_DelivCycleSetup &= .ID
            End With

        Catch ex As Exception
            ' On error this returns a logging call in place of partial SQL, so a caller that
            ' runs the result executes LogCriticalError instead.
            GetSQL_Update_TMS_DelivCycleSetup = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#Region "Get SQL Delete Functions"
    ''' <summary>
    ''' Only builds the SQL. The caller has to run it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_DelivCycleSetup(ByVal typTMS_DelivCycleSetup As cls_TMS_DelivCycleSetup, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Delete_TMS_DelivCycleSetup = ""
        Try
            GetSQL_Delete_TMS_DelivCycleSetup = " DELETE [TMS_DelivCycleSetup] "
            GetSQL_Delete_TMS_DelivCycleSetup &= " WHERE "
            GetSQL_Delete_TMS_DelivCycleSetup &= " [ID] = " & typTMS_DelivCycleSetup.ID
        Catch ex As Exception
            ' On error this returns a logging call in place of partial SQL, so a caller that
            ' runs the result executes LogCriticalError instead.
            GetSQL_Delete_TMS_DelivCycleSetup = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

#Region "Get SQL Select Functions"

    Public Shared Function GetSQL_TMS_DelivCycleSetup(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String
        GetSQL_TMS_DelivCycleSetup = ""
        Try
            GetSQL_TMS_DelivCycleSetup = " SELECT "
            GetSQL_TMS_DelivCycleSetup &= "  [ID] "
            GetSQL_TMS_DelivCycleSetup &= ", [StartDate] "
            GetSQL_TMS_DelivCycleSetup &= ", [NumCycleWeeks] "
            GetSQL_TMS_DelivCycleSetup &= ", [Monday_Valid] "
            GetSQL_TMS_DelivCycleSetup &= ", [Tuesday_Valid] "
            GetSQL_TMS_DelivCycleSetup &= ", [Wednesday_Valid] "
            GetSQL_TMS_DelivCycleSetup &= ", [Thursday_Valid] "
            GetSQL_TMS_DelivCycleSetup &= ", [Friday_valid] "
            GetSQL_TMS_DelivCycleSetup &= ", [Saturday_valid] "
            GetSQL_TMS_DelivCycleSetup &= ", [Sunday_valid] "
            GetSQL_TMS_DelivCycleSetup &= ", [LastUpdated] "
            GetSQL_TMS_DelivCycleSetup &= ", [LastUserID] "
            GetSQL_TMS_DelivCycleSetup &= " FROM [TMS_DelivCycleSetup] "
            ' The condition is appended as given, so it must start with a space and its own
            ' WHERE or ORDER BY. An empty string selects every row.
            GetSQL_TMS_DelivCycleSetup &= sCondition

        Catch ex As Exception
            ' On error this returns a logging call in place of partial SQL, so a caller that
            ' runs the result executes LogCriticalError instead.
            GetSQL_TMS_DelivCycleSetup = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Only the first returned row is used. With no match, a blank object comes back.
    ''' </summary>
    Public Shared Function GetTMS_DelivCycleSetup(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As cls_TMS_DelivCycleSetup
        Dim typDelivCycleSetup As New cls_TMS_DelivCycleSetup
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_TMS_DelivCycleSetup(sCondition, typConnection)
            typDelivCycleSetup = Populate_TMS_DelivCycleSetup(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typDelivCycleSetup
    End Function

#End Region

#Region "Get Functions"

    ''' <summary>
    ''' Builds a view holding one row for each valid weekday from today through one full cycle.
    ''' Each row has the day name, its sequence number and its offset in the cycle. On error the
    ''' view built so far is returned, or Nothing if the error came before the view was created.
    ''' </summary>
    Public Shared Function GetExampleSchedule(ByVal typDelivCycleSetup As cls_TMS_DelivCycleSetup, ByVal typConnection As clsConnectionVars) As DataView
        GetExampleSchedule = Nothing
        Try
            Dim iMaxSeqNo As Integer
            Dim dtTable As New DataTable("Table")
            dtTable.Columns.Add("DayName", GetType(String))
            dtTable.Columns.Add("SequenceNo", GetType(String))
            dtTable.Columns.Add("ExampleDate", GetType(DateTime))
            dtTable.Columns.Add("OffsetDays", GetType(Integer)) 'This is a lookup tool to quickly find the NEXT date with the same sequence number. Start day = 0, add 1 each day, if >= cycle days then minus cycle days. See frmDeliveryScheduleSetup CreateCycleDateList function

            ' The view is created before the guard below, so an early exit returns an empty
            ' view rather than Nothing.
            GetExampleSchedule = New DataView(dtTable)

            'If the start date is in the future, or start date is not set, or the number of weeks isn't set, then don't bother generating this list.
            If typDelivCycleSetup.StartDate.Date > Today OrElse typDelivCycleSetup.StartDate.Year = 1 OrElse typDelivCycleSetup.NumCycleWeeks = 0 Then Exit Function

            'Calculate the numberic order of days based on today. This uses modulus to figure out where in th cycle we are and what the sequence number should be in the cycle based on that and the start date and number of weeks.
            Dim iNumDaysInCycle As Integer = typDelivCycleSetup.NumCycleWeeks * 7 '7 days in a week
            ' Whole days since the start, wrapped to the cycle length, give how far into the
            ' current cycle today is. Example: a 6 week cycle is 42 days, so 100 days after
            ' the start gives 100 Mod 42 = 16. The guard above keeps the divisor above zero
            ' and the day count at zero or more.
            Dim iRemainder As Integer = (Today.Subtract(typDelivCycleSetup.StartDate).Days Mod iNumDaysInCycle)

            'For instance, if cycle is 6 weeks, that's 42 but the first date is today. (42 is the iNumDaysInCycle)
            'This calculates the remainder between the number of days since the start date, showing you how far along
            'you are in the cycle, what we do with that number show's the sequence number (getting the starting sequence number might be a little tricky, we have a function for that)
            'The sequence number changes each day based on the remainder. This shows you the NEXT date for each sequence no and gives you the offset of the sequence no compared to today, which is another tool
            'to quickly find the next occurence of a sequence no.

            'Example: Start 3/13/2023 - 6 weeks, today's date = 4/21/2023. (remainder between 3/13/2023 and 4/21/2023 is 39 / 42). Valid days are only the set days of the week.

            'From the example we can see how far along we already are in the cycle (above)
            'Now we need the maximum number of sequences since sequences are only valid if the matching days of the week are set, meaning if the first day of the cycle is sequence #1, that's the start date, but it might not be a monday for instance.
            'If monday is invalid, then numbering is altered. 6 weeks * weekdays only, would be 30 dates, or sequence numbers.
            'Meat and produce may need every day, but frozens may only have Monday and Friday, so it depends.

            'Anyway, we now have to figure out the starting sequence number for the cycle. 
            'From the example earlier, today's sequence number may not be 39. In fact, it will likely be less, because not all weekdays are valid.
            Dim iTodaysSeqNo As Integer = GetStartingSequenceNo(typDelivCycleSetup, iNumDaysInCycle, iRemainder, iMaxSeqNo, typConnection)
            iTodaysSeqNo -= 1 'Need to subtract 1 because when we start the loop coming up next, we increment.

            'Take today's sequence number and today's date.
            'Crawl through the list. After the maximum sequence number is reached, numbering starts again at 1.
            Dim dtmDate As Date = Today
            Dim drNew As DataRow
            Dim bAdd As Boolean
            Dim iDayOfYearOffset As Integer = iRemainder 'Each date has an offset value which indicates where in the cycle it falls relative to the start date, wrapping at the number of days in the cycle.
            ' Runs exactly one cycle's worth of days from today, so each day position in the
            ' cycle is listed at most once. Only valid weekdays get a row.
            For i As Integer = 0 To iNumDaysInCycle - 1
                bAdd = False
                Select Case dtmDate.DayOfWeek
                    Case DayOfWeek.Monday
                        If typDelivCycleSetup.Monday_Valid = DBConnector.YesNoType.Yes Then bAdd = True
                    Case DayOfWeek.Tuesday
                        If typDelivCycleSetup.Tuesday_Valid = DBConnector.YesNoType.Yes Then bAdd = True
                    Case DayOfWeek.Wednesday
                        If typDelivCycleSetup.Wednesday_Valid = DBConnector.YesNoType.Yes Then bAdd = True
                    Case DayOfWeek.Thursday
                        If typDelivCycleSetup.Thursday_Valid = DBConnector.YesNoType.Yes Then bAdd = True
                    Case DayOfWeek.Friday
                        If typDelivCycleSetup.Friday_valid = DBConnector.YesNoType.Yes Then bAdd = True
                    Case DayOfWeek.Saturday
                        If typDelivCycleSetup.Saturday_valid = DBConnector.YesNoType.Yes Then bAdd = True
                    Case DayOfWeek.Sunday
                        If typDelivCycleSetup.Sunday_valid = DBConnector.YesNoType.Yes Then bAdd = True
                End Select

                If bAdd Then
                    iTodaysSeqNo += 1
                    ' After the last number in the cycle, numbering starts again at 1.
                    ' Example: with a maximum of 30, the day after 30 is 1.
                    If iTodaysSeqNo > iMaxSeqNo Then iTodaysSeqNo = 1
                    drNew = dtTable.NewRow
                    drNew("ExampleDate") = dtmDate
                    ' Stored as text. Padding to two digits keeps text sorting in numeric
                    ' order as long as the maximum stays at 99 or below.
                    drNew("SequenceNo") = iTodaysSeqNo.ToString("00")
                    drNew("DayName") = typConnection.mlpProcessor.FormatDate(dtmDate, "DATE_DayOnly")
                    ' Example: a remainder of 39 in a 42 day cycle gives today 39, then 40,
                    ' 41, and then 0 on the fourth day.
                    drNew("OffsetDays") = iDayOfYearOffset
                    dtTable.Rows.Add(drNew)
                End If

                dtmDate = dtmDate.AddDays(1)
                iDayOfYearOffset += 1
                ' Wraps on the same cycle length used for iRemainder, so offsets stay between
                ' 0 and iNumDaysInCycle - 1.
                If iDayOfYearOffset >= iNumDaysInCycle Then iDayOfYearOffset = 0

            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Counts every valid weekday in one full cycle, starting from the cycle's first day, and
    ''' returns the number that today, or the next valid day after it, gets in that count. The
    ''' total count comes back through iMaxSeqNo, which the caller uses as the wrap point. If
    ''' the loop never reaches today, the default of 1 is returned.
    ''' </summary>
    Private Shared Function GetStartingSequenceNo(ByVal typDelivCycleSetup As cls_TMS_DelivCycleSetup, ByVal iNumDaysInCycle As Integer, ByVal iRemainder As Integer, ByRef iMaxSeqNo As Integer, ByVal typConnection As clsConnectionVars) As Integer
        GetStartingSequenceNo = 1
        Try
            'Going back by the remainder gives the first date of the current cycle, whose sequence number is 1.
            'Then we count forward through the cycle, skipping any days that are not deliverable.

            Dim bUseInCycle As Boolean
            Dim iSeqNo As Integer = 0
            ' Going back by the remainder lands on the first day of the current cycle, which
            ' is the same weekday as StartDate.
            Dim dtmDate As Date = Today.AddDays(iRemainder * -1)

            'Count to the number of days in the setup which gives us the ending sequence number, the maximum to cycle through. Also assigns the starting sequence number by the offset.
            For i As Integer = 0 To iNumDaysInCycle - 1
                bUseInCycle = False
                Select Case dtmDate.DayOfWeek
                    Case DayOfWeek.Monday
                        If typDelivCycleSetup.Monday_Valid = DBConnector.YesNoType.Yes Then bUseInCycle = True
                    Case DayOfWeek.Tuesday
                        If typDelivCycleSetup.Tuesday_Valid = DBConnector.YesNoType.Yes Then bUseInCycle = True
                    Case DayOfWeek.Wednesday
                        If typDelivCycleSetup.Wednesday_Valid = DBConnector.YesNoType.Yes Then bUseInCycle = True
                    Case DayOfWeek.Thursday
                        If typDelivCycleSetup.Thursday_Valid = DBConnector.YesNoType.Yes Then bUseInCycle = True
                    Case DayOfWeek.Friday
                        If typDelivCycleSetup.Friday_valid = DBConnector.YesNoType.Yes Then bUseInCycle = True
                    Case DayOfWeek.Saturday
                        If typDelivCycleSetup.Saturday_valid = DBConnector.YesNoType.Yes Then bUseInCycle = True
                    Case DayOfWeek.Sunday
                        If typDelivCycleSetup.Sunday_valid = DBConnector.YesNoType.Yes Then bUseInCycle = True
                End Select

                ' Both dates come from Today plus whole days, so both are at midnight and
                ' the exact equality can match.
                If dtmDate = Today Then GetStartingSequenceNo = iSeqNo + 1
                If bUseInCycle Then
                    iSeqNo += 1
                End If

                dtmDate = dtmDate.AddDays(1)
            Next
            ' This is the highest sequence number. Example: 6 weeks with only Monday and
            ' Friday valid gives 12. With every weekday invalid it is 0, and the caller then
            ' adds no rows.
            iMaxSeqNo = iSeqNo

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

End Class
