''' <summary>
''' Reads, maps and writes rows of the SupportFollowUpHistory table through shared methods that
''' build SQL text and pass it to the connector held in the given clsConnectionVars. The GetSQL_
''' builders produce SELECT, INSERT, UPDATE and DELETE text. GetSupportFollowUpHistory runs the
''' SELECT for one note, Populate_SupportFollowUpHistory turns one row of the result into a
''' cls_SupportFollowUpHistory, and the Insert and Update wrappers execute single statements.
''' SaveSupportFollowUpHistorys chains the delete and one insert per entry into a single batch.
''' Exceptions go to the connection's handler instead of propagating, so callers learn of failure
''' from the returned value.
''' </summary>
Public Class clsSupportFollowUpHistory

 ''' <summary>
 ''' Filters the joined SELECT to one note's rows, so the dataset may hold zero, one or many
 ''' follow-ups; the caller picks a row index for Populate_SupportFollowUpHistory.
 ''' </summary>
 Public Shared Function GetSupportFollowUpHistory(ByVal lSupportNoteID As Long, ByVal typConnection As clsConnectionVars) As DataSet
  Dim dtsDataset As DataSet = Nothing

  Try
   Dim sSQL As String = ""

   '__ Get SQL to execute 
   sSQL = GetSQL_SupportFollowUpHistory(typConnection, "WHERE SupportNoteID = " & lSupportNoteID)

   '__ Execute SQL 
   dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

   '__ Check if dataset is empty -> handle sql errors
   If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = DBConnector.TrueFalseErrorType.Error Then
    ' Only the Error result is reported; an empty result is normal and the dataset is still
    ' returned.
    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
   End If

   gcmlFunction.SetDefault(dtsDataset, "")
  Catch ex As Exception
   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
  End Try

  ' After an exception this is whatever had been assigned before it, which is Nothing if
  ' GetDataSet never returned.
  Return dtsDataset
 End Function


 ''' <summary>
 ''' Maps row lRow (default 0, the first row) of the first table. On an empty or failed dataset, or
 ''' an out-of-range row, the object is returned without any field set here. An exception partway
 ''' through, such as a NULL in an unguarded column, returns it with only the fields set up to that
 ''' point.
 ''' </summary>
 Public Shared Function Populate_SupportFollowUpHistory(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_SupportFollowUpHistory
  Dim typNew As New cls_SupportFollowUpHistory
  Try
   ' There is no case for True, so an empty dataset falls through without a report.
   Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
    Case DBConnector.TrueFalseErrorType.Error
     typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
    Case DBConnector.TrueFalseErrorType.False
     With dtsDataset.Tables(0).Rows(lRow)
      ' This ID is what GetSQL_Update_SupportFollowUpHistory puts in its WHERE clause, so objects
      ' meant for updating need it set from the row.
      typNew.ID = .Item("ID")
      typNew.SupportNoteID = .Item("SupportNoteID")
      ' Only the two dates are checked for DBNull; when NULL they keep the object's default. The
      ' description uses ToString, so a NULL becomes an empty string.
      If Not IsDBNull(.Item("FollowUpDate")) Then typNew.FollowUpDate = .Item("FollowUpDate")
      typNew.FollowUpDescription = .Item("FollowUpDescription").ToString
      typNew.FollowUpAllocateToID = .Item("FollowUpAllocateToID")
      typNew.FollowUpPriorityID = .Item("FollowUpPriorityID")
      typNew.FollowUpStatusID = .Item("FollowUpStatusID")
      typNew.FollowUpEnteredByID = .Item("FollowUpEnteredByID")
      If Not IsDBNull(.Item("LastUpdated")) Then typNew.LastUpdated = .Item("LastUpdated")
     End With
   End Select

  Catch ex As Exception
   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
  End Try

  Return typNew
 End Function

 ''' <summary>
 ''' Returns ExecSQL's result for the one row matching the object's ID. It is False also when
 ''' building or running the statement threw.
 ''' </summary>
 Public Shared Function UpdateSupportFollowUpHistory(ByVal typSupportFollowUpHistory As cls_SupportFollowUpHistory, ByVal typConnection As clsConnectionVars) As Boolean
  Dim bUpdated As Boolean = False
  Try
   Dim sSQL As String = ""

   '__ Get SQL to execute 
   sSQL = GetSQL_Update_SupportFollowUpHistory(typSupportFollowUpHistory, typConnection)

   '__ Execute SQL 
   bUpdated = typConnection.dbcConnector.ExecSQL(sSQL)

   ' The connector's stored exception is reported, since ExecSQL only returns a flag.
   If bUpdated = False Then
    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
   End If
  Catch ex As Exception
   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
  End Try

  Return bUpdated
 End Function

 ''' <summary>
 ''' ID is not in the insert's column list, so the new row's ID comes from the database and the
 ''' object's ID is ignored.
 ''' </summary>
 Public Shared Function InsertSupportFollowUpHistory(ByVal typSupportFollowUpHistory As cls_SupportFollowUpHistory, ByVal typConnection As clsConnectionVars) As Boolean
  Dim bUpdated As Boolean = False
  Try
   Dim sSQL As String = ""

   '__ Get SQL to execute 
   sSQL = GetSQL_Insert_SupportFollowUpHistory(typSupportFollowUpHistory, typConnection)

   '__ Execute SQL 
   bUpdated = typConnection.dbcConnector.ExecSQL(sSQL)

   If bUpdated = False Then
    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
   End If
  Catch ex As Exception
   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
  End Try

  Return bUpdated
 End Function

 ''' <summary>
 ''' Numeric IDs are spliced in directly; the date and the description go through the connector's
 ''' Date2SQL and Str2SQL. For note 12, allocated 4, priority 3, status 7, entered by 9, the values
 ''' read "( 12, &lt;date&gt;, &lt;text&gt;, 4, 3, 7, 9, getdate() )".
 ''' </summary>
 Public Shared Function GetSQL_Insert_SupportFollowUpHistory(ByVal typSupportFollowUpHistory As cls_SupportFollowUpHistory, ByVal typConnection As clsConnectionVars) As String
  Dim sSQL As String = ""
  Try
   '__ Get SQL to insert 
   With typSupportFollowUpHistory
    sSQL = " INSERT INTO [SupportFollowUpHistory] "
    sSQL += " ( "
    sSQL += "  [SupportNoteID] "
    sSQL += ", [FollowUpDate] "
    sSQL += ", [FollowUpDescription] "
    sSQL += ", [FollowUpAllocateToID] "
    sSQL += ", [FollowUpPriorityID] "
    sSQL += ", [FollowUpStatusID] "
    sSQL += ", [FollowUpEnteredByID] "
    sSQL += ", [LastUpdated] "
    sSQL += " ) "
    sSQL += " VALUES "
    sSQL += " ( "
    sSQL += "  " & .SupportNoteID
    sSQL += ", " & typConnection.dbcConnector.Date2SQL(.FollowUpDate)
    sSQL += ", " & typConnection.dbcConnector.Str2SQL(.FollowUpDescription)
    sSQL += ", " & .FollowUpAllocateToID
    sSQL += ", " & .FollowUpPriorityID
    sSQL += ", " & .FollowUpStatusID
    sSQL += ", " & .FollowUpEnteredByID
    ' The object's LastUpdated is not used; the server's clock stamps the row.
    sSQL += ", getdate() "
    sSQL += " ) "
   End With

  Catch ex As Exception
   ' On failure the returned text calls the LogCriticalError procedure with this method's name. A
   ' batch built from it still runs, but that entry is not inserted.
   sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
  End Try

  Return sSQL
 End Function

 ''' <summary>
 ''' Every column is rewritten, SupportNoteID included, and LastUpdated is reset to the server time.
 ''' For ID 42 the text ends in "WHERE [ID] = 42", so only that row changes.
 ''' </summary>
 Public Shared Function GetSQL_Update_SupportFollowUpHistory(ByVal typSupportFollowUpHistory As cls_SupportFollowUpHistory, ByVal typConnection As clsConnectionVars) As String
  Dim sSQL As String = ""
  Try
   '__ Get SQL to update 
   With typSupportFollowUpHistory
    sSQL = " UPDATE [SupportFollowUpHistory] "
    sSQL += " SET "
    sSQL += "  [SupportNoteID] = " & .SupportNoteID
    sSQL += ", [FollowUpDate] = " & typConnection.dbcConnector.Date2SQL(.FollowUpDate)
    sSQL += ", [FollowUpDescription] = " & typConnection.dbcConnector.Str2SQL(.FollowUpDescription)
    sSQL += ", [FollowUpAllocateToID] = " & .FollowUpAllocateToID
    sSQL += ", [FollowUpPriorityID] = " & .FollowUpPriorityID
    sSQL += ", [FollowUpStatusID] = " & .FollowUpStatusID
    sSQL += ", [FollowUpEnteredByID] = " & .FollowUpEnteredByID
    sSQL += ", [LastUpdated] = getdate() "
    sSQL += " WHERE "
    sSQL += " [ID] "
    sSQL += " = "
    sSQL &= .ID
   End With

  Catch ex As Exception
   sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
  End Try

  Return sSQL
 End Function

 ''' <summary>
 ''' Targets every row of the note, not a single row. In SaveSupportFollowUpHistorys it comes first
 ''' in the batch, ahead of the re-inserts.
 ''' </summary>
 Public Shared Function GetSQL_Delete_SupportFollowUpHistory(ByVal lSupportNoteID As Long, ByVal typConnection As clsConnectionVars) As String
  Dim sSQL As String = ""
  Try
   sSQL = " DELETE [SupportFollowUpHistory] "
   sSQL += " WHERE "
   sSQL += " [SupportNoteID] = " & lSupportNoteID

  Catch ex As Exception
   sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
  End Try

  Return sSQL
 End Function

 ''' <summary>
 ''' sCondition is appended as given, with no keyword added, so it must carry its own WHERE or other
 ''' clause.
 ''' </summary>
 Public Shared Function GetSQL_SupportFollowUpHistory(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
  Dim sSQL As String = ""

  Try
   sSQL = " SELECT "
   ' ID and LastUpdated are qualified with the table name. The joined Param and User tables also
   ' have an ID column.
   sSQL += "  [SupportFollowUpHistory].[ID] "
   sSQL += ", [SupportNoteID] "
   sSQL += ", [FollowUpDate] "
   sSQL += ", [FollowUpDescription] "
   sSQL += ", [FollowUpAllocateToID] "
   sSQL += ", [FollowUpPriorityID] "
   ' Priority and status each join Param and Param_ML under their own aliases, so both resolve
   ' independently. GetSQL_MLField receives the field, both aliases and the result column name.
   sSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_Priority", "P_Priority_ML", "PriorityCode")
   sSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_Priority", "P_Priority_ML", "PriorityDesc")
   sSQL += ", [FollowUpStatusID] "
   sSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_Status", "P_Status_ML", "StatusCode")
   sSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_Status", "P_Status_ML", "StatusDesc")
   sSQL += ", [FollowUpEnteredByID] "
   sSQL += ", [SupportFollowUpHistory].[LastUpdated] "
   ' User is joined twice, plainly for the person who entered the row and as AT for the allocated
   ' person. Being LEFT JOINs, unmatched IDs still return the row, with a null name.
   sSQL += ", [User].[Username] as EnteredByName"
   sSQL += ", [AT].[Username] as AllocatedToName"
   sSQL += " FROM [SupportFollowUpHistory] "
   sSQL += " LEFT JOIN [Param] as [P_Priority] on [P_Priority].[ID] = [SupportFollowUpHistory].[FollowUpPriorityID]"
   sSQL += " LEFT JOIN [Param_ML] as [P_Priority_ML] on [P_Priority_ML].ID = [P_Priority].[ID]"
   sSQL += " LEFT JOIN [Param] as [P_Status] on [P_Status].[ID] = [SupportFollowUpHistory].[FollowUpStatusID]"
   sSQL += " LEFT JOIN [Param_ML] as [P_Status_ML] on [P_Status_ML].ID = [P_Status].[ID]"
   sSQL += " LEFT JOIN [User] on [User].[ID] = [SupportFollowUpHistory].[FollowUpEnteredByID]"
   sSQL += " LEFT JOIN [User]as [AT] on [AT].[ID] = [SupportFollowUpHistory].[FollowUpAllocateToID]"
   sSQL += sCondition

  Catch ex As Exception
   sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
  End Try

  Return sSQL
 End Function

 Public Shared Function SaveSupportFollowUpHistorys(ByVal typSupportNote As cls_Support_Notes, ByVal typConnection As clsConnectionVars) As Boolean
  Dim bSaved As Boolean
  Try
   Dim i As Integer
   Dim sSQL As String = ""

   '__ First delete all records 
   sSQL = GetSQL_Delete_SupportFollowUpHistory(typSupportNote.ID, typConnection)
   ' Replaces the note's whole follow-up list: every existing row for the note is deleted, then
   ' each entry in the array is inserted again. The delete and all inserts are sent as one batch
   ' and run in one transaction below.

   For i = 0 To typSupportNote.SupportFollowUpHistory.Length - 1
    ' Writes the note's ID back into the caller's entry objects, so every inserted row belongs to
    ' this note whatever it held before.
    typSupportNote.SupportFollowUpHistory(i).SupportNoteID = typSupportNote.ID

    ' vbCrLf separates the statements of the batch. With an empty array the batch holds only the
    ' delete, and the note's rows are all removed.
    sSQL &= vbCrLf & GetSQL_Insert_SupportFollowUpHistory(typSupportNote.SupportFollowUpHistory(i), typConnection)
   Next
   ' The transaction is the caller's when it holds one; otherwise CompleteTransaction begins one,
   ' and a failure anywhere in the batch rolls it back, keeping the old rows, and returns False.
   If typConnection.dbcConnector.IsInTransaction() Then
    bSaved = typConnection.dbcConnector.ExecTransaction(sSQL)
   Else
    bSaved = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
   End If
  Catch ex As Exception
   ' A Nothing array or entry lands here and returns False before anything has run.
   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
   Return False
  End Try

  Return bSaved
 End Function
End Class
