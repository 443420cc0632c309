' Builds and runs the SQL that keeps the QA_PropertySetLine table in step with in-memory property
' set lines. Saving a set works delete-then-insert: all stored lines for the set are removed, then
' each line in its Lines list is stamped with the set ID and inserted in list order. Loading runs
' the joined SELECT, clears Lines and refills it row by row through Populate_QA_PropertySetLine.
' Every method catches its own exceptions, reports them through the connection's handler, and
' answers with False, a line object or a LogCriticalError statement instead of throwing.
Imports CentralHandlerLibrary
Imports DBConnector
Imports System.Data.SqlClient
Imports ICS_Enums


Public Class clsQA_PropertySetLine


#Region "FUNCTIONS"

    ''' <summary>
    ''' Replaces every stored line of the set with the lines now held in typPropertySet.Lines. It
    ''' mutates the caller's line objects by overwriting their PropertySetID. With an empty Lines
    ''' list, the loop never runs and the result is the delete's own result, so a set can be emptied
    ''' this way.
    ''' </summary>
    Public Shared Function SavePropertySetLines(ByVal typPropertySet As cls_QA_PropertySet,
                                                 ByVal typConnection As clsConnectionVars) As Boolean
        Try
            'first delete property set lines
            Dim sSql As String = ""
            ' The delete must succeed before any insert is attempted; otherwise new rows would sit
            ' next to the old ones for the same set.
            sSql = GetSQL_Delete_QA_PropertySetLines(typPropertySet.ID, typConnection)
            Dim b As Boolean = typConnection.dbcConnector.ExecTransaction(sSql)
            If Not b Then
                'problem removing property set lines
                Return False
            End If

            ' The loop stops at the first failed insert and returns False. Lines inserted before
            ' that point stay in the table, and this code does not restore the deleted rows.
            For i As Integer = 0 To typPropertySet.Lines.Count - 1
                typPropertySet.Lines.Item(i).PropertySetID = typPropertySet.ID
                sSql = GetSQL_Insert_QA_PropertySetLine(typPropertySet.Lines.Item(i), typConnection)
                b = typConnection.dbcConnector.ExecTransaction(sSql)
                If Not b Then
                    Exit For
                End If
            Next

            ' b holds the result of the last statement run: the delete when there are no lines,
            ' otherwise the last insert attempted.
            Return b

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Refills typPropertySet.Lines from the database and returns True. It returns False if the
    ''' query or a populate step throws.
    ''' </summary>
    Public Shared Function LoadPropertySetLines(ByVal typPropertySet As cls_QA_PropertySet,
                                             ByVal typConnection As clsConnectionVars) As Boolean
        Try
            'declaring local variables
            Dim i As Integer
            Dim sSql As String = ""
            Dim typPSLine As cls_QA_PropertySetLine

            'build our condition
            Dim sCondition As String = " WHERE [PropertySetID] = " & typPropertySet.ID

            'get our dataset
            sSql = GetSQL_QA_PropertySetLine(typConnection, sCondition)
            ' The condition is appended verbatim after the joins, so it must begin with a space
            ' and WHERE. For set ID 5 it reads " WHERE [PropertySetID] = 5".
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSql)

            ' Lines is cleared only after the dataset has been fetched, so an exception from
            ' GetDataSet leaves the old lines in place.
            typPropertySet.Lines.Clear()

            'populate our lines
            For i = 0 To dtsDataset.Tables(0).Rows.Count - 1
                ' Each call repeats the empty-dataset check and then reads row i of the first
                ' table.
                typPSLine = Populate_QA_PropertySetLine(dtsDataset, typConnection, i)
                typPropertySet.Lines.Add(typPSLine)
            Next

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' When the connector reports an error, or the dataset is empty, the result is a blank object
    ''' whose ID is 0. Callers cannot tell this apart from a real row except by that ID.
    ''' </summary>
    Public Shared Function Populate_QA_PropertySetLine(ByVal dtsDataset As DataSet,
                                                ByVal typConnection As clsConnectionVars,
                                                Optional ByVal iRow As Integer = 0) _
                                                As cls_QA_PropertySetLine
        'This function returns cls_QA_PropertySetLine from the dataset given and
        'the specified row as the iRow

        'declaring the local variables
        Dim po_QA_PropertySetLine As New cls_QA_PropertySetLine
        Dim dtsRow As DataRow
        Try
            'first check whether dataset is empty
            Dim teDatasetStatus As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            ' Error is a third state of the connector's answer, separate from True (empty) and
            ' False (has rows). Here the connector's stored exception is reported rather than a
            ' local one.
            If teDatasetStatus = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return po_QA_PropertySetLine
            End If

            If teDatasetStatus = TrueFalseErrorType.True Then
                'dataset is empty, just return a new line object
                Return po_QA_PropertySetLine
            End If

            'we will populate our line
            dtsRow = dtsDataset.Tables(0).Rows(iRow)

            'fill in our select fields
            po_QA_PropertySetLine.ID = dtsRow.Item("ID")
            po_QA_PropertySetLine.PropertySetID = dtsRow.Item("PropertySetID")
            po_QA_PropertySetLine.LineNo = dtsRow.Item("LineNo")
            po_QA_PropertySetLine.MasterPropertyID = dtsRow.Item("MasterPropertyID")
            po_QA_PropertySetLine.DisplayOrder = dtsRow.Item("DisplayOrder")
            ' These three columns come from LEFT JOINs and are NULL when the master property
            ' or category row is missing; a NULL is read as empty text.
            po_QA_PropertySetLine._Property = dtsRow.Item("Property").ToString
            po_QA_PropertySetLine._Description = dtsRow.Item("Description").ToString
            po_QA_PropertySetLine._CategoryText = dtsRow.Item("CategoryText").ToString

            'clear our objects
            dtsRow = Nothing

        Catch ex As Exception
            ' A missing column, an iRow past the last row, or a NULL in one of the numeric columns
            ' ends up here. The returned object keeps whatever fields were set before the failure.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return po_QA_PropertySetLine
    End Function

    ''' <summary>
    ''' The function name doubles as the result variable. Because it starts as False, an exception
    ''' also yields False.
    ''' </summary>
    Public Shared Function UpdateQA_PropertySetLine(ByVal typQA_PropertySetLine As cls_QA_PropertySetLine,
                      ByVal typConnection As clsConnectionVars) As Boolean
        UpdateQA_PropertySetLine = False
        Try
            Dim sSql As String = ""
            sSql = GetSQL_Update_QA_PropertySetLine(typQA_PropertySetLine, typConnection)
            UpdateQA_PropertySetLine = typConnection.dbcConnector.ExecSQL(sSql)
            If Not UpdateQA_PropertySetLine Then
                'error on updating
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Runs a single insert through ExecSQL, unlike SavePropertySetLines, which uses
    ''' ExecTransaction. The caller must already have set PropertySetID, since nothing here sets it.
    ''' </summary>
    Public Shared Function InsertQA_PropertySetLine(ByVal typQA_PropertySetLine As cls_QA_PropertySetLine,
                       ByVal typConnection As clsConnectionVars) As Boolean

        InsertQA_PropertySetLine = False
        Try
            Dim sSql As String = ""
            sSql = GetSQL_Insert_QA_PropertySetLine(typQA_PropertySetLine, typConnection)
            InsertQA_PropertySetLine = typConnection.dbcConnector.ExecSQL(sSql)
            If Not InsertQA_PropertySetLine Then
                'error on insertion
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' ID is left out of the column list, so the stored row's ID is not taken from the object. For
    ''' PropertySetID 5, LineNo 1, MasterPropertyID 12 and DisplayOrder 1, the values part reads "(
    ''' 5, 1, 12, 1 )".
    ''' </summary>
    Public Shared Function GetSQL_Insert_QA_PropertySetLine(ByVal typQA_PropertySetLine As cls_QA_PropertySetLine,
                                                     ByVal typConnection As clsConnectionVars) As String
        'Function to INSERT
        Dim sSQL As String = ""
        Try
            With typQA_PropertySetLine
                sSQL = " INSERT INTO [QA_PropertySetLine] "
                sSQL &= " ( "
                sSQL &= "  [PropertySetID] "
                sSQL &= ", [LineNo] "
                sSQL &= ", [MasterPropertyID] "
                sSQL &= ", [DisplayOrder] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "

                sSQL &= "  " & .PropertySetID
                sSQL &= ", " & .LineNo
                sSQL &= ", " & .MasterPropertyID
                sSQL &= ", " & .DisplayOrder
                sSQL &= " ) "
            End With

        Catch ex As Exception
            ' On failure the caller still receives runnable SQL. Executing it calls
            ' LogCriticalError with this method's name instead of touching the table.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' All four data columns are rewritten, and the row is matched on ID alone. A line with ID 7
    ''' ends in " WHERE  [ID]  = 7".
    ''' </summary>
    Public Shared Function GetSQL_Update_QA_PropertySetLine(ByVal typQA_PropertySetLine As cls_QA_PropertySetLine,
                                                      ByVal typConnection As clsConnectionVars) As String
        'Function to UPDATE
        Dim sSQL As String = ""
        Try
            With typQA_PropertySetLine
                sSQL = " UPDATE [QA_PropertySetLine] "
                sSQL &= " SET "

                sSQL &= "  [PropertySetID] = " & .PropertySetID
                sSQL &= ", [LineNo] = " & .LineNo
                sSQL &= ", [MasterPropertyID] = " & .MasterPropertyID
                sSQL &= ", [DisplayOrder] = " & .DisplayOrder

                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Matches on PropertySetID, so one statement removes all lines of the set, whatever their IDs.
    ''' </summary>
    Public Shared Function GetSQL_Delete_QA_PropertySetLines(ByVal lPropertySetID As Long,
                                                      ByVal typConnection As clsConnectionVars) As String
        'Function to DELETE all the lines for a give property set
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [QA_PropertySetLine] "
            sSQL &= " WHERE "
            sSQL &= " [PropertySetID] = " & lPropertySetID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Matches a single row by the line's ID. The set and the other lines are untouched.
    ''' </summary>
    Public Shared Function GetSQL_Delete_QA_PropertySetLine(ByVal typQA_PropertySetLine As cls_QA_PropertySetLine,
                                                      ByVal typConnection As clsConnectionVars) As String
        'Function to DELETE
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [QA_PropertySetLine] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typQA_PropertySetLine.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' An empty sCondition selects the lines of every set.
    ''' </summary>
    Public Shared Function GetSQL_QA_PropertySetLine(ByVal typConnection As clsConnectionVars,
                                              Optional ByVal sCondition As String = "") As String
        'Function to return a SELECT sql string
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL &= "PSL.[ID] "
            sSQL &= ",PSL.[PropertySetID] "
            sSQL &= ",PSL.[LineNo] "
            sSQL &= ",PSL.[MasterPropertyID] "
            sSQL &= ",PSL.[DisplayOrder] "
            sSQL &= ",MP.[Property] "
            sSQL &= ",MP.[Description] "
            sSQL &= ",PRM_CAT.Code AS [CategoryText] "
            sSQL &= " FROM [QA_PropertySetLine] PSL "
            ' LEFT JOIN keeps a line even when its MasterPropertyID has no master property row. In
            ' that case Property, Description and CategoryText come back NULL.
            sSQL &= " LEFT JOIN [QA_MasterProperties] MP ON MP.ID = PSL.[MasterPropertyID] "
            ' The Param filter sits in the ON clause rather than a WHERE. Lines whose category is
            ' missing, or not of this Param group, are therefore kept with a NULL CategoryText
            ' instead of being dropped.
            sSQL &= " LEFT JOIN [Param] PRM_CAT ON MP.[CategoryPID] = PRM_CAT.ID AND PRM_CAT.[Param] = 'QA_PROPERTY_CATEGORY_GROUP' "
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Only row 0 is read. With no ORDER BY, a search clause that matches several lines returns
    ''' whichever row the database lists first, and no match returns a blank object with ID 0.
    ''' </summary>
    Public Shared Function GetQA_PropertySetLine(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_QA_PropertySetLine
        Dim typQA_PropertySetLine As New cls_QA_PropertySetLine
        Try
            Dim sSql As String = ""
            sSql = GetSQL_QA_PropertySetLine(typConnection, sSearchClause)
            typQA_PropertySetLine = Populate_QA_PropertySetLine(typConnection.dbcConnector.GetDataSet(sSql), typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typQA_PropertySetLine
    End Function

#End Region

End Class
