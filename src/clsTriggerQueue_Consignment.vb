' Reads and writes rows of the TriggerQueue_Consignment table as cls_TriggerQueue_Consignment
' objects, using static helpers that share one clsConnectionVars for database access and error
' reporting. GetConsignmentTrigger builds a SELECT with GetSQL_ConsignmentTrigger and passes the
' DataSet to Populate_ConsignmentTrigger, which maps a single row. InsertConsignmentTrigger and
' UpdateConsignmentTrigger take their statement from the matching GetSQL_ builder and run it in
' their own transaction, committing only after the statement succeeds. All values are written
' inline into the SQL text, so no parameters are passed. Errors go to the handler and show up as
' False or an unfilled object.
Option Strict On

Imports DBConnector
Imports CentralHandlerLibrary

Public Class clsTriggerQueue_Consignment

    ''' <summary>
    ''' Maps one row, chosen by iRow (the first row by default), into a new object; an empty DataSet
    ''' or a reported error returns the object unfilled. An iRow past the last row throws at the
    ''' Rows lookup, is reported through the Catch, and likewise returns the object unfilled.
    ''' </summary>
    Public Shared Function Populate_ConsignmentTrigger( _
        ByVal dtsDataset As DataSet,
        ByVal typConnection As clsConnectionVars,
        Optional ByVal iRow As Integer = 0) As cls_TriggerQueue_Consignment
        Dim typResult As New cls_TriggerQueue_Consignment

        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                                    typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(iRow)
                        typResult.ID = CLng(.Item("ID"))
                        typResult.TriggerQueueID = CLng(.Item("TriggerQueueID"))
                        ' Non-date columns are converted without a DBNull check, so a null there
                        ' ends mapping through the Catch with only the earlier fields set.
                        typResult.CompletedFlag = CInt(.Item("CompletedFlag"))
                        ' A null completion time leaves the field at its default value.
                        If Not IsDBNull(.Item("CompletedDateTime")) Then typResult.CompletedDateTime = CDate(.Item("CompletedDateTime"))
                    End With
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                                            ex, MsgBoxStyle.Critical)
        End Try
        Return typResult
    End Function

    ''' <summary>
    ''' Runs the UPDATE inside a transaction and returns True only when the statement and the commit
    ''' both succeed; otherwise it rolls back and reports.
    ''' </summary>
    Public Shared Function UpdateConsignmentTrigger(ByVal typConsignmentTrigger As cls_TriggerQueue_Consignment,
            ByVal typConnection As clsConnectionVars) As Boolean
        Dim bAns As Boolean = False
        Try
            Dim ssql As String = ""
            typConnection.dbcConnector.BeginTransaction()
            ssql = GetSQL_Update_ConsignmentTrigger(typConsignmentTrigger, typConnection)
            ' The statement carries every value inline, so it is executed without a parameter
            ' table.
            bAns = typConnection.dbcConnector.ExecTransaction(ssql)
            If bAns Then
                ' The commit result replaces the execute result, so a failed commit also ends in a
                ' rollback and False.
                bAns = typConnection.dbcConnector.CommitTransaction
            End If
            If Not bAns Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                                typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                            ex, MsgBoxStyle.Critical)
        End Try

        Return bAns
    End Function

    ''' <summary>
    ''' Follows the same pattern as the update; the new row's ID is not read back into the object.
    ''' </summary>
    Public Shared Function InsertConsignmentTrigger(ByVal typConsignmentTrigger As cls_TriggerQueue_Consignment, _
            ByVal typConnection As clsConnectionVars) As Boolean
        Dim bAns As Boolean = False
        Try
            Dim ssql As String = ""
            typConnection.dbcConnector.BeginTransaction()
            ssql = GetSQL_Insert_ConsignmentTrigger(typConsignmentTrigger, typConnection)
            bAns = typConnection.dbcConnector.ExecTransaction(ssql)
            If bAns Then
                bAns = typConnection.dbcConnector.CommitTransaction
            End If
            If Not bAns Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                                typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' The recorded error is cleared here after it is reported, while the update path
                ' leaves it set.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                                    ex, MsgBoxStyle.Critical)
        End Try

        Return bAns

    End Function

    ''' <summary>
    ''' [ID] is left out, so the table supplies it, and CompletedDateTime goes through Date2SQL even
    ''' when it was never set. If building throws, the returned statement calls LogCriticalError
    ''' with this method's name, and the caller runs and commits that instead of the insert.
    ''' </summary>
    Public Shared Function GetSQL_Insert_ConsignmentTrigger(ByVal typConsignmentTrigger As cls_TriggerQueue_Consignment, _
            ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Try
            With typConsignmentTrigger
                sSQL = " INSERT INTO [TriggerQueue_Consignment] "
                sSQL &= " ( "

                sSQL &= "  [TriggerQueueID] "
                sSQL &= ", [CompletedFlag] "
                sSQL &= ", [CompletedDateTime] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & CStr(.TriggerQueueID)
                sSQL &= ", " & CStr(.CompletedFlag)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.CompletedDateTime)
                sSQL &= " ) "
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                                ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Rewrites all three data columns of the row with the object's ID, TriggerQueueID included, so
    ''' the object must carry current values for each. It has the same LogCriticalError fallback as
    ''' the insert builder.
    ''' </summary>
    Public Shared Function GetSQL_Update_ConsignmentTrigger(ByVal typConsignmentTrigger As cls_TriggerQueue_Consignment, _
           ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Try
            With typConsignmentTrigger
                sSQL = " UPDATE [TriggerQueue_Consignment] "
                sSQL &= " SET "

                sSQL &= "  [TriggerQueueID]" & " = " & CStr(.TriggerQueueID)
                sSQL &= ", [CompletedFlag]" & " = " & CStr(.CompletedFlag)
                sSQL &= ", [CompletedDateTime]" & " = " & typConnection.dbcConnector.Date2SQL(.CompletedDateTime)

                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= CStr(.ID)
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                   ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Only builds the DELETE text keyed on ID; nothing in this class executes it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_ConsignmentTrigger(ByVal typConsignmentTrigger As cls_TriggerQueue_Consignment, _
         ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [TriggerQueue_Consignment] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & CStr(typConsignmentTrigger.ID)
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                   ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function


    ''' <summary>
    ''' sCondition is appended verbatim, so it needs a leading space and a keyword, e.g. " WHERE
    ''' [TriggerQueueID] = 15"; an empty value returns every row.
    ''' </summary>
    Public Shared Function GetSQL_ConsignmentTrigger(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [TriggerQueueID] "
            sSQL &= ", [CompletedFlag] "
            sSQL &= ", [CompletedDateTime] "

            sSQL &= " FROM [TriggerQueue_Consignment] "
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                   ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Example: ID 9 becomes the clause " WHERE [ID] = 9" for the string overload.
    ''' </summary>
    Public Shared Function GetConsignmentTrigger(ByVal lConsignmentTriggerID As Long, ByVal typConnection As clsConnectionVars) As cls_TriggerQueue_Consignment
        Dim typResult As New cls_TriggerQueue_Consignment

        Try
            typResult = GetConsignmentTrigger((" WHERE [ID] = " & CStr(lConsignmentTriggerID)), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                    ex, MsgBoxStyle.Critical)
        End Try

        Return typResult
    End Function

    ''' <summary>
    ''' Populate_ConsignmentTrigger is called with its default row 0, so only the first match is
    ''' returned. When nothing matches, or when reading fails, the result is an unfilled object, not
    ''' Nothing.
    ''' </summary>
    Public Shared Function GetConsignmentTrigger(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_TriggerQueue_Consignment
        Dim typResult As New cls_TriggerQueue_Consignment
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_ConsignmentTrigger(typConnection, sSearchClause)
            typResult = Populate_ConsignmentTrigger(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                        ex, MsgBoxStyle.Critical)
        End Try

        Return typResult
    End Function

End Class
