' Maps rows of the MFG_FloorPlan table to and from cls_MFG_FloorPlan objects, using SQL text built
' here and run by the connector held in a clsConnectionVars. Reads go from GetMFG_FloorPlan to
' GetSQL_MFG_FloorPlan, then GetDataSet, then Populate_MFG_FloorPlan. Writes go from
' InsertMFG_FloorPlan or UpdateMFG_FloorPlan to the matching GetSQL_ builder, then ExecSQL.
' IsExist_MFG_FloorPlan checks whether a Code is taken before a save, and GetDetails serves the
' iGetDetails lookup by ID or Code through the handler's own database object. Each method catches
' its exceptions, passes them to Err_Handler and otherwise falls back to a default return value.
Imports AdvancedTextBox
Imports CentralHandlerLibrary
Imports DBConnector

Public Class clsMFGFloorPlan
    Implements iGetDetails  ' 1 function
    ''' <summary>
    ''' Copies one row of the dataset's first table into a new cls_MFG_FloorPlan; lRow picks the row
    ''' and defaults to the first. When the dataset is empty or reports an error, the fresh object
    ''' comes back with its field defaults: ID 0, empty strings and default dates.
    ''' </summary>
    Public Shared Function Populate_MFG_FloorPlan( _
    ByVal dtsDataset As DataSet, _
    ByVal typConnection As clsConnectionVars, _
    Optional ByVal lRow As Long = 0) _
    As cls_MFG_FloorPlan
        Dim typMFG_FloorPlan As New cls_MFG_FloorPlan
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.True
                    'do nothing
                Case TrueFalseErrorType.False
                    ' The column names read here must match the SELECT list in
                    ' GetSQL_MFG_FloorPlan. An lRow beyond the row count throws and lands in the
                    ' Catch. Text columns go through ToString, which turns a DBNull into an empty
                    ' string.
                    With dtsDataset.Tables(0).Rows(lRow)
                        typMFG_FloorPlan.ID = .Item("ID")
                        typMFG_FloorPlan.Code = .Item("Code").ToString
                        typMFG_FloorPlan.Description = .Item("Description").ToString
                        typMFG_FloorPlan.SecondDescription = .Item("SecondDescription").ToString
                        typMFG_FloorPlan.Active = .Item("Active")
                        typMFG_FloorPlan.Notes = .Item("Notes").ToString
                        typMFG_FloorPlan.CreatedBy = .Item("CreatedBy")
                        ' CreatedDate and LastUpdatedDate may be NULL, since InsertMFG_FloorPlan
                        ' writes NULL for LastUpdatedDate. They are copied only when present and
                        ' otherwise keep DateTime's default value.
                        If IsDBNull(.Item("CreatedDate")) = False Then typMFG_FloorPlan.CreatedDate = .Item("CreatedDate")
                        typMFG_FloorPlan.LastUpdatedBy = .Item("LastUpdatedBy")
                        If IsDBNull(.Item("LastUpdatedDate")) = False Then typMFG_FloorPlan.LastUpdatedDate = .Item("LastUpdatedDate")
                    End With
                ' An Error result means the connector recorded an exception. It is fetched with
                ' GetErrorException and reported, and the default object is still returned.
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                    typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typMFG_FloorPlan
    End Function
    ''' <summary>
    ''' Tells whether a row other than the one whose ID is lExceptID already uses sCode, so a record
    ''' being edited is not counted against itself. For example, if code 'B2' is held only by ID 12,
    ''' the result is False when lExceptID is 12 and True for any other lExceptID.
    ''' </summary>
    Public Shared Function IsExist_MFG_FloorPlan( _
    ByVal sCode As String, _
    ByVal lExceptID As Long, _
    ByVal typConnection As clsConnectionVars) _
    As Boolean
        Try
            Dim sSQL As String = ""
            sSQL = "SELECT TOP 1 ID FROM "
            sSQL += " MFG_FloorPlan "
            sSQL += "WHERE [Code] = " & typConnection.dbcConnector.Str2SQL(sCode)
            sSQL += " AND ID <> " & lExceptID
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                    typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    Return True
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached after a connector error or an exception, so a failed check answers True and
        ' reads as a duplicate.
        Return True
    End Function
    ''' <summary>
    ''' Runs the UPDATE built by GetSQL_Update_MFG_FloorPlan and returns ExecSQL's result; on False
    ''' the connector's stored exception is reported. bSuccess starts False, so an exception while
    ''' building or running the statement also returns False.
    ''' </summary>
    Public Shared Function UpdateMFG_FloorPlan( _
    ByVal typMFG_FloorPlan As cls_MFG_FloorPlan, _
    ByVal typConnection As clsConnectionVars) _
    As Boolean
        Dim bSuccess As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_MFG_FloorPlan(typMFG_FloorPlan, typConnection)
            bSuccess = typConnection.dbcConnector.ExecSQL(sSQL)
            If bSuccess = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function
    ''' <summary>
    ''' Same pattern as UpdateMFG_FloorPlan, but with the INSERT statement. The new row's ID is not
    ''' read back, so the passed object keeps whatever ID it had.
    ''' </summary>
    Public Shared Function InsertMFG_FloorPlan( _
    ByVal typMFG_FloorPlan As cls_MFG_FloorPlan, _
    ByVal typConnection As clsConnectionVars) _
    As Boolean
        Dim bSuccess As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_MFG_FloorPlan(typMFG_FloorPlan, typConnection)
            bSuccess = typConnection.dbcConnector.ExecSQL(sSQL)
            If bSuccess = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function

#Region "GetSQL_Insert/Update/Delete_MFG_FloorPlan"
    ''' <summary>
    ''' Builds the INSERT for every column except ID, which this statement never sets. Strings go
    ''' through Str2SQL, while Active and CreatedBy are concatenated as numbers. CreatedDate takes
    ''' the server's getdate(), LastUpdatedBy is fixed at 0 and LastUpdatedDate at NULL, so the
    ''' object's own values for those three are ignored. With Active 1 and CreatedBy 7 the tail
    ''' reads ', 1, &lt;notes&gt;, 7, getdate(), 0, NULL )'.
    ''' </summary>
    Public Shared Function GetSQL_Insert_MFG_FloorPlan( _
    ByVal typMFG_FloorPlan As cls_MFG_FloorPlan, _
    ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typMFG_FloorPlan
                sSQL = " INSERT INTO [MFG_FloorPlan] "
                sSQL += " ( "
                sSQL += "  [Code] "
                sSQL += ", [Description] "
                sSQL += ", [SecondDescription] "
                sSQL += ", [Active] "
                sSQL += ", [Notes] "
                sSQL += ", [CreatedBy] "
                sSQL += ", [CreatedDate] "
                sSQL += ", [LastUpdatedBy] "
                sSQL += ", [LastUpdatedDate] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                sSQL += "  " & typConnection.dbcConnector.Str2SQL(.Code)                     '[Code]
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Description)             '[Description]
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.SecondDescription)             '[SecondDescription]
                sSQL += ", " & .Active                                                      '[Active]
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Notes)                   '[Notes]
                sSQL += ", " & .CreatedBy                                                   '[CreatedBy]
                sSQL += ", getdate() "                                                      '[CreatedDate]
                sSQL += ", 0 "                                                              '[LastUpdatedBy]
                sSQL += ", NULL "                                                           '[LastUpdatedDate]
                sSQL += " ) "
            End With
        Catch ex As Exception
            ' On failure the returned text is replaced by a call to the LogCriticalError procedure
            ' naming this method. A caller that executes it then runs that call rather than a
            ' half-built statement.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Builds the UPDATE for the row matched by ID. CreatedBy and CreatedDate are left out so they
    ''' keep their inserted values, and LastUpdatedDate is stamped with the server's getdate(). An
    ''' object with ID 5 and LastUpdatedBy 3 yields '... [LastUpdatedBy] = 3, [LastUpdatedDate] =
    ''' getdate() WHERE [ID] = 5'.
    ''' </summary>
    Public Shared Function GetSQL_Update_MFG_FloorPlan( _
    ByVal typMFG_FloorPlan As cls_MFG_FloorPlan, _
    ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typMFG_FloorPlan
                sSQL = " UPDATE [MFG_FloorPlan] "
                sSQL += " SET "
                sSQL += "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)                     '[Code]
                sSQL += ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)             '[Description]
                sSQL += ", [SecondDescription] = " & typConnection.dbcConnector.Str2SQL(.SecondDescription)
                sSQL += ", [Active] = " & .Active                                                      '[Active]
                sSQL += ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)                   '[Notes]
                sSQL += ", [LastUpdatedBy] = " & .LastUpdatedBy                                             '[LastUpdatedBy]
                sSQL += ", [LastUpdatedDate] = getdate() "
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL += CStr(.ID)
            End With
        Catch ex As Exception
            ' Same fallback to a LogCriticalError call as in the insert builder.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Only the object's ID is used. The statement is returned, not run, so the caller must execute
    ''' it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_MFG_FloorPlan( _
    ByVal typMFG_FloorPlan As cls_MFG_FloorPlan, _
    ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [MFG_FloorPlan] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typMFG_FloorPlan.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
#End Region
    ''' <summary>
    ''' Returns the full-column SELECT whose columns Populate_MFG_FloorPlan reads by name.
    ''' sCondition is appended as-is straight after the table name, so it must start with a space
    ''' and carry its own WHERE or ORDER BY; the empty default selects every row.
    ''' </summary>
    Public Shared Function GetSQL_MFG_FloorPlan(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [Code] "
            sSQL += ", [Description] "
            sSQL += ", [SecondDescription] "
            sSQL += ", [Active] "
            sSQL += ", [Notes] "
            sSQL += ", [CreatedBy] "
            sSQL += ", [CreatedDate] "
            sSQL += ", [LastUpdatedBy] "
            sSQL += ", [LastUpdatedDate] "
            sSQL += " FROM [MFG_FloorPlan] "
            sSQL += sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Wraps the ID in a WHERE clause and hands it to the string overload; for example, ID 42 gives
    ''' ' WHERE [ID] = 42'.
    ''' </summary>
    Public Shared Function GetMFG_FloorPlan(ByVal lMFG_FloorPlanID As Long, ByVal typConnection As clsConnectionVars) As cls_MFG_FloorPlan
        Dim typMFG_FloorPlan As New cls_MFG_FloorPlan
        Try
            typMFG_FloorPlan = GetMFG_FloorPlan(" WHERE [ID] = " & lMFG_FloorPlanID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typMFG_FloorPlan
    End Function
    ''' <summary>
    ''' Runs the SELECT with the given clause and maps only row 0. When several rows match, the
    ''' first one the database returns is the one mapped.
    ''' </summary>
    Public Shared Function GetMFG_FloorPlan(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_MFG_FloorPlan
        Dim typMFG_FloorPlan As New cls_MFG_FloorPlan
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_MFG_FloorPlan(typConnection, sSearchClause)
            typMFG_FloorPlan = Populate_MFG_FloorPlan(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typMFG_FloorPlan
    End Function

#Region "IGetDetails"
    ''' <summary>
    ''' Lookup for iGetDetails. With eSearch ID it searches by lID, and with Code it searches by
    ''' sCode. On a single match it writes the row's ID, Code and Description back through the ByRef
    ''' arguments. It works through chlHandler.DatabaseObject rather than a clsConnectionVars, and
    ''' does not use sSearch1 or sSearch2.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, _
    ByVal eSearch As eSearchField, ByVal chlHandler As Handler) As Boolean Implements iGetDetails.GetDetails
        Try
            Dim sSQL As String = ""
            sSQL += " SELECT "
            sSQL += "  [MFG_FloorPlan].[ID] "
            sSQL += ", [MFG_FloorPlan].[Code] "
            sSQL += ", [MFG_FloorPlan].[Description] "
            sSQL += ", [MFG_FloorPlan].[SecondDescription] "
            sSQL += " FROM [MFG_FloorPlan] "
            Dim dtsDataset As DataSet
            If eSearch = eSearchField.ID Then
                sSQL += " WHERE [MFG_FloorPlan].[ID] = " & lID
            Else
                sSQL += " WHERE "
                Select Case eSearch
                    Case eSearchField.Code
                        sSQL += " [Code] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                End Select
            End If
            dtsDataset = chlHandler.DatabaseObject.GetDataSet(sSQL)
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                    chlHandler.DatabaseObject.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    ' More than one match makes the lookup ambiguous, so it returns False and
                    ' leaves the ByRef values as passed.
                    If dtsDataset.Tables(0).Rows.Count > 1 Then Return False
                    sCode = dtsDataset.Tables(0).Rows(0)("Code").ToString
                    sDescription = dtsDataset.Tables(0).Rows(0)("Description").ToString
                    lID = dtsDataset.Tables(0).Rows(0)("ID")
                    Return True
            End Select
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached after an exception, or after a DatasetIsEmpty result outside the three handled
        ' cases.
        Return False
    End Function
#End Region

End Class
