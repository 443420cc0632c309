''' <summary>
''' Maps rows of the FML_TSBatchLog table to cls_FML_TSBatchLog objects and back by building SQL
''' text and passing it to the connector held in clsConnectionVars. Reads go from GetFML_TSBatchLog
''' (by ID or by clause) to GetSQL_FML_TSBatchLog, then to the connector's GetDataSet, then to
''' Populate_FML_TSBatchLog. Writes go from InsertFML or UpdateFML to the matching GetSQL_ builder,
''' then to ExecSQL. Each method catches its own exceptions and reports them through
''' chlHandler.Err_Handler with its own name, so callers get a default object, False, or a logging
''' command instead of an exception.
''' </summary>
Public Class clsTSBatchLog



	''' <summary>
	''' Copies one row of the first table into a new object, using lRow (0 by default). When
	''' DatasetIsEmpty returns True, no case matches and the object comes back with default values.
	''' The Error case reports the connector's stored exception.
	''' </summary>
	Public Shared Function Populate_FML_TSBatchLog(ByVal dtsDataset As DataSet, _
		typConnection As clsConnectionVars, _
		Optional ByVal lRow As Long = 0) As cls_FML_TSBatchLog

		Dim typFML_TSBatchLog As New cls_FML_TSBatchLog

		Try

			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case DBConnector.TrueFalseErrorType.False
					With dtsDataset.Tables(0).Rows(lRow)

						typFML_TSBatchLog.ID = .Item("ID")
						typFML_TSBatchLog.WarehouseID = .Item("WarehouseID")
						typFML_TSBatchLog.WorkCentreID = .Item("WorkCentreID")
						typFML_TSBatchLog.ShiftID = .Item("ShiftID")
						' Only the three date columns are tested for DBNull, and a null leaves the
						' property at the new object's default. If any other assignment throws,
						' the Catch reports it and the partly filled object is still returned.
						If Not IsDBNull(.Item("ShiftStartDate")) Then typFML_TSBatchLog.ShiftStartDate = .Item("ShiftStartDate")
						typFML_TSBatchLog.BatchCardID = .Item("BatchCardID")
						typFML_TSBatchLog.CurrentUserID = .Item("CurrentUserID")
						If Not IsDBNull(.Item("StartDateTime")) Then typFML_TSBatchLog.StartDateTime = .Item("StartDateTime")
						If Not IsDBNull(.Item("EndDateTime")) Then typFML_TSBatchLog.EndDateTime = .Item("EndDateTime")

					End With

				Case DBConnector.TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
			End Select

		Catch excError As System.Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
		End Try

		Return typFML_TSBatchLog

	End Function
	''' <summary>
	''' Returns True only when ExecSQL reports success; a False result is passed to the handler
	''' together with the connector's last error exception.
	''' </summary>
	Public Shared Function UpdateFML_TSBatchLog(ByVal typFML_TSBatchLog As cls_FML_TSBatchLog, _
		 typConnection As clsConnectionVars) As Boolean

		Dim bAns As Boolean = False

		Try

			Dim sSQL As String = ""
			sSQL = GetSQL_Update_FML_TSBatchLog(typFML_TSBatchLog, typConnection)
			'Execute the SQL
			bAns = typConnection.dbcConnector.ExecSQL(sSQL)
			If Not bAns Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

		Catch excError As System.Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
		End Try

		Return bAns

	End Function

	''' <summary>
	''' Inserts the object as a new row and then writes the connector's Identity into
	''' typFML_TSBatchLog.ID, so the passed object carries the new key.
	''' </summary>
	Public Shared Function InsertFML_TSBatchLog(ByVal typFML_TSBatchLog As cls_FML_TSBatchLog, _
		 typConnection As clsConnectionVars) As Boolean

		Dim bAns As Boolean = False

		Try
			Dim sSQL As String = ""
			sSQL = GetSQL_Insert_FML_TSBatchLog(typFML_TSBatchLog, typConnection)
			'Execute the SQL
			bAns = typConnection.dbcConnector.ExecSQL(sSQL)
			' Identity is read straight after ExecSQL and before bAns is checked.
			typFML_TSBatchLog.ID = typConnection.dbcConnector.Identity
			If Not bAns Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

		Catch excError As System.Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
		End Try

		Return bAns

	End Function


	''' <summary>
	''' Values are concatenated in the same order as the column list, and ID is not written because
	''' InsertFML_TSBatchLog reads it from Identity afterwards. Numeric fields are appended as they
	''' are, and dates go through Date2SQL. Example: WarehouseID 3, WorkCentreID 7 and ShiftID 2
	''' give "VALUES (  3, 7, 2, " followed by the three date conversions in order.
	''' </summary>
	Public Shared Function GetSQL_Insert_FML_TSBatchLog(ByVal typFML_TSBatchLog As cls_FML_TSBatchLog, _
		  typConnection As clsConnectionVars) As String

		Dim sSQL As String = ""

		Try

			With typFML_TSBatchLog

				sSQL = " INSERT INTO [FML_TSBatchLog] "
				sSQL += " ( "
				sSQL += "  [WarehouseID] "
				sSQL += ", [WorkCentreID] "
				sSQL += ", [ShiftID] "
				sSQL += ", [ShiftStartDate] "
				sSQL += ", [BatchCardID] "
				sSQL += ", [CurrentUserID] "
				sSQL += ", [StartDateTime] "
				sSQL += ", [EndDateTime] "
				sSQL += " ) "
				sSQL += " VALUES "
				sSQL += " ( "

				sSQL += "  " & .WarehouseID
				sSQL += ", " & .WorkCentreID
				sSQL += ", " & .ShiftID
				sSQL += ", " & typConnection.dbcConnector.Date2SQL(.ShiftStartDate)
				sSQL += ", " & .BatchCardID
				sSQL += ", " & .CurrentUserID
				sSQL += ", " & typConnection.dbcConnector.Date2SQL(.StartDateTime)
				sSQL += ", " & typConnection.dbcConnector.Date2SQL(.EndDateTime)

				sSQL += " ) "

			End With

		Catch excError As System.Exception
			' On failure the returned text is replaced with an EXEC LogCriticalError call naming
			' this method, so a caller that executes the result runs that call instead of a
			' half-built statement.
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	''' <summary>
	''' Rewrites every non-key column of the row whose ID equals .ID, so the object needs a key from
	''' Populate or Insert. An ID that matches no row changes nothing.
	''' </summary>
	Public Shared Function GetSQL_Update_FML_TSBatchLog(ByVal typFML_TSBatchLog As cls_FML_TSBatchLog, _
		  typConnection As clsConnectionVars) As String

		Dim sSQL As String = ""

		Try

			With typFML_TSBatchLog

				sSQL = " UPDATE [FML_TSBatchLog] "
				sSQL += " SET "

				sSQL += "  [WarehouseID] = " & .WarehouseID
				sSQL += ", [WorkCentreID] = " & .WorkCentreID
				sSQL += ", [ShiftID] = " & .ShiftID
				sSQL += ", [ShiftStartDate] = " & typConnection.dbcConnector.Date2SQL(.ShiftStartDate)
				sSQL += ", [BatchCardID] = " & .BatchCardID
				sSQL += ", [CurrentUserID] = " & .CurrentUserID
				sSQL += ", [StartDateTime] = " & typConnection.dbcConnector.Date2SQL(.StartDateTime)
				sSQL += ", [EndDateTime] = " & typConnection.dbcConnector.Date2SQL(.EndDateTime)

				sSQL += " WHERE "
				sSQL += " [ID] "
				sSQL += " = "
				' &= and += both concatenate here; with ID 42 the text ends " WHERE  [ID]  = 42".
				sSQL &= .ID

			End With

		Catch excError As System.Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function
	''' <summary>
	''' Builds the text but does not run it, and reads only ID. With ID 12 the result is " DELETE
	''' [FML_TSBatchLog]  WHERE  [ID] = 12".
	''' </summary>
	Public Shared Function GetSQL_Delete_FML_TSBatchLog(ByVal typFML_TSBatchLog As cls_FML_TSBatchLog, _
		  typConnection As clsConnectionVars) As String

		Dim sSQL As String = ""

		Try
			sSQL = " DELETE [FML_TSBatchLog] "
			sSQL += " WHERE "
			sSQL += " [ID] = " & typFML_TSBatchLog.ID

		Catch excError As System.Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	''' <summary>
	''' sCondition is appended verbatim after FROM, so it needs its own leading space and keyword,
	''' such as " WHERE [ShiftID] = 2". The empty default selects every row.
	''' </summary>
	Public Shared Function GetSQL_FML_TSBatchLog(ByVal typConnection As clsConnectionVars, _
		Optional ByVal sCondition As String = "") As String

		Dim sSQL As String = ""

		Try

			sSQL = " SELECT "
			sSQL += "  [ID] "
			sSQL += ", [WarehouseID] "
			sSQL += ", [WorkCentreID] "
			sSQL += ", [ShiftID] "
			sSQL += ", [ShiftStartDate] "
			sSQL += ", [BatchCardID] "
			sSQL += ", [CurrentUserID] "
			sSQL += ", [StartDateTime] "
			sSQL += ", [EndDateTime] "
			sSQL += " FROM [FML_TSBatchLog] "
			sSQL += sCondition

		Catch excError As System.Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function
	''' <summary>
	''' Turns the ID into " WHERE [ID] = 42" and hands it to the String overload; a Long argument
	''' selects this overload and a String argument selects the other.
	''' </summary>
	Public Shared Function GetFML_TSBatchLog(ByVal lFML_TSBatchLogID As Long, _
		typConnection As clsConnectionVars) As cls_FML_TSBatchLog

		Dim typFML_TSBatchLog As New cls_FML_TSBatchLog

		Try
			typFML_TSBatchLog = GetFML_TSBatchLog(" WHERE [ID] = " & lFML_TSBatchLogID, typConnection)

		Catch excError As System.Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
		End Try

		Return typFML_TSBatchLog

	End Function

	''' <summary>
	''' Populate is called with the default row 0, so only the first returned row is used, and an
	''' empty result gives a default object.
	''' </summary>
	Public Shared Function GetFML_TSBatchLog(ByVal sSearchClause As String, typConnection As clsConnectionVars) As cls_FML_TSBatchLog

		Dim typFML_TSBatchLog As New cls_FML_TSBatchLog

		Try

			Dim sSQL As String = ""
			sSQL = GetSQL_FML_TSBatchLog(typConnection, sSearchClause)
			typFML_TSBatchLog = Populate_FML_TSBatchLog(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

		Catch excError As System.Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
		End Try

		Return typFML_TSBatchLog

	End Function


End Class
