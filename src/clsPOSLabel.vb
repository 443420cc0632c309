''' <summary>
''' Loads, saves and detaches POS label records in the [POSLabel] table through the connection's
''' database connector, turning result rows into cls_POSLabel objects. Reads build a SELECT with
''' GetSQL_POSLabel, fetch a DataSet and pass it to Populate_POSLabel or Populate_POSLabels. Both
''' populate methods also stamp each object with a reference type ID looked up from the
''' POS_ATTRIBUTE_REFERENCE parameter. Insert, update and delete each open a transaction on the
''' connector and run the generated SQL. They then write or remove the label's child attributes,
''' data bindings or click-function links, keyed by the label ID and that reference type, and commit
''' only when the main statement succeeded. Every method catches exceptions, passes them to the
''' connection's error handler and returns its default or partly built result.
''' </summary>
Public Class clsPOSLabel

#Region "POS Label Get"

#Region "GetPOSLabel"
    ''' <summary>
    ''' Fetches one label by primary key by building a WHERE clause and delegating to the string
    ''' overload; for ID 12 the clause is " WHERE [ID] = 12". A missing row or a failure yields a
    ''' new, unpopulated cls_POSLabel rather than Nothing.
    ''' </summary>
    Public Overloads Shared Function GetPOSLabel(ByVal lPOSLabelID As Long, _
                                                       ByVal typConnection As clsConnectionVars) _
                                                       As cls_POSLabel
        Dim typPOSLabel As New cls_POSLabel
        Try
            typPOSLabel = GetPOSLabel(" WHERE [ID] = " & lPOSLabelID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return typPOSLabel
    End Function

    ''' <summary>
    ''' sSearchClause is appended verbatim after the FROM clause, so it must begin with WHERE or be
    ''' empty. Only the first returned row (index 0) becomes the result; any further matches are
    ''' ignored.
    ''' </summary>
    Public Overloads Shared Function GetPOSLabel(ByVal sSearchClause As String, _
                                                       ByVal typConnection As clsConnectionVars) _
                                                       As cls_POSLabel
        Dim typPOSLabel As New cls_POSLabel
        Try
            Dim sSQL As String = GetSQL_POSLabel(typConnection, sSearchClause)

            typPOSLabel = Populate_POSLabel(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return typPOSLabel
    End Function

#End Region

#Region "GetPOSLabels"
    ''' <summary>
    ''' Same query path as GetPOSLabel but maps every returned row; an empty result set or a failure
    ''' gives an empty list, never Nothing.
    ''' </summary>
    Public Shared Function GetPOSLabels(ByVal sSearchClause As String, _
                        ByVal typConnection As clsConnectionVars) _
                        As List(Of cls_POSLabel)
        Dim typPOSLabels As New System.Collections.Generic.List(Of cls_POSLabel)
        Try
            Dim sSQL As String = GetSQL_POSLabel(typConnection, sSearchClause)

            typPOSLabels = Populate_POSLabels(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return typPOSLabels
    End Function
#End Region

#End Region

#Region "PopulateTypes"
    ''' <summary>
    ''' Maps one row of the first table of dtsDataset into a new cls_POSLabel. DatasetIsEmpty
    ''' returns a three-state result: Error reports the connector's last exception as critical, True
    ''' (no rows) leaves the object blank, and False reads row iRow. iRow must lie within the
    ''' table's row count. A DBNull in ID or POSGroupID makes CLng throw; that is caught, and the
    ''' object comes back filled only up to that point.
    ''' </summary>
    Public Overloads Shared Function Populate_POSLabel(ByVal dtsDataset As DataSet, _
                    ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_POSLabel
        Dim typPOSLabel As New cls_POSLabel
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error : typConnection.chlHandler.Err_Handler( _
                                        Reflection.MethodBase.GetCurrentMethod.Name, _
                                        typConnection.dbcConnector.GetErrorException, _
                                        MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.True
                Case DBConnector.TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(iRow)
                        typPOSLabel.ID = CLng(.Item("ID"))
                        typPOSLabel.POSGroupID = CLng(.Item("POSGroupID"))
                        ' ToString turns a DBNull Name or Description into an empty string instead
                        ' of failing.
                        typPOSLabel.Name = .Item("Name").ToString
                        typPOSLabel.Description = .Item("Description").ToString

                        ' ReferenceTypeID is not a column of POSLabel; it comes from the
                        ' POS_ATTRIBUTE_REFERENCE parameter entry for POS_Label, the same lookup
                        ' for every label. Child attributes and data bindings are keyed by this
                        ' value together with the label ID.
                        typPOSLabel.ReferenceTypeID = clsParamVar.GetClass(typConnection, "POS_ATTRIBUTE_REFERENCE", ManageParameters.ReturnTypes.NumField1, ePOSAttributeReference.POS_Label).ID

                    End With
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return typPOSLabel
    End Function
    ''' <summary>
    ''' List counterpart of Populate_POSLabel: the same three-way empty check, then one cls_POSLabel
    ''' per row, in row order. An exception mid-loop is caught, and the list keeps the labels added
    ''' before the failing row.
    ''' </summary>
    Public Overloads Shared Function Populate_POSLabels(ByVal dtsDataset As DataSet, _
                    ByVal typConnection As clsConnectionVars) As List(Of cls_POSLabel)
        Dim typPOSLabels As New List(Of cls_POSLabel)
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error : typConnection.chlHandler.Err_Handler( _
                                        Reflection.MethodBase.GetCurrentMethod.Name, _
                                        typConnection.dbcConnector.GetErrorException, _
                                        MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.True
                Case DBConnector.TrueFalseErrorType.False
                    For Each drRow As DataRow In dtsDataset.Tables(0).Rows
                        With drRow
                            Dim typPOSLabel As New cls_POSLabel(typConnection)
                            typPOSLabel.ID = CLng(.Item("ID"))
                            typPOSLabel.POSGroupID = CLng(.Item("POSGroupID"))
                            typPOSLabel.Name = .Item("Name").ToString
                            typPOSLabel.Description = .Item("Description").ToString

                            ' GetClass is called once per row, so N rows mean N parameter lookups.
                            typPOSLabel.ReferenceTypeID = clsParamVar.GetClass(typConnection, "POS_ATTRIBUTE_REFERENCE", ManageParameters.ReturnTypes.NumField1, ePOSAttributeReference.POS_Label).ID
                            typPOSLabels.Add(typPOSLabel)
                        End With
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return typPOSLabels
    End Function
#End Region

#Region "Insert"
    ''' <summary>
    ''' Inserts a label and its child rows inside one transaction. Order matters: the label row goes
    ''' in first so the connector's Identity holds its new ID. That ID is written back to
    ''' typPOSLabel and then copied into each attribute and data binding as ReferenceID before they
    ''' are inserted. Returns True only when the label INSERT and the commit both succeed.
    ''' </summary>
    Public Shared Function InsertPOSLabel(ByVal typPOSLabel As DBStructure.cls_POSLabel, ByVal typConnection As clsConnectionVars) As Boolean
        Dim isSuccessful As Boolean = False
        Try
            typConnection.dbcConnector.BeginTransaction()
            Dim sSQL As String
            sSQL = GetSQL_Insert_POSLabel(typPOSLabel, typConnection)
            isSuccessful = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' Read immediately after the label INSERT so it refers to that row; both child loops
            ' below depend on it.
            typPOSLabel.ID = typConnection.dbcConnector.Identity
            ' Set on the caller's object as well, so after the insert it carries both keys the
            ' child rows reference.
            typPOSLabel.ReferenceTypeID = clsParamVar.GetClass(typConnection, "POS_ATTRIBUTE_REFERENCE", ManageParameters.ReturnTypes.NumField1, ePOSAttributeReference.POS_Label).ID

            For Each typPOSAttribute In typPOSLabel.AttributeList
                typPOSAttribute.ReferenceID = typPOSLabel.ID
                typPOSAttribute.ReferenceTypeID = typPOSLabel.ReferenceTypeID
                clsPOSAttribute.InsertPOSAttribute(typPOSAttribute, typConnection)
            Next

            For Each typDataBinding In typPOSLabel.DataBindingList
                typDataBinding.ReferenceID = typPOSLabel.ID
                typDataBinding.ReferenceTypeID = typPOSLabel.ReferenceTypeID
                clsPOSDataBinding.InsertPOSDataBinding(typDataBinding, typConnection)
            Next

            ' Commit is attempted only if the label INSERT succeeded; a failed commit falls
            ' through to the rollback below.
            If isSuccessful = True Then
                isSuccessful = typConnection.dbcConnector.CommitTransaction
            End If

            ' Covers both a failed INSERT and a failed commit: roll back, report the connector's
            ' stored exception as critical, then clear it from the connector.
            If isSuccessful = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler( _
                        Reflection.MethodBase.GetCurrentMethod.Name, _
                        typConnection.dbcConnector.GetErrorException, _
                         MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            ' An exception from any step, including a child insert, rolls back the whole
            ' transaction, the label row included.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return isSuccessful
    End Function
#End Region

#Region "Update"
    ''' <summary>
    ''' Updates the label's group, name and description by ID, then saves its data bindings through
    ''' SavePOSDataBindings, all in one transaction. ReferenceTypeID is used as it stands on
    ''' typPOSLabel, so it must already be set, as Populate_POSLabel(s) and InsertPOSLabel do.
    ''' </summary>
    Public Shared Function UpdatePOSLabel(ByVal typPOSLabel As DBStructure.cls_POSLabel, _
                                         ByVal typConnection As clsConnectionVars) _
                                         As Boolean
        Dim isSuccessful As Boolean = False
        Try
            typConnection.dbcConnector.BeginTransaction()
            Dim sSQL As String
            sSQL = GetSQL_Update_POSLabel(typPOSLabel, typConnection)
            isSuccessful = typConnection.dbcConnector.ExecTransaction(sSQL)

            Call clsPOSDataBinding.SavePOSDataBindings(typPOSLabel.ID, typPOSLabel.ReferenceTypeID, typConnection, typPOSLabel.DataBindingList)

            ' Same commit-then-rollback pattern as InsertPOSLabel; on failure the connector's
            ' stored exception is reported as critical.
            If isSuccessful = True Then
                isSuccessful = typConnection.dbcConnector.CommitTransaction
            End If

            If isSuccessful = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler( _
                        Reflection.MethodBase.GetCurrentMethod.Name, _
                        typConnection.dbcConnector.GetErrorException, _
                         MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return isSuccessful
    End Function

#End Region

#Region "Delete"
    ''' <summary>
    ''' Does not remove the [POSLabel] row. It sets POSGroupID to 0 and rewrites the row with the
    ''' UPDATE statement, detaching the label from its group. It then removes the label's
    ''' data-binding and click-function links keyed by its ID and ReferenceTypeID. POSGroupID is
    ''' changed on the instance passed in, so the caller's object reflects it.
    ''' </summary>
    Public Shared Function DeletePOSLabel(ByVal typPOSLabel As cls_POSLabel, _
                                         ByVal typConnection As clsConnectionVars) _
                                         As Boolean
        Dim isSuccessful As Boolean = False
        Try
            typConnection.dbcConnector.BeginTransaction()
            typPOSLabel.POSGroupID = 0
            Dim sSQL As String
            sSQL = GetSQL_Update_POSLabel(typPOSLabel, typConnection)
            isSuccessful = typConnection.dbcConnector.ExecTransaction(sSQL)
            Call clsPOSDataBinding.RemovePOSDataBindingLinksForControl(typPOSLabel.ID, typPOSLabel.ReferenceTypeID, typConnection)
            Call clsPOSClickFunction.RemovePOSClickFunctionsLinksForControl(typPOSLabel.ID, typPOSLabel.ReferenceTypeID, typConnection)

            If isSuccessful = True Then
                isSuccessful = typConnection.dbcConnector.CommitTransaction
            End If

            If isSuccessful = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return isSuccessful
    End Function
#End Region

#Region "SQL Functions"

    ''' <summary>
    ''' Builds the INSERT for the three stored columns; ID is left out because the database assigns
    ''' it, and InsertPOSLabel reads it back via Identity. Text values go through Str2SQL while
    ''' POSGroupID is concatenated as a number. On failure the string is emptied, so callers get ""
    ''' rather than a partial statement.
    ''' </summary>
    Public Shared Function GetSQL_Insert_POSLabel(ByVal typPOSLabel As DBStructure.cls_POSLabel, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typPOSLabel
                sSQL = " INSERT INTO [POSLabel] "
                sSQL += " ( "
                sSQL += "  [POSGroupID] "
                sSQL += ", [Name] "
                sSQL += ", [Description] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                sSQL += "  " & .POSGroupID
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL += " ) "
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
            sSQL = ""

        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Rewrites POSGroupID, Name and Description of the row whose ID equals typPOSLabel.ID. For ID
    ''' 7 and POSGroupID 2 the statement contains "[POSGroupID] = 2" and ends "WHERE [ID] = 7".
    ''' </summary>
    Public Shared Function GetSQL_Update_POSLabel(ByVal typPOSLabel As DBStructure.cls_POSLabel, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typPOSLabel
                sSQL = " UPDATE [POSLabel] "
                sSQL += " SET "
                sSQL += "  [POSGroupID] = " & .POSGroupID
                sSQL += ", [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL += ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL &= .ID
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
            sSQL = ""

        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Builds a DELETE by ID for the label row, returning "" on failure like the other builders.
    ''' </summary>
    Public Shared Function GetSQL_Delete_POSLabel(ByVal typPOSLabel As cls_POSLabel, _
                                      ByVal typConnection As clsConnectionVars) _
                                      As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [POSLabel] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typPOSLabel.ID

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
            sSQL = ""
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' sCondition is inserted between FROM and GROUP BY, so it may hold a WHERE clause but not
    ''' ORDER BY. For GetPOSLabel(12, ...) the text reads "... FROM [POSLabel] [PL]  WHERE [ID] = 12
    ''' GROUP BY [PL].[ID], ...". Grouping by every selected column, the key ID included, yields one
    ''' row per label.
    ''' </summary>
    Public Shared Function GetSQL_POSLabel(ByVal typConnection As clsConnectionVars, _
                                 Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try

            sSQL = " SELECT "
            sSQL += "  [PL].[ID] "
            sSQL += ", [PL].[POSGroupID] "
            sSQL += ", [PL].[Name] "
            sSQL += ", [PL].[Description] "
            sSQL += " FROM [POSLabel] [PL] "

            sSQL += sCondition
            sSQL += " GROUP BY "
            sSQL += "  [PL].[ID] "
            sSQL += ", [PL].[POSGroupID] "
            sSQL += ", [PL].[Name] "
            sSQL += ", [PL].[Description] "

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
            sSQL = ""
        End Try
        Return sSQL
    End Function


#End Region

#Region "Misc"

    ''' <summary>
    ''' Checks whether another label already uses the given name: it selects labels whose Name
    ''' equals sCode and whose ID differs from lExceptID. An edit can pass its own ID so it does not
    ''' match itself; the default 0 excludes only a row with ID 0. Returns True only when at least
    ''' one row comes back; an empty result, a query error or an exception gives False.
    ''' </summary>
    Public Shared Function IsExist_POSLabel(ByVal sCode As String, _
                         ByVal typConnection As clsConnectionVars, _
                         Optional ByVal lExceptID As Long = 0) As Boolean
        Dim bIsExist As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_POSLabel(typConnection, " WHERE [Name] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)
            Dim dsData As DataSet
            dsData = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
                Case DBConnector.TrueFalseErrorType.Error : typConnection.chlHandler.Err_Handler( _
                                        Reflection.MethodBase.GetCurrentMethod.Name, _
                                        typConnection.dbcConnector.GetErrorException, _
                                        MsgBoxStyle.Critical)
                                        Return False
                Case DBConnector.TrueFalseErrorType.True : Return False
                Case DBConnector.TrueFalseErrorType.False : Return True
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)

        End Try
        Return bIsExist
    End Function
#End Region

End Class
