''' <summary>
''' Reads, writes and checks rows of the ProductCustomField table, where each row holds an ID, a
''' ProductID and forty numbered text columns CustomField1 to CustomField40. The GetSQL_ functions
''' only build SQL text, while the other functions run that text through typConnection.dbcConnector
''' and report failures through typConnection.chlHandler.Err_Handler, returning an empty list, False
''' or a blank object to the caller. Every read goes through GetSQL_ProductCustomField and then
''' Populate_ProductCustomFieldList, which turns each row into a cls_ProductCustomFields holding one
''' cls_ProductCustomField per numbered column. SaveProductCustomField looks the record up by ID
''' first and then takes either the insert or the update path.
''' </summary>
Public Class clsProductCustomField
    ''' <summary>
    ''' Number of CustomFieldN columns in the table. Both the SELECT builder and the row reader loop
    ''' 1 to this value, so the table must have exactly these column names up to this count.
    ''' </summary>
    Private Const MAX_CUSTOM_FIELD_COUNT As Integer = 40

#Region "Populate/Update Field"
    ''' <summary>
    ''' Turns a dataset from GetSQL_ProductCustomField into objects, one per row of its first table.
    ''' An empty dataset or a connector error gives an empty list, never Nothing.
    ''' </summary>
    Public Shared Function Populate_ProductCustomFieldList(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars) As List(Of cls_ProductCustomFields)
        Dim listProductCustomFields As New List(Of cls_ProductCustomFields)
        Try
            ' DatasetIsEmpty is read as three cases: -1 means the connector failed, 0 means rows
            ' are present and 1 means no rows.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case -1
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case 0
                    For Each drow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typProductCustomFields As New cls_ProductCustomFields
                        typProductCustomFields.ID = CType(drow("ID"), Long)
                        typProductCustomFields.ProductID = CType(drow("ProductID"), Long)
                        ' Builds entries in column order, so entry k has CustomFieldNo k. The
                        ' insert and update builders rely on these numbers to name the target
                        ' columns.
                        For iCounter As Integer = 1 To MAX_CUSTOM_FIELD_COUNT
                            Dim typCustomField As New cls_ProductCustomField
                            typCustomField.CustomFieldNo = iCounter
                            ' ToString turns a DBNull column into an empty string, so a NULL
                            ' custom field reads back as "".
                            typCustomField.CustomField = drow("CustomField" & iCounter.ToString).ToString
                            typProductCustomFields.CustomFieldValues.Add(typCustomField)
                        Next
                        listProductCustomFields.Add(typProductCustomFields)
                    Next
                Case 1
                    'nothing
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Returns whatever was filled before a failure, so a list can be partial if a later row
        ' throws.
        Return listProductCustomFields
    End Function
    ''' <summary>
    ''' Runs the UPDATE from GetSQL_Update_ProductCustomField, which matches on the object's ID.
    ''' Returns the connector's success flag.
    ''' </summary>
    Public Shared Function UpdateProductCustomField(ByVal typProductCustomField As cls_ProductCustomFields, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bIsSuccess As Boolean = False
        Try
            Dim sSQL As String = GetSQL_Update_ProductCustomField(typProductCustomField, typConnection)
            bIsSuccess = typConnection.dbcConnector.ExecSQL(sSQL)
            ' A failed ExecSQL leaves its reason in the connector, which is read here and
            ' reported.
            If bIsSuccess = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bIsSuccess
    End Function
    ''' <summary>
    ''' Runs the INSERT from GetSQL_Insert_ProductCustomField. The object's ID is not used, so the
    ''' database assigns the new row's ID.
    ''' </summary>
    Public Shared Function InsertProductCustomField(ByVal typProductCustomField As cls_ProductCustomFields, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bIsSuccess As Boolean = False
        Try
            Dim sSQL As String = GetSQL_Insert_ProductCustomField(typProductCustomField, typConnection)
            bIsSuccess = typConnection.dbcConnector.ExecSQL(sSQL)
            If bIsSuccess = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                ' Clears the stored connector error after reporting it, so it is not reported
                ' again by a later call.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bIsSuccess
    End Function
    ''' <summary>
    ''' Decides insert or update by querying the table for the object's ID. For example, ID 0 finds
    ''' no row and inserts, while ID 12 with a matching row updates row 12.
    ''' </summary>
    Public Shared Function SaveProductCustomField(ByVal typProductCustomField As cls_ProductCustomFields, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bIsSuccess As Boolean
        Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(GetSQL_ProductCustomField(typConnection, " WHERE ID = " & typProductCustomField.ID))
        ' Only a connector error stops the save here. An empty result falls through so that the
        ' insert branch runs.
        If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = -1 Then
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            Return False
        End If
        ' Reuses the row reader only to learn whether a row exists. The values read back are not
        ' merged into the object being saved.
        Dim listExisting As List(Of cls_ProductCustomFields) = Populate_ProductCustomFieldList(dtsDataset, typConnection)
        ' A list with no rows, or a first row whose ID is 0, means no stored record, so a new one
        ' is inserted.
        If listExisting.Count = 0 OrElse listExisting(0).ID = 0 Then
            bIsSuccess = InsertProductCustomField(typProductCustomField, typConnection)
        Else
            bIsSuccess = UpdateProductCustomField(typProductCustomField, typConnection)
        End If
        Return bIsSuccess
    End Function
#End Region

#Region "SQL Functions"
    ''' <summary>
    ''' Lists only the columns present in CustomFieldValues, in that list's order. Columns for
    ''' numbers missing from the list are left out of the INSERT.
    ''' </summary>
    Public Shared Function GetSQL_Insert_ProductCustomField(ByVal typProductCustomFields As cls_ProductCustomFields, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typProductCustomFields
                sSQL = " INSERT INTO [ProductCustomField] "
                sSQL += " ( "
                sSQL += "  [ProductID] "
                ' The column loop and the value loop below walk the same list in the same order,
                ' which keeps each name lined up with its value.
                For Each typCustomField As cls_ProductCustomField In .CustomFieldValues
                    sSQL += ", [CustomField" & typCustomField.CustomFieldNo.ToString & "] "
                Next
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                sSQL += "  " & .ProductID
                For Each typCustomField As cls_ProductCustomField In .CustomFieldValues
                    sSQL += ", " & typConnection.dbcConnector.Str2SQL(typCustomField.CustomField)
                Next
                sSQL += " ) "
            End With
        Catch ex As Exception
            ' On a build failure the returned text becomes a call to the LogCriticalError
            ' procedure with this method's name, so the caller's ExecSQL runs that instead of a
            ' broken statement.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Sets ProductID and each listed CustomFieldN on the row whose ID equals the object's ID. An
    ''' ID that matches no row updates nothing.
    ''' </summary>
    Public Shared Function GetSQL_Update_ProductCustomField(ByVal typProductCustomFields As cls_ProductCustomFields, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typProductCustomFields
                sSQL = " UPDATE [ProductCustomField] "
                sSQL += " SET "
                sSQL += " [ProductID] = " & .ProductID
                For Each typCustomField As cls_ProductCustomField In .CustomFieldValues
                    sSQL += ", [CustomField" & typCustomField.CustomFieldNo.ToString & "] = " & typConnection.dbcConnector.Str2SQL(typCustomField.CustomField)
                Next
                ' The WHERE clause comes after every SET item, so the loop above must finish
                ' before the key is appended.
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Builds a DELETE keyed on ID only and does not run it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_ProductCustomField(ByVal typProductCustomField As cls_ProductCustomFields, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String
        Try
            sSQL = " DELETE [ProductCustomField] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typProductCustomField.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Always selects ID, ProductID and all forty custom columns. sCondition is appended exactly as
    ''' given, so callers pass a leading space and the WHERE keyword, for example " WHERE [ID] = 7".
    ''' </summary>
    Public Shared Function GetSQL_ProductCustomField(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String
        Try
            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [ProductID] "
            For iCounter As Integer = 1 To MAX_CUSTOM_FIELD_COUNT
                sSQL += ", [CustomField" & iCounter.ToString & "] "
            Next
            sSQL += " FROM [ProductCustomField] "
            ' An empty sCondition leaves no filter, so every row in the table is returned.
            sSQL += sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
#End Region

#Region "Get Fields"
    ''' <summary>
    ''' Loads one record by primary key through the string overload below. If no row matches, a new
    ''' blank object is returned.
    ''' </summary>
    Public Shared Function GetProductCustomFields(ByVal lProductCustomFieldID As Long, ByVal typConnection As clsConnectionVars) As cls_ProductCustomFields
        Dim typProductCustomField As New cls_ProductCustomFields
        Try
            ' The argument is a String here, so this line calls the search-clause overload and
            ' does not call itself.
            typProductCustomField = GetProductCustomFields(" WHERE [ID] = " & lProductCustomFieldID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typProductCustomField
    End Function
    ''' <summary>
    ''' Returns only the first row that matches the clause, or a new blank object when none match.
    ''' </summary>
    Public Shared Function GetProductCustomFields(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_ProductCustomFields
        Try
            Dim sSQLQuery As String = GetSQL_ProductCustomField(typConnection, sSearchClause)
            Dim listProductCustomFields As List(Of cls_ProductCustomFields) = Populate_ProductCustomFieldList(typConnection.dbcConnector.GetDataSet(sSQLQuery), typConnection)
            If listProductCustomFields.Count > 0 Then
                Return listProductCustomFields(0)
            Else
                Return New cls_ProductCustomFields
            End If
        Catch ex As Exception
            ' After an exception the function reaches its end without a Return, so the caller
            ' receives Nothing here rather than a blank object.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Same query as above but returns every matching row, or an empty list on no match or error.
    ''' </summary>
    Public Shared Function GetProductCustomFieldList(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As List(Of cls_ProductCustomFields)
        Dim listProductCustomFields As New List(Of cls_ProductCustomFields)
        Try
            Dim sSQLQuery As String = GetSQL_ProductCustomField(typConnection, sSearchClause)
            listProductCustomFields = Populate_ProductCustomFieldList(typConnection.dbcConnector.GetDataSet(sSQLQuery), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return listProductCustomFields
    End Function
#End Region

#Region "Search Field"
    ''' <summary>
    ''' Checks whether any row other than lExceptID has CustomField1 equal to sCode. When editing
    ''' record 5, pass 5 so that the record's own value does not count as a match.
    ''' </summary>
    Public Shared Function IsExist_ProductCustomField(ByVal sCode As String, ByVal typConnection As clsConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
        Dim bIsExist As Boolean = False
        Try
            ' sCode goes through Str2SQL before it is placed in the text, while lExceptID is a
            ' Long and is appended directly.
            Dim sSQL As String = GetSQL_ProductCustomField(typConnection, " WHERE [CustomField1] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' Rows present means the code is taken (True). No rows or a connector error both give
            ' False.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case -1
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
                Case 0
                    Return True
                Case 1
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bIsExist
    End Function
#End Region

End Class
