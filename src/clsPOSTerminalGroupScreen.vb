''' <summary>
''' Shared helpers that map the POSTerminalGroupScreen table to cls_POSTerminalGroupScreen objects
''' and back. Every method reports its own errors through typConnection.chlHandler and returns a
''' default value instead of throwing.
''' </summary>
Public Class clsPOSTerminalGroupScreen
    ''' <summary>
    ''' Populates a basic cls_POSTerminalGroupScreen and returns the object.
    ''' </summary>
    ''' <param name="dtsDataset">DataSet - the data to read from</param>
    ''' <param name="typConnection">clsConnectionVars - the connection and error handler to use</param>
    ''' <param name="iRow">Integer - the row to read</param>
    ''' <returns>cls_POSTerminalGroupScreen - the returned cls_POSTerminalGroupScreen</returns>
    Public Shared Function Populate_POSTerminalGroupScreen(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_POSTerminalGroupScreen
        Populate_POSTerminalGroupScreen = New cls_POSTerminalGroupScreen
        Try
            Dim iReturnValue As DBConnector.TrueFalseErrorType

            'Make sure it's not empty
            iReturnValue = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            ' An error from the emptiness check is reported, and the caller gets a new object with
            ' default values.
            If iReturnValue <> DBConnector.TrueFalseErrorType.Error Then
                If iReturnValue = DBConnector.TrueFalseErrorType.False Then
                    'It's not empty, so proceed
                    With dtsDataset.Tables(0).Rows(iRow)
                        Populate_POSTerminalGroupScreen.ID = CType(.Item("ID"), Long)
                        ' The POSTerminalGroupID column is stored in the POSScreenGroupID
                        ' property. The name columns must match the aliases in
                        ' GetSQL_POSTerminalGroupScreen, or the lookup throws.
                        Populate_POSTerminalGroupScreen.POSScreenGroupID = CType(.Item("POSTerminalGroupID"), Long)
                        Populate_POSTerminalGroupScreen.POSScreenGroupName = CType(.Item("POSScreenGroupName"), String)
                        Populate_POSTerminalGroupScreen.POSScreenID = CType(.Item("POSScreenID"), Long)
                        Populate_POSTerminalGroupScreen.ScreenName = CType(.Item("POSScreenName"), String)
                    End With ' Row
                End If
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Populates a List(of cls_POSTerminalGroupScreen) and returns the object.
    ''' </summary>
    ''' <returns>List(of cls_POSTerminalGroupScreen) - the returned List of POSTerminalGroupScreen</returns>
    ''' <param name="dtsDataset">DataSet - the data to read from</param>
    ''' <param name="typConnection">clsConnectionVars - the connection and error handler to use</param>
    Public Shared Function Populate_POSTerminalGroupScreens(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars) As List(Of cls_POSTerminalGroupScreen)
        ' Always returns a list, never Nothing. It is empty when there are no rows or when an
        ' error was reported.
        Populate_POSTerminalGroupScreens = New List(Of cls_POSTerminalGroupScreen)
        Try
            Dim iReturnValue As DBConnector.TrueFalseErrorType

            'Make sure it's not empty
            iReturnValue = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If iReturnValue <> DBConnector.TrueFalseErrorType.Error Then
                If iReturnValue = DBConnector.TrueFalseErrorType.False Then
                    'It's not empty, so proceed
                    For Each row As DataRow In dtsDataset.Tables(0).Rows
                        Dim typPOSTerminalGroupScreen As cls_POSTerminalGroupScreen = New cls_POSTerminalGroupScreen
                        With row
                            typPOSTerminalGroupScreen.ID = CType(.Item("ID"), Long)
                            typPOSTerminalGroupScreen.POSScreenGroupID = CType(.Item("POSTerminalGroupID"), Long)
                            typPOSTerminalGroupScreen.POSScreenGroupName = CType(.Item("POSScreenGroupName"), String)
                            typPOSTerminalGroupScreen.POSScreenID = CType(.Item("POSScreenID"), Long)
                            typPOSTerminalGroupScreen.ScreenName = CType(.Item("POSScreenName"), String)

                        End With ' Row
                        Populate_POSTerminalGroupScreens.Add(typPOSTerminalGroupScreen)
                    Next
                End If
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Updates a POSTerminalGroupScreen on the database.
    ''' </summary>
    ''' <param name="typPOSTerminalGroupScreen">cls_POSTerminalGroupScreen - the cls_POSTerminalGroupScreen for processing</param>
    ''' <param name="typConnection">clsConnectionVars - the connection and error handler to use</param>
    ''' <returns> Boolean - True or False</returns>
    Public Shared Function UpdatePOSTerminalGroupScreen(ByVal typPOSTerminalGroupScreen As cls_POSTerminalGroupScreen, ByVal typConnection As clsConnectionVars) As Boolean
        ' Nothing converts to False, so the result stays False unless both execute and commit
        ' succeed.
        UpdatePOSTerminalGroupScreen = Nothing
        Try
            Dim sSql As String = ""
            'Setup Transaction
            typConnection.dbcConnector.BeginTransaction()
            sSql = GetSQL_Update_POSTerminalGroupScreen(typPOSTerminalGroupScreen, typConnection)
            UpdatePOSTerminalGroupScreen = typConnection.dbcConnector.ExecTransaction(sSql)
            ' Commit only runs after a successful execute. A failed commit falls through to the
            ' rollback below as well.
            If UpdatePOSTerminalGroupScreen Then
                UpdatePOSTerminalGroupScreen = typConnection.dbcConnector.CommitTransaction()
            End If
            If Not UpdatePOSTerminalGroupScreen Then
                typConnection.dbcConnector.RollbackTransaction()
                ' The connector's stored exception is reported here because the failure came back
                ' as a return value, not as a thrown exception.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If
        Catch ex As Exception
            ' An exception thrown after BeginTransaction must still end the open transaction.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Inserts a POSTerminalGroupScreen to the database.
    ''' </summary>
    ''' <param name="typPOSTerminalGroupScreen">cls_POSTerminalGroupScreen - the cls_POSTerminalGroupScreen for processing</param>
    ''' <param name="typConnection">clsConnectionVars - the connection and error handler to use</param>
    ''' <returns> Boolean - True or False</returns>
    Public Shared Function InsertPOSTerminalGroupScreen(ByVal typPOSTerminalGroupScreen As cls_POSTerminalGroupScreen, ByVal typConnection As clsConnectionVars) As Boolean
        InsertPOSTerminalGroupScreen = Nothing
        Try
            Dim sSql As String = ""
            'Setup Transaction
            typConnection.dbcConnector.BeginTransaction()
            sSql = GetSQL_Insert_POSTerminalGroupScreen(typPOSTerminalGroupScreen, typConnection)
            ' The whole statement runs in one transaction, so a failure leaves no partial row.
            InsertPOSTerminalGroupScreen = typConnection.dbcConnector.ExecTransaction(sSql)
            If InsertPOSTerminalGroupScreen Then
                InsertPOSTerminalGroupScreen = typConnection.dbcConnector.CommitTransaction()
            End If
            If Not InsertPOSTerminalGroupScreen Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                ' The stored error is cleared after it has been reported.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    '''Deletes a POSTerminalGroupScreen from the database
    ''' </summary>
    ''' <param name="typPOSTerminalGroupScreen">cls_POSTerminalGroupScreen - the cls_POSTerminalGroupScreen for processing</param>
    ''' <param name="typConnection">clsConnectionVars - the connection and error handler to use</param>
    ''' <returns>Boolean - True or False</returns>
    Public Shared Function DeletePOSTerminalGroupScreen(ByVal typPOSTerminalGroupScreen As cls_POSTerminalGroupScreen, ByVal typConnection As clsConnectionVars) As Boolean
        DeletePOSTerminalGroupScreen = Nothing
        Try
            Dim sSql As String = ""
            'Setup Transaction
            typConnection.dbcConnector.BeginTransaction()
            sSql = GetSQL_Delete_POSTerminalGroupScreen(typPOSTerminalGroupScreen, typConnection)
            ' The row to delete is chosen only by typPOSTerminalGroupScreen.ID. The other fields
            ' are not used.
            DeletePOSTerminalGroupScreen = typConnection.dbcConnector.ExecTransaction(sSql)
            If DeletePOSTerminalGroupScreen Then
                DeletePOSTerminalGroupScreen = typConnection.dbcConnector.CommitTransaction()
            End If
            If Not DeletePOSTerminalGroupScreen Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Returns an INSERT SQL string.
    ''' </summary>
    ''' <returns>String - the SQL to Insert a new POSTerminalGroupScreen to the database.</returns>
    ''' <param name="typPOSTerminalGroupScreen">cls_POSTerminalGroupScreen - the cls_POSTerminalGroupScreen for processing</param>
    ''' <param name="typConnection">clsConnectionVars - the connection and error handler to use</param>
    Public Shared Function GetSQL_Insert_POSTerminalGroupScreen(ByVal typPOSTerminalGroupScreen As cls_POSTerminalGroupScreen, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Insert_POSTerminalGroupScreen = ""
        Try
            With typPOSTerminalGroupScreen
                ' ID is not in the column list, so the database supplies the new row's ID. For
                ' example, POSScreenGroupID 3 and POSScreenID 7 give: INSERT INTO
                ' [POSTerminalGroupScreen] ( [POSTerminalGroupID], [POSScreenID] ) VALUES ( 3, 7
                ' ).
                GetSQL_Insert_POSTerminalGroupScreen = " INSERT INTO [POSTerminalGroupScreen] "
                GetSQL_Insert_POSTerminalGroupScreen += " ( "
                GetSQL_Insert_POSTerminalGroupScreen += "  [POSTerminalGroupID] "
                GetSQL_Insert_POSTerminalGroupScreen += ", [POSScreenID] "
                GetSQL_Insert_POSTerminalGroupScreen += " ) "
                GetSQL_Insert_POSTerminalGroupScreen += " VALUES "
                GetSQL_Insert_POSTerminalGroupScreen += " ( "
                ' CStr of a Long needs no quoting. The values go straight into the SQL text.
                GetSQL_Insert_POSTerminalGroupScreen += "  " & CStr(.POSScreenGroupID)
                GetSQL_Insert_POSTerminalGroupScreen += ", " & CStr(.POSScreenID)
                GetSQL_Insert_POSTerminalGroupScreen += " ) "
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            ' An empty string is returned on failure so the caller gets no partial statement.
            GetSQL_Insert_POSTerminalGroupScreen = ""
        End Try
    End Function

    ''' <summary>
    ''' Returns a UPDATE SQL string.
    ''' </summary>
    ''' <returns>String - the SQL to Update an existing POSTerminalGroupScreen on the database.</returns>
    ''' <param name="typPOSTerminalGroupScreen">cls_POSTerminalGroupScreen - the cls_POSTerminalGroupScreen for processing</param>
    ''' <param name="typConnection">clsConnectionVars - the connection and error handler to use</param>
    Public Shared Function GetSQL_Update_POSTerminalGroupScreen(ByVal typPOSTerminalGroupScreen As cls_POSTerminalGroupScreen, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Update_POSTerminalGroupScreen = ""
        Try
            With typPOSTerminalGroupScreen
                GetSQL_Update_POSTerminalGroupScreen = " UPDATE" & " [POSTerminalGroupScreen] "
                GetSQL_Update_POSTerminalGroupScreen += " SET "
                ' Both link columns are overwritten together. For example, ID 12 with group 3 and
                ' screen 7 gives: UPDATE [POSTerminalGroupScreen] SET [POSTerminalGroupID] = 3,
                ' [POSScreenID] = 7 WHERE [ID] = 12.
                GetSQL_Update_POSTerminalGroupScreen += "  [POSTerminalGroupID] = " & CStr(.POSScreenGroupID)
                GetSQL_Update_POSTerminalGroupScreen += ", [POSScreenID] = " & CStr(.POSScreenID)
                GetSQL_Update_POSTerminalGroupScreen += " WHERE "
                GetSQL_Update_POSTerminalGroupScreen += " [ID] "
                GetSQL_Update_POSTerminalGroupScreen += " = "
                GetSQL_Update_POSTerminalGroupScreen += CStr(.ID)

            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            GetSQL_Update_POSTerminalGroupScreen = ""
        End Try
    End Function

    ''' <summary>
    ''' Returns a DELETE SQL string.
    ''' </summary>
    ''' <returns>String - the SQL to Delete an existing POSTerminalGroupScreen on the database.</returns>
    ''' <param name="typPOSTerminalGroupScreen">cls_POSTerminalGroupScreen - the cls_POSTerminalGroupScreen for processing</param>
    ''' <param name="typConnection">clsConnectionVars - the connection and error handler to use</param>
    Public Shared Function GetSQL_Delete_POSTerminalGroupScreen(ByVal typPOSTerminalGroupScreen As cls_POSTerminalGroupScreen, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Delete_POSTerminalGroupScreen = ""
        Try
            ' T-SQL allows DELETE without FROM. For example, ID 12 gives: DELETE
            ' [POSTerminalGroupScreen] WHERE [ID] = 12.
            GetSQL_Delete_POSTerminalGroupScreen = " DELETE" & " [POSTerminalGroupScreen] "
            GetSQL_Delete_POSTerminalGroupScreen += " WHERE "
            GetSQL_Delete_POSTerminalGroupScreen += " [ID] = " & typPOSTerminalGroupScreen.ID

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            GetSQL_Delete_POSTerminalGroupScreen = ""
        End Try
    End Function

    ''' <summary>
    ''' Creates a SQL statement based on passed parameters
    ''' </summary>
    ''' <param name="typConnection">clsConnectionVars - the connection and error handler to use</param>
    ''' <param name="sCondition">String - Formatted WHERE clause that defines the search</param>
    ''' <returns>String - the Constructed SQL Script</returns>
    Public Shared Function GetSQL_POSTerminalGroupScreen(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        GetSQL_POSTerminalGroupScreen = ""
        Try
            GetSQL_POSTerminalGroupScreen = " SELECT "
            GetSQL_POSTerminalGroupScreen += "  [ptgs].[ID] "
            GetSQL_POSTerminalGroupScreen += ", [ptgs].[POSTerminalGroupID] "
            ' The aliases POSScreenGroupName and POSScreenName are the column names the Populate
            ' functions read.
            GetSQL_POSTerminalGroupScreen += ", [ptg].Name AS [POSScreenGroupName] "
            GetSQL_POSTerminalGroupScreen += ", [ptgs].[POSScreenID] "
            GetSQL_POSTerminalGroupScreen += ", [ps].Name AS [POSScreenName] "
            GetSQL_POSTerminalGroupScreen += " FROM [POSTerminalGroupScreen] [ptgs] "
            ' With INNER JOINs, a link whose terminal group or screen row is missing is not
            ' returned.
            GetSQL_POSTerminalGroupScreen += " INNER JOIN [POSTerminalGroup] [ptg] ON [ptg].[ID] = [ptgs].[POSTerminalGroupID] "
            GetSQL_POSTerminalGroupScreen += " INNER JOIN [POSScreen] [ps] ON [ps].[ID] = [ptgs].[POSScreenID] "
            ' sCondition is placed between the joins and ORDER BY. It must start with WHERE and
            ' use the aliases ptgs, ptg and ps. An empty value returns every link.
            GetSQL_POSTerminalGroupScreen += sCondition
            ' This order decides which row the single-object lookup reads first when several rows
            ' match.
            GetSQL_POSTerminalGroupScreen += " ORDER BY [ptgs].[POSTerminalGroupID] "
            GetSQL_POSTerminalGroupScreen += ", [ptgs].[POSScreenID] "
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            GetSQL_POSTerminalGroupScreen = ""
        End Try
    End Function

    ''' <summary>
    ''' Gets a POSTerminalGroupScreen based on the lPOSTerminalGroupScreenID passed.
    ''' </summary>
    ''' <param name="lPOSTerminalGroupScreenID">Long - the POSTerminalGroupScreenID to retrieve</param>
    ''' <param name="typConnection">clsConnectionVars - the connection and error handler to use</param>
    ''' <returns>cls_POSTerminalGroupScreen - the relevant cls_POSTerminalGroupScreen</returns>
    Public Shared Function GetPOSTerminalGroupScreen(ByVal lPOSTerminalGroupScreenID As Long, ByVal typConnection As clsConnectionVars) As cls_POSTerminalGroupScreen
        GetPOSTerminalGroupScreen = New cls_POSTerminalGroupScreen
        Try
            ' The String argument picks the search-clause overload. When no row has this ID, a new
            ' object with default values is returned.
            GetPOSTerminalGroupScreen = GetPOSTerminalGroupScreen(" WHERE [ptgs].[ID] = " & CStr(lPOSTerminalGroupScreenID), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Gets a POSTerminalGroupScreen based on the sSearchClause passed.
    ''' </summary>
    ''' <param name="sSearchClause">String - formatted WHERE clause to refine the search</param>
    ''' <param name="typConnection">clsConnectionVars - the connection and error handler to use</param>
    ''' <returns>cls_POSTerminalGroupScreen - the relevant POSTerminalGroupScreen</returns>
    Public Shared Function GetPOSTerminalGroupScreen(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_POSTerminalGroupScreen
        GetPOSTerminalGroupScreen = New cls_POSTerminalGroupScreen
        Try
            Dim sSql As String = ""

            sSql = GetSQL_POSTerminalGroupScreen(typConnection, sSearchClause)
            ' Only row 0 is read. If the clause matches several links, the first by group and then
            ' by screen wins and the rest are ignored.
            GetPOSTerminalGroupScreen = Populate_POSTerminalGroupScreen(typConnection.dbcConnector.GetDataSet(sSql), typConnection, 0)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Gets a list of POSTerminalGroupScreens based on the sSearchClause passed.
    ''' </summary>
    ''' <param name="sSearchClause">String - formatted WHERE clause to refine the search</param>
    ''' <param name="typConnection">clsConnectionVars - the connection and error handler to use</param>
    ''' <returns>List(of cls_POSTerminalGroupScreen) - the relevant POSTerminalGroupScreens</returns>
    Public Shared Function GetPOSTerminalGroupScreens(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As List(Of cls_POSTerminalGroupScreen)
        GetPOSTerminalGroupScreens = New List(Of cls_POSTerminalGroupScreen)
        Try
            Dim sSql As String = ""

            sSql = GetSQL_POSTerminalGroupScreen(typConnection, sSearchClause)
            ' Returns an empty list when nothing matches or when an error was reported.
            GetPOSTerminalGroupScreens = Populate_POSTerminalGroupScreens(typConnection.dbcConnector.GetDataSet(sSql), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

End Class
