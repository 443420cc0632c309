' Moves over-completion log records between the FML_BatchCardOverCompLog table and
' cls_FML_BatchCardOverCompLog objects through shared functions, so no instance is needed. The
' GetSQL_ builders turn an object or a search clause into SQL text by string concatenation.
' Insert, Update and the lookups pass that text to the dbcConnector carried in clsConnectionVars,
' and Populate copies one row of the returned DataSet into a new object. Every method catches
' exceptions, reports them to chlHandler.Err_Handler under its own method name, and returns
' instead of rethrowing. SaveBatchOverCompLogs inserts a batch card's pending entries one
' statement at a time, after stamping each entry with the card's ID.
Imports CentralHandlerLibrary
Imports DBConnector

Public Class clsBatchCardOverCompLog

    ''' <summary>
    ''' Builds an object from row lRow of the first table, which is row 0 unless the caller asks for
    ''' another. An empty DataSet matches neither Case, so the caller gets a freshly constructed
    ''' object with default values. The caller can't tell this apart from a real record except by
    ''' checking ID.
    ''' </summary>
    Public Shared Function Populate_FML_BatchCardOverCompLog(ByVal dtsDataset As DataSet, typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FML_BatchCardOverCompLog
        Dim salFML_BatchCardOverCompLog As cls_FML_BatchCardOverCompLog = New cls_FML_BatchCardOverCompLog
        Try
            ' DatasetIsEmpty returns a three-way result. False means there is data to read, and
            ' Error means the connector itself failed. The True (empty) result is deliberately
            ' left unhandled.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(lRow)
                        salFML_BatchCardOverCompLog.ID = .Item("ID")
                        salFML_BatchCardOverCompLog.BatchCardID = .Item("BatchCardID")
                        ' Only DateLogged, UseByDate and MfgDate are guarded against DBNull. When
                        ' one of them is null, that property keeps whatever value the new object
                        ' was constructed with.
                        If Not IsDBNull(.Item("DateLogged")) Then salFML_BatchCardOverCompLog.DateLogged = .Item("DateLogged")
                        salFML_BatchCardOverCompLog.UserID = .Item("UserID")
                        salFML_BatchCardOverCompLog.BatchCardPartsUsedID = .Item("BatchCardPartsUsedID")
                        ' Calling ToString on a DBNull gives an empty string, so a null
                        ' SerialBatch becomes "" instead of raising an error.
                        salFML_BatchCardOverCompLog.SerialBatch = .Item("SerialBatch").ToString
                        If Not IsDBNull(.Item("UseByDate")) Then salFML_BatchCardOverCompLog.UseByDate = .Item("UseByDate")
                        If Not IsDBNull(.Item("MfgDate")) Then salFML_BatchCardOverCompLog.MfgDate = .Item("MfgDate")
                        salFML_BatchCardOverCompLog.TotalCompletionQty = .Item("TotalCompletionQty")
                        salFML_BatchCardOverCompLog.TotalIssued = .Item("TotalIssued")
                        salFML_BatchCardOverCompLog.CompletionQty = .Item("CompletionQty")
                        salFML_BatchCardOverCompLog.RequiredQty = .Item("RequiredQty")
                        salFML_BatchCardOverCompLog.AvailableQty = .Item("AvailableQty")
                        salFML_BatchCardOverCompLog.BatchOverCompPerc = .Item("BatchOverCompPerc")
                        salFML_BatchCardOverCompLog.OverallPercOver = .Item("OverallPercOver")
                        salFML_BatchCardOverCompLog.UOMID = .Item("UOMID")
                        salFML_BatchCardOverCompLog.ProductID = .Item("ProductID")
                    End With
                ' Reports the connector's stored exception, not one raised here. The method then
                ' still returns the empty default object.
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Sits outside the Try, so a failure partway through the With block still returns an
        ' object. Any fields assigned before the failing column keep their values; the rest stay
        ' at their defaults.
        Return salFML_BatchCardOverCompLog
    End Function

    ''' <summary>
    ''' Returns True only when ExecSQL succeeds. The function name doubles as the result variable,
    ''' and it starts as False so that an exception leaves False. The update is matched by the
    ''' object's ID, so the object must already hold the ID of an existing row.
    ''' </summary>
    Public Shared Function UpdateFML_BatchCardOverCompLog(typFML_BatchCardOverCompLog As cls_FML_BatchCardOverCompLog, typConnection As clsConnectionVars) As Boolean
        UpdateFML_BatchCardOverCompLog = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_FML_BatchCardOverCompLog(typFML_BatchCardOverCompLog, typConnection)

            ' If the SQL builder failed, sSQL holds the EXEC LogCriticalError fallback instead of
            ' an UPDATE. Executing that fallback can succeed, which makes this function return
            ' True even though no row was changed.
            UpdateFML_BatchCardOverCompLog = typConnection.dbcConnector.ExecSQL(sSQL)
            If (UpdateFML_BatchCardOverCompLog = False) Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as Update: the result starts as False, becomes ExecSQL's result, and a False
    ''' result is reported through the connector's last error. The ID is never sent, and the
    ''' database sets DateLogged itself.
    ''' </summary>
    Public Shared Function InsertFML_BatchCardOverCompLog(typFML_BatchCardOverCompLog As cls_FML_BatchCardOverCompLog, typConnection As clsConnectionVars) As Boolean
        InsertFML_BatchCardOverCompLog = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_FML_BatchCardOverCompLog(typFML_BatchCardOverCompLog, typConnection)

            InsertFML_BatchCardOverCompLog = typConnection.dbcConnector.ExecSQL(sSQL)
            If (InsertFML_BatchCardOverCompLog = False) Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Produces a single INSERT statement with the values written inline. The column list and the
    ''' VALUES list must stay in the same order and have the same length. When adding a column, edit
    ''' both lists together, and also the SELECT builder and Populate.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FML_BatchCardOverCompLog(typFML_BatchCardOverCompLog As cls_FML_BatchCardOverCompLog, typConnection As clsConnectionVars) As String
        GetSQL_Insert_FML_BatchCardOverCompLog = ""
        Try
            With typFML_BatchCardOverCompLog
                GetSQL_Insert_FML_BatchCardOverCompLog = " INSERT INTO [FML_BatchCardOverCompLog] "
                GetSQL_Insert_FML_BatchCardOverCompLog &= " ( "
                GetSQL_Insert_FML_BatchCardOverCompLog &= "  [BatchCardID] "
                GetSQL_Insert_FML_BatchCardOverCompLog &= ", [DateLogged] "
                GetSQL_Insert_FML_BatchCardOverCompLog &= ", [UserID] "
                GetSQL_Insert_FML_BatchCardOverCompLog &= ", [BatchCardPartsUsedID] "
                GetSQL_Insert_FML_BatchCardOverCompLog &= ", [SerialBatch] "
                GetSQL_Insert_FML_BatchCardOverCompLog &= ", [UseByDate] "
                GetSQL_Insert_FML_BatchCardOverCompLog &= ", [MfgDate] "
                GetSQL_Insert_FML_BatchCardOverCompLog &= ", [TotalCompletionQty] "
                GetSQL_Insert_FML_BatchCardOverCompLog &= ", [TotalIssued] "
                GetSQL_Insert_FML_BatchCardOverCompLog &= ", [CompletionQty] "
                GetSQL_Insert_FML_BatchCardOverCompLog &= ", [RequiredQty] "
                GetSQL_Insert_FML_BatchCardOverCompLog &= ", [AvailableQty] "
                GetSQL_Insert_FML_BatchCardOverCompLog &= ", [BatchOverCompPerc] "
                GetSQL_Insert_FML_BatchCardOverCompLog &= ", [OverallPercOver] "
                GetSQL_Insert_FML_BatchCardOverCompLog &= ", [UOMID] "
                GetSQL_Insert_FML_BatchCardOverCompLog &= ", [ProductID] "
                GetSQL_Insert_FML_BatchCardOverCompLog &= " ) "
                GetSQL_Insert_FML_BatchCardOverCompLog &= " VALUES "
                GetSQL_Insert_FML_BatchCardOverCompLog &= " ( "
                GetSQL_Insert_FML_BatchCardOverCompLog &= "  " & typFML_BatchCardOverCompLog.BatchCardID
                ' DateLogged comes from the server clock via GetDate(). Whatever DateLogged the
                ' object holds is ignored on insert, although Update does write it.
                GetSQL_Insert_FML_BatchCardOverCompLog &= ", GetDate() "
                GetSQL_Insert_FML_BatchCardOverCompLog &= ", " & typFML_BatchCardOverCompLog.UserID
                GetSQL_Insert_FML_BatchCardOverCompLog &= ", " & typFML_BatchCardOverCompLog.BatchCardPartsUsedID
                ' Strings and dates go through Str2SQL and Date2SQL so the connector formats them
                ' as SQL literals. Numeric properties are concatenated as they are with &.
                GetSQL_Insert_FML_BatchCardOverCompLog &= ", " & typConnection.dbcConnector.Str2SQL(typFML_BatchCardOverCompLog.SerialBatch)
                GetSQL_Insert_FML_BatchCardOverCompLog &= ", " & typConnection.dbcConnector.Date2SQL(typFML_BatchCardOverCompLog.UseByDate)
                GetSQL_Insert_FML_BatchCardOverCompLog &= ", " & typConnection.dbcConnector.Date2SQL(typFML_BatchCardOverCompLog.MfgDate)
                GetSQL_Insert_FML_BatchCardOverCompLog &= ", " & typFML_BatchCardOverCompLog.TotalCompletionQty
                GetSQL_Insert_FML_BatchCardOverCompLog &= ", " & typFML_BatchCardOverCompLog.TotalIssued
                GetSQL_Insert_FML_BatchCardOverCompLog &= ", " & typFML_BatchCardOverCompLog.CompletionQty
                GetSQL_Insert_FML_BatchCardOverCompLog &= ", " & typFML_BatchCardOverCompLog.RequiredQty
                GetSQL_Insert_FML_BatchCardOverCompLog &= ", " & typFML_BatchCardOverCompLog.AvailableQty
                GetSQL_Insert_FML_BatchCardOverCompLog &= ", " & typFML_BatchCardOverCompLog.BatchOverCompPerc
                GetSQL_Insert_FML_BatchCardOverCompLog &= ", " & typFML_BatchCardOverCompLog.OverallPercOver
                GetSQL_Insert_FML_BatchCardOverCompLog &= ", " & typFML_BatchCardOverCompLog.UOMID
                GetSQL_Insert_FML_BatchCardOverCompLog &= ", " & typFML_BatchCardOverCompLog.ProductID
                GetSQL_Insert_FML_BatchCardOverCompLog &= " ) "
            End With
        Catch ex As Exception
            ' If building fails, the returned text still executes: it runs the LogCriticalError
            ' procedure with this method's name in quotes. Callers that execute it blindly run
            ' that instead of an insert.
            GetSQL_Insert_FML_BatchCardOverCompLog = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Rewrites every column except ID, including DateLogged from the object. A record loaded by
    ''' Populate with a null DateLogged would therefore be written back with the object's default
    ''' date.
    ''' </summary>
    Public Shared Function GetSQL_Update_FML_BatchCardOverCompLog(typFML_BatchCardOverCompLog As cls_FML_BatchCardOverCompLog, typConnection As clsConnectionVars) As String
        GetSQL_Update_FML_BatchCardOverCompLog = ""
        Try
            With typFML_BatchCardOverCompLog
                GetSQL_Update_FML_BatchCardOverCompLog = " UPDATE [FML_BatchCardOverCompLog] "
                GetSQL_Update_FML_BatchCardOverCompLog &= " SET "
                GetSQL_Update_FML_BatchCardOverCompLog &= "  [BatchCardID] = " & .BatchCardID
                GetSQL_Update_FML_BatchCardOverCompLog &= ", [DateLogged] = " & typConnection.dbcConnector.Date2SQL(.DateLogged)
                GetSQL_Update_FML_BatchCardOverCompLog &= ", [UserID] = " & .UserID
                GetSQL_Update_FML_BatchCardOverCompLog &= ", [BatchCardPartsUsedID] = " & .BatchCardPartsUsedID
                GetSQL_Update_FML_BatchCardOverCompLog &= ", [SerialBatch] = " & typConnection.dbcConnector.Str2SQL(.SerialBatch)
                GetSQL_Update_FML_BatchCardOverCompLog &= ", [UseByDate] = " & typConnection.dbcConnector.Date2SQL(.UseByDate)
                GetSQL_Update_FML_BatchCardOverCompLog &= ", [MfgDate] = " & typConnection.dbcConnector.Date2SQL(.MfgDate)
                GetSQL_Update_FML_BatchCardOverCompLog &= ", [TotalCompletionQty] = " & .TotalCompletionQty
                GetSQL_Update_FML_BatchCardOverCompLog &= ", [TotalIssued] = " & .TotalIssued
                GetSQL_Update_FML_BatchCardOverCompLog &= ", [CompletionQty] = " & .CompletionQty
                GetSQL_Update_FML_BatchCardOverCompLog &= ", [RequiredQty] = " & .RequiredQty
                GetSQL_Update_FML_BatchCardOverCompLog &= ", [AvailableQty] = " & .AvailableQty
                GetSQL_Update_FML_BatchCardOverCompLog &= ", [BatchOverCompPerc] = " & .BatchOverCompPerc
                GetSQL_Update_FML_BatchCardOverCompLog &= ", [OverallPercOver] = " & .OverallPercOver
                GetSQL_Update_FML_BatchCardOverCompLog &= ", [UOMID] = " & .UOMID
                GetSQL_Update_FML_BatchCardOverCompLog &= ", [ProductID] = " & .ProductID
                ' For ID 42 the tail reads " WHERE  [ID]  = 42", so exactly the row with that ID
                ' is targeted.
                GetSQL_Update_FML_BatchCardOverCompLog &= " WHERE "
                GetSQL_Update_FML_BatchCardOverCompLog &= " [ID] "
                GetSQL_Update_FML_BatchCardOverCompLog &= " = "
                GetSQL_Update_FML_BatchCardOverCompLog &= .ID
            End With
        Catch ex As Exception
            GetSQL_Update_FML_BatchCardOverCompLog = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Only the object's ID is used. ID 7 gives " DELETE [FML_BatchCardOverCompLog]  WHERE  [ID] =
    ''' 7". No method in this class executes the text; the caller runs it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FML_BatchCardOverCompLog(typFML_BatchCardOverCompLog As cls_FML_BatchCardOverCompLog, typConnection As clsConnectionVars) As String
        GetSQL_Delete_FML_BatchCardOverCompLog = ""
        Try
            GetSQL_Delete_FML_BatchCardOverCompLog = " DELETE [FML_BatchCardOverCompLog] "
            GetSQL_Delete_FML_BatchCardOverCompLog &= " WHERE "
            GetSQL_Delete_FML_BatchCardOverCompLog &= " [ID] = " & typFML_BatchCardOverCompLog.ID

        Catch ex As Exception
            GetSQL_Delete_FML_BatchCardOverCompLog = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Selects every column that Populate reads. Any column Populate expects must appear here, or
    ''' .Item will fail for it.
    ''' </summary>
    Public Shared Function GetSQL_FML_BatchCardOverCompLog(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        GetSQL_FML_BatchCardOverCompLog = ""
        Try
            GetSQL_FML_BatchCardOverCompLog = " SELECT "
            GetSQL_FML_BatchCardOverCompLog &= "  [ID] "
            GetSQL_FML_BatchCardOverCompLog &= ", [BatchCardID] "
            GetSQL_FML_BatchCardOverCompLog &= ", [DateLogged] "
            GetSQL_FML_BatchCardOverCompLog &= ", [UserID] "
            GetSQL_FML_BatchCardOverCompLog &= ", [BatchCardPartsUsedID] "
            GetSQL_FML_BatchCardOverCompLog &= ", [SerialBatch] "
            GetSQL_FML_BatchCardOverCompLog &= ", [UseByDate] "
            GetSQL_FML_BatchCardOverCompLog &= ", [MfgDate] "
            GetSQL_FML_BatchCardOverCompLog &= ", [TotalCompletionQty] "
            GetSQL_FML_BatchCardOverCompLog &= ", [TotalIssued] "
            GetSQL_FML_BatchCardOverCompLog &= ", [CompletionQty] "
            GetSQL_FML_BatchCardOverCompLog &= ", [RequiredQty] "
            GetSQL_FML_BatchCardOverCompLog &= ", [AvailableQty] "
            GetSQL_FML_BatchCardOverCompLog &= ", [BatchOverCompPerc] "
            GetSQL_FML_BatchCardOverCompLog &= ", [OverallPercOver] "
            GetSQL_FML_BatchCardOverCompLog &= ", [UOMID] "
            GetSQL_FML_BatchCardOverCompLog &= ", [ProductID] "
            GetSQL_FML_BatchCardOverCompLog &= " FROM [FML_BatchCardOverCompLog] "
            ' sCondition is appended verbatim after the FROM clause's trailing space. It must
            ' therefore be a complete clause such as "WHERE ..." or "ORDER BY ...". An empty
            ' condition returns every row.
            GetSQL_FML_BatchCardOverCompLog &= sCondition

        Catch ex As Exception
            GetSQL_FML_BatchCardOverCompLog = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Wraps the numeric ID in a WHERE clause and defers to the string overload. ID 15 becomes "
    ''' WHERE [ID] = 15". If nothing matches, the result is a default object, not Nothing.
    ''' </summary>
    Public Shared Function GetFML_BatchCardOverCompLog(ByVal lFML_BatchCardOverCompLogID As Long, typConnection As clsConnectionVars) As cls_FML_BatchCardOverCompLog
        GetFML_BatchCardOverCompLog = New cls_FML_BatchCardOverCompLog
        Try
            ' A String argument here selects the search-clause overload rather than recursing into
            ' this Long overload.
            GetFML_BatchCardOverCompLog = GetFML_BatchCardOverCompLog(" WHERE [ID] = " & lFML_BatchCardOverCompLogID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns at most one record. Populate reads only the first row, and no ORDER BY is added, so
    ''' for a clause matching several rows, which row is used depends on the server's result order.
    ''' The pre-assigned New object is what the caller gets if an exception occurs.
    ''' </summary>
    Public Shared Function GetFML_BatchCardOverCompLog(ByVal sSearchClause As String, typConnection As clsConnectionVars) As cls_FML_BatchCardOverCompLog
        GetFML_BatchCardOverCompLog = New cls_FML_BatchCardOverCompLog
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_FML_BatchCardOverCompLog(typConnection, sSearchClause)
            GetFML_BatchCardOverCompLog = Populate_FML_BatchCardOverCompLog(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns True when there is nothing to save or when every insert succeeds. Each entry is sent
    ''' through its own ExecTransaction call, so statements that already succeeded are not undone by
    ''' a later failure. The batch card must already have its ID.
    ''' </summary>
    Public Shared Function SaveBatchOverCompLogs(typBatchCard As cls_FML_BatchCard, typConnection As clsConnectionVars) As Boolean
        Dim NRT As Boolean
        Try
            Dim sSQL As String = ""
            Dim iLoop As Integer
            ' An empty list returns True before the loop. Without this, NRT would still hold its
            ' initial False and the method would report failure.
            If typBatchCard.OverCompLogEntries.Count = 0 Then
                Return True
            End If
            For iLoop = 0 To typBatchCard.OverCompLogEntries.Count - 1
                ' Stamps the parent card's ID on each entry, changing the caller's objects, so
                ' entries can be collected before the card is saved.
                typBatchCard.OverCompLogEntries(iLoop).BatchCardID = typBatchCard.ID
                sSQL = GetSQL_Insert_FML_BatchCardOverCompLog(typBatchCard.OverCompLogEntries(iLoop), typConnection)
                NRT = typConnection.dbcConnector.ExecTransaction(sSQL)
                ' Stops at the first failed insert, so later entries are never attempted. No
                ' Err_Handler call is made for this case; only the False result signals the
                ' failure.
                If NRT = False Then
                    Exit For
                End If
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' An exception forces False, even if earlier inserts in the loop succeeded.
            NRT = False
        End Try
        Return NRT
    End Function

End Class
