Imports CentralHandlerLibrary
Imports AdvancedTextBox
Imports DBConnector

''' <summary>
''' Builds the commands and does the loads for the PurchaseOrderInstruction table. It also serves as
''' the lookup source for search boxes through iGetDetails. Each failure is reported through the
''' connection's handler and ends in a default result, not an exception to the caller.
''' </summary>
Public Class clsPurchaseOrderInstruction

    Implements iGetDetails

    ''' <summary>
    ''' 'This function assigns values to the PurchaseOrderInstruction structure/class.
    ''' </summary>
    ''' <param name="dtsDataset">Holds data fetched from database.</param>
    ''' <param name="typConnection">Holds details for connection to database, user, etc.</param>
    ''' <param name="lRow">Holds zero based position of row in dataset (from where to populate).</param>
    ''' <returns>Populated instance of PurchaseOrderInstruction.</returns>

    Public Shared Function Populate_PurchaseOrderInstruction(ByVal dtsDataset As DataSet,
                                        ByVal typConnection As clsConnectionVars,
                                        Optional ByVal lRow As Long = 0) As DBStructure.cls_PurchaseOrderInstruction

        ' Created before the Try so the caller always gets an object, never Nothing, whatever
        ' happens below.
        Dim typPurchaseOrderInstruction As New DBStructure.cls_PurchaseOrderInstruction

        Try
            'Validate the dataset.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                ' An empty dataset (IsTrue) matches no case. The new, unpopulated object is
                ' returned without any error being reported.
                Case DBConnector.TrueFalseErrorType.False
                    ' Only row lRow is read. A row number past the end, or a null in any column
                    ' read without an IsDBNull check, raises an exception. The Catch handles it,
                    ' and the object comes back holding only the fields assigned before the
                    ' failure.
                    With dtsDataset.Tables(0).Rows(lRow)
                        'The field [ID] has not been checked.
                        typPurchaseOrderInstruction.ID = .Item("ID")
                        'The fieldCode has not been checked.
                        If IsDBNull(.Item("Code")) = False Then typPurchaseOrderInstruction.Code = .Item("Code").ToString
                        'The fieldDescription has not been checked.
                        If IsDBNull(.Item("Description")) = False Then typPurchaseOrderInstruction.Description = .Item("Description").ToString
                        typPurchaseOrderInstruction.Sorting = .Item("Sorting")
                        typPurchaseOrderInstruction.IsDefault = .Item("IsDefault")
                        typPurchaseOrderInstruction.IsAutoPrint = .Item("IsAutoPrint")
                        typPurchaseOrderInstruction.WarehouseID = .Item("WarehouseID")
                        typPurchaseOrderInstruction.PrintPosition = .Item("PrintPosition")
                        typPurchaseOrderInstruction.Active = .Item("Active")
                        typPurchaseOrderInstruction.CreatedBy = .Item("CreatedBy")
                        If IsDBNull(.Item("CreateDate")) = False Then typPurchaseOrderInstruction.CreateDate = .Item("CreateDate")
                        If IsDBNull(.Item("Instruction")) = False Then typPurchaseOrderInstruction.Instruction = .Item("Instruction").ToString
                        If IsDBNull(.Item("UpdatedBy")) = False Then typPurchaseOrderInstruction.UpdatedBy = .Item("UpdatedBy")
                        If IsDBNull(.Item("LastUpdated")) = False Then typPurchaseOrderInstruction.LastUpdated = .Item("LastUpdated")
                    End With
                Case DBConnector.TrueFalseErrorType.Error
                    'Handle the error.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            'Handle the exception.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        'All done.
        Return typPurchaseOrderInstruction

    End Function

    ''' <summary>
    ''' This function updates an existing row in the PurchaseOrderInstruction table.
    ''' </summary>
    ''' <param name="typPurchaseOrderInstruction">Details of the row to be updated are in this variable.</param>
    ''' <param name="typConnection">Holds details for connection to database, user, etc.</param>
    ''' <returns>True if transaction is successful, false otherwise.</returns>

    Public Shared Function UpdatePurchaseOrderInstruction(ByVal typPurchaseOrderInstruction As DBStructure.cls_PurchaseOrderInstruction,
                                    ByVal typConnection As clsConnectionVars) As Boolean

        ' Stays False unless ExecSQL reports success, including when an exception is caught.
        Dim bRes As Boolean = False
        Try
            'Init variables.
            Dim sSQL As String = ""
            'Get SQL to update clsInstruction.
            sSQL = GetSQL_Update_PurchaseOrderInstruction(typPurchaseOrderInstruction, typConnection)
            'Update clsInstruction.
            bRes = typConnection.dbcConnector.ExecSQL(sSQL)
            'Check if the operation completed successfully.
            If bRes = False Then
                'There was an error updating the table. Handle error message.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            'Handle the exception.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        'All done.
        Return bRes

    End Function

    ''' <summary>
    ''' This function adds a new row to the PurchaseOrderInstruction table.
    ''' </summary>
    ''' <param name="typPurchaseOrderInstruction">PurchaseOrderInstruction object holding details to be inserted into a new row in this table.</param>
    ''' <param name="typConnection">Connection object holding connection details to database.</param>
    ''' <returns>True if transaction is successful, false otherwise.</returns>

    Public Shared Function InsertPurchaseOrderInstruction(ByVal typPurchaseOrderInstruction As DBStructure.cls_PurchaseOrderInstruction,
                                                    ByVal typConnection As clsConnectionVars) As Boolean

        ' Stays False unless ExecSQL reports success, including when an exception is caught.
        Dim bRes As Boolean = False
        Try
            'Init variables.
            Dim sSQL As String = ""
            'Get SQL to insert into clsInstruction.
            sSQL = GetSQL_Insert_PurchaseOrderInstruction(typPurchaseOrderInstruction, typConnection)
            'Insert into clsInstruction.
            bRes = typConnection.dbcConnector.ExecSQL(sSQL)
            ' ExecSQL signals failure with False. The details are read back from the connector's
            ' last error.
            If bRes = False Then
                '********The insert failed. Handle the error or do whatever is required.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            'Handle the exception.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        'All done.
        Return bRes

    End Function

    ''' <summary>
    ''' This function populates the SQL command for inserting a new row in the PurchaseOrderInstruction table.
    ''' </summary>
    ''' <param name="typPurchaseOrderInstruction">Instance of a clsInstruction object.</param>
    ''' <param name="typConnection">Used to set all variables for connection to a database.</param>
    ''' <returns>SQL statement.</returns>

    Public Shared Function GetSQL_Insert_PurchaseOrderInstruction(ByVal typPurchaseOrderInstruction As DBStructure.cls_PurchaseOrderInstruction,
                                                        ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Try
            With typPurchaseOrderInstruction
                'Populate the command.
                sSQL = " INSERT INTO [PurchaseOrderInstruction] "
                sSQL &= " ( "
                sSQL &= "  [Code] "
                sSQL &= ", [Description] "
                sSQL &= ", [Sorting] "
                sSQL &= ", [IsDefault] "
                sSQL &= ", [IsAutoPrint] "
                sSQL &= ", [WarehouseID] "
                sSQL &= ", [PrintPosition] "
                sSQL &= ", [Active] "
                sSQL &= ", [CreatedBy] "
                sSQL &= ", [CreateDate] "
                sSQL &= ", [Instruction] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= ", " & .Sorting
                sSQL &= ", " & .IsDefault
                sSQL &= ", " & .IsAutoPrint
                sSQL &= ", " & .WarehouseID
                sSQL &= ", " & .PrintPosition
                sSQL &= ", " & .Active
                sSQL &= ", " & .CreatedBy
                ' CreateDate comes from the server clock, so any CreateDate set on the object is
                ' ignored on insert. UpdatedBy and LastUpdated are left out here and are only
                ' written by the update.
                sSQL &= ", GETDATE()"
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Instruction)
                sSQL &= " ) "
            End With
        Catch ex As Exception
            'Handle the exception.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        'All done.
        Return sSQL

    End Function

    ''' <summary>
    ''' This function populates the SQL command for updating row in the PurchaseOrderInstruction table.
    ''' </summary>
    ''' <param name="typPurchaseOrderInstruction">Instance of a clsInstruction object.</param>
    ''' <param name="typConnection">Used to set all variables for connection to a database.</param>
    ''' <returns>SQL statement.</returns>

    Public Shared Function GetSQL_Update_PurchaseOrderInstruction(ByVal typPurchaseOrderInstruction As DBStructure.cls_PurchaseOrderInstruction,
                                                    ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Try
            With typPurchaseOrderInstruction
                'Populate the command.
                sSQL = " UPDATE [PurchaseOrderInstruction] "
                sSQL &= " SET "
                sSQL &= "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= ", [Sorting] = " & .Sorting
                sSQL &= ", [IsDefault] = " & .IsDefault
                sSQL &= ", [IsAutoPrint] = " & .IsAutoPrint
                sSQL &= ", [WarehouseID] = " & .WarehouseID
                sSQL &= ", [PrintPosition] = " & .PrintPosition
                sSQL &= ", [Active] = " & .Active
                sSQL &= ", [Instruction] = " & typConnection.dbcConnector.Str2SQL(.Instruction)
                sSQL &= ", [UpdatedBy] = " & .UpdatedBy
                ' LastUpdated is taken from the object, not the server clock, so the caller must
                ' set it before the update. CreatedBy and CreateDate are not in this SET list, so
                ' the creation details survive every update.
                sSQL &= ", [LastUpdated] = " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With
        Catch ex As Exception
            'Handle the exception.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        'All done.
        Return sSQL

    End Function

    ''' <summary>
    ''' This function populates the SQL command for deleting a row from the PurchaseOrderInstruction table.
    ''' </summary>
    ''' <param name="typPurchaseOrderInstruction">Instance of a clsInstruction object.</param>
    ''' <param name="typConnection">Used to set all variables for connection to a database.</param>
    ''' <returns>SQL statement.</returns>

    Public Shared Function GetSQL_Delete_PurchaseOrderInstruction(ByVal typPurchaseOrderInstruction As DBStructure.cls_PurchaseOrderInstruction,
                                                    ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Try
            'Populate the command.
            sSQL = " DELETE [PurchaseOrderInstruction] "
            sSQL &= " WHERE "
            ' T-SQL accepts DELETE without FROM. Only the row with this ID is targeted.
            sSQL &= " [ID] = " & typPurchaseOrderInstruction.ID
        Catch ex As Exception
            'Handle the exception.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        'All done.
        Return sSQL

    End Function

    ''' <summary>
    ''' This function populates the SQL command for selecting rows from the PurchaseOrderInstruction table.
    ''' </summary>
    ''' <param name="typConnection">Used to set all variables for connection to a database.</param>
    ''' <param name="sCondition">Condition to use in the where statement.</param>
    ''' <returns>SQL statement.</returns>

    Public Shared Function GetSQL_PurchaseOrderInstruction(ByVal typConnection As clsConnectionVars,
                                                Optional ByVal sCondition As String = "") As String

        Dim sSQL As String = ""
        Try
            'Populate the command.
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [Code] "
            sSQL &= ", [Description] "
            sSQL &= ", [Sorting] "
            sSQL &= ", [IsDefault] "
            sSQL &= ", [IsAutoPrint] "
            sSQL &= ", [WarehouseID] "
            sSQL &= ", [PrintPosition] "
            sSQL &= ", [Active] "
            sSQL &= ", [CreatedBy] "
            sSQL &= ", [CreateDate] "
            sSQL &= ", [Instruction] "
            sSQL &= ", [UpdatedBy] "
            sSQL &= ", [LastUpdated] "
            sSQL &= " FROM [PurchaseOrderInstruction] "
            ' The condition is appended directly after the table name. It must begin with a space
            ' and its own WHERE and/or ORDER BY. An empty condition returns every row.
            sSQL &= sCondition

        Catch ex As Exception
            'Handle the exception.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        'All done.
        Return sSQL

    End Function

    ''' <summary>
    ''' This function returns info from PurchaseOrderInstruction table for clsInstruction with the matching ID.
    ''' </summary>
    ''' <param name="lPurchaseOrderInstructionID">ID of the clsInstruction to retrieve.</param>
    ''' <param name="typConnection">Used for connection to a database.</param>
    ''' <returns>clsInstruction object with the retrieved info.</returns>

    Public Shared Function GetPurchaseOrderInstruction(ByVal lPurchaseOrderInstructionID As Long,
                                                ByVal typConnection As clsConnectionVars
                                                ) As DBStructure.cls_PurchaseOrderInstruction

        Dim typPurchaseOrderInstruction As New DBStructure.cls_PurchaseOrderInstruction
        Try
            ' Only the first returned row is used. The ORDER BY keeps the choice the same as in
            ' the other lookups when a filter matches several rows.
            typPurchaseOrderInstruction = GetPurchaseOrderInstruction(" WHERE [ID] = " & lPurchaseOrderInstructionID & " ORDER BY [Sorting]", typConnection)
        Catch ex As Exception
            'Handle the exception.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        'All done.
        Return typPurchaseOrderInstruction

    End Function

    ''' <summary>
    ''' This function returns info from PurchaseOrderInstruction table for the first clsInstruction that matches the search clause.
    ''' </summary>
    ''' <param name="sSearchClause">Condition used to retrieve info with.</param>
    ''' <param name="typConnection">Used for connection to a database.</param>
    ''' <returns>clsInstruction object with the retrieved info.</returns>

    Public Shared Function GetPurchaseOrderInstruction(ByVal sSearchClause As String,
                                               ByVal typConnection As clsConnectionVars
                                               ) As DBStructure.cls_PurchaseOrderInstruction

        ' When no row matches or an error occurs, this fresh instance is what comes back.
        Dim typPurchaseOrderInstruction As New DBStructure.cls_PurchaseOrderInstruction
        Try
            'Init variables.
            Dim sSelectSQL As String = ""
            'Get SQL to select clsInstruction table.
            sSelectSQL = GetSQL_PurchaseOrderInstruction(typConnection, sSearchClause)
            'Get info.
            typPurchaseOrderInstruction = Populate_PurchaseOrderInstruction(typConnection.dbcConnector.GetDataSet(sSelectSQL), typConnection)
        Catch ex As Exception
            'Handle the exception.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        'All done.
        Return typPurchaseOrderInstruction

    End Function

    ''' <summary>
    ''' True when a row other than lExceptID already uses sCode. An exception is reported and gives
    ''' False.
    ''' </summary>
    Public Shared Function IsExist_Instruction(sCode As String, typConnection As clsConnectionVars, Optional lExceptID As Long = 0) As Boolean
        Dim bIsExist As Boolean = False

        Try
            ' Leaving out lExceptID lets a row being edited keep its own code without counting as
            ' a duplicate. With the default of 0, every row is checked. When nothing matches, the
            ' result is a fresh unpopulated object, so this test relies on its ID not being above
            ' zero.
            Dim lInstructionID As Long = GetPurchaseOrderInstruction(" WHERE [Code] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID & " ORDER BY [Sorting]", typConnection).ID

            If lInstructionID > 0 Then
                bIsExist = True
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bIsExist
    End Function

    ''' <summary>
    ''' This function returns all details from DB about PurchaseOrderInstruction.
    ''' </summary>
    ''' <param name="typConnection">Used to set all variables for connection to a database.</param>
    ''' <param name="sWhere">Where statement to filter table content.</param>
    ''' <returns>DataSet.</returns>

    Public Shared Function GetInstructionDetails(ByVal typConnection As clsConnectionVars,
                                                   Optional sWhere As String = ""
                                                ) As DataSet

        ' Returned as is, with no tables, if building the command or reading the data throws.
        Dim dtsDataset As New DataSet
        Try
            Dim sSQL =
                GetSQL_PurchaseOrderInstruction(
                    typConnection,
                    sWhere)
            dtsDataset =
                typConnection.dbcConnector.GetDataSet(sSQL)
            ' Only a failed read is reported. An empty result is returned as an empty dataset for
            ' the caller to check.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = DBConnector.TrueFalseErrorType.Error Then
                'Could not get the dataset. Decide what to do.
                'Handle the error message.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            'Handle the exception.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        'All done.
        Return dtsDataset

    End Function

    ''' <summary>
    ''' Looks an instruction up by the field chosen in eSearch and fills in all three of ID, code
    ''' and description. This works through chlHandler's database object rather than a connection
    ''' set.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, sSearch1 As String, sSearch2 As String, eSearch As eSearchField, chlHandler As Handler) As Boolean Implements iGetDetails.GetDetails

        Try
            Dim sSQL As String = ""
            If eSearch = eSearchField.ID Then
                ' The ID search has no TOP 2. It still goes through the same more-than-one-row
                ' check below.
                sSQL = " SELECT * FROM [dbo].[PurchaseOrderInstruction] WHERE [ID] = " & lID
            Else
                Select Case eSearch
                    Case eSearchField.Code
                        sSQL = " SELECT TOP 2 * FROM [dbo].[PurchaseOrderInstruction] WHERE [Code] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case eSearchField.Description
                        sSQL = " SELECT TOP 2 * FROM [dbo].[PurchaseOrderInstruction] WHERE [Description] = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                    Case Else
                        ' With no filter, up to two rows are read, so the lookup succeeds only
                        ' when the table holds exactly one row.
                        sSQL = " SELECT TOP 2 * FROM [dbo].[PurchaseOrderInstruction] "
                End Select
            End If

            Dim dtsDataset As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)

            ' Every outcome returns inside this Select. The final Return False is reached only
            ' after an exception.
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.True
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    ' TOP 2 in the code and description searches exists for this check. A second
                    ' row means the value is ambiguous, so nothing is filled in and False is
                    ' returned instead of picking one match.
                    If dtsDataset.Tables(0).Rows.Count > 1 Then Return False

                    ' Code, Description and ID are written back through the ByRef parameters only
                    ' on a single match. A null Code or Description throws here and ends in the
                    ' Catch, which returns False with the parameters partly updated.
                    sCode = dtsDataset.Tables(0).Rows(0).Item("Code")
                    sDescription = dtsDataset.Tables(0).Rows(0).Item("Description")
                    lID = dtsDataset.Tables(0).Rows(0).Item("ID")
                    Return True
            End Select
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False
    End Function

End Class
