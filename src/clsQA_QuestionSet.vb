' Maps rows of the QA_QuestionSet table to cls_QA_QuestionSet objects and back, building SQL as
' concatenated text and running it through the connector held in clsConnectionVars. Reads flow
' from GetQA_QuestionSet through GetSQL_QA_QuestionSet and GetDataSet into
' Populate_QA_QuestionSet. Inserts and updates run inside one transaction: write the row, clear
' the default flag on other sets of the same ReferenceTypeID, save the lines through
' clsQA_QuestionSetLine, then commit, rolling back if any step fails. Exceptions are caught and
' passed to chlHandler.Err_Handler, so callers get a blank object, False, Nothing or a
' LogCriticalError statement instead of an exception.
Imports AdvancedTextBox
Imports DBConnector

''' <summary>
''' Shared members do the data access, and the instance method GetDetails serves the iGetDetails
''' lookup through the handler's own database object.
''' </summary>
Public Class clsQA_QuestionSet
  Implements iGetDetails
  ''' <summary>
  ''' Fills a new cls_QA_QuestionSet from row lRow of the first table. On an empty dataset or a
  ''' connector error the blank object is returned. A DBNull in any column other than the two dates
  ''' raises an exception that is caught, so the object comes back filled only up to that column.
  ''' </summary>
  Public Shared Function Populate_QA_QuestionSet(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_QA_QuestionSet
    Dim typQA_QuestionSet As cls_QA_QuestionSet
    typQA_QuestionSet = New cls_QA_QuestionSet
    Try
      With typConnection
        ' DatasetIsEmpty is three-state; the True (empty) case has no branch, so control falls
        ' through and the unfilled object is returned.
        Select Case .dbcConnector.DatasetIsEmpty(dtsDataset)
          Case TrueFalseErrorType.Error
            .chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, .dbcConnector.GetErrorException, MsgBoxStyle.Critical)
          Case TrueFalseErrorType.False
            ' lRow defaults to 0; an index past the last row throws and is handled by the Catch
            ' below.
            With dtsDataset.Tables(0).Rows(lRow)
              typQA_QuestionSet.ID = .Item("ID")
              typQA_QuestionSet.Code = .Item("Code").ToString
              typQA_QuestionSet.Description = .Item("Description").ToString
              typQA_QuestionSet.ReferenceTypeID = .Item("ReferenceTypeID")
              typQA_QuestionSet.ExternalReference = .Item("ExternalReference")
              typQA_QuestionSet.EnteredByID = .Item("EnteredByID")
              ' The dates are tested for DBNull because converting DBNull to Date throws; when
              ' null, the property keeps its default value.
              If IsDBNull(.Item("EnteredDate")) = False Then
                typQA_QuestionSet.EnteredDate = .Item("EnteredDate")
              End If
              typQA_QuestionSet.LastUpdatedByID = .Item("LastUpdatedByID")
              If IsDBNull(.Item("LastUpdated")) = False Then
                typQA_QuestionSet.LastUpdated = .Item("LastUpdated")
              End If
              typQA_QuestionSet.Active = .Item("Active")
              typQA_QuestionSet.IsDefaultForType = .Item("IsDefaultForType")
            End With
        End Select
      End With
    Catch excError As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
    End Try
    Return typQA_QuestionSet
  End Function
  ''' <summary>
  ''' Order matters: the row update, the clearing of other defaults and the line save all share one
  ''' transaction, so a failure in any of them rolls back all three. If BeginTransaction fails,
  ''' False is returned without an error report.
  ''' </summary>
  Public Shared Function UpdateQA_QuestionSet(ByVal typQA_QuestionSet As cls_QA_QuestionSet, ByVal typConnection As clsConnectionVars) As Boolean
    Dim blnOK As Boolean = False
    Try
      Dim sSQL As String = ""
      ' The SQL is built before the transaction opens; if building fails, the text returned is the
      ' LogCriticalError call, and that is what ExecSQL then runs.
      sSQL = GetSQL_Update_QA_QuestionSet(typQA_QuestionSet, typConnection)
      With typConnection
        If .dbcConnector.BeginTransaction = False Then Return False
        blnOK = .dbcConnector.ExecSQL(sSQL)
        ' Runs only after this row saved successfully; the clearing statement excludes this row's
        ' own ID, so only sibling sets of the same ReferenceTypeID lose the flag.
        If blnOK AndAlso typQA_QuestionSet.IsDefaultForType Then
          sSQL = GetSQL_SetOtherQuestionSetsForType_To_NotDefault(typQA_QuestionSet, typConnection)
          blnOK = .dbcConnector.ExecSQL(sSQL)
        End If
        If blnOK Then
          blnOK = clsQA_QuestionSetLine.SaveQuestionSetLines(typQA_QuestionSet, typConnection)
        End If
        If blnOK Then blnOK = .dbcConnector.CommitTransaction()
        ' Covers a failed commit as well as any earlier failed step, since blnOK is False in each
        ' case.
        If blnOK = False Then
          .dbcConnector.RollbackTransaction()
          .chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, .dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
        End If
      End With
    Catch excError As Exception
      ' An exception midway leaves the transaction open, so the Catch rolls it back too.
      typConnection.dbcConnector.RollbackTransaction()
      typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
    End Try
    Return blnOK
  End Function
  ''' <summary>
  ''' Same sequence as the update, but the insert goes through ExecTransaction and the new identity
  ''' is read back before the dependent steps run.
  ''' </summary>
  Public Shared Function InsertQA_QuestionSet(ByVal typQA_QuestionSet As cls_QA_QuestionSet, ByVal typConnection As clsConnectionVars) As Boolean
    Dim blnOK As Boolean = False
    Try
      Dim sSQL As String = ""
      sSQL = GetSQL_Insert_QA_QuestionSet(typQA_QuestionSet, typConnection)
      With typConnection
        If .dbcConnector.BeginTransaction = False Then Return False
        blnOK = .dbcConnector.ExecTransaction(sSQL)
        If blnOK Then
          ' The ID must be set before the next two steps: the clearing statement filters on ID <>
          ' this value, and the lines are saved with this object. Example: a default set with
          ' ReferenceTypeID 3 gets Identity 57, then rows with ReferenceTypeID 3 and ID other than
          ' 57 are set to 0.
          typQA_QuestionSet.ID = .dbcConnector.Identity
          If blnOK AndAlso typQA_QuestionSet.IsDefaultForType Then
            sSQL = GetSQL_SetOtherQuestionSetsForType_To_NotDefault(typQA_QuestionSet, typConnection)
            blnOK = .dbcConnector.ExecSQL(sSQL)
          End If
          If blnOK Then blnOK = clsQA_QuestionSetLine.SaveQuestionSetLines(typQA_QuestionSet, typConnection)
        End If
        If blnOK Then blnOK = .dbcConnector.CommitTransaction()
        If blnOK = False Then
          .dbcConnector.RollbackTransaction()
          .chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, .dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
        End If
      End With
    Catch excError As Exception
      typConnection.dbcConnector.RollbackTransaction()
      typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
    End Try
    Return blnOK
  End Function
  ''' <summary>
  ''' Code and Description go through Str2SQL; the numeric fields and ExternalReference are
  ''' concatenated as their plain text values. The column list must stay in the same order as the
  ''' VALUES list.
  ''' </summary>
  Public Shared Function GetSQL_Insert_QA_QuestionSet(ByVal typQA_QuestionSet As cls_QA_QuestionSet, ByVal typConnection As clsConnectionVars) As String
    Dim sSQL As String = ""
    Try
      With typQA_QuestionSet
        sSQL = " INSERT INTO [QA_QuestionSet] "
        sSQL += " ( "
        sSQL += "  [Code] "
        sSQL += ", [Description] "
        sSQL += ", [ReferenceTypeID] "
        sSQL += ", [ExternalReference] "
        sSQL += ", [EnteredByID] "
        sSQL += ", [EnteredDate] "
        sSQL += ", [LastUpdatedByID] "
        sSQL += ", [LastUpdated] "
        sSQL += ", [Active] "
        sSQL += ", [IsDefaultForType] "
        sSQL += " ) "
        sSQL += " VALUES "
        sSQL += " ( "
        sSQL += "  " & typConnection.dbcConnector.Str2SQL(.Code)
        sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Description)
        sSQL += ", " & .ReferenceTypeID
        sSQL += ", " & .ExternalReference
        sSQL += ", " & .EnteredByID
        ' EnteredDate and LastUpdated both take the server clock through GetDate(), not the
        ' object's own date values.
        sSQL += ", GetDate() "
        sSQL += ", " & .LastUpdatedByID
        sSQL += ", GetDate() "
        sSQL += ", " & .Active
        ' The flag is written as an explicit bit literal, 1 or 0.
        If .IsDefaultForType Then
          sSQL += ", CAST(1 as bit) "
        Else
          sSQL += ", CAST(0 as bit) "
        End If
        sSQL += " ) "
      End With
    Catch excError As Exception
      ' On failure the method returns a call to the LogCriticalError procedure carrying this
      ' method's name instead of an INSERT.
      sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function
  ''' <summary>
  ''' EnteredByID and EnteredDate are left out of SET, so an update keeps the original entry audit
  ''' values. Example: ID 12 ends the text with "WHERE [ID] = 12".
  ''' </summary>
  Public Shared Function GetSQL_Update_QA_QuestionSet(ByVal typQA_QuestionSet As cls_QA_QuestionSet, ByVal typConnection As clsConnectionVars) As String
    Dim sSQL As String = ""
    Try
      With typQA_QuestionSet
        sSQL = " UPDATE [QA_QuestionSet] "
        sSQL += " SET "
        sSQL += "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
        sSQL += ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
        sSQL += ", [ReferenceTypeID] = " & .ReferenceTypeID
        sSQL += ", [ExternalReference] = " & .ExternalReference
        sSQL += ", [LastUpdatedByID] = " & .LastUpdatedByID
        sSQL += ", [LastUpdated] = getdate() "
        sSQL += ", [Active] = " & .Active
        If .IsDefaultForType Then
          sSQL += ", [IsDefaultForType] = CAST(1 as bit) "
        Else
          sSQL += ", [IsDefaultForType] = CAST(0 as bit) "
        End If
        sSQL += " WHERE "
        sSQL += " [ID] "
        sSQL += " = "
        sSQL &= .ID
      End With
    Catch excError As Exception
      sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function
  ''' <summary>
  ''' Only builds the text; the caller executes it.
  ''' </summary>
  Public Shared Function GetSQL_Delete_QA_QuestionSet(ByVal typQA_QuestionSet As cls_QA_QuestionSet, ByVal typConnection As clsConnectionVars) As String
    Dim sSQL As String = ""
    Try
      sSQL = " DELETE [QA_QuestionSet] "
      sSQL += " WHERE "
      sSQL += " [ID] = " & typQA_QuestionSet.ID
    Catch excError As Exception
      sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function
  ''' <summary>
  ''' sCondition is appended verbatim after FROM, so it must carry its own leading space and WHERE
  ''' or ORDER BY keyword; the empty default returns every row. The column names must match the Item
  ''' lookups in Populate_QA_QuestionSet.
  ''' </summary>
  Public Shared Function GetSQL_QA_QuestionSet(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
    Dim sSQL As String = ""
    Try
      sSQL = " SELECT "
      sSQL += "  [ID] "
      sSQL += ", [Code] "
      sSQL += ", [Description] "
      sSQL += ", [ReferenceTypeID] "
      sSQL += ", [ExternalReference] "
      sSQL += ", [EnteredByID] "
      sSQL += ", [EnteredDate] "
      sSQL += ", [LastUpdatedByID] "
      sSQL += ", [LastUpdated] "
      sSQL += ", [Active] "
      sSQL += ", [IsDefaultForType] "
      sSQL += " FROM [QA_QuestionSet] "
      sSQL += sCondition
    Catch excError As Exception
      sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function

  ''' <summary>
  ''' Example: ID 57 with ReferenceTypeID 3 gives "UPDATE ... SET [IsDefaultForType] = CAST(0 as
  ''' bit) WHERE [ID] &lt;&gt; 57 AND ReferenceTypeID = 3", leaving at most this set flagged as
  ''' default for that type.
  ''' </summary>
  Public Shared Function GetSQL_SetOtherQuestionSetsForType_To_NotDefault(ByVal typQA_QuestionSet As cls_QA_QuestionSet, ByVal typConnection As clsConnectionVars) As String
    Dim sSQL As String = ""
    Try
      With typQA_QuestionSet
        sSQL = " UPDATE [QA_QuestionSet] "
        sSQL += " SET "
        sSQL += " [IsDefaultForType] = CAST(0 as bit) "
        sSQL += " WHERE "
        sSQL += " [ID] "
        sSQL += " <> "
        sSQL &= .ID
        sSQL += " AND ReferenceTypeID = " & .ReferenceTypeID
      End With
    Catch excError As Exception
      sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function

  ''' <summary>
  ''' The Long overload wraps the ID in a WHERE clause and delegates to the String overload;
  ''' overload resolution picks one by argument type.
  ''' </summary>
  Public Shared Function GetQA_QuestionSet(ByVal lQA_QuestionSetID As Long, ByVal typConnection As clsConnectionVars) As cls_QA_QuestionSet
    Dim typQA_QuestionSet As New cls_QA_QuestionSet
    Try
      typQA_QuestionSet = GetQA_QuestionSet(" WHERE [ID] = " & lQA_QuestionSetID, typConnection)
    Catch excError As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
    End Try
    Return typQA_QuestionSet
  End Function

  Public Shared Function GetQA_QuestionSet(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_QA_QuestionSet
    Dim typQA_QuestionSet As New cls_QA_QuestionSet
    Try
      Dim sSQL As String = ""
      sSQL = GetSQL_QA_QuestionSet(typConnection, sSearchClause)

      ' Only row 0 is mapped, so when the clause matches several rows, the first one returned
      ' wins.
      typQA_QuestionSet = Populate_QA_QuestionSet(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
    Catch excError As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
    End Try
    Return typQA_QuestionSet
  End Function

  ''' <summary>
  ''' Returns True when another row already uses sCode; lExceptID excludes the record being edited,
  ''' so saving it unchanged does not collide with itself.
  ''' </summary>
  Public Shared Function IsExist_QA_QuestionSet(ByVal sCode As String, ByVal lExceptID As Long, ByVal typConnection As clsConnectionVars) As Boolean
    Try
      Dim sSQL As String = ""
      sSQL = "SELECT TOP 1 ID FROM QA_QuestionSet WHERE Code = " & typConnection.dbcConnector.Str2SQL(sCode)
      sSQL += " AND ID <> " & lExceptID
      Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
        Case TrueFalseErrorType.Error
          ' After a connector error, execution leaves the Select and reaches the final Return
          ' True, so a failed check is treated as a duplicate.
          typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Case TrueFalseErrorType.False
          Return True
        Case TrueFalseErrorType.True
          Return False
      End Select
    Catch excError As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
    End Try
    Return True
  End Function
  ''' <summary>
  ''' Resolves a set by ID or by Code and fills the ByRef outputs only when exactly one row matches.
  ''' A search by ID ignores Active, while a search by Code also requires Active = 1.
  ''' </summary>
  Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, sSearch2 As String, ByVal eSearch As eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements iGetDetails.GetDetails
    Try
      Dim sSQL As String = ""
      ' TOP 2 is enough to tell a unique match from an ambiguous one without reading further rows.
      sSQL += " SELECT TOP 2"
      sSQL += "  [QA_QuestionSet].[ID] "
      sSQL += ", [QA_QuestionSet].[Code] "
      sSQL += ", [QA_QuestionSet].[Description] "
      sSQL += " FROM [QA_QuestionSet] "
      If eSearch = eSearchField.ID Then
        sSQL += " WHERE [QA_QuestionSet].[ID] = " & lID
      Else
        sSQL += " WHERE "
        Select Case eSearch
          Case eSearchField.Code : sSQL += " Code = " & chlHandler.DatabaseObject.Str2SQL(sCode)
        End Select
        sSQL += " AND Active = " & 1
      End If
      Dim dtsDataset As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)
      Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsDataset)
        Case TrueFalseErrorType.Error
          chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
          Return False
        Case TrueFalseErrorType.True : Return False
        Case TrueFalseErrorType.False
          ' Two matching rows count as no match, and the ByRef values are left as passed in.
          If dtsDataset.Tables(0).Rows.Count > 1 Then Return False
          sCode = dtsDataset.Tables(0).Rows(0).Item("Code").ToString
          sDescription = dtsDataset.Tables(0).Rows(0).Item("Description").ToString
          lID = dtsDataset.Tables(0).Rows(0).Item("ID")
          Return True
      End Select
    Catch excError As Exception
      chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
    End Try
    Return False
  End Function

  ''' <summary>
  ''' Returns the set's lines with their question details. Because of the LEFT JOIN, a line whose
  ''' QuestionID has no QA_Question row still appears, with null question columns. An empty result
  ''' is returned as the dataset itself; Nothing means an error.
  ''' </summary>
  Public Shared Function GetQA_QuestionSetQuestions(ByVal lQuestionSetID As Long, ByVal typConnection As clsConnectionVars) As DataSet
    Try
      Dim sSQL As String = ""
      sSQL = "SELECT "
      sSQL += "  [QA_QuestionSetLine].[ID] "
      sSQL += ", [QA_QuestionSetLine].[QuestionSetID] "
      sSQL += ", [QA_QuestionSetLine].[LineNo] "
      sSQL += ", [QA_QuestionSetLine].[QuestionID] "
      sSQL += ", [QA_Question].[Code] "
      sSQL += ", [QA_Question].[Question] "
      sSQL += ", [QA_Question].[AnswerType] "
      sSQL += ", [QA_Question].[ExpectedAnswerFrom] "
      sSQL += ", [QA_Question].[ExpectedAnswerTo] "
      sSQL += ", [QA_Question].[AnswerRequiredFlag] "
      sSQL += ", [QA_Question].[IncorrectPrompt] "
      sSQL += " FROM [QA_QuestionSetLine] "
      sSQL += " LEFT JOIN [QA_Question] ON [QA_Question].[ID] = [QA_QuestionSetLine].[QuestionID] "
      sSQL += " WHERE QA_QuestionSetLine.QuestionSetID = " & lQuestionSetID

      Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
        Case TrueFalseErrorType.Error
          typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Case Else
          Return dtsDataset
      End Select
    Catch excError As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
      Return Nothing
    End Try
    Return Nothing
  End Function

  ''' <summary>
  ''' Returns every answer header recorded against the set, joined to its answer lines; a header
  ''' with no lines still appears once, with null line columns. As above, Nothing signals an error
  ''' and an empty dataset means no answers.
  ''' </summary>
  Public Shared Function GetQA_QuestionSet_FML_QAAnswers(ByVal lQuestionSetID As Long, typConnection As clsConnectionVars) As DataSet
    Try
      Dim sSQL As String = ""
      sSQL = "SELECT "
      sSQL += "  [FML_QAAnswer].[ID] "
      sSQL += ", [FML_QAAnswer].[WarehouseID] "
      sSQL += ", [FML_QAAnswer].[WorkCentreID] "
      sSQL += ", [FML_QAAnswer].[ShiftID] "
      sSQL += ", [FML_QAAnswer].[AnswerDate]"
      sSQL += ", [FML_QAAnswer].[BatchCardID]"
      sSQL += ", [FML_QAAnswer].[ProductID]"
      sSQL += ", [FML_QAAnswer].[EquipmentID]"
      sSQL += ", [FML_QAAnswer].[ReferenceType]"
      sSQL += ", [FML_QAAnswer].[QuestionSetID]"
      sSQL += ", [FML_QAAnswer].[AnswerIndex]"
      sSQL += ", [FML_QAAnswer].[EnteredByID]"
      sSQL += ", [FML_QAAnswer].[EnteredDate]"
      sSQL += ", [FML_QAAnswer].[LastUpdatedByID]"
      sSQL += ", [FML_QAAnswer].[LastUpdated]"
      sSQL += ", [FML_QAAnswerLine].[ID]"
      sSQL += ", [FML_QAAnswerLine].[FML_QAAnswerID]"
      sSQL += ", [FML_QAAnswerLine].[QuestionSetLineID]"
      sSQL += ", [FML_QAAnswerLine].[QuestionID]"
      sSQL += ", [FML_QAAnswerLine].[Question]"
      sSQL += ", [FML_QAAnswerLine].[AnswerType]"
      sSQL += ", [FML_QAAnswerLine].[AnswerText]"
      sSQL += ", [FML_QAAnswerLine].[AnswerNumber]"
      sSQL += ", [FML_QAAnswerLine].[EnteredByID]"
      sSQL += ", [FML_QAAnswerLine].[EnteredDate]"
      sSQL += ", [FML_QAAnswerLine].[LastUpdatedByID]"
      sSQL += ", [FML_QAAnswerLine].[LastUpdated]"
      sSQL += " FROM [FML_QAAnswer] "
      sSQL += " LEFT JOIN [FML_QAAnswerLine] ON [FML_QAAnswer].[ID] = [FML_QAAnswerLine].[FML_QAAnswerID] "
      sSQL += " WHERE [FML_QAAnswer].[QuestionSetID] = " & lQuestionSetID

      Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
        Case TrueFalseErrorType.Error
          typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Case Else
          Return dtsDataset
      End Select
    Catch excError As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
      Return Nothing
    End Try
    Return Nothing
  End Function

  ''' <summary>
  ''' Returns True when the set may be changed: either it is unsaved (ID 0), or it is unreferenced,
  ''' or the user confirms after being shown where it is used. Four probes each wrap a SELECT in a
  ''' derived table and take TOP 1 ID, and each hit appends a label to a list.
  ''' </summary>
  Public Shared Function QuestionSetUsedAllowChanges(ByVal typQA_QuestionSet As cls_QA_QuestionSet, ByVal typConnection As clsConnectionVars) As Boolean
    Try
      If typQA_QuestionSet.ID = 0 Then Return True
      Dim sSQL As String = ""
      Dim sWhere As String = ""
      Dim dtsDataset As DataSet
      Dim sAlreadyReferencedIn As String = ""

      ' The same filter is passed into the three other classes' SQL builders; the fourth probe
      ' applies it to the outer derived table instead.
      sWhere = " WHERE QuestionSetID = " & typQA_QuestionSet.ID

      'Checks that this questionset is not already referenced in interval records
      sSQL = " SELECT TOP 1 ID FROM ( "
      sSQL += clsQCIntervalRecord.GetSQL_FML_QCIntervalRecord(typConnection, sWhere)
      sSQL += " ) AS TestTable "
      dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
        Case TrueFalseErrorType.Error
          typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
          ' The stored error is cleared so the next probe starts clean; a probe that errors adds
          ' nothing to the list, so that source counts as unreferenced.
          typConnection.dbcConnector.ClearErrorException()
        Case TrueFalseErrorType.True
        Case TrueFalseErrorType.False
          ' Labels are joined with a comma and a line break; example: two hits give "Interval
          ' Records," then a new line, then "Downtime entries".
          If sAlreadyReferencedIn <> "" Then sAlreadyReferencedIn &= "," & vbCrLf
          sAlreadyReferencedIn &= "Interval Records"
      End Select

      'Checks that this questionset is not already referenced in downtime entries
      sSQL = " SELECT TOP 1 ID FROM ( "
      sSQL += clsDowntime.GetSQL_FML_Downtime(typConnection, sWhere)
      sSQL += " ) AS TestTable "
      dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
        Case TrueFalseErrorType.Error
          typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
          typConnection.dbcConnector.ClearErrorException()
        Case TrueFalseErrorType.True
        Case TrueFalseErrorType.False
          If sAlreadyReferencedIn <> "" Then sAlreadyReferencedIn &= "," & vbCrLf
          sAlreadyReferencedIn &= "Downtime entries"
      End Select

      'Checks that this questionset is not already referenced in QA Answers
      sSQL = " SELECT TOP 1 ID FROM ( "
      sSQL += clsFMLQAAnswer.GetSQL_FML_QAAnswer(typConnection, sWhere)
      sSQL += " ) AS TestTable "
      dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
        Case TrueFalseErrorType.Error
          typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
          typConnection.dbcConnector.ClearErrorException()
        Case TrueFalseErrorType.True
        Case TrueFalseErrorType.False
          If sAlreadyReferencedIn <> "" Then sAlreadyReferencedIn &= "," & vbCrLf
          sAlreadyReferencedIn &= "Quality Assurance Answers"
      End Select

      'Checks that this questionset is not already referenced in Positive Release
      sSQL = " SELECT TOP 1 ID FROM ( "
      sSQL += "   SELECT "
      sSQL += "     PRH.ID "
      sSQL += "     ,P.DespatchQuSetID AS QuestionSetID "
      sSQL += "   FROM [FML_PositiveReleaseHeader] PRH "
      sSQL += "   LEFT JOIN Product P On P.ID = ProductID"
      sSQL += " ) AS TestTable "
      ' The filter goes outside the derived table because QuestionSetID exists there only as the
      ' alias of Product.DespatchQuSetID, reached through each release header's ProductID.
      sSQL += sWhere
      dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
        Case TrueFalseErrorType.Error
          typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
          typConnection.dbcConnector.ClearErrorException()
        Case TrueFalseErrorType.True
        Case TrueFalseErrorType.False
          If sAlreadyReferencedIn <> "" Then sAlreadyReferencedIn &= "," & vbCrLf
          sAlreadyReferencedIn &= "Positive Release Answers"
      End Select

      If sAlreadyReferencedIn <> "" Then
        ' Shows the multilingual message keyed "clsQA_QuestionSet_1" with the list wrapped in line
        ' breaks; only a Yes answer allows the change.
        Return typConnection.chlHandler.MLMsg_Handler("clsQA_QuestionSet_1", MsgBoxStyle.Critical Or MsgBoxStyle.Question Or MsgBoxStyle.YesNo, {vbCrLf & sAlreadyReferencedIn & vbCrLf}) = MsgBoxResult.Yes
      Else
        Return True
      End If
    Catch excError As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
    End Try
    ' Reached only after an exception, so an unexpected failure blocks the change.
    Return False
  End Function

End Class
