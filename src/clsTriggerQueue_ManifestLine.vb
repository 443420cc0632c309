''' <summary>
''' Maps rows of the TriggerQueue_ManifestLine table to and from cls_TriggerQueue_ManifestLine
''' objects by building SQL text and passing it to the connector held in clsConnectionVars. A read
''' goes from the lookup by ID, through the lookup by clause and the SELECT builder, to GetDataSet
''' and then Populate for a single row. Insert and Update each run the text from their builder
''' inside a transaction on that shared connector. Failures are passed to the connection's
''' Err_Handler and not rethrown, so callers must check the returned Boolean or object.
''' </summary>
Public Class clsTriggerQueue_ManifestLine

    ''' <summary>
    ''' Copies row iRow of the first table into a new object, which is returned in every case. After
    ''' an empty dataset, a reported error or a failed cast, every field not yet set keeps its
    ''' default value. ManifestLineID and TriggerActionEnum are never read here.
    ''' </summary>
    Public Shared Function Populate_TriggerQueue_ManifestLine(dtsDataset As DataSet,
                                              typConnection As clsConnectionVars,
                                              Optional ByVal iRow As Integer = 0) As cls_TriggerQueue_ManifestLine
        Dim typTriggerQueue_ManifestLine As cls_TriggerQueue_ManifestLine
        typTriggerQueue_ManifestLine = New cls_TriggerQueue_ManifestLine

        Try
            ' DatasetIsEmpty gives a three-way answer: Error is logged with the exception the
            ' connector stored, False means rows exist, and any other value falls through to Case
            ' Else.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                         typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    ' iRow is not checked against the row count; an index past the end raises
                    ' before any field is set, so the default object is returned.
                    With dtsDataset.Tables(0).Rows(iRow)
                        ' A NULL in ID, TriggerQueueID or CompletedFlag makes CType raise; the
                        ' Catch below handles it and leaves that field and the later ones at their
                        ' defaults.
                        typTriggerQueue_ManifestLine.ID = CType(.Item("ID"), Long)
                        typTriggerQueue_ManifestLine.TriggerQueueID = CType(.Item("TriggerQueueID"), Long)
                        typTriggerQueue_ManifestLine.CompletedFlag = CType(.Item("CompletedFlag"), Integer)
                        If IsDBNull(.Item("CompletedDateTime")) = False Then typTriggerQueue_ManifestLine.CompletedDateTime = CType(.Item("CompletedDateTime"), Date)
                        ' A NULL ConsolidationGUID leaves the field at its default value.
                        If IsDBNull(.Item("ConsolidationGUID")) = False Then typTriggerQueue_ManifestLine.ConsolidationGUID = CType(.Item("ConsolidationGUID"), String)
                    End With
                ' An empty result is not logged; the caller gets an object whose ID is 0.
                Case Else
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTriggerQueue_ManifestLine
    End Function
    ''' <summary>
    ''' Returns True only when both the UPDATE and the commit succeed; every other outcome rolls
    ''' back and logs.
    ''' </summary>
    Public Shared Function UpdateTriggerQueue_ManifestLine(typTriggerQueue_ManifestLine As cls_TriggerQueue_ManifestLine,
                                   typConnection As clsConnectionVars) As Boolean
        Dim bRet As Boolean = False

        Try
            Dim sSQL As String = ""
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Update_TriggerQueue_ManifestLine(typTriggerQueue_ManifestLine, typConnection)
            bRet = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' The commit result replaces bRet, so a failed commit takes the same rollback path as
            ' a failed execute.
            If bRet = True Then
                bRet = typConnection.dbcConnector.CommitTransaction()
            End If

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
    ''' Follows the same sequence as the update: begin, execute, then commit or roll back. The new
    ''' row's ID is not read back into the object.
    ''' </summary>
    Public Shared Function InsertTriggerQueue_ManifestLine(typTriggerQueue_ManifestLine As cls_TriggerQueue_ManifestLine,
                                   typConnection As clsConnectionVars) As Boolean
        Dim bRet As Boolean = False

        Try
            Dim sSQL As String = ""
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Insert_TriggerQueue_ManifestLine(typTriggerQueue_ManifestLine, typConnection)
            bRet = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bRet = True Then
                bRet = typConnection.dbcConnector.CommitTransaction()
            End If

            If bRet = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bRet

    End Function

    ''' <summary>
    ''' ID is left out of the column list, so the new row's ID does not come from the object.
    ''' Numbers are concatenated as text, and the date and GUID pass through Date2SQL and Str2SQL.
    ''' For example, TriggerQueueID 7 with CompletedFlag 0 gives VALUES ( 7, 0, ... ) followed by
    ''' the two converted values, apart from spacing.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TriggerQueue_ManifestLine(typTriggerQueue_ManifestLine As cls_TriggerQueue_ManifestLine,
                                         typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typTriggerQueue_ManifestLine
                sSQL = " INSERT INTO [TriggerQueue_ManifestLine] "
                sSQL += " ( "
                sSQL += "  [TriggerQueueID] "
                sSQL += ", [CompletedFlag] "
                sSQL += ", [CompletedDateTime] "
                sSQL += ", [ConsolidationGUID] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                sSQL += "  " & .TriggerQueueID
                sSQL += ", " & .CompletedFlag
                ' CompletedDateTime is always included, even when never set, so how an unset date
                ' is stored depends on Date2SQL.
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(.CompletedDateTime)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.ConsolidationGUID)
                sSQL += " ) "
            End With
        Catch ex As Exception
            ' On an exception the text becomes a call to LogCriticalError with this method's name,
            ' and the insert caller executes that call instead.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
    ''' <summary>
    ''' For ID 15 the text ends " WHERE  [ID]  = 15". All four data columns are overwritten, so any
    ''' field left at its default replaces the stored value.
    ''' </summary>
    Public Shared Function GetSQL_Update_TriggerQueue_ManifestLine(typTriggerQueue_ManifestLine As cls_TriggerQueue_ManifestLine,
                                         typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typTriggerQueue_ManifestLine
                sSQL = " UPDATE [TriggerQueue_ManifestLine] "
                sSQL += " SET "
                sSQL += "  [TriggerQueueID] = " & .TriggerQueueID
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
    ''' Only builds the text and does not run it; for ID 15 it reads " DELETE
    ''' [TriggerQueue_ManifestLine]  WHERE  [ID] = 15".
    ''' </summary>
    Public Shared Function GetSQL_Delete_TriggerQueue_ManifestLine(typTriggerQueue_ManifestLine As cls_TriggerQueue_ManifestLine,
                                        typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [TriggerQueue_ManifestLine] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typTriggerQueue_ManifestLine.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' sCondition is appended unchanged after the FROM clause and must begin with its own keyword,
    ''' as in " WHERE [ID] = 3". Without a condition, every row is selected.
    ''' </summary>
    Public Shared Function GetSQL_TriggerQueue_ManifestLine(typConnection As clsConnectionVars, _
                                                                    Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [TriggerQueueID] "
            sSQL += ", [CompletedFlag] "
            sSQL += ", [CompletedDateTime] "
            sSQL += ", [ConsolidationGUID] "
            sSQL += " FROM [TriggerQueue_ManifestLine] "
            sSQL += sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
    ''' <summary>
    ''' Turns ID 42 into " WHERE [ID] = 42" and delegates to the clause overload.
    ''' </summary>
    Public Shared Function GetTriggerQueue_ManifestLine(lTriggerQueue_ManifestLineID As Long,
                              typConnection As clsConnectionVars) As cls_TriggerQueue_ManifestLine
        Dim clsRet As New cls_TriggerQueue_ManifestLine
        Try
            clsRet = GetTriggerQueue_ManifestLine(" WHERE [ID] = " & lTriggerQueue_ManifestLineID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return clsRet
    End Function
    ''' <summary>
    ''' Only row 0 of the result is populated, so when the clause matches several rows the others
    ''' are ignored.
    ''' </summary>
    Public Shared Function GetTriggerQueue_ManifestLine(sSearchClause As String,
                           typConnection As clsConnectionVars) As cls_TriggerQueue_ManifestLine
        Dim clsRet As New cls_TriggerQueue_ManifestLine
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_TriggerQueue_ManifestLine(typConnection, sSearchClause)
            clsRet = Populate_TriggerQueue_ManifestLine(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return clsRet
    End Function

End Class
