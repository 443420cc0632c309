' Builds SQL text for the FMS_StandingJNLHeader table and runs it through the shared connection
' object's connector. The builder functions only return strings, while the wrapper functions pass
' those strings to ExecSQL or GetDataSet and map a result row onto a cls_FMS_StandingJNLHeader.
' Values are concatenated straight into the text: strings and dates go through the connector's
' Str2SQL and Date2SQL, amounts are formatted with the invariant culture, and numbers are appended
' as they are. When a builder throws, it reports the error through Err_Handler and returns an EXEC
' LogCriticalError call naming the method in place of the table statement. A read by ID goes
' through the clause overload, which also attaches the header's task schedule.
Imports CentralHandlerLibrary
Imports DBConnector
Imports System.Data.SqlClient

Public Class clsStandingJNLHeader

#Region "SQL"
	Public Shared Function GetSQL_Insert_FMS_StandingJNLHeader(ByVal typFMS_StandingJNLHeader As cls_FMS_StandingJNLHeader, ByVal bDeclareFolioNo As Boolean, ByVal typConnection As clsConnectionVars) As String

		'Purpose:       This function returns the SQL required to INSERT a single Record of data into the FMS_StandingJNLHeader Table

		Dim sSQL As String = ""

		Try

			With typFMS_StandingJNLHeader

				sSQL = " INSERT INTO [FMS_StandingJNLHeader] "

				sSQL = sSQL & " ( "

				' The column list and the VALUES list below are matched by position, so a column
				' added or moved here must be added or moved at the same place in the VALUES
				' block. ID is not listed.
				sSQL = sSQL & "  [StandingJNLCode] "
				sSQL = sSQL & ", [JournalTypeID] "
				sSQL = sSQL & ", [JournalDescription] "
				sSQL = sSQL & ", [Amount] "
				sSQL = sSQL & ", [LastUsedDate] "
				sSQL = sSQL & ", [LastUpdated] "
				sSQL = sSQL & ", [UpdatedByID] "
				sSQL = sSQL & ", [DateCreated] "
				sSQL = sSQL & ", [CreatedByID] "
				sSQL = sSQL & ", [Active] "

				sSQL = sSQL & " ) "

				sSQL = sSQL & " VALUES "

				sSQL = sSQL & " ( "
				sSQL = sSQL & " " & typConnection.dbcConnector.Str2SQL(.StandingJNLCode)
				sSQL = sSQL & ", " & .JournalTypeID
				sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.JournalDescription)
				' The invariant culture always uses a period as the decimal separator, so 1234.5
				' is written as 1234.5 and not as 1234,5, which SQL would read as two values.
				sSQL = sSQL & ", " & .Amount.ToString(System.Globalization.CultureInfo.InvariantCulture)
				sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.LastUsedDate)

				' LastUpdated and DateCreated both take the server clock. UpdatedByID and
				' CreatedByID both take the logged-in user from chlHandler, so the object's own
				' values for these four fields are ignored on insert.
				sSQL = sSQL & ", " & "getdate() "
				sSQL = sSQL & ", " & typConnection.chlHandler.UserID

				sSQL = sSQL & ", " & "getdate() "
				sSQL = sSQL & ", " & typConnection.chlHandler.UserID
				sSQL = sSQL & ", " & .Active

				sSQL = sSQL & " ) "

			End With

		Catch ex As Exception
			' Replacing the half-built text means the caller executes a logging call instead of a
			' partial INSERT.
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	''' <summary>
	''' Unlike the insert, UpdatedByID here comes from the object rather than from chlHandler, and
	''' LastUpdated uses the server clock. DateCreated and CreatedByID are never rewritten. The
	''' WHERE clause matches on the object's ID, so an ID of 0 from an unpopulated object updates no
	''' existing row unless one has that ID.
	''' </summary>
	Public Shared Function GetSQL_Update_FMS_StandingJNLHeader(ByVal typFMS_StandingJNLHeader As cls_FMS_StandingJNLHeader, ByVal typConnection As clsConnectionVars) As String

		'Purpose:       This function returns the SQL required to UPDATE a single Record of data in the FMS_StandingJNLHeader Table

		Dim sSQL As String = ""

		Try

			With typFMS_StandingJNLHeader

				sSQL = " UPDATE [FMS_StandingJNLHeader] "
				sSQL = sSQL & " SET "
				sSQL = sSQL & " [StandingJNLCode] = " & typConnection.dbcConnector.Str2SQL(.StandingJNLCode) & ", "
				sSQL = sSQL & " [JournalTypeID] = " & .JournalTypeID & ", "
				sSQL = sSQL & " [JournalDescription] = " & typConnection.dbcConnector.Str2SQL(.JournalDescription) & ", "
				sSQL = sSQL & " [Amount] = " & .Amount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", "
				sSQL = sSQL & " [LastUsedDate] = " & typConnection.dbcConnector.Date2SQL(CDate(.LastUsedDate)) & ", "
				sSQL = sSQL & " [LastUpDated] = GETDATE(), "
				sSQL = sSQL & " [UpdatedByID] = " & .UpdatedByID & ", "
				sSQL = sSQL & " [Active] = " & .Active & " "
				sSQL = sSQL & " WHERE "
				sSQL = sSQL & " [ID] "
				sSQL = sSQL & " = "
				sSQL = sSQL & .ID

			End With

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	''' <summary>
	''' Differs from the standard update in two ways: LastUpDated is written from the object's own
	''' value instead of GETDATE(), and UpdatedByID is left out, so the stored editor stays
	''' unchanged.
	''' </summary>
	Public Shared Function GetSQL_Update_FMS_StandingJNLHeader_NonML(ByVal typFMS_StandingJNLHeader As cls_FMS_StandingJNLHeader, ByVal typConnection As clsConnectionVars) As String

		'Purpose:       This function returns the SQL required to UPDATE a single Record of data in the FMS_StandingJNLHeader Table

		Dim sSQL As String = ""

		Try

			With typFMS_StandingJNLHeader

				sSQL = " UPDATE [FMS_StandingJNLHeader] "
				sSQL = sSQL & " SET "
				sSQL = sSQL & " [StandingJNLCode] = " & typConnection.dbcConnector.Str2SQL(.StandingJNLCode) & ", "
				sSQL = sSQL & " [JournalTypeID] = " & .JournalTypeID & ", "
				sSQL = sSQL & " [JournalDescription] = " & typConnection.dbcConnector.Str2SQL(.JournalDescription) & ", "
				sSQL = sSQL & " [Amount] = " & .Amount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", "
				sSQL = sSQL & " [LastUsedDate] = " & typConnection.dbcConnector.Date2SQL(CDate(.LastUsedDate)) & ", "
				sSQL = sSQL & " [LastUpDated] = " & typConnection.dbcConnector.Date2SQL(CDate(.LastUpDated)) & ", "
				sSQL = sSQL & " [Active] = " & .Active & " "
				sSQL = sSQL & " WHERE "
				sSQL = sSQL & " [ID] "
				sSQL = sSQL & " = "
				sSQL = sSQL & .ID

			End With

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	''' <summary>
	''' Touches only LastUsedDate for one ID and leaves every other column, including LastUpdated,
	''' as it was. The vbNewLine breaks only make the text easier to read in logs.
	''' </summary>
	Friend Shared Function GetSQL_UpdateLastUsedDate(ByVal typFMS_StandingJNLHeader As cls_FMS_StandingJNLHeader, ByVal typConnection As clsConnectionVars) As String

		Dim sSQL As String = ""

		Try

			Dim dtLastUsedDate As Date = typFMS_StandingJNLHeader.LastUsedDate
			Dim lStandingJournalID As Long = typFMS_StandingJNLHeader.ID

			sSQL = " UPDATE [FMS_StandingJNLHeader] " & vbNewLine
			sSQL = sSQL & " SET " & vbNewLine
			sSQL = sSQL & " [LastUsedDate] = " & typConnection.dbcConnector.Date2SQL(dtLastUsedDate) & vbNewLine
			sSQL = sSQL & " WHERE " & vbNewLine
			sSQL = sSQL & " [ID] = " & lStandingJournalID & vbNewLine

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	''' <summary>
	''' Removes the single header row whose ID matches the object.
	''' </summary>
	Friend Shared Function GetSQL_Delete_FMS_StandingJNLHeader(ByVal typFMS_StandingJNLHeader As cls_FMS_StandingJNLHeader, ByVal typConnection As clsConnectionVars) As String

		Dim sSQL As String = ""

		Try

			sSQL = " DELETE [FMS_StandingJNLHeader] "
			sSQL = sSQL & " WHERE "
			sSQL = sSQL & " [ID] = " & typFMS_StandingJNLHeader.ID

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	''' <summary>
	''' sCondition is appended directly after the FROM clause. It must therefore supply its own
	''' keyword and leading space, for example " WHERE [ID] = 5". An empty condition selects every
	''' row. The column names here must match the names that Populate reads.
	''' </summary>
	Friend Shared Function GetSQL_FMS_StandingJNLHeader(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

		Dim sSQL As String = ""

		Try

			sSQL = " SELECT "
			sSQL = sSQL & "  [ID] "
			sSQL = sSQL & ", [StandingJNLCode] "
			sSQL = sSQL & ", [JournalTypeID] "
			sSQL = sSQL & ", [JournalDescription] "
			sSQL = sSQL & ", [Amount] "
			sSQL = sSQL & ", [LastUsedDate] "
			sSQL = sSQL & ", [LastUpDated] "
			sSQL = sSQL & ", [UpdatedByID] "
			sSQL = sSQL & ", [DateCreated] "
			sSQL = sSQL & ", [CreatedByID] "
			sSQL = sSQL & ", [Active] "
			sSQL = sSQL & " FROM [FMS_StandingJNLHeader] "
			sSQL = sSQL & sCondition

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function
#End Region

#Region "Populate"
	''' <summary>
	''' Maps row lRow (default 0) of the first table onto a new object. StandingJNLDetail is set to
	''' an empty array so the field is never Nothing. DatasetIsEmpty picks the path: Error reports
	''' the connector's exception, False (the dataset has rows) fills the object, and True falls
	''' through. In both of the other cases the caller gets an object with default values, such as
	''' ID 0.
	''' </summary>
	Public Shared Function Populate_FMS_StandingJNLHeader(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_StandingJNLHeader

		'Purpose: This function returns the FMS_StandingJNLHeader cell data as a FMS_StandingJNLHeader Object

		Dim typFMS_StandingJNLHeader As New cls_FMS_StandingJNLHeader
		typFMS_StandingJNLHeader.StandingJNLDetail = New cls_FMS_StandingJNLDetail() {}


		Dim row As DataRow


		Try

			Dim dbResult = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

			Select Case dbResult

				Case DBConnector.TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

				Case DBConnector.TrueFalseErrorType.False

					' An lRow past the last row throws here. The exception is caught below, and
					' the still-empty object is returned.
					row = dtsDataset.Tables(0).Rows(lRow)

					With typFMS_StandingJNLHeader

						.ID = CLng(row("ID"))
						.StandingJNLCode = row("StandingJNLCode").ToString()
						.JournalTypeID = CLng(row("JournalTypeID"))
						.JournalDescription = row("JournalDescription").ToString()
						.Amount = CDbl(row("Amount"))
						' Only the three date columns are checked for DBNull and are left at their
						' default when null. A null in any other column makes its conversion
						' throw, and fields assigned before that point keep their values.
						If IsDBNull(row("LastUsedDate")) = False Then .LastUsedDate = CDate(row("LastUsedDate"))
						If IsDBNull(row("LastUpDated")) = False Then .LastUpDated = CDate(row("LastUpDated"))
						.UpdatedByID = CLng(row("UpdatedByID"))
						If IsDBNull(row("DateCreated")) = False Then .DateCreated = CDate(row("DateCreated"))
						.CreatedByID = CLng(row("CreatedByID"))
						.Active = CInt(row("Active"))

					End With

			End Select

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

		End Try

		Return typFMS_StandingJNLHeader

	End Function
#End Region

#Region "Update"
	''' <summary>
	''' Returns True only when ExecSQL reports success. On failure it reports the connector's stored
	''' exception rather than throwing.
	''' </summary>
	Public Shared Function UpdateFMS_StandingJNLHeader(ByVal typFMS_StandingJNLHeader As cls_FMS_StandingJNLHeader, ByVal typConnection As clsConnectionVars) As Boolean

		'Purpose: This function updates a SINGLE record of data in the FMS_StandingJNLHeader Table

		Dim bResult As Boolean = False

		Try


			Dim sSQL As String = ""

			sSQL = GetSQL_Update_FMS_StandingJNLHeader(typFMS_StandingJNLHeader, typConnection)

			If typConnection.dbcConnector.ExecSQL(sSQL) Then
				'Success
				bResult = True
			Else
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

		End Try

		Return bResult

	End Function
#End Region

	''' <summary>
	''' Runs the LastUsedDate-only update. It returns True on success and reports any connector
	''' failure through Err_Handler.
	''' </summary>
	Public Shared Function UpdateLastUsedDate_FMS_StandingJNL(ByVal typFMS_StandingJNLHeader As cls_FMS_StandingJNLHeader, ByVal typConnection As clsConnectionVars) As Boolean

		Dim bResult As Boolean = False

		Try

			Dim sSQL As String = ""

			sSQL = GetSQL_UpdateLastUsedDate(typFMS_StandingJNLHeader, typConnection)

			If typConnection.dbcConnector.ExecSQL(sSQL) Then
				'Success
				bResult = True
			Else
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

		End Try

		Return bResult

	End Function

#Region "Insert"
	''' <summary>
	''' The True passed to the builder has no effect on the SQL it produces. Audit columns are
	''' filled from the server clock and the current user.
	''' </summary>
	Public Shared Function InsertFMS_StandingJNLHeader(ByVal typFMS_StandingJNLHeader As cls_FMS_StandingJNLHeader, ByVal typConnection As clsConnectionVars) As Boolean

		'Purpose: This function Inserts a SINGLE record of data into the FMS_StandingJNLHeader Table

		Dim bResult As Boolean = False

		Try

			Dim sSQL As String = ""

			sSQL = GetSQL_Insert_FMS_StandingJNLHeader(typFMS_StandingJNLHeader, True, typConnection)

			If typConnection.dbcConnector.ExecSQL(sSQL) Then
				bResult = True
			Else
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

		End Try

		Return bResult

	End Function
#End Region

#Region "Get"
	Public Shared Function GetFMS_StandingJNLHeader(ByVal lFMS_StandingJNLHeaderID As Long, ByVal typConnection As clsConnectionVars) As cls_FMS_StandingJNLHeader

		Dim typFMS_StandingJNLHeader As New cls_FMS_StandingJNLHeader

		Try

			' Turns the ID into a ready-made clause for the string overload. For example, 42
			' becomes " WHERE [ID] = 42".
			typFMS_StandingJNLHeader = GetFMS_StandingJNLHeader(" WHERE [ID] = " & CStr(lFMS_StandingJNLHeaderID), typConnection)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

		End Try

		Return typFMS_StandingJNLHeader

	End Function

	''' <summary>
	''' Returns FMS_StandingJNLHeader
	''' </summary>
	''' <param name="sSearchClause">This is the string after "Where"</param>
	''' <param name="typConnection"></param>
	''' <returns></returns>
	Public Shared Function GetFMS_StandingJNLHeader(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_FMS_StandingJNLHeader

		' Builds the SELECT with the caller's clause, loads it, and maps only the first returned
		' row. Any further matches are ignored.
		Dim typFMS_StandingJNLHeader As New cls_FMS_StandingJNLHeader

		Try

			Dim sSQL As String = ""

			sSQL = GetSQL_FMS_StandingJNLHeader(typConnection, sSearchClause)
			typFMS_StandingJNLHeader = Populate_FMS_StandingJNLHeader(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

			' The schedule is looked up by the header's ID even when no row matched, in which case
			' the lookup runs with ID 0.
			typFMS_StandingJNLHeader._TaskSchedule = clsTaskSchedule.GetTaskSchedule(eTaskType.StandingJournal, typFMS_StandingJNLHeader.ID, typConnection, True)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

		End Try

		Return typFMS_StandingJNLHeader

	End Function
#End Region

End Class
