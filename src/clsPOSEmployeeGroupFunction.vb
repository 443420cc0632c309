''' <summary>
''' Maps rows of the POSEmployeeGroupFunction table to cls_POSEmployeeGroupFunction objects and
''' back; each row links an employee group to a reference ID and a reference type. Reads go from
''' GetPOSEmployeeGroupFunction(s) through GetSQL_POSEmployeeGroupFunction to build a SELECT, then
''' through the connector's GetDataSet into the Populate methods, which copy the columns by name.
''' Writes build a statement with a GetSQL_ method and run it through a begin, execute, then commit
''' or rollback sequence on the connector held by typConnection. Failures are reported through
''' typConnection.chlHandler.Err_Handler instead of being thrown, so callers get a default object,
''' an empty or partial list, or False.
''' </summary>
Public Class clsPOSEmployeeGroupFunction

    ''' <summary>
    ''' Copies one row, chosen by iRow and defaulting to the first, of the dataset's first table
    ''' into a new object.
    ''' </summary>
    Public Shared Function Populate_POSEmployeeGroupFunction(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_POSEmployeeGroupFunction
        Dim returnPOSEmployeeGroupFunctionArray As New cls_POSEmployeeGroupFunction

        Try
            ' Only the False (not empty) and Error results are handled, so an empty dataset falls
            ' through and the caller gets a freshly constructed object with default values.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case DBConnector.TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(iRow)
                        returnPOSEmployeeGroupFunctionArray.ID = .Item("ID")
                        returnPOSEmployeeGroupFunctionArray.POSEmployeeGroupID = .Item("POSEmployeeGroupID")
                        returnPOSEmployeeGroupFunctionArray.ReferenceID = .Item("ReferenceID")
                        returnPOSEmployeeGroupFunctionArray.ReferenceTypeID = .Item("ReferenceTypeID").ToString
                    End With

                Case DBConnector.TrueFalseErrorType.Error
                    ' The connector keeps the exception from its last failed operation, and that
                    ' exception is what gets reported here.
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)

        End Try

        ' After a caught exception this is whatever was assigned before the failure, so some
        ' fields may be filled and others left at their defaults.
        Return returnPOSEmployeeGroupFunctionArray
    End Function

    ''' <summary>
    ''' Builds one object per row of the first table, in row order.
    ''' </summary>
    Public Shared Function Populate_POSEmployeeGroupFunctions(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As List(Of cls_POSEmployeeGroupFunction)
        Dim returnPOSEmployeeGroupFunctionArray As New List(Of cls_POSEmployeeGroupFunction)

        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case DBConnector.TrueFalseErrorType.False
                    ' The loop reads every row of Tables(0), so an empty table gives an empty
                    ' list, not Nothing.
                    For Each row As DataRow In dtsDataset.Tables(0).Rows
                        Dim typPOSEmployeeGroupFunction As New cls_POSEmployeeGroupFunction
                        With row
                            typPOSEmployeeGroupFunction.ID = .Item("ID")
                            typPOSEmployeeGroupFunction.POSEmployeeGroupID = .Item("POSEmployeeGroupID").ToString
                            typPOSEmployeeGroupFunction.ReferenceID = .Item("ReferenceID").ToString
                            typPOSEmployeeGroupFunction.ReferenceTypeID = .Item("ReferenceTypeID").ToString

                            ' Each object is added only after all four fields are set, so an
                            ' exception on a later row leaves the earlier, complete rows in the
                            ' returned list.
                            returnPOSEmployeeGroupFunctionArray.Add(typPOSEmployeeGroupFunction)

                        End With

                    Next

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)

        End Try

        Return returnPOSEmployeeGroupFunctionArray
    End Function

    ''' <summary>
    ''' Returns True only when both the UPDATE and the commit succeed; any other outcome rolls the
    ''' transaction back and reports the error.
    ''' </summary>
    Public Shared Function UpdatePOSEmployeeGroupFunction(ByVal typPOSEmployeeGroupFunction As cls_POSEmployeeGroupFunction, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnReturn As Boolean = False
        Try
            Dim sSQL As String = ""

            ' The transaction is opened before the SQL is built, so the rollback calls below
            ' always have an open transaction to undo.
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Update_POSEmployeeGroupFunction(typPOSEmployeeGroupFunction, typConnection)

            blnReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

            If blnReturn = True Then
                ' blnReturn is overwritten with the commit result, so a successful execute
                ' followed by a failed commit still ends as False.
                blnReturn = typConnection.dbcConnector.CommitTransaction()
            End If

            If blnReturn = False Then
                ' A failed execute and a failed commit both end up here, because the commit is
                ' skipped when the execute fails.
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If
        Catch ex As Exception
            ' An exception anywhere after BeginTransaction also undoes the open transaction before
            ' it is reported.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return blnReturn

    End Function

    ''' <summary>
    ''' Same begin, execute, commit sequence as the update, but it runs the INSERT built from the
    ''' object.
    ''' </summary>
    Public Shared Function InsertPOSEmployeeGroupFunction(ByVal typPOSEmployeeGroupFunction As cls_POSEmployeeGroupFunction, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnReturn As Boolean = False
        Try
            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Insert_POSEmployeeGroupFunction(typPOSEmployeeGroupFunction, typConnection)

            blnReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

            If blnReturn = True Then
                blnReturn = typConnection.dbcConnector.CommitTransaction()
            End If

            If blnReturn = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                ' The stored connector error is cleared once it has been reported, so a later
                ' failure report does not pick it up again.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return blnReturn

    End Function

    ''' <summary>
    ''' Deletes by employee group, not by row: the Long overload of the delete builder matches on
    ''' POSEmployeeGroupID, so every function row of that group goes in one transaction.
    ''' </summary>
    Public Shared Function DeletePOSEmployeeGroupFunction(ByVal lEmployeeGroupID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnReturn As Boolean = False
        Try
            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()
            ' Passing a Long selects the overload that filters on POSEmployeeGroupID, not the one
            ' taking an object and filtering on ID.
            sSQL = GetSQL_Delete_POSEmployeeGroupFunction(lEmployeeGroupID, typConnection)

            blnReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

            If blnReturn = True Then
                blnReturn = typConnection.dbcConnector.CommitTransaction()
            End If

            If blnReturn = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return blnReturn

    End Function


    ''' <summary>
    ''' ID is not written, so the new row's key comes from the table itself. Values are concatenated
    ''' without quotes and must render as numeric literals.
    ''' </summary>
    Public Shared Function GetSQL_Insert_POSEmployeeGroupFunction(ByVal typPOSEmployeeGroupFunction As cls_POSEmployeeGroupFunction, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typPOSEmployeeGroupFunction

                sSQL = " INSERT INTO [POSEmployeeGroupFunction] "
                sSQL &= " ( "
                sSQL &= "  [POSEmployeeGroupID] "
                sSQL &= ", [ReferenceTypeID] "
                sSQL &= ", [ReferenceID] "
                sSQL &= " ) "

                sSQL &= " VALUES "

                sSQL &= " ( "
                ' For POSEmployeeGroupID 5, ReferenceTypeID 2 and ReferenceID 17 the values part
                ' reads ( 5, 2, 17 ).
                sSQL &= "  " & .POSEmployeeGroupID
                sSQL &= ", " & .ReferenceTypeID
                sSQL &= ", " & .ReferenceID
                sSQL &= " ) "

            End With
        Catch ex As Exception
            ' On failure the caller gets a statement that runs LogCriticalError with this method's
            ' name, not a half-built INSERT, so executing the result still produces valid SQL.
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Rewrites all three data columns of the single row whose ID matches the object's ID.
    ''' </summary>
    Public Shared Function GetSQL_Update_POSEmployeeGroupFunction(ByVal typPOSEmployeeGroupFunction As cls_POSEmployeeGroupFunction, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typPOSEmployeeGroupFunction

                sSQL = " UPDATE [POSEmployeeGroupFunction] "
                sSQL &= " SET "
                sSQL &= "  [POSEmployeeGroupID] = " & .POSEmployeeGroupID
                sSQL &= ", [ReferenceTypeID] = " & .ReferenceTypeID
                sSQL &= ", [ReferenceID] = " & .ReferenceID
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                ' With ID 9 the statement ends with WHERE [ID] = 9.
                sSQL &= .ID

            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Removes a single row, matched on the object's ID.
    ''' </summary>
    Public Shared Function GetSQL_Delete_POSEmployeeGroupFunction(ByVal typPOSEmployeeGroupFunction As cls_POSEmployeeGroupFunction, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try

            sSQL = " DELETE [POSEmployeeGroupFunction] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typPOSEmployeeGroupFunction.ID


        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Matches on POSEmployeeGroupID, so one call removes every row of that group.
    ''' </summary>
    Public Shared Function GetSQL_Delete_POSEmployeeGroupFunction(ByVal lEmployeeGroupID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try

            sSQL = " DELETE [POSEmployeeGroupFunction] "
            sSQL &= " WHERE "
            sSQL &= " [POSEmployeeGroupID] = " & lEmployeeGroupID


        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Columns are always selected in the same order: ID, POSEmployeeGroupID, ReferenceTypeID,
    ''' ReferenceID.
    ''' </summary>
    Public Shared Function GetSQL_POSEmployeeGroupFunction(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [POSEmployeeGroupID] "
            sSQL &= ", [ReferenceTypeID] "
            sSQL &= ", [ReferenceID] "
            sSQL &= " FROM [POSEmployeeGroupFunction] "
            ' The condition is appended verbatim after the FROM clause, so it must carry its own
            ' keyword, as in " WHERE [ID] = 3". An empty condition selects the whole table.
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' The Long argument selects this overload over the String one; the ID is turned into a clause
    ''' and passed on to that overload.
    ''' </summary>
    Public Shared Function GetPOSEmployeeGroupFunction(ByVal lPOSEmployeeGroupFunctionID As Long, ByVal typConnection As clsConnectionVars) As cls_POSEmployeeGroupFunction
        Dim typPOSEmployeeGroupFunction As New cls_POSEmployeeGroupFunction
        Try
            ' For ID 42 the clause passed on is " WHERE [ID] = 42".
            typPOSEmployeeGroupFunction = GetPOSEmployeeGroupFunction(" WHERE [ID] = " & lPOSEmployeeGroupFunctionID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return typPOSEmployeeGroupFunction
    End Function

    ''' <summary>
    ''' Returns only the first matching row, because Populate_POSEmployeeGroupFunction is called
    ''' with its default iRow of 0. With no match, the result is a default object.
    ''' </summary>
    Public Shared Function GetPOSEmployeeGroupFunction(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_POSEmployeeGroupFunction
        Dim typPOSEmployeeGroupFunction As New cls_POSEmployeeGroupFunction
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_POSEmployeeGroupFunction(typConnection, sSearchClause)

            ' The dataset goes straight into the populate method, so empty and error results are
            ' handled there, not here.
            typPOSEmployeeGroupFunction = Populate_POSEmployeeGroupFunction(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return typPOSEmployeeGroupFunction
    End Function


    ''' <summary>
    ''' Returns one object for every row that matches the clause. An empty clause returns the whole
    ''' table.
    ''' </summary>
    Public Shared Function GetPOSEmployeeGroupFunctions(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As List(Of cls_POSEmployeeGroupFunction)
        Dim typPOSEmployeeGroupFunctionArray As New List(Of cls_POSEmployeeGroupFunction)
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_POSEmployeeGroupFunction(typConnection, sSearchClause)

            ' Rows are added in the order the dataset returns them; the SELECT has no ORDER BY
            ' unless the clause adds one.
            typPOSEmployeeGroupFunctionArray = Populate_POSEmployeeGroupFunctions(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return typPOSEmployeeGroupFunctionArray
    End Function

End Class
