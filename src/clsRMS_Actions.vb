' Maps rows of the RMS_Actions table to and from cls_RMS_Actions objects, and builds the SQL text
' used to read, insert, update and delete those rows. Single reads go through GetRMS_Actions, then
' GetSQL_RMS_Actions, then dbcConnector.GetDataSet, then Populate_RMS_Actions. The grid path works
' in three steps: GetRMS_Actions_Lines loads a DataView, PopulateActions turns its edited rows
' back into the record's Actions array, and SaveRMS_Actions or SaveRMS_Actions_Lines delete all of
' the record's actions and insert the array again. Each method catches exceptions, reports them
' through typConnection.chlHandler.Err_Handler and returns a default instead of rethrowing.
Imports CentralHandlerLibrary

Public Class clsRMS_Actions

    '''<summary>
    '''Populates the RMS_Actions class from the given dataset
    '''</summary>
    Public Shared Function Populate_RMS_Actions(dtsDataset As DataSet, typConnection As clsConnectionVars, Optional lRow As Long = 0) As cls_RMS_Actions
        ' The object is created before the Try. An empty dataset, an error state or an exception
        ' while reading columns therefore still returns a blank instance, not Nothing, so callers
        ' cannot tell "no row" from "blank row" by the return value.
        Dim typRMS_Actions As New cls_RMS_Actions

        Try
            ' DatasetIsEmpty has three outcomes, and only False (rows present) fills the object.
            ' The True case (no rows) has no branch, so it returns the blank object without any
            ' message.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    Dim dtrRow As DataRow

                    ' lRow picks the row. The default 0 takes the first row, which GetRMS_Actions
                    ' relies on, while PopulateActions passes each grid row index. An index past
                    ' Rows.Count throws and is reported by the Catch, leaving the object unfilled.
                    dtrRow = dtsDataset.Tables(0).Rows(lRow)
                    typRMS_Actions.ID = dtrRow("ID")
                    typRMS_Actions.RecordID = dtrRow("RecordID")
                    typRMS_Actions.ActionID = dtrRow("ActionID")
                    ' ScheduledDate and ActionDate are the only columns checked for DBNull. When
                    ' they are NULL, the property keeps whatever value cls_RMS_Actions starts
                    ' with.
                    If Not IsDBNull(dtrRow("ScheduledDate")) Then typRMS_Actions.ScheduledDate = dtrRow("ScheduledDate")
                    typRMS_Actions.Comments = dtrRow("Comments")
                    typRMS_Actions.ActionUserID = dtrRow("ActionUserID")
                    If Not IsDBNull(dtrRow("ActionDate")) Then typRMS_Actions.ActionDate = dtrRow("ActionDate")
                    typRMS_Actions.AuthoriseUserID = dtrRow("AuthoriseUserID")
                    typRMS_Actions.StatusID = dtrRow("StatusID")

                    dtrRow = Nothing
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typRMS_Actions
    End Function

    Public Shared Function UpdateRMS_Actions(typRMS_Actions As cls_RMS_Actions, typConnection As clsConnectionVars) As Boolean
        UpdateRMS_Actions = False

        Try
            Dim sSQL As String = ""

            ' If the builder caught an exception, it returns an EXEC LogCriticalError command
            ' instead of the UPDATE, and that command is what ExecSQL runs here.
            sSQL = GetSQL_Update_RMS_Actions(typRMS_Actions, typConnection)
            UpdateRMS_Actions = typConnection.dbcConnector.ExecSQL(sSQL)

            ' A False result from ExecSQL carries no exception of its own, so the connector's last
            ' stored exception is what gets reported.
            If Not UpdateRMS_Actions Then typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function InsertRMS_Actions(typRMS_Actions As cls_RMS_Actions, typConnection As clsConnectionVars) As Boolean
        InsertRMS_Actions = False

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Insert_RMS_Actions(typRMS_Actions, typConnection)
            ' ID is not in the INSERT column list, so whatever typRMS_Actions.ID holds is ignored.
            ' The row's ID is not read back into the object.
            InsertRMS_Actions = typConnection.dbcConnector.ExecSQL(sSQL)

            If Not InsertRMS_Actions Then typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function SaveRMS_Actions(typRecord As cls_RMS_Records, typConnection As clsConnectionVars) As Boolean
        Try
            Dim bRetValue As Boolean
            Dim sSQL As String = ""

            'Remove existing actions
            sSQL = GetSQL_Delete_RMS_Actions(typRecord.ID, typConnection)
            ' Passing typRecord.ID selects the Long overload of GetSQL_Delete_RMS_Actions. That
            ' overload deletes every action whose RecordID matches, not a single action by its own
            ' ID.
            bRetValue = typConnection.dbcConnector.ExecTransaction(sSQL)

            If Not bRetValue Then Return False
            ' Once the delete has succeeded, Nothing or an empty array means the record now has no
            ' actions, which counts as success.
            If typRecord.Actions Is Nothing Then Return True
            If typRecord.Actions.Length = 0 Then Return True

            'Save actions
            For iPtr = 0 To typRecord.Actions.Length - 1
                ' Each action is stamped with the parent ID before its INSERT is built,
                ' overwriting whatever RecordID it held. This changes the caller's objects as
                ' well.
                typRecord.Actions(iPtr).RecordID = typRecord.ID
                sSQL = GetSQL_Insert_RMS_Actions(typRecord.Actions(iPtr), typConnection)
                bRetValue = typConnection.dbcConnector.ExecTransaction(sSQL)
                ' The loop stops at the first failed insert and returns False. For example, with
                ' three actions and a failure on the second, the third is never attempted.
                If Not bRetValue Then Exit For
            Next iPtr
            Return bRetValue

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The field list and the VALUES list must stay in the same order, one to one, so any new
    ''' column has to be added to both. For example, RecordID 5 and ActionID 12 give "VALUES (  5,
    ''' 12, ..." with numeric ids appended unquoted, while dates and text go through Date2SQL and
    ''' Str2SQL.
    ''' </summary>
    Public Shared Function GetSQL_Insert_RMS_Actions(typRMS_Actions As cls_RMS_Actions, typConnection As clsConnectionVars) As String
        GetSQL_Insert_RMS_Actions = ""

        Try
            Dim sSQL_Insert_Fields As String
            Dim sSQL_Insert_Values As String
            ' typRecord is a second reference to the caller's object. Setting it to Nothing later
            ' does not affect the caller.
            Dim typRecord As cls_RMS_Actions = typRMS_Actions

            sSQL_Insert_Fields = " INSERT INTO [RMS_Actions] "
            sSQL_Insert_Fields += " ( "
            sSQL_Insert_Fields += "  [RecordID] "
            sSQL_Insert_Fields += ", [ActionID] "
            sSQL_Insert_Fields += ", [ScheduledDate] "
            sSQL_Insert_Fields += ", [Comments] "
            sSQL_Insert_Fields += ", [ActionUserID] "
            sSQL_Insert_Fields += ", [ActionDate] "
            sSQL_Insert_Fields += ", [AuthoriseUserID] "
            sSQL_Insert_Fields += ", [StatusID] "
            sSQL_Insert_Fields += " ) "
            sSQL_Insert_Values = " VALUES "
            sSQL_Insert_Values += " ( "
            sSQL_Insert_Values += "  " & typRecord.RecordID
            sSQL_Insert_Values += ", " & typRecord.ActionID
            sSQL_Insert_Values += ", " & typConnection.dbcConnector.Date2SQL(typRecord.ScheduledDate)
            sSQL_Insert_Values += ", " & typConnection.dbcConnector.Str2SQL(typRecord.Comments)
            sSQL_Insert_Values += ", " & typRecord.ActionUserID
            sSQL_Insert_Values += ", " & typConnection.dbcConnector.Date2SQL(typRecord.ActionDate)
            sSQL_Insert_Values += ", " & typRecord.AuthoriseUserID
            sSQL_Insert_Values += ", " & typRecord.StatusID
            sSQL_Insert_Values += " ) "

            GetSQL_Insert_RMS_Actions = sSQL_Insert_Fields & sSQL_Insert_Values

            typRecord = Nothing

        Catch ex As Exception
            ' On failure, this returns a command naming this method, so callers that execute the
            ' result run that logging call instead of an empty statement.
            GetSQL_Insert_RMS_Actions = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Every column except ID is written back, and ID is used only in the WHERE clause. The object
    ''' must therefore hold all current values, or unloaded fields overwrite the stored ones. For
    ''' example, ID 40 ends the statement with "WHERE  [ID]  = 40".
    ''' </summary>
    Public Shared Function GetSQL_Update_RMS_Actions(typRMS_Actions As cls_RMS_Actions, typConnection As clsConnectionVars) As String
        GetSQL_Update_RMS_Actions = ""

        Try
            Dim sSQL As String
            Dim typRecord As cls_RMS_Actions = typRMS_Actions

            sSQL = " UPDATE [RMS_Actions] "
            sSQL += " SET "
            sSQL += "  [RecordID] = " & typRecord.RecordID
            sSQL += ", [ActionID] = " & typRecord.ActionID
            sSQL += ", [ScheduledDate] = " & typConnection.dbcConnector.Date2SQL(typRecord.ScheduledDate)
            sSQL += ", [Comments] = " & typConnection.dbcConnector.Str2SQL(typRecord.Comments)
            sSQL += ", [ActionUserID] = " & typRecord.ActionUserID
            sSQL += ", [ActionDate] = " & typConnection.dbcConnector.Date2SQL(typRecord.ActionDate)
            sSQL += ", [AuthoriseUserID] = " & typRecord.AuthoriseUserID
            sSQL += ", [StatusID] = " & typRecord.StatusID

            sSQL += " WHERE "
            sSQL += " [ID] "
            sSQL += " = "
            sSQL &= typRecord.ID

            GetSQL_Update_RMS_Actions = sSQL

            typRecord = Nothing

        Catch ex As Exception
            GetSQL_Update_RMS_Actions = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' This overload removes one action by its own ID, read from the object's ID property.
    ''' </summary>
    Public Shared Function GetSQL_Delete_RMS_Actions(typRMS_Actions As cls_RMS_Actions, typConnection As clsConnectionVars) As String
        GetSQL_Delete_RMS_Actions = ""

        Try
            Dim sSQL As String

            sSQL = " DELETE [RMS_Actions] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typRMS_Actions.ID

            GetSQL_Delete_RMS_Actions = sSQL

        Catch ex As Exception
            GetSQL_Delete_RMS_Actions = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' This overload removes all actions belonging to one record, matching on RecordID. Both save
    ''' methods use it to clear a record before inserting its actions again.
    ''' </summary>
    Public Shared Function GetSQL_Delete_RMS_Actions(lRecordID As Long, typConnection As clsConnectionVars) As String
        GetSQL_Delete_RMS_Actions = ""

        Try
            Dim sSQL As String

            sSQL = " DELETE [RMS_Actions] "
            sSQL += " WHERE "
            sSQL += " [RecordID] = " & lRecordID

            GetSQL_Delete_RMS_Actions = sSQL

        Catch ex As Exception
            GetSQL_Delete_RMS_Actions = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after the joins and may hold WHERE and ORDER BY text. The
    ''' join text ends with a space, so the condition needs no leading space. An empty condition
    ''' selects every action.
    ''' </summary>
    Public Shared Function GetSQL_RMS_Actions(typConnection As clsConnectionVars, Optional sCondition As String = "") As String
        GetSQL_RMS_Actions = ""

        Try
            Dim sSQL As String

            sSQL = " SELECT "
            sSQL += "  [RMS_Actions].[ID] "
            sSQL += ", [RMS_Actions].[RecordID] "
            sSQL += ", [RMS_Actions].[ActionID] "
            sSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_Action", "P_Action_ML", "Code")
            sSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_Action", "P_Action_ML", "Description")
            sSQL += ", [RMS_Actions].[ScheduledDate] "
            sSQL += ", [RMS_Actions].[Comments] "
            sSQL += ", [RMS_Actions].[ActionUserID] "
            sSQL += ", [Act_User].[UserName] AS [ActionUser]"
            sSQL += ", [RMS_Actions].[ActionDate] "
            sSQL += ", [RMS_Actions].[StatusID] "
            sSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_Status", "P_Status_ML", "StatusDesc")
            sSQL += ", [RMS_Actions].[AuthoriseUserID] "
            sSQL += ", [Auth_User].[UserName] AS [AuthoriseUser]"
            sSQL += " FROM [RMS_Actions] "
            ' LEFT JOINs keep actions whose ActionID, StatusID or user IDs have no matching row.
            ' The looked-up columns then come back NULL instead of the action being dropped.
            sSQL += " LEFT JOIN [Param] AS [P_Action] ON [P_Action].[ID] = [RMS_Actions].[ActionID] "
            sSQL += " LEFT JOIN [Param_ML] AS [P_Action_ML] ON [P_Action_ML].[ParamID] = [P_Action].[ID] "
            ' The language filter sits in the ON clause, not in a WHERE. A missing translation for
            ' the current language therefore nulls the translated columns without removing the
            ' action row.
            sSQL += " AND [P_Action_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " "
            sSQL += " LEFT JOIN [User] AS [Act_User] ON [Act_User].[ID] = [RMS_Actions].[ActionUserID] "
            sSQL += " LEFT JOIN [User] AS [Auth_User] ON [Auth_User].[ID] = [RMS_Actions].[AuthoriseUserID] "
            sSQL += " LEFT JOIN [Param] AS [P_Status] ON [P_Status].[ID] = [RMS_Actions].[StatusID] "
            sSQL += " LEFT JOIN [Param_ML] AS [P_Status_ML] ON [P_Status_ML].[ParamID] = [P_Status].[ID] "
            sSQL += " AND [P_Status_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " "

            'Add condition if required
            sSQL += sCondition

            GetSQL_RMS_Actions = sSQL

        Catch ex As Exception
            GetSQL_RMS_Actions = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function GetRMS_Actions(lRMS_ActionsID As Long, typConnection As clsConnectionVars) As cls_RMS_Actions
        Try
            ' Wraps the ID in a WHERE clause and delegates to the String overload, which returns
            ' row 0 of the result.
            Return GetRMS_Actions(" WHERE [RMS_Actions].[ID] = " & lRMS_ActionsID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return New cls_RMS_Actions
    End Function

    ''' <summary>
    ''' The clause goes into the SELECT unchanged. If it matches several rows, only the first is
    ''' returned, because Populate_RMS_Actions is called with its default row 0.
    ''' </summary>
    Public Shared Function GetRMS_Actions(sSearchClause As String, typConnection As clsConnectionVars) As cls_RMS_Actions
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_RMS_Actions(typConnection, sSearchClause)
            Return Populate_RMS_Actions(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Reached only after an exception, so the caller still gets a non-Nothing object.
        Return New cls_RMS_Actions
    End Function


    ''DataView used by the lines grid in RMS
    Public Shared Function GetRMS_Actions_Lines(lRecordID As Long, typConnection As clsConnectionVars) As DataView
        Try
            Dim dtsData As DataSet
            Dim sSQL As String = ""
            Dim dvwDataview As DataView = Nothing

            'Retrieve data and sortorder
            sSQL = GetSQL_RMS_Actions(typConnection, "WHERE [RMS_Actions].[RecordID] = " & lRecordID & " ORDER BY [RMS_Actions].[ID]")
            ' Ordering by ID keeps the grid rows in the order the rows were inserted, which
            ' matches the order SaveRMS_Actions writes the Actions array.
            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)

            ' Case Else covers both True (no rows) and False (rows found), so a record without
            ' actions still gets a DataView. Only the Error state leaves dvwDataview as Nothing.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case Else
                    'No entry : add empty entry
                    gcmlFunction.SetDefault(dtsData, "")

                    dvwDataview = New DataView(dtsData.Tables(0))

            End Select

            Return dvwDataview

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return Nothing
    End Function


    ''' <summary>
    ''' Follows the same delete-then-insert sequence as SaveRMS_Actions. Here bRetValue is declared
    ''' outside the Try and returned after it, so an exception ends in False through the Catch.
    ''' </summary>
    Public Shared Function SaveRMS_Actions_Lines(typRecords As cls_RMS_Records, typConnection As clsConnectionVars) As Boolean
        Dim bRetValue As Boolean

        Try
            Dim sSQL As String = ""

            'Remove existing actions
            sSQL = GetSQL_Delete_RMS_Actions(typRecords.ID, typConnection)
            bRetValue = typConnection.dbcConnector.ExecTransaction(sSQL)

            If Not bRetValue Then Return False
            If typRecords.Actions Is Nothing Then Return True
            If typRecords.Actions.Length = 0 Then Return True

            'Save actions
            For iPtr = 0 To typRecords.Actions.Length - 1
                typRecords.Actions(iPtr).RecordID = typRecords.ID
                sSQL = GetSQL_Insert_RMS_Actions(typRecords.Actions(iPtr), typConnection)
                bRetValue = typConnection.dbcConnector.ExecTransaction(sSQL)
                If Not bRetValue Then Exit For
            Next iPtr

        Catch ex As Exception
            bRetValue = False
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bRetValue
    End Function

    ''' <summary>
    ''' Rebuilds typRecord.Actions from the rows bound to the grid and validates each row. It
    ''' returns False on the first invalid row or on a read error, and True otherwise.
    ''' </summary>
    Public Shared Function PopulateActions(grdActions As ICSGrid.StdGrid, typRecord As cls_RMS_Records, typConnection As clsConnectionVars) As Boolean
        Try

            Dim iErr As Integer
            Dim sColHeader As String = ""

            'Get column header 0 for mandatory field
            With grdActions
                ' The grid is cast to DataGrid to read the header text of its Code column from the
                ' first table style. That text is passed to the "stdInvalid" message so the user
                ' sees the column name as displayed.
                sColHeader = CType(grdActions, DataGrid).TableStyles(0).GridColumnStyles(.ColIndex("Code")).HeaderText
            End With

            'Reset actions
            ReDim typRecord.Actions(0 To -1)

            ' The DataSource is expected to be a DataView. Walking up to its DataSet lets
            ' Populate_RMS_Actions be reused with a row index. Actions was already emptied above,
            ' so a validation failure leaves only the actions gathered before the failing row.
            Dim dtsData As DataSet = CType(grdActions.DataSource, DataView).Table.DataSet
            gcmlFunction.MakeDefault(dtsData, "")

            'Error reading the entries
            If typConnection.dbcConnector.DatasetIsEmpty(dtsData) = DBConnector.TrueFalseErrorType.Error Then Return False

            With dtsData.Tables(0)
                'Check and fill all actions
                For iPtr As Integer = 0 To .Rows.Count - 1
                    With .Rows(iPtr)
                        'Check mandatory fields
                        If .Item("Code").ToString <> "" And .Item("ActionID") = 0 Then
                            typConnection.chlHandler.MLMsg_Handler("stdInvalid", MsgBoxStyle.Exclamation, New String() {sColHeader})
                            grdActions.Focus()
                            Return False
                        End If

                        ' Only rows with a positive ActionID become actions, so blank grid lines
                        ' are not saved.
                        If .Item("ActionID") > 0 Then
                            'Create new action
                            iErr = typRecord.Actions.Length
                            ReDim Preserve typRecord.Actions(0 To iErr)
                            ' Populate_RMS_Actions reads columns by name, so the grid's table must
                            ' still hold ID, RecordID, Comments, ActionUserID, AuthoriseUserID,
                            ' StatusID and the two date columns.
                            typRecord.Actions(iErr) = Populate_RMS_Actions(dtsData, typConnection, iPtr)
                        End If

                    End With
                Next
            End With

            ' Returns True even if no row qualified. The empty Actions array then makes
            ' SaveRMS_Actions delete every action of the record and insert nothing.
            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

End Class
