''' <summary>
''' Maps rows of the FML_BatchCardHistory table to cls_FML_BatchCardHistory objects and builds
''' SELECT, INSERT, UPDATE and DELETE statements for them as concatenated SQL text. A read by ID
''' builds a WHERE clause and passes it to the search-clause overload. That overload builds the
''' SELECT through GetSQL_FML_BatchCardHistory, fetches a DataSet through the connector and hands it
''' to Populate_FML_BatchCardHistory. Writes pass an object to a GetSQL_ builder and run the
''' resulting text with ExecSQL, or with ExecTransaction in InsertBatchCardHistory. Every method
''' catches exceptions and passes them to the chlHandler of the clsConnectionVars it was given, then
''' returns whatever its result holds at that point.
''' </summary>
Public Class clsBatchCardHistory

    ''' <summary>
    ''' Fills a new object from row lRow of the first table, which is the first row by default. When
    ''' the dataset is reported empty, or the emptiness check errors, the object is returned with
    ''' its default field values.
    ''' </summary>
    Public Shared Function Populate_FML_BatchCardHistory(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FML_BatchCardHistory

        Dim typFML_BatchCardHistory As New cls_FML_BatchCardHistory

        Try


            Dim typTrueFalse As DBConnector.TrueFalseErrorType

            ' The check has three outcomes: Error is reported with the connector's stored
            ' exception, False is the only case in which a row is read, and True falls through and
            ' leaves the object unfilled.
            typTrueFalse = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            If typTrueFalse <> DBConnector.TrueFalseErrorType.Error Then
                If typTrueFalse = DBConnector.TrueFalseErrorType.False Then

                    Dim dtrDataRow As DataRow
                    ' An lRow at or beyond the row count throws here, before any field is set, so
                    ' the catch below reports it and the object stays at its defaults.
                    dtrDataRow = dtsDataset.Tables(0).Rows(lRow)


                    typFML_BatchCardHistory.ID = dtrDataRow.Item("ID")
                    ' LogWhen is the only column tested for DBNull. A null in any other column
                    ' fails its assignment and jumps to the catch, leaving only the fields
                    ' assigned before it filled.
                    If IsDBNull(dtrDataRow.Item("LogWhen")) = False Then typFML_BatchCardHistory.LogWhen = dtrDataRow.Item("LogWhen")
                    typFML_BatchCardHistory.ActionType = dtrDataRow.Item("ActionType")
                    typFML_BatchCardHistory.UserID = dtrDataRow.Item("UserID")
                    typFML_BatchCardHistory.BatchCardID = dtrDataRow.Item("BatchCardID")

                    dtrDataRow = Nothing

                End If
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If


        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        ' Returned on every path, so callers always get an object, possibly unfilled, and never
        ' Nothing.
        Return typFML_BatchCardHistory

    End Function

    ''' <summary>
    ''' Runs the UPDATE built for this object, keyed on its ID, and returns ExecSQL's result, or
    ''' False if an exception occurs before that result is assigned.
    ''' </summary>
    Public Shared Function UpdateFML_BatchCardHistory(ByVal typFML_BatchCardHistory As cls_FML_BatchCardHistory, ByVal typConnection As clsConnectionVars) As Boolean

        ' The function name serves as the return variable, and setting it False first means an
        ' early exception still returns False.
        UpdateFML_BatchCardHistory = False

        Try

            Dim sSQL As String
            sSQL = ""

            sSQL = GetSQL_Update_FML_BatchCardHistory(typFML_BatchCardHistory, typConnection)

            ' This runs through ExecSQL rather than ExecTransaction, so this method opens, commits
            ' and rolls back nothing itself.
            UpdateFML_BatchCardHistory = typConnection.dbcConnector.ExecSQL(sSQL)

            If UpdateFML_BatchCardHistory = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Same flow as the update, but the INSERT text lists no ID column, so the object's ID value is
    ''' not sent.
    ''' </summary>
    Public Shared Function InsertFML_BatchCardHistory(ByVal typFML_BatchCardHistory As cls_FML_BatchCardHistory, ByVal typConnection As clsConnectionVars) As Boolean

        InsertFML_BatchCardHistory = False

        Try

            Dim sSQL As String
            sSQL = ""

            sSQL = GetSQL_Insert_FML_BatchCardHistory(typFML_BatchCardHistory, typConnection)

            InsertFML_BatchCardHistory = typConnection.dbcConnector.ExecSQL(sSQL)

            If InsertFML_BatchCardHistory = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Writes one history entry for a batch card, stamped with the handler's current user and the
    ''' local time. With bWithinTxn True the caller owns the transaction and must commit or roll
    ''' back. With False this method opens its own transaction, then commits it or rolls it back.
    ''' </summary>
    Public Shared Function InsertBatchCardHistory(ByVal lBatchCardID As Long, ByVal eAction As eBatchCardHistoryAction, ByVal bWithinTxn As Boolean, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bReturn As Boolean

        Try
            Dim typBatchCardHistory As cls_FML_BatchCardHistory = New cls_FML_BatchCardHistory
            Dim sSQL As String = ""

            ' Opening a transaction only when none is in progress. If opening fails, the method
            ' reports the error and returns False before any SQL runs.
            If Not bWithinTxn Then
                bReturn = typConnection.dbcConnector.BeginTransaction
                If Not bReturn Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                End If
            End If

            typBatchCardHistory.BatchCardID = lBatchCardID
            typBatchCardHistory.ActionType = eAction
            typBatchCardHistory.UserID = typConnection.chlHandler.UserID
            typBatchCardHistory.LogWhen = Now()

            sSQL = GetSQL_Insert_FML_BatchCardHistory(typBatchCardHistory, typConnection)
            ' The result is returned unchanged when bWithinTxn is True, so a failed insert inside
            ' a caller's transaction is neither rolled back nor reported here.
            bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

            If Not bWithinTxn Then
                ' Commit is attempted only after a successful insert. If the insert returns False,
                ' or the insert succeeds but the commit returns False, bReturn is False and the
                ' transaction is rolled back and reported.
                If bReturn Then bReturn = typConnection.dbcConnector.CommitTransaction
                If Not bReturn Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If
        Catch ex As Exception
            ' Any exception returns False after reporting, whichever transaction mode was
            ' requested.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

        Return bReturn

    End Function

    ''' <summary>
    ''' Builds the INSERT text by appending column names, then values in the same order. LogWhen
    ''' goes through Date2SQL, and the other three fields are concatenated directly. For example,
    ''' UserID 7 and BatchCardID 42 end the statement with ", 7, 42 )" after the date and action
    ''' values.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FML_BatchCardHistory(ByVal typFML_BatchCardHistory As cls_FML_BatchCardHistory, ByVal typConnection As clsConnectionVars) As String

        GetSQL_Insert_FML_BatchCardHistory = ""

        Try

            With typFML_BatchCardHistory

                GetSQL_Insert_FML_BatchCardHistory = " INSERT INTO [FML_BatchCardHistory] "
                GetSQL_Insert_FML_BatchCardHistory = GetSQL_Insert_FML_BatchCardHistory & " ( "

                GetSQL_Insert_FML_BatchCardHistory = GetSQL_Insert_FML_BatchCardHistory & "  [LogWhen] "
                GetSQL_Insert_FML_BatchCardHistory = GetSQL_Insert_FML_BatchCardHistory & ", [ActionType] "
                GetSQL_Insert_FML_BatchCardHistory = GetSQL_Insert_FML_BatchCardHistory & ", [UserID] "
                GetSQL_Insert_FML_BatchCardHistory = GetSQL_Insert_FML_BatchCardHistory & ", [BatchCardID] "

                GetSQL_Insert_FML_BatchCardHistory = GetSQL_Insert_FML_BatchCardHistory & " ) "
                GetSQL_Insert_FML_BatchCardHistory = GetSQL_Insert_FML_BatchCardHistory & " VALUES "
                GetSQL_Insert_FML_BatchCardHistory = GetSQL_Insert_FML_BatchCardHistory & " ( "

                GetSQL_Insert_FML_BatchCardHistory = GetSQL_Insert_FML_BatchCardHistory & "  " & typConnection.dbcConnector.Date2SQL(.LogWhen)
                GetSQL_Insert_FML_BatchCardHistory = GetSQL_Insert_FML_BatchCardHistory & ", " & .ActionType
                GetSQL_Insert_FML_BatchCardHistory = GetSQL_Insert_FML_BatchCardHistory & ", " & .UserID
                GetSQL_Insert_FML_BatchCardHistory = GetSQL_Insert_FML_BatchCardHistory & ", " & .BatchCardID

                GetSQL_Insert_FML_BatchCardHistory = GetSQL_Insert_FML_BatchCardHistory & " ) "


            End With

        Catch ex As Exception

            ' On failure the text becomes an EXEC of LogCriticalError naming this method rather
            ' than a partial statement, so a caller that runs the result unconditionally executes
            ' that call instead.
            GetSQL_Insert_FML_BatchCardHistory = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Rewrites all four data columns of the row whose ID equals the object's ID; the ID itself is
    ''' only used in the WHERE clause.
    ''' </summary>
    Public Shared Function GetSQL_Update_FML_BatchCardHistory(ByVal typFML_BatchCardHistory As cls_FML_BatchCardHistory, ByVal typConnection As clsConnectionVars) As String

        GetSQL_Update_FML_BatchCardHistory = ""



        Try

            With typFML_BatchCardHistory

                GetSQL_Update_FML_BatchCardHistory = " UPDATE [FML_BatchCardHistory] "
                GetSQL_Update_FML_BatchCardHistory = GetSQL_Update_FML_BatchCardHistory & " SET "

                GetSQL_Update_FML_BatchCardHistory = GetSQL_Update_FML_BatchCardHistory & "  [LogWhen] = " & typConnection.dbcConnector.Date2SQL(.LogWhen)
                GetSQL_Update_FML_BatchCardHistory = GetSQL_Update_FML_BatchCardHistory & ", [ActionType] = " & .ActionType
                GetSQL_Update_FML_BatchCardHistory = GetSQL_Update_FML_BatchCardHistory & ", [UserID] = " & .UserID
                GetSQL_Update_FML_BatchCardHistory = GetSQL_Update_FML_BatchCardHistory & ", [BatchCardID] = " & .BatchCardID


                GetSQL_Update_FML_BatchCardHistory = GetSQL_Update_FML_BatchCardHistory & " WHERE "

                GetSQL_Update_FML_BatchCardHistory = GetSQL_Update_FML_BatchCardHistory & " [ID] "
                GetSQL_Update_FML_BatchCardHistory = GetSQL_Update_FML_BatchCardHistory & " = "
                ' The ID is appended directly to the statement. For ID 15 the tail reads " WHERE
                ' [ID]  = 15".
                GetSQL_Update_FML_BatchCardHistory = GetSQL_Update_FML_BatchCardHistory & .ID

            End With

        Catch ex As Exception

            GetSQL_Update_FML_BatchCardHistory = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Builds the DELETE text for the object's ID but only returns it; no method in this class
    ''' executes it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FML_BatchCardHistory(ByVal typFML_BatchCardHistory As cls_FML_BatchCardHistory, ByVal typConnection As clsConnectionVars) As String

        GetSQL_Delete_FML_BatchCardHistory = ""

        Try
            GetSQL_Delete_FML_BatchCardHistory = " DELETE [FML_BatchCardHistory] "
            GetSQL_Delete_FML_BatchCardHistory = GetSQL_Delete_FML_BatchCardHistory & " WHERE "
            GetSQL_Delete_FML_BatchCardHistory = GetSQL_Delete_FML_BatchCardHistory & " [ID] = " & typFML_BatchCardHistory.ID


        Catch ex As Exception

            GetSQL_Delete_FML_BatchCardHistory = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after the FROM clause, so it must supply its own leading
    ''' space and keyword, such as " WHERE [ID] = 5". The empty default selects every row.
    ''' </summary>
    Public Shared Function GetSQL_FML_BatchCardHistory(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        GetSQL_FML_BatchCardHistory = ""

        Try


            GetSQL_FML_BatchCardHistory = " SELECT "
            GetSQL_FML_BatchCardHistory = GetSQL_FML_BatchCardHistory & "  [ID] "
            GetSQL_FML_BatchCardHistory = GetSQL_FML_BatchCardHistory & ", [LogWhen] "
            GetSQL_FML_BatchCardHistory = GetSQL_FML_BatchCardHistory & ", [ActionType] "
            GetSQL_FML_BatchCardHistory = GetSQL_FML_BatchCardHistory & ", [UserID] "
            GetSQL_FML_BatchCardHistory = GetSQL_FML_BatchCardHistory & ", [BatchCardID] "
            GetSQL_FML_BatchCardHistory = GetSQL_FML_BatchCardHistory & " FROM [FML_BatchCardHistory] "
            GetSQL_FML_BatchCardHistory = GetSQL_FML_BatchCardHistory & sCondition


        Catch ex As Exception

            GetSQL_FML_BatchCardHistory = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Builds " WHERE [ID] = n" from the ID and delegates to the search-clause overload. The object
    ''' is created first so a failure still returns an empty object.
    ''' </summary>
    Public Shared Function GetFML_BatchCardHistory(ByVal lFML_BatchCardHistoryID As Long, ByVal typConnection As clsConnectionVars) As cls_FML_BatchCardHistory

        GetFML_BatchCardHistory = New cls_FML_BatchCardHistory

        Try

            ' The first argument is a String, so this call resolves to the search-clause overload
            ' rather than recursing into the Long one.
            GetFML_BatchCardHistory = GetFML_BatchCardHistory(" WHERE [ID] = " & lFML_BatchCardHistoryID, typConnection)

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Only the first row is read, index 0, so when the clause matches several rows the rest are
    ''' ignored. No match yields an object with default values.
    ''' </summary>
    Public Shared Function GetFML_BatchCardHistory(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_FML_BatchCardHistory

        GetFML_BatchCardHistory = New cls_FML_BatchCardHistory

        Try

            Dim sSQL As String
            sSQL = ""

            sSQL = GetSQL_FML_BatchCardHistory(typConnection, sSearchClause)

            ' The DataSet from GetDataSet goes straight into Populate_FML_BatchCardHistory, which
            ' performs the emptiness check and reports its own errors.
            GetFML_BatchCardHistory = Populate_FML_BatchCardHistory(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function


End Class
