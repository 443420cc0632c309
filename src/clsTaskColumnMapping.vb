' Reads and writes rows of the TaskColumnMapping table, and looks up mapping lines joined to their
' header and Param rows. Every statement is built by string concatenation. Numbers are appended as
' they are, text field values and file formats pass through the connector's Str2SQL, and
' caller-supplied condition clauses are appended as given. Reads go from a GetSQL_ builder to the
' connector's GetDataSet, GetDataTable or GetDataView, and Populate_TaskColumnMapping fills single
' records. Writes run one built statement through begin, execute and commit on the connector held
' by clsConnectionVars, and roll back on failure. Errors go to the connection's chlHandler, and
' the method then returns an empty string, False or a default object.
Imports DBConnector
Imports ICS_Security.clsSecurity

Public Class clsTaskColumnMapping

#Region "TaskColumnMapping Data Access"
    ''' <summary>
    ''' Reads only row iRow of the first table. An index past the last row throws inside the Try, so
    ''' the Catch reports it and the new, unfilled object is returned.
    ''' </summary>
    Public Overloads Shared Function Populate_TaskColumnMapping(ByVal dtsDataset As System.Data.DataSet,
                                                         ByVal typConnection As clsConnectionVars,
                                                         Optional ByVal iRow As Integer = 0) As cls_TaskColumnMapping
        '------------------------------------------------------------------
        ' Purpose:  Returns a cls_TaskColumnMapping object populated from
        '           a dataset.
        ' Inputs:   dtsDataset = DataSet to be worked with
        '           typConnection = connection variables
        '           iRow = Optional dataset row (Defaults to 0)
        ' Output:   cls_TaskColumnMapping object populated
        '------------------------------------------------------------------
        Dim typReturn As New cls_TaskColumnMapping
        Try
            '------------------------------------------------------------
            'Check if anything came back in the dataset...
            '------------------------------------------------------------
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.True
                    'No rows found in the database
                Case TrueFalseErrorType.False
                    'Record has been found in the database
                    With dtsDataset.Tables(0).Rows(iRow)
                        ' Fields are set one at a time. A conversion failure part-way, such as
                        ' CLng on a DBNull HeaderID, leaves ID already set and the later fields
                        ' unfilled when the Catch returns the object.
                        typReturn.ID = CLng(.Item("ID"))
                        typReturn.HeaderID = CLng(.Item("HeaderID"))
                        typReturn.ColumnID = CLng(.Item("ColumnID"))
                        ' ToString turns a DBNull ColumnIn into an empty string instead of
                        ' throwing.
                        typReturn.ColumnIn = .Item("ColumnIn").ToString()
                    End With
                Case TrueFalseErrorType.Error
                    'Error on call
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch excError As Exception
            '--------------------------------------------------------------------
            'We have an error on the process
            '--------------------------------------------------------------------
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        ' An object comes back on every path, so the return value alone does not show whether a
        ' row was found, no row matched or an error was reported.
        Return typReturn
    End Function

    ''' <summary>
    ''' Runs the statement from GetSQL_Update_TaskColumnMapping as a one-statement transaction on
    ''' the shared connector. The result is True only when both the execute and the commit succeed.
    ''' </summary>
    Public Shared Function UpdateTaskColumnMapping(ByVal typTaskColumnMapping As cls_TaskColumnMapping,
                                             ByVal typConnection As clsConnectionVars) As Boolean
        '-------------------------------------------------------------------
        'Purpose:    To update a TaskColumnMapping
        'Input:      cls_TaskColumnMapping object
        'Output:     True if successful
        '-------------------------------------------------------------------
        Dim bReturn As Boolean = False
        Try
            Dim strSQL As String = ""
            ' The transaction is opened before anything else, so both failure paths below, the Not
            ' bReturn branch and the Catch, call RollbackTransaction.
            typConnection.dbcConnector.BeginTransaction()
            strSQL = GetSQL_Update_TaskColumnMapping(typTaskColumnMapping, typConnection)
            '-------------------------------------------------------------------
            'Now to run the SQL and commit
            '-------------------------------------------------------------------
            bReturn = typConnection.dbcConnector.ExecTransaction(strSQL)
            ' The commit is tried only after a successful execute. Its result replaces bReturn, so
            ' a failed commit also takes the rollback branch.
            If bReturn Then
                bReturn = typConnection.dbcConnector.CommitTransaction()
            End If
            If Not bReturn Then
                typConnection.dbcConnector.RollbackTransaction()
                ' A False result carries no exception of its own, so the exception stored on the
                ' connector is what gets reported.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch excError As Exception
            'If error exists simply roll back entire transaction
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Same begin, execute and commit sequence as UpdateTaskColumnMapping, using the insert
    ''' builder. The new row's ID is not read back, so typTaskColumnMapping.ID is unchanged after a
    ''' successful insert.
    ''' </summary>
    Public Shared Function InsertTaskColumnMapping(ByVal typTaskColumnMapping As cls_TaskColumnMapping,
                                             ByVal typConnection As clsConnectionVars) As Boolean
        '-------------------------------------------------------------------
        'Purpose:    To insert a TaskColumnMapping
        'Input:      cls_TaskColumnMapping object
        'Output:     True if successful
        '-------------------------------------------------------------------
        Dim bReturn As Boolean = False
        Try
            Dim strSQL As String = ""
            typConnection.dbcConnector.BeginTransaction()
            strSQL = GetSQL_Insert_TaskColumnMapping(typTaskColumnMapping, typConnection)
            '-------------------------------------------------------------------
            'Now to run the SQL and commit
            '-------------------------------------------------------------------
            bReturn = typConnection.dbcConnector.ExecTransaction(strSQL)
            If bReturn Then
                bReturn = typConnection.dbcConnector.CommitTransaction()
            End If
            If Not bReturn Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Unlike the update path, the connector's stored error is cleared here once it has
                ' been reported.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch excError As Exception
            'If error exists simply roll back entire transaction
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Builds the INSERT from HeaderID, ColumnID and ColumnIn. ID is not in the column list, so the
    ''' object's ID plays no part. For HeaderID 5 and ColumnID 12, the VALUES part reads " (   5,
    ''' 12, " followed by Str2SQL of ColumnIn and " ) ".
    ''' </summary>
    Public Shared Function GetSQL_Insert_TaskColumnMapping(ByVal typTaskColumnMapping As cls_TaskColumnMapping, ByVal typConnection As clsConnectionVars) As String
        '--------------------------------------------------------------------
        ' Purpose:    Returns a string which can be used to insert a
        '             record into the database
        ' Inputs:     cls_TaskColumnMapping object
        '             clsConnectionVars object
        ' Outputs:    string containing SQL
        '--------------------------------------------------------------------
        Dim strSQL As String = ""
        Try
            Dim typObject As cls_TaskColumnMapping = typTaskColumnMapping

            '---------------------------------------------------------------
            'Start building the SQL
            '---------------------------------------------------------------
            strSQL = " INSERT INTO [TaskColumnMapping] "
            strSQL = strSQL & " ( "
            strSQL = strSQL & "  [HeaderID] "
            strSQL = strSQL & ", [ColumnID] "
            strSQL = strSQL & ", [ColumnIn] "
            strSQL = strSQL & " ) "
            strSQL = strSQL & " VALUES "
            strSQL = strSQL & " ( "
            ' Concatenating a Long with & writes its decimal digits, so numeric fields need no
            ' quoting.
            strSQL = strSQL & "  " & typObject.HeaderID
            strSQL = strSQL & ", " & typObject.ColumnID
            strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(typObject.ColumnIn)
            strSQL = strSQL & " ) "
            ' Clears only the local alias; the caller's object is left as it was.
            typObject = Nothing
        Catch excError As Exception
            '------------------------------------------------------------------------
            'We have an error on the process
            '------------------------------------------------------------------------
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
            ' An empty string is the failure signal returned to the caller.
            strSQL = ""
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Writes HeaderID, ColumnID and ColumnIn onto the row whose key equals the object's ID, so ID
    ''' must hold the stored row's key. For ID 7 the statement ends " WHERE  [ID]  = 7".
    ''' </summary>
    Public Shared Function GetSQL_Update_TaskColumnMapping(ByVal typTaskColumnMapping As cls_TaskColumnMapping, ByVal typConnection As clsConnectionVars) As String
        '--------------------------------------------------------------------
        ' Purpose:    Returns a string which can be used to update a
        '             record in the database
        ' Inputs:     cls_TaskColumnMapping object
        '             clsConnectionVars object
        ' Outputs:    string containing SQL
        '--------------------------------------------------------------------
        Dim strSQL As String = ""
        Try
            Dim typObject As cls_TaskColumnMapping = typTaskColumnMapping

            '---------------------------------------------------------------
            'Start building the SQL
            '---------------------------------------------------------------
            strSQL = " UPDATE [TaskColumnMapping] "
            strSQL = strSQL & " SET "
            strSQL = strSQL & "  [HeaderID] = " & typObject.HeaderID
            strSQL = strSQL & ", [ColumnID] = " & typObject.ColumnID
            strSQL = strSQL & ", [ColumnIn] = " & typConnection.dbcConnector.Str2SQL(typObject.ColumnIn)
            strSQL = strSQL & " WHERE "
            strSQL = strSQL & " [ID] "
            strSQL = strSQL & " = "
            strSQL = strSQL & typObject.ID
            typObject = Nothing
        Catch excError As Exception
            '------------------------------------------------------------------------
            'We have an error on the process
            '------------------------------------------------------------------------
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
            strSQL = ""
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Builds a delete for the one row matching the object's ID. A Nothing object throws when .ID
    ''' is read, and the Catch then returns an empty string. This only builds the SQL; nothing is
    ''' executed here.
    ''' </summary>
    Public Overloads Shared Function GetSQL_Delete_TaskColumnMapping(ByVal typTaskColumnMapping As cls_TaskColumnMapping, ByVal typConnection As clsConnectionVars) As String
        '------------------------------------------------------------------
        'Purpose:    To produce the delete SQL for a TaskColumnMapping
        'Input:      cls_TaskColumnMapping object, clsConnectionVars object
        'Output:     String containing the SQL.
        '------------------------------------------------------------------
        Dim strSQL As String = ""
        Try
            strSQL = " DELETE [TaskColumnMapping] "
            strSQL = strSQL & " WHERE "
            strSQL = strSQL & " [ID] = " & typTaskColumnMapping.ID
            Return strSQL
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
            strSQL = ""
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Filters on HeaderID instead of ID, so every mapping line of that header is removed at once.
    ''' For lHeaderID 3 the text is " DELETE [TaskColumnMapping]  WHERE  [HeaderID] = 3".
    ''' </summary>
    Public Overloads Shared Function GetSQL_Delete_TaskColumnMapping(ByVal lHeaderID As Long, ByVal typConnection As clsConnectionVars) As String
        '------------------------------------------------------------------
        'Purpose:    To produce the delete SQL for all TaskColumnMapping
        '            rows of a header
        'Input:      Header ID, clsConnectionVars object
        'Output:     String containing the SQL.
        '------------------------------------------------------------------
        Dim strSQL As String = ""
        Try
            strSQL = " DELETE [TaskColumnMapping] "
            strSQL = strSQL & " WHERE "
            strSQL = strSQL & " [HeaderID] = " & lHeaderID
            Return strSQL
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
            strSQL = ""
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' sCondition is appended straight after the FROM clause, so it must bring its own leading
    ''' space and keyword, as in " WHERE [ID] = 7". The default empty string selects every row.
    ''' </summary>
    Public Shared Function GetSQL_TaskColumnMapping(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        '------------------------------------------------------------------------------------
        'Purpose:   To create the SQL.
        'Input:     clsConnectionVars object
        '           Optional String of conditions
        '------------------------------------------------------------------------------------
        Dim strSQL As String = ""
        Try
            '----------------------------------------------------------------------
            'First build strSQL string
            '----------------------------------------------------------------------
            strSQL = " SELECT "
            strSQL = strSQL & "  [ID] "
            strSQL = strSQL & ", [HeaderID] "
            strSQL = strSQL & ", [ColumnID] "
            strSQL = strSQL & ", [ColumnIn] "
            strSQL = strSQL & " FROM [TaskColumnMapping] "
            strSQL = strSQL & sCondition
            Return strSQL
        Catch excError As Exception
            '-------------------------------------------------------------------
            'We have an error on the process
            '-------------------------------------------------------------------
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
            strSQL = ""
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Wraps the ID in a WHERE clause and hands off to the string overload, so both lookups share
    ''' one query and population path.
    ''' </summary>
    Public Shared Function GetTaskColumnMapping(ByVal lTaskColumnMappingID As Long, ByVal typConnection As clsConnectionVars) As cls_TaskColumnMapping
        Dim typReturn As New cls_TaskColumnMapping
        Try

            '--------------------------------------------------------------
            'Now to load a dataset and populate the TaskColumnMapping
            '--------------------------------------------------------------
            typReturn = GetTaskColumnMapping(" WHERE [ID] = " & lTaskColumnMappingID, typConnection)

        Catch excError As Exception
            '-------------------------------------------------------------------------------
            'We have encountered an error.
            '-------------------------------------------------------------------------------
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function

    ''' <summary>
    ''' Only row 0 of the result is used, since Populate_TaskColumnMapping is called with its
    ''' default row. A clause matching several rows therefore returns one of them, and no ORDER BY
    ''' decides which.
    ''' </summary>
    Public Shared Function GetTaskColumnMapping(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_TaskColumnMapping
        Dim typReturn As New cls_TaskColumnMapping
        Try
            Dim dtsTaskColumnMapping As System.Data.DataSet
            Dim strSQL As String = ""
            strSQL = GetSQL_TaskColumnMapping(typConnection, sSearchClause)
            dtsTaskColumnMapping = typConnection.dbcConnector.GetDataSet(strSQL)
            typReturn = Populate_TaskColumnMapping(dtsTaskColumnMapping, typConnection)
        Catch excError As Exception
            '-------------------------------------------------------------------------------
            'We have encountered an error.
            '-------------------------------------------------------------------------------
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function

#End Region
#Region "TaskColumnMapping Utility functions"

    ''' <summary>
    ''' Returns the ColumnIn mapped to one output column for a given task, principal and file
    ''' format, using the joined query from GetSQL_MappingColumns. The result is an empty string
    ''' when nothing matches, when an error is reported, or when ColumnIn is null.
    ''' </summary>
    Public Shared Function GetColumnIn(
        ByVal lScheduledTaskID As Long, ByVal lPrincipalID As Long, ByVal sFileFormat As String,
        ByVal sColumnOut As String, ByVal typConnection As clsConnectionVars, Optional bRemoveSpaces As Boolean = False) As String
        Dim sReturn As String = ""
        Try
            Dim dtsColumnIn As System.Data.DataSet
            Dim strSQL As String = ""
            Dim strCondition As String = ""
            strCondition = strCondition & " WHERE [ScheduledTaskID] = " & lScheduledTaskID
            strCondition = strCondition & " AND   [PrincipalID] = " & lPrincipalID
            strCondition = strCondition & " AND   [FileFormat] = " & typConnection.dbcConnector.Str2SQL(sFileFormat)
            ' With bRemoveSpaces set, spaces are stripped only from the stored ColumnOut, not from
            ' sColumnOut, so the caller must pass the name without spaces. A stored "Order No"
            ' then matches "OrderNo" but not "Order No".
            If bRemoveSpaces Then
                strCondition = strCondition & " AND   REPLACE([ColumnOut], ' ', '') = " & typConnection.dbcConnector.Str2SQL(sColumnOut)
            Else
                strCondition = strCondition & " AND   [ColumnOut] = " & typConnection.dbcConnector.Str2SQL(sColumnOut)
            End If
            strSQL = GetSQL_MappingColumns(typConnection, strCondition)
            dtsColumnIn = typConnection.dbcConnector.GetDataSet(strSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsColumnIn)
                ' No match leaves sReturn as the empty string.
                Case TrueFalseErrorType.True

                Case TrueFalseErrorType.False
                    ' Takes the first matching row. The query has no ORDER BY, so with several
                    ' matches the choice of row is not fixed here.
                    sReturn = dtsColumnIn.Tables(0).Rows(0).Item("ColumnIn").ToString()
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch excError As Exception
            '-------------------------------------------------------------------
            'Fire up an error
            '-------------------------------------------------------------------
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' Returns every mapping line for the task, principal and file format as a DataTable, including
    ''' ColumnOut and ColOrder from the Param join. Unlike the DataView variant, it does not inspect
    ''' the result, and an exception leaves the empty table created above.
    ''' </summary>
    Public Shared Function GetMappingColumnsDataTable(
        ByVal lScheduledTaskID As Long, ByVal lPrincipalID As Long, ByVal sFileFormat As String,
        ByVal typConnection As clsConnectionVars) As DataTable
        Dim typReturn As New DataTable

        Try

            Dim strSQL As String = ""
            Dim strCondition As String = ""
            strCondition = strCondition & " WHERE [ScheduledTaskID] = " & lScheduledTaskID
            strCondition = strCondition & " AND   [PrincipalID] = " & lPrincipalID
            strCondition = strCondition & " AND   [FileFormat] = " & typConnection.dbcConnector.Str2SQL(sFileFormat)
            strSQL = GetSQL_MappingColumns(typConnection, strCondition)
            typReturn = typConnection.dbcConnector.GetDataTable(strSQL)

        Catch excError As Exception
            '-------------------------------------------------------------------
            'Fire up an error
            '-------------------------------------------------------------------
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return typReturn
    End Function
    ''' <summary>
    ''' Uses the same filter as GetMappingColumnsDataTable but returns a DataView. Rows come back in
    ''' no defined order, so a caller that needs ColOrder sequence has to set the view's Sort.
    ''' </summary>
    Public Shared Function GetMappingColumnsDataView(
        ByVal lScheduledTaskID As Long, ByVal lPrincipalID As Long, ByVal sFileFormat As String,
        ByVal typConnection As clsConnectionVars) As DataView
        Dim typReturn As New DataView
        Try
            Dim strSQL As String = ""
            Dim strCondition As String = ""
            strCondition = strCondition & " WHERE [ScheduledTaskID] = " & lScheduledTaskID
            strCondition = strCondition & " AND   [PrincipalID] = " & lPrincipalID
            strCondition = strCondition & " AND   [FileFormat] = " & typConnection.dbcConnector.Str2SQL(sFileFormat)
            strSQL = GetSQL_MappingColumns(typConnection, strCondition)
            typReturn = typConnection.dbcConnector.GetDataView(strSQL)
            ' A view without a table is taken as the sign that GetDataView failed, and the
            ' connector's stored error is reported. The view is returned either way.
            If typReturn.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch excError As Exception
            '-------------------------------------------------------------------
            'Fire up an error
            '-------------------------------------------------------------------
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function
    ''' <summary>
    ''' Puts the join of mapping lines to their header and Param rows inside a derived table. The
    ''' caller's condition can then filter on the aliases ColumnOut and ColOrder, and on header
    ''' columns, without table prefixes.
    ''' </summary>
    Public Shared Function GetSQL_MappingColumns(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        '------------------------------------------------------------------
        ' Purpose:    Returns a string which can be used to select a column based upon the required search criteria
        ' Inputs:     clsConnectionVars object
        '             Optional search parameters string
        ' Outputs:    String containing strSQL
        '------------------------------------------------------------------
        Dim strSQL As String = ""

        Try
            '----------------------------------------------------------------------
            'First build strSQL string
            '----------------------------------------------------------------------

            strSQL = strSQL & " SELECT * FROM ( " & vbCrLf
            strSQL = strSQL & " SELECT " & vbCrLf
            strSQL = strSQL & "     Map.ID " & vbCrLf
            strSQL = strSQL & " " & vbTab & ", Map.HeaderID " & vbCrLf
            strSQL = strSQL & " " & vbTab & ", Map.ColumnID " & vbCrLf
            strSQL = strSQL & " " & vbTab & ", Map.ColumnIn " & vbCrLf
            ' ColumnOut is the Param row's TextField1 and ColOrder is its Numfield2. The outer
            ' condition refers to these aliases, not to the Param column names.
            strSQL = strSQL & " " & vbTab & ", Cols.TextField1 AS ColumnOut " & vbCrLf
            strSQL = strSQL & " " & vbTab & ", Cols.Numfield2 AS ColOrder " & vbCrLf
            strSQL = strSQL & " " & vbTab & ", Hdr.ScheduledTaskID " & vbCrLf
            strSQL = strSQL & " " & vbTab & ", Hdr.PrincipalID " & vbCrLf
            strSQL = strSQL & " " & vbTab & ", Hdr.FileFormat " & vbCrLf
            strSQL = strSQL & " FROM TaskColumnMapping Map " & vbCrLf
            ' The LEFT JOINs keep mapping lines whose header or Param row is missing. Those lines
            ' carry nulls in the joined columns, so they never satisfy equality filters such as
            ' the ScheduledTaskID and ColumnOut tests in GetColumnIn.
            strSQL = strSQL & " LEFT JOIN TaskColumnMappingHeader Hdr ON Hdr.ID = Map.HeaderID " & vbCrLf
            strSQL = strSQL & " LEFT JOIN Param Cols ON Cols.ID = Map.ColumnID " & vbCrLf
            strSQL = strSQL & " ) AS ColumnMappingLines " & vbCrLf
            ' sCondition follows the derived table's alias, so it must start with a space and
            ' WHERE, as the callers' condition strings do.
            strSQL = strSQL & sCondition

            Return strSQL
        Catch excError As Exception
            '------------------------------------------------------------------------------
            'We have an error on the process
            '------------------------------------------------------------------------------
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
            strSQL = ""
        End Try
        Return strSQL
    End Function

#End Region

End Class
