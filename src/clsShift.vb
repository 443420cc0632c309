' Reads, writes and reasons about shift records in the Shift table. SQL is built as plain text by
' the GetSQL_ functions and run through the connector held in typConnection. Every read path that
' uses GetSQL_Shift turns its rows into cls_Shift objects through Populate_Shift. The scheduling
' helpers then work on those objects: day-of-week tests feed time-of-day tests,
' SetShiftActualStartFinishTimes pins a shift's clock times to real dates, and
' GetShiftFromDateTime scans the active shifts for those covering a moment. Each function catches
' its own exceptions, reports them through an Err_Handler and returns a default or partly built
' result instead of throwing.
Imports System.ComponentModel
Imports System.Data.SqlClient

Imports ICS
Imports DBConnector
Imports CentralHandlerLibrary
Imports AdvancedTextBox
Imports CommonLibrary


''' <summary>
''' Implements iGetDetails so AdvancedTextBox controls can look up a shift by ID, code or name.
''' GetDetails is the only instance member; every other member is Shared and takes its connection
''' and handler from typConnection.
''' </summary>
Public Class clsShift
    Implements iGetDetails

#Region "DB Get structs"

    ''' <summary>
    ''' Builds one cls_Shift from row lRow of the first table in dtsDataset, reading columns by
    ''' name. The SELECT in GetSQL_Shift must therefore include every column read here. An empty
    ''' dataset gives back a new, unfilled cls_Shift. A query error is reported and also gives back
    ''' the unfilled object, so callers cannot rely on an exception to spot failure.
    ''' </summary>
    Public Shared Function Populate_Shift(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_Shift
        Dim typShift As New cls_Shift

        Try
            ' DatasetIsEmpty reports three states: Error when the query failed, True when no rows
            ' came back, and False when there is data to read.
            Dim eExistsInDB As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            Select Case (eExistsInDB)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case TrueFalseErrorType.True
                    ' do nothing

                Case TrueFalseErrorType.False
                    ' lRow is zero-based and is not checked against the row count. An index past
                    ' the end throws, the Catch reports it, and the object is returned with
                    ' whatever was filled before the throw.
                    With dtsDataset.Tables(0).Rows(lRow)
                        typShift.ID = .Item("ID")
                        typShift.Code = .Item("Code").ToString
                        typShift.Name = .Item("Name").ToString

                        ' Only the four date columns are tested for DBNull before conversion. A
                        ' NULL StartTime or EndTime leaves the property at the value a new
                        ' cls_Shift starts with.
                        If Not IsDBNull(.Item("StartTime")) Then
                            typShift.StartTime = CDate(.Item("StartTime"))
                        End If

                        If Not IsDBNull(.Item("EndTime")) Then
                            typShift.EndTime = CDate(.Item("EndTime"))
                        End If

                        typShift.BreakMinutes = .Item("BreakMinutes")
                        typShift.OverallHours = .Item("OverallHours")
                        typShift.ReportingDateAdjust = .Item("ReportingDateAdjust")
                        typShift.SpanMidnightFlag = .Item("SpanMidnightFlag")
                        typShift.MondayFlag = .Item("MondayFlag")
                        typShift.TuesdayFlag = .Item("TuesdayFlag")
                        typShift.WednesdayFlag = .Item("WednesdayFlag")
                        typShift.ThursdayFlag = .Item("ThursdayFlag")
                        typShift.FridayFlag = .Item("FridayFlag")
                        typShift.SaturdayFlag = .Item("SaturdayFlag")
                        typShift.SundayFlag = .Item("SundayFlag")
                        typShift.Active = .Item("Active")


                        ' Both audit IDs are read back here, but GetSQL_Update_Shift writes only
                        ' LastUserID; EnteredByID keeps the value given at insert.
                        typShift.EnteredByID = .Item("EnteredByID")
                        If Not IsDBNull(.Item("EnteredDate")) Then
                            typShift.EnteredDate = CDate(.Item("EnteredDate"))
                        End If

                        typShift.LastUserID = .Item("LastUserID")

                        If Not IsDBNull(.Item("LastUpdated")) Then
                            typShift.LastUpdated = CDate(.Item("LastUpdated"))
                        End If

                        typShift.AutoScheduleMinutes = .Item("AutoScheduleMinutes")

                        typShift.DailyOverheadPerc = .Item("DailyOverheadPerc")

                        typShift.MealBreakDuration = .Item("MealBreakDuration")
                        typShift.MealBreakAppliesAfter = .Item("MealBreakAppliesAfter")
                        typShift.MealBreakIsAdded = .Item("MealBreakIsAdded")

                        typShift.RDOBankDuration = .Item("RDOBankDuration")
                        typShift.RDOBankAppliesAfter = .Item("RDOBankAppliesAfter")
                        typShift.RDOBankIsAdded = .Item("RDOBankIsAdded")

                        typShift.BreakForfeitDuration = .Item("BreakForfeitDuration")
                        typShift.BreakForfeitAppliesAfter = .Item("BreakForfeitAppliesAfter")
                        typShift.BreakForfeitIsAdded = .Item("BreakForfeitIsAdded")

                    End With
            End Select

            ' Runs after the Select for the empty and error cases as well, not only after a row
            ' was read. An exception anywhere above skips it.
            typShift.PopulateReportingDays(typConnection)

        Catch
            ' This Catch declares no exception variable, so the exception comes from VB's Err
            ' object instead.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Err.GetException, MsgBoxStyle.Critical)
        End Try

        Return typShift
    End Function

#End Region

#Region "DB Write Methods"

    ' Check record is valid to insert to database
    Public Shared Function IsExist_Shift(ByVal sCode As String, ByVal lExceptID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        ' Looks for any other shift using the same code. lExceptID excludes the record being
        ' edited so that it does not match itself. For a new record, pass an ID that no row has.
        ' Example: editing shift 5 with code 'N' returns True only if a shift other than 5 already
        ' uses 'N'.
        Try
            Dim sSQL As String = ""
            sSQL = "SELECT TOP 1 ID FROM Shift WHERE Code = " _
                   & typConnection.dbcConnector.Str2SQL(sCode)
            sSQL &= " AND ID <> " & lExceptID

            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            ' A row found means the code is taken (True); no row means it is free (False).
            Select Case (typConnection.dbcConnector.DatasetIsEmpty(dtsDataset))
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case TrueFalseErrorType.False
                    Return True        ' record exists

                Case TrueFalseErrorType.True
                    Return False       ' record does not exist

            End Select

        Catch Err As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Err, MsgBoxStyle.Critical)
        End Try
        ' Reached after a query error or a caught exception. Both count as the code being taken,
        ' so a failed check never reports a code as free.
        Return True
    End Function
    ''' <summary>
    ''' Reports whether any batch card plan row refers to this shift. It builds a WHERE clause on
    ''' ShiftID and passes it to clsBatchCardPlan.ExistFML_BatchCardPlan. Any exception is reported,
    ''' and the answer then stays False.
    ''' </summary>
    Public Shared Function ExistShiftInSchedules(ByVal lShiftID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bExists As Boolean = False
        Try
            Dim sWhere As String

            sWhere = " WHERE [ShiftID] = " & lShiftID.ToString

            If clsBatchCardPlan.ExistFML_BatchCardPlan(sWhere, typConnection, 0, 0, 0, 0, 1) Then
                bExists = True
            End If
        Catch Err As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Err, MsgBoxStyle.Critical)
        End Try
        Return bExists
    End Function

    ' Update record in database, asking first if the shift is used in schedules
    Public Shared Function UpdateShift(ByVal typShift As cls_Shift, ByVal typConnection As clsConnectionVars) As Boolean
        ' Returns True only when the UPDATE statement executes successfully.
        Dim bSuccessful As Boolean = False
        Try
            Dim sSQL As String = ""

            ' A shift referenced by schedules needs the user's consent first, asked with message
            ' clsShift_1 and the shift's name. Answering No returns False before any SQL runs and
            ' without an error report. Only a failed execution is passed to Err_Handler.
            If ExistShiftInSchedules(typShift.ID, typConnection) Then
                If typConnection.chlHandler.MLMsg_Handler("clsShift_1", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, typShift.Name) = MsgBoxResult.No Then
                    Return False
                End If
            End If

            sSQL = GetSQL_Update_Shift(typShift, typConnection)

            ' ExecSQL returns False on failure; the connector keeps the exception, and
            ' GetErrorException hands it to the handler below.
            bSuccessful = typConnection.dbcConnector.ExecSQL(sSQL)

            If Not bSuccessful Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch Err As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Err, MsgBoxStyle.Critical)
        End Try
        Return bSuccessful
    End Function

    ' Insert record into database
    Public Shared Function InsertShift(ByVal typShift As cls_Shift, ByVal typConnection As clsConnectionVars) As Boolean
        ' Writes typShift as a new row. No duplicate-code test is made here; IsExist_Shift is the
        ' code check in this class. Returns True only when ExecSQL succeeds.
        Dim bSuccessful As Boolean = False
        Try
            Dim sSQL As String = ""
            ' If the builder failed, sSQL holds the LogCriticalError call, and that call is what
            ' gets executed.
            sSQL = GetSQL_Insert_Shift(typShift, typConnection)

            bSuccessful = typConnection.dbcConnector.ExecSQL(sSQL)

            If Not bSuccessful Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch Err As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Err, MsgBoxStyle.Critical)
        End Try
        Return bSuccessful
    End Function

    ' Insert record into database
    Public Shared Function GetSQL_Insert_Shift(ByVal typShift As cls_Shift, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            ' The column list and the VALUES list are matched by position, with 31 entries each in
            ' the same order. A column added or moved in one list must be added or moved at the
            ' same place in the other. ID appears in neither list, so no ID value is written.
            With typShift
                sSQL = " INSERT INTO [Shift] "
                sSQL &= " ( "
                sSQL &= "  [Code] "
                sSQL &= ", [Name] "
                sSQL &= ", [StartTime] "
                sSQL &= ", [EndTime] "
                sSQL &= ", [BreakMinutes] "
                sSQL &= ", [OverallHours] "
                sSQL &= ", [ReportingDateAdjust] "
                sSQL &= ", [SpanMidnightFlag] "
                sSQL &= ", [MondayFlag] "
                sSQL &= ", [TuesdayFlag] "
                sSQL &= ", [WednesdayFlag] "
                sSQL &= ", [ThursdayFlag] "
                sSQL &= ", [FridayFlag] "
                sSQL &= ", [SaturdayFlag] "
                sSQL &= ", [SundayFlag] "
                sSQL &= ", [Active] "
                sSQL &= ", [EnteredByID] "
                sSQL &= ", [EnteredDate] "
                sSQL &= ", [LastUserID] "
                sSQL &= ", [LastUpdated] "
                sSQL &= ", [AutoScheduleMinutes] "
                sSQL &= ", [DailyOverheadPerc] "
                sSQL &= ", [MealBreakDuration] "
                sSQL &= ", [MealBreakAppliesAfter] "
                sSQL &= ", [MealBreakIsAdded] "
                sSQL &= ", [RDOBankDuration] "
                sSQL &= ", [RDOBankAppliesAfter] "
                sSQL &= ", [RDOBankIsAdded] "
                sSQL &= ", [BreakForfeitDuration] "
                sSQL &= ", [BreakForfeitAppliesAfter] "
                sSQL &= ", [BreakForfeitIsAdded] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "

                ' Text goes through Str2SQL and times through Date2SQL for quoting and formatting.
                ' Every other value is concatenated as its string form, with no quoting.
                sSQL &= "  " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.StartTime)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.EndTime)
                sSQL &= ", " & .BreakMinutes
                sSQL &= ", " & .OverallHours
                sSQL &= ", " & .ReportingDateAdjust
                sSQL &= ", " & .SpanMidnightFlag
                sSQL &= ", " & .MondayFlag
                sSQL &= ", " & .TuesdayFlag
                sSQL &= ", " & .WednesdayFlag
                sSQL &= ", " & .ThursdayFlag
                sSQL &= ", " & .FridayFlag
                sSQL &= ", " & .SaturdayFlag
                sSQL &= ", " & .SundayFlag
                sSQL &= ", " & .Active

                sSQL &= ", " & .EnteredByID
                ' EnteredDate and LastUpdated take the database server's clock through GetDate(),
                ' not values from the object. Whatever typShift holds for those two is ignored.
                sSQL &= ", GetDate() "
                sSQL &= ", " & .LastUserID
                sSQL &= ", getdate() "
                sSQL &= ", " & .AutoScheduleMinutes
                sSQL &= ", " & .DailyOverheadPerc
                sSQL &= ", " & .MealBreakDuration
                sSQL &= ", " & .MealBreakAppliesAfter
                sSQL &= ", " & .MealBreakIsAdded
                sSQL &= ", " & .RDOBankDuration
                sSQL &= ", " & .RDOBankAppliesAfter
                sSQL &= ", " & .RDOBankIsAdded
                sSQL &= ", " & .BreakForfeitDuration
                sSQL &= ", " & .BreakForfeitAppliesAfter
                sSQL &= ", " & .BreakForfeitIsAdded
                sSQL &= " ) "
            End With

        Catch Err As Exception
            ' On failure, the caller gets a command that runs the LogCriticalError procedure with
            ' this method's name, instead of a half-built statement. InsertShift passes whatever
            ' it receives straight to ExecSQL.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Err, MsgBoxStyle.Critical)

        End Try
        Return sSQL
    End Function

    ' Update record in database
    Public Shared Function GetSQL_Update_Shift(ByVal typShift As cls_Shift, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            ' Rewrites every editable column of the row whose ID equals typShift.ID. EnteredByID
            ' and EnteredDate are not in the SET list, so the original creator and creation time
            ' survive an update. LastUpdated is reset by the server's getdate().
            With typShift
                sSQL = " UPDATE [Shift] "
                sSQL &= " SET "
                sSQL &= "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL &= ", [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL &= ", [StartTime] = " & typConnection.dbcConnector.Date2SQL(.StartTime)
                sSQL &= ", [EndTime] = " & typConnection.dbcConnector.Date2SQL(.EndTime)
                sSQL &= ", [BreakMinutes] = " & .BreakMinutes
                sSQL &= ", [OverallHours] = " & .OverallHours
                sSQL &= ", [ReportingDateAdjust] = " & .ReportingDateAdjust
                sSQL &= ", [SpanMidnightFlag] = " & .SpanMidnightFlag
                sSQL &= ", [MondayFlag] = " & .MondayFlag
                sSQL &= ", [TuesdayFlag] = " & .TuesdayFlag
                sSQL &= ", [WednesdayFlag] = " & .WednesdayFlag
                sSQL &= ", [ThursdayFlag] = " & .ThursdayFlag
                sSQL &= ", [FridayFlag] = " & .FridayFlag
                sSQL &= ", [SaturdayFlag] = " & .SaturdayFlag
                sSQL &= ", [SundayFlag] = " & .SundayFlag
                sSQL &= ", [Active] = " & .Active

                sSQL &= ", [LastUserID] = " & .LastUserID
                sSQL &= ", [LastUpdated] = getdate() "
                sSQL &= ", [AutoScheduleMinutes] = " & .AutoScheduleMinutes
                sSQL &= ", [DailyOverheadPerc] = " & .DailyOverheadPerc
                sSQL &= ", [MealBreakDuration] = " & .MealBreakDuration
                sSQL &= ", [MealBreakAppliesAfter] = " & .MealBreakAppliesAfter
                sSQL &= ", [MealBreakIsAdded] = " & .MealBreakIsAdded
                sSQL &= ", [RDOBankDuration] = " & .RDOBankDuration
                sSQL &= ", [RDOBankAppliesAfter] = " & .RDOBankAppliesAfter
                sSQL &= ", [RDOBankIsAdded] = " & .RDOBankIsAdded
                sSQL &= ", [BreakForfeitDuration] = " & .BreakForfeitDuration
                sSQL &= ", [BreakForfeitAppliesAfter] = " & .BreakForfeitAppliesAfter
                sSQL &= ", [BreakForfeitIsAdded] = " & .BreakForfeitIsAdded

                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                ' ID is appended as a bare number. If no row has that ID, the statement changes no
                ' row.
                sSQL &= .ID
            End With

        Catch Err As Exception
            ' Same LogCriticalError fallback as the insert builder; UpdateShift would execute it
            ' in place of the UPDATE.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Err, MsgBoxStyle.Critical)

        End Try
        Return sSQL
    End Function

    ' Delete record from database
    Public Shared Function GetSQL_Delete_Shift(ByVal typShift As cls_Shift, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            ' Only builds the DELETE text, and only typShift.ID is read. Executing it is left to
            ' the caller; no method shown here runs it.
            sSQL = " DELETE [Shift] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typShift.ID

        Catch Err As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Err, MsgBoxStyle.Critical)

        End Try
        Return sSQL
    End Function

#End Region


#Region "DB Get data methods"

    ''' <summary>
    ''' Builds the SELECT used by GetShift and GetAllShifts. sJoinedFields is appended directly
    ''' after the last Shift column, so it must begin with a comma, e.g. ", [Other].[Name]".
    ''' sCondition follows FROM [Shift] and must carry its own JOIN, WHERE or ORDER BY keywords.
    ''' Example: GetAllShifts passes "WHERE [Active]=1 ORDER BY [ID]".
    ''' </summary>
    Public Shared Function GetSQL_Shift(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "", Optional ByVal sJoinedFields As String = "") As String
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            'select statement
            sSQL &= "  [Shift].[ID] "
            sSQL &= ", [Shift].[Code] "
            sSQL &= ", [Shift].[Name] "
            sSQL &= ", [Shift].[StartTime] "
            sSQL &= ", [Shift].[EndTime] "
            sSQL &= ", [Shift].[BreakMinutes] "
            sSQL &= ", [Shift].[OverallHours] "
            sSQL &= ", [Shift].[ReportingDateAdjust] "
            sSQL &= ", [Shift].[SpanMidnightFlag] "
            sSQL &= ", [Shift].[MondayFlag] "
            sSQL &= ", [Shift].[TuesdayFlag] "
            sSQL &= ", [Shift].[WednesdayFlag] "
            sSQL &= ", [Shift].[ThursdayFlag] "
            sSQL &= ", [Shift].[FridayFlag] "
            sSQL &= ", [Shift].[SaturdayFlag] "
            sSQL &= ", [Shift].[SundayFlag] "
            sSQL &= ", [Shift].[Active] "

            sSQL &= ", [Shift].[EnteredByID] "
            sSQL &= ", [Shift].[EnteredDate] "
            sSQL &= ", [Shift].[LastUserID] "
            sSQL &= ", [Shift].[LastUpdated] "
            sSQL &= ", [Shift].[AutoScheduleMinutes] "
            sSQL &= ", [Shift].[DailyOverheadPerc] "
            sSQL &= ", [Shift].MealBreakDuration "
            sSQL &= ", [Shift].MealBreakAppliesAfter "
            sSQL &= ", [Shift].MealBreakIsAdded "
            sSQL &= ", [Shift].RDOBankDuration "
            sSQL &= ", [Shift].RDOBankAppliesAfter "
            sSQL &= ", [Shift].RDOBankIsAdded "
            sSQL &= ", [Shift].BreakForfeitDuration "
            sSQL &= ", [Shift].BreakForfeitAppliesAfter "
            sSQL &= ", [Shift].BreakForfeitIsAdded "


            sSQL &= sJoinedFields
            ' The spaces around FROM keep it apart from the joined fields before it and from a
            ' condition that has no leading space.
            sSQL &= " FROM [Shift] "

            'where condition
            sSQL &= sCondition

        Catch Err As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Err, MsgBoxStyle.Critical)

        End Try
        Return sSQL
    End Function


    ''' <summary>
    ''' Delegates to the clause overload with " WHERE [ID] = " and the number. An unknown ID gives
    ''' the unfilled cls_Shift from Populate_Shift.
    ''' </summary>
    Public Shared Function GetShift(ByVal lShiftID As Long, ByVal typConnection As clsConnectionVars) As cls_Shift
        Dim typShift As New cls_Shift
        Try
            typShift = GetShift(" WHERE [ID] = " & lShiftID, typConnection)

        Catch Err As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Err, MsgBoxStyle.Critical)
        End Try
        Return typShift
    End Function
    Public Shared Function GetShift(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_Shift
        Dim typShift As New cls_Shift

        Try
            Dim sSQL As String = ""
            ' The clause becomes the condition of GetSQL_Shift. Only row 0 is read, so a clause
            ' matching several shifts returns whichever one the database lists first, unless the
            ' clause adds an ORDER BY.
            sSQL = GetSQL_Shift(typConnection, sSearchClause)

            typShift = Populate_Shift(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch Err As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Err, MsgBoxStyle.Critical)

        End Try
        Return typShift
    End Function
    Public Shared Function GetAllShifts(ByVal typConnection As clsConnectionVars) As SortedDictionary(Of Long, cls_Shift)
        Dim glAllShifts As New SortedDictionary(Of Long, cls_Shift)
        Dim dtsDataset As DataSet
        Try

            Dim sSQL As String = ""
            ' Only rows with Active = 1 are loaded. The SortedDictionary keeps them in ascending
            ' ID order, and that order decides which match GetShiftFromDateTime ends up returning.
            sSQL = GetSQL_Shift(typConnection, "WHERE [Active]=1 ORDER BY [ID]")

            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case (typConnection.dbcConnector.DatasetIsEmpty(dtsDataset))
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case TrueFalseErrorType.True
                    ' does not exist

                Case TrueFalseErrorType.False
                    Dim typShift As cls_Shift

                    For i As Integer = 0 To dtsDataset.Tables(0).Rows.Count - 1
                        typShift = Populate_Shift(dtsDataset, typConnection, i)
                        ' Add throws on a repeated ID. The Catch reports it, and the dictionary is
                        ' returned with the rows added up to that point.
                        glAllShifts.Add(typShift.ID, typShift)
                    Next    ' i - loop thru all returned shifts

            End Select

        Catch Err As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Err, MsgBoxStyle.Critical)
        End Try
        Return glAllShifts
    End Function

    ' Gets the details of a specified Shift by ID, code or description.  Used in AdvancedTextBoxes.
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        ' The query runs through chlHandler.DatabaseObject, because the interface passes only the
        ' handler and no clsConnectionVars.
        Dim sSQL As String = ""
        Try

            ' select statement
            sSQL = ""
            ' Code and name searches wrap the query as SELECT TOP 2 over a subquery aliased
            ' [Shifts], so at most two rows come back. One row means a unique match; two rows mean
            ' the value is ambiguous and the lookup fails. An ID search needs no such limit.
            If eSearch <> eSearchField.ID Then
                sSQL &= " SELECT TOP 2 * FROM ("
            End If
            sSQL &= " SELECT "
            sSQL &= "   [Shift].[ID] "
            sSQL &= " , [Shift].[Code] "
            sSQL &= " , [Shift].[Name] "
            sSQL &= "FROM [Shift] "

            ' where condition
            If eSearch = eSearchField.ID Then
                sSQL &= " WHERE [Shift].[ID] = " & lID
            Else
                sSQL &= " ) As [Shifts] "
                sSQL &= " WHERE "
                Select Case eSearch
                    Case eSearchField.Code
                        ' Str2SQL quotes the search text. The test is plain equality on the whole
                        ' value, not a LIKE pattern.
                        sSQL &= " Code = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case eSearchField.Description
                        sSQL &= " Name = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select
            End If

            ' run query and read from dataset
            Dim dtsDataset As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)
            With dtsDataset
                Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsDataset)
                    Case TrueFalseErrorType.Error
                        chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                        Return False
                    Case TrueFalseErrorType.True
                        Return False
                    Case TrueFalseErrorType.False
                        ' Two rows mean the code or name belongs to more than one shift, so the
                        ' ByRef arguments are left as they came in.
                        If .Tables(0).Rows.Count > 1 Then
                            Return False
                        Else
                            ' On a single match, all three ByRef arguments are overwritten from
                            ' the row. A search by code therefore also fills in the ID and the
                            ' name.
                            With .Tables(0).Rows(0)
                                sCode = .Item("Code").ToString
                                sDescription = .Item("Name").ToString
                                lID = .Item("ID")
                                Return True
                            End With
                        End If
                End Select
            End With

        Catch Err As Exception
            chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Err, MsgBoxStyle.Critical)
        End Try

        ' error
        Return False
    End Function

    ''' <summary>
    ''' Summarises the start-day flags by testing, in order: all seven days, then Monday to Friday,
    ''' then Saturday with Sunday. The first test that passes wins. Any other combination is spelled
    ''' out by ConcatenateShiftStartDaysOfWeek. Example: flags for Tuesday and Thursday only give
    ''' "Tue,Thu".
    ''' </summary>
    Public Shared Function DescribeShiftStartDaysOfWeek(ByVal typShift As cls_Shift, ByVal typConnection As clsConnectionVars) As String
        Dim sDescription As String = ""
        Try

            If typShift.MondayFlag = YesNoType.Yes And
                    typShift.TuesdayFlag = YesNoType.Yes And
                    typShift.WednesdayFlag = YesNoType.Yes And
                    typShift.ThursdayFlag = YesNoType.Yes And
                    typShift.FridayFlag = YesNoType.Yes And
                    typShift.SaturdayFlag = YesNoType.Yes And
                    typShift.SundayFlag = YesNoType.Yes Then

                sDescription = "7 days a week"

            ElseIf typShift.MondayFlag = YesNoType.Yes And
                    typShift.TuesdayFlag = YesNoType.Yes And
                    typShift.WednesdayFlag = YesNoType.Yes And
                    typShift.ThursdayFlag = YesNoType.Yes And
                    typShift.FridayFlag = YesNoType.Yes Then

                sDescription = "Monday to Friday"

            ElseIf typShift.SaturdayFlag = YesNoType.Yes And
                    typShift.SundayFlag = YesNoType.Yes Then

                sDescription = "Weekends only"

            Else
                sDescription = ConcatenateShiftStartDaysOfWeek(typShift, typConnection)

            End If


        Catch Err As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Err, MsgBoxStyle.Critical)
        End Try

        Return sDescription
    End Function
    ''' <summary>
    ''' Same summary rules as DescribeShiftStartDaysOfWeek, but read from the _Rep flags instead of
    ''' the start-day flags. In this file, the only step touching reporting days is the
    ''' PopulateReportingDays call in Populate_Shift.
    ''' </summary>
    Public Shared Function DescribeShiftReportingDaysOfWeek(ByVal typShift As cls_Shift, ByVal typConnection As clsConnectionVars) As String
        Dim sDescription As String = ""
        Try

            If typShift._RepMondayFlag = YesNoType.Yes And
                    typShift._RepTuesdayFlag = YesNoType.Yes And
                    typShift._RepWednesdayFlag = YesNoType.Yes And
                    typShift._RepThursdayFlag = YesNoType.Yes And
                    typShift._RepFridayFlag = YesNoType.Yes And
                    typShift._RepSaturdayFlag = YesNoType.Yes And
                    typShift._RepSundayFlag = YesNoType.Yes Then

                sDescription = "7 days a week"

            ElseIf typShift._RepMondayFlag = YesNoType.Yes And
                    typShift._RepTuesdayFlag = YesNoType.Yes And
                    typShift._RepWednesdayFlag = YesNoType.Yes And
                    typShift._RepThursdayFlag = YesNoType.Yes And
                    typShift._RepFridayFlag = YesNoType.Yes Then

                sDescription = "Monday to Friday"

            ElseIf typShift._RepSaturdayFlag = YesNoType.Yes And
                    typShift._RepSundayFlag = YesNoType.Yes Then

                sDescription = "Weekends only"

            Else
                sDescription = ConcatenateShiftReportsDaysOfWeek(typShift, typConnection)

            End If


        Catch Err As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Err, MsgBoxStyle.Critical)
        End Try

        Return sDescription
    End Function
    ''' <summary>
    ''' Joins the set days in Monday-to-Sunday order as comma-separated names with no spaces.
    ''' Example: Monday, Wednesday and Friday give "Mon,Wed,Fri". No days set gives an empty string.
    ''' </summary>
    Private Shared Function ConcatenateShiftStartDaysOfWeek(ByVal typShift As cls_Shift, ByVal typConnection As clsConnectionVars, Optional ByVal bLongForm As Boolean = False) As String
        Dim sTempDateDescription As String = ""
        Try
            If typShift.MondayFlag = YesNoType.Yes Then
                If sTempDateDescription <> "" Then sTempDateDescription &= ","

                If bLongForm Then
                    sTempDateDescription &= "Monday"
                Else
                    sTempDateDescription &= "Mon"
                End If
            End If
            If typShift.TuesdayFlag = YesNoType.Yes Then
                If sTempDateDescription <> "" Then sTempDateDescription &= ","

                If bLongForm Then
                    sTempDateDescription &= "Tuesday"
                Else
                    sTempDateDescription &= "Tue"
                End If
            End If
            If typShift.WednesdayFlag = YesNoType.Yes Then
                If sTempDateDescription <> "" Then sTempDateDescription &= ","

                If bLongForm Then
                    sTempDateDescription &= "Wednesday"
                Else
                    sTempDateDescription &= "Wed"
                End If
            End If
            If typShift.ThursdayFlag = YesNoType.Yes Then
                If sTempDateDescription <> "" Then sTempDateDescription &= ","

                If bLongForm Then
                    sTempDateDescription &= "Thursday"
                Else
                    sTempDateDescription &= "Thu"
                End If
            End If
            If typShift.FridayFlag = YesNoType.Yes Then
                If sTempDateDescription <> "" Then sTempDateDescription &= ","

                If bLongForm Then
                    sTempDateDescription &= "Friday"
                Else
                    sTempDateDescription &= "Fri"
                End If
            End If
            If typShift.SaturdayFlag = YesNoType.Yes Then
                If sTempDateDescription <> "" Then sTempDateDescription &= ","

                If bLongForm Then
                    sTempDateDescription &= "Saturday"
                Else
                    sTempDateDescription &= "Sat"
                End If
            End If
            If typShift.SundayFlag = YesNoType.Yes Then
                If sTempDateDescription <> "" Then sTempDateDescription &= ","

                If bLongForm Then
                    sTempDateDescription &= "Sunday"
                Else
                    sTempDateDescription &= "Sun"
                End If
            End If

            ' A length of 3 means exactly one day was set, because two short names plus the comma
            ' already take 7 characters. The call is then repeated in long form and " only" is
            ' appended, so Wednesday alone becomes "Wednesday only". Every long name is longer
            ' than 3 characters, so the repeated call does not recurse again.
            If sTempDateDescription.Length = 3 Then
                Return ConcatenateShiftStartDaysOfWeek(typShift, typConnection, True) & " only"
            End If

        Catch Err As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Err, MsgBoxStyle.Critical)
        End Try
        Return sTempDateDescription
    End Function
    ''' <summary>
    ''' Mirror of ConcatenateShiftStartDaysOfWeek over the _Rep flags. The same one-day rule
    ''' applies, so Sunday alone gives "Sunday only".
    ''' </summary>
    Private Shared Function ConcatenateShiftReportsDaysOfWeek(ByVal typShift As cls_Shift, ByVal typConnection As clsConnectionVars, Optional ByVal bLongForm As Boolean = False) As String
        Dim sTempDateDescription As String = ""
        Try
            If typShift._RepMondayFlag = YesNoType.Yes Then
                If sTempDateDescription <> "" Then sTempDateDescription &= ","

                If bLongForm Then
                    sTempDateDescription &= "Monday"
                Else
                    sTempDateDescription &= "Mon"
                End If
            End If
            If typShift._RepTuesdayFlag = YesNoType.Yes Then
                If sTempDateDescription <> "" Then sTempDateDescription &= ","

                If bLongForm Then
                    sTempDateDescription &= "Tuesday"
                Else
                    sTempDateDescription &= "Tue"
                End If
            End If
            If typShift._RepWednesdayFlag = YesNoType.Yes Then
                If sTempDateDescription <> "" Then sTempDateDescription &= ","

                If bLongForm Then
                    sTempDateDescription &= "Wednesday"
                Else
                    sTempDateDescription &= "Wed"
                End If
            End If
            If typShift._RepThursdayFlag = YesNoType.Yes Then
                If sTempDateDescription <> "" Then sTempDateDescription &= ","

                If bLongForm Then
                    sTempDateDescription &= "Thursday"
                Else
                    sTempDateDescription &= "Thu"
                End If
            End If
            If typShift._RepFridayFlag = YesNoType.Yes Then
                If sTempDateDescription <> "" Then sTempDateDescription &= ","

                If bLongForm Then
                    sTempDateDescription &= "Friday"
                Else
                    sTempDateDescription &= "Fri"
                End If
            End If
            If typShift._RepSaturdayFlag = YesNoType.Yes Then
                If sTempDateDescription <> "" Then sTempDateDescription &= ","

                If bLongForm Then
                    sTempDateDescription &= "Saturday"
                Else
                    sTempDateDescription &= "Sat"
                End If
            End If
            If typShift._RepSundayFlag = YesNoType.Yes Then
                If sTempDateDescription <> "" Then sTempDateDescription &= ","

                If bLongForm Then
                    sTempDateDescription &= "Sunday"
                Else
                    sTempDateDescription &= "Sun"
                End If
            End If

            If sTempDateDescription.Length = 3 Then
                Return ConcatenateShiftReportsDaysOfWeek(typShift, typConnection, True) & " only"
            End If

        Catch Err As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Err, MsgBoxStyle.Critical)
        End Try
        Return sTempDateDescription
    End Function

    ''' <summary>
    ''' Tests the weekday of dtOnDate against the shift's day flags; its time of day is ignored.
    ''' With bDoesShiftStartOrFinish False, it answers whether the shift starts on that weekday.
    ''' With it True, a shift that runs over midnight also counts on the day after a start day,
    ''' because it finishes there.
    ''' </summary>
    Public Shared Function DoesShiftRunOnDayOfWeek(ByVal typShift As cls_Shift, ByVal dtOnDate As Date, ByVal typConnection As clsConnectionVars, Optional ByVal bDoesShiftStartOrFinish As Boolean = False) As Boolean

        Dim bResult As Boolean = False
        Try

            ' AddDays(0) leaves the value unchanged, so the plain branch tests dtOnDate's own
            ' weekday.
            Dim dtFinalDate As Date = dtOnDate.AddDays(0)
            Dim iAdjust As Integer = typShift.ReportingDateAdjust

            If bDoesShiftStartOrFinish Then
                If typShift.RunsOverMidnight Then
                    ' Checks first whether the shift starts on this day, and only otherwise looks
                    ' at the previous weekday. Example: a 22:00 to 06:00 shift flagged for Friday
                    ' only gives True for Friday (start) and Saturday (finish), and False for
                    ' Sunday.
                    bResult = DoesShiftRunOnDayOfWeek(typShift, dtOnDate, typConnection, False)
                    If bResult Then Exit Try
                    ' Each case reads the flag of the day before: Monday reads Sunday, Tuesday
                    ' reads Monday, and so on round the week.
                    Select Case dtOnDate.DayOfWeek
                        Case DayOfWeek.Monday
                            If typShift.SundayFlag = YesNoType.Yes Then
                                bResult = True
                            End If
                            Exit Try
                        Case DayOfWeek.Tuesday
                            If typShift.MondayFlag = YesNoType.Yes Then
                                bResult = True
                            End If
                            Exit Try
                        Case DayOfWeek.Wednesday
                            If typShift.TuesdayFlag = YesNoType.Yes Then
                                bResult = True
                            End If
                            Exit Try
                        Case DayOfWeek.Thursday
                            If typShift.WednesdayFlag = YesNoType.Yes Then
                                bResult = True
                            End If
                            Exit Try
                        Case DayOfWeek.Friday
                            If typShift.ThursdayFlag = YesNoType.Yes Then
                                bResult = True
                            End If
                            Exit Try
                        Case DayOfWeek.Saturday
                            If typShift.FridayFlag = YesNoType.Yes Then
                                bResult = True
                            End If
                            Exit Try
                        Case DayOfWeek.Sunday
                            If typShift.SaturdayFlag = YesNoType.Yes Then
                                bResult = True
                            End If
                            Exit Try
                    End Select
                Else
                    ' A shift that does not cross midnight finishes on its start day, so the plain
                    ' start-day test already gives the answer.
                    Return DoesShiftRunOnDayOfWeek(typShift, dtOnDate, typConnection, False)
                End If
            Else
                Select Case dtFinalDate.DayOfWeek
                    Case DayOfWeek.Sunday
                        If typShift.SundayFlag = YesNoType.Yes Then
                            bResult = True
                        End If
                    Case DayOfWeek.Monday
                        If typShift.MondayFlag = YesNoType.Yes Then
                            bResult = True
                        End If
                    Case DayOfWeek.Tuesday
                        If typShift.TuesdayFlag = YesNoType.Yes Then
                            bResult = True
                        End If
                    Case DayOfWeek.Wednesday
                        If typShift.WednesdayFlag = YesNoType.Yes Then
                            bResult = True
                        End If
                    Case DayOfWeek.Thursday
                        If typShift.ThursdayFlag = YesNoType.Yes Then
                            bResult = True
                        End If
                    Case DayOfWeek.Friday
                        If typShift.FridayFlag = YesNoType.Yes Then
                            bResult = True
                        End If
                    Case DayOfWeek.Saturday
                        If typShift.SaturdayFlag = YesNoType.Yes Then
                            bResult = True
                        End If
                End Select
            End If

        Catch Err As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Err, MsgBoxStyle.Critical)
        End Try

        Return bResult

    End Function
    ''' <summary>
    ''' Tells whether dtOnDateTime falls inside the shift. The weekday is tested first, then the
    ''' time of day. Only the time-of-day parts of StartTime and EndTime are compared, so their date
    ''' parts make no difference.
    ''' </summary>
    Public Shared Function DoesShiftRunAtThisTime(ByVal typShift As cls_Shift, ByVal dtOnDateTime As Date, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bResult As Boolean = False
        Try

            ' The day gate includes finishing days, so a time early on the morning after a start
            ' day survives to the clock test.
            If DoesShiftRunOnDayOfWeek(typShift, dtOnDateTime, typConnection, True) Then
                If typShift.RunsOverMidnight Then
                    ' An over-midnight shift covers two stretches of the clock. A time matches if
                    ' it is at or after the start on a day the shift starts, or at or before the end
                    ' on the day after one: for 22:00 to 06:00, both 23:30 and 05:00 match. Both
                    ' bounds are inclusive.
                    If (dtOnDateTime.TimeOfDay <= typShift.EndTime.TimeOfDay And DoesShiftRunOnDayOfWeek(typShift, dtOnDateTime.AddDays(-1), typConnection)) Or
                        (dtOnDateTime.TimeOfDay >= typShift.StartTime.TimeOfDay And DoesShiftRunOnDayOfWeek(typShift, dtOnDateTime, typConnection)) Then
                        bResult = True
                    End If
                Else
                    ' A same-day shift needs the time between start and end, both inclusive: 07:00
                    ' to 15:00 matches 07:00 and 15:00 but not 15:01.
                    If dtOnDateTime.TimeOfDay >= typShift.StartTime.TimeOfDay And
                            dtOnDateTime.TimeOfDay <= typShift.EndTime.TimeOfDay Then
                        bResult = True
                    End If
                End If
            End If

        Catch Err As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Err, MsgBoxStyle.Critical)
        End Try

        Return bResult
    End Function
    Public Shared Function GetShiftWorkMinutes(ByVal typShift As cls_Shift, ByVal typConnection As clsConnectionVars) As Integer

        ' A positive AutoScheduleMinutes replaces the computed length. Zero or a negative value
        ' falls back to EndTime minus StartTime minus BreakMinutes.
        Dim iResultMinutes As Integer = 0
        Try
            'If shift work minutes is overridden in shift setup then use it
            If (typShift.AutoScheduleMinutes > 0) Then
                iResultMinutes = typShift.AutoScheduleMinutes
            Else
                ' Subtracts full date values, not only times of day, so EndTime's date must place
                ' it after StartTime. For over-midnight shifts, SetShiftActualStartFinishTimes
                ' arranges that. Example: 07:00 to 15:30 on the same date with a 30-minute break
                ' gives 510 - 30 = 480. TotalMinutes is a Double and is rounded into the Integer.
                iResultMinutes = typShift.EndTime.Subtract(typShift.StartTime).TotalMinutes
                iResultMinutes -= typShift.BreakMinutes
            End If

        Catch Err As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Err, MsgBoxStyle.Critical)
        End Try

        Return iResultMinutes

    End Function
    Public Shared Function GetShiftWorkHours(ByVal typShift As cls_Shift, ByVal typConnection As clsConnectionVars) As Double

        Try
            ' Divides the minutes by 60 as a Double: 480 gives 8.0 and 450 gives 7.5. If the call
            ' throws, the Catch reports it and the function ends without a Return, which yields 0.
            Return GetShiftWorkMinutes(typShift, typConnection) / 60
        Catch Err As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Err, MsgBoxStyle.Critical)
        End Try


    End Function

    ''' <summary>
    ''' Pins the shift's clock times to real dates. StartTime becomes dtDateShiftStarts at the
    ''' shift's start time. EndTime falls on the same day, or on the next day when the end time is
    ''' earlier in the day than the start. The object passed in is changed in place, which is why
    ''' CoerceIntoShiftTime works on clones.
    ''' </summary>
    Public Shared Sub SetShiftActualStartFinishTimes(ByVal typShift As cls_Shift, ByVal dtDateShiftStarts As Date, ByVal typConnection As clsConnectionVars)
        Try

            Dim dtNewStart As Date
            Dim dtNewEnd As Date

            dtNewStart = dtDateShiftStarts.Date
            dtNewStart = dtNewStart.AddTicks(typShift.StartTime.TimeOfDay.Ticks)

            ' Example: 22:00 to 06:00 starting on day D gives D 22:00 to D+1 06:00, and 07:00 to
            ' 15:00 gives D 07:00 to D 15:00. Equal start and end times do not pass this test, so
            ' they give a zero-length shift on day D.
            If typShift.StartTime.TimeOfDay > typShift.EndTime.TimeOfDay Then
                dtNewEnd = dtNewStart.Date
                dtNewEnd = dtNewEnd.AddDays(1)
                dtNewEnd = dtNewEnd.AddTicks(typShift.EndTime.TimeOfDay.Ticks)
            Else
                dtNewEnd = dtNewStart.Date
                dtNewEnd = dtNewEnd.AddTicks(typShift.EndTime.TimeOfDay.Ticks)
            End If

            typShift.StartTime = dtNewStart
            typShift.EndTime = dtNewEnd

        Catch Err As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Err, MsgBoxStyle.Critical)
        End Try

    End Sub
    ''' <summary>
    ''' Works out when the instance of the shift that dtDateTimeToExamine belongs to began, returned
    ''' as a full date and time. The ByRef flag reports whether the examined time fell within the
    ''' shift's clock hours. It stays False when the date is taken directly as the start date.
    ''' </summary>
    Public Shared Function GetShiftActualStartDateTime(ByVal typShift As cls_Shift, ByVal dtDateTimeToExamine As Date, ByVal typConnection As clsConnectionVars, Optional ByRef bExaminedTimeIsWithinShiftTimes As Boolean = True, Optional ByVal bInterpretDateAsActualStartingDate As Boolean = False) As Date
        Dim dtResult As Date = dtDateTimeToExamine.Date
        Try

            ' Positive when the shift's start time is later in the day than the examined time.
            ' Below, that sign decides that the shift began on the day before.
            Dim tsDifference As TimeSpan = typShift.StartTime.TimeOfDay.Subtract(dtDateTimeToExamine.TimeOfDay)
            bExaminedTimeIsWithinShiftTimes = False

            ' A value with no time part, exactly midnight, is treated as a start date in its own
            ' right. Example: day D with a 22:00 shift gives D 22:00.
            If Not bInterpretDateAsActualStartingDate AndAlso dtDateTimeToExamine = dtResult Then
                bInterpretDateAsActualStartingDate = True
            End If


            If bInterpretDateAsActualStartingDate Then
                dtResult = dtDateTimeToExamine.Date.AddTicks(typShift.StartTime.TimeOfDay.Ticks)
            End If

            If Not bInterpretDateAsActualStartingDate Then
                If typShift.RunsOverMidnight Then
                    Dim bPreviousDay As Boolean = False

                    ' True when the examined time comes no later than both the start and the end
                    ' time of day, which places it in the part of an over-midnight shift after
                    ' midnight.
                    Dim bLaterToday As Boolean = (typShift.StartTime.TimeOfDay >= dtDateTimeToExamine.TimeOfDay) And
                                    (typShift.EndTime.TimeOfDay >= dtDateTimeToExamine.TimeOfDay)

                    bPreviousDay = (typShift.StartTime.TimeOfDay <= dtDateTimeToExamine.TimeOfDay) And
                                    (typShift.EndTime.TimeOfDay >= dtDateTimeToExamine.TimeOfDay)

                    If bLaterToday Or bPreviousDay Or dtDateTimeToExamine.TimeOfDay.TotalMinutes = 0 Then
                        bExaminedTimeIsWithinShiftTimes = True
                    End If
                Else
                    If (typShift.StartTime.TimeOfDay <= dtDateTimeToExamine.TimeOfDay) And
                        (typShift.EndTime.TimeOfDay >= dtDateTimeToExamine.TimeOfDay) Then
                        bExaminedTimeIsWithinShiftTimes = True
                    End If
                End If

                If bExaminedTimeIsWithinShiftTimes Then
                    ' Example: a 22:00 to 06:00 shift examined at 05:00 on day D is within hours,
                    ' and the difference is +17 hours, so the start is D-1 22:00. If the shift
                    ' does not start on D-1's weekday, the start moves to D 22:00 instead.
                    If tsDifference.TotalMinutes > 0 Then

                        dtResult = dtResult.AddDays(-1)
                        dtResult = dtResult.AddMinutes(typShift.StartTime.TimeOfDay.TotalMinutes)

                        If Not DoesShiftRunOnDayOfWeek(typShift, dtResult, typConnection, False) Then
                            dtResult = dtResult.AddDays(+1)
                        End If

                    Else
                        ' The shift began earlier on the same day. Example: for 07:00 to 15:00
                        ' examined at 10:00, the difference is -3 hours and the result is D 07:00.
                        dtResult = dtResult.AddMinutes(typShift.StartTime.TimeOfDay.TotalMinutes)
                    End If
                Else
                    ' Outside the shift's hours, the answer is the examined date at the start
                    ' time. Example: 16:00 on day D for a 07:00 to 15:00 shift gives D 07:00.
                    dtResult = dtDateTimeToExamine.Date.AddTicks(typShift.StartTime.TimeOfDay.Ticks)
                End If
            End If

        Catch Err As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Err, MsgBoxStyle.Critical)
        End Try

        GetShiftActualStartDateTime = dtResult
    End Function
    ''' <summary>
    ''' Moves a time that falls in the tolerance band around a shift onto the shift's edge. Up to
    ''' dEarlyStartHours before the start moves to the start; up to dOvertimeHours after the end
    ''' moves to the end. Times inside the shift, or outside both bands, come back unchanged.
    ''' bDidCoerce reports whether a change was made.
    ''' </summary>
    Public Shared Function CoerceIntoShiftTime(ByVal typShift As cls_Shift, ByVal dtDateTimeToCoerce As Date,
                                               ByVal dEarlyStartHours As Double, ByVal dOvertimeHours As Double,
                                               ByVal typConnection As clsConnectionVars, Optional ByRef bDidCoerce As Boolean = False) As Date
        Dim dtResult As Date = dtDateTimeToCoerce
        Try

            Dim dtShiftToday_Start As Date
            Dim dtShiftToday_End As Date
            Dim dtShiftYesterday_Start As Date
            Dim dtShiftYesterday_End As Date

            ' Clones are needed because SetShiftActualStartFinishTimes rewrites the shift it
            ' receives; typShift itself keeps its times.
            Dim cloShift_Today As cls_Shift = typShift.Clone(typConnection)
            Dim cloShift_Yesterday As cls_Shift = typShift.Clone(typConnection)

            SetShiftActualStartFinishTimes(cloShift_Today, dtDateTimeToCoerce.Date, typConnection)
            dtShiftToday_Start = cloShift_Today.StartTime.AddHours(-1 * dEarlyStartHours)
            dtShiftToday_End = cloShift_Today.EndTime.AddHours(dOvertimeHours)

            ' Yesterday's instance is tested too, so an early-morning time can be matched to an
            ' over-midnight shift that started the evening before.
            SetShiftActualStartFinishTimes(cloShift_Yesterday, dtDateTimeToCoerce.Date.AddDays(-1), typConnection)
            dtShiftYesterday_Start = cloShift_Yesterday.StartTime.AddHours(-1 * dEarlyStartHours)
            dtShiftYesterday_End = cloShift_Yesterday.EndTime.AddHours(dOvertimeHours)

            bDidCoerce = False
            ' The widened-window bounds are strict. Example: 08:00 to 16:00 with 1 early hour and
            ' 2 overtime hours. 07:30 becomes 08:00, 17:00 becomes 16:00 and 10:00 stays. 07:00
            ' and 06:30 stay too, because they are not after 07:00. Today's window is tested
            ' first, so it wins where the two overlap.
            If dtDateTimeToCoerce > dtShiftToday_Start And dtDateTimeToCoerce < dtShiftToday_End Then
                If dtDateTimeToCoerce < cloShift_Today.StartTime Then
                    dtResult = cloShift_Today.StartTime
                    bDidCoerce = True
                    Exit Try
                End If
                If dtDateTimeToCoerce > cloShift_Today.EndTime Then
                    dtResult = cloShift_Today.EndTime
                    bDidCoerce = True
                    Exit Try
                End If
            End If


            ' Reached only when today's window made no change. Each Exit Try above skips straight
            ' to the Return.
            If dtDateTimeToCoerce > dtShiftYesterday_Start And dtDateTimeToCoerce < dtShiftYesterday_End Then
                If dtDateTimeToCoerce < cloShift_Yesterday.StartTime Then
                    dtResult = cloShift_Yesterday.StartTime
                    bDidCoerce = True
                    Exit Try
                End If
                If dtDateTimeToCoerce > cloShift_Yesterday.EndTime Then
                    dtResult = cloShift_Yesterday.EndTime
                    bDidCoerce = True
                    Exit Try
                End If
            End If

        Catch Err As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Err, MsgBoxStyle.Critical)
        End Try

        Return dtResult
    End Function


    ''' <summary>
    ''' Finds the shift for a span by matching its start moment first, then its end moment, against
    ''' the same dictionaries. glAllShifts is ByRef: when empty, the first inner call loads it, the
    ''' second reuses it, and the caller gets it back. When glAllMatchingShifts is given, it is
    ''' cleared first and ends up holding each shift that matches either moment.
    ''' </summary>
    Public Shared Function GetShiftFromDateTime(ByVal dtThisStartDate As Date, ByVal dtThisEndDate As Date, ByVal typConnection As clsConnectionVars, Optional ByRef glAllShifts As SortedDictionary(Of Long, cls_Shift) = Nothing, Optional ByRef glAllMatchingShifts As SortedDictionary(Of Long, cls_Shift) = Nothing) As cls_Shift
        Dim cloShift As New cls_Shift

        Try
            'Used when we need out all shifts
            If glAllMatchingShifts IsNot Nothing Then
                glAllMatchingShifts.Clear()
            End If

            cloShift = GetShiftFromDateTime(dtThisStartDate, typConnection, glAllShifts, glAllMatchingShifts)
            ' The end-moment result is not kept. This call runs for the entries it adds to
            ' glAllMatchingShifts.
            GetShiftFromDateTime(dtThisEndDate, typConnection, glAllShifts, glAllMatchingShifts)

            'If Initial start date is not satisfying shift window then pick first matching shift from all active shifts and passed as shift details
            If cloShift Is Nothing OrElse cloShift.ID = 0 Then
                If glAllMatchingShifts IsNot Nothing AndAlso glAllMatchingShifts.Count > 0 Then
                    cloShift = glAllMatchingShifts.Values.First.Clone(typConnection)
                End If
            End If

        Catch Err As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Err, MsgBoxStyle.Critical)
        End Try

        Return cloShift
    End Function
    ''' <summary>
    ''' Scans the active shifts in ascending ID order for those covering dtThisDate. Without
    ''' glAllMatchingShifts, it returns a clone of the first match. With it, each match is added as
    ''' the same object held in glAllActiveShifts, not a clone, and the clone returned is of the
    ''' last match found.
    ''' </summary>
    Public Shared Function GetShiftFromDateTime(ByVal dtThisDate As Date, ByVal typConnection As clsConnectionVars, Optional ByRef glAllActiveShifts As SortedDictionary(Of Long, cls_Shift) = Nothing, Optional ByRef glAllMatchingShifts As SortedDictionary(Of Long, cls_Shift) = Nothing) As cls_Shift
        Dim cloShift As New cls_Shift

        Try

            ' Exit Function here returns Nothing rather than cloShift, e.g. for a default Date
            ' whose year is 1. The range overload tests for Nothing.
            If dtThisDate.Year < 1900 Then Exit Function

            ' A missing or empty dictionary is filled from GetAllShifts and, being ByRef, handed
            ' back to the caller. If no shift is active, it is reloaded on every call.
            If glAllActiveShifts Is Nothing OrElse glAllActiveShifts.Count = 0 Then
                glAllActiveShifts = clsShift.GetAllShifts(typConnection)
            End If

            For Each typShift As cls_Shift In glAllActiveShifts.Values
                Dim bDoesShiftStartDateHaveDayOfWeek_RunsOverMidnight As Boolean
                Dim bSecondaryResult As Boolean = False

                ' RunsOnDayOfWeek is asked with True here. Its two ByRef flags are then read by
                ' the over-midnight branch below.
                If typShift.RunsOnDayOfWeek(dtThisDate.DayOfWeek, True, bDoesShiftStartDateHaveDayOfWeek_RunsOverMidnight, bSecondaryResult, typConnection) Then
                    If Not typShift.RunsOverMidnight Then
                        ' A same-day shift needs start and end both inclusive, so 07:00 to 15:00
                        ' matches 07:00 and 15:00.
                        If typShift.StartTime.TimeOfDay <= dtThisDate.TimeOfDay Then
                            If typShift.EndTime.TimeOfDay >= dtThisDate.TimeOfDay Then
                                If glAllMatchingShifts IsNot Nothing Then
                                    cloShift = typShift.Clone(typConnection)
                                    ' A shift already recorded, e.g. by the start-moment call of
                                    ' the range overload, is skipped. cloShift has still been
                                    ' reset to it just above.
                                    If Not glAllMatchingShifts.Keys.Contains(typShift.ID) Then
                                        glAllMatchingShifts.Add(typShift.ID, typShift)
                                    Else
                                        Continue For
                                    End If
                                Else
                                    cloShift = typShift.Clone(typConnection)
                                    ' GoTo leaves the loop and the Try at once and lands on the
                                    ' Return below.
                                    GoTo ExitThisFunction
                                End If
                            End If
                        End If
                    Else
                        ' At exactly 00:00, an over-midnight shift is judged by the previous day's
                        ' weekday instead of this one.
                        If dtThisDate.TimeOfDay.TotalMinutes = 0 Then
                            'exactly midnight
                            If typShift.RunsOnDayOfWeek(dtThisDate.AddDays(-1).DayOfWeek, False, bDoesShiftStartDateHaveDayOfWeek_RunsOverMidnight, bSecondaryResult, typConnection) Then
                                If glAllMatchingShifts IsNot Nothing Then
                                    cloShift = typShift.Clone(typConnection)
                                    If Not glAllMatchingShifts.Keys.Contains(typShift.ID) Then
                                        glAllMatchingShifts.Add(typShift.ID, typShift)
                                    Else
                                        Continue For
                                    End If
                                Else
                                    cloShift = typShift.Clone(typConnection)
                                    GoTo ExitThisFunction
                                End If
                            End If
                        Else
                            ' On a day the shift starts (bSecondaryResult False), the time may be
                            ' at or after StartTime; on a day it finishes (the ByRef flag set by
                            ' RunsOnDayOfWeek), at or before EndTime. A day can be both.
                            If (Not bSecondaryResult) And (dtThisDate.TimeOfDay >= typShift.StartTime.TimeOfDay) Then

                                'Shift starts before dtThisDate
                                If glAllMatchingShifts IsNot Nothing Then
                                    cloShift = typShift.Clone(typConnection)
                                    ' Unlike the branches above, a repeat here does not Continue
                                    ' For. The effect is the same, because nothing follows in the
                                    ' loop body.
                                    If Not glAllMatchingShifts.Keys.Contains(typShift.ID) Then
                                        glAllMatchingShifts.Add(typShift.ID, typShift)
                                    End If
                                Else
                                    cloShift = typShift.Clone(typConnection)
                                    GoTo ExitThisFunction
                                End If
                            ElseIf (bDoesShiftStartDateHaveDayOfWeek_RunsOverMidnight) And (typShift.EndTime.TimeOfDay >= dtThisDate.TimeOfDay) Then

                                'Shift ends later in the day than dtThisDate
                                If glAllMatchingShifts IsNot Nothing Then
                                    cloShift = typShift.Clone(typConnection)
                                    'Only add if not already added
                                    If Not glAllMatchingShifts.Keys.Contains(typShift.ID) Then
                                        glAllMatchingShifts.Add(typShift.ID, typShift)
                                    End If
                                Else
                                    cloShift = typShift.Clone(typConnection)
                                    GoTo ExitThisFunction
                                End If
                            End If
                        End If
                    End If
                End If
            Next

        Catch Err As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Err, MsgBoxStyle.Critical)
        End Try
' The label sits after End Try, so each GoTo exit returns the clone it has just made.
ExitThisFunction:
        Return cloShift

    End Function


#End Region

End Class
