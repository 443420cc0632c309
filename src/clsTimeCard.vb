''' <summary>
''' Reads, writes and reconciles manufacturing timecard rows in MFG_TimeCard. The GetSQL_ functions
''' build SELECT, INSERT, UPDATE and DELETE text. Populate_MFG_TimeCard maps a result row onto a
''' cls_MFG_TimeCard, and the Get and Save functions run that SQL through
''' typConnection.dbcConnector, either in their own transaction or inside one the caller already
''' holds. ReconcileBatchCards walks each active work centre's preferred shifts day by day and calls
''' ReconcileShiftBatchTimeCards, which splits each staff member's shift hours across the batch
''' cards completed in that shift, in proportion to estimated batch durations. Every hour it adds is
''' logged in FML_TSTimeCardUpdateDetail under an FML_TSTimeCardUpdate record, so a later run for
''' the same shift can subtract those hours before adding fresh ones, while SetTotalLabourCost and
''' GetBatchCardHours total the stored hours for costing.
''' </summary>
Public Class clsTimeCard

    ''' <summary>
    ''' Copies row lRow of the first table into a new cls_MFG_TimeCard. When the dataset reports
    ''' empty, or on any exception, the object goes back with its own defaults plus whatever had
    ''' been set so far. Set bIncludeNonDBFields only when the rows carry the joined columns
    ''' EmployeeNo, JobNumber, BatchNumber, WorkCentreCode and IsAutoManaged; otherwise reading a
    ''' missing column throws.
    ''' </summary>
    Public Shared Function Populate_MFG_TimeCard(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional lRow As Long = 0, Optional ByVal bIncludeNonDBFields As Boolean = False) As cls_MFG_TimeCard
        Dim tyMFG_TimeCard As New cls_MFG_TimeCard
        Try
            ' DatasetIsEmpty has three outcomes. Error is reported through the handler, and False
            ' means rows exist and are mapped. The True (empty) case has no branch and falls
            ' through, leaving the fresh object untouched.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    ' lRow indexes the first table; a value at or past the row count throws, and
                    ' the Catch below reports it.
                    With dtsDataset.Tables(0).Rows(lRow)
                        ' The ID and foreign-key columns are converted with CType, which throws on
                        ' DBNull, so a NULL in any of them stops the mapping part way. Only the
                        ' three date columns are guarded with IsDBNull.
                        tyMFG_TimeCard.ID = CType(.Item("ID"), Long)
                        tyMFG_TimeCard.JobID = CType(.Item("JobID"), Long)
                        tyMFG_TimeCard.EmployeeID = CType(.Item("EmployeeID"), Long)
                        tyMFG_TimeCard.WorkCentreID = CType(.Item("WorkCentreID"), Long)
                        If Not IsDBNull(.Item("TimeCardDate")) Then tyMFG_TimeCard.TimeCardDate = CType(.Item("TimeCardDate"), Date)
                        ' Hours go through ToString and Val, so a DBNull becomes an empty string
                        ' and then 0 instead of throwing.
                        tyMFG_TimeCard.NormalHours = Val(.Item("NormalHours").ToString)
                        tyMFG_TimeCard.TimeHalfHours = Val(.Item("TimeHalfHours").ToString)
                        tyMFG_TimeCard.DoubleHours = Val(.Item("DoubleHours").ToString)
                        tyMFG_TimeCard.UpdatedFlag = CType(.Item("UpdatedFlag"), Integer)
                        tyMFG_TimeCard.BatchCardID = CType(.Item("BatchCardID"), Long)
                        tyMFG_TimeCard.ShiftID = CType(.Item("ShiftID"), Long)
                        tyMFG_TimeCard.WorkedFullShiftFlag = CType(.Item("WorkedFullShiftFlag"), Integer)
                        If Not IsDBNull(.Item("DateCreated")) Then tyMFG_TimeCard.DateCreated = CType(.Item("DateCreated"), Date)
                        tyMFG_TimeCard.CreatedByID = CType(.Item("CreatedByID"), Long)
                        If Not IsDBNull(.Item("DateUpdated")) Then tyMFG_TimeCard.DateUpdated = CType(.Item("DateUpdated"), Date)
                        tyMFG_TimeCard.UpdatedByID = CType(.Item("UpdatedByID"), Long)
                        ' These underscore fields come from the lookup joins in
                        ' GetSQL_MFG_TimeCard rather than from MFG_TimeCard itself, and neither
                        ' the insert nor the update SQL writes them.
                        If bIncludeNonDBFields Then
                            tyMFG_TimeCard._EmployeeNo = .Item("EmployeeNo").ToString
                            tyMFG_TimeCard._JobNumber = .Item("JobNumber").ToString
                            tyMFG_TimeCard._BatchNumber = .Item("BatchNumber").ToString
                            tyMFG_TimeCard._WorkCentreCode = .Item("WorkCentreCode").ToString
                            ' IsAutoManaged arrives as the 1 or 0 computed in GetSQL_MFG_TimeCard;
                            ' CBool turns the text "1" into True and "0" into False.
                            tyMFG_TimeCard._IsAutoManaged = CBool(.Item("IsAutoManaged").ToString)
                        End If
                    End With
            End Select
        Catch ex As Exception
            ' Exceptions are reported and swallowed, and the partially filled object still goes
            ' back to the caller.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return tyMFG_TimeCard
    End Function
    ''' <summary>
    ''' Builds the INSERT for a new timecard. ID is left out of the column list, and
    ''' SaveMFG_TimeCard reads the new key back from dbcConnector.Identity after a successful save.
    ''' On an exception the text returned is an EXEC of LogCriticalError rather than a partial
    ''' statement, so a caller that runs the result still executes a whole statement.
    ''' </summary>
    Public Shared Function GetSQL_Insert_MFG_TimeCard(ByVal typMFG_TimeCard As cls_MFG_TimeCard, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typMFG_TimeCard
                '// Assign values
                sSQL = " INSERT INTO [MFG_TimeCard] "
                ' The column list and the VALUES list below are matched purely by position, so
                ' adding or moving a column means changing both lists together.
                sSQL &= " ( "
                sSQL &= "  [JobID] "
                sSQL &= ", [EmployeeID] "
                sSQL &= ", [WorkCentreID] "
                sSQL &= ", [TimeCardDate] "
                sSQL &= ", [NormalHours] "
                sSQL &= ", [TimeHalfHours] "
                sSQL &= ", [DoubleHours] "
                sSQL &= ", [UpdatedFlag] "
                sSQL &= ", [BatchCardID] "
                sSQL &= ", [ShiftID] "
                sSQL &= ", [WorkedFullShiftFlag] "
                sSQL &= ", [DateCreated] "
                sSQL &= ", [CreatedByID] "
                sSQL &= ", [DateUpdated] "
                sSQL &= ", [UpdatedByID] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .JobID
                sSQL &= ", " & .EmployeeID
                sSQL &= ", " & .WorkCentreID
                ' Dates go through Date2SQL to become SQL literals, while the numeric fields are
                ' concatenated as their string form with no quoting.
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.TimeCardDate)
                sSQL &= ", " & .NormalHours
                sSQL &= ", " & .TimeHalfHours
                sSQL &= ", " & .DoubleHours
                sSQL &= ", " & .UpdatedFlag
                sSQL &= ", " & .BatchCardID
                sSQL &= ", " & .ShiftID
                sSQL &= ", " & .WorkedFullShiftFlag
                ' DateCreated and CreatedByID ignore the object's values. The server clock and the
                ' current handler's UserID are written instead, so a new row records who inserted
                ' it and the server time of the insert.
                sSQL &= ", GETDATE() "
                sSQL &= ", " & typConnection.chlHandler.UserID
                ' DateUpdated and UpdatedByID, by contrast, are taken from the object as they
                ' stand.
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.DateUpdated)
                sSQL &= ", " & .UpdatedByID
                sSQL &= " ) "
            End With
        Catch ex As Exception
            ' The method name is spliced inside single quotes so that the logging procedure
            ' receives it as a string argument.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Builds an UPDATE that rewrites every column of the row whose ID matches. DateCreated and
    ''' CreatedByID are written back from the object, so the object must have been loaded from the
    ''' database first (as GetMFG_TimeCard does), or those audit values are overwritten with
    ''' whatever the object holds.
    ''' </summary>
    Public Shared Function GetSQL_Update_MFG_TimeCard(ByVal typMFG_TimeCard As cls_MFG_TimeCard, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typMFG_TimeCard
                '// Assign values
                sSQL = " UPDATE [MFG_TimeCard] "
                sSQL &= " SET "
                sSQL &= "  [JobID] = " & .JobID
                sSQL &= ", [EmployeeID] = " & .EmployeeID
                sSQL &= ", [WorkCentreID] = " & .WorkCentreID
                sSQL &= ", [TimeCardDate] = " & typConnection.dbcConnector.Date2SQL(.TimeCardDate)
                sSQL &= ", [NormalHours] = " & .NormalHours
                sSQL &= ", [TimeHalfHours] = " & .TimeHalfHours
                sSQL &= ", [DoubleHours] = " & .DoubleHours
                sSQL &= ", [UpdatedFlag] = " & .UpdatedFlag
                sSQL &= ", [BatchCardID] = " & .BatchCardID
                sSQL &= ", [ShiftID] = " & .ShiftID
                sSQL &= ", [WorkedFullShiftFlag] = " & .WorkedFullShiftFlag
                sSQL &= ", [DateCreated] = " & typConnection.dbcConnector.Date2SQL(.DateCreated)
                sSQL &= ", [CreatedByID] = " & .CreatedByID
                ' The update stamp always comes from the server clock and the current UserID,
                ' whatever the object's DateUpdated and UpdatedByID hold.
                sSQL &= ", [DateUpdated] = GETDATE() "
                sSQL &= ", [UpdatedByID] = " & typConnection.chlHandler.UserID
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                ' ID is the only filter. SaveMFG_TimeCard chooses this path only when ID is above
                ' zero.
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Produces two statements in one batch: the timecard row is removed, then every
    ''' FML_TSTimeCardUpdateDetail row pointing at it, so no detail row is left referring to a
    ''' deleted timecard. Only the ID of the passed object is read.
    ''' </summary>
    Public Shared Function GetSQL_Delete_MFG_TimeCard(ByVal typMFG_TimeCard As cls_MFG_TimeCard, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [MFG_TimeCard] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typMFG_TimeCard.ID & vbNewLine
            ' vbNewLine separates the two statements so that they run as one batch through a
            ' single ExecTransaction call.
            sSQL &= " DELETE FROM [FML_TSTimeCardUpdateDetail] WHERE MFG_TimeCardID = " & typMFG_TimeCard.ID & vbNewLine
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Returns a SELECT over timecards with their lookup descriptions, wrapped in a derived table
    ''' aliased MFG_TimeCard. Because the wrapper exposes the inner column names and aliases,
    ''' sCondition can filter or sort on plain names such as [ID], WorkCentreID, BatchCardID or
    ''' IsAutoManaged. sCondition is appended verbatim, so it must be empty or begin with a clause
    ''' such as WHERE.
    ''' </summary>
    Public Shared Function GetSQL_MFG_TimeCard(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT " & vbNewLine
            sSQL &= " * " & vbNewLine
            sSQL &= " FROM " & vbNewLine
            sSQL &= " ( " & vbNewLine
            'Get main fields
            sSQL &= " SELECT "
            ' These sixteen columns are the ones Populate_MFG_TimeCard reads by name, so renaming
            ' one here means changing the mapping too.
            sSQL &= "  [MFG_TimeCard].[ID] "
            sSQL &= ", [MFG_TimeCard].[JobID] "
            sSQL &= ", [MFG_TimeCard].[EmployeeID] "
            sSQL &= ", [MFG_TimeCard].[WorkCentreID] "
            sSQL &= ", [MFG_TimeCard].[TimeCardDate] "
            sSQL &= ", [MFG_TimeCard].[NormalHours] "
            sSQL &= ", [MFG_TimeCard].[TimeHalfHours] "
            sSQL &= ", [MFG_TimeCard].[DoubleHours] "
            sSQL &= ", [MFG_TimeCard].[UpdatedFlag] "
            sSQL &= ", [MFG_TimeCard].[BatchCardID] "
            sSQL &= ", [MFG_TimeCard].[ShiftID] "
            sSQL &= ", [MFG_TimeCard].[WorkedFullShiftFlag] "
            sSQL &= ", [MFG_TimeCard].[DateCreated] "
            sSQL &= ", [MFG_TimeCard].[CreatedByID] "
            sSQL &= ", [MFG_TimeCard].[DateUpdated] "
            sSQL &= ", [MFG_TimeCard].[UpdatedByID] "

            'Get lookup fields
            sSQL &= "," & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "EmployeeNo", "Employee", "Employee_ML", "EmployeeNo")
            ' Each GetSQL_MLField call names a base table and its _ML table, and both are joined
            ' further down; the _ML joins are limited to sysInfo.CurrentLanguageID.
            sSQL &= "," & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Name", "Employee", "Employee_ML", "Name")
            sSQL &= "," & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Code", "MFG_WorkCentre", "MFG_WorkCentre_ML", "WorkCentreCode")
            sSQL &= "," & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Description", "MFG_WorkCentre", "MFG_WorkCentre_ML", "WorkCentreDesc")
            sSQL &= ", MFG_Job.JobNumber"
            sSQL &= ", FML_BatchCard.BatchNumber "
            sSQL &= "," & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Description", "YesNo", "YesNo_ML", "UpdatedDesc")
            sSQL &= ", Shift.Code AS ShiftCode"
            sSQL &= ", Shift.Name AS ShiftDesc"
            ' TCUD is the reconciliation detail row for the timecard; ISNULL turns a missing
            ' detail into ID 0.
            sSQL &= ", ISNULL(TCUD.ID,0) AS TSTimeCardUpdateDetailID"
            ' IsAutoManaged is 1 when some FML_TSTimeCardUpdateDetail row points at the timecard,
            ' meaning ReconcileShiftBatchTimeCards has added hours to it. It is 0 for timecards
            ' that reconciliation never touched, and AutoManagedText shows the same as Yes or
            ' blank.
            sSQL &= ", CASE WHEN ISNULL(TCUD.ID,0)>0 THEN 1 ELSE 0 END AS IsAutoManaged" & vbNewLine
            sSQL &= ", CASE WHEN ISNULL(TCUD.ID,0)>0 THEN 'Yes' ELSE '' END AS AutoManagedText" & vbNewLine

            'Get base table
            sSQL &= " FROM [MFG_TimeCard] " & vbNewLine

            'Get relationship tables
            sSQL &= " LEFT JOIN MFG_WorkCentre ON MFG_WorkCentre.ID = [MFG_TimeCard].WorkCentreID "
            ' Every join is a LEFT JOIN, so a timecard whose job, batch card, employee, work
            ' centre or shift is missing or zero is still returned, with NULL lookup values.
            sSQL &= " LEFT JOIN MFG_WorkCentre_ML ON (MFG_WorkCentre_ML.WorkCentreID = MFG_WorkCentre.ID "
            ' The language filter sits in the ON clause rather than in WHERE, so a record with no
            ' translation in the current language still keeps its timecard row.
            sSQL &= " AND MFG_WorkCentre_ML.LanguageID = " & sysInfo.CurrentLanguageID & ")"
            sSQL &= " LEFT JOIN Employee ON Employee.ID = MFG_TimeCard.EmployeeID "
            sSQL &= " LEFT JOIN Employee_ML ON (Employee_ML.EmployeeID = Employee.ID "
            sSQL &= " AND Employee_ML.LanguageID = " & sysInfo.CurrentLanguageID & " )"
            sSQL &= " LEFT JOIN MFG_Job ON MFG_Job.ID = MFG_TimeCard.JobID "
            sSQL &= " LEFT JOIN FML_BatchCard ON FML_BatchCard.ID = MFG_TimeCard.BatchCardID "
            ' The YESNO rows of Param are matched on Numfield1 against UpdatedFlag, which gives
            ' the flag a language-specific description through Param_ML.
            sSQL &= " LEFT JOIN Param As YesNo ON (MFG_TimeCard.UpdatedFlag = YesNo.Numfield1 AND YesNo.Param = " & typConnection.dbcConnector.Str2SQL("YESNO") & ") "
            sSQL &= " LEFT JOIN Param_ML As YesNo_ML ON (YesNo.ID = YesNo_ML.ParamID AND YesNo_ML.LanguageID = " & sysInfo.CurrentLanguageID & " ) "
            sSQL &= " LEFT JOIN Shift ON Shift.ID = MFG_TimeCard.ShiftID " & vbNewLine
            ' Each FML_TSTimeCardUpdateDetail row pointing at a timecard produces its own output
            ' row for that timecard.
            sSQL &= " LEFT JOIN FML_TSTimeCardUpdateDetail TCUD ON TCUD.MFG_TimeCardID = MFG_TimeCard.ID  " & vbNewLine

            ' The derived-table alias reuses the name MFG_TimeCard, so conditions written as
            ' MFG_TimeCard.ID, such as the default in GetTimeCardLines, resolve against the
            ' wrapped columns.
            sSQL &= " ) AS MFG_TimeCard " & vbNewLine
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Runs GetSQL_MFG_TimeCard with sSearchClause and maps every returned row through
    ''' Populate_MFG_TimeCard, without the lookup-only fields. The list is created before the Try,
    ''' so on any failure the caller receives the rows mapped so far, or an empty list, but never
    ''' Nothing.
    ''' </summary>
    Public Shared Function GetMFG_TimeCards(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As List(Of cls_MFG_TimeCard)
        '*****************************************************************************************
        'Description: Used to Get a list of cls_MFG_TimeCard objects
        'Returns: List
        '*****************************************************************************************
        GetMFG_TimeCards = New List(Of cls_MFG_TimeCard)
        Try
            Dim sSQL As String = ""
            Dim dtsDataset As DataSet
            'Get the SQL to populate the object
            sSQL = GetSQL_MFG_TimeCard(typConnection, sSearchClause)
            'Get the dataset of records
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            Dim tyMFG_TimeCard As cls_MFG_TimeCard
            ' If the returned dataset has no table, Tables(0) throws and the Catch leaves the list
            ' as it stands.
            For lRow As Integer = 0 To dtsDataset.Tables(0).Rows.Count - 1
                'Populate a temporary object
                tyMFG_TimeCard = Populate_MFG_TimeCard(dtsDataset, typConnection, lRow)
                'Add the temp object to the list to be returned
                GetMFG_TimeCards.Add(tyMFG_TimeCard)
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Looks up one timecard by primary key by building a WHERE clause and handing it to the String
    ''' overload. The inner call passes a String, so it resolves to that overload rather than
    ''' calling this one again.
    ''' </summary>
    Public Shared Function GetMFG_TimeCard(ByVal lMFG_TimeCardID As Long, ByVal typConnection As clsConnectionVars) As cls_MFG_TimeCard
        GetMFG_TimeCard = New cls_MFG_TimeCard
        Try
            GetMFG_TimeCard = GetMFG_TimeCard(" WHERE [ID] = " & lMFG_TimeCardID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Maps only the first row that the clause returns; further matches are ignored. When nothing
    ''' matches, Populate_MFG_TimeCard hands back a fresh object, and ReconcileShiftBatchTimeCards
    ''' tests that object's ID against 0 to decide whether a timecard must be created.
    ''' </summary>
    Public Shared Function GetMFG_TimeCard(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_MFG_TimeCard
        Dim sSQL As String = String.Empty
        Dim dtsDataset As DataSet
        Dim tyMFG_TimeCard As New cls_MFG_TimeCard
        Try
            'Get the SQL to populate the object
            sSQL = GetSQL_MFG_TimeCard(typConnection, sSearchClause)
            'Get the dataset of records
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            tyMFG_TimeCard = Populate_MFG_TimeCard(dtsDataset, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return tyMFG_TimeCard
    End Function

    ''' <summary>
    ''' Returns the timecard grid data as a DataSet. With no condition, the clause WHERE
    ''' MFG_TimeCard.ID = 0 selects only ID 0, so the caller still gets a table carrying every
    ''' column. After an exception the function ends without a Return, so the result is Nothing.
    ''' </summary>
    Public Shared Function GetTimeCardLines(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As DataSet
        Try
            Dim sSQL As String = ""
            If sCondition = "" Then sCondition = "WHERE MFG_TimeCard.ID = 0"
            'Get the SQL to populate the object
            sSQL = GetSQL_MFG_TimeCard(typConnection, sCondition)
            'Get the dataset of records

            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case Else
                    ' SetDefault runs on both empty and non-empty results; only the Error outcome
                    ' skips it.
                    gcmlFunction.SetDefault(dtsDataset, "")
            End Select
            Return dtsDataset
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Catches up automatic timecards for every active work centre and each of its preferred
    ''' shifts, one calendar day at a time, from the latest recorded update date up to but not
    ''' including today. It returns False if any single day fails but carries on with the remaining
    ''' days, shifts and work centres; only an exception stops the run.
    ''' </summary>
    Public Shared Function ReconcileBatchCards(ByVal typConnection As clsConnectionVars) As Boolean
        'Updates the labour hours for all work centres based on the work centre preferred shift times
        Dim bSuccess As Boolean = True
        Try
            ' Server time is used rather than the local clock, so the catch-up boundary lines up
            ' with the GETDATE values the SQL in this class stores.
            Dim dtmToday As DateTime = clsCommonFunctions.GetServerDate(typConnection)

            'The method of timecard hours
            '   Batch card Completion times = tries to give realistic timecard payment based on actual completions and production rates
            '   Square division (standard rate) = is the fastest method to get timecards paid out. Does not use production rates where possible.

            ' 07.1.2 Account validation times if entered manually
            ' 07.2.11 Removed use of autoupdate. TimeCardAutoMethod stored on work centre may now be redundant
            ' 07.1.4 Updated variable name from autoupdate to autotimecard

            Dim lstWorkCentres As New List(Of cls_MFG_WorkCentre)
            Dim typWorkCentre As cls_MFG_WorkCentre
            Dim dtmShiftStart As DateTime
            Dim typTSUpdate As cls_FML_TSTimeCardUpdate

            'Get the list of active work centres
            lstWorkCentres = clsWorkCentre.GetMFG_AllWorkCentres(" WHERE Active = 1 ", typConnection)
            clsShift.GetAllShifts(typConnection) 'Make sure shifts are in cache to reduce repeated database as the method reduces overheads
            For Each typWorkCentre In lstWorkCentres
                For Each typPreferredShift As cls_MFG_WorkCentreShift In typWorkCentre.PreferredShifts
                    ' Finds the most recent update record that applies to this work centre and
                    ' shift, where a WorkCentreID or ShiftID of 0 acts as a wildcard. The
                    ' per-shift records that ReconcileShiftBatchTimeCards inserts also match, so
                    ' each run resumes from the latest shift start already recorded.
                    typTSUpdate = clsTSTimeCardUpdate.GetFML_TSTimeCardUpdate(" WHERE (WorkCentreID = 0 OR WorkCentreID = " & typWorkCentre.ID & " )" &
                                                                              " AND (ShiftID = 0 OR ShiftID = " & typPreferredShift.ShiftID & " )" &
                                                                              " ORDER BY ShiftStartDate DESC ", typConnection, 1)
                    If typTSUpdate.ID = 0 Then 'Brand new autoupdate entry start updates from today
                        typTSUpdate.ShiftStartDate = clsCommonFunctions.GetServerDate(typConnection).Date
                        ' Storing 0 for both IDs makes this single seed record match the wildcard
                        ' query above for every work centre and shift, so it is created once and
                        ' then serves all of them.
                        typTSUpdate.WorkCentreID = 0
                        typTSUpdate.ShiftID = 0
                        typTSUpdate.TimeCardsUpdatedFlag = 0
                        clsTSTimeCardUpdate.InsertFML_TSTimeCardUpdate(typTSUpdate, typConnection)
                    End If

                    ' Worked example: with dtmToday at 10 March 14:00 and a start of 7 March
                    ' 00:00, the gap is 3 days and some hours, so the loop reconciles 7, 8 and 9
                    ' March and stops once the gap falls below one whole day. A seed created today
                    ' therefore reconciles nothing until tomorrow.
                    dtmShiftStart = typTSUpdate.ShiftStartDate
                    'Handle shifts that may start yesterday and finish today
                    While dtmToday.Subtract(dtmShiftStart).Days > 0
                        'Update, one day after last day at the time
                        If Not ReconcileShiftBatchTimeCards(dtmShiftStart, typWorkCentre, typPreferredShift.ShiftID, False, typConnection) Then bSuccess = False
                        ' Only the local date advances; the loop does not write a new date to the
                        ' update record itself.
                        dtmShiftStart = dtmShiftStart.AddDays(1)
                    End While
                Next
            Next

        Catch ex As Exception
            bSuccess = False
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Returns one row per qualifying completion for the work centre and shift, for use by
    ''' GetRealisticBatchCardDurations. A completion qualifies when IsReversed and
    ''' ReverseCompletionID are both 0, ActualQty is positive, and dbo.GetCompletionShiftDetails
    ''' places its shift start on the same calendar day as dtShiftStart. On failure, the empty
    ''' DataSet created first is returned.
    ''' </summary>
    Private Shared Function GetDatasetCompletionTimes(ByVal dtShiftStart As DateTime, ByVal lWorkCentreID As Long, ByVal lShiftID As Long, ByVal typConnection As clsConnectionVars) As DataSet
        GetDatasetCompletionTimes = New DataSet
        Try
            Dim sSQL As String = String.Empty
            sSQL &= " DECLARE @ShiftStartDateOnly DATETIME" & vbNewLine
            ' Only the date part is sent, and DATEDIFF in days then compares calendar days, so the
            ' time of the shift start does not change which completions are picked.
            sSQL &= " SET @ShiftStartDateOnly = " & typConnection.dbcConnector.Date2SQL(dtShiftStart.Date) & vbNewLine
            sSQL &= " SELECT " & vbNewLine
            sSQL &= "   BCC.WorkCentreID" & vbNewLine
            sSQL &= "   ,BCC.ShiftID" & vbNewLine
            sSQL &= "   ,BCC.BatchCardID" & vbNewLine
            sSQL &= "   ,BC.ProductID" & vbNewLine
            sSQL &= "   ,BC.BatchNumber " & vbNewLine
            sSQL &= "   ,BCC.CompletionDate " & vbNewLine
            ' CompletedQty is converted to the product's unit by dbo.ConvertToProductUOM, with
            ' NULL replaced by 0, so completions recorded in different units can be compared.
            sSQL &= "   ,ISNULL(dbo.ConvertToProductUOM(BCC.ProductID, BCC.UOMID, BCC.ActualQty),0) AS [CompletedQty] " & vbNewLine
            sSQL &= "   ,BCC.UOMID " & vbNewLine
            ' The rates come from FML_ProcedureFinProduct for the batch card's procedure and
            ' product; a batch with no such row gets NULL here.
            sSQL &= "   ,PFP.UnitsPerHour AS UnitsPerHour" & vbNewLine
            sSQL &= "   ,PFP.UnitsPerShift AS UnitsPerShift" & vbNewLine
            sSQL &= " FROM [FML_BatchCardCompletion] BCC" & vbNewLine
            ' CROSS APPLY drops any completion for which GetCompletionShiftDetails returns no row.
            sSQL &= " CROSS APPLY dbo.GetCompletionShiftDetails(BCC.CompletionDate, BCC.ShiftID) REPDATE " & vbNewLine
            sSQL &= " LEFT JOIN FML_BatchCard BC ON BC.ID = BCC.BatchCardID " & vbNewLine
            sSQL &= " LEFT JOIN FML_Formula F ON F.ID = BC.FormulaID " & vbNewLine
            sSQL &= " LEFT JOIN FML_Procedure P ON P.ID = BC.ProcedureID " & vbNewLine
            sSQL &= " LEFT JOIN FML_ProcedureFinProduct PFP ON (PFP.ProcedureID = BC.ProcedureID AND PFP.ProductID = BC.ProductID )" & vbNewLine
            sSQL &= " LEFT JOIN Shift S ON S.ID = BCC.ShiftID " & vbNewLine
            sSQL &= " WHERE " & vbNewLine
            sSQL &= "   BCC.IsReversed = 0 AND BCC.ReverseCompletionID = 0 AND BCC.ActualQty>0 " & vbNewLine
            sSQL &= "   AND BCC.WorkCentreID = " & lWorkCentreID.ToString & vbNewLine
            sSQL &= "   AND BCC.ShiftID = " & lShiftID.ToString & vbNewLine
            sSQL &= "   AND DATEDIFF(d,REPDATE.ShiftStartDateOnly,@ShiftStartDateOnly)=0 " & vbNewLine
            ' This ordering is required. GetRealisticBatchCardDurations detects the end of a batch
            ' by comparing each row's BatchCardID with the previous row's, and it measures the
            ' gaps between consecutive completion times.
            sSQL &= " ORDER BY BCC.BatchCardID, BCC.CompletionDate " & vbNewLine
            GetDatasetCompletionTimes = typConnection.dbcConnector.GetDataSet(sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns the same completions as GetDatasetCompletionTimes, using identical filters,
    ''' collapsed to one row per batch card and unit of measure. ReconcileShiftBatchTimeCards uses
    ''' this set to decide whether the shift had any completions, and
    ''' GetStandardisedBatchCardDurations uses its totals.
    ''' </summary>
    Private Shared Function GetDatasetCompletionsGrouped(ByVal dtShiftStart As DateTime, ByVal lWorkCentreID As Long, ByVal lShiftID As Long, ByVal typConnection As clsConnectionVars) As DataSet
        'Get the batch cards and quantities completed in the selected work centre and shift

        GetDatasetCompletionsGrouped = New DataSet
        Try
            Dim sSQL As String = String.Empty
            sSQL &= " DECLARE @ShiftStartDateOnly DATETIME" & vbNewLine
            sSQL &= " SET @ShiftStartDateOnly = " & typConnection.dbcConnector.Date2SQL(dtShiftStart.Date) & vbNewLine
            sSQL &= " SELECT " & vbNewLine
            sSQL &= "   COUNT(*) AS CountNumBCUOMCompletions " & vbNewLine
            sSQL &= "   ,BCC.WorkCentreID" & vbNewLine
            sSQL &= "   ,BCC.ShiftID" & vbNewLine
            sSQL &= "   ,BCC.BatchCardID" & vbNewLine
            sSQL &= "   ,BC.ProductID" & vbNewLine
            sSQL &= "   ,BC.BatchNumber " & vbNewLine
            ' TotalActualQty is summed in the completion's own unit, unlike CompletedQty in the
            ' per-completion query; GetStandardisedBatchCardDurations converts it afterwards.
            sSQL &= "   ,SUM(BCC.ActualQty ) AS TotalActualQty" & vbNewLine
            sSQL &= "   ,BCC.UOMID " & vbNewLine
            ' MIN reduces the joined rate rows to a single value per group.
            sSQL &= "   ,MIN(PFP.UnitsPerHour ) AS UnitsPerHour" & vbNewLine
            sSQL &= "   ,MIN(PFP.UnitsPerShift ) AS UnitsPerShift" & vbNewLine
            sSQL &= " FROM [FML_BatchCardCompletion] BCC" & vbNewLine
            sSQL &= " CROSS APPLY dbo.GetCompletionShiftDetails(BCC.CompletionDate, BCC.ShiftID) REPDATE " & vbNewLine
            sSQL &= " LEFT JOIN FML_BatchCard BC ON BC.ID = BCC.BatchCardID " & vbNewLine
            sSQL &= " LEFT JOIN FML_Formula F ON F.ID = BC.FormulaID " & vbNewLine
            sSQL &= " LEFT JOIN FML_Procedure P ON P.ID = BC.ProcedureID " & vbNewLine
            sSQL &= " LEFT JOIN FML_ProcedureFinProduct PFP ON (PFP.ProcedureID = BC.ProcedureID AND PFP.ProductID = BC.ProductID )" & vbNewLine
            sSQL &= " LEFT JOIN Shift S ON S.ID = BCC.ShiftID " & vbNewLine
            sSQL &= " WHERE " & vbNewLine
            sSQL &= "   BCC.IsReversed = 0 AND BCC.ReverseCompletionID = 0 AND BCC.ActualQty>0 " & vbNewLine
            sSQL &= "   AND BCC.WorkCentreID = " & lWorkCentreID.ToString & vbNewLine
            sSQL &= "   AND BCC.ShiftID = " & lShiftID.ToString & vbNewLine
            sSQL &= "   AND DATEDIFF(d,REPDATE.ShiftStartDateOnly,@ShiftStartDateOnly)=0 " & vbNewLine
            ' A batch card with completions in two different units appears as two rows, which
            ' GetStandardisedBatchCardDurations adds back together.
            sSQL &= " GROUP BY BCC.WorkCentreID, BCC.ShiftID, BCC.BatchCardID ,BC.ProductID,  BC.BatchNumber, BCC.UOMID  " & vbNewLine
            GetDatasetCompletionsGrouped = typConnection.dbcConnector.GetDataSet(sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the automatic timecards for one work centre, shift and shift date. It first
    ''' reverses what an earlier run added, using the FML_TSTimeCardUpdateDetail rows. It then reads
    ''' the shift's batch completions, turns them into per-batch durations and percentages, and
    ''' gives each staff member that share of their worked hours on one timecard per batch card.
    ''' With no completions, hours go to a BatchCardID 0 timecard, and only for work centres flagged
    ''' _NonSpecificLabour. bChangesMade is set when a timecard is created or emptied for deletion.
    ''' </summary>
    Public Shared Function ReconcileShiftBatchTimeCards(ByVal dtShiftStart As DateTime, ByVal typWorkCentre As cls_MFG_WorkCentre, ByVal typShift As cls_Shift, ByVal bIsInTransaction As Boolean, ByVal typConnection As clsConnectionVars, Optional ByRef bChangesMade As Boolean = False) As Boolean
        'Creates (or flushes) timecards based on the times and qtys of recent completions for the shift and workcentre
        ' 07.1.0 Reverse Transaction Timecards, correcting reversal timecard costs
        ' 07.1.2 Account validation times if entered manually
        ' 07.2.11 Removed use of autoupdate. TimeCardAutoMethod stored on work centre may now be redundant
        ' 07.1.4 Updated variable name from autoupdate to autotimecard
        Dim bSuccess As Boolean = False
        Try
            'Tracking variables
            Dim dtsCompletions As DataSet
            Dim dtsCompletionTimes As DataSet
            ' Every query below uses typNewShift, whose start and finish are set for dtShiftStart
            ' by SetShiftActualStartFinishTimes; typShift is used only to make the clone.
            Dim typNewShift As cls_Shift = typShift.Clone(typConnection) 'Local instance of the shift
            Dim sortBatchDurations As New SortedList(Of Long, Decimal) 'Calculated times to hold, indexed by batch card id
            Dim sortBatchPercentages As New SortedList(Of Long, Decimal) 'Percentage split of hours amongst the batch cards
            Dim lstTypStaffCards As List(Of cls_FML_BatchCardStaffEmployee)
            Dim typStaffCard As cls_FML_BatchCardStaffEmployee
            Dim typTSUpdate As New cls_FML_TSTimeCardUpdate
            ' Reset first, because the ByRef argument may carry a value from the caller's previous
            ' call.
            bChangesMade = False

            'Time card method
            Dim eDefaultAutoMethod As eTimeCardAutoMethod = eTimeCardAutoMethod.BatchCompletionTimes

            'Force all the shift start and end dates
            clsShift.SetShiftActualStartFinishTimes(typNewShift, dtShiftStart, typConnection)

            'Previously updated timecards? Get timecards from the work centre for the shift
            'Any timecards entered for the second day of a 24 hour shift starting on dtmShiftStart will be read and updated as one unit
            Dim lstTypExistingTimeCards As List(Of cls_MFG_TimeCard) = clsTimeCard.GetMFG_TimeCards(" WHERE WorkCentreID = " & typWorkCentre.ID &
                                                                                                     " AND ShiftID = " & typNewShift.ID &
                                                                                                     " AND DATEDIFF(d,[TimeCardDate]," & typConnection.dbcConnector.Date2SQL(typNewShift.StartTime.Date) & ")=0 ",
                                                                                                     typConnection)
            Dim typTSUpdateDetail As cls_FML_TSTimeCardUpdateDetail
            ' The list holds every timecard for this work centre, shift and date, including
            ' manually entered ones. Only cards with a detail row under the flagged update record
            ' have hours taken off, but SaveMFG_TimeCards below rewrites all of them, which
            ' refreshes each card's DateUpdated and UpdatedByID.
            If lstTypExistingTimeCards.Count > 0 Then
                'Remove the previous updates from the timecard running totals
                typTSUpdate = clsTSTimeCardUpdate.GetFML_TSTimeCardUpdate(" WHERE " &
                                                                          " WorkCentreID = " & typWorkCentre.ID.ToString &
                                                                          " AND ShiftID = " & typNewShift.ID.ToString &
                                                                          " AND DATEDIFF(d,ShiftStartDate," & typConnection.dbcConnector.Date2SQL(typNewShift.StartTime) & ")=0 " &
                                                                          " AND TimeCardsUpdatedFlag = " & Val(DBConnector.YesNoType.Yes), typConnection, 0)
                ' The update record and its details are keyed by work centre, shift and
                ' shift-start day, so each shift day has its own set of reversible additions.
                If typTSUpdate.ID > 0 Then
                    'The update has been done, otherwise the previous update was done by completion rate and any hours group adjustments should not be reversed.
                    'Remove the effect of the previously generated timecards, using the cls_MFG_TSTimeCardUpdateDetail
                    For Each typTimeCard As cls_MFG_TimeCard In lstTypExistingTimeCards
                        typTSUpdateDetail = clsTSTimeCardUpdateDetail.GetFML_TSTimeCardUpdateDetail(" WHERE MFG_TimeCardID = " & typTimeCard.ID.ToString & " AND FML_TSTimeCardUpdateID = " & typTSUpdate.ID.ToString, typConnection)
                        If typTSUpdateDetail.ID > 0 Then
                            ' Worked example: a card holding 2.5 NormalHours whose detail records
                            ' 2.5 added hours drops to 0 and is marked for deletion. A card that
                            ' also had 1 hour entered by hand keeps that 1 hour and is only
                            ' updated. Reconciliation here adds only to NormalHours, so the
                            ' overtime fields are not touched.
                            typTimeCard.NormalHours -= typTSUpdateDetail.HoursAdded
                            clsTSTimeCardUpdateDetail.DeleteFML_TSTimeCardUpdateDetail(typTSUpdateDetail, typConnection)
                            typTSUpdateDetail.ID = 0
                            ' A card marked deleted goes through GetSQL_Delete_MFG_TimeCard on
                            ' save, which also removes any remaining detail rows for it.
                            If typConnection.mlpProcessor.FormatNumber(typTimeCard.NormalHours, 2) <= 0 Then
                                'Delete the master timecard (which should normally be empty). Can't go below 0 hours
                                typTimeCard._IsDeleted = True
                                bChangesMade = True
                            End If
                        End If
                    Next
                    'Take out the effects of previous timecards 
                    bSuccess = SaveMFG_TimeCards(lstTypExistingTimeCards, typConnection, bIsInTransaction)
                End If
            End If

            'Get the completions between start and finish times. lWorkCentreID and lShiftID refer to current values in database
            'Any timecards entered for the second day of a 24 hour shift starting on dtmShiftStart will be read in as one unit
            dtsCompletions = GetDatasetCompletionsGrouped(dtShiftStart:=typNewShift.StartTime, lWorkCentreID:=typWorkCentre.ID, lShiftID:=typNewShift.ID, typConnection:=typConnection)
            dtsCompletionTimes = GetDatasetCompletionTimes(dtShiftStart:=typNewShift.StartTime, lWorkCentreID:=typWorkCentre.ID, lShiftID:=typNewShift.ID, typConnection:=typConnection)

            ' Only the grouped set is tested. Both sets share the same filters, so they are empty
            ' or non-empty together.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsCompletions)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    bSuccess = False
                Case DBConnector.TrueFalseErrorType.False
                    'Get the record to flag labour cost reconciliation
                    'Also used to track updates done from batch performance data
                    typTSUpdate = clsTSTimeCardUpdate.GetFML_TSTimeCardUpdate(" WHERE " &
                                                                              " WorkCentreID = " & typWorkCentre.ID.ToString &
                                                                              " AND ShiftID = " & typNewShift.ID.ToString &
                                                                              " AND DATEDIFF(d,ShiftStartDate," & typConnection.dbcConnector.Date2SQL(typNewShift.StartTime) & ")=0 ",
                                                                              typConnection, 0)

                    ' The method is taken from eDefaultAutoMethod; changing that default to
                    ' StandardRate switches to the grouped, rate-based durations.
                    Dim eAutoMethod As eTimeCardAutoMethod
                    If eAutoMethod = 0 Then eAutoMethod = eDefaultAutoMethod

                    'Get the durations
                    Select Case eAutoMethod
                        Case eTimeCardAutoMethod.StandardRate 'Use standard rates. Does not consider faster/slower completions for different batches
                            ' Standard durations come back in hours and realistic ones in minutes.
                            ' Only their ratios are used below, so the unit cancels out.
                            sortBatchDurations = GetStandardisedBatchCardDurations(dtsCompletions.Tables(0).DefaultView, typConnection)
                        Case eTimeCardAutoMethod.BatchCompletionTimes 'Complete short durations for efficient batches, and longer durations for less efficient batchs
                            ' This method reads the per-completion rows, which must stay ordered
                            ' by batch card and completion time.
                            sortBatchDurations = GetRealisticBatchCardDurations(dtsCompletionTimes.Tables(0).DefaultView, typConnection)
                    End Select

                    'Work out the percentage split of the duration between the batch cards. 
                    sortBatchPercentages.Clear()
                    ' Worked example: durations {101: 30, 102: 90} total 120, giving 25 percent to
                    ' batch 101 and 75 percent to batch 102. If every duration is 0, each batch
                    ' gets 100 divided by the number of batches, e.g. 50 and 50 for two.
                    Dim decHoursMinsTotal As Decimal = (From x As KeyValuePair(Of Long, Decimal) In sortBatchDurations Select x.Value).Sum
                    For Each kvpTime As KeyValuePair(Of Long, Decimal) In sortBatchDurations
                        Dim decPerc As Decimal
                        ' When the durations total 0, the employee's hours are split equally
                        ' between the batch timecards.
                        If decHoursMinsTotal = 0 Then
                            'Split equally between the batches on this timecard
                            decPerc = 100D / sortBatchDurations.Count
                        Else
                            ' Percentages are kept on a 0 to 100 scale, so the hours calculation
                            ' below divides by 100 again.
                            decPerc = CDbl(kvpTime.Value / decHoursMinsTotal) * 100
                        End If
                        ' Keys come from the SortedList of durations, so each batch card ID is
                        ' added only once.
                        sortBatchPercentages.Add(kvpTime.Key, decPerc)
                    Next

                    'Iterate through the staff doing this shift on the timecard
                    lstTypStaffCards = clsFML_BatchCardStaffEmployee.GetFML_BatchCardStaffEmployees(typNewShift.StartTime, typWorkCentre.ID, typNewShift.ID, typConnection)
                    ' Each staff record gets one timecard per batch card: with two staff records
                    ' and three batches, six timecards are found or created and updated.
                    For Each typStaffCard In lstTypStaffCards
                        'Now we know the total batch gross we can go through each batch
                        For Each kvpBatchPercentage As KeyValuePair(Of Long, Decimal) In sortBatchPercentages
                            'Get or create the timecard reflecting on the assignment of the batch hours
                            Dim typTimeCard As cls_MFG_TimeCard = GetMFG_TimeCard(" WHERE WorkCentreID = " & typWorkCentre.ID &
                                                                                                     " AND ShiftID = " & typNewShift.ID &
                                                                                                     " AND BatchCardID = " & kvpBatchPercentage.Key &
                                                                                                     " AND EmployeeID = " & typStaffCard.EmployeeID &
                                                                                                     " AND DATEDIFF(d,TimeCardDate," & typConnection.dbcConnector.Date2SQL(typNewShift.StartTime.Date) & ")=0 ",
                                                                                                     typConnection)
                            Dim lLinenID As Long = typTimeCard.ID

                            'Set up the TS_TimeCardUpdate record if it hasn't yet been done
                            If typTSUpdate.ID = 0 Then
                                ' The update record is inserted only when there is at least one
                                ' staff member and batch to book, and its TimeCardsUpdatedFlag
                                ' stays at No until every hour has been booked.
                                typTSUpdate.WorkCentreID = typWorkCentre.ID
                                typTSUpdate.ShiftID = typNewShift.ID
                                typTSUpdate.ShiftStartDate = typNewShift.StartTime
                                typTSUpdate.TimeCardsUpdatedFlag = 0 'No
                                clsTSTimeCardUpdate.InsertFML_TSTimeCardUpdate(typTSUpdate, typConnection)
                            End If

                            'Add the hours to the timecard
                            Dim decTotalHoursWorked As Decimal = New Decimal(typStaffCard.EndDateTime.Subtract(typStaffCard.StartDateTime).TotalHours * (kvpBatchPercentage.Value / 100)) 'Percentage hours done for the batch
                            ' Worked example: a staff record from 06:00 to 14:00 spans 8 hours, so
                            ' at 25 percent for a batch, 2 hours are added to that batch's
                            ' timecard.
                            typTimeCard.NormalHours += decTotalHoursWorked

                            ' A card that came back blank from GetMFG_TimeCard, or one with no
                            ' employee, gets its identifying fields filled in before the first
                            ' save, so the insert writes a fully keyed row.
                            If typTimeCard.ID = 0 Or typTimeCard.EmployeeID = 0 Then
                                'Assign the employee into the timecard properly the first time
                                With typTimeCard
                                    .EmployeeID = typStaffCard.EmployeeID
                                    .BatchCardID = kvpBatchPercentage.Key
                                    .TimeCardDate = typNewShift.StartTime.Date
                                    .ShiftID = typNewShift.ID
                                    .WorkCentreID = typWorkCentre.ID
                                End With
                                'Save the timecard that has been updated
                                SaveMFG_TimeCard(typTimeCard:=typTimeCard, typConnection:=typConnection, bIsWithinTxn:=bIsInTransaction)
                                ' Adding hours to a card that already existed does not set
                                ' bChangesMade; only new cards do.
                                bChangesMade = True
                            Else
                                'Save the timecard that has been updated
                                SaveMFG_TimeCard(typTimeCard:=typTimeCard, typConnection:=typConnection, bIsWithinTxn:=bIsInTransaction)
                            End If

                            'Check the details of the update
                            typTSUpdateDetail = clsTSTimeCardUpdateDetail.GetFML_TSTimeCardUpdateDetail(" WHERE MFG_TimeCardID = " & typTimeCard.ID.ToString & " AND FML_TSTimeCardUpdateID = " & typTSUpdate.ID.ToString, typConnection)

                            ' SaveMFG_TimeCard has already put the new key into typTimeCard.ID, so
                            ' the detail can point at a freshly inserted card. If a detail already
                            ' exists, as when two staff records for the same employee fall in the
                            ' same shift, its HoursAdded grows so that a later reversal removes
                            ' the full amount.
                            If typTSUpdateDetail.ID = 0 Then
                                typTSUpdateDetail.MFG_TimeCardID = typTimeCard.ID
                                typTSUpdateDetail.HoursAdded = decTotalHoursWorked
                                typTSUpdateDetail.FML_TSTimeCardUpdateID = typTSUpdate.ID
                            Else
                                typTSUpdateDetail.HoursAdded += decTotalHoursWorked
                            End If

                            ' The ID test is repeated because the branch above leaves the ID
                            ' unchanged: a new detail is inserted and an existing one is updated.
                            If typTSUpdateDetail.ID = 0 Then
                                clsTSTimeCardUpdateDetail.InsertFML_TSTimeCardUpdateDetail(typTSUpdateDetail, typConnection)
                            Else
                                clsTSTimeCardUpdateDetail.UpdateFML_TSTimeCardUpdateDetail(typTSUpdateDetail, typConnection)
                            End If
                        Next
                    Next
                    'Save the record marking the timecard as updated
                    typTSUpdate.TimeCardsUpdatedFlag = DBConnector.YesNoType.Yes
                    ' The flag turns Yes only after every staff record and batch has been booked,
                    ' and the reversal step at the top of this function acts only on records with
                    ' this flag.
                    clsTSTimeCardUpdate.UpdateFML_TSTimeCardUpdate(typTSUpdate, typConnection)

                    ' True here means the loops finished without an exception.
                    bSuccess = True

                ' No completions. Hours are booked only for work centres flagged
                ' _NonSpecificLabour, onto BatchCardID 0 cards; otherwise nothing is added, though
                ' any reversal above has already been saved.
                Case DBConnector.TrueFalseErrorType.True
                    If typWorkCentre._NonSpecificLabour = DBConnector.YesNoType.Yes Then

                        'Update the times but do not assign specifically to any particular product
                        lstTypStaffCards = clsFML_BatchCardStaffEmployee.GetFML_BatchCardStaffEmployees(typNewShift.StartTime, typWorkCentre.ID, typNewShift.ID, typConnection)
                        ' Follows the same booking pattern as the completion branch, except that
                        ' each staff member's whole span goes to one BatchCardID 0 card per
                        ' employee, and a detail row tracks it for later reversal.
                        For Each typStaffCard In lstTypStaffCards

                            'Get or create the timecard reflecting on the assignment of the batch hours
                            Dim typTimeCard As cls_MFG_TimeCard = GetMFG_TimeCard(" WHERE WorkCentreID = " & typWorkCentre.ID &
                                                                                                     " AND ShiftID = " & typNewShift.ID &
                                                                                                     " AND BatchCardID = 0 " &
                                                                                                     " AND EmployeeID = " & typStaffCard.EmployeeID &
                                                                                                     " AND DATEDIFF(d,[TimeCardDate]," & typConnection.dbcConnector.Date2SQL(typNewShift.StartTime.Date) & ")=0 ",
                                                                                                     typConnection)
                            Dim lTimeCardID As Long = typTimeCard.ID

                            'Set up the TS_TimeCardUpdate record if it hasn't yet been done
                            If typTSUpdate.ID = 0 Then
                                typTSUpdate.WorkCentreID = typWorkCentre.ID
                                typTSUpdate.ShiftID = typNewShift.ID
                                typTSUpdate.ShiftStartDate = typNewShift.StartTime
                                typTSUpdate.TimeCardsUpdatedFlag = 0 'No
                                clsTSTimeCardUpdate.InsertFML_TSTimeCardUpdate(typTSUpdate, typConnection)
                            End If

                            'Total employee hours on the job
                            Dim decTimeDeltaMins As Decimal = New Decimal(typStaffCard.EndDateTime.Subtract(typStaffCard.StartDateTime).TotalHours) 'Hours staff member worked
                            'Put the hours worked into the timecard
                            typTimeCard.NormalHours += decTimeDeltaMins

                            ' The card has already received its hours above, e.g. 8.5 for a staff
                            ' record from 06:00 to 14:30. A new card gets its keys here, before
                            ' its first save.
                            If typTimeCard.ID = 0 Or typTimeCard.EmployeeID = 0 Then
                                'Assign the employee into the timecard properly the first time
                                With typTimeCard
                                    .EmployeeID = typStaffCard.EmployeeID
                                    .BatchCardID = 0
                                    .TimeCardDate = typNewShift.StartTime.Date
                                    .ShiftID = typNewShift.ID
                                    .WorkCentreID = typWorkCentre.ID
                                End With
                                'Save the timecard that has been updated
                                SaveMFG_TimeCard(typTimeCard:=typTimeCard, typConnection:=typConnection, bIsWithinTxn:=bIsInTransaction)
                                bChangesMade = True
                            Else
                                'Save the timecard that has been updated
                                SaveMFG_TimeCard(typTimeCard:=typTimeCard, typConnection:=typConnection, bIsWithinTxn:=bIsInTransaction)
                            End If

                            'Change (or create) the timecard update tracker
                            typTSUpdateDetail = clsTSTimeCardUpdateDetail.GetFML_TSTimeCardUpdateDetail(" WHERE MFG_TimeCardID = " & typTimeCard.ID.ToString & " AND FML_TSTimeCardUpdateID = " & typTSUpdate.ID.ToString, typConnection)

                            ' Uses the same detail tracking as the completion branch, so a rerun
                            ' can subtract exactly these hours.
                            If typTSUpdateDetail.ID = 0 Then
                                typTSUpdateDetail.MFG_TimeCardID = typTimeCard.ID
                                typTSUpdateDetail.HoursAdded = decTimeDeltaMins
                                typTSUpdateDetail.FML_TSTimeCardUpdateID = typTSUpdate.ID
                            Else
                                typTSUpdateDetail.HoursAdded += decTimeDeltaMins
                            End If

                            If typTSUpdateDetail.ID = 0 Then
                                clsTSTimeCardUpdateDetail.InsertFML_TSTimeCardUpdateDetail(typTSUpdateDetail, typConnection)
                            Else
                                clsTSTimeCardUpdateDetail.UpdateFML_TSTimeCardUpdateDetail(typTSUpdateDetail, typConnection)
                            End If
                        Next

                        'Save the record marking the flag the timecard update has been if not previously set
                        typTSUpdate.TimeCardsUpdatedFlag = DBConnector.YesNoType.Yes
                        clsTSTimeCardUpdate.UpdateFML_TSTimeCardUpdate(typTSUpdate, typConnection)
                        bSuccess = True

                    Else
                        'If the work centre labour cost is assigned to the batch card completion that produced the cost, then there are no more changes to make
                        bSuccess = True
                    End If
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function
    ''' <summary>
    ''' Estimates each batch card's duration in hours as its TotalActualQty, after
    ''' clsUnitOfMeasure.GetStockOnHandUOMQty with the row's product and unit, divided by
    ''' UnitsPerHour. It expects rows from the grouped completion query. Rows with no quantity or no
    ''' positive rate add nothing, so such a batch is left out and gets no share of the staff hours.
    ''' Worked example: 500 units at 125 units per hour gives 4 hours.
    ''' </summary>
    Public Shared Function GetStandardisedBatchCardDurations(ByVal dtvCompletions As DataView, ByVal typConnection As clsConnectionVars) As SortedList(Of Long, Decimal)
        'ignores rate changes in completions.
        'This is consistent with the older method of splitting the busy time of the workcentre equally into blocks
        Dim sortBatchCardDurations As New SortedList(Of Long, Decimal)

        Try
            sortBatchCardDurations.Clear()
            'Get the time periods taken by each batch card to complete its quantity at its base quantity
            For Each dtvrComp As DataRowView In dtvCompletions
                Dim decTotalHoursMins As Decimal
                Dim decQty As Decimal = CDec(dtvrComp("TotalActualQty"))
                ' Val of the rate's text turns NULL into 0, so a batch without a
                ' FML_ProcedureFinProduct rate fails this test instead of reaching the division.
                If decQty > 0 AndAlso Val(dtvrComp("UnitsPerHour").ToString) > 0 Then
                    'If vallue is 0, we've already established in the completions SQL that batches were added,
                    'In case they wanted just to flag it as done
                    decTotalHoursMins = CType(clsUnitOfMeasure.GetStockOnHandUOMQty(CLng(dtvrComp("ProductID")),
                                                                                    CLng(dtvrComp("UOMID")),
                                                                                    decQty,
                                                                                    typConnection) / dtvrComp("UnitsPerHour"),
                               Decimal)

                    ' A batch card can appear on several rows, one per unit of measure, so its
                    ' hours are accumulated rather than replaced.
                    If sortBatchCardDurations.ContainsKey(CLng(dtvrComp("BatchCardID"))) Then
                        sortBatchCardDurations(CLng(dtvrComp("BatchCardID"))) += decTotalHoursMins
                    Else
                        sortBatchCardDurations.Add(CLng(dtvrComp("BatchCardID")), decTotalHoursMins)
                    End If
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sortBatchCardDurations
    End Function

    ''' <summary>
    ''' Estimates each batch card's duration in minutes from the time between its consecutive
    ''' completions. Rows must be ordered by batch card and then completion time, as
    ''' GetDatasetCompletionTimes returns them. The gaps after a batch's first completion measure
    ''' the time taken for the later quantities. The first completion's own time is then
    ''' extrapolated, at the batch's observed pace or, when the batch has only one completion, from
    ''' UnitsPerHour.
    ''' </summary>
    Public Shared Function GetRealisticBatchCardDurations(ByVal dtvCompletions As DataView, ByVal typConnection As clsConnectionVars) As SortedList(Of Long, Decimal)
        'Attempts to rationalise completion times where a product is formed in a gradual way
        'Attempts to estimate the batch durations based on the number of actual completions

        'Procedure is that we look for the work done for a consecutive group of completions batchcards for the
        'period between 2 consecutive completions, adding it up.
        'The initial completion denotes the start of formation on the batch card.

        Dim sortBatchDurations As New SortedList(Of Long, Decimal)
        Try
            Dim decTimeDelta As Decimal = 0
            Dim decQtyDelta As Decimal = 0
            ' decLastCompletionQty is set only at a batch's first completion, so it holds that
            ' first quantity. decQtyDelta sums the quantities of the later completions of the same
            ' batch, whose elapsed time has been added to the batch's duration.
            Dim decLastCompletionQty As Decimal = 0
            Dim dteLastTime As Date
            ' lLastBatchID starts at 0, which the new-batch test below treats as meaning there is
            ' no previous batch.
            Dim lLastBatchID As Long
            Dim bIsInitialCompletion As Boolean = True
            ' decProductivityCoeffEst carries the UnitsPerHour of the row just processed, so when
            ' a batch ends it holds that batch's last rate.
            Dim decProductivityCoeffEst As Decimal

            sortBatchDurations.Clear()
            'Condition 1: No completions before this
            For Each dtvrComp As DataRowView In dtvCompletions
                ' True only on the first row of a batch card that follows a different one; the
                ' very first row does not count as a change because lLastBatchID is still 0.
                Dim bIsNewBatchCompletion As Boolean = (lLastBatchID <> 0 AndAlso lLastBatchID <> dtvrComp("BatchCardID"))
                Dim dteCurrentCompletionTime As Date = dtvrComp("CompletionDate")
                ' On the first row dteLastTime is still the default Date, which gives a
                ' meaningless gap; it is discarded because bIsInitialCompletion zeroes the time
                ' delta.
                Dim tsDelta As TimeSpan = dteCurrentCompletionTime.Subtract(dteLastTime)

                'Allocate the timecard hours between the batch cards 
                If bIsNewBatchCompletion Then
                    'Account for other batch cards in the number of completions. This is the first completion 
                    '(possibly) do a bit of time assignment complexity
                    Dim decMinutes As Decimal
                    ' The previous batch is closed off before the current row is counted. With no
                    ' later completions, its only measured time is zero, so its first quantity is
                    ' timed from the rate: 40 units at 120 per hour gives 40 / 120 * 60 = 20
                    ' minutes.
                    If decQtyDelta = 0 Then
                        'If the quantity in the first completion, determine the hours/min based on the completion qty and production rate
                        If decProductivityCoeffEst = 0 Then
                            decMinutes = 0
                        Else
                            decMinutes = decLastCompletionQty / decProductivityCoeffEst * 60
                        End If
                        sortBatchDurations(lLastBatchID) += decMinutes
                    Else
                        ' Otherwise the first quantity is timed at the pace of the later ones: a
                        ' batch that made 200 units in 120 measured minutes and started with 50
                        ' gets 50 / 200 * 120 = 30 more minutes.
                        decMinutes = (decLastCompletionQty / decQtyDelta) * sortBatchDurations(lLastBatchID)
                        sortBatchDurations(lLastBatchID) += decMinutes
                    End If
                    ' Marks the current row as the new batch's first completion for the branch
                    ' below.
                    bIsInitialCompletion = True
                End If

                If bIsInitialCompletion Or bIsNewBatchCompletion Then
                    decTimeDelta = 0
                    decQtyDelta = 0
                    ' A batch's first completion adds no time; it only records its quantity for
                    ' the extrapolation when the batch closes.
                    decLastCompletionQty = dtvrComp("CompletedQty")
                Else
                    ' Only the gap since the previous completion of the same batch is added, and
                    ' its quantity is counted against that gap.
                    decTimeDelta = tsDelta.TotalMinutes
                    decQtyDelta += dtvrComp("CompletedQty")
                End If

                'Assign a timespan to the batch card
                If sortBatchDurations.Keys.Contains(CLng(dtvrComp("BatchCardID"))) Then
                    sortBatchDurations(CLng(dtvrComp("BatchCardID"))) += decTimeDelta
                Else
                    sortBatchDurations.Add(CLng(dtvrComp("BatchCardID")), decTimeDelta)
                End If

                dteLastTime = dtvrComp("CompletionDate")
                lLastBatchID = dtvrComp("BatchCardID")
                decProductivityCoeffEst = gcmlFunction.GetValue(dtvrComp("UnitsPerHour").ToString, 6)

                bIsInitialCompletion = False
            Next

            'Dangling quantity?
            If decQtyDelta > 0 Then
                'Average imputed rate on the delta quantity
                Dim decMinutes As Decimal = (decLastCompletionQty / decQtyDelta) * sortBatchDurations.Last.Value
                ' The last batch is closed the same way after the loop. Last is the highest key in
                ' the SortedList, which is the final batch processed, because rows arrive in
                ' ascending BatchCardID order.
                sortBatchDurations(sortBatchDurations.Last.Key) += decMinutes
            Else
                'Use the estimated completion rate from the last actual rate
                '(could've been coming from another timecard/shift)
                Dim decMinutes As Decimal
                ' Worked example over the whole function: batch 101 at 08:00 (50 units), 09:00
                ' (100) and 10:00 (100), then batch 102 once at 10:30 (40 units, 120 per hour),
                ' gives 120 + 30 = 150 minutes for 101 and 20 for 102 through this rate branch.
                If decProductivityCoeffEst = 0 Then
                    decMinutes = 0
                Else
                    decMinutes = decLastCompletionQty / decProductivityCoeffEst * 60
                End If
                sortBatchDurations(lLastBatchID) += decMinutes
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sortBatchDurations
    End Function

    ''' <summary>
    ''' Overload that loads the work centre and the shift by ID and delegates to the object-based
    ''' version, passing bChangesMade through by reference.
    ''' </summary>
    Public Shared Function ReconcileShiftBatchTimeCards(ByVal dtShiftStart As DateTime, ByVal lWorkCentreID As Long, ByVal lShiftID As Long, ByVal bIsInTransaction As Boolean, ByVal typConnection As clsConnectionVars, Optional ByRef bChangesMade As Boolean = False) As Boolean
        Dim bSuccess As Boolean = False
        Try
            Dim typWorkCentre As cls_MFG_WorkCentre = clsWorkCentre.GetMFG_WorkCentre(lWorkCentreID, typConnection)
            Dim typShift As cls_Shift = clsShift.GetShift(lShiftID, typConnection)
            bSuccess = ReconcileShiftBatchTimeCards(dtShiftStart, typWorkCentre, typShift, bIsInTransaction, typConnection, bChangesMade)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Overload for callers that already hold the shift object but have only the work centre ID.
    ''' </summary>
    Public Shared Function ReconcileShiftBatchTimeCards(ByVal dtShiftStart As DateTime, ByVal lWorkCentreID As Long, ByVal typShift As cls_Shift, ByVal bIsInTransaction As Boolean, typConnection As clsConnectionVars, Optional ByRef bChangesMade As Boolean = False) As Boolean
        Dim bSuccess As Boolean = False
        Try
            Dim typWorkCentre As cls_MFG_WorkCentre = clsWorkCentre.GetMFG_WorkCentre(lWorkCentreID, typConnection)

            bSuccess = ReconcileShiftBatchTimeCards(dtShiftStart, typWorkCentre, typShift, bIsInTransaction, typConnection, bChangesMade)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Overload for callers that hold the work centre object and a shift ID; ReconcileBatchCards
    ''' uses this one.
    ''' </summary>
    Public Shared Function ReconcileShiftBatchTimeCards(ByVal dtShiftStart As DateTime, ByVal typWorkCentre As cls_MFG_WorkCentre, ByVal lShiftID As Long, ByVal bIsInTransaction As Boolean, ByVal typConnection As clsConnectionVars, Optional ByRef bChangesMade As Boolean = False) As Boolean
        Dim bSuccess As Boolean = False
        Try
            Dim typShift As cls_Shift = clsShift.GetShift(lShiftID, typConnection)

            bSuccess = ReconcileShiftBatchTimeCards(dtShiftStart, typWorkCentre, typShift, bIsInTransaction, typConnection, bChangesMade)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Saves one timecard: it is deleted when _IsDeleted is set, updated when ID is above zero, and
    ''' inserted otherwise. When bIsWithinTxn is False the function opens and commits its own
    ''' transaction; when True it only executes, and the caller commits. A failed execute or commit
    ''' rolls back the connection's transaction in both cases, so a caller inside a transaction
    ''' should treat False as the end of that transaction.
    ''' </summary>
    Public Shared Function SaveMFG_TimeCard(ByVal typTimeCard As cls_MFG_TimeCard, ByVal typConnection As clsConnectionVars, Optional ByVal bIsWithinTxn As Boolean = False) As Boolean
        '*****************************************************************************************
        'Description: Used to save the object to database
        'Parameters: typTimeCard - timecard Object to be saved
        '            typConnection - connection parameters
        'Returns: Boolean 
        '*****************************************************************************************

        Dim bSuccess As Boolean
        Dim bOwnTxn As Boolean = False
        Try
            Dim sSQL As String = ""

            If bIsWithinTxn Then
                bOwnTxn = False
            Else
                'begin the txn
                bOwnTxn = typConnection.dbcConnector.BeginTransaction
                ' If the transaction cannot start, the function returns the default False without
                ' touching the database.
                If bOwnTxn = False Then Exit Function
            End If

            'Check if the object is to be deleted from the database
            If typTimeCard._IsDeleted Then
                ' Deletion is checked first, so a card flagged _IsDeleted is removed even though
                ' its ID is above zero.
                sSQL = GetSQL_Delete_MFG_TimeCard(typTimeCard, typConnection)
            ElseIf typTimeCard.ID > 0 Then
                sSQL = GetSQL_Update_MFG_TimeCard(typTimeCard, typConnection)
            Else
                sSQL = GetSQL_Insert_MFG_TimeCard(typTimeCard, typConnection)
            End If
            bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bIsWithinTxn = False Then
                If bSuccess Then bSuccess = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not bSuccess Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                ' The new key is copied from Identity into the object only after success, and
                ' ReconcileShiftBatchTimeCards needs it straight away to link detail rows.
                If typTimeCard.ID = 0 Then typTimeCard.ID = typConnection.dbcConnector.Identity
            End If
        Catch ex As Exception
            ' On an exception, only a transaction opened here is rolled back; a caller's
            ' transaction is left for the caller to handle.
            If bOwnTxn Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Saves a list of timecards in one transaction, either the caller's or one opened here. Each
    ''' card goes to SaveMFG_TimeCard with bIsWithinTxn True, so none of them commits on its own,
    ''' and the first failure stops the loop. An empty list does nothing and returns True.
    ''' </summary>
    Public Shared Function SaveMFG_TimeCards(ByVal lstTimeCards As List(Of cls_MFG_TimeCard), ByVal typConnection As clsConnectionVars, Optional ByVal bIsWithinTxn As Boolean = False) As Boolean
        '*****************************************************************************************
        'Description: Used to save the objects to database
        'Parameters: lstTimeCards - timecard objects to be saved
        '            typConnection - connection parameters
        'Returns: Boolean 
        '*****************************************************************************************

        Dim bSuccess As Boolean
        Dim bOwnTxn As Boolean = False
        Dim typTimeCard As cls_MFG_TimeCard

        Try
            If lstTimeCards.Count = 0 Then Exit Try 'No timecards to save, exit

            'check if txn needs to be started
            If bIsWithinTxn Then
                bOwnTxn = False
            Else
                'begin the txn
                bOwnTxn = typConnection.dbcConnector.BeginTransaction
                If bOwnTxn = False Then
                    'Exit if the transaction fails to start
                    Exit Try
                End If
            End If

            For Each typTimeCard In lstTimeCards
                ' bIsWithinTxn Or bOwnTxn is True at this point, because a failed BeginTransaction
                ' has already left the Try above.
                bSuccess = SaveMFG_TimeCard(typTimeCard, typConnection, bIsWithinTxn Or bOwnTxn)
                If Not bSuccess Then Exit For
            Next

            If bIsWithinTxn = False Then
                If bSuccess Then
                    bSuccess = typConnection.dbcConnector.CommitTransaction()
                End If
            End If

            ' This is reached only with a non-empty list, since the empty case leaves the Try
            ' earlier.
            If Not bSuccess And lstTimeCards.Count > 0 Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            If bOwnTxn Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' The Count test makes an empty list report success even though bSuccess was never set.
        Return bSuccess Or lstTimeCards.Count = 0
    End Function

    ''' <summary>
    ''' Same as the overload below, with typConnection moved to the end of the parameter list.
    ''' </summary>
    Public Shared Function SetTotalLabourCost(ByVal lJobID As Long, ByVal lBatchCardID As Long, ByRef decTotalLabourCost As Decimal, ByRef decTotalOverheadCost As Decimal, ByVal typConnection As clsConnectionVars) As Boolean
        SetTotalLabourCost = False
        Try
            SetTotalLabourCost = SetTotalLabourCost(typConnection, lJobID, lBatchCardID, decTotalLabourCost, decTotalOverheadCost)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Adds the labour and overhead cost of the timecards for a job, or for a batch card when
    ''' lJobID is 0 or less, to the two ByRef totals. The totals are added to rather than replaced,
    ''' so callers can accumulate several jobs or batches and must start them at zero themselves.
    ''' True is returned only when a result row is read; an Error or empty result returns False and
    ''' leaves the totals untouched.
    ''' </summary>
    Public Shared Function SetTotalLabourCost(ByVal typConnection As clsConnectionVars, ByVal lJobID As Long, ByVal lBatchCardID As Long, ByRef decTotalLabourCost As Decimal, ByRef decTotalOverheadCost As Decimal) As Boolean
        SetTotalLabourCost = False
        Try
            With typConnection.dbcConnector
                With typConnection.chlHandler
                    'Get the use overhead rate flag
                    Dim clsDefaultValue As New clsDefaultValueVar(typConnection, "WORK_CENTRE")
                    Dim dtsGrossCharge As DataSet
                    Dim sSQL As String
                    sSQL = ""
                    Dim lUseOverheadPercentage As Long

                    lUseOverheadPercentage = Val(clsDefaultValue.GetValue("USE_OVERHEAD_RATE", clsDefaultValueVar.EnumReturnValue.DefaultValue))

                    sSQL &= " DECLARE @UseOverheadPercentage AS INT "

                    If lUseOverheadPercentage <> clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ManageParameters.ReturnTypes.NumField1) Then
                        sSQL &= " SET @UseOverheadPercentage = " & 1
                    Else
                        sSQL &= " SET @UseOverheadPercentage = " & 0
                    End If
                    sSQL &= " SELECT"
                    sSQL &= " 	  SUM(TotalLabourCost) As TotalLabourCost"
                    sSQL &= " 	, SUM(TotalOverheadCost) As TotalOverheadCost"
                    sSQL &= " FROM"
                    sSQL &= " ("
                    sSQL &= " 	SELECT"
                    sSQL &= " 		 SUM"
                    sSQL &= " 		 ("
                    ' Labour cost per timecard is hours times the employee type's Numfield1 rate,
                    ' with time-and-a-half hours weighted 1.5 and double hours 2. Worked example:
                    ' 8 normal, 2 time-and-a-half and 0 double hours at rate 20 give 160 + 60 =
                    ' 220.
                    sSQL &= " 			 (TimeCard.NormalHours * EmployeeType.Numfield1) "
                    sSQL &= " 			 +"
                    sSQL &= " 			 ((TimeCard.TimeHalfHours * EmployeeType.Numfield1) * 1.5) "
                    sSQL &= " 			 +"
                    sSQL &= " 			 ((TimeCard.DoubleHours * EmployeeType.Numfield1) * 2)	 "
                    sSQL &= " 		 ) As TotalLabourCost"
                    sSQL &= " 		 , "
                    sSQL &= " 		 CASE WHEN @UseOverheadPercentage = " & 1 & " THEN"
                    sSQL &= " 			 SUM"
                    sSQL &= " 			 ("
                    sSQL &= " 				 (TimeCard.NormalHours * EmployeeType.Numfield1) "
                    sSQL &= " 				 +"
                    sSQL &= " 				 ((TimeCard.TimeHalfHours * EmployeeType.Numfield1) * 1.5) "
                    sSQL &= " 				 +"
                    sSQL &= " 				 ((TimeCard.DoubleHours * EmployeeType.Numfield1) * 2)	 "
                    ' Overhead is the same labour cost times the work centre's OverheadPerc taken
                    ' as a percentage: 220 at 10 percent adds 22. It is 0 when the variable is not
                    ' 1.
                    sSQL &= " 			 ) * (WorkCentre.OverheadPerc / 100) "
                    sSQL &= " 		 ELSE"
                    sSQL &= " 			 0	"
                    sSQL &= " 		 END As TotalOverheadCost"
                    sSQL &= " 	FROM"
                    sSQL &= " 		MFG_TimeCard As TimeCard"
                    ' The INNER JOINs drop timecards whose employee, employee type or work centre
                    ' cannot be found, so those hours are not costed.
                    sSQL &= " 		INNER JOIN Employee ON TimeCard.EmployeeID = Employee.ID"
                    sSQL &= " 		INNER JOIN Param AS EmployeeType ON Employee.EmployeeTypeID = EmployeeType.ID"
                    sSQL &= " 		INNER JOIN MFG_WorkCentre AS WorkCentre ON TimeCard.WorkCentreID = WorkCentre.ID"
                    sSQL &= " 	WHERE "
                    ' JobID takes priority; the batch card filter is used only when no positive
                    ' job ID is given.
                    If lJobID > 0 Then
                        sSQL &= " JobID = " & lJobID
                    Else
                        sSQL &= " BatchCardID = " & lBatchCardID
                    End If
                    ' Grouping by work centre lets each group apply its own OverheadPerc, and the
                    ' outer query then sums the groups. With no matching timecards the outer
                    ' aggregate still returns one row, holding NULL sums.
                    sSQL &= " 	GROUP BY TimeCard.WorkCentreID, WOrkCentre.OverheadPerc "
                    sSQL &= " ) As TimeCard "

                    Dim typDbConnector As DBConnector.iDatabaseInterface
                    typDbConnector = typConnection.dbcConnector
                    dtsGrossCharge = typDbConnector.GetDataSet(sSQL)
                    Select Case typDbConnector.DatasetIsEmpty(dtsGrossCharge)
                        Case DBConnector.TrueFalseErrorType.Error
                            ' Inside the nested With blocks, the leading dot refers to
                            ' typConnection.chlHandler, the innermost one.
                            .Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typDbConnector.GetErrorException, MsgBoxStyle.Critical)
                            Exit Function
                        Case DBConnector.TrueFalseErrorType.False
                            ' The sums pass through ToString before GetValue reads them, so a NULL
                            ' sum arrives as an empty string.
                            decTotalLabourCost += gcmlFunction.GetValue(dtsGrossCharge.Tables(0).Rows(0).Item("TotalLabourCost").ToString, -1)
                            decTotalOverheadCost += gcmlFunction.GetValue(dtsGrossCharge.Tables(0).Rows(0).Item("TotalOverheadCost").ToString, -1)
                        Case Else
                            Exit Function
                    End Select
                    typDbConnector = Nothing
                End With
            End With
            SetTotalLabourCost = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns the raw total of normal, time-and-a-half and double hours booked to a batch card,
    ''' with no overtime weighting. An ID of 0 returns 0 at once, so the BatchCardID 0 cards booked
    ''' for non-specific labour are never totalled here.
    ''' </summary>
    Public Shared Function GetBatchCardHours(ByVal lBatchCardID As Long, ByVal typConnection As clsConnectionVars) As Decimal
        GetBatchCardHours = 0
        Try
            Dim sSQL As String = ""
            Dim dtsBatchCard As DataSet

            'No batch card, no hours
            If lBatchCardID = 0 Then Exit Try

            ' If the batch has no timecards, the three SUMs are NULL and so is their total; a NULL
            ' in any one SUM makes the whole expression NULL.
            sSQL = "SELECT SUM([NormalHours]) + SUM([TimeHalfHours]) + SUM([DoubleHours]) AS TotalHours" & vbNewLine
            sSQL &= " FROM MFG_TimeCard " & vbNewLine
            sSQL &= " WHERE BatchCardID = " & lBatchCardID

            dtsBatchCard = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsBatchCard)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    ' The aggregate without GROUP BY returns one row, which is read here; an empty
                    ' or Error result leaves the 0 set at the start.
                    GetBatchCardHours = gcmlFunction.GetValue(dtsBatchCard.Tables(0).Rows(0).Item("TotalHours").ToString, 2)
                Case DBConnector.TrueFalseErrorType.True
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
