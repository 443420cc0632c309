''' <summary>
''' Maps rows of FML_TSTimeCardUpdate to cls_FML_TSTimeCardUpdate objects using the same flow as
''' clsTSBatchLog. GetFML_TSTimeCardUpdate builds a SELECT through GetSQL_FML_TSTimeCardUpdate,
''' fetches it with GetDataSet and hands the result to Populate. Insert and Update build their text
''' with the GetSQL_ builders and run it through ExecSQL. Unlike the batch log class, the SELECT can
''' be capped with a TOP count, and a failed insert clears the connector's stored error and leaves
''' ID untouched. Each method reports its own exceptions through chlHandler.Err_Handler rather than
''' rethrowing.
''' </summary>
Public Class clsTSTimeCardUpdate

	''' <summary>
	''' Fills the object from row lRow (0 by default) of the first table. An empty dataset matches
	''' no case and yields a default object, while the Error case reports the connector's stored
	''' exception.
	''' </summary>
	Public Shared Function Populate_FML_TSTimeCardUpdate(ByVal dtsDataset As DataSet, _
		typConnection As clsConnectionVars, _
		Optional ByVal lRow As Long = 0) As cls_FML_TSTimeCardUpdate

		Dim typFML_TSTimeCardUpdate As New cls_FML_TSTimeCardUpdate

		Try

			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case DBConnector.TrueFalseErrorType.False
					With dtsDataset.Tables(0).Rows(lRow)

						typFML_TSTimeCardUpdate.ID = .Item("ID")
						typFML_TSTimeCardUpdate.WorkCentreID = .Item("WorkCentreID")
						typFML_TSTimeCardUpdate.ShiftID = .Item("ShiftID")
						' ShiftStartDate is the only column checked for DBNull, and a null leaves
						' it at the new object's default.
						If Not IsDBNull(.Item("ShiftStartDate")) Then typFML_TSTimeCardUpdate.ShiftStartDate = .Item("ShiftStartDate")
						typFML_TSTimeCardUpdate.TimeCardsUpdatedFlag = .Item("TimeCardsUpdatedFlag")

					End With

				Case DBConnector.TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
			End Select

		Catch excError As System.Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
		End Try

		Return typFML_TSTimeCardUpdate

	End Function
	''' <summary>
	''' Returns True only when ExecSQL succeeds; a False result is reported along with the
	''' connector's last error exception.
	''' </summary>
	Public Shared Function UpdateFML_TSTimeCardUpdate(ByVal typFML_TSTimeCardUpdate As cls_FML_TSTimeCardUpdate, _
		 typConnection As clsConnectionVars) As Boolean

		Dim bAns As Boolean = False

		Try

			Dim sSQL As String = ""
			sSQL = GetSQL_Update_FML_TSTimeCardUpdate(typFML_TSTimeCardUpdate, typConnection)
			'Execute the SQL
			bAns = typConnection.dbcConnector.ExecSQL(sSQL)
			If Not bAns Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

		Catch excError As System.Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
		End Try

		Return bAns

	End Function

	Public Shared Function InsertFML_TSTimeCardUpdate(ByVal typFML_TSTimeCardUpdate As cls_FML_TSTimeCardUpdate, _
		 typConnection As clsConnectionVars) As Boolean

		Dim bAns As Boolean = False

		Try
			Dim sSQL As String = ""
			sSQL = GetSQL_Insert_FML_TSTimeCardUpdate(typFML_TSTimeCardUpdate, typConnection)
			'Execute the SQL
			bAns = typConnection.dbcConnector.ExecSQL(sSQL)
			' On failure the stored error is reported and then cleared on the connector, and ID
			' keeps its old value. The new key is copied from Identity only when the insert
			' succeeded.
			If Not bAns Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
				typConnection.dbcConnector.ClearErrorException()
			Else
				typFML_TSTimeCardUpdate.ID = typConnection.dbcConnector.Identity
			End If

		Catch excError As System.Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
		End Try

		Return bAns

	End Function


	''' <summary>
	''' Values follow the column order with ID left out, because InsertFML_TSTimeCardUpdate sets it
	''' from Identity afterwards. Example: WorkCentreID 7 and ShiftID 2 give "VALUES (  7, 2, "
	''' followed by Date2SQL of ShiftStartDate and then the flag.
	''' </summary>
	Public Shared Function GetSQL_Insert_FML_TSTimeCardUpdate(ByVal typFML_TSTimeCardUpdate As cls_FML_TSTimeCardUpdate, _
		  typConnection As clsConnectionVars) As String

		Dim sSQL As String = ""

		Try

			With typFML_TSTimeCardUpdate

				sSQL = " INSERT INTO [FML_TSTimeCardUpdate] "
				sSQL += " ( "
				sSQL += "  [WorkCentreID] "
				sSQL += ", [ShiftID] "
				sSQL += ", [ShiftStartDate] "
				sSQL += ", [TimeCardsUpdatedFlag] "
				sSQL += " ) "
				sSQL += " VALUES "
				sSQL += " ( "

				sSQL += "  " & .WorkCentreID
				sSQL += ", " & .ShiftID
				sSQL += ", " & typConnection.dbcConnector.Date2SQL(.ShiftStartDate)
				sSQL += ", " & .TimeCardsUpdatedFlag

				sSQL += " ) "

			End With

		Catch excError As System.Exception
			' A failure swaps in an EXEC LogCriticalError call naming this method, which the
			' caller then executes in place of a partial statement.
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function
	''' <summary>
	''' Rewrites every non-key column of the row whose ID equals .ID; with ID 42 the text ends "
	''' WHERE  [ID]  = 42".
	''' </summary>
	Public Shared Function GetSQL_Update_FML_TSTimeCardUpdate(ByVal typFML_TSTimeCardUpdate As cls_FML_TSTimeCardUpdate, _
		  typConnection As clsConnectionVars) As String

		Dim sSQL As String = ""

		Try

			With typFML_TSTimeCardUpdate

				sSQL = " UPDATE [FML_TSTimeCardUpdate] "
				sSQL += " SET "

				sSQL += "  [WorkCentreID] = " & .WorkCentreID
				sSQL += ", [ShiftID] = " & .ShiftID
				sSQL += ", [ShiftStartDate] = " & typConnection.dbcConnector.Date2SQL(.ShiftStartDate)
				sSQL += ", [TimeCardsUpdatedFlag] = " & .TimeCardsUpdatedFlag

				sSQL += " WHERE "
				sSQL += " [ID] "
				sSQL += " = "
				sSQL &= .ID

			End With

		Catch excError As System.Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function
	''' <summary>
	''' Builds, but does not run, a delete keyed only on ID, for example " DELETE
	''' [FML_TSTimeCardUpdate]  WHERE  [ID] = 12".
	''' </summary>
	Public Shared Function GetSQL_Delete_FML_TSTimeCardUpdate(ByVal typFML_TSTimeCardUpdate As cls_FML_TSTimeCardUpdate, _
		  typConnection As clsConnectionVars) As String

		Dim sSQL As String = ""

		Try
			sSQL = " DELETE [FML_TSTimeCardUpdate] "
			sSQL += " WHERE "
			sSQL += " [ID] = " & typFML_TSTimeCardUpdate.ID

		Catch excError As System.Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	Public Shared Function GetSQL_FML_TSTimeCardUpdate(ByVal typConnection As clsConnectionVars, _
		Optional ByVal sCondition As String = "", _
		Optional ByVal lTopRows As Long = 0) As String

		Dim sSQL As String = ""

		Try

			sSQL = " SELECT "
			' Only a positive lTopRows adds the cap. With 5 the text starts " SELECT   TOP 5  [ID]
			' ", while 0 or a negative value leaves the row count unlimited.
			If lTopRows > 0 Then sSQL += "  TOP " & lTopRows
			sSQL += "  [ID] "
			sSQL += ", [WorkCentreID] "
			sSQL += ", [ShiftID] "
			sSQL += ", [ShiftStartDate] "
			sSQL += ", [TimeCardsUpdatedFlag] "
			sSQL += " FROM [FML_TSTimeCardUpdate] "
			' The condition is appended verbatim, so it must carry its own leading space and
			' keyword, such as an ORDER BY that decides which rows TOP keeps.
			sSQL += sCondition

		Catch excError As System.Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	''' <summary>
	''' Wraps the ID as " WHERE [ID] = 42" for the String overload and passes no TOP limit.
	''' </summary>
	Public Shared Function GetFML_TSTimeCardUpdate(ByVal lFML_TSTimeCardUpdateID As Long, _
		typConnection As clsConnectionVars) As cls_FML_TSTimeCardUpdate

		Dim typFML_TSTimeCardUpdate As New cls_FML_TSTimeCardUpdate

		Try
			typFML_TSTimeCardUpdate = GetFML_TSTimeCardUpdate(" WHERE [ID] = " & lFML_TSTimeCardUpdateID, typConnection)

		Catch excError As System.Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
		End Try

		Return typFML_TSTimeCardUpdate

	End Function
	''' <summary>
	''' lTopRows only shapes the query; Populate still reads only row 0 of whatever comes back.
	''' </summary>
	Public Shared Function GetFML_TSTimeCardUpdate(ByVal sSearchClause As String, typConnection As clsConnectionVars, _
		Optional ByVal lTopRows As Long = 0) As cls_FML_TSTimeCardUpdate

		Dim typFML_TSTimeCardUpdate As New cls_FML_TSTimeCardUpdate

		Try

			Dim sSQL As String = ""
			sSQL = GetSQL_FML_TSTimeCardUpdate(typConnection, sSearchClause, lTopRows)
			typFML_TSTimeCardUpdate = Populate_FML_TSTimeCardUpdate(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

		Catch excError As System.Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
		End Try

		Return typFML_TSTimeCardUpdate

	End Function


End Class
