''' <summary>
''' Maps rows of the QA_Question table to cls_QA_Question objects and back, together with each
''' question's multiple-choice lines. The GetSQL_ functions build the SQL text, and the connector
''' held in clsConnectionVars runs it. Reads pass the returned DataSet to Populate_QA_Question and
''' then load child lines by the question ID. Insert and Update write the question row first, then
''' delete every stored child row for that ID and re-insert the object's current lines in one batch,
''' so the in-memory list replaces what was stored. Errors go to the connection's handler instead of
''' propagating, so callers see failure only as a False result or an object left at its defaults.
''' </summary>
Public Class clsQA_Question
  'WARNING - THIS MODULE IS MACHINE GENERATED.  ALTERATIONS WILL BE REPLACED WHEN AN UPDATE IS RUN

  Implements AdvancedTextBox.iGetDetails

  ''' <summary>
  ''' Copies one DataRow, chosen by lRow (the first row by default), into a new cls_QA_Question. The
  ''' object is returned even when nothing is copied: for an empty dataset, the error result -1, or
  ''' an exception part-way through, the caller gets an object whose unset fields keep their
  ''' defaults.
  ''' </summary>
  Public Shared Function Populate_QA_Question(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_QA_Question
    Dim typQA_Question As New cls_QA_Question
    Try
      ' DatasetIsEmpty gives -1 on error and False when rows exist. Any other result, such as the
      ' empty case, skips the copy entirely.
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
        Case -1
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
        Case False
          ' Code, Question and IncorrectPrompt go through ToString, so a DBNull in them becomes an
          ' empty string. Only the two date columns are checked with IsDBNull, and they keep their
          ' default when null.
          With dtsDataset.Tables(0).Rows(lRow)
            'ID
            typQA_Question.ID = .Item("ID")
            'Code
            typQA_Question.Code = .Item("Code").ToString
            'Question
            typQA_Question.Question = .Item("Question").ToString
            'ReferenceTypeID
            typQA_Question.ReferenceTypeID = .Item("ReferenceTypeID")
            'AnswerType
            typQA_Question.AnswerType = .Item("AnswerType")
            'ExpectedAnswerFrom
            typQA_Question.ExpectedAnswerFrom = .Item("ExpectedAnswerFrom")
            'ExpectedAnswerTo
            typQA_Question.ExpectedAnswerTo = .Item("ExpectedAnswerTo")
            'AnswerRequiredFlag
            typQA_Question.AnswerRequiredFlag = .Item("AnswerRequiredFlag")
            'IncorrectPrompt
            typQA_Question.IncorrectPrompt = .Item("IncorrectPrompt").ToString
            'EnteredByID
            typQA_Question.EnteredByID = .Item("EnteredByID")
            'EnteredDate
            If Not IsDBNull(.Item("EnteredDate")) Then typQA_Question.EnteredDate = .Item("EnteredDate")
            'LastUpdatedByID
            typQA_Question.LastUpdatedByID = .Item("LastUpdatedByID")
            'LastUpdated
            If Not IsDBNull(.Item("LastUpdated")) Then typQA_Question.LastUpdated = .Item("LastUpdated")
            'Active
            typQA_Question.Active = .Item("Active")
            'SpawnCorrectQuestionID
            typQA_Question.SpawnCorrectQuestionID = .Item("SpawnCorrectQuestionID")
            'SpawnIncorrectQuestionID
            typQA_Question.SpawnIncorrectQuestionID = .Item("SpawnIncorrectQuestionID")
            'DataFieldLinkID
            typQA_Question.DataFieldLinkID = .Item("DataFieldLinkID")
          End With
      End Select
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return typQA_Question
  End Function

  ''' <summary>
  ''' Writes the question row with an UPDATE, then replaces its stored multiple-choice lines. Each
  ''' ExecSQL call runs on its own, so when the child step fails, False is returned after the
  ''' question row has already been updated.
  ''' </summary>
  Public Shared Function UpdateQA_Question(ByVal typQA_Question As cls_QA_Question, ByVal typConnection As clsConnectionVars) As Boolean
    Dim blnResult As Boolean = False
    Try
      Dim sSQL As String = ""
      sSQL = clsQA_Question.GetSQL_Update_QA_Question(typQA_Question, typConnection)
      ' ExecSQL reports failure as False, and the handler then receives the details from
      ' GetErrorException.
      blnResult = typConnection.dbcConnector.ExecSQL(sSQL)
      If blnResult = False Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical) : Return blnResult
      'Child MultipleChoiceLines
      blnResult = clsQAQuestionMultipleChoice.DeleteQA_QuestionMultipleChoice(" WHERE QuestionID = " & typQA_Question.ID.ToString, typConnection)
      ' The delete result is held in blnResult. If it failed, the insert batch below is skipped
      ' and the following check reports the error and returns False. If there are no lines, the
      ' method's result is just the delete's result.
      sSQL = ""
      ' Each line is stamped with this question's ID before its INSERT text is built, and the
      ' statements are joined with newlines. For example, three lines give three INSERT statements
      ' sent in a single ExecSQL call.
      For iIndex = 0 To typQA_Question.MultipleChoiceLines.Count - 1
        typQA_Question.MultipleChoiceLines(iIndex).QuestionID = typQA_Question.ID
        sSQL &= clsQAQuestionMultipleChoice.GetSQL_Insert_QA_QuestionMultipleChoice(typQA_Question.MultipleChoiceLines(iIndex), typConnection) & vbNewLine
      Next
      ' An empty list sends no SQL at all, so a question saved with every line removed ends up
      ' with no child rows.
      If blnResult = True And typQA_Question.MultipleChoiceLines.Count > 0 Then blnResult = typConnection.dbcConnector.ExecSQL(sSQL)
      If blnResult = False Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical) : Return blnResult
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return blnResult
  End Function

  ''' <summary>
  ''' Follows the same sequence as UpdateQA_Question, except that the new row's ID is read from the
  ''' connector's Identity and written back into the object, so the caller holds the generated ID
  ''' afterwards.
  ''' </summary>
  Public Shared Function InsertQA_Question(ByVal typQA_Question As cls_QA_Question, ByVal typConnection As clsConnectionVars) As Boolean
    Dim blnResult As Boolean = False
    Try
      Dim sSQL As String = ""
      sSQL = clsQA_Question.GetSQL_Insert_QA_Question(typQA_Question, typConnection)
      blnResult = typConnection.dbcConnector.ExecSQL(sSQL)
      If blnResult = False Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical) : Return blnResult
      ' The ID is taken here, before the child step, because each child line below takes its
      ' QuestionID from it.
      typQA_Question.ID = typConnection.dbcConnector.Identity
      'Child MultipleChoiceLines
      blnResult = clsQAQuestionMultipleChoice.DeleteQA_QuestionMultipleChoice(" WHERE QuestionID = " & typQA_Question.ID.ToString, typConnection)
      ' As in UpdateQA_Question, the child lines are rebuilt after a delete by QuestionID, and the
      ' delete's result still decides whether the batch runs.
      sSQL = ""
      For iIndex = 0 To typQA_Question.MultipleChoiceLines.Count - 1
        typQA_Question.MultipleChoiceLines(iIndex).QuestionID = typQA_Question.ID
        sSQL &= clsQAQuestionMultipleChoice.GetSQL_Insert_QA_QuestionMultipleChoice(typQA_Question.MultipleChoiceLines(iIndex), typConnection) & vbNewLine
      Next
      If blnResult = True And typQA_Question.MultipleChoiceLines.Count > 0 Then blnResult = typConnection.dbcConnector.ExecSQL(sSQL)
      If blnResult = False Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical) : Return blnResult
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return blnResult
  End Function

  ''' <summary>
  ''' Builds an INSERT whose column list and VALUES list run in the same order, so a new column must
  ''' be added at the same position in both. ID is left out, because InsertQA_Question reads it back
  ''' from Identity.
  ''' </summary>
  Public Shared Function GetSQL_Insert_QA_Question(ByVal typQA_Question As cls_QA_Question, ByVal typConnection As clsConnectionVars) As String
    Dim sSQL As String = ""
    Try
      With typQA_Question
        sSQL = " INSERT INTO [QA_Question] "
        sSQL &= " ( "
        'Code
        sSQL &= "  [Code] "
        'Question
        sSQL &= ", [Question] "
        'ReferenceTypeID
        sSQL &= ", [ReferenceTypeID] "
        'AnswerType
        sSQL &= ", [AnswerType] "
        'ExpectedAnswerFrom
        sSQL &= ", [ExpectedAnswerFrom] "
        'ExpectedAnswerTo
        sSQL &= ", [ExpectedAnswerTo] "
        'AnswerRequiredFlag
        sSQL &= ", [AnswerRequiredFlag] "
        'IncorrectPrompt
        sSQL &= ", [IncorrectPrompt] "
        'EnteredByID
        sSQL &= ", [EnteredByID] "
        'EnteredDate
        sSQL &= ", [EnteredDate] "
        'LastUpdatedByID
        sSQL &= ", [LastUpdatedByID] "
        'LastUpdated
        sSQL &= ", [LastUpdated] "
        'Active
        sSQL &= ", [Active] "
        'SpawnCorrectQuestionID
        sSQL &= ", [SpawnCorrectQuestionID] "
        'SpawnIncorrectQuestionID
        sSQL &= ", [SpawnIncorrectQuestionID] "
        'DataFieldLinkID
        sSQL &= ", [DataFieldLinkID] "
        sSQL &= " ) "
        sSQL &= " VALUES "
        ' Str2SQL quotes the three text fields, and every other field is appended with & as its VB
        ' string form, without quoting. EnteredDate and LastUpdated come from the server's
        ' GetDate(), so the object's own date values are not used on insert.
        sSQL &= " ( "
        'Code
        sSQL &= "  " & typConnection.dbcConnector.Str2SQL(.Code)
        'Question
        sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Question)
        'ReferenceTypeID
        sSQL &= ", " & .ReferenceTypeID
        'AnswerType
        sSQL &= ", " & .AnswerType
        'ExpectedAnswerFrom
        sSQL &= ", " & .ExpectedAnswerFrom
        'ExpectedAnswerTo
        sSQL &= ", " & .ExpectedAnswerTo
        'AnswerRequiredFlag
        sSQL &= ", " & .AnswerRequiredFlag
        'IncorrectPrompt
        sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.IncorrectPrompt)
        'EnteredByID
        sSQL &= ", " & .EnteredByID
        'EnteredDate
        sSQL &= ", GetDate() "
        'LastUpdatedByID
        sSQL &= ", " & .LastUpdatedByID
        'LastUpdated
        sSQL &= ", getdate() "
        'Active
        sSQL &= ", " & .Active
        'SpawnCorrectQuestionID
        sSQL &= ", " & .SpawnCorrectQuestionID
        'SpawnIncorrectQuestionID
        sSQL &= ", " & .SpawnIncorrectQuestionID
        'DataFieldLinkID
        sSQL &= ", " & .DataFieldLinkID
        sSQL &= " ) "
      End With
    Catch ex As Exception
      ' On any exception, the returned text becomes a call to LogCriticalError naming this method,
      ' so a caller that executes the result logs the failure instead of running a half-built
      ' statement.
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function

  ''' <summary>
  ''' Builds an UPDATE keyed on the object's ID. EnteredByID and EnteredDate are not in the SET
  ''' list, so they keep the values written at insert, while LastUpdated is set from the server
  ''' clock each time.
  ''' </summary>
  Public Shared Function GetSQL_Update_QA_Question(ByVal typQA_Question As cls_QA_Question, ByVal typConnection As clsConnectionVars) As String
    Dim sSQL As String = ""
    Try
      With typQA_Question
        sSQL = " UPDATE [QA_Question] "
        sSQL &= " SET "
        'Code
        sSQL &= "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
        'Question
        sSQL &= ", [Question] = " & typConnection.dbcConnector.Str2SQL(.Question)
        'ReferenceTypeID
        sSQL &= ", [ReferenceTypeID] = " & .ReferenceTypeID
        'AnswerType
        sSQL &= ", [AnswerType] = " & .AnswerType
        'ExpectedAnswerFrom
        sSQL &= ", [ExpectedAnswerFrom] = " & .ExpectedAnswerFrom
        'ExpectedAnswerTo
        sSQL &= ", [ExpectedAnswerTo] = " & .ExpectedAnswerTo
        'AnswerRequiredFlag
        sSQL &= ", [AnswerRequiredFlag] = " & .AnswerRequiredFlag
        'IncorrectPrompt
        sSQL &= ", [IncorrectPrompt] = " & typConnection.dbcConnector.Str2SQL(.IncorrectPrompt)
        'LastUpdatedByID
        sSQL &= ", [LastUpdatedByID] = " & .LastUpdatedByID
        'LastUpdated
        sSQL &= ", [LastUpdated] = getdate() "
        'Active
        sSQL &= ", [Active] = " & .Active
        'SpawnCorrectQuestionID
        sSQL &= ", [SpawnCorrectQuestionID] = " & .SpawnCorrectQuestionID
        'SpawnIncorrectQuestionID
        sSQL &= ", [SpawnIncorrectQuestionID] = " & .SpawnIncorrectQuestionID
        'DataFieldLinkID
        sSQL &= ", [DataFieldLinkID] = " & .DataFieldLinkID
        ' For ID 42, the pieces join to " WHERE  [ID]  = 42".
        sSQL &= " WHERE "
        sSQL &= " [ID] "
        sSQL &= " = "
        sSQL &= .ID
      End With
    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function

  ''' <summary>
  ''' Returns the DELETE text for the object's ID without running it. The statement covers only the
  ''' QA_Question row, not its multiple-choice lines.
  ''' </summary>
  Public Shared Function GetSQL_Delete_QA_Question(ByVal typQA_Question As cls_QA_Question, ByVal typConnection As clsConnectionVars) As String
    Dim sSQL As String = ""
    Try
      sSQL = " DELETE [QA_Question] "
      sSQL &= " WHERE "
      sSQL &= " [ID] = " & typQA_Question.ID
    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function

  ''' <summary>
  ''' Selects exactly the columns Populate_QA_Question reads, under the same names, so the two must
  ''' change together.
  ''' </summary>
  Public Shared Function GetSQL_QA_Question(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
    Dim sSQL As String = ""
    Try
      sSQL = " SELECT "
      'ID
      sSQL &= "  [ID] "
      'Code
      sSQL &= ", [Code] "
      'Question
      sSQL &= ", [Question] "
      'ReferenceTypeID
      sSQL &= ", [ReferenceTypeID] "
      'AnswerType
      sSQL &= ", [AnswerType] "
      'ExpectedAnswerFrom
      sSQL &= ", [ExpectedAnswerFrom] "
      'ExpectedAnswerTo
      sSQL &= ", [ExpectedAnswerTo] "
      'AnswerRequiredFlag
      sSQL &= ", [AnswerRequiredFlag] "
      'IncorrectPrompt
      sSQL &= ", [IncorrectPrompt] "
      'EnteredByID
      sSQL &= ", [EnteredByID] "
      'EnteredDate
      sSQL &= ", [EnteredDate] "
      'LastUpdatedByID
      sSQL &= ", [LastUpdatedByID] "
      'LastUpdated
      sSQL &= ", [LastUpdated] "
      'Active
      sSQL &= ", [Active] "
      'SpawnCorrectQuestionID
      sSQL &= ", [SpawnCorrectQuestionID] "
      'SpawnIncorrectQuestionID
      sSQL &= ", [SpawnIncorrectQuestionID] "
      'DataFieldLinkID
      sSQL &= ", [DataFieldLinkID] "
      sSQL &= " FROM [QA_Question] "
      ' sCondition is appended unchanged after the trailing space of FROM, so it must carry its
      ' own keyword. For example, " WHERE [ID] = 5" ends the statement as "FROM [QA_Question]
      ' WHERE [ID] = 5", and the default empty string selects every row.
      sSQL &= sCondition
    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function

  ''' <summary>
  ''' Turns the ID into a clause and defers to the string overload. For 42, the clause is " WHERE
  ''' [ID] = 42".
  ''' </summary>
  Public Shared Function GetQA_Question(ByVal lQA_QuestionID As Long, ByVal typConnection As clsConnectionVars) As cls_QA_Question
    Dim typQA_Question As New cls_QA_Question
    Try
      typQA_Question = GetQA_Question(" WHERE [ID] = " & lQA_QuestionID, typConnection)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return typQA_Question
  End Function

  ''' <summary>
  ''' Loads the first row matching sSearchClause, then its multiple-choice lines. Only row 0 is used
  ''' even when the clause matches several questions. When nothing matches, Populate returns a
  ''' default object, and the child lookup runs with that object's default ID.
  ''' </summary>
  Public Shared Function GetQA_Question(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_QA_Question
    Dim typQA_Question As New cls_QA_Question
    Try
      Dim sSQL As String = ""
      ' The clause takes the same form as the sCondition argument of GetSQL_QA_Question: a
      ' complete clause beginning with its keyword.
      sSQL = clsQA_Question.GetSQL_QA_Question(typConnection, sSearchClause)
      'populate single instance
      typQA_Question = Populate_QA_Question(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

      'load MultipleChoiceLines
      typQA_Question.MultipleChoiceLines = clsQAQuestionMultipleChoice.GetAllMultipleChoiceOptions(typQA_Question.ID, typConnection)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return typQA_Question
  End Function

  ''' <summary>
  ''' Reports whether another question already uses sCode, ignoring the row whose ID is lExceptID so
  ''' that a record being edited does not match itself. TOP 1 is enough because only the presence of
  ''' a row matters.
  ''' </summary>
  Public Shared Function IsExist_QA_Question(ByVal sCode As String, ByVal lExceptID As Long, ByVal typConnection As clsConnectionVars) As Boolean
    Try
      Dim sSQL As String = ""
      sSQL = "SELECT TOP 1 ID FROM QA_Question WHERE Code = " & typConnection.dbcConnector.Str2SQL(sCode)
      sSQL &= " AND ID <> " & lExceptID
      Dim dstData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
      ' A non-empty result means the code is taken (True), and the empty result means it is free
      ' (False). The error value -1 and any exception fall through to the final Return True, so a
      ' failed check reads as the code being in use.
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dstData)
        Case -1
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Case False
          Return True
        Case DBConnector.TrueFalseErrorType.[True]
          Return False
      End Select
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return True
  End Function

#Region "Interface Functions"

#Region "Get Details"
  ''' <summary>
  ''' Finds one question for an AdvancedTextBox and, on success, writes its ID, Code and Question
  ''' text back through the ByRef arguments. It queries through the caller's handler and its
  ''' DatabaseObject, not a clsConnectionVars.
  ''' </summary>
  Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
    Try
      Dim sSQL As String = ""

      ' TOP 2 instead of TOP 1 lets the code tell a unique match from an ambiguous one without
      ' fetching every matching row.
      sSQL &= " SELECT TOP 2"
      sSQL &= "  [QA_Question].[ID] "
      sSQL &= ", [QA_Question].[Code] "
      sSQL &= ", [QA_Question].[Question] "
      sSQL &= " FROM [QA_Question] "

      Dim dstDataset As DataSet
      ' A search by ID ignores the Active flag, while a search by code matches only questions
      ' whose Active equals YesNoType.Yes.
      If eSearch = AdvancedTextBox.eSearchField.ID Then
        sSQL &= " WHERE [QA_Question].[ID] = " & lID
      Else
        sSQL &= " WHERE "
        Select Case eSearch
          Case AdvancedTextBox.eSearchField.CODE : sSQL &= " Code = " & chlHandler.DatabaseObject.Str2SQL(sCode)

        End Select
        ' The Active filter is joined with AND, so it follows the code condition added in the
        ' Select Case above.
        sSQL &= " AND Active = " & DBConnector.YesNoType.Yes
      End If

      dstDataset = chlHandler.DatabaseObject.GetDataSet(sSQL)

      Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dstDataset)
        Case -1
          chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException(), MsgBoxStyle.Critical)
          Return False
        ' No matching row returns False and leaves the ByRef arguments as the caller passed them.
        Case DBConnector.TrueFalseErrorType.[True]
          Return False
        Case False
          ' When two active questions share a code, two rows come back, so the lookup returns
          ' False and the ByRef arguments keep their incoming values.
          If dstDataset.Tables(0).Rows.Count > 1 Then Return False 'Condition will remain false
          sCode = dstDataset.Tables(0).Rows(0)("Code").ToString
          sDescription = dstDataset.Tables(0).Rows(0)("Question").ToString
          ' lID is overwritten with the stored ID, which lets a search by code hand the matching
          ' record's ID back to the caller.
          lID = dstDataset.Tables(0).Rows(0)("ID")
          Return True
      End Select
    Catch ex As Exception
      chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return False
  End Function
#End Region

#End Region

End Class
