' Loads, saves and detaches POS tree list records in the POSTreeList table, building SQL text
' itself and running it through the connection's dbcConnector. Reads go from GetPOSTreeList or
' GetPOSTreeLists to GetSQL_POSTreeList, then GetDataSet, then a Populate method that maps the
' rows. That Populate method fills ReferenceTypeID from the POS_ATTRIBUTE_REFERENCE parameter,
' because the table has no column for it. Insert, update and delete each open a transaction, run
' their statement and write or remove dependent rows. They commit only while the tracked result is
' still True and roll back otherwise. Errors go to chlHandler.Err_Handler rather than being
' thrown, so callers get back a default or partly filled object, a list, False or an empty string.
Imports ICS_Enums
Imports System.Reflection
Imports DBConnector
Imports DBConnector.clsDBConnector
Imports CentralHandlerLibrary.clsCentralHandlerLibrary
Imports ManageParameters
Imports ManageParameters.clsParamVar
Imports ManageParameters.clsParamLookup

Public Class clsPOSTreeList
#Region "Populate Class Procedure"
    ''' <summary>
    ''' Maps row iRow (default 0) of the first table into a new object made with the parameterless
    ''' constructor. An empty dataset leaves the object at its defaults. A query error, or an iRow
    ''' past the last row, is reported and the object is returned as filled so far. For example,
    ''' iRow 2 on a two-row table fails at Rows(2) before any field is set.
    ''' </summary>
    Public Shared Function Populate_POSTreeList(dtsDataset As DataSet, typConnection As clsConnectionVars, Optional iRow As Integer = 0) As cls_POSTreeList
        Dim typPOSTreeList As New cls_POSTreeList
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.False
                    Dim dtrRow As DataRow
                    With typPOSTreeList
                        dtrRow = dtsDataset.Tables(0).Rows(iRow)
                        .ID = dtrRow.Item("ID")
                        .POSGroupID = dtrRow.Item("POSGroupID")
                        ' Name and Description go through ToString, so a DBNull in either becomes
                        ' an empty string.
                        .Name = dtrRow.Item("Name").ToString
                        .Description = dtrRow.Item("Description").ToString
                        ' ReferenceTypeID is not read from the row. It is the ID of the
                        ' POS_ATTRIBUTE_REFERENCE parameter whose NumField1 matches POS_TreeList,
                        ' the same value InsertPOSTreeList assigns to the list's attributes and
                        ' bindings.
                        Dim typParam As cls_Param = clsParamVar.GetClass(typConnection, "POS_ATTRIBUTE_REFERENCE", ReturnTypes.NumField1, ePOSAttributeReference.POS_TreeList, False)
                        .ReferenceTypeID = typParam.ID
                        dtrRow = Nothing
                    End With
                Case TrueFalseErrorType.True
                    'No data found. Do nothing
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typPOSTreeList
    End Function

    ''' <summary>
    ''' Builds one object per row, each created with typConnection so that its own Save and Delete
    ''' have a connection to pass on. An empty dataset yields an empty list, and an exception part
    ''' way through returns the rows mapped before it.
    ''' </summary>
    Public Shared Function Populate_POSTreeLists(dtsDataset As DataSet, typConnection As clsConnectionVars) As List(Of cls_POSTreeList)
        Dim typPOSTreeLists As New List(Of cls_POSTreeList)
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.False
                    For Each dtrRow As DataRow In dtsDataset.Tables(0).Rows
                        ' Declared As Object, so the property sets below are resolved by name at
                        ' run time.
                        Dim typPOSTreeList As Object = New cls_POSTreeList(typConnection) With {.ID = dtrRow.Item("ID")}

                        typPOSTreeList.ID = dtrRow.Item("ID")
                        typPOSTreeList.POSGroupID = dtrRow.Item("POSGroupID")
                        typPOSTreeList.Name = dtrRow.Item("Name").ToString
                        typPOSTreeList.Description = dtrRow.Item("Description").ToString
                        ' The lookup repeats for every row with the same arguments, so every item
                        ' gets the same ReferenceTypeId.
                        Dim typParam As cls_Param = clsParamVar.GetClass(typConnection, "POS_ATTRIBUTE_REFERENCE", ReturnTypes.NumField1, ePOSAttributeReference.POS_TreeList, False)
                        typPOSTreeList.ReferenceTypeId = typParam.ID

                        typPOSTreeLists.Add(typPOSTreeList)
                    Next

                Case TrueFalseErrorType.True
                    'No data found. Do nothing
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typPOSTreeLists
    End Function
#End Region

#Region "Public Class Procedure"
    ''' <summary>
    ''' Writes Name, Description and POSGroupID and saves the data bindings in one transaction;
    ''' attributes are written only by InsertPOSTreeList. Returns True only when the update, the
    ''' binding save and the commit all succeed.
    ''' </summary>
    Public Shared Function UpdatePOSTreeList(typPOSTreeList As cls_POSTreeList, typConnection As clsConnectionVars) As Boolean
        UpdatePOSTreeList = False
        Try
            'Declaration and Initialization
            Dim sSQL As String

            'Begin transaction
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Update_POSTreeList(typPOSTreeList, typConnection)
            ' The binding save below runs even if this update failed; the combined result only
            ' decides whether to commit.
            UpdatePOSTreeList = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' Runs inside the open transaction; a failure here also prevents the commit.
            If Not clsPOSDataBinding.SavePOSDataBindings(typPOSTreeList.ID, typPOSTreeList.ReferenceTypeID, typConnection, typPOSTreeList.DataBindingList) Then UpdatePOSTreeList = False

            ' A failed commit also falls into the rollback and error report below.
            If UpdatePOSTreeList Then UpdatePOSTreeList = typConnection.dbcConnector.CommitTransaction()

            If Not UpdatePOSTreeList Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Inserts the row, reads the new identity into typPOSTreeList.ID, then inserts attributes and
    ''' data bindings pointing at that ID, all in one transaction. The caller's object is changed in
    ''' place, so ID and ReferenceTypeId stay set even after a rollback.
    ''' </summary>
    Public Shared Function InsertPOSTreeList(typPOSTreeList As cls_POSTreeList, typConnection As clsConnectionVars) As Boolean
        InsertPOSTreeList = False
        Try
            'Declaration and Initialization
            Dim sSQL As String

            'Begin transaction
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Insert_POSTreeList(typPOSTreeList, typConnection)
            InsertPOSTreeList = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' Read right after the insert and before the child loops, because each child takes its
            ' ReferenceID from it.
            typPOSTreeList.ID = typConnection.dbcConnector.Identity

            ' Same lookup as Populate_POSTreeList, so the children are tagged with the value a
            ' later reload will assign.
            Dim typParam As cls_Param = clsParamVar.GetClass(typConnection, "POS_ATTRIBUTE_REFERENCE", ReturnTypes.NumField1, ePOSAttributeReference.POS_TreeList, False)
            typPOSTreeList.ReferenceTypeId = typParam.ID

            ' Attribute and binding inserts share the transaction. A failed attribute insert
            ' prevents the commit; binding results are not checked.
            For Each typAttribute As cls_POSAttribute In typPOSTreeList.AttributeList
                typAttribute.ReferenceID = typPOSTreeList.ID
                typAttribute.ReferenceTypeId = typPOSTreeList.ReferenceTypeId
                If Not clsPOSAttribute.InsertPOSAttribute(typAttribute, typConnection) Then InsertPOSTreeList = False
            Next

            For Each typDataBinding In typPOSTreeList.DataBindingList
                typDataBinding.ReferenceID = typPOSTreeList.ID
                typDataBinding.ReferenceTypeID = typPOSTreeList.ReferenceTypeId
                clsPOSDataBinding.InsertPOSDataBinding(typDataBinding, typConnection)
            Next

            If InsertPOSTreeList Then InsertPOSTreeList = typConnection.dbcConnector.CommitTransaction()

            If Not InsertPOSTreeList Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                ' Clears the connector's stored error once it has been reported.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Runs no DELETE. It sets POSGroupID to 0 on the caller's object and writes that with the
    ''' update SQL. It then removes the data binding and click function links matching this list's
    ''' ID and ReferenceTypeId. The POSTreeList row stays, with Name and Description rewritten from
    ''' the object.
    ''' </summary>
    Public Shared Function DeletePOSTreeList(typPOSTreeList As cls_POSTreeList, typConnection As clsConnectionVars) As Boolean
        DeletePOSTreeList = False
        Try
            'Declaration and Initialization
            Dim sSQL As String

            'Begin transaction
            typConnection.dbcConnector.BeginTransaction()
            typPOSTreeList.POSGroupID = 0
            sSQL = GetSQL_Update_POSTreeList(typPOSTreeList, typConnection)
            DeletePOSTreeList = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' Only the update result decides the commit; the results of these two removals are not
            ' checked.
            clsPOSDataBinding.RemovePOSDataBindingLinksForControl(typPOSTreeList.ID, typPOSTreeList.ReferenceTypeId, typConnection)
            clsPOSClickFunction.RemovePOSClickFunctionsLinksForControl(typPOSTreeList.ID, typPOSTreeList.ReferenceTypeId, typConnection)

            If DeletePOSTreeList Then DeletePOSTreeList = typConnection.dbcConnector.CommitTransaction()

            If Not DeletePOSTreeList Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Leaves out the ID column so the database assigns the key. POSGroupID is appended as a
    ''' number, and Name and Description pass through Str2SQL. Example: POSGroupID 5 gives a VALUES
    ''' list starting "  5, ", followed by the Str2SQL forms of Name and Description.
    ''' </summary>
    Public Shared Function GetSQL_Insert_POSTreeList(typPOSTreeList As cls_POSTreeList, typConnection As clsConnectionVars) As String
        GetSQL_Insert_POSTreeList = ""
        Try
            With typPOSTreeList
                GetSQL_Insert_POSTreeList = " INSERT INTO [POSTreeList] "
                GetSQL_Insert_POSTreeList &= " ( "
                GetSQL_Insert_POSTreeList &= "  [POSGroupID] "
                GetSQL_Insert_POSTreeList &= ", [Name] "
                GetSQL_Insert_POSTreeList &= ", [Description] "
                GetSQL_Insert_POSTreeList &= " ) "
                GetSQL_Insert_POSTreeList &= " VALUES "
                GetSQL_Insert_POSTreeList &= " ( "
                GetSQL_Insert_POSTreeList &= "  " & .POSGroupID
                GetSQL_Insert_POSTreeList &= ", " & typConnection.dbcConnector.Str2SQL(.Name)
                GetSQL_Insert_POSTreeList &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                GetSQL_Insert_POSTreeList &= " ) "
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            GetSQL_Insert_POSTreeList = ""
        End Try
    End Function

    ''' <summary>
    ''' Every column is written from the object, so it must hold current values for all three.
    ''' Example: ID 42 with POSGroupID 5 gives "... SET   [POSGroupID] = 5, [Name] = ...,
    ''' [Description] = ...  WHERE  [ID]  = 42".
    ''' </summary>
    Public Shared Function GetSQL_Update_POSTreeList(typPOSTreeList As cls_POSTreeList, typConnection As clsConnectionVars) As String
        GetSQL_Update_POSTreeList = ""
        Try
            With typPOSTreeList
                GetSQL_Update_POSTreeList = " UPDATE [POSTreeList] "
                GetSQL_Update_POSTreeList &= " SET "
                GetSQL_Update_POSTreeList &= "  [POSGroupID] = " & .POSGroupID
                GetSQL_Update_POSTreeList &= ", [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
                GetSQL_Update_POSTreeList &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                GetSQL_Update_POSTreeList &= " WHERE "
                GetSQL_Update_POSTreeList &= " [ID] "
                GetSQL_Update_POSTreeList &= " = "
                GetSQL_Update_POSTreeList &= .ID
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            GetSQL_Update_POSTreeList = ""
        End Try
    End Function

    ''' <summary>
    ''' Example: ID 42 gives " DELETE [POSTreeList]  WHERE  [ID] = 42".
    ''' </summary>
    Public Shared Function GetSQL_Delete_POSTreeList(typPOSTreeList As cls_POSTreeList, typConnection As clsConnectionVars) As String
        GetSQL_Delete_POSTreeList = ""
        Try
            GetSQL_Delete_POSTreeList = " DELETE [POSTreeList] "
            GetSQL_Delete_POSTreeList &= " WHERE "
            GetSQL_Delete_POSTreeList &= " [ID] = " & typPOSTreeList.ID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            GetSQL_Delete_POSTreeList = ""
        End Try
    End Function

    ''' <summary>
    ''' sCondition is pasted between FROM and GROUP BY, so it must be empty or a WHERE clause with a
    ''' leading space. Grouping on every selected column returns each distinct row once. Example:
    ''' GetPOSTreeList(7) passes " WHERE [ID] = 7".
    ''' </summary>
    Public Shared Function GetSQL_POSTreeList(typConnection As clsConnectionVars, Optional sCondition As String = "") As String
        GetSQL_POSTreeList = ""
        Try
            GetSQL_POSTreeList = " SELECT "
            GetSQL_POSTreeList &= "  [PTL].[ID] "
            GetSQL_POSTreeList &= ", [PTL].[POSGroupID] "
            GetSQL_POSTreeList &= ", [PTL].[Name] "
            GetSQL_POSTreeList &= ", [PTL].[Description] "
            GetSQL_POSTreeList &= " FROM [POSTreeList] [PTL] "
            GetSQL_POSTreeList &= sCondition
            GetSQL_POSTreeList &= " GROUP BY "
            GetSQL_POSTreeList &= "  [PTL].[ID] "
            GetSQL_POSTreeList &= ", [PTL].[POSGroupID] "
            GetSQL_POSTreeList &= ", [PTL].[Name] "
            GetSQL_POSTreeList &= ", [PTL].[Description] "

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            GetSQL_POSTreeList = ""
        End Try
    End Function

    ''' <summary>
    ''' Wraps the ID in a WHERE clause and hands it to the String overload, which is chosen by the
    ''' argument type.
    ''' </summary>
    Public Shared Function GetPOSTreeList(lPOSTreeListID As Long, typConnection As clsConnectionVars) As cls_POSTreeList
        GetPOSTreeList = New cls_POSTreeList
        Try
            GetPOSTreeList = GetPOSTreeList(" WHERE [ID] = " & lPOSTreeListID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Only row 0 is mapped, so when several lists match, the first row returned wins; the query
    ''' has no ORDER BY.
    ''' </summary>
    Public Shared Function GetPOSTreeList(sSearchClause As String, typConnection As clsConnectionVars) As cls_POSTreeList
        GetPOSTreeList = New cls_POSTreeList
        Try
            Dim sSQL As String

            sSQL = GetSQL_POSTreeList(typConnection, sSearchClause)
            GetPOSTreeList = Populate_POSTreeList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Same query path as GetPOSTreeList but keeps every row; an empty or failed query gives an
    ''' empty list.
    ''' </summary>
    Public Shared Function GetPOSTreeLists(sSearchClause As String, typConnection As clsConnectionVars) As List(Of cls_POSTreeList)
        GetPOSTreeLists = New List(Of cls_POSTreeList)
        Try
            Dim sSQL As String

            sSQL = GetSQL_POSTreeList(typConnection, sSearchClause)
            GetPOSTreeLists = Populate_POSTreeLists(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns True when some row other than lExceptID has the name sCode. Example: when renaming
    ''' list 12 to "Main", pass 12 so the list's own row does not count. A query error or exception
    ''' returns False after being reported.
    ''' </summary>
    Public Shared Function IsExist_POSTreeList(sCode As String, typConnection As clsConnectionVars, Optional lExceptID As Long = 0) As Boolean
        IsExist_POSTreeList = False
        Try
            Dim sSQL As String, dtsDataset As DataSet

            sSQL = GetSQL_POSTreeList(typConnection, " WHERE [Name] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

End Class
