' Reads, updates and inserts TMS_DriverPayment rows by building SQL text and running it through
' typConnection.dbcConnector, with cls_TMS_DriverPayment as the row object. A read passes from the
' by-ID overload to the search-clause overload, which gets its SELECT from
' GetSQL_TMS_DriverPayment and hands the DataSet to Populate_TMS_DriverPayment.
' UpdateTMS_DriverPayment runs GetSQL_Update_TMS_DriverPayment inside a transaction, while
' InsertTMS_DriverPayment puts a batch that sets @PaymentNo in front of the GetSQL_Insert
' statement and runs it with ExecSQL. Each method catches exceptions and passes them, with its own
' name from reflection, to typConnection.chlHandler.Err_Handler.
Imports DBConnector

Public Class clsDriverPayment

#Region "DriverPayment - Public"

	''' <summary>
	''' Wraps the ID in a clause for the search overload, so ID 42 becomes " WHERE [ID] = 42"; when
	''' nothing matches, the caller gets a fresh object whose ID stays 0.
	''' </summary>
	Public Overloads Shared Function GetTMS_DriverPayment(ByVal lTMS_DriverPaymentID As Long, _
																ByVal typConnection As clsConnectionVars)	As cls_TMS_DriverPayment

		Dim typTMS_DriverPayment As New cls_TMS_DriverPayment

		Try

			typTMS_DriverPayment = GetTMS_DriverPayment(" WHERE [ID] = " & lTMS_DriverPaymentID, typConnection)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex,MsgBoxStyle.Critical)
		End Try

		Return typTMS_DriverPayment

	End Function

	''' <summary>
	''' sSearchClause is appended verbatim after the FROM clause, so it must carry its own WHERE
	''' keyword. Only the first matching row is mapped, because Populate is called with its default
	''' row 0.
	''' </summary>
	Public Overloads Shared Function GetTMS_DriverPayment(ByVal sSearchClause As String, _
																		ByVal typConnection As clsConnectionVars) As cls_TMS_DriverPayment

		Dim typTMS_DriverPayment As New cls_TMS_DriverPayment

		Try

			Dim strSQL As String = ""

			strSQL = GetSQL_TMS_DriverPayment(sSearchClause, typConnection)
			typTMS_DriverPayment = Populate_TMS_DriverPayment(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex,MsgBoxStyle.Critical)
		End Try

		Return typTMS_DriverPayment

	End Function

	''' <summary>
	''' Maps row lRow of the first table onto a new object and leaves the field defaults when the
	''' DataSet is empty. Columns are cast straight from the row, so a DBNull in an unchecked column
	''' raises an exception that the Catch reports, and any fields set before it stay filled.
	''' </summary>
	Friend Shared Function Populate_TMS_DriverPayment(ByVal dtsDataset As DataSet,  _
																ByVal typConnection As clsConnectionVars, _
																Optional ByVal lRow As Long = 0) As cls_TMS_DriverPayment

		Dim typTMS_DriverPayment As New cls_TMS_DriverPayment

		Try

			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

				Case TrueFalseErrorType.True

				Case TrueFalseErrorType.False

					With dtsDataset.Tables(0).Rows(lRow)

							typTMS_DriverPayment.ID = .Item("ID")
							' ToString turns a DBNull into an empty string, so PaymentNo and
							' Remarks never come back as Nothing.
							typTMS_DriverPayment.PaymentNo = .Item("PaymentNo").ToString()
							' A null PaymentDate leaves the field at the Date default instead of
							' failing the cast.
							If Not IsDBNull(.Item("PaymentDate")) Then typTMS_DriverPayment.PaymentDate = .Item("PaymentDate")
							typTMS_DriverPayment.DriverID = .Item("DriverID")
							typTMS_DriverPayment.RunsheetID = .Item("RunsheetID")
							typTMS_DriverPayment.OperatingDepotID = .Item("OperatingDepotID")
							typTMS_DriverPayment.ReasonID = .Item("ReasonID")
							typTMS_DriverPayment.Amount = .Item("Amount")
							typTMS_DriverPayment.Remarks = .Item("Remarks").ToString()
							typTMS_DriverPayment.Active = .Item("Active")
							If Not IsDBNull(.Item("LastUpdated")) Then typTMS_DriverPayment.LastUpdated = .Item("LastUpdated")

					End With

				' The connector keeps its own exception for this case, so it is fetched with
				' GetErrorException and not taken from a Catch.
				Case TrueFalseErrorType.Error

					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException,MsgBoxStyle.Critical)

			End Select

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex,MsgBoxStyle.Critical)
		End Try

		Return typTMS_DriverPayment

	End Function

	''' <summary>
	''' Returns True only when both the UPDATE and the commit succeed. A False from either step
	''' rolls back and reports the connector's stored error.
	''' </summary>
	Public Shared Function UpdateTMS_DriverPayment(ByVal typTMS_DriverPayment As cls_TMS_DriverPayment, _
																ByVal typConnection As clsConnectionVars) As Boolean

		Dim bOK As Boolean = False

		Try

			Dim strSQL As String = ""

			typConnection.dbcConnector.BeginTransaction()
			strSQL = GetSQL_Update_TMS_DriverPayment(typTMS_DriverPayment, typConnection)
			bOK = typConnection.dbcConnector.ExecTransaction(strSQL)

			' Commit is tried only after a successful exec, and its result goes back into bOK, so
			' a failed commit also reaches the rollback.
			If bOK = True Then bOK = typConnection.dbcConnector.CommitTransaction()
			If bOK = False Then
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException,MsgBoxStyle.Critical)
			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex,MsgBoxStyle.Critical)
		End Try

		Return bOK

	End Function

	Public Shared Function InsertTMS_DriverPayment(ByVal typTMS_DriverPayment As cls_TMS_DriverPayment, _
																	ByVal typConnection As clsConnectionVars) As Boolean

		Dim bRet As Boolean = False

		Try

			Dim strSQL As String = ""

			strSQL = " DECLARE @PaymentNo as Nvarchar(20) " & vbCrLf
			strSQL = strSQL & " SET @PaymentNo = ("
			' This text sits inside "SET @PaymentNo = ( ... )", so it must be SQL that yields a
			' single value.
			strSQL = strSQL & clsCommonFunctions.GenerateNumber(typConnection, "DRIVER_PAYMENT", "", "", False, "", 0, False)
			strSQL = strSQL & " ) "
			strSQL = strSQL & GetSQL_Insert_TMS_DriverPayment(typTMS_DriverPayment, typConnection)

			If typConnection.dbcConnector.ExecSQL(strSQL) = True Then
				bRet = True
			Else
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException,MsgBoxStyle.Critical)
			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex,MsgBoxStyle.Critical)
		End Try

		Return bRet

	End Function

#End Region

#Region "DriverPayment - Private"

	Friend Shared Function GetSQL_Insert_TMS_DriverPayment(ByVal typTMS_DriverPayment As cls_TMS_DriverPayment, _
																				ByVal typConnection As clsConnectionVars) As String

		Dim strSQL As String = ""

		Try

			With typTMS_DriverPayment

					strSQL = " INSERT INTO [TMS_DriverPayment] "
					strSQL = strSQL & " ( "
					strSQL = strSQL & "  [PaymentNo] "
					strSQL = strSQL & ", [PaymentDate] "
					strSQL = strSQL & ", [DriverID] "
					strSQL = strSQL & ", [RunsheetID] "
					strSQL = strSQL & ", [OperatingDepotID] "
					strSQL = strSQL & ", [ReasonID] "
					strSQL = strSQL & ", [Amount] "
					strSQL = strSQL & ", [Remarks] "
					strSQL = strSQL & ", [Active] "
					strSQL = strSQL & ", [LastUpdated] "
					strSQL = strSQL & " ) "
					strSQL = strSQL & " VALUES "
					strSQL = strSQL & " ( "
					strSQL = strSQL & "  @PaymentNo "
					strSQL = strSQL & ", " & typConnection.dbcConnector.Date2SQL( .PaymentDate)
					strSQL = strSQL & ", " & .DriverID
					strSQL = strSQL & ", " & .RunsheetID
					strSQL = strSQL & ", " & .OperatingDepotID
					strSQL = strSQL & ", " & .ReasonID
					strSQL = strSQL & ", " & .Amount
					strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.Remarks)
					strSQL = strSQL & ", " & .Active
					strSQL = strSQL & ", getdate() "
					strSQL=strSQL & " ) "

			End With

		Catch ex As Exception
			' On failure the caller gets an EXEC LogCriticalError statement naming this method, so
			' running the returned text calls that procedure instead of inserting.
			strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex,MsgBoxStyle.Critical)
		End Try

		Return strSQL

	End Function

	''' <summary>
	''' Rewrites every column of the row, PaymentNo included, and ignores the object's LastUpdated.
	''' For ID 7 the text ends " WHERE  [ID]  = 7".
	''' </summary>
	Friend Shared Function GetSQL_Update_TMS_DriverPayment(ByVal typTMS_DriverPayment As cls_TMS_DriverPayment, _
																					ByVal typConnection As clsConnectionVars) As String

		Dim strSQL As String = ""

		Try

			With typTMS_DriverPayment

					strSQL = " UPDATE [TMS_DriverPayment] "
					strSQL = strSQL & " SET "
					strSQL = strSQL & "  [PaymentNo] = " & typConnection.dbcConnector.Str2SQL( .PaymentNo)
					strSQL = strSQL & ", [PaymentDate] = " & typConnection.dbcConnector.Date2SQL(.PaymentDate)
					strSQL = strSQL & ", [DriverID] = " & .DriverID
					strSQL = strSQL & ", [RunsheetID] = " & .RunsheetID
					strSQL = strSQL & ", [OperatingDepotID] = " & .OperatingDepotID
					strSQL = strSQL & ", [ReasonID] = " & .ReasonID
					strSQL = strSQL & ", [Amount] = " & .Amount
					strSQL = strSQL & ", [Remarks] = " & typConnection.dbcConnector.Str2SQL( .Remarks)
					strSQL = strSQL & ", [Active] = " & .Active
					strSQL = strSQL & ", [LastUpdated] = getdate() "
					strSQL = strSQL & " WHERE "
					strSQL = strSQL & " [ID] "
					strSQL = strSQL & " = "
					strSQL = strSQL & .ID

			End With

		Catch ex As Exception
			strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex,MsgBoxStyle.Critical)
		End Try

		Return strSQL

	End Function

	''' <summary>
	''' Only builds the text and never runs it. ID 15 gives " DELETE [TMS_DriverPayment]  WHERE
	''' [ID] = 15".
	''' </summary>
	Public Shared Function GetSQL_Delete_TMS_DriverPayment(ByVal lDriverPaymentID As Long, _
																			ByVal typConnection As clsConnectionVars) As String

		Dim strSQL As String = ""

		Try

				strSQL = " DELETE [TMS_DriverPayment] "
				strSQL = strSQL & " WHERE "
				strSQL = strSQL & " [ID] = " & lDriverPaymentID

		Catch ex As Exception
			strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex,MsgBoxStyle.Critical)
		End Try

		Return strSQL

	End Function

	''' <summary>
	''' Populate_TMS_DriverPayment reads this column list by name, so a column added here must be
	''' added there too. An empty sCondition selects the whole table.
	''' </summary>
	Friend Shared Function GetSQL_TMS_DriverPayment(ByVal sCondition As String, _
																	ByVal typConnection As clsConnectionVars) As String

		Dim strSQL As String = ""

		Try

			strSQL = " SELECT "
			strSQL = strSQL & "  [ID] "
			strSQL = strSQL & ", [PaymentNo] "
			strSQL = strSQL & ", [PaymentDate] "
			strSQL = strSQL & ", [DriverID] "
			strSQL = strSQL & ", [RunsheetID] "
			strSQL = strSQL & ", [OperatingDepotID] "
			strSQL = strSQL & ", [ReasonID] "
			strSQL = strSQL & ", [Amount] "
			strSQL = strSQL & ", [Remarks] "
			strSQL = strSQL & ", [Active] "
			strSQL = strSQL & ", [LastUpdated] "
			strSQL = strSQL & " FROM [TMS_DriverPayment] "
			strSQL = strSQL & sCondition

		Catch ex As Exception
			strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex,MsgBoxStyle.Critical)
		End Try

		Return strSQL

	End Function

#End Region

End Class
