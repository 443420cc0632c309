''' <summary>
''' Maps rows of the TriggerQueue_ManifestLines_Consolidated table to and from
''' cls_TriggerQueue_ManifestLines_Consolidated objects, building SQL text by concatenation and
''' running it through the connector carried in clsConnectionVars. A lookup goes from an ID to a
''' WHERE clause to SELECT text, then through GetDataSet to Populate on the first row. Insert and
''' Update build their statement, run it in a transaction, and commit only after a successful
''' execute. Errors go to Err_Handler and come back as default objects or False; they are never
''' rethrown.
''' </summary>
Public Class clsTriggerQueue_ManifestLines_Consolidated

    ''' <summary>
    ''' Fills a new object from row iRow of the first table and returns it even when nothing could
    ''' be read. The two string columns use ToString, so a NULL becomes an empty string. The two
    ''' date columns are skipped when NULL. The numeric columns are cast with CType, which raises on
    ''' NULL.
    ''' </summary>
    Public Shared Function Populate_TriggerQueue_ManifestLines_Consolidated(dtsDataset As DataSet,
                                              typConnection As clsConnectionVars,
                                              Optional ByVal iRow As Integer = 0) As cls_TriggerQueue_ManifestLines_Consolidated
        Dim typTriggerQueue_ManifestLines_Consolidated As cls_TriggerQueue_ManifestLines_Consolidated
        typTriggerQueue_ManifestLines_Consolidated = New cls_TriggerQueue_ManifestLines_Consolidated

        Try
            ' An Error answer is logged with the connector's stored exception; False means there
            ' is a row to read.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                         typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    ' An iRow past the last row raises here before any field is assigned, so after
                    ' the error is logged the caller receives an all-default object.
                    With dtsDataset.Tables(0).Rows(iRow)
                        typTriggerQueue_ManifestLines_Consolidated.ID = CType(.Item("ID"), Long)
                        typTriggerQueue_ManifestLines_Consolidated.ConsignmentID = CType(.Item("ConsignmentID"), Long)
                        typTriggerQueue_ManifestLines_Consolidated.ManifestID = CType(.Item("ManifestID"), Long)
                        ' ManifestType is held as Integer, so a stored value outside Integer's
                        ' range makes the cast raise.
                        typTriggerQueue_ManifestLines_Consolidated.ManifestType = CType(.Item("ManifestType"), Integer)
                        ' ToString turns a NULL ItemsAffected into an empty string, the same value
                        ' the field starts with.
                        typTriggerQueue_ManifestLines_Consolidated.ItemsAffected = .Item("ItemsAffected").ToString
                        typTriggerQueue_ManifestLines_Consolidated.NewStatus = CType(.Item("NewStatus"), Long)
                        ' StatusChangedDateTime keeps Date's default when the column is NULL;
                        ' CompletedDateTime below follows the same rule.
                        If IsDBNull(.Item("StatusChangedDateTime")) = False Then typTriggerQueue_ManifestLines_Consolidated.StatusChangedDateTime = CType(.Item("StatusChangedDateTime"), Date)
                        typTriggerQueue_ManifestLines_Consolidated.CompletedFlag = CType(.Item("CompletedFlag"), Integer)
                        If IsDBNull(.Item("CompletedDateTime")) = False Then typTriggerQueue_ManifestLines_Consolidated.CompletedDateTime = CType(.Item("CompletedDateTime"), Date)
                        ' Unlike ConsolidationGUID in the single-line helper, this is read with
                        ' ToString, so a NULL yields an empty string without an IsDBNull test.
                        typTriggerQueue_ManifestLines_Consolidated.ConsolidationGUID = .Item("ConsolidationGUID").ToString
                    End With
                ' When there are no rows, nothing is logged and the caller gets an object whose ID
                ' is 0.
                Case Else
            End Select

        Catch ex As Exception
            ' A cast failure lands here after some fields may already be set, so the returned
            ' object can be partly filled.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTriggerQueue_ManifestLines_Consolidated
    End Function
    ''' <summary>
    ''' Overwrites the stored row with the object's values inside a transaction. The result is True
    ''' only if ExecTransaction and CommitTransaction both return True.
    ''' </summary>
    Public Shared Function UpdateTriggerQueue_ManifestLines_Consolidated(typTriggerQueue_ManifestLines_Consolidated As cls_TriggerQueue_ManifestLines_Consolidated,
                                   typConnection As clsConnectionVars) As Boolean
        Dim bRet As Boolean = False

        Try
            Dim sSQL As String = ""
            ' Because the transaction is opened first, both the False branch and the Catch have a
            ' transaction to roll back.
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Update_TriggerQueue_ManifestLines_Consolidated(typTriggerQueue_ManifestLines_Consolidated, typConnection)
            bRet = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bRet = True Then
                bRet = typConnection.dbcConnector.CommitTransaction()
            End If

            ' A False from either the execute or the commit ends up here. The error logged is
            ' whatever the connector stored, and unlike on the insert path it is not cleared.
            If bRet = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bRet

    End Function
    ''' <summary>
    ''' Uses the same begin, execute, then commit or roll back sequence as the update, with the
    ''' INSERT text. The new row's ID is not copied back, so the object's ID stays as it was.
    ''' </summary>
    Public Shared Function InsertTriggerQueue_ManifestLines_Consolidated(typTriggerQueue_ManifestLines_Consolidated As cls_TriggerQueue_ManifestLines_Consolidated,
                                   typConnection As clsConnectionVars) As Boolean
        Dim bRet As Boolean = False

        Try
            Dim sSQL As String = ""
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Insert_TriggerQueue_ManifestLines_Consolidated(typTriggerQueue_ManifestLines_Consolidated, typConnection)
            bRet = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bRet = True Then
                bRet = typConnection.dbcConnector.CommitTransaction()
            End If

            If bRet = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' The stored connector error is cleared after logging on this path only.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bRet

    End Function

    ''' <summary>
    ''' Lists nine columns, every one except ID. Numbers go in as their text form, while strings and
    ''' dates pass through Str2SQL and Date2SQL. For example, ConsignmentID 5, ManifestID 9 and
    ''' ManifestType 1 make the values begin "5, 9, 1," before the converted ItemsAffected.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TriggerQueue_ManifestLines_Consolidated(typTriggerQueue_ManifestLines_Consolidated As cls_TriggerQueue_ManifestLines_Consolidated,
                                         typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typTriggerQueue_ManifestLines_Consolidated
                sSQL = " INSERT INTO [TriggerQueue_ManifestLines_Consolidated] "
                sSQL += " ( "
                sSQL += "  [ConsignmentID] "
                sSQL += ", [ManifestID] "
                sSQL += ", [ManifestType] "
                sSQL += ", [ItemsAffected] "
                sSQL += ", [NewStatus] "
                sSQL += ", [StatusChangedDateTime] "
                sSQL += ", [CompletedFlag] "
                sSQL += ", [CompletedDateTime] "
                sSQL += ", [ConsolidationGUID] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                sSQL += "  " & .ConsignmentID
                sSQL += ", " & .ManifestID
                sSQL += ", " & .ManifestType
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.ItemsAffected)
                sSQL += ", " & .NewStatus
                ' Both date fields are always sent, set or not, so an unset date is stored as
                ' whatever Date2SQL makes of Date's default.
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(.StatusChangedDateTime)
                sSQL += ", " & .CompletedFlag
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(.CompletedDateTime)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.ConsolidationGUID)
                sSQL += " ) "
            End With
        Catch ex As Exception
            ' If building fails, the caller receives a LogCriticalError call naming this method
            ' and executes it in place of the insert.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
    ''' <summary>
    ''' Every data column is assigned from the object, so any field left at its default overwrites
    ''' the stored value. Loading the object through Populate first keeps the other columns as they
    ''' were.
    ''' </summary>
    Public Shared Function GetSQL_Update_TriggerQueue_ManifestLines_Consolidated(typTriggerQueue_ManifestLines_Consolidated As cls_TriggerQueue_ManifestLines_Consolidated,
                                         typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typTriggerQueue_ManifestLines_Consolidated
                sSQL = " UPDATE [TriggerQueue_ManifestLines_Consolidated] "
                sSQL += " SET "
                sSQL += "  [ConsignmentID] = " & .ConsignmentID
                sSQL += ", [ManifestID] = " & .ManifestID
                sSQL += ", [ManifestType] = " & .ManifestType
                sSQL += ", [ItemsAffected] = " & typConnection.dbcConnector.Str2SQL(.ItemsAffected)
                sSQL += ", [NewStatus] = " & .NewStatus
                sSQL += ", [StatusChangedDateTime] = " & typConnection.dbcConnector.Date2SQL(.StatusChangedDateTime)
                sSQL += ", [CompletedFlag] = " & .CompletedFlag
                sSQL += ", [CompletedDateTime] = " & typConnection.dbcConnector.Date2SQL(.CompletedDateTime)
                sSQL += ", [ConsolidationGUID] = " & typConnection.dbcConnector.Str2SQL(.ConsolidationGUID)
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL += CStr(.ID)
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Returns DELETE text for the object's ID without running it; for ID 8 it reads " DELETE
    ''' [TriggerQueue_ManifestLines_Consolidated]  WHERE  [ID] = 8".
    ''' </summary>
    Public Shared Function GetSQL_Delete_TriggerQueue_ManifestLines_Consolidated(typTriggerQueue_ManifestLines_Consolidated As cls_TriggerQueue_ManifestLines_Consolidated,
                                        typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [TriggerQueue_ManifestLines_Consolidated] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typTriggerQueue_ManifestLines_Consolidated.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Selects the ten columns Populate reads by name. sCondition is appended after the FROM
    ''' clause's trailing space and must start with its keyword, for example " WHERE [CompletedFlag]
    ''' = 0"; with no condition there is no filter.
    ''' </summary>
    Public Shared Function GetSQL_TriggerQueue_ManifestLines_Consolidated(typConnection As clsConnectionVars, _
                                                                    Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [ConsignmentID] "
            sSQL += ", [ManifestID] "
            sSQL += ", [ManifestType] "
            sSQL += ", [ItemsAffected] "
            sSQL += ", [NewStatus] "
            sSQL += ", [StatusChangedDateTime] "
            sSQL += ", [CompletedFlag] "
            sSQL += ", [CompletedDateTime] "
            sSQL += ", [ConsolidationGUID] "
            sSQL += " FROM [TriggerQueue_ManifestLines_Consolidated] "
            sSQL += sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
    ''' <summary>
    ''' Builds " WHERE [ID] = 8" from ID 8 and defers to the clause overload, which already handles
    ''' an empty result.
    ''' </summary>
    Public Shared Function GetTriggerQueue_ManifestLines_Consolidated(lTriggerQueue_ManifestLines_ConsolidatedID As Long,
                              typConnection As clsConnectionVars) As cls_TriggerQueue_ManifestLines_Consolidated
        Dim clsRet As New cls_TriggerQueue_ManifestLines_Consolidated
        Try
            clsRet = GetTriggerQueue_ManifestLines_Consolidated(" WHERE [ID] = " & lTriggerQueue_ManifestLines_ConsolidatedID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return clsRet
    End Function
    Public Shared Function GetTriggerQueue_ManifestLines_Consolidated(sSearchClause As String,
                           typConnection As clsConnectionVars) As cls_TriggerQueue_ManifestLines_Consolidated
        Dim clsRet As New cls_TriggerQueue_ManifestLines_Consolidated
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_TriggerQueue_ManifestLines_Consolidated(typConnection, sSearchClause)
            ' Populates from row 0 only, so extra matching rows are ignored; which row comes first
            ' is not fixed by this code unless the clause orders the rows.
            clsRet = Populate_TriggerQueue_ManifestLines_Consolidated(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return clsRet
    End Function

End Class
