' Maps rows of the SubcontractorPaymentHeader table to and from cls_SubcontractorPaymentHeader
' objects by building T-SQL text and running it through the DBConnector held by the passed
' clsConnectionVars. Reads go from GetSubcontractorPaymentHeader to
' GetSQL_SubcontractorPaymentHeader, then GetDataSet, then Populate_SubcontractorPaymentHeader.
' Inserts and updates go from their wrappers to the matching GetSQL_ builder. The delete and NonML
' builders only return text for the caller to run. Every method catches its exceptions and hands
' them to chlHandler.Err_Handler, so a failure otherwise reaches the caller as a False result, a
' default object or a LogCriticalError statement.
Imports System.Data.OleDb
Imports System.Globalization
Imports DBConnector
Imports CentralHandlerLibrary
Imports DBStructure.TableStructure

Public Class clsSubcontractorPaymentHeader
	''' <summary>
	''' Populate the cls_SubcontractorPaymentHeader class with the data from the database.
	''' </summary>
	''' <param name="lRow">Rowindex, leave blank or put 0 to select the first row.</param>
	Public Shared Function Populate_SubcontractorPaymentHeader(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_SubcontractorPaymentHeader
		' Created up front so the caller gets a default instance, not Nothing, when the dataset is
		' empty, when it reports an error, or when a conversion throws part way through the row.
		Dim typSubcontractorPaymentHeader As New cls_SubcontractorPaymentHeader

		Try

			' DatasetIsEmpty gives a three-way result: False means there are rows to map and Error
			' is reported. True (empty) matches no Case, so the untouched default instance is
			' returned.
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case TrueFalseErrorType.False
					' Only the row at lRow is read, so other matching rows are ignored, and an
					' lRow past the last row throws into the Catch.
					With dtsDataset.Tables(0).Rows(lRow)

						' Only PaymentDate, CreatedDate and LastUpdated are checked for DBNull. A
						' NULL in any other numeric column throws an InvalidCastException, leaving
						' only the fields assigned before it filled. PaymentNo and Notes use
						' ToString, which turns DBNull into an empty string.
						typSubcontractorPaymentHeader.ID			 = CLng(.Item("ID"))
						typSubcontractorPaymentHeader.PaymentNo		 = .Item("PaymentNo").ToString
						' A NULL PaymentDate leaves the property at the value the new instance
						' started with instead of throwing.
						If Not IsDBNull(.Item("PaymentDate")) Then
							typSubcontractorPaymentHeader.PaymentDate = CDate(.Item("PaymentDate"))
						End If
						typSubcontractorPaymentHeader.SubcontractorID = CLng(.Item("SubcontractorID"))
						typSubcontractorPaymentHeader.HourlyRate	  = CDec(.Item("HourlyRate"))
						typSubcontractorPaymentHeader.Notes			  = .Item("Notes").ToString
						typSubcontractorPaymentHeader.TotalDeliveryHours	= CDec(.Item("TotalDeliveryHours"))
						typSubcontractorPaymentHeader.TotalPickupHours		= CDec(.Item("TotalPickupHours"))
						typSubcontractorPaymentHeader.TotalDeliveryCost		= CDec(.Item("TotalDeliveryCost"))
						typSubcontractorPaymentHeader.TotalPickupCost		= CDec(.Item("TotalPickupCost"))
						typSubcontractorPaymentHeader.TotalAmount	  = CDec(.Item("TotalAmount"))
						typSubcontractorPaymentHeader.StatusID		  = CLng(.Item("StatusID"))
						typSubcontractorPaymentHeader.GLLocationID	  = CLng(.Item("GLLocationID"))
						typSubcontractorPaymentHeader.CreatedBy		  = CLng(.Item("CreatedBy"))
						typSubcontractorPaymentHeader.LastUpdatedBy   = CLng(.Item("LastUpdatedBy"))
						typSubcontractorPaymentHeader.NetAmount		  = CDec(.Item("NetAmount"))
						typSubcontractorPaymentHeader.TotalTax        = CDec(.Item("TotalTax"))

						If Not IsDBNull(.Item("CreatedDate")) Then
							typSubcontractorPaymentHeader.CreatedDate      = CDate(.Item("CreatedDate"))
						End If
						If Not IsDBNull(.Item("LastUpdated")) Then
							typSubcontractorPaymentHeader.LastUpdated      = CDate(.Item("LastUpdated"))
						End If
						' Printed is stored as a number and cast straight to the YesNoType enum;
						' the SQL builders write it back with CType(.Printed, Integer).
						typSubcontractorPaymentHeader.Printed			  = CType(.Item("Printed"), DBConnector.YesNoType)

					End With

				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End Select

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typSubcontractorPaymentHeader

	End Function

	''' <summary>
	''' Runs the statement from GetSQL_Update_SubcontractorPaymentHeader inside a transaction and
	''' returns True only when both the execution and the commit succeed.
	''' </summary>
	Public Shared Function UpdateSubcontractorPaymentHeader(ByVal typSubcontractorPaymentHeader As cls_SubcontractorPaymentHeader, ByVal typConnection As clsConnectionVars) As Boolean
		Dim btnResult As Boolean = False
		Dim sSQL As String

		Try
			sSQL = ""

			typConnection.dbcConnector.BeginTransaction()

			sSQL = GetSQL_Update_SubcontractorPaymentHeader(typSubcontractorPaymentHeader, typConnection)
			btnResult = typConnection.dbcConnector.ExecTransaction(sSQL)

			' The commit is attempted only after ExecTransaction succeeds, and a failed commit
			' goes to the same rollback and report as a failed statement.
			If btnResult = True Then
				btnResult = typConnection.dbcConnector.CommitTransaction
			End If

			If btnResult = False Then
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return btnResult

	End Function

	Public Shared Function InsertSubcontractorPaymentHeader(ByVal typSubcontractorPaymentHeader As cls_SubcontractorPaymentHeader, ByVal typConnection As clsConnectionVars) As Boolean
		Dim btnResult As Boolean = False
		Dim sSQL As String

		Try
			sSQL = ""
			sSQL = GetSQL_Insert_SubcontractorPaymentHeader(typSubcontractorPaymentHeader, typConnection)

			If typConnection.dbcConnector.ExecSQL(sSQL) Then
				btnResult = True
			Else
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return btnResult

	End Function

	Public Shared Function GetSQL_Insert_SubcontractorPaymentHeader(ByVal typSubcontractorPaymentHeader As cls_SubcontractorPaymentHeader, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""

		Try
			Dim sPaymentNo As String = " @PaymentNo "
			sSQL &= " DECLARE " & sPaymentNo & " AS VARCHAR(50) "
			' The GenerateNumber text sits inside SET ... = ( ... ), so it has to be a scalar
			' expression or a single-value subquery.
			sSQL &= " SET " & sPaymentNo & " = (" & clsCommonFunctions.GenerateNumber(typConnection, "SUBCONTRACTOR_PAYMENT", "", "", False, "", 0, False) & " ) "

			With typSubcontractorPaymentHeader
				sSQL += " INSERT INTO [SubcontractorPaymentHeader] "
				sSQL += " ( "
				sSQL += "  [PaymentNo] "
				sSQL += ", [PaymentDate] "
				sSQL += ", [SubcontractorID] "
				sSQL += ", [HourlyRate] "
				sSQL += ", [Notes] "
				sSQL += ", [TotalDeliveryHours] "
				sSQL += ", [TotalPickupHours] "
				sSQL += ", [TotalDeliveryCost] "
				sSQL += ", [TotalPickupCost] "
				sSQL += ", [TotalAmount] "
				sSQL += ", [StatusID] "
				sSQL += ", [GLLocationID] "
				sSQL += ", [CreatedBy] "
				sSQL += ", [LastUpdatedBy] "
				sSQL += ", [NetAmount] "
				sSQL += ", [TotalTax] "
				sSQL += ", [CreatedDate] "
				sSQL += ", [LastUpdated] "
				sSQL += ", [Printed] "
				sSQL += " ) "
				sSQL += " VALUES "
				sSQL += " ( "
				' ID, PaymentNo, CreatedDate and LastUpdated on the object are never read. ID is
				' not in the column list, the number comes from @PaymentNo, and both dates take
				' the server's getdate().
				sSQL += "  " & sPaymentNo
				sSQL += ", " & typConnection.dbcConnector.Date2SQL(.PaymentDate)
				sSQL += ", " & .SubcontractorID
				' Decimals use the invariant culture so the separator is always a dot. Otherwise
				' 12.5 under a comma-decimal culture would be written as 12,5, splitting into two
				' entries of the VALUES list.
				sSQL += ", " & .HourlyRate.ToString(CultureInfo.InvariantCulture)
				sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Notes)
				sSQL += ", " & .TotalDeliveryHours.ToString(CultureInfo.InvariantCulture)
				sSQL += ", " & .TotalPickupHours.ToString(CultureInfo.InvariantCulture)
				sSQL += ", " & .TotalDeliveryCost.ToString(CultureInfo.InvariantCulture)
				sSQL += ", " & .TotalPickupCost.ToString(CultureInfo.InvariantCulture)
				sSQL += ", " & .TotalAmount.ToString(CultureInfo.InvariantCulture)
				sSQL += ", " & .StatusID
				sSQL += ", " & .GLLocationID
				sSQL += ", " & .CreatedBy
				sSQL += ", " & .LastUpdatedBy
				sSQL += ", " & .NetAmount.ToString(CultureInfo.InvariantCulture)
				sSQL += ", " & .TotalTax.ToString(CultureInfo.InvariantCulture)
				sSQL += ", getdate() "
				sSQL += ", getdate() "
				sSQL += ", " & CType(.Printed, Integer)
				sSQL += " ) "
			End With

		Catch ex As Exception
			' On an exception the builder returns a call to the LogCriticalError procedure with
			' this method's name, so a caller that executes the result runs that procedure instead
			' of the insert; the other builders below do the same.
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	''' <summary>
	''' Rewrites the editable columns of the row with the given ID. PaymentNo, CreatedBy and
	''' CreatedDate keep their inserted values, and LastUpdated comes from the server clock rather
	''' than the object.
	''' </summary>
	Public Shared Function GetSQL_Update_SubcontractorPaymentHeader(ByVal typSubcontractorPaymentHeader As cls_SubcontractorPaymentHeader, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""

		Try
			With typSubcontractorPaymentHeader
				sSQL = " UPDATE [SubcontractorPaymentHeader] "
				sSQL += " SET "
				sSQL += "  [PaymentDate] = " & typConnection.dbcConnector.Date2SQL(.PaymentDate)
				sSQL += ", [SubcontractorID] = " & .SubcontractorID
				sSQL += ", [HourlyRate] = " & .HourlyRate.ToString(CultureInfo.InvariantCulture)
				sSQL += ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
				sSQL += ", [TotalDeliveryHours] = " & .TotalDeliveryHours.ToString(CultureInfo.InvariantCulture)
				sSQL += ", [TotalPickupHours] = " & .TotalPickupHours.ToString(CultureInfo.InvariantCulture)
				sSQL += ", [TotalDeliveryCost] = " & .TotalDeliveryCost.ToString(CultureInfo.InvariantCulture)
				sSQL += ", [TotalPickupCost] = " & .TotalPickupCost.ToString(CultureInfo.InvariantCulture)
				sSQL += ", [TotalAmount] = " & .TotalAmount.ToString(CultureInfo.InvariantCulture)
				sSQL += ", [StatusID] = " & .StatusID
				sSQL += ", [GLLocationID] = " & .GLLocationID
				sSQL += ", [NetAmount] = " & .NetAmount.ToString(CultureInfo.InvariantCulture)
				sSQL += ", [TotalTax] = " & .TotalTax.ToString(CultureInfo.InvariantCulture)
				sSQL += ", [LastUpdatedBy] = " & .LastUpdatedBy
				sSQL += ", [LastUpdated] = getdate() "
				sSQL += ", [Printed] = " & CType(.Printed, Integer)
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
	''' Writes the same columns as GetSQL_Update_SubcontractorPaymentHeader except PaymentDate and
	''' Notes, which this statement leaves as stored. Its numbers are joined with VB's default
	''' conversion, which follows the current culture.
	''' </summary>
	Public Shared Function GetSQL_Update_SubcontractorPaymentHeader_NonML(ByVal typSubcontractorPaymentHeader As cls_SubcontractorPaymentHeader, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""
		Try
			With typSubcontractorPaymentHeader
				sSQL = " UPDATE [SubcontractorPaymentHeader] "
				sSQL += " SET "
				sSQL += "  [SubcontractorID] = " & .SubcontractorID
				sSQL += ", [HourlyRate] = " & .HourlyRate
				sSQL += ", [TotalDeliveryHours] = " & .TotalDeliveryHours
				sSQL += ", [TotalPickupHours] = " & .TotalPickupHours
				sSQL += ", [TotalDeliveryCost] = " & .TotalDeliveryCost
				sSQL += ", [TotalPickupCost] = " & .TotalPickupCost
				sSQL += ", [TotalAmount] = " & .TotalAmount
				sSQL += ", [StatusID] = " & .StatusID
				sSQL += ", [GLLocationID] = " & .GLLocationID
				sSQL += ", [LastUpdatedBy] = " & .LastUpdatedBy
				sSQL += ", [LastUpdated] = getdate() "
				sSQL += ", [NetAmount] = " & .NetAmount
				sSQL += ", [TotalTax] = " & .TotalTax
				sSQL += ", [Printed] = " & CType(.Printed, Integer)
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
	''' Only returns the DELETE text keyed on ID; nothing is executed here.
	''' </summary>
	Public Shared Function GetSQL_Delete_SubcontractorPaymentHeader(ByVal typSubcontractorPaymentHeader As cls_SubcontractorPaymentHeader, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""

		Try
			sSQL = " DELETE [SubcontractorPaymentHeader] "
			sSQL += " WHERE "
			sSQL += " [ID] = " & typSubcontractorPaymentHeader.ID

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	''' <summary>
	''' sCondition is appended verbatim after the FROM clause, so it must be a complete clause such
	''' as " WHERE [ID] = 5", and an empty string selects every row.
	''' Populate_SubcontractorPaymentHeader reads these columns by name, so dropping one makes that
	''' method throw on the missing column.
	''' </summary>
	Public Shared Function GetSQL_SubcontractorPaymentHeader(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""

		Try
			sSQL = " SELECT "
			sSQL += "  [ID] "
			sSQL += ", [PaymentNo] "
			sSQL += ", [PaymentDate] "
			sSQL += ", [SubcontractorID] "
			sSQL += ", [HourlyRate] "
			sSQL += ", [Notes] "
			sSQL += ", [TotalDeliveryHours] "
			sSQL += ", [TotalPickupHours] "
			sSQL += ", [TotalDeliveryCost] "
			sSQL += ", [TotalPickupCost] "
			sSQL += ", [TotalAmount] "
			sSQL += ", [StatusID] "
			sSQL += ", [GLLocationID] "
			sSQL += ", [NetAmount] "
			sSQL += ", [TotalTax] "
			sSQL += ", [CreatedBy] "
			sSQL += ", [LastUpdatedBy] "
			sSQL += ", [CreatedDate] "
			sSQL += ", [LastUpdated] "
			sSQL += ", [Printed] "
			sSQL += " FROM [SubcontractorPaymentHeader] "
			sSQL += sCondition

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	''' <summary>
	''' Returns a populated instance of the cls_SubcontractorPaymentHeader class
	''' </summary>
	Public Shared Function GetSubcontractorPaymentHeader(ByVal lSubcontractorPaymentHeaderID As Long, ByVal typConnection As clsConnectionVars) As cls_SubcontractorPaymentHeader
		Dim typSubcontractorPaymentHeader As New cls_SubcontractorPaymentHeader

		Try
			' The ID becomes the text clause, for example 42 gives " WHERE [ID] = 42", and the
			' string overload does the rest. No match gives a default instance, not Nothing.
			typSubcontractorPaymentHeader = GetSubcontractorPaymentHeader(" WHERE [ID] = " & lSubcontractorPaymentHeaderID, typConnection)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typSubcontractorPaymentHeader

	End Function

	''' <summary>
	''' Returns a populated instance of the cls_SubcontractorPaymentHeader class
	''' </summary>
	Public Shared Function GetSubcontractorPaymentHeader(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_SubcontractorPaymentHeader
		Dim typSubcontractorPaymentHeader As New cls_SubcontractorPaymentHeader
		Try
			Dim sSQL As String = ""

			'Getting the SQL
			sSQL = GetSQL_SubcontractorPaymentHeader(sSearchClause, typConnection)
			' The dataset goes to Populate with the default lRow of 0, so a search clause matching
			' several rows maps only the first row returned.
			typSubcontractorPaymentHeader = Populate_SubcontractorPaymentHeader(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typSubcontractorPaymentHeader

	End Function

	''' <summary>
	''' Marks one payment as printed with a single statement, outside any transaction.
	''' </summary>
	Public Shared Function UpdatePrintedFlag(ByVal lPaymentID As Long, ByVal typConnection As clsConnectionVars) As Boolean

		Dim btnResult As Boolean = False

		Try
			Dim sSQL As String = ""
			sSQL = " UPDATE [SubcontractorPaymentHeader] "
			' The enum is concatenated as its numeric value, the same number the insert and update
			' builders write with CType(.Printed, Integer).
			sSQL += " SET [Printed] = " & YesNoType.Yes
			sSQL += " WHERE [ID] = " & lPaymentID

			btnResult = typConnection.dbcConnector.ExecSQL(sSQL)

			If btnResult = False Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return btnResult

	End Function

       Public Shared Function UpdatePrintedFlag(ByVal lstPaymentIDs As List(Of Long), ByVal typConnection As clsConnectionVars) As Boolean

           Dim btnResult As Boolean = False

           Try
               Dim sSQL As String = ""
               sSQL = " UPDATE [SubcontractorPaymentHeader] "
               sSQL += " SET [Printed] = " & YesNoType.Yes
               sSQL += " WHERE [ID] IN ( "
               ' IDs are joined with commas, so {5, 9, 12} gives " WHERE [ID] IN ( 5, 9, 12 ) ".
               ' An empty list leaves nothing between the parentheses, which is not valid SQL, so
               ' the statement fails and is reported, and a Nothing list throws into the Catch.
               ' All IDs go into one statement, so the rows are updated together or not at all.
               For i As Integer = 0 To lstPaymentIDs.Count - 1
                   If i > 0 Then sSQL += ", "
                   sSQL &= lstPaymentIDs(i)
               Next
               sSQL += " ) "

               btnResult = typConnection.dbcConnector.ExecSQL(sSQL)

               If btnResult = False Then
                   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
               End If
           Catch ex As Exception
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
           End Try

           Return btnResult

       End Function

   End Class
