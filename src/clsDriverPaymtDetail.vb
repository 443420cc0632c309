''' <summary>
''' Maps rows of the TMS_DriverPaymtDetail table to and from cls_TMS_DriverPaymtDetail objects and
''' builds the SQL text for each read and write. A read by ID turns the ID into a WHERE clause,
''' hands it to the clause overload, which builds a SELECT through GetSQL_DriverPaymtDetail, asks
''' the connector for a dataset and copies its first row through Populate_DriverPaymtDetail.
''' UpdateDriverPaymtDetail runs its generated statement inside a transaction, while
''' InsertDriverPaymtDetail runs its statement directly. Failures go to
''' typConnection.chlHandler.Err_Handler instead of being thrown, so callers get a default object,
''' False, or an EXEC LogCriticalError statement from the GetSQL_ builders.
''' </summary>
Public Class clsDriverPaymtDetail

	''' <summary>
	''' populates the DriverPaymtDetail structure with values from a dataset
	''' </summary>
	Public Shared Function Populate_DriverPaymtDetail(ByVal dtsDataset As System.Data.DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_DriverPaymtDetail
		' The new object is returned even when the dataset is empty or an error occurs, so callers
		' get default field values such as ID 0 and never Nothing.
		Dim typDriverPaymtDetail As New cls_TMS_DriverPaymtDetail
		Dim dtrDatarow As System.Data.DataRow
		Try

			' DatasetIsEmpty gives three results, so a failed check is reported as an error rather
			' than treated as empty.
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case DBConnector.TrueFalseErrorType.True
					'do nothing, dataset is empty

				Case DBConnector.TrueFalseErrorType.False
					' lRow is a zero-based index into the first table only; an index past the last
					' row throws, which the Catch reports before the still-empty object is
					' returned.
					dtrDatarow = dtsDataset.Tables(0).Rows(lRow)

					' These fields are assigned with implicit conversion, so a DBNull in ID,
					' DriverPaymtHeaderID, WorkingHours, HourlyRate or TypeID throws, and the
					' fields set before it stay filled.
					typDriverPaymtDetail.ID = dtrDatarow.Item("ID")
					typDriverPaymtDetail.DriverPaymtHeaderID = dtrDatarow.Item("DriverPaymtHeaderID")
					' WorkingDate is the only nullable column checked; when it is null the field
					' keeps the default Date value.
					If Not IsDBNull(dtrDatarow.Item("WorkingDate")) Then
						typDriverPaymtDetail.WorkingDate = dtrDatarow.Item("WorkingDate")
					End If
					typDriverPaymtDetail.WorkingHours = dtrDatarow.Item("WorkingHours")
					typDriverPaymtDetail.HourlyRate = dtrDatarow.Item("HourlyRate")
					typDriverPaymtDetail.TypeID = dtrDatarow.Item("TypeID")
					' ToString turns a DBNull into an empty string, so both text fields stay
					' non-Nothing.
					typDriverPaymtDetail.LineNotes = dtrDatarow.Item("LineNotes").ToString
					typDriverPaymtDetail.LineTotalCost = dtrDatarow.Item("LineTotalCost").ToString
					' The bit column is turned into the YesNoType enum, and CBool throws on a
					' DBNull value.
					If CBool(dtrDatarow.Item("Override")) Then
						typDriverPaymtDetail.Override = DBConnector.YesNoType.Yes
					Else
						typDriverPaymtDetail.Override = DBConnector.YesNoType.No
					End If


					dtrDatarow = Nothing


				' Uses the exception the connector stored during the emptiness check.
				Case DBConnector.TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

			End Select


		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Populate_DriverPaymtDetail = typDriverPaymtDetail
	End Function

	''' <summary>
	''' updates the values of one row in the DriverPaymtDetail table based off the values of the structure
	''' </summary>
	Public Shared Function UpdateDriverPaymtDetail(ByVal typDriverPaymtDetail As cls_TMS_DriverPaymtDetail, ByVal typConnection As clsConnectionVars) As Boolean
		Dim bReturn As Boolean = False
		Try

			Dim sSQL As String = ""

			' The SQL is built after the transaction starts, so if building fails, the
			' LogCriticalError statement returned by the builder is what runs inside it.
			typConnection.dbcConnector.BeginTransaction()

			sSQL = GetSQL_Update_DriverPaymtDetail(typDriverPaymtDetail, typConnection)
			bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
			' Commit is attempted only after the statement succeeds, and its own result becomes
			' the return value.
			If bReturn Then
				bReturn = typConnection.dbcConnector.CommitTransaction()
			End If
			' Any failure, in either the statement or the commit, rolls back and reports the
			' connector's stored error.
			If Not bReturn Then
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
			End If


		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		UpdateDriverPaymtDetail = bReturn
	End Function

	''' <summary>
	''' inserts all values of a record of the DriverPaymtDetail table
	''' </summary>
	Public Shared Function InsertDriverPaymtDetail(ByVal typDriverPaymtDetail As cls_TMS_DriverPaymtDetail, ByVal typConnection As clsConnectionVars) As Boolean
		Dim bReturn As Boolean = False
		Try
			Dim sSQL As String = ""
			' Runs as a single statement with no transaction, unlike the update.
			sSQL = GetSQL_Insert_DriverPaymtDetail(typDriverPaymtDetail, typConnection)
			If typConnection.dbcConnector.ExecSQL(sSQL) Then
				bReturn = True
			Else
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		InsertDriverPaymtDetail = bReturn
	End Function

	''' <summary>
	''' compiles the SQL statement that inserts all values of a record of the DriverPaymtDetail table
	''' </summary>
	''' <param name="sSQL_AutoID">SQL expression that supplies the DriverPaymtHeaderID value instead of the structure's value (OPTIONAL)</param>
	Public Shared Function GetSQL_Insert_DriverPaymtDetail(ByVal typDriverPaymtDetail As cls_TMS_DriverPaymtDetail, ByVal typConnection As clsConnectionVars, Optional ByVal sSQL_AutoID As String = "") As String
		Dim sReturn As String = ""
		Try

			With typDriverPaymtDetail
				' ID is not in the column list, so the statement supplies no ID value.
				sReturn = " INSERT INTO [TMS_DriverPaymtDetail] "

				' The column order here must match the order of the VALUES list below.
				sReturn += " ( "
				sReturn += "  [DriverPaymtHeaderID] "
				sReturn += ", [WorkingDate] "
				sReturn += ", [WorkingHours] "
				sReturn += ", [HourlyRate] "
				sReturn += ", [TypeID] "
				sReturn += ", [Override] "
				sReturn += ", [LineNotes] "
				sReturn += ", [LineTotalCost] "
				sReturn += " ) "

				sReturn += " VALUES "
				sReturn += " ( "
				' sSQL_AutoID is spliced in verbatim, e.g. "@HeaderID" yields "VALUES (
				' @HeaderID, ..." in place of a number from the object.
				If sSQL_AutoID <> "" Then
					sReturn += "  " & sSQL_AutoID
				Else
					' The Long is concatenated as its digits, e.g. 42 gives "  42".
					sReturn += "  " & .DriverPaymtHeaderID
				End If
				sReturn += ", " & typConnection.dbcConnector.Date2SQL(.WorkingDate)
				' Doubles go in as VB's text form of the number, e.g. 7.5 becomes "7.5" where the
				' decimal separator is a dot.
				sReturn += ", " & .WorkingHours
				sReturn += ", " & .HourlyRate
				sReturn += ", " & .TypeID
				' Concatenating the enum writes its underlying number, not its name.
				sReturn += ", " & .Override
				' Only the date and text fields pass through connector helpers; numeric fields are
				' concatenated directly.
				sReturn += ", " & typConnection.dbcConnector.Str2SQL(.LineNotes)
				sReturn += ", " & typConnection.dbcConnector.Str2SQL(.LineTotalCost)
				sReturn += " ) "
			End With

		Catch ex As Exception
			' On failure the caller receives a call to LogCriticalError naming this method,
			' instead of a partial statement.
			sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		GetSQL_Insert_DriverPaymtDetail = sReturn
	End Function

	''' <summary>
	''' compiles the SQL statement that updates all values of one row in table DriverPaymtDetail table
	''' </summary>
	Public Shared Function GetSQL_Update_DriverPaymtDetail(ByVal typDriverPaymtDetail As cls_TMS_DriverPaymtDetail, ByVal typConnection As clsConnectionVars) As String
		Dim sReturn As String = ""
		Try

			With typDriverPaymtDetail
				' Sets every column except ID and matches on ID, so an object left at its default
				' ID 0 only touches a row whose ID is 0.
				sReturn = " UPDATE [TMS_DriverPaymtDetail] "
				sReturn += " SET "
				sReturn += "  [DriverPaymtHeaderID] = " & .DriverPaymtHeaderID
				sReturn += ", [WorkingDate] = " & typConnection.dbcConnector.Date2SQL(.WorkingDate)
				sReturn += ", [WorkingHours] = " & .WorkingHours
				sReturn += ", [HourlyRate] = " & .HourlyRate
				sReturn += ", [TypeID] = " & .TypeID
				sReturn += ", [Override] = " & .Override
				sReturn += ", [LineNotes] = " & typConnection.dbcConnector.Str2SQL(.LineNotes)
				sReturn += ", [LineTotalCost] = " & typConnection.dbcConnector.Str2SQL(.LineTotalCost)
				sReturn += " WHERE "
				sReturn += " [ID] "
				sReturn += " = "
				sReturn &= .ID
			End With
		Catch ex As Exception
			sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		GetSQL_Update_DriverPaymtDetail = sReturn
	End Function

	''' <summary>
	''' compiles the SQL statement that updates all non ML related values of one row in DriverPaymtDetail table
	''' </summary>
	Public Shared Function GetSQL_Update_DriverPaymtDetail_NonML(ByVal typDriverPaymtDetail As cls_TMS_DriverPaymtDetail, ByVal typConnection As clsConnectionVars) As String
		Dim sReturn As String = ""
		Try

			With typDriverPaymtDetail
				' Same as the full update, but LineNotes and LineTotalCost are left as stored.
				sReturn = " UPDATE [TMS_DriverPaymtDetail] "
				sReturn += " SET "
				sReturn += "  [DriverPaymtHeaderID] = " & .DriverPaymtHeaderID
				sReturn += ", [WorkingDate] = " & typConnection.dbcConnector.Date2SQL(.WorkingDate)
				sReturn += ", [WorkingHours] = " & .WorkingHours
				sReturn += ", [HourlyRate] = " & .HourlyRate
				sReturn += ", [TypeID] = " & .TypeID
				sReturn += ", [Override] = " & .Override
				sReturn += " WHERE "
				sReturn += " [ID] "
				sReturn += " = "
				sReturn &= .ID
			End With
		Catch ex As Exception
			sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		GetSQL_Update_DriverPaymtDetail_NonML = sReturn
	End Function

	''' <summary>
	''' compiles the SQL statement that deletes one row in the table DriverPaymtDetail based on the values of the structure
	''' </summary>
	Public Shared Function GetSQL_Delete_DriverPaymtDetail(ByVal typDriverPaymtDetail As cls_TMS_DriverPaymtDetail, ByVal typConnection As clsConnectionVars) As String
		Dim sReturn As String = ""
		Try

			sReturn = " DELETE [TMS_DriverPaymtDetail] "
			sReturn += " WHERE "
			' Only the object's ID is read; all other fields are ignored.
			sReturn += " [ID] = " & typDriverPaymtDetail.ID

		Catch ex As Exception
			sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		GetSQL_Delete_DriverPaymtDetail = sReturn
	End Function

	''' <summary>
	''' compiles the SQL statement that deletes all rows matching a particular header ID
	''' </summary>
	Public Shared Function GetSQL_Delete_DriverPaymtDetail(ByVal lDriverPaymtHeaderID As Long, ByVal typConnection As clsConnectionVars) As String
		Dim sReturn As String = ""
		Try

			' This overload takes a header ID and removes every detail row belonging to that
			' header, e.g. 12 gives " WHERE  [DriverPaymtHeaderID] = 12".
			sReturn = " DELETE [TMS_DriverPaymtDetail] "
			sReturn += " WHERE "
			sReturn += " [DriverPaymtHeaderID] = " & lDriverPaymtHeaderID

		Catch ex As Exception
			sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		GetSQL_Delete_DriverPaymtDetail = sReturn
	End Function

	''' <summary>
	''' compiles the SQL to return all values of the table
	''' </summary>
	Public Shared Function GetSQL_DriverPaymtDetail(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String
		Dim sReturn As String = ""
		Try

			' Populate_DriverPaymtDetail reads the columns by these names, so a column dropped
			' here makes that lookup fail.
			sReturn = " SELECT "
			sReturn += "  [ID] "
			sReturn += ", [DriverPaymtHeaderID] "
			sReturn += ", [WorkingDate] "
			sReturn += ", [WorkingHours] "
			sReturn += ", [HourlyRate] "
			sReturn += ", [TypeID] "
			sReturn += ", [Override] "
			sReturn += ", [LineNotes] "
			sReturn += ", [LineTotalCost] "
			sReturn += " FROM [TMS_DriverPaymtDetail] "
			' sCondition is appended verbatim and needs its own leading space and keyword, e.g. "
			' WHERE [ID] = 5"; an empty string selects every row.
			sReturn += sCondition

		Catch ex As Exception
			sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		GetSQL_DriverPaymtDetail = sReturn
	End Function

	''' <summary>
	''' returns the populated structure of the DriverPaymtDetail table based upon the ID passed in
	''' </summary>
	Public Shared Function GetDriverPaymtDetail(ByVal lDriverPaymtDetailID As Long, ByVal typConnection As clsConnectionVars) As cls_TMS_DriverPaymtDetail
		Dim typDriverPaymtDetail As New cls_TMS_DriverPaymtDetail
		Try
			' An ID of 5 becomes " WHERE [ID] = 5", and the call passes it to the String overload.
			typDriverPaymtDetail = GetDriverPaymtDetail(" WHERE [ID] = " & lDriverPaymtDetailID, typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		GetDriverPaymtDetail = typDriverPaymtDetail
	End Function

	''' <summary>
	''' returns the populated structure of the DriverPaymtDetail table based upon the search clause passed in
	''' </summary>
	Public Shared Function GetDriverPaymtDetail(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_TMS_DriverPaymtDetail
		Dim typDriverPaymtDetail As New cls_TMS_DriverPaymtDetail
		Try

			Dim sSQL As String = ""

			sSQL = GetSQL_DriverPaymtDetail(sSearchClause, typConnection)
			' Populate is called without lRow, so only the first returned row is used even when
			' the clause matches several.
			typDriverPaymtDetail = Populate_DriverPaymtDetail(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		GetDriverPaymtDetail = typDriverPaymtDetail
	End Function

End Class
