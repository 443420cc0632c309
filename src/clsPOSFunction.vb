' Maps rows of the POSFunction table to cls_POSFunction objects and writes them back. Select,
' insert and update statements are built as plain SQL text, then run through the connection's
' dbcConnector, with each write wrapped in one transaction. Insert, update and delete also pass
' the function's ID and ReferenceTypeID to the attribute, data binding and click function helpers,
' so those child rows stay keyed to the same record. ReferenceTypeID always comes from the same
' clsParamVar lookup, which is how loaded objects and saved children match. Errors are reported
' through chlHandler instead of being thrown, so callers receive empty, default or False results.
Imports CentralHandlerLibrary
Imports DBConnector
Imports ManageParameters

''' <summary>
''' Every member is Shared and takes a clsConnectionVars. Its dbcConnector runs the SQL and holds
''' the transaction and last error, and its chlHandler reports failures, so nothing here throws to
''' the caller.
''' </summary>
Public Class clsPOSFunction

#Region "Functions"

    ''' <summary>
    ''' Reads one row, chosen by iRow (default 0), into a new cls_POSFunction. If iRow is past the
    ''' last row, the row access throws, the exception is reported, and a default object is
    ''' returned.
    ''' </summary>
    Public Shared Function Populate_POSFunction(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_POSFunction

        Dim typPOSFunction As New cls_POSFunction

        Try
            ' Only the False (not empty) result reads a row. On Failure the error is reported, and in every
            ' case other than False the new object comes back with its default values.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                ' An Error result from the emptiness check is reported with the connector's stored
                ' exception, and the default object is returned.
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(iRow)
                        ' Fields are assigned one by one, so if a later cast fails (for example a
                        ' null POSGroupID), the returned object keeps the ID set here but lacks
                        ' the remaining fields.
                        typPOSFunction.ID = CLng(.Item("ID"))
                        typPOSFunction.POSGroupID = CLng(.Item("POSGroupID"))
                        typPOSFunction.Name = .Item("Name").ToString
                        typPOSFunction.Description = .Item("Description").ToString
                        ' ReferenceTypeID is not a column of the row. It comes from the
                        ' POS_ATTRIBUTE_REFERENCE parameter lookup for POS_Function, the same
                        ' lookup InsertPOSFunction uses when it tags child records.
                        Dim iTypeID = clsParamVar.GetClass(typConnection, "POS_ATTRIBUTE_REFERENCE", ReturnTypes.NumField1, ePOSAttributeReference.POS_Function, False).ID
                        typPOSFunction.ReferenceTypeID = iTypeID
                    End With
            End Select

        Catch err As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
        End Try

        Return typPOSFunction

    End Function

    ''' <summary>
    ''' Builds one cls_POSFunction per row of the first table. An empty or failed dataset yields an
    ''' empty list, and an exception part way returns the objects added before it.
    ''' </summary>
    Public Shared Function Populate_POSFunctions(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars) As List(Of cls_POSFunction)

        Dim typPOSFunctions As New List(Of cls_POSFunction)

        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    For Each dtsRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typPOSFunction As Object
                        ' Unlike the single-row version, each object here is built with the
                        ' connection passed to its constructor.
                        typPOSFunction = New cls_POSFunction(typConnection) With {.ID = CLng(dtsRow.Item("ID"))}
                        typPOSFunction.ID = dtsRow.Item("ID")
                        typPOSFunction.POSGroupID = dtsRow.Item("POSGroupID")
                        typPOSFunction.Name = dtsRow.Item("Name").ToString
                        typPOSFunction.Description = dtsRow.Item("Description").ToString
                        ' The parameter lookup runs once per row, so a result of N rows makes N
                        ' lookups.
                        Dim iTypeID = clsParamVar.GetClass(typConnection, "POS_ATTRIBUTE_REFERENCE", ReturnTypes.NumField1, ePOSAttributeReference.POS_Function, False).ID
                        typPOSFunction.ReferenceTypeID = iTypeID
                        typPOSFunctions.Add(typPOSFunction)
                    Next
            End Select

        Catch err As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
        End Try

        Return typPOSFunctions

    End Function

#End Region

#Region "DBStructure_Query"

    ''' <summary>
    ''' Rewrites the row's own columns, then hands the bound lists to the data binding and click
    ''' function helpers, all inside one transaction. The ID and ReferenceTypeID must already be
    ''' set, as Populate_POSFunction does, because both key the child saves.
    ''' </summary>
    Public Shared Function UpdatePOSFunction(ByVal typPOSFunction As cls_POSFunction,
                                             ByVal typConnection As clsConnectionVars) As Boolean
        Dim ret As Boolean = False

        Try

            ' The transaction is opened before any statement, so the main update and both child
            ' saves commit or roll back together.
            typConnection.dbcConnector.BeginTransaction()

            ' Update [POSFunction]
            Dim strSQL As String = GetSQL_Update_POSFunction(typPOSFunction, typConnection)
            ' ret holds only this statement's result, and below it alone decides between commit
            ' and rollback.
            ret = typConnection.dbcConnector.ExecTransaction(strSQL)

            ' ********************************************************************************
            ' Add / Update DatabindingInfos
            ' ********************************************************************************
            clsPOSDataBinding.SavePOSDataBindings(typPOSFunction.ID, typPOSFunction.ReferenceTypeID, typConnection, typPOSFunction.DataBindingList)

            ' ********************************************************************************
            ' Add / Update ClickFunctionInfos
            ' ********************************************************************************
            clsPOSClickFunction.SavePOSClickFunctions(typPOSFunction.ID, typPOSFunction.ReferenceTypeID, typConnection, typPOSFunction.ClickFunctionList)

            ' ********************************************************************************
            If ret Then ret = typConnection.dbcConnector.CommitTransaction()

            ' Covers both a failed update and a failed commit. Either way the transaction is
            ' rolled back and the connector's stored error is reported.
            If Not ret Then
                ' if something went wrong during the transaction rollback any database change
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch err As Exception
            ' An exception from the SQL builder or from a child save lands here, so the open
            ' transaction is rolled back before reporting, and ret keeps whatever value it had.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Insert a POSFunction within the DB
    ''' </summary>
    ''' <param name="typConnection">Connection Info of the DB</param>
    ''' <returns>TRUE - Operation has success / FALSE - Operation is failed</returns>
    Public Shared Function InsertPOSFunction(ByVal typPOSFunction As cls_POSFunction, ByVal typConnection As clsConnectionVars) As Boolean
        ' strSQL is only built by GetSQL_Insert_POSFunction, which returns an empty string when
        ' building fails.
        Dim strSQL As String
        Dim ret As Boolean = False

        ' --------------------------------
        ' [POSFunction] : BEGIN TRANSACTION
        ' --------------------------------
        Try
            typConnection.dbcConnector.BeginTransaction()

            ' Insert [POSFunction] 
            strSQL = GetSQL_Insert_POSFunction(typPOSFunction, typConnection)
            ret = typConnection.dbcConnector.ExecTransaction(strSQL)

            ' The new identity is read right after the insert and inside the same transaction.
            ' This must happen before the loops below, which copy it into every child as
            ' ReferenceID.
            typPOSFunction.ID = typConnection.dbcConnector.Identity()

            ' ++++++++++++++++++++++++++
            ' Insert [POSAttribute]
            ' ++++++++++++++++++++++++++
            typPOSFunction.ReferenceTypeID = clsParamVar.GetClass(typConnection, "POS_ATTRIBUTE_REFERENCE", ReturnTypes.NumField1, ePOSAttributeReference.POS_Function, False).ID

            ' Each attribute is stamped with the new ID and type before it is inserted. For
            ' example, if the identity returns 42, every attribute gets ReferenceID 42 and the
            ' POS_Function type ID.
            For Each typAttribute As cls_POSAttribute In typPOSFunction.AttributeList
                typAttribute.ReferenceID = typPOSFunction.ID
                typAttribute.ReferenceTypeID = typPOSFunction.ReferenceTypeID
                clsPOSAttribute.InsertPOSAttribute(typAttribute, typConnection)
            Next

            ' ++++++++++++++++++++++++++
            ' Insert [POSDataBinding]
            ' ++++++++++++++++++++++++++
            For Each typDataBinding As cls_POSDataBinding In typPOSFunction.DataBindingList
                ' Data bindings get the same ID and type stamping as attributes, so a later load
                ' by these two keys finds them.
                typDataBinding.ReferenceID = typPOSFunction.ID
                typDataBinding.ReferenceTypeID = typPOSFunction.ReferenceTypeID
                clsPOSDataBinding.InsertPOSDataBinding(typDataBinding, typConnection)
            Next

            ' ++++++++++++++++++++++++++
            ' Insert [POSClickFunction]
            ' ++++++++++++++++++++++++++
            For Each typClickFunction As cls_POSClickFunction In typPOSFunction.ClickFunctionList
                ' Click functions are keyed in the same way. Their insert results, like those of
                ' the other children, do not change ret.
                typClickFunction.ReferenceID = typPOSFunction.ID
                typClickFunction.ReferenceTypeID = typPOSFunction.ReferenceTypeID
                clsPOSClickFunction.InsertPOSClickFunction(typClickFunction, typConnection)
            Next

            ' ********************************************************************************
            If ret Then ret = typConnection.dbcConnector.CommitTransaction()

            ' Clearing the stored exception after reporting stops a later call on the same
            ' connector from reporting this error again.
            If Not ret Then
                ' if something went wrong during the transaction rollback any database change
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If

            ' --------------------------------
            ' [POSFunction] : COMMIT / ROLLBACK TRANSACTION
            ' -------------------------------- 
        Catch err As Exception
            ' An exception after BeginTransaction rolls back everything, including the main row.
            ' typPOSFunction.ID may still hold the identity read before the failure.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
        End Try

        ' Return info about the completion of the opration
        Return ret

    End Function

    ''' <summary>
    ''' Delete the POSFunction from the system
    ''' </summary>
    ''' <param name="typPOSFunction">Element to delete</param>
    ''' <param name="typConnection">Connection Info of the DB</param>
    ''' <returns>TRUE - Operation has success / FALSE - Operation is failed</returns>
    Public Shared Function DeletePOSFunction(ByVal typPOSFunction As cls_POSFunction, ByVal typConnection As clsConnectionVars) As Boolean
        ' Removal is done as an update, not a DELETE: the group link is cleared, then the bound
        ' data and click links are removed.
        Dim strSQL As String
        Dim ret As Boolean = False

        Try

            ' The group change and the link removals share this transaction, so a failed update
            ' rolls back the link removals too.
            typConnection.dbcConnector.BeginTransaction()

            ' Delete [POSFunction]
            typPOSFunction.POSGroupID = 0
            ' POSGroupID was set to 0 on the caller's object just above, so the update writes 0 to
            ' the row and the caller's object also keeps 0.
            strSQL = GetSQL_Update_POSFunction(typPOSFunction, typConnection)
            ' As in the other writers, only this statement's result decides the commit.
            ret = typConnection.dbcConnector.ExecTransaction(strSQL)
            ' ********************************************************************************

            ' ********************************************************************************
            ' Remove DatabindingInfos
            ' ********************************************************************************
            clsPOSDataBinding.RemovePOSDataBindingLinksForControl(typPOSFunction.ID, typPOSFunction.ReferenceTypeID, typConnection)
            ' ********************************************************************************

            ' ********************************************************************************
            ' Remove ClickFunctionInfos
            ' ********************************************************************************
            clsPOSClickFunction.RemovePOSClickFunctionsLinksForControl(typPOSFunction.ID, typPOSFunction.ReferenceTypeID, typConnection)
            ' ********************************************************************************

            ' ********************************************************************************
            If ret Then ret = typConnection.dbcConnector.CommitTransaction()

            ' Covers both a failed update and a failed commit. The connector's error is reported
            ' and then cleared.
            If Not ret Then
                ' if something went wrong during the transaction rollback any database change
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch err As Exception
            ' An exception from either removal helper also undoes the group change made above.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
        End Try

        ' Return info about the completion of the opration
        Return ret

    End Function

    ''' <summary>
    ''' The ID column is left out of the insert, so the database assigns it and InsertPOSFunction
    ''' reads it back with Identity.
    ''' </summary>
    Public Shared Function GetSQL_Insert_POSFunction(ByVal typPOSFunction As cls_POSFunction, ByVal typConnection As clsConnectionVars) As String
        ' On any exception the method returns an empty string instead of partial SQL, so callers
        ' pass "" on to ExecTransaction.
        Dim strSQL As String = ""

        Try

            With typPOSFunction
                strSQL = " INSERT INTO [POSFunction] "
                strSQL &= " ( "
                strSQL &= "  [POSGroupID] "
                strSQL &= ", [Name] "
                strSQL &= ", [Description] "
                strSQL &= " ) "
                strSQL &= " VALUES "
                strSQL &= " ( "
                ' POSGroupID is numeric and is concatenated directly. Name and Description go
                ' through Str2SQL before being joined into the text.
                strSQL &= "  " & .POSGroupID
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Name)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                strSQL &= " ) "
            End With

        Catch err As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
            Return ""
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Writes all three data columns for the row whose ID matches. For ID 12 and POSGroupID 3, the
    ''' text begins " UPDATE [POSFunction]  SET   [POSGroupID] = 3" and ends " WHERE  [ID]  = 12".
    ''' </summary>
    Public Shared Function GetSQL_Update_POSFunction(ByVal typPOSFunction As cls_POSFunction, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try

            With typPOSFunction
                strSQL = " UPDATE [POSFunction] "
                strSQL &= " SET "
                strSQL &= "  [POSGroupID] = " & .POSGroupID
                strSQL &= ", [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
                strSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                strSQL &= " WHERE "
                strSQL &= " [ID] "
                strSQL &= " = "
                strSQL &= .ID
            End With

        Catch err As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
            Return ""
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Builds a DELETE that matches the row by ID. It returns an empty string if building fails.
    ''' </summary>
    Public Shared Function GetSQL_Delete_POSFunction(ByVal typPOSFunction As cls_POSFunction, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try

            strSQL = " DELETE [POSFunction] "
            strSQL &= " WHERE "
            strSQL &= " [ID] = " & typPOSFunction.ID

        Catch err As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
            Return ""
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' sCondition is spliced between FROM and GROUP BY, so it must be empty or a full WHERE clause
    ''' with a leading space. For example, " WHERE [ID] = 5" gives "... FROM [POSFunction] [PF]
    ''' WHERE [ID] = 5 GROUP BY ...".
    ''' </summary>
    Public Shared Function GetSQL_POSFunction(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim strSQL As String = ""

        Try

            strSQL = " SELECT "
            strSQL &= "  [PF].[ID] "
            strSQL &= ", [PF].[POSGroupID] "
            strSQL &= ", [PF].[Name] "
            strSQL &= ", [PF].[Description] "
            strSQL &= " FROM [POSFunction] [PF] "
            strSQL &= sCondition
            ' The GROUP BY lists exactly the selected columns, so rows that agree on all four
            ' collapse into one.
            strSQL &= " GROUP BY "
            strSQL &= "  [PF].[ID] "
            strSQL &= ", [PF].[POSGroupID] "
            strSQL &= ", [PF].[Name] "
            strSQL &= ", [PF].[Description] "

        Catch err As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
            Return ""
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' This Long overload turns the ID into a WHERE clause and calls the String overload. An ID
    ''' with no row returns a default cls_POSFunction.
    ''' </summary>
    Public Shared Function GetPOSFunction(ByVal lPOSFunctionID As Long, ByVal typConnection As clsConnectionVars) As cls_POSFunction
        Dim typPOSFunction As New cls_POSFunction

        Try

            typPOSFunction = GetPOSFunction(" WHERE [ID] = " & lPOSFunctionID, typConnection)

        Catch err As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
        End Try

        Return typPOSFunction

    End Function

    ''' <summary>
    ''' Only the first returned row is used, so a clause that matches several functions silently
    ''' picks whichever the database returns first.
    ''' </summary>
    Public Shared Function GetPOSFunction(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_POSFunction
        Dim typPOSFunction As New cls_POSFunction

        Try

            Dim strSQL As String = GetSQL_POSFunction(typConnection, sSearchClause)
            Dim dstDataset As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

            typPOSFunction = Populate_POSFunction(dstDataset, typConnection)

        Catch err As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
        End Try

        Return typPOSFunction

    End Function

    ''' <summary>
    ''' Returns every matching function. An empty clause lists the whole table.
    ''' </summary>
    Public Shared Function GetPOSFunctions(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As List(Of cls_POSFunction)
        Dim typPOSFunctions As New List(Of cls_POSFunction)

        Try

            Dim strSQL As String = GetSQL_POSFunction(typConnection, sSearchClause)
            Dim dstDataset As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

            typPOSFunctions = Populate_POSFunctions(dstDataset, typConnection)

        Catch err As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
        End Try

        Return typPOSFunctions

    End Function

    ''' <summary>
    ''' Checks for a duplicate name while skipping one ID. When editing row 7, pass lExceptID = 7 so
    ''' that row's own name is not counted, and the result is True only if another row has that
    ''' name.
    ''' </summary>
    Public Shared Function IsExist_POSFunction(ByVal sCode As String, ByVal typConnection As clsConnectionVars, Optional lExceptID As Long = 0) As Boolean
        Dim blnReturn As Boolean = False

        Try

            Dim strSQL As String = GetSQL_POSFunction(typConnection, " WHERE [Name] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)
            Dim dstDataset As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

            ' A non-empty dataset (False) means a match exists, so this returns True. An empty one
            ' returns False, and an Error is reported and treated as no match.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select

        Catch err As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, err, MsgBoxStyle.Critical)
        End Try

        ' Reached only after an exception, since every Select branch returns first. blnReturn is
        ' still False here.
        Return blnReturn

    End Function

#End Region

End Class
