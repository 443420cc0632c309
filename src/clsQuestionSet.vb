' Reads, inserts, updates and looks up rows of the TMS_QuestionSet table by building SQL text and
' running it through the connector in typConnection, then reports every failure to
' typConnection.chlHandler. Insert and update open a transaction, write the header row, pass the
' set to clsQuestionSetLine.SaveQuestionSetLines so its lines are rewritten under the same
' transaction, and commit only if every step returned True. Reads go from GetSQL_TMS_QuestionSet
' to GetDataSet to Populate_TMS_QuestionSet. GetDetails serves the AdvancedTextBox lookup contract
' and uses the handler's DatabaseObject instead of typConnection.
Imports AdvancedTextBox
Imports DBConnector
Imports System.Reflection

Public Class clsQuestionSet
	Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' Copies one row of the first table into a new cls_TMS_QuestionSet; when the dataset is empty
    ''' or reports an error, the caller gets the blank object with its field defaults, so callers
    ''' cannot tell "not found" from a fresh object except by ID being 0.
    ''' </summary>
    Public Shared Function Populate_TMS_QuestionSet(ByVal dtsDataset As System.Data.DataSet, _
        ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_QuestionSet
        Dim typTMS_QuestionSet As New cls_TMS_QuestionSet

        Try
            ' Throw exception if the dataset is empty
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    ' Raise the error message
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

                ' No rows: nothing is reported and the default object is returned.
                Case TrueFalseErrorType.True

                Case TrueFalseErrorType.False
                    ' Read the requested row
                    With dtsDataset.Tables(0).Rows(lRow)
                        typTMS_QuestionSet.ID = .Item("ID")
                        typTMS_QuestionSet.Code = .Item("Code").ToString
                        typTMS_QuestionSet.Description = .Item("Description").ToString
                        typTMS_QuestionSet.EnteredByID = .Item("EnteredByID")
                        ' Both date columns may be NULL; in that case the field keeps the default
                        ' Date value rather than failing the cast.
                        If Not IsDBNull(.Item("EnteredDate")) Then
                            typTMS_QuestionSet.EnteredDate = .Item("EnteredDate")
                        End If
                        typTMS_QuestionSet.LastUpdatedByID = .Item("LastUpdatedByID")
                        If Not IsDBNull(.Item("LastUpdated")) Then
                            typTMS_QuestionSet.LastUpdated = .Item("LastUpdated")
                        End If
                        typTMS_QuestionSet.Active = .Item("Active")
                        typTMS_QuestionSet.QuestionSetID = .Item("QuestionSetID")
                    End With
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        ' return the object 
        Return typTMS_QuestionSet
    End Function

    ''' <summary>
    ''' Rewrites the header row by ID and then replaces all of its lines, all inside one
    ''' transaction; returns True only when the update, the line save and the commit all succeed.
    ''' </summary>
    Public Shared Function UpdateTMS_QuestionSet(ByVal typTMS_QuestionSet As cls_TMS_QuestionSet, _
                                ByVal typConnection As clsConnectionVars) As Boolean

        Dim bSuccess As Boolean = False

        Try
            Dim sUpdate As String = ""

            ' Get the update SQL
            sUpdate = clsQuestionSet.GetSQL_Update_TMS_QuestionSet(typTMS_QuestionSet, typConnection)

            ' Start the transaction
            If Not typConnection.dbcConnector.BeginTransaction Then Return False

            ' Update the record
            bSuccess = typConnection.dbcConnector.ExecSQL(sUpdate)

            ' Save the question set lines
            If bSuccess Then
                ' The line save runs on the same connection before commit, so a failed line insert
                ' rolls back the header update as well.
                bSuccess = clsQuestionSetLine.SaveQuestionSetLines(typTMS_QuestionSet, typConnection)
            End If

			' Commit the transaction
			If bSuccess Then
                bSuccess = typConnection.dbcConnector.CommitTransaction()
			End If

			' Any False from update, line save or commit ends here: the transaction is rolled back
			' and the connector's last exception is reported.
			If Not bSuccess Then
                ' rollback the transaction
                typConnection.dbcConnector.RollbackTransaction()
                ' Raise error message
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If

		Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		' return success or failure
		Return bSuccess
	End Function

    ''' <summary>
    ''' Inserts a new header row and its lines in one transaction and writes the new identity into
    ''' typTMS_QuestionSet.ID, so the caller's object holds the database ID afterwards even though
    ''' the lines are saved from it.
    ''' </summary>
    Public Shared Function InsertTMS_QuestionSet(ByVal typTMS_QuestionSet As cls_TMS_QuestionSet, _
                                ByVal typConnection As clsConnectionVars) As Boolean

        Dim bSuccess As Boolean = False

        Try
            Dim sSQL As String = ""

            sSQL = clsQuestionSet.GetSQL_Insert_TMS_QuestionSet(typTMS_QuestionSet, typConnection)

            ' Write the record to the database.
            If Not typConnection.dbcConnector.BeginTransaction Then Return False

            bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bSuccess Then
                ' The identity must be copied before SaveQuestionSetLines, which stamps this ID
                ' into each line's QuestionSetID; with the old ID of 0 the lines would be tied to
                ' set 0.
                typTMS_QuestionSet.ID = typConnection.dbcConnector.Identity

                bSuccess = clsQuestionSetLine.SaveQuestionSetLines(typTMS_QuestionSet, typConnection)

            End If

            If bSuccess Then
                bSuccess = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not bSuccess Then
                ' rollback the transaction
                typConnection.dbcConnector.RollbackTransaction()
                ' Raise error message
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        ' return success or failure
        Return bSuccess
    End Function

    ''' <summary>
    ''' Builds the INSERT text; ID is left out so the table assigns it, and the object's EnteredDate
    ''' and LastUpdated values are ignored.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_QuestionSet(ByVal typTMS_QuestionSet As cls_TMS_QuestionSet, _
                                    ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            With typTMS_QuestionSet
                sSQL = " INSERT INTO [TMS_QuestionSet] "
                sSQL &= " ( "
                sSQL &= "  [Code] "
                sSQL &= ", [Description] "
                sSQL &= ", [EnteredByID] "
                sSQL &= ", [EnteredDate] "
                sSQL &= ", [LastUpdatedByID] "
                sSQL &= ", [LastUpdated] "
                sSQL &= ", [Active] "
                sSQL &= ", [QuestionSetID] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= ", " & .EnteredByID
                ' Both timestamps come from the database server clock, not from the client.
                sSQL &= ", GetDate() "
                sSQL &= ", " & .LastUpdatedByID
                sSQL &= ", getdate() "
                ' Active is a YesNoType value, so concatenation writes its numeric value into the
                ' SQL.
                sSQL &= ", " & .Active
                sSQL &= ", " & .QuestionSetID
                sSQL &= " ) "
            End With
        Catch ex As Exception
            ' On failure the caller receives a call to LogCriticalError naming this method instead
            ' of an INSERT, so executing the returned text logs the failure rather than inserting
            ' anything.
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds the UPDATE text keyed on ID; EnteredByID and EnteredDate are not in the SET list, so
    ''' the original creation details stay unchanged.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_QuestionSet(ByVal typTMS_QuestionSet As cls_TMS_QuestionSet, _
                                ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            With typTMS_QuestionSet
                sSQL = " UPDATE [TMS_QuestionSet] "
                sSQL &= " SET "
                sSQL &= "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= ", [LastUpdatedByID] = " & .LastUpdatedByID
                sSQL &= ", [LastUpdated] = getdate() "
                sSQL &= ", [Active] = " & .Active
                sSQL &= ", [QuestionSetID] = " & .QuestionSetID
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                ' With ID 0 (an object never inserted) the statement matches no row and changes
                ' nothing.
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds a DELETE of the header row only; its rows in TMS_QuestionSetLine are not removed by
    ''' this text.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_QuestionSet(ByVal typTMS_QuestionSet As cls_TMS_QuestionSet, _
                                    ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [TMS_QuestionSet] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typTMS_QuestionSet.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds the SELECT of all header columns, in the column names that Populate_TMS_QuestionSet
    ''' reads.
    ''' </summary>
    Public Shared Function GetSQL_TMS_QuestionSet(ByVal sCondition As String, _
                            ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [Code] "
            sSQL &= ", [Description] "
            sSQL &= ", [EnteredByID] "
            sSQL &= ", [EnteredDate] "
            sSQL &= ", [LastUpdatedByID] "
            sSQL &= ", [LastUpdated] "
            sSQL &= ", [Active] "
            sSQL &= ", [QuestionSetID] "
            sSQL &= " FROM [TMS_QuestionSet] "
            ' sCondition is appended raw with no separator, so it must begin with its own space
            ' and keyword, for example " WHERE [ID] = 5"; an empty string selects every row.
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Looks up one set by ID through the string overload; the returned object's Lines list stays
    ''' empty because neither overload reads TMS_QuestionSetLine.
    ''' </summary>
    Public Shared Function GetTMS_QuestionSet(ByVal lTMS_QuestionSetID As Long, _
                        ByVal typConnection As clsConnectionVars) As cls_TMS_QuestionSet
        Dim typTMS_QuestionSet As New cls_TMS_QuestionSet

        Try
            typTMS_QuestionSet = GetTMS_QuestionSet(" WHERE [ID] = " & lTMS_QuestionSetID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_QuestionSet
    End Function

    ''' <summary>
    ''' Runs the SELECT with the given clause and keeps only row 0 of the result, so a clause
    ''' matching several rows returns just the first one.
    ''' </summary>
    Public Shared Function GetTMS_QuestionSet(ByVal sSearchClause As String, _
                        ByVal typConnection As clsConnectionVars) As cls_TMS_QuestionSet
        Dim typTMS_QuestionSet As New cls_TMS_QuestionSet

        Try
            Dim sSQL As String = ""

            sSQL = clsQuestionSet.GetSQL_TMS_QuestionSet(sSearchClause, typConnection)
            typTMS_QuestionSet = clsQuestionSet.Populate_TMS_QuestionSet( _
                                            typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_QuestionSet
    End Function

    ''' <summary>
    ''' Returns True when another row already uses sCode, for checking a code is unused before
    ''' saving.
    ''' </summary>
    Public Shared Function IsExist_TMS_QuestionSet(ByVal sCode As String, _
                                ByVal lExceptID As Long, _
                                ByVal typConnection As clsConnectionVars) As Boolean

        Try
            Dim sSQL As String = ""
            Dim dtsDataset As System.Data.DataSet

            sSQL = "SELECT TOP 1 ID FROM TMS_QuestionSet WHERE Code = " & typConnection.dbcConnector.Str2SQL(sCode)
            ' lExceptID excludes the row being edited: for ID 7 with code "A", passing 7 ignores
            ' that row itself; pass 0 for a new record.
            sSQL &= " AND ID <> " & lExceptID

            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    ' Raise the error message
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

                Case TrueFalseErrorType.False
                    ' Items found
                    Return True

                Case TrueFalseErrorType.True
                    ' No items found
                    Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached only after the Error case or an exception, so failures return True and the code
        ' is treated as taken.
        Return True
    End Function
    ''' <summary>
    ''' Resolves a question set for the lookup text box by ID or by code and, when exactly one row
    ''' matches, writes its ID, Code and Description back through the ByRef arguments and returns
    ''' True.
    ''' </summary>
    Public Overloads Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Try
            Dim sSQL As String = ""

            ' Write the SELECT
            sSQL = " SELECT TOP 2"
            ' TOP 2 is enough to tell a single match from an ambiguous one without reading every
            ' match.
            sSQL &= "  [TMS_QuestionSet].[ID] "
            sSQL &= ", [TMS_QuestionSet].[Code] "
            sSQL &= ", [TMS_QuestionSet].[Description] "
            sSQL &= " FROM [TMS_QuestionSet] "

            ' Add the search condition, if any
            If eSearch = eSearchField.ID Then
                ' An ID search adds no Active filter, so inactive sets are still found by ID.
                sSQL &= " WHERE [TMS_QuestionSet].[ID] = " & lID
            Else
                sSQL &= " WHERE "
                Select Case eSearch
                    Case eSearchField.Code
                        sSQL &= " Code = " & chlHandler.DatabaseObject.Str2SQL(sCode)

                End Select
                ' A code search returns only active sets.
                sSQL &= " AND Active = " & YesNoType.Yes
            End If

            Dim dtsDataset As System.Data.DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)

            ' Throw exception if the dataset is empty
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    ' Raise the error message
                    chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, chlHandler.DatabaseObject.GetErrorException(), MsgBoxStyle.Critical)
                    Return False

                Case TrueFalseErrorType.True
                    ' No items found
                    Return False

                Case TrueFalseErrorType.False
                    ' Allow for one only
                    If dtsDataset.Tables(0).Rows.Count > 1 Then
                        ' Two rows mean the code is not unique, so nothing is filled in and the
                        ' lookup fails.
                        Return False
                    End If

                    sCode = dtsDataset.Tables(0).Rows(0).Item("Code").ToString
                    sDescription = dtsDataset.Tables(0).Rows(0).Item("Description").ToString
                    ' ID is set last, after Code and Description, from the same single row.
                    lID = dtsDataset.Tables(0).Rows(0).Item("ID")

                    Return True
            End Select

        Catch ex As Exception
            chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False
    End Function
End Class
