' Maps rows of the WebUser table to cls_WebUser objects and builds the SQL text that reads,
' inserts and updates them, together with the user's email and consignment field rows. Insert and
' update join the statements from the SQL builders into one batch string. That batch runs inside
' the connector's transaction (BeginTransaction, ExecTransaction, then CommitTransaction or
' RollbackTransaction), so the user row and its child rows are written or discarded together. For
' a new user the batch declares @WebUserID and fills it from @@IDENTITY, and the child builders
' refer to that variable when the user ID is 0. Errors go to the connection's Err_Handler instead
' of being thrown, so callers get default objects, empty strings or False. The class also answers
' AdvancedTextBox lookups by ID or user name.
Imports System.Web
Imports DBConnector.clsDBConnector
Imports CentralHandlerLibrary

Public Class clsWebUser
	Implements AdvancedTextBox.iGetDetails

#Region "Custom Methods"

	''' <summary>
	''' Reads row lRow (default 0) of the first table into a new cls_WebUser. If the connector
	''' reports an error, or the dataset is empty (the True case has no branch), an unfilled object
	''' comes back.
	''' </summary>
	Public Shared Function Populate_WebUser(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_WebUser
		Dim typWebUser As New cls_WebUser

		Try
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case DBConnector.TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(
					 System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					Exit Try
				Case DBConnector.TrueFalseErrorType.False
					' Populate the web user object with the record at the passed row
					With dtsDataset.Tables(0).Rows(lRow)
						' Only LastUpdated is checked for DBNull; the other columns are assigned
						' as read. Any conversion failure jumps to the Catch, and the fields after
						' the failing one keep their defaults.
						typWebUser.ID = .Item("ID")
						' ToString on a DBNull value gives an empty string, so the text fields
						' never receive DBNull.
						typWebUser.UserName = .Item("UserName").ToString
						typWebUser.Password = .Item("Password").ToString()
						typWebUser.DisplayName = .Item("DisplayName").ToString
						typWebUser.DebtorID = .Item("DebtorID")
						typWebUser.Active = .Item("Active")
						typWebUser.HidePricing = .Item("HidePricing")
						typWebUser.ViewUserOwnConsignment = .Item("ViewUserOwnConsignment")
						' A null LastUpdated leaves the property at whatever default cls_WebUser
						' gives it.
						If Not IsDBNull(.Item("LastUpdated")) Then
							typWebUser.LastUpdated = .Item("LastUpdated")
						End If
						typWebUser.ConsignPrefixID = .Item("ConsignPrefixID")
						typWebUser.ReadOnlyWMS = .Item("ReadOnlyWMS")
						typWebUser.ReadOnlyTMS = .Item("ReadOnlyTMS")
						typWebUser.ReadOnlyIMS = .Item("ReadOnlyIMS")
						typWebUser.AllowAddressEdit = .Item("AllowAddressEdit")
						typWebUser.FunctionGroupID = .Item("FunctionGroupID")
						typWebUser.FailedLoginAttempts = .Item("FailedLoginAttempts")
						typWebUser.ShowOnlyLinkedReceivers = .Item("ShowOnlyLinkedReceiversFlag")
						typWebUser.ShowChildRecords = .Item("ShowChildRecords")

					End With
			End Select

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(
				System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typWebUser
	End Function

	''' <summary>
	''' Saves an existing user and its emails and consignment fields as one transaction. Returns
	''' True only when both the batch and the commit succeed.
	''' </summary>
	Public Shared Function UpdateWebUser(ByVal typWebUser As cls_WebUser, ByVal typConnection As clsConnectionVars) As Boolean
		Dim bReturnValue As Boolean = False
		Try
			' Initialise variables
			Dim sSQL As String = ""

			' Begin the transaction
			typConnection.dbcConnector.BeginTransaction()

			' Email statements come first in the batch, then the WebUser UPDATE, then the
			' delete-and-reinsert of consignment fields.
			sSQL &= SaveEmails(typWebUser, typConnection) & vbNewLine

			' Build SQL statement to update the web user in the database
			sSQL += GetSQL_Update_WebUser(typWebUser, typConnection)
			sSQL &= SaveConsignmentField(typWebUser, typConnection) & vbNewLine

			' Execute the SQL statements and Commit or RollBack depending on outcome
			bReturnValue = typConnection.dbcConnector.ExecTransaction(sSQL)

			' A failed commit also sets bReturnValue to False, so the rollback and error report
			' below run for it too.
			If bReturnValue = True Then
				bReturnValue = typConnection.dbcConnector.CommitTransaction()
			End If

			If bReturnValue = False Then
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(
					System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If


		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(
				System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return bReturnValue
	End Function

	''' <summary>
	''' Inserts a new user and its child rows in one transaction. The generated ID is not read back,
	''' so typWebUser.ID stays 0 after a successful insert.
	''' </summary>
	Public Shared Function InsertWebUser(ByVal typWebUser As cls_WebUser, ByVal typConnection As clsConnectionVars) As Boolean
		Dim bReturnValue As Boolean = False
		Try
			' Initialise variables
			Dim sSQL As String = ""

			'reset the ID to avoid by mistake edit
			typWebUser.ID = 0

			' Begin the transaction
			typConnection.dbcConnector.BeginTransaction()
			' The variable must be declared in the same batch, before any statement that refers to
			' it.
			sSQL += "DECLARE @WebUserID as BigInt " & vbNewLine
			' Build SQL statement to insert the web user in the database
			sSQL += GetSQL_Insert_WebUser(typWebUser, typConnection)
			' @@IDENTITY is read straight after the WebUser INSERT, before the email and
			' consignment statements add rows of their own.
			sSQL &= "SET @WebUserID = @@IDENTITY " & vbNewLine
			' Because ID was reset to 0, SaveEmails zeroes each email's ID and
			' SaveConsignmentField binds each field to @WebUserID instead of a literal ID.
			sSQL &= SaveEmails(typWebUser, typConnection) & vbNewLine
			sSQL &= SaveConsignmentField(typWebUser, typConnection) & vbNewLine

			' Execute the SQL statements and Commit or RollBack depending on outcome
			bReturnValue = typConnection.dbcConnector.ExecTransaction(sSQL)
			' On success the commit result is returned. On failure the transaction is rolled back
			' and the method returns False at once.
			If bReturnValue = True Then
				bReturnValue = typConnection.dbcConnector.CommitTransaction()
			Else
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(
					System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				Return False
			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(
			 System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			Exit Try
		End Try
		Return bReturnValue
	End Function

	''' <summary>
	''' Returns SQL that makes the stored consignment fields match typWebUser.WebConsignmentField.
	''' For an existing user (ID &gt; 0) it deletes all of the user's fields and then inserts each
	''' field in the list. An empty list therefore clears them all.
	''' </summary>
	Public Shared Function SaveConsignmentField(ByVal typWebUser As cls_WebUser, ByVal typConnection As clsConnectionVars) As String

		Dim sSQL As String = ""
		Try
			Dim strSQL As String = ""
			' A new user (ID 0) has no rows to delete, so the DELETE is left out.
			If typWebUser.ID > 0 Then

				strSQL &= clsWebConsignmentField.GetSQL_Delete_WebConsignmentField(typWebUser.ID, typConnection)
			End If
			For Each typWebConsignField As cls_WebConsignmentField In typWebUser.WebConsignmentField

				' Existing users get a literal WebUserID. New users get the @WebUserID variable
				' that InsertWebUser declares.
				If typWebUser.ID > 0 Then
					typWebConsignField.WebUserID = typWebUser.ID
				Else
					typWebConsignField._SQL_WebUserID = "@WebUserID"
				End If

				strSQL &= clsWebConsignmentField.GetSQL_Insert_WebConsignmentField(typWebConsignField, typConnection)
			Next
			' sSQL is only assigned after the loop ends, so an exception partway through returns
			' an empty string and drops every consignment statement.
			sSQL = strSQL
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(
				System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL

	End Function

	''' <summary>
	''' Tags each email with the WEBUSER reference type and the user's ID, then appends the SQL from
	''' clsEmail.GetSQL_SaveEmail for each one.
	''' </summary>
	Public Shared Function SaveEmails(ByVal typWebUser As cls_WebUser, ByVal typConnection As clsConnectionVars) As String
		Dim sReturnValue As String = ""
		Try
			For x As Integer = 0 To typWebUser.Email.Length - 1
				With typWebUser.Email(x)
					.ReferenceType = ReferenceType.WEBUSER
					.ReferenceID = typWebUser.ID
					._SQL_ReferenceID = "@WebUserID"
					' For a new user every email ID is forced to 0, so the email builder sees each
					' email as a new record.
					If typWebUser.ID = 0 Then
						.ID = 0
					End If
				End With
				sReturnValue &= clsEmail.GetSQL_SaveEmail(typWebUser.Email(x), typConnection)
			Next

		Catch ex As Exception
			' On failure this returns a statement that runs in the batch in place of the email
			' SQL, instead of an empty string.
			sReturnValue = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(
				System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sReturnValue
	End Function

	''' <summary>
	''' Builds a single INSERT for the WebUser row. Text values are quoted through Str2SQL, and the
	''' other values are concatenated as their string forms. The column list and the VALUES list
	''' must stay in the same order, for example ReadOnlyIMS last in both.
	''' </summary>
	Public Shared Function GetSQL_Insert_WebUser(ByVal typWebUser As cls_WebUser, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""
		Try
			With typWebUser
				sSQL = " INSERT INTO [WebUser] "
				sSQL &= " ( "
				sSQL &= "  [UserName] "
				sSQL &= ", [Password] "
				sSQL &= ", [DisplayName] "
				sSQL &= ", [DebtorID] "
				sSQL &= ", [Active] "
				sSQL &= ", [LastUpdated] "
				sSQL &= ", [HidePricing] "
				sSQL &= ", [ViewUserOwnConsignment] "
				sSQL &= ", [ConsignPrefixID] "
				sSQL &= ", [ReadOnlyWMS] "
				sSQL &= ", [ReadOnlyTMS] "
				sSQL &= ", [AllowAddressEdit] "
				sSQL &= ", [FunctionGroupID] "
				sSQL &= ", [FailedLoginAttempts] "
				sSQL &= ", [ShowOnlyLinkedReceiversFlag] "
				sSQL &= ", [ShowChildRecords] "
				sSQL &= ", [ReadOnlyIMS] "
				sSQL &= " ) "
				sSQL &= " VALUES "
				sSQL &= " ( "
				sSQL &= "  " & typConnection.dbcConnector.Str2SQL(.UserName)
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Password)
				sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.DisplayName)
				sSQL &= ", " & .DebtorID
				sSQL &= ", " & .Active
				' LastUpdated is set by the database server's getdate(), not from the object.
				sSQL &= ", getdate() "
				sSQL &= ", " & .HidePricing
				sSQL &= ", " & .ViewUserOwnConsignment
				sSQL &= ", " & .ConsignPrefixID
				sSQL &= ", " & .ReadOnlyWMS
				sSQL &= ", " & .ReadOnlyTMS
				sSQL &= ", " & .AllowAddressEdit
				sSQL &= ", " & .FunctionGroupID
				sSQL &= ", " & .FailedLoginAttempts
				sSQL &= ", " & .ShowOnlyLinkedReceivers
				sSQL &= ", " & .ShowChildRecords
				sSQL &= ", " & .ReadOnlyIMS
				sSQL &= " ) "
			End With
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(
			System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL
	End Function

	''' <summary>
	''' Builds an UPDATE of every WebUser column, keyed on the object's ID. For example, ID 42 ends
	''' the statement with " WHERE [ID] = 42".
	''' </summary>
	Public Shared Function GetSQL_Update_WebUser(ByVal typWebUser As cls_WebUser, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""

		Try
			With typWebUser
				sSQL = " UPDATE [WebUser] "
				sSQL &= " SET "
				' UserName goes first without a comma, so every later item can start with ", ".
				sSQL &= "  [UserName] = " & typConnection.dbcConnector.Str2SQL(.UserName)
				' An empty Password leaves the stored password unchanged, so callers can save a
				' user without resending it.
				If Not (.Password = "") Then sSQL &= ", [Password] = " & typConnection.dbcConnector.Str2SQL(.Password)

				sSQL &= ", [DisplayName] = " & typConnection.dbcConnector.Str2SQL(.DisplayName)
				sSQL &= ", [DebtorID] = " & .DebtorID
				sSQL &= ", [Active] = " & .Active
				sSQL &= ", [HidePricing] = " & .HidePricing
				sSQL &= ", [ViewUserOwnConsignment] = " & .ViewUserOwnConsignment
				sSQL &= ", [LastUpdated] = getdate() "
				sSQL &= ", [ConsignPrefixID] = " & .ConsignPrefixID
				sSQL &= ", [ReadOnlyWMS] = " & .ReadOnlyWMS
				sSQL &= ", [ReadOnlyTMS] = " & .ReadOnlyTMS
				sSQL &= ", [AllowAddressEdit] = " & .AllowAddressEdit
				sSQL &= ", [FunctionGroupID] = " & .FunctionGroupID
				sSQL &= ", [FailedLoginAttempts] = " & .FailedLoginAttempts
				sSQL &= ", [ShowOnlyLinkedReceiversFlag] = " & .ShowOnlyLinkedReceivers
				sSQL &= ", [ShowChildRecords] = " & .ShowChildRecords
				sSQL &= ", [ReadOnlyIMS] = " & .ReadOnlyIMS
				sSQL &= " WHERE "
				sSQL &= " [ID] "
				sSQL &= " = "
				sSQL &= .ID
			End With
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(
			System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function

	''' <summary>
	''' Returns the WebUser SELECT with sCondition appended exactly as given. The condition must
	''' begin with WHERE, or be empty to select all rows. This column list must include every column
	''' that Populate_WebUser reads.
	''' </summary>
	Public Shared Function GetSQL_WebUser(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
		Dim sSQL As String = ""

		Try
			sSQL = " SELECT "
			sSQL &= "  [ID] "
			sSQL &= ", [UserName] "
			sSQL &= ", [Password] "
			sSQL &= ", [DisplayName] "
			sSQL &= ", [DebtorID] "
			sSQL &= ", [LastUpdated] "
			sSQL &= ", [ConsignPrefixID] "
			sSQL &= ", [Active] "
			sSQL &= ", [HidePricing] "
			sSQL &= ", [ViewUserOwnConsignment] "
			sSQL &= ", [ReadOnlyWMS] "
			sSQL &= ", [ReadOnlyTMS] "
			sSQL &= ", [AllowAddressEdit] "
			sSQL &= ", [FunctionGroupID] "
			sSQL &= ", [FailedLoginAttempts] "
			sSQL &= ", [ShowOnlyLinkedReceiversFlag] "
			sSQL &= ", [ShowChildRecords] "
			sSQL &= ", [ReadOnlyIMS] "
			sSQL &= " FROM [WebUser] "
			sSQL &= sCondition
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(
			System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL
	End Function

	''' <summary>
	''' Turns the ID into a search clause, for example 7 becomes " WHERE [ID] = 7", and hands it to
	''' the string overload.
	''' </summary>
	Public Shared Function GetWebUser(ByVal lWebUserID As Long, ByVal typConnection As clsConnectionVars) As cls_WebUser
		Dim typWebUser As New cls_WebUser
		Try
			typWebUser = GetWebUser(" WHERE [ID] = " & lWebUserID, typConnection)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(
			 System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			Exit Try
		End Try

		Return typWebUser
	End Function

	''' <summary>
	''' Loads the first matching row, then fills Email and WebConsignmentField using the ID just
	''' read. With no match the returned object is unfilled and no child lookups run.
	''' </summary>
	Public Shared Function GetWebUser(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_WebUser
		Dim typWebUser As New cls_WebUser
		Try
			Dim dtsDataset As DataSet
			Dim sSQL As String = ""
			' Use the web user select statement with the passed search clause to populate the web user object
			sSQL = GetSQL_WebUser(typConnection, sSearchClause)
			dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case DBConnector.TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(
					 System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					Exit Try
				Case DBConnector.TrueFalseErrorType.False

					' Child lookups must follow Populate_WebUser, because they need the ID it
					' sets.
					typWebUser = Populate_WebUser(dtsDataset, typConnection)
					With typWebUser
						.Email = clsEmail.Populate_Email(typConnection, ReferenceType.WEBUSER, .ID)
						.WebConsignmentField = clsWebConsignmentField.GetWebConsignmentFields(.ID, typConnection)
					End With
			End Select

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(
			 System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			Exit Try
		End Try
		Return typWebUser
	End Function

	''' <summary>
	''' Sets the stored failed-login counter of the user with this ID back to 0. The
	''' FailedLoginAttempts value on typWebUser is not changed.
	''' </summary>
	Public Shared Sub ResetFailedLoginAttempts(ByVal typWebUser As cls_WebUser, ByVal typConnection As clsConnectionVars)
		Try
			Dim sql As String = ""
			sql = " UPDATE WebUser SET  FailedLoginAttempts = 0"
			sql &= " WHERE ID = " & typWebUser.ID
			typConnection.dbcConnector.ExecSQL(sql)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(
		 System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			Exit Try
		End Try

	End Sub
	''' <summary>
	''' Does the same reset as the shared overload, but matches the row by user name.
	''' </summary>
	Private Sub ResetFailedLoginAttempts(ByVal sUsername As String, ByVal typConnection As clsConnectionVars)
		Try
			Dim sql As String = ""
			sql = " UPDATE WebUser SET  FailedLoginAttempts = 0"
			sql &= " WHERE UserName = " & typConnection.dbcConnector.Str2SQL(sUsername)
			typConnection.dbcConnector.ExecSQL(sql)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(
		 System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			Exit Try
		End Try
	End Sub
	''' <summary>
	''' The database adds 1 to the stored value itself, so each call adds exactly one and the
	''' in-memory object is not consulted. A user name with no match updates nothing.
	''' </summary>
	Public Shared Sub IncrementFailedLoginAttempts(ByVal sUsername As String, ByVal typConnection As clsConnectionVars)
		Try
			Dim sql As String = ""
			sql = " UPDATE WebUser SET  FailedLoginAttempts = FailedLoginAttempts + 1"
			sql &= " WHERE UserName = " & typConnection.dbcConnector.Str2SQL(sUsername)
			typConnection.dbcConnector.ExecSQL(sql)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(
		 System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			Exit Try
		End Try

	End Sub
	''' <summary>
	''' Returns True when a different user already has this user name. Pass the edited user's ID as
	''' lExceptID so the user's own row does not count.
	''' </summary>
	Public Shared Function IsExist_WebUser(ByVal sUserName As String, ByVal lExceptID As Long, ByVal typConnection As clsConnectionVars) As Boolean
		Try
			Dim dtsDataset As DataSet
			Dim sSQL As String = ""
			Dim sCondition As String = ""
			' Look for another web user with the passed user name
			sCondition = " WHERE UserName = " & typConnection.dbcConnector.Str2SQL(sUserName)
			' For example, "Bob" with lExceptID 5 matches any row named Bob except the row whose
			' ID is 5.
			sCondition &= " AND ID <> " & lExceptID
			sSQL = GetSQL_WebUser(typConnection, sCondition)
			dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				' A query error falls out of the Select and returns False, the same result as "not
				' found".
				Case DBConnector.TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(
					 System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
				Case DBConnector.TrueFalseErrorType.False
					Return True
				Case DBConnector.TrueFalseErrorType.True
					Return False
			End Select

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(
			 System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			Exit Try
		End Try
		Return False
	End Function
#End Region

#Region "Get Details Implementation"
	''' <summary>
	''' Looks up a single web user for AdvancedTextBox through chlHandler.DatabaseObject instead of
	''' a clsConnectionVars. Searches by ID use lID, and searches by Code match UserName against
	''' sCode. On success lID and sCode are overwritten with the found row's values.
	''' </summary>
	Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
		Try
			Dim sSQL As String = ""

			' Select Statement
			sSQL &= " SELECT "
			sSQL &= "  [WebUser].[ID] "
			sSQL &= ", [WebUser].[UserName] "
			sSQL &= " FROM [WebUser] "

			' Where Clause	
			Select Case eSearch
				Case AdvancedTextBox.eSearchField.ID
					sSQL &= " WHERE [WebUser].[ID] = " & lID
				Case Else
					sSQL &= " WHERE "

					Select Case eSearch
						Case AdvancedTextBox.eSearchField.Code
							sSQL &= " [UserName] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
						' Users have no description column, so a Description search returns False
						' without querying.
						Case AdvancedTextBox.eSearchField.Description
							Return False

					End Select
			End Select

			' Get dataset for users
			Dim dsList As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)

			' Ensure the dataset is not empty
			Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dsList)
				Case DBConnector.TrueFalseErrorType.Error
					chlHandler.Err_Handler(
					 System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)

					Return False

				Case DBConnector.TrueFalseErrorType.True
					Return False

				Case DBConnector.TrueFalseErrorType.False
					' Do nothing

				Case Else
					Return False
			End Select

			' More than one match counts as no result, so the caller never gets an ambiguous user.
			If (dsList.Tables(0).Rows.Count > 1) Then
				Return False
			End If

			'assign data from dataset
			sCode = dsList.Tables(0).Rows(0)("UserName").ToString
			' sDescription is always cleared on success, because there is no description to
			' return.
			sDescription = ""
			lID = CType(dsList.Tables(0).Rows(0)("ID"), Long)
			Return True

		Catch ex As Exception
			chlHandler.Err_Handler(
			 System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			Exit Try
		End Try

		Return False
	End Function

#End Region

End Class
