''' <summary>
''' Maps rows of the FML_QCIntervalRecord table to and from cls_FML_QCIntervalRecord objects, all
''' through shared methods that build SQL text and hand it to the connector on typConnection. Reads
''' go from GetFML_QCIntervalRecord through GetSQL_FML_QCIntervalRecord to the connector's
''' GetDataSet, then to Populate_FML_QCIntervalRecord, which copies the first row into a new object.
''' Writes go from InsertFML_QCIntervalRecord or UpdateFML_QCIntervalRecord through the matching
''' GetSQL_ builder to ExecSQL, and on success stamp a clsUserUpdateLog entry for the record. Errors
''' are passed to typConnection.chlHandler rather than thrown, so callers see a default object,
''' False or a LogCriticalError statement instead of an exception.
''' </summary>
Public Class clsQCIntervalRecord
    ''' <summary>
    ''' Copies row lRow (default 0) of the first table into a new object and always returns that
    ''' object. When the dataset is empty, the object keeps its defaults. When an error occurs, the
    ''' handler is called and the object keeps whatever fields were set before the failure. The row
    ''' must hold every column read below, including ProductID, which only the join in
    ''' GetSQL_FML_QCIntervalRecord supplies.
    ''' </summary>
    Public Shared Function Populate_FML_QCIntervalRecord(dtsDataset As System.Data.DataSet, typConnection As clsConnectionVars, Optional lRow As Long = 0) As cls_FML_QCIntervalRecord
        Dim typFML_QCIntervalRecord As New cls_FML_QCIntervalRecord
        Try
            ' Only the False result (not empty) reads the row; the empty result falls to Case Else
            ' and leaves the new object untouched.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(lRow)
                        ' Val turns the text of a DBNull or blank cell into 0 and reads only the
                        ' leading number, so "12abc" gives 12; numeric columns therefore never
                        ' fail here on nulls.
                        typFML_QCIntervalRecord.ID = Val(.Item("ID").ToString)
                        typFML_QCIntervalRecord.WarehouseID = Val(.Item("WarehouseID").ToString)
                        typFML_QCIntervalRecord.WorkCentreID = Val(.Item("WorkCentreID").ToString)
                        typFML_QCIntervalRecord.ShiftID = Val(.Item("ShiftID").ToString)
                        ' Date columns are copied only when not null, so a null leaves the
                        ' property at the default the new object gave it rather than raising a
                        ' cast error.
                        If Not IsDBNull(.Item("AnswerDate")) Then
                            typFML_QCIntervalRecord.AnswerDate = .Item("AnswerDate")
                        End If
                        typFML_QCIntervalRecord.BatchCardID = Val(.Item("BatchCardID").ToString)
                        ' Assigned directly rather than through Val, so a value that cannot
                        ' convert to the property's type raises an exception; the Catch then stops
                        ' the copy and every later field stays unset.
                        typFML_QCIntervalRecord.QuestionSetID = .Item("QuestionSetID")
                        typFML_QCIntervalRecord.AnswerIndex = Val(.Item("AnswerIndex").ToString)
                        typFML_QCIntervalRecord.ReferenceType = Val(.Item("ReferenceType").ToString)
                        If Not IsDBNull(.Item("IntervalStartTime")) Then
                            typFML_QCIntervalRecord.IntervalStartTime = .Item("IntervalStartTime")
                        End If
                        typFML_QCIntervalRecord.IntervalMinutes = Val(.Item("IntervalMinutes").ToString)
                        typFML_QCIntervalRecord.NumberOfIntervals = Val(.Item("NumberOfIntervals").ToString)
                        typFML_QCIntervalRecord.EnteredByID = Val(.Item("EnteredByID").ToString)
                        If Not IsDBNull(.Item("EnteredDate")) Then
                            typFML_QCIntervalRecord.EnteredDate = .Item("EnteredDate")
                        End If
                        typFML_QCIntervalRecord.LastUpdatedByID = Val(.Item("LastUpdatedByID").ToString)
                        If Not IsDBNull(.Item("LastUpdated")) Then
                            typFML_QCIntervalRecord.LastUpdated = .Item("LastUpdated")
                        End If
                        typFML_QCIntervalRecord.SupervisorSignID = Val(.Item("SupervisorSignID").ToString)
                        If Not IsDBNull(.Item("SupervisorSignDate")) Then
                            typFML_QCIntervalRecord.SupervisorSignDate = .Item("SupervisorSignDate")
                        End If
                        typFML_QCIntervalRecord.FinishedProductID = .Item("FinishedProductID")
                        ' Comes from the joined batch card's ProductID, which the select query
                        ' turns into 0 when no batch card matches.
                        typFML_QCIntervalRecord._ProductID = Val(.Item("ProductID").ToString)
                    End With
                Case DBConnector.TrueFalseErrorType.Error
                   ' The connector reported an error while checking the dataset, so its stored
                   ' exception is reported in place of a thrown one.
                   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case Else
                    'No dataset - i.e do nothing
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFML_QCIntervalRecord
    End Function
    
    ''' <summary>
    ''' Saves an existing record by its ID and returns True only if both the UPDATE and the log
    ''' stamp succeed. bOK is overwritten by the stamp's result, so a failed stamp after a good
    ''' UPDATE still returns False even though the row has changed.
    ''' </summary>
    Public Shared Function UpdateFML_QCIntervalRecord(typFML_QCIntervalRecord As cls_FML_QCIntervalRecord, typConnection As clsConnectionVars) As Boolean
        Dim bOK As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_FML_QCIntervalRecord(typFML_QCIntervalRecord, typConnection)
            bOK = typConnection.dbcConnector.ExecSQL(sSQL)
            If bOK = True Then
                Dim usrLOG As New clsUserUpdateLog(eUserUpdateReferenceType.FML_QC_IntervalHeader, typConnection)
                ' A record carrying a supervisor ID is logged as a supervisor save, with that ID
                ' passed through; any other record is logged as a plain update.
                If typFML_QCIntervalRecord.SupervisorSignID > 0 Then
                    bOK = usrLOG.StampUserUpdate(eUserUpdateType.SupervisorSaved, typFML_QCIntervalRecord.ID, 0, typFML_QCIntervalRecord.SupervisorSignID)
                Else
                    bOK = usrLOG.StampUserUpdate(eUserUpdateType.UpdateSaved, typFML_QCIntervalRecord.ID)
                End If
            Else
               ' ExecSQL returned False, so the connector's own error exception is reported; no
               ' log entry is written.
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bOK
    End Function
    ''' <summary>
    ''' Adds a new row, writes the new identity back into the object's ID, and stamps a Created
    ''' entry, plus a SupervisorSaved entry when the record is already signed. The return value is
    ''' the result of the last stamp made, so a failed Created stamp can be hidden by a successful
    ''' supervisor stamp.
    ''' </summary>
    Public Shared Function InsertFML_QCIntervalRecord(typFML_QCIntervalRecord As cls_FML_QCIntervalRecord, typConnection As clsConnectionVars) As Boolean
        Dim bOK As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_FML_QCIntervalRecord(typFML_QCIntervalRecord, typConnection)
            bOK = typConnection.dbcConnector.ExecSQL(sSQL)
            If bOK = True Then
                ' Identity is read straight after the insert and before either log stamp, so the
                ' stamps and the caller both see the ID the database just assigned.
                typFML_QCIntervalRecord.ID = typConnection.dbcConnector.Identity
                Dim usrLOG As New clsUserUpdateLog(eUserUpdateReferenceType.FML_QC_IntervalHeader, typConnection)
                bOK = usrLOG.StampUserUpdate(eUserUpdateType.Created, typFML_QCIntervalRecord.ID)
                If typFML_QCIntervalRecord.SupervisorSignID > 0 Then
                    bOK = usrLOG.StampUserUpdate(eUserUpdateType.SupervisorSaved, typFML_QCIntervalRecord.ID, 0, typFML_QCIntervalRecord.SupervisorSignID)
                End If
            Else
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bOK
    End Function

    ''' <summary>
    ''' Builds an INSERT that leaves out ID, since InsertFML_QCIntervalRecord takes the new ID from
    ''' the connector's Identity. The value list must stay in the same order as the column list
    ''' above it.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FML_QCIntervalRecord(typFML_QCIntervalRecord As cls_FML_QCIntervalRecord, typConnection As clsConnectionVars) As String
        Dim sRtn As String = ""
        Try
            With typFML_QCIntervalRecord
                sRtn = " INSERT INTO [FML_QCIntervalRecord] "
                sRtn += " ( "
                sRtn += "  [WarehouseID] "
                sRtn += ", [WorkCentreID] "
                sRtn += ", [ShiftID] "
                sRtn += ", [AnswerDate] "
                sRtn += ", [BatchCardID] "
                sRtn += ", [QuestionSetID] "
                sRtn += ", [AnswerIndex] "
                sRtn += ", [ReferenceType] "
                sRtn += ", [IntervalStartTime] "
                sRtn += ", [IntervalMinutes] "
                sRtn += ", [NumberOfIntervals] "
                sRtn += ", [EnteredByID] "
                sRtn += ", [EnteredDate] "
                sRtn += ", [LastUpdatedByID] "
                sRtn += ", [LastUpdated] "
                sRtn += ", [SupervisorSignID] "
                sRtn += ", [SupervisorSignDate] "
                sRtn += ", [FinishedProductID] "
                sRtn += " ) "
                sRtn += " VALUES "
                sRtn += " ( "
                sRtn += "  " & .WarehouseID
                sRtn += ", " & .WorkCentreID
                sRtn += ", " & .ShiftID
                ' Date values pass through the connector's Date2SQL and are not quoted here;
                ' numeric fields are concatenated as their plain text.
                sRtn += ", " & typConnection.dbcConnector.Date2SQL(.AnswerDate)
                sRtn += ", " & .BatchCardID
                sRtn += ", " & .QuestionSetID
                sRtn += ", " & .AnswerIndex
                sRtn += ", " & .ReferenceType
                sRtn += ", " & typConnection.dbcConnector.Date2SQL(.IntervalStartTime)
                sRtn += ", " & .IntervalMinutes
                sRtn += ", " & .NumberOfIntervals
                sRtn += ", " & .EnteredByID
                ' EnteredDate and LastUpdated take the server's time at insert, so any dates
                ' already set on the object are ignored for these two columns.
                sRtn += ", GETDATE() "
                sRtn += ", " & .LastUpdatedByID
                sRtn += ", GETDATE() "
                sRtn += ", " & .SupervisorSignID
                ' The sign date is stamped only for a signed record; with SupervisorSignID 0 the
                ' column is NULL and the value list still has the same number of entries.
                If .SupervisorSignID > 0 Then
                    sRtn += ", GETDATE() "
                Else
                    sRtn += ", NULL "
                End If
                sRtn += ", " & .FinishedProductID
                sRtn += " ) "
            End With
        Catch ex As Exception
            ' On failure the caller receives a call to the LogCriticalError procedure named with
            ' this method, so executing the returned text logs the error instead of running an
            ' incomplete INSERT.
            sRtn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sRtn
    End Function

    ''' <summary>
    ''' Builds an UPDATE for the row whose ID matches the object; every SET item after the first
    ''' starts with a comma. For ID 57 the statement ends " WHERE  [ID]  = 57".
    ''' </summary>
    Public Shared Function GetSQL_Update_FML_QCIntervalRecord(typFML_QCIntervalRecord As cls_FML_QCIntervalRecord, typConnection As clsConnectionVars) As String
        Dim sRtn As String = ""
        Try
            With typFML_QCIntervalRecord
                sRtn = " UPDATE [FML_QCIntervalRecord] "
                sRtn += " SET "
                sRtn += "  [WarehouseID] = " & .WarehouseID
                sRtn += ", [WorkCentreID] = " & .WorkCentreID
                sRtn += ", [ShiftID] = " & .ShiftID
                sRtn += ", [AnswerDate] = " & typConnection.dbcConnector.Date2SQL(.AnswerDate)
                sRtn += ", [BatchCardID] = " & .BatchCardID
                sRtn += ", [QuestionSetID] = " & .QuestionSetID
                sRtn += ", [AnswerIndex] = " & .AnswerIndex
                sRtn += ", [ReferenceType] = " & .ReferenceType
                sRtn += ", [IntervalStartTime] = " & typConnection.dbcConnector.Date2SQL(.IntervalStartTime)
                sRtn += ", [IntervalMinutes] = " & .IntervalMinutes
                sRtn += ", [NumberOfIntervals] = " & .NumberOfIntervals
                sRtn += ", [EnteredByID] = " & .EnteredByID
                ' Unlike the INSERT, EnteredDate is written from the object, so the object must
                ' carry the value loaded by Populate_FML_QCIntervalRecord or the stored date is
                ' replaced.
                sRtn += ", [EnteredDate] = " & typConnection.dbcConnector.Date2SQL(.EnteredDate)
                sRtn += ", [LastUpdatedByID] = " & .LastUpdatedByID
                sRtn += ", [LastUpdated] = GETDATE() "
                ' Supervisor columns change only when a sign ID is present. Setting it to 0 leaves
                ' any existing signature in place, while each save of a signed record moves
                ' SupervisorSignDate to the current server time.
                If .SupervisorSignID > 0 Then
                    sRtn += ", [SupervisorSignDate] = GETDATE() "
                    sRtn += ", [SupervisorSignID] = " & .SupervisorSignID
                End If
                sRtn += ", [FinishedProductID] = " & .FinishedProductID
                sRtn += " WHERE "
                sRtn += " [ID] "
                sRtn += " = "
                sRtn &= .ID
            End With
        Catch ex As Exception
            sRtn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sRtn
    End Function

    ''' <summary>
    ''' Builds a DELETE matching only the object's ID; the text is returned and not executed here.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FML_QCIntervalRecord(typFML_QCIntervalRecord As cls_FML_QCIntervalRecord, typConnection As clsConnectionVars) As String
        Dim sRtn As String = ""
        Try
            sRtn = " DELETE [FML_QCIntervalRecord] "
            sRtn += " WHERE "
            sRtn += " [ID] = " & typFML_QCIntervalRecord.ID
        Catch ex As Exception
            sRtn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sRtn
    End Function
    ''' <summary>
    ''' Wraps the joined select in a derived table aliased with the table's own name, so sCondition
    ''' can filter or sort on the computed ProductID as well as the plain columns. sCondition is
    ''' appended verbatim and must carry its own keyword, for example " WHERE [ID] = 5".
    ''' </summary>
    Public Shared Function GetSQL_FML_QCIntervalRecord(typConnection As clsConnectionVars, Optional sCondition As String = "") As String
        Dim sRtn As String = ""
        Try
            sRtn = " SELECT * FROM ("
            sRtn += " SELECT "
            sRtn += "  [FML_QCIntervalRecord].[ID] "
            sRtn += ", [FML_QCIntervalRecord].[WarehouseID] "
            sRtn += ", [FML_QCIntervalRecord].[WorkCentreID] "
            sRtn += ", [FML_QCIntervalRecord].[ShiftID] "
            sRtn += ", [FML_QCIntervalRecord].[AnswerDate] "
            sRtn += ", [FML_QCIntervalRecord].[BatchCardID] "
            sRtn += ", [FML_QCIntervalRecord].[QuestionSetID] "
            sRtn += ", [FML_QCIntervalRecord].[AnswerIndex] "
            sRtn += ", [FML_QCIntervalRecord].[ReferenceType] "
            sRtn += ", [FML_QCIntervalRecord].[IntervalStartTime] "
            sRtn += ", [FML_QCIntervalRecord].[IntervalMinutes] "
            sRtn += ", [FML_QCIntervalRecord].[NumberOfIntervals] "
            sRtn += ", [FML_QCIntervalRecord].[EnteredByID] "
            sRtn += ", [FML_QCIntervalRecord].[EnteredDate] "
            sRtn += ", [FML_QCIntervalRecord].[LastUpdatedByID] "
            sRtn += ", [FML_QCIntervalRecord].[LastUpdated] "
            sRtn += ", [FML_QCIntervalRecord].[SupervisorSignID] "
            sRtn += ", [FML_QCIntervalRecord].[SupervisorSignDate] "
            sRtn += ", [FML_QCIntervalRecord].[FinishedProductID] "
            sRtn += ", ISNULL([FML_BatchCard].[ProductID],0) AS ProductID "
            sRtn += " FROM [FML_QCIntervalRecord] "
            ' The LEFT JOIN keeps interval records that have no matching batch card; for those,
            ' ISNULL above gives a ProductID of 0.
            sRtn += " LEFT JOIN [FML_BatchCard] ON [FML_BatchCard].ID = [FML_QCIntervalRecord].BatchCardID "
            sRtn += " ) AS [FML_QCIntervalRecord]  "
            sRtn += sCondition
        Catch ex As Exception
            sRtn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sRtn
    End Function

    ''' <summary>
    ''' Looks a record up by ID by building the WHERE clause and passing the string to the other
    ''' overload. With no matching row the result is a default object, not Nothing.
    ''' </summary>
    Public Shared Function GetFML_QCIntervalRecord(lFML_QCIntervalRecordID As Long, typConnection As clsConnectionVars) As cls_FML_QCIntervalRecord
        Dim typFML_QCIntervalRecord As New cls_FML_QCIntervalRecord
        Try
            typFML_QCIntervalRecord = GetFML_QCIntervalRecord(" WHERE [ID] = " & lFML_QCIntervalRecordID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFML_QCIntervalRecord
    End Function
    ''' <summary>
    ''' Runs the select with the given clause and copies only row 0 of the result, so when the
    ''' clause matches several rows, the rest are dropped and which row comes first depends on the
    ''' database unless the clause sorts.
    ''' </summary>
    Public Shared Function GetFML_QCIntervalRecord(sSearchClause As String, typConnection As clsConnectionVars) As cls_FML_QCIntervalRecord
        Dim typFML_QCIntervalRecord As New cls_FML_QCIntervalRecord
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_FML_QCIntervalRecord(typConnection, sSearchClause)
            typFML_QCIntervalRecord = Populate_FML_QCIntervalRecord(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFML_QCIntervalRecord
    End Function

    
End Class
