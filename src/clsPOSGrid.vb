''' <summary>
''' Loads rows of the POSGrid table into cls_POSGrid objects and writes them back with SQL text
''' built here and run on the connection's DBConnector. Reads go from GetPOSGrid or GetPOSGrids
''' through GetSQL_POSGrid, which splices in a caller's condition, then GetDataSet, then
''' Populate_POSGrid or Populate_POSGrids. Writes open a transaction on the shared connector, run
''' the generated statement, handle the grid's linked attributes, click functions and data bindings,
''' and commit only when the main statement succeeded, otherwise rolling back. Each method catches
''' exceptions and passes them to the connection's error handler, then returns a default object, a
''' list, an empty string or False. ReferenceTypeID is never read from a row; it comes from the
''' POS_Grid entry of the POS_ATTRIBUTE_REFERENCE parameter.
''' </summary>
Public Class clsPOSGrid



#Region "Get Functions"

    ''' <summary>
    ''' Fills one object from row iRow of the first table only. An empty dataset returns a new
    ''' cls_POSGrid with default values. An out-of-range iRow throws before any field is set, so the
    ''' Catch reports it and the untouched object is returned.
    ''' </summary>
    Public Shared Function Populate_POSGrid(dtsDataset As DataSet, typConnection As clsConnectionVars, Optional iRow As Integer = 0) As cls_POSGrid
        Dim newPOSGrid As New cls_POSGrid
        Dim dtrDatarow As DataRow

        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.False
                    dtrDatarow = dtsDataset.Tables(0).Rows(iRow)
                    With newPOSGrid
                        ' ID and POSGroupID are assigned without ToString, so a DBNull in either
                        ' column throws, and the object comes back only partly filled.
                        .ID = dtrDatarow.Item("ID")
                        .POSGroupID = dtrDatarow.Item("POSGroupID")
                        ' A null SQLStatementName becomes an empty string, as in the list
                        ' loader.
                        .SQLStatementName = dtrDatarow.Item("SQLStatementName").ToString
                        .Name = dtrDatarow.Item("Name").ToString
                        .Description = dtrDatarow.Item("Description").ToString
                        ' The same parameter lookup serves every grid; this value is the
                        ' ReferenceTypeID that the insert, update and delete paths pass along with
                        ' the grid ID to identify its linked records.
                        .ReferenceTypeID = clsParamVar.GetClass(typConnection, "POS_ATTRIBUTE_REFERENCE", ManageParameters.ReturnTypes.NumField1, ePOSAttributeReference.POS_Grid, False).ID
                    End With
                    dtrDatarow = Nothing
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return newPOSGrid
    End Function


    ''' <summary>
    ''' Builds one object per row of the first table, in row order; an empty dataset gives an empty
    ''' list. If a row throws, the list keeps the rows added before it.
    ''' </summary>
    Public Shared Function Populate_POSGrids(dtsDataset As DataSet, typConnection As clsConnectionVars) As List(Of cls_POSGrid)
        Dim lstPOSGridList As List(Of cls_POSGrid)
        Dim dtrDatarow As DataRow

        lstPOSGridList = New List(Of cls_POSGrid)

        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.False
                    For Each dtrDatarow In dtsDataset.Tables(0).Rows
                        ' Uses the constructor that takes the connection, unlike the single-row
                        ' loader; the ID set in the initializer is assigned again below with the
                        ' same value.
                        Dim newPOSGrid As New cls_POSGrid(typConnection) With {.ID = dtrDatarow.Item("ID")}
                        With newPOSGrid
                            .ID = dtrDatarow.Item("ID")
                            .POSGroupID = dtrDatarow.Item("POSGroupID")
                            .SQLStatementName = dtrDatarow.Item("SQLStatementName").ToString
                            .Name = dtrDatarow.Item("Name").ToString
                            .Description = dtrDatarow.Item("Description").ToString
                            ' This lookup runs once per row.
                            .ReferenceTypeID = clsParamVar.GetClass(typConnection, "POS_ATTRIBUTE_REFERENCE", ManageParameters.ReturnTypes.NumField1, ePOSAttributeReference.POS_Grid, False).ID
                            ' Added only after every field is set, so a row that throws part way
                            ' is left out of the list.
                            lstPOSGridList.Add(newPOSGrid)
                        End With
                    Next
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstPOSGridList

    End Function

#End Region

#Region "Set Functions"

    ''' <summary>
    ''' Runs the UPDATE and saves the click function and data binding lists under the grid's ID and
    ''' ReferenceTypeID, all after BeginTransaction. ReferenceTypeID must already be set on the
    ''' object, as the loaders do. AttributeList is not written here.
    ''' </summary>
    Public Shared Function UpdatePOSGrid(typPOSGrid As cls_POSGrid, typConnection As clsConnectionVars) As Boolean
        Dim bolReturnValue As Boolean = False
        Dim sSQL As String
        Try

            sSQL = ""

            'Gets the SQL query.
            typConnection.dbcConnector.BeginTransaction()


            sSQL = GetSQL_Update_POSGrid(typPOSGrid, typConnection)
            bolReturnValue = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' Called whether or not the UPDATE succeeded; neither save call changes
            ' bolReturnValue.
            clsPOSClickFunction.SavePOSClickFunctions(typPOSGrid.ID, typPOSGrid.ReferenceTypeID, typConnection, typPOSGrid.ClickFunctionList)
            'Inserting the databinding list
            clsPOSDataBinding.SavePOSDataBindings(typPOSGrid.ID, typPOSGrid.ReferenceTypeID, typConnection, typPOSGrid.DataBindingList)
            If bolReturnValue = True Then
                bolReturnValue = typConnection.dbcConnector.CommitTransaction
            End If
            ' False here covers both a failed UPDATE and a failed commit; either way the
            ' transaction is rolled back and the connector's stored exception is reported.
            If bolReturnValue = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bolReturnValue
    End Function


    ''' <summary>
    ''' Inserts the grid row, reads its new key, then inserts each attribute, click function and
    ''' data binding stamped with that key and the grid's ReferenceTypeID, committing only if the
    ''' main INSERT succeeded.
    ''' </summary>
    Public Shared Function InsertPOSGrid(typPOSGrid As cls_POSGrid, typConnection As clsConnectionVars) As Boolean
        Dim bolReturnValue As Boolean = False
        Dim sSQL As String
        Try
            sSQL = ""
            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Insert_POSGrid(typPOSGrid, typConnection)
            bolReturnValue = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' Read straight after the INSERT on the same connector, and written into the caller's
            ' object before the commit check, so the object keeps this ID even when the
            ' transaction is rolled back.
            typPOSGrid.ID = typConnection.dbcConnector.Identity()
            ' A new object may not carry ReferenceTypeID yet, so it is looked up here before the
            ' children are stamped.
            typPOSGrid.ReferenceTypeID = clsParamVar.GetClass(typConnection, "POS_ATTRIBUTE_REFERENCE", ManageParameters.ReturnTypes.NumField1, ePOSAttributeReference.POS_Grid, False).ID
            ' Each child is stamped before its insert call, which takes it as its argument; for a
            ' new grid ID of 42, every attribute gets ReferenceID 42.
            For Each oPOSAttribute As cls_POSAttribute In typPOSGrid.AttributeList
                oPOSAttribute.ReferenceID = typPOSGrid.ID
                oPOSAttribute.ReferenceTypeID = typPOSGrid.ReferenceTypeID
                clsPOSAttribute.InsertPOSAttribute(oPOSAttribute, typConnection)
            Next
            For Each oPOSClickFunction As cls_POSClickFunction In typPOSGrid.ClickFunctionList
                oPOSClickFunction.ReferenceID = typPOSGrid.ID
                oPOSClickFunction.ReferenceTypeID = typPOSGrid.ReferenceTypeID
                clsPOSClickFunction.InsertPOSClickFunction(oPOSClickFunction, typConnection)
            Next
            For Each oPOSDataBinding As cls_POSDataBinding In typPOSGrid.DataBindingList
                oPOSDataBinding.ReferenceID = typPOSGrid.ID
                oPOSDataBinding.ReferenceTypeID = typPOSGrid.ReferenceTypeID
                clsPOSDataBinding.InsertPOSDataBinding(oPOSDataBinding, typConnection)
            Next
            ' Success depends only on the main INSERT and the commit; results of the child inserts
            ' are not checked.
            If bolReturnValue Then
                bolReturnValue = typConnection.dbcConnector.CommitTransaction
            End If
            If bolReturnValue = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' The stored exception is cleared once reported, so a later error report does not
                ' show it again.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bolReturnValue
    End Function


    ''' <summary>
    ''' Does not remove the POSGrid row: it sets POSGroupID to 0 and runs the UPDATE, then removes
    ''' the grid's data binding and click function links. GetSQL_Delete_POSGrid is not called.
    ''' </summary>
    Public Shared Function DeletePOSGrid(typPOSGrid As cls_POSGrid, typConnection As clsConnectionVars) As Boolean
        Dim bolReturnValue As Boolean = False
        Dim sSQL As String

        Try

            sSQL = ""

            'Gets the SQL query.
            typConnection.dbcConnector.BeginTransaction()

            ' Changes the caller's object; after a rollback it still holds POSGroupID 0.
            typPOSGrid.POSGroupID = 0
            sSQL = GetSQL_Update_POSGrid(typPOSGrid, typConnection)
            bolReturnValue = typConnection.dbcConnector.ExecTransaction(sSQL)

            clsPOSDataBinding.RemovePOSDataBindingLinksForControl(typPOSGrid.ID, typPOSGrid.ReferenceTypeID, typConnection)
            clsPOSClickFunction.RemovePOSClickFunctionsLinksForControl(typPOSGrid.ID, typPOSGrid.ReferenceTypeID, typConnection)

            If bolReturnValue = True Then
                bolReturnValue = typConnection.dbcConnector.CommitTransaction
            End If
            If bolReturnValue = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bolReturnValue
    End Function

#End Region

#Region "SQL Functions"

    ''' <summary>
    ''' ID is left out so the database assigns it and InsertPOSGrid reads it back with Identity.
    ''' Text fields pass through Str2SQL; POSGroupID is concatenated as a number, so a value of 3
    ''' gives "VALUES (   3, ...".
    ''' </summary>
    Public Shared Function GetSQL_Insert_POSGrid(typPOSGrid As cls_POSGrid, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Dim typReference As cls_POSGrid
        Try
            typReference = typPOSGrid
            sSQL = " INSERT INTO [POSGrid] "
            sSQL += " ( "
            sSQL += "  [POSGroupID] "
            sSQL += ", [Name] "
            sSQL += ", [Description] "
            sSQL += ", [SQLStatementName] "
            sSQL += " ) "
            sSQL += " VALUES "
            sSQL += " ( "
            sSQL += "  " & typReference.POSGroupID
            sSQL += ", " & typConnection.dbcConnector.Str2SQL(typReference.Name)
            sSQL += ", " & typConnection.dbcConnector.Str2SQL(typReference.Description)
            sSQL += ", " & typConnection.dbcConnector.Str2SQL(typReference.SQLStatementName)
            sSQL += " ) "
            ' typReference is only a second reference to typPOSGrid; clearing it leaves the
            ' caller's object as it was.
            typReference = Nothing
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            sSQL = ""
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Rewrites all four editable columns for the row with the object's ID; for ID 7 the text ends
    ''' with " WHERE  [ID]  = 7". On failure it returns an empty string, which the callers still
    ''' pass to ExecTransaction.
    ''' </summary>
    Public Shared Function GetSQL_Update_POSGrid(typPOSGrid As cls_POSGrid, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Dim typReference As cls_POSGrid
        Try
            typReference = typPOSGrid
            sSQL = " UPDATE [POSGrid] "
            sSQL += " SET "
            sSQL += "  [POSGroupID] = " & typReference.POSGroupID
            sSQL += ", [Name] = " & typConnection.dbcConnector.Str2SQL(typReference.Name)
            sSQL += ", [Description] = " & typConnection.dbcConnector.Str2SQL(typReference.Description)
            sSQL += ", [SQLStatementName] = " & typConnection.dbcConnector.Str2SQL(typReference.SQLStatementName)
            sSQL += " WHERE "
            sSQL += " [ID] "
            sSQL += " = "
            sSQL += CStr(typReference.ID)
            typReference = Nothing
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            sSQL = ""
        End Try
        Return sSQL
    End Function


    ''' <summary>
    ''' Builds a DELETE by ID; nothing in this class calls it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_POSGrid(typPOSGrid As cls_POSGrid, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [POSGrid] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typPOSGrid.ID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            sSQL = ""
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' sCondition is inserted verbatim between FROM and GROUP BY, so it must be empty or a WHERE
    ''' clause with a leading space, such as " WHERE [ID] = 5". Grouping by every selected column
    ''' only merges identical rows.
    ''' </summary>
    Public Shared Function GetSQL_POSGrid(typConnection As clsConnectionVars, Optional sCondition As String = "") As String
        Dim sSQL As String = ""

        Try

            sSQL = " SELECT "
            sSQL += "  [PGRD].[ID] "
            sSQL += ", [PGRD].[POSGroupID] "
            sSQL += ", [PGRD].[SQLStatementName] "
            sSQL += ", [PGRD].[Name] "
            sSQL += ", [PGRD].[Description] "
            sSQL += " FROM [POSGrid] [PGRD] "
            ' Nothing but a WHERE clause fits here, because the GROUP BY is appended right after
            ' it.
            sSQL += sCondition

            sSQL += " GROUP BY "
            sSQL += "  [PGRD].[ID] "
            sSQL += ", [PGRD].[POSGroupID] "
            sSQL += ", [PGRD].[SQLStatementName] "
            sSQL += ", [PGRD].[Name] "
            sSQL += ", [PGRD].[Description] "


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            sSQL = ""
        End Try
        Return sSQL
    End Function


    ''' <summary>
    ''' Wraps the ID in " WHERE [ID] = n" and defers to the string overload; an ID with no row gives
    ''' a default cls_POSGrid.
    ''' </summary>
    Public Shared Function GetPOSGrid(lPOSGridID As Long, typConnection As clsConnectionVars) As cls_POSGrid
        Dim typReturnValue As New cls_POSGrid

        Try
            typReturnValue = GetPOSGrid(" WHERE [ID] = " & lPOSGridID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturnValue
    End Function


    ''' <summary>
    ''' Only row 0 is used, and with no ORDER BY a condition that matches several rows returns
    ''' whichever one the database lists first.
    ''' </summary>
    Public Shared Function GetPOSGrid(sSearchClause As String, typConnection As clsConnectionVars) As cls_POSGrid
        Dim typReturnValue As cls_POSGrid = New cls_POSGrid
        Dim sSQL As String

        Try
            sSQL = ""
            sSQL = GetSQL_POSGrid(typConnection, sSearchClause)
            typReturnValue = Populate_POSGrid(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturnValue
    End Function


    ''' <summary>
    ''' Returns every matching row as an object, or an empty list when none match.
    ''' </summary>
    Public Shared Function GetPOSGrids(sSearchClause As String, typConnection As clsConnectionVars) As List(Of cls_POSGrid)
        Dim lstPOSGridList As New List(Of cls_POSGrid)
        Dim sSQL As String

        Try
            sSQL = ""
            sSQL = GetSQL_POSGrid(typConnection, sSearchClause)
            lstPOSGridList = Populate_POSGrids(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstPOSGridList
    End Function

#End Region

End Class
