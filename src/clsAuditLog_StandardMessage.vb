' Maps AuditLog_StandardMessage rows to cls_AuditLog_StandardMessage objects and back. The Get
' routines build SELECT text, run it through typConnection.dbcConnector and pass the resulting
' DataSet to Populate, which copies one row into a new object. Insert and Update run their
' generated statements through a BeginTransaction, ExecTransaction and CommitTransaction sequence
' on the same connector, and roll back when a step fails. GetID_InsertIfNew and IfExists look up a
' message by source, action, old value and new value; GetID_InsertIfNew also inserts a new row
' when none matches, up to a cap for each source and action pair. Each method reports errors
' through typConnection.chlHandler.Err_Handler in its own Catch.
Imports DBConnector
Imports CentralHandlerLibrary

Public Class clsAuditLog_StandardMessage

#Region "Population Routines"

	''' <summary>
	''' Copies row iRow (default 0) of the first table into a new object, and the connector's
	''' DatasetIsEmpty result picks the branch. An empty dataset matches neither Case, so the caller
	''' gets a blank object with ID 0 and empty strings rather than Nothing.
	''' </summary>
	Public Shared Function Populate_AuditLog_StandardMessage(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_AuditLog_StandardMessage
		Dim typAuditLog_StandardMessage As New cls_AuditLog_StandardMessage
		Dim drwRow As DataRow = Nothing
		Try

			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case TrueFalseErrorType.False
					drwRow = dtsDataset.Tables(0).Rows(iRow)
					typAuditLog_StandardMessage.ID = drwRow.Item("ID")
					typAuditLog_StandardMessage.SourceEnum = drwRow.Item("SourceEnum")
					typAuditLog_StandardMessage.ActionEnum = drwRow.Item("ActionEnum")
					' ToString turns a DBNull text column into an empty string, so these four
					' fields hold text rather than Nothing once they are read.
					typAuditLog_StandardMessage.OldValue = drwRow.Item("OldValue").ToString
					typAuditLog_StandardMessage.NewValue = drwRow.Item("NewValue").ToString
					typAuditLog_StandardMessage.DefaultDescription = drwRow.Item("DefaultDescription").ToString
					typAuditLog_StandardMessage.Description = drwRow.Item("Description").ToString
					' LastUpdated is assigned only when the column is not null. Otherwise it keeps
					' the default Date value.
					If Not IsDBNull(drwRow.Item("LastUpdated")) Then typAuditLog_StandardMessage.LastUpdated = CDate(drwRow.Item("LastUpdated").ToString)
					typAuditLog_StandardMessage.LastUpdatedUserID = drwRow.Item("LastUpdatedUserID").ToString
				' Error means the connector could not inspect the dataset. Its stored exception is
				' reported, and the blank object is still returned.
				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typAuditLog_StandardMessage
	End Function

#End Region

#Region "Update/Insert/Delete Routines"

	''' <summary>
	''' Runs the generated UPDATE in its own transaction and returns True only when both the execute
	''' and the commit succeed.
	''' </summary>
	Public Shared Function UpdateAuditLog_StandardMessage(ByVal typAuditLog_StandardMessage As cls_AuditLog_StandardMessage, ByVal typConnection As clsConnectionVars) As Boolean
		Dim bSuccess As Boolean = Nothing
		Dim sSQLQuery As String = ""
		Try
            typConnection.dbcConnector.BeginTransaction()
            sSQLQuery = GetSQL_Update_AuditLog_StandardMessage(typAuditLog_StandardMessage, typConnection)
            bSuccess = typConnection.dbcConnector.ExecTransaction(sSQLQuery)
			' The commit is tried only after a successful execute, so a False from either step
			' leaves bSuccess False.
			If bSuccess Then bSuccess = typConnection.dbcConnector.CommitTransaction()
			' Nothing for a Boolean is False, so this test catches a failed execute as well as a
			' failed commit, and rolls back in both cases.
			If bSuccess = Nothing Then
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If
		Catch ex As Exception
            ' An exception after BeginTransaction would otherwise leave the transaction open, so
            ' it is rolled back before the error is reported.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
		Return bSuccess
	End Function

	''' <summary>
	''' Uses the same transaction sequence as UpdateAuditLog_StandardMessage, but also writes the
	''' key the database assigned back into the object that was passed in.
	''' </summary>
	Public Shared Function InsertAuditLog_StandardMessage(ByVal typAuditLog_StandardMessage As cls_AuditLog_StandardMessage, ByVal typConnection As clsConnectionVars) As Boolean
		Dim bSuccess As Boolean = Nothing
		Dim sSQLQuery As String = ""
		Try
            typConnection.dbcConnector.BeginTransaction()
            sSQLQuery = GetSQL_Insert_AuditLog_StandardMessage(typAuditLog_StandardMessage, typConnection)
            bSuccess = typConnection.dbcConnector.ExecTransaction(sSQLQuery)
			If bSuccess Then
				' The new key is read after a successful insert and before the commit. If the
				' execute fails, ID keeps whatever value the caller set.
				typAuditLog_StandardMessage.ID = typConnection.dbcConnector.Identity()
			End If
			If bSuccess Then bSuccess = typConnection.dbcConnector.CommitTransaction()
			If bSuccess = Nothing Then
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If
		Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
		Return bSuccess

    End Function

    ''' <summary>
    ''' Builds the INSERT text only. ID is left out of the column list, and
    ''' InsertAuditLog_StandardMessage reads it back through Identity. Enum fields go in as bare
    ''' integers and text fields go through Str2SQL. LastUpdated and LastUpdatedUserID ignore the
    ''' object's values and take GetDate() and the handler's current UserID instead.
    ''' </summary>
    Public Shared Function GetSQL_Insert_AuditLog_StandardMessage(ByVal typAuditLog_StandardMessage As cls_AuditLog_StandardMessage, ByVal typConnection As clsConnectionVars) As String

        Dim sSQLQuery As String = ""
        Try
            With typAuditLog_StandardMessage

                sSQLQuery = " INSERT INTO [AuditLog_StandardMessage] "
                sSQLQuery &= " ( "
                sSQLQuery &= "  [SourceEnum] "
                sSQLQuery &= ", [ActionEnum] "
                sSQLQuery &= ", [OldValue] "
                sSQLQuery &= ", [NewValue] "
                sSQLQuery &= ", [DefaultDescription] "
                sSQLQuery &= ", [Description] "
                sSQLQuery &= ", [LastUpdated] "
                sSQLQuery &= ", [LastUpdatedUserID] "  
                sSQLQuery &= " ) "
                sSQLQuery &= " VALUES "
                sSQLQuery &= " ( "
                sSQLQuery &= "  " & .SourceEnum
                sSQLQuery &= ", " & .ActionEnum
                sSQLQuery &= ", " & typConnection.dbcConnector.Str2SQL(.OldValue)
                sSQLQuery &= ", " & typConnection.dbcConnector.Str2SQL(.NewValue)
                sSQLQuery &= ", " & typConnection.dbcConnector.Str2SQL(.DefaultDescription)
                sSQLQuery &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQLQuery &= ", " & "GetDate()"
                sSQLQuery &= ", " & typConnection.chlHandler.UserID
                sSQLQuery &= " ) "
            End With

        Catch ex As Exception
            ' On failure the caller still gets runnable text: a call to LogCriticalError carrying
            ' this method's name. The transaction routines then pass this text to ExecTransaction
            ' in place of the insert.
            sSQLQuery = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQLQuery
    End Function

    ''' <summary>
    ''' Builds an UPDATE that overwrites every column except ID for the row whose ID matches. For ID
    ''' 42 the text ends in WHERE [ID] = 42. LastUpdated and LastUpdatedUserID again come from
    ''' GetDate() and the handler's UserID, not from the object.
    ''' </summary>
    Public Shared Function GetSQL_Update_AuditLog_StandardMessage(ByVal typAuditLog_StandardMessage As cls_AuditLog_StandardMessage, ByVal typConnection As clsConnectionVars) As String
		Dim sSQLQuery As String = ""
		Try
			With typAuditLog_StandardMessage

				sSQLQuery = " UPDATE [AuditLog_StandardMessage] "
				sSQLQuery &= " SET "
				sSQLQuery &= "  [SourceEnum] = " & .SourceEnum
				sSQLQuery &= ", [ActionEnum] = " & .ActionEnum
				sSQLQuery &= ", [OldValue] = " & typConnection.dbcConnector.Str2SQL(.OldValue)
				sSQLQuery &= ", [NewValue] = " & typConnection.dbcConnector.Str2SQL(.NewValue)
				sSQLQuery &= ", [DefaultDescription] = " & typConnection.dbcConnector.Str2SQL(.DefaultDescription)
				sSQLQuery &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQLQuery &= ", [LastUpdated] = " & "GetDate() "
				sSQLQuery &= ", [LastUpdatedUserID] = " & typConnection.chlHandler.UserID     
                sSQLQuery &= " WHERE "
				sSQLQuery &= " [ID] "
				sSQLQuery &= " = "
				sSQLQuery &= .ID

			End With

		Catch ex As Exception
			' Uses the same LogCriticalError fallback text as the insert builder.
			sSQLQuery = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQLQuery
	End Function

	''' <summary>
	''' Only returns DELETE text keyed on ID. Nothing in this class runs it, so the caller must
	''' execute it.
	''' </summary>
	Public Shared Function GetSQL_Delete_AuditLog_StandardMessage(ByVal typAuditLog_StandardMessage As cls_AuditLog_StandardMessage, ByVal typConnection As clsConnectionVars) As String
		Dim sSQLQuery As String = ""
		Try
			sSQLQuery = " DELETE [AuditLog_StandardMessage] "
			sSQLQuery &= " WHERE "
			sSQLQuery &= " [ID] = " & typAuditLog_StandardMessage.ID

		Catch ex As Exception
			sSQLQuery = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQLQuery
	End Function

#End Region

#Region "Get Routines"

	''' <summary>
	''' sCondition is appended unchanged after the FROM clause, so it must start with its own
	''' keyword, such as WHERE or ORDER BY. The empty default selects every row. These column names
	''' are the ones Populate_AuditLog_StandardMessage reads back by name.
	''' </summary>
	Public Shared Function GetSQL_AuditLog_StandardMessage(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
		Dim sSQLQuery As String = ""
		Try
			sSQLQuery = " SELECT "
			sSQLQuery &= "  [ID] "
			sSQLQuery &= ", [SourceEnum] "
			sSQLQuery &= ", [ActionEnum] "
			sSQLQuery &= ", [OldValue] "
			sSQLQuery &= ", [NewValue] "
			sSQLQuery &= ", [DefaultDescription] "
			sSQLQuery &= ", [Description] "
			sSQLQuery &= ", [LastUpdated] "
			sSQLQuery &= ", [LastUpdatedUserID] "
			sSQLQuery &= " FROM [AuditLog_StandardMessage] "
			sSQLQuery &= sCondition
		Catch ex As Exception
			sSQLQuery = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQLQuery
	End Function

	''' <summary>
	''' Wraps the ID in a WHERE clause and passes it to the string overload. For example, ID 17
	''' becomes WHERE [ID] = 17.
	''' </summary>
	Public Shared Function GetAuditLog_StandardMessage(ByVal lAuditLog_StandardMessageID As Long, ByVal typConnection As clsConnectionVars) As cls_AuditLog_StandardMessage
		Dim typAuditLog_StandardMessage As New cls_AuditLog_StandardMessage
		Try
			typAuditLog_StandardMessage = GetAuditLog_StandardMessage(" WHERE [ID] = " & lAuditLog_StandardMessageID, typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typAuditLog_StandardMessage
	End Function
	
	''' <summary>
	''' Populate is called with its default row index. When the clause matches several rows, only
	''' the first is returned; when it matches none, a blank object with ID 0 comes back.
	''' </summary>
	Public Shared Function GetAuditLog_StandardMessage(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_AuditLog_StandardMessage
		Dim typAuditLog_StandardMessage As New cls_AuditLog_StandardMessage
		Try
			Dim sSQLQuery As String = ""
			sSQLQuery = GetSQL_AuditLog_StandardMessage(typConnection, sSearchClause)
			typAuditLog_StandardMessage = Populate_AuditLog_StandardMessage(typConnection.dbcConnector.GetDataSet(sSQLQuery), typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typAuditLog_StandardMessage
	End Function

    ''' <summary>
    ''' Returns the ID of the standard message that matches source, action, old value and new value,
    ''' inserting one when none exists. The object is passed ByRef: on a match, the stored
    ''' Description and ID overwrite the caller's fields, so the caller's own Description is
    ''' discarded; on an insert, the new ID is written back.
    ''' </summary>
    Public Shared Function GetID_InsertIfNew(ByVal typConnection As clsConnectionVars, ByRef typAuditLogStandardMessage As cls_AuditLog_StandardMessage) As Long
        Try

            Dim sSQLQuer As String = ""
            Dim bDoesItExist As Boolean = True
            With typAuditLogStandardMessage
                sSQLQuer = "SELECT ID, Description FROM AuditLog_StandardMessage "
                sSQLQuer &= " WHERE SourceEnum = " & .SourceEnum
                sSQLQuer &= " AND ActionEnum = " & .ActionEnum
                ' Descriptions are not part of the match, so two messages that differ only in
                ' wording resolve to the same row.
                sSQLQuer &= " AND OldValue = " & typConnection.dbcConnector.Str2SQL(.OldValue)
                sSQLQuer &= " AND NewValue = " & typConnection.dbcConnector.Str2SQL(.NewValue)
            End With

            Dim dtTable As DataTable = typConnection.dbcConnector.GetDataTable(sSQLQuer)
            If dtTable.Rows.Count > 0 Then
                typAuditLogStandardMessage.Description = dtTable.Rows(0).Item("Description").ToString
                typAuditLogStandardMessage.ID = CLng(dtTable.Rows(0).Item("ID"))
                Return CLng(dtTable.Rows(0).Item("ID"))
            End If

            ' Before inserting, counts the existing messages for this source and action pair,
            ' whatever their values, and refuses the insert at 200 or more. With 199 rows the
            ' insert goes ahead and makes 200; the next new value pair then throws.
            sSQLQuer = "SELECT COUNT(ID) FROM AuditLog_StandardMessage "
            With typAuditLogStandardMessage
                sSQLQuer &= " WHERE SourceEnum = " & typAuditLogStandardMessage.SourceEnum
                sSQLQuer &= " AND ActionEnum = " & typAuditLogStandardMessage.ActionEnum
            End With
            dtTable = typConnection.dbcConnector.GetDataTable(sSQLQuer)
            If dtTable.Rows.Count > 0 Then
                If dtTable.Rows(0).Item(0) >= 200 Then
                    ' The exception is caught below and reported through Err_Handler. The function
                    ' then returns 0 and adds no row.
                    Throw New Exception("AuditLog_StandardMessage for Source " & typAuditLogStandardMessage.SourceEnum & " Action " & typAuditLogStandardMessage.ActionEnum & " not created. Exceeds " & dtTable.Rows(0).Item(0) & " Messages")
                End If
            End If

            ' ID is zeroed first, so when the insert's execute fails the method returns 0 instead
            ' of the caller's earlier ID.
            typAuditLogStandardMessage.ID = 0
            bDoesItExist = InsertAuditLog_StandardMessage(typAuditLogStandardMessage, typConnection)

            Return typAuditLogStandardMessage.ID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached only after an exception. Nothing converts to 0 for the Long result.
        Return Nothing
    End Function

    ''' <summary>
    ''' Runs the same lookup as GetID_InsertIfNew without the insert. On a match it fills the
    ''' caller's Description and ID and returns the ID; otherwise the caller's object is unchanged
    ''' and 0 is returned.
    ''' </summary>
    Public Shared Function IfExists(ByVal typConnection As clsConnectionVars, ByRef typAuditLogStandardMessage As cls_AuditLog_StandardMessage) As Long
        Try

            Dim sSQLQuer As String = ""
            Dim bDoesItExist As Boolean = True
            With typAuditLogStandardMessage
                sSQLQuer = "SELECT ID, Description FROM AuditLog_StandardMessage "
                sSQLQuer &= " WHERE SourceEnum = " & .SourceEnum
                sSQLQuer &= " AND ActionEnum = " & .ActionEnum
                sSQLQuer &= " AND OldValue = " & typConnection.dbcConnector.Str2SQL(.OldValue)
                sSQLQuer &= " AND NewValue = " & typConnection.dbcConnector.Str2SQL(.NewValue)
            End With

            Dim dtTable As DataTable = typConnection.dbcConnector.GetDataTable(sSQLQuer)
            If dtTable.Rows.Count > 0 Then
                typAuditLogStandardMessage.Description = dtTable.Rows(0).Item("Description").ToString
                typAuditLogStandardMessage.ID = CLng(dtTable.Rows(0).Item("ID"))
                Return CLng(dtTable.Rows(0).Item("ID"))
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function
#End Region
End Class
