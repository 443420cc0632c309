''' <summary>
''' Builds T-SQL text for the FML_FormulaContainer link table, which pairs a FormulaID with a
''' ContainerID, and runs it through the connection object's dbcConnector. Every member is Shared
''' and takes a clsConnectionVars, whose chlHandler receives each error and whose dbcConnector
''' executes statements and returns DataSets. Insert and update go from a GetSQL_* builder to
''' ExecSQL. Reads go from GetSQL_FML_FormulaContainer to GetDataSet and then either to
''' Populate_FML_FormulaContainer or straight back to the caller. Failures are reported to
''' chlHandler and not rethrown, so callers always get a string, object, DataSet or Boolean back.
''' </summary>
Public Class clsFormulaContainer


    ''' <summary>
    ''' Builds the INSERT from the object's FormulaID and ContainerID only, so the object's ID is
    ''' not written by this statement.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FML_FormulaContainer(ByVal typFML_FormulaContainer As cls_FML_FormulaContainer, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typFML_FormulaContainer

                sSQL = " INSERT INTO [FML_FormulaContainer] "
                sSQL &= " ( "
                sSQL &= "  [FormulaID] "
                sSQL &= ", [ContainerID] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                ' Values are concatenated with no quotes, so the statement depends on each value
                ' rendering as a numeric literal; for FormulaID 12 and ContainerID 3 the VALUES
                ' list becomes ( 12, 3 ).
                sSQL &= "  " & .FormulaID
                sSQL &= ", " & .ContainerID
                sSQL &= " ) "

            End With
        Catch ex As Exception
            ' On any exception the builder returns an EXEC LogCriticalError call naming this
            ' method instead of the partial statement, so a caller that executes the result runs
            ' that call in place of the insert.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    Public Shared Function GetSQL_Update_FML_FormulaContainer(ByVal typFML_FormulaContainer As cls_FML_FormulaContainer, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typFML_FormulaContainer

                sSQL = " UPDATE [FML_FormulaContainer] "
                sSQL &= " SET "
                ' For ID 7, FormulaID 12 and ContainerID 3 the result reads UPDATE
                ' [FML_FormulaContainer] SET [FormulaID] = 12, [ContainerID] = 3 WHERE [ID] = 7,
                ' with extra spaces.
                sSQL &= "  [FormulaID] = " & .FormulaID
                sSQL &= ", [ContainerID] = " & .ContainerID
                sSQL &= " WHERE "

                sSQL &= " [ID] "
                sSQL &= " = "
                ' Only the row whose ID matches the object's ID is changed, so the object must
                ' carry the ID of an existing row.
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    Public Shared Function GetSQL_Delete_FML_FormulaContainer(ByVal typFML_FormulaContainer As cls_FML_FormulaContainer, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try

            ' Deletes by ID alone, and the other fields of the passed object are ignored.
            sSQL = " DELETE [FML_FormulaContainer] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typFML_FormulaContainer.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Returns the link rows joined to their container's code, description, capacity and type, with
    ''' sCondition appended verbatim after the join.
    ''' </summary>
    Public Shared Function GetSQL_FML_FormulaContainer(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL &= "  [FML_FormulaContainer].[ID] "
            sSQL &= ", [FML_FormulaContainer].[FormulaID] "
            sSQL &= ", [FML_FormulaContainer].[ContainerID] "
            sSQL &= ", [FML_Container].[Code] AS [ContainerCode]"
            sSQL &= ", [FML_Container].[Description] AS [ContainerDesc]"
            sSQL &= ", [FML_Container].[Capacity] "
            sSQL &= ", [FML_Container].[Type] AS ContainerType "
            sSQL &= " FROM [FML_FormulaContainer] "
            ' LEFT JOIN keeps a link row even when its ContainerID has no matching FML_Container
            ' row, and the container columns then come back as NULL.
            sSQL &= " LEFT JOIN FML_Container ON FML_Container.ID = FML_FormulaContainer.ContainerID "

            ' sCondition needs its own leading space and keyword, as in " WHERE
            ' FML_FormulaContainer.FormulaID = 5". Both joined tables have an ID column, so a bare
            ' [ID] in the condition would be ambiguous.
            sSQL &= sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    Public Shared Function GetFML_FormulaContainer(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_FML_FormulaContainer
        Dim typFML_FormulaContainer As New cls_FML_FormulaContainer
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_FML_FormulaContainer(typConnection, sSearchClause)
            ' Only the first row of the result is mapped, even when the clause matches several
            ' rows.
            typFML_FormulaContainer = clsFormulaContainer.Populate_FML_FormulaContainer(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        ' On an empty result or an error this is the freshly constructed object, carrying whatever
        ' defaults cls_FML_FormulaContainer gives it.
        Return typFML_FormulaContainer
    End Function

    Public Shared Function GetFormulaContainers(ByVal lFormulaID As Long, ByVal typConnection As clsConnectionVars) As DataSet
        Dim dtsData As New DataSet
        Try
            Dim sSQL As String = ""
            ' lFormulaID is a Long, so the WHERE clause always receives a numeric literal.
            sSQL = GetSQL_FML_FormulaContainer(typConnection, " WHERE FML_FormulaContainer.FormulaID = " & lFormulaID)
            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)
            ' Only the Error state is reported; both the empty and the non-empty DataSet go on to
            ' SetDefault.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsData) = DBConnector.TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                gcmlFunction.SetDefault(dtsData, "")
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        ' The DataSet is returned even after an error, so callers receive either what GetDataSet
        ' produced or the empty DataSet created above.
        Return dtsData
    End Function

    Public Shared Function UpdateFML_FormulaContainer(ByVal typFML_FormulaContainer As cls_FML_FormulaContainer, ByVal typConnection As clsConnectionVars) As Boolean
        UpdateFML_FormulaContainer = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_FML_FormulaContainer(typFML_FormulaContainer, typConnection)
            ' The result comes from ExecSQL; when the builder failed, the statement executed is
            ' the LogCriticalError call rather than the update.
            UpdateFML_FormulaContainer = typConnection.dbcConnector.ExecSQL(sSQL)
            ' A False result from ExecSQL is reported with the connector's stored exception, since
            ' no .NET exception reaches the Catch in that case.
            If UpdateFML_FormulaContainer = False Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function InsertFML_FormulaContainer(ByVal typFML_FormulaContainer As cls_FML_FormulaContainer, ByVal typConnection As clsConnectionVars) As Boolean
        InsertFML_FormulaContainer = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_FML_FormulaContainer(typFML_FormulaContainer, typConnection)
            ' Follows the same path as UpdateFML_FormulaContainer, with ExecSQL's Boolean as the
            ' result.
            InsertFML_FormulaContainer = typConnection.dbcConnector.ExecSQL(sSQL)
            If InsertFML_FormulaContainer = False Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' lRow picks which row of the first table to map, and defaults to the first row.
    ''' </summary>
    Public Shared Function Populate_FML_FormulaContainer(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FML_FormulaContainer
        Dim typFML_FormulaContainer As New cls_FML_FormulaContainer
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                ' An empty DataSet is not treated as an error; the new object is returned
                ' untouched.
                Case DBConnector.TrueFalseErrorType.True
                Case DBConnector.TrueFalseErrorType.False
                    ' An lRow past the last row raises an exception that the Catch reports, and
                    ' the new object is then returned unfilled.
                    With dtsDataset.Tables(0).Rows(lRow)
                        typFML_FormulaContainer.ID = .Item("ID")
                        typFML_FormulaContainer.FormulaID = .Item("FormulaID")
                        typFML_FormulaContainer.ContainerID = .Item("ContainerID")
                    End With
                Case Else
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFML_FormulaContainer
    End Function

End Class
