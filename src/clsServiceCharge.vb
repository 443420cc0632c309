' Loads, saves, deletes and looks up service charge headers in the WMS_ServiceCharge table by
' building SQL text and running it through the connector held by the connection object. Reads go
' through GetWMS_ServiceCharge: it builds a SELECT with GetSQL_WMS_ServiceCharge, maps one row
' with Populate_WMS_ServiceCharge, can load the lines, and then attaches the debtor with
' PopulateCustomer. Inserts and updates run the header SQL and then
' clsServiceChargeLine.SaveServiceChargeLines on the same connector inside one transaction,
' committing only when both succeed. Errors are passed to the connection's handler rather than
' thrown, so callers get defaults instead: an empty object, False or "". GetDetails serves the
' text box lookup interface and succeeds only when exactly one row matches.
Imports DBConnector.DBConnector
Imports Pricing
Imports CommonLibrary
Imports CentralHandlerLibrary
Imports ICS_Enums
Imports ICS_Security

''' <summary>
''' Only GetDetails is an instance member, because the iGetDetails interface requires one; all other
''' members are Shared and take the connection explicitly.
''' </summary>
Public Class clsServiceCharge : Implements AdvancedTextBox.iGetDetails

#Region "Declarations"


#End Region

	''' <summary>
	''' Replaces typServiceCharge.Customer with a freshly loaded debtor and its postal address. A
	''' non-zero lPrincipalID takes priority: the principal row is read and its CustomerID is used,
	''' and the charge's own DebtorID is ignored. Otherwise DebtorID identifies the debtor.
	''' </summary>
	Public Shared Sub PopulateCustomer(ByRef typServiceCharge As cls_WMS_ServiceCharge, ByVal typConnection As clsConnectionVars, Optional ByVal lPrincipalID As Long = 0)

		Try

			' Create the sql to use
			Dim sSQL As String = ""

			' When there is nothing to look up, the charge gets a blank debtor and no query runs.
			' This keeps Customer non-Nothing for callers such as GetWMS_ServiceCharge when no row
			' was found.
			If lPrincipalID = 0 And typServiceCharge.DebtorID = 0 Then
				typServiceCharge.Customer = New cls_Debtor
				Exit Sub
			End If

			Dim lCustomerID As Long
			Dim dtsDataset As DataSet = Nothing
			' For example, lPrincipalID = 5 reads principal 5, and if its CustomerID is 12 the
			' debtor with ID 12 is loaded.
			If lPrincipalID > 0 Then
				sSQL = clsPrincipal.GetSQL_WMS_Principal(typConnection, " WHERE ID = " & lPrincipalID)
				dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

				Dim typPrincipal As cls_WMS_Principal = clsPrincipal.Populate_WMS_Principal(typConnection, dtsDataset)
				lCustomerID = typPrincipal.CustomerID

			Else
				lCustomerID = typServiceCharge.DebtorID
			End If

			sSQL = clsDebtor.GetSQL_Debtor(" WHERE ID = " & lCustomerID, typConnection)

			' Get the DataSet
			dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

			' The address can only be fetched after the debtor is populated, because it is looked
			' up by the debtor's PostalAddressID.
			typServiceCharge.Customer = clsDebtor.Populate_Debtor(dtsDataset, typConnection)
			With typServiceCharge.Customer
				' Get the Addresses
				clsAddress.GetAddress(typConnection, .PostalAddressID, .PostalAddress)
			End With

		Catch ex As Exception
			' On an exception Customer may keep its earlier value or a partly filled debtor;
			' nothing is rethrown.
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
		End Try

	End Sub

	''' <summary>
	''' Maps row lRow (the first row by default) of the first table onto a new object. If the
	''' dataset is empty the object is returned unfilled, and if it holds an error that error is
	''' reported first.
	''' </summary>
	Public Shared Function Populate_WMS_ServiceCharge(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_WMS_ServiceCharge

		Dim typReturnWMS_ServiceCharge As New cls_WMS_ServiceCharge

		Try

			' DatasetIsEmpty gives three outcomes: Error when the query failed, True when there
			' are no rows, and False when there is data to read.
			Dim eErrorType As DBConnector.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
			If eErrorType <> DBConnector.TrueFalseErrorType.Error Then

				If eErrorType = DBConnector.TrueFalseErrorType.False Then

					' Get the row in the DataSet - reference this way for readability
					Dim dtrWMS_ServiceCharge As DataRow = dtsDataset.Tables(0).Rows(lRow)

					With typReturnWMS_ServiceCharge

						' Only ChargeDate and LastUpdated are checked for DBNull. Text columns go
						' through ToString, so a null there becomes an empty string, while other
						' columns are assigned directly from the row.
						.ID = dtrWMS_ServiceCharge.Item("ID")
						.ServiceChargeNo = dtrWMS_ServiceCharge.Item("ServiceChargeNo").ToString
						.PrincipalID = dtrWMS_ServiceCharge.Item("PrincipalID")
						.DebtorID = dtrWMS_ServiceCharge.Item("DebtorID")
						.WarehouseID = dtrWMS_ServiceCharge.Item("WarehouseID")

						' A null date leaves the property at whatever default the new object
						' holds.
						If Not IsDBNull(dtrWMS_ServiceCharge.Item("ChargeDate")) Then .ChargeDate = dtrWMS_ServiceCharge.Item("ChargeDate")
						.CustomerReference = dtrWMS_ServiceCharge.Item("CustomerReference").ToString
						.ChargeTotal = dtrWMS_ServiceCharge.Item("ChargeTotal")
						.Tax = dtrWMS_ServiceCharge.Item("Tax")
						.SubTotal = dtrWMS_ServiceCharge.Item("SubTotal")
						.Notes = dtrWMS_ServiceCharge.Item("Notes").ToString
						.StatusID = dtrWMS_ServiceCharge.Item("StatusID")
						If Not IsDBNull(dtrWMS_ServiceCharge.Item("LastUpdated")) Then .LastUpdated = dtrWMS_ServiceCharge.Item("LastUpdated")
						.InvoiceID = dtrWMS_ServiceCharge.Item("InvoiceID")
						.Generated = dtrWMS_ServiceCharge.Item("Generated")
						.ReceiverID = dtrWMS_ServiceCharge.Item("ReceiverID")


					End With

				End If

			Else

				' Error Returned from SQL Script
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), Microsoft.VisualBasic.MsgBoxStyle.Information)

			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
		End Try

		' Return the object
		Return typReturnWMS_ServiceCharge

	End Function


#Region "Update Functions"


	''' <summary>
	''' Returns True only when the header update, the line save and the commit all succeed, in that
	''' order. A failure at any of these steps rolls back and reports the connector's last error.
	''' </summary>
	Public Shared Function UpdateWMS_ServiceCharge(ByVal typWMS_ServiceCharge As cls_WMS_ServiceCharge, ByVal typConnection As clsConnectionVars) As Boolean

		Dim bolReturnValue As Boolean = False

		Try

			Dim sSQL As String = ""

			' Start the transaction 
			typConnection.dbcConnector.BeginTransaction()

			' Create the sql to use
			sSQL = GetSQL_Update_WMS_ServiceCharge(typWMS_ServiceCharge, typConnection)

			' Exec the sql
			bolReturnValue = typConnection.dbcConnector.ExecTransaction(sSQL)

			' bolReturnValue = False indicates SQL failure
			If bolReturnValue = True Then

				' keep going
				bolReturnValue = clsServiceChargeLine.SaveServiceChargeLines(typWMS_ServiceCharge, typConnection)

			End If

			' bolReturnValue = False indicates SQL failure
			If bolReturnValue = True Then

				' The commit result overwrites the flag, so a failed commit also goes through the
				' rollback below.
				bolReturnValue = typConnection.dbcConnector.CommitTransaction()

			End If

			' bolReturnValue = False indicates SQL failure
			If bolReturnValue = False Then

				' False indicates sql failure
				typConnection.dbcConnector.RollbackTransaction()

				' Error Returned from SQL Script
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), Microsoft.VisualBasic.MsgBoxStyle.Information)

			End If


		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
		End Try

		' Return the value indicating succeful or failure
		Return bolReturnValue

	End Function

	''' <summary>
	''' Inserts the header and its lines and returns the ServiceChargeNo the database generated, or
	''' "" on failure. With bWithinTransaction True the caller owns the transaction: no begin,
	''' commit or rollback happens here on the normal path, a failure is not reported here, and the
	''' caller must commit afterwards.
	''' </summary>
	Public Shared Function InsertWMS_ServiceCharge(ByVal typWMS_ServiceCharge As cls_WMS_ServiceCharge, ByVal eSystemType As WMS_CommonFunction.e_SystemType, ByVal typConnection As clsConnectionVars, Optional ByVal bWithinTransaction As Boolean = False) As String

		Dim sReturnValue As String = ""

		Try

			Dim sSQL As String = ""

			Dim bOK As Boolean = False

			If bWithinTransaction = False Then
				typConnection.dbcConnector.BeginTransaction()
			End If

			' The generated number is stored in the T-SQL variable @OrderNo, which the INSERT text
			' references. The prefix and the insert must therefore run as one batch.
			sSQL &= "DECLARE @OrderNo as nvarchar(20)" & vbCrLf
			' WMS systems draw numbers from the SERVICE_CHARGE sequence key; any other system type
			' uses IMS_SERVICE_CHARGE.
			If eSystemType = WMS_CommonFunction.e_SystemType.WMS Then
				sSQL &= "SET @OrderNo = (" & clsCommonFunctions.GenerateNumber(typConnection, "SERVICE_CHARGE") & ")" & vbCrLf
			Else
				sSQL &= "SET @OrderNo = (" & clsCommonFunctions.GenerateNumber(typConnection, "IMS_SERVICE_CHARGE") & ")" & vbCrLf
			End If

			'create the sql to use
			sSQL &= GetSQL_Insert_WMS_ServiceCharge(typWMS_ServiceCharge, typConnection)

			'exec the sql
			bOK = typConnection.dbcConnector.ExecTransaction(sSQL)

			If bOK Then
				' The identity is read straight after the insert, so the object carries its new
				' key before the lines are saved and before the number is read back.
				typWMS_ServiceCharge.ID = typConnection.dbcConnector.Identity()
			End If

			'bOK = False indicates SQL failure
			If bOK Then

				'keep going
				bOK = clsServiceChargeLine.SaveServiceChargeLines(typWMS_ServiceCharge, typConnection)

			End If

			'bOK = False indicates SQL failure
			If bWithinTransaction = False Then
				If bOK Then bOK = typConnection.dbcConnector.CommitTransaction()
			End If
			'bOK = False indicates SQL failure
			If bOK Then

				' The number was created inside the SQL batch, so it is only known by reading the
				' new row back by ID. When the caller owns the transaction, this read happens
				' before that transaction is committed.
				sSQL = "SELECT ServiceChargeNo FROM WMS_ServiceCharge WHERE ID = " & typWMS_ServiceCharge.ID
				Dim typRS As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

				If typConnection.dbcConnector.DatasetIsEmpty(typRS) = DBConnector.TrueFalseErrorType.False Then
					' Get first Row
					Dim TypRow As DataRow = typRS.Tables(0).Rows(0)
					sReturnValue = TypRow("ServiceChargeNo").ToString()
				End If
			Else
				If bWithinTransaction = False Then
					'false indicates sql failure
					typConnection.dbcConnector.RollbackTransaction()

					'error returned from sql script
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), Microsoft.VisualBasic.MsgBoxStyle.Information)
				End If
			End If

		Catch ex As Exception
			' Unlike the failure branch above, this rollback runs even when bWithinTransaction is
			' True.
			typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
		End Try

		'return the generated service charge number
		Return sReturnValue

	End Function

	Public Shared Function GetSQL_Insert_WMS_ServiceCharge(ByVal typWMS_ServiceCharge As cls_WMS_ServiceCharge, ByVal typConnection As clsConnectionVars) As String

		Dim sReturnValue As String = ""

		Try

			' Alias a copy with a shorter name for readability
			Dim typNewWMS_ServiceCharge As cls_WMS_ServiceCharge = typWMS_ServiceCharge

			sReturnValue &= " INSERT INTO [WMS_ServiceCharge] "

			sReturnValue &= " ( "

			sReturnValue &= "  [ServiceChargeNo] "
			sReturnValue &= ", [PrincipalID] "
			sReturnValue &= ", [DebtorID] "
			sReturnValue &= ", [WarehouseID] "
			sReturnValue &= ", [ChargeDate] "
			sReturnValue &= ", [CustomerReference] "
			sReturnValue &= ", [ChargeTotal] "
			sReturnValue &= ", [Tax] "
			sReturnValue &= ", [SubTotal] "
			sReturnValue &= ", [Notes] "
			sReturnValue &= ", [StatusID] "
			sReturnValue &= ", [LastUpdated] "
			sReturnValue &= ", [InvoiceID] "
			sReturnValue &= ", [Generated] "
			sReturnValue &= ", [ReceiverID] "
			sReturnValue &= " ) "

			sReturnValue &= " VALUES "

			sReturnValue &= " ( "

			sReturnValue &= "  @OrderNo "
			sReturnValue &= ", " & typNewWMS_ServiceCharge.PrincipalID
			sReturnValue &= ", " & typNewWMS_ServiceCharge.DebtorID
			sReturnValue &= ", " & typNewWMS_ServiceCharge.WarehouseID
			' Date and text values go through the connector's Date2SQL and Str2SQL helpers, while
			' numeric IDs are concatenated as they are.
			sReturnValue &= ", " & typConnection.dbcConnector.Date2SQL(typNewWMS_ServiceCharge.ChargeDate)
			sReturnValue &= ", " & typConnection.dbcConnector.Str2SQL(typNewWMS_ServiceCharge.CustomerReference)
			' Amounts are formatted with the invariant culture so the decimal separator is always
			' a point. For example, 12.5 becomes "12.5" and not "12,5", which SQL would read as
			' two values.
			sReturnValue &= ", " & typNewWMS_ServiceCharge.ChargeTotal.ToString(System.Globalization.CultureInfo.InvariantCulture)
			sReturnValue &= ", " & typNewWMS_ServiceCharge.Tax.ToString(System.Globalization.CultureInfo.InvariantCulture)
			sReturnValue &= ", " & typNewWMS_ServiceCharge.SubTotal.ToString(System.Globalization.CultureInfo.InvariantCulture)
			sReturnValue &= ", " & typConnection.dbcConnector.Str2SQL(typNewWMS_ServiceCharge.Notes)
			sReturnValue &= ", " & typNewWMS_ServiceCharge.StatusID
			' LastUpdated takes the database server's time, not any value held on the object.
			sReturnValue &= ", getdate() "
			sReturnValue &= ", " & typNewWMS_ServiceCharge.InvoiceID
			sReturnValue &= ", " & typNewWMS_ServiceCharge.Generated
			sReturnValue &= ", " & typNewWMS_ServiceCharge.ReceiverID
			sReturnValue &= " ) "

			'Ensure to remove the alias, otherwise it becomes a COPY by REFERENCE!
			typNewWMS_ServiceCharge = Nothing

		Catch ex As Exception
			' On error the caller gets a statement that calls LogCriticalError instead of a
			' half-built INSERT, so executing it logs the failure rather than writing partial
			' data.
			sReturnValue = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
		End Try

		Return sReturnValue

	End Function

	''' <summary>
	''' Writes every column from the object back to the row with the matching ID, including
	''' ServiceChargeNo. Whatever number the object holds replaces the stored one.
	''' </summary>
	Public Shared Function GetSQL_Update_WMS_ServiceCharge(ByVal typWMS_ServiceCharge As cls_WMS_ServiceCharge, ByVal typConnection As clsConnectionVars) As String

		Dim sReturnValue As String = ""

		Try


			' Alias a copy with a shorter name for readability
			Dim typNewWMS_ServiceCharge As cls_WMS_ServiceCharge = typWMS_ServiceCharge

			sReturnValue &= " UPDATE [WMS_ServiceCharge] "

			sReturnValue &= " SET "
			sReturnValue &= "  [ServiceChargeNo] = " & typConnection.dbcConnector.Str2SQL(typNewWMS_ServiceCharge.ServiceChargeNo)
			sReturnValue &= ", [PrincipalID] = " & typNewWMS_ServiceCharge.PrincipalID
			sReturnValue &= ", [DebtorID] = " & typNewWMS_ServiceCharge.DebtorID
			sReturnValue &= ", [WarehouseID] = " & typNewWMS_ServiceCharge.WarehouseID
			sReturnValue &= ", [ChargeDate] = " & typConnection.dbcConnector.Date2SQL(typNewWMS_ServiceCharge.ChargeDate)
			sReturnValue &= ", [CustomerReference] = " & typConnection.dbcConnector.Str2SQL(typNewWMS_ServiceCharge.CustomerReference)
			sReturnValue &= ", [ChargeTotal] = " & typNewWMS_ServiceCharge.ChargeTotal.ToString(System.Globalization.CultureInfo.InvariantCulture)
			sReturnValue &= ", [Tax] = " & typNewWMS_ServiceCharge.Tax.ToString(System.Globalization.CultureInfo.InvariantCulture)
			sReturnValue &= ", [SubTotal] = " & typNewWMS_ServiceCharge.SubTotal.ToString(System.Globalization.CultureInfo.InvariantCulture)
			sReturnValue &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(typNewWMS_ServiceCharge.Notes)
			sReturnValue &= ", [StatusID] = " & typNewWMS_ServiceCharge.StatusID
			' LastUpdated is stamped with server time on each update, whatever the object holds.
			sReturnValue &= ", [LastUpdated] = getdate() "
			sReturnValue &= ", [InvoiceID] = " & typNewWMS_ServiceCharge.InvoiceID
			sReturnValue &= ", [Generated] = " & typNewWMS_ServiceCharge.Generated
			sReturnValue &= ", [ReceiverID] = " & typNewWMS_ServiceCharge.ReceiverID
			sReturnValue &= " WHERE "
			sReturnValue &= " [ID] "
			sReturnValue &= " = "
			sReturnValue &= typNewWMS_ServiceCharge.ID

			'ensure to remove the alias, otherwise it becomes a COPY by REFERENCE!
			typNewWMS_ServiceCharge = Nothing

		Catch ex As Exception
			sReturnValue = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
		End Try

		Return sReturnValue

	End Function

#End Region

#Region "Delete Functions"

	''' <summary>
	''' Returns one batch that deletes the header row and then, through the text appended from
	''' clsServiceChargeLine, its lines, both keyed by the same service charge ID.
	''' </summary>
	Public Shared Function GetSQL_Delete_WMS_ServiceCharge(lServiceChargeID As Long, ByVal typConnection As clsConnectionVars) As String

		Dim sReturnValue As String = ""

		Try

			sReturnValue = " DELETE [WMS_ServiceCharge] "

			sReturnValue &= " WHERE "
			sReturnValue &= " [ID] = " & lServiceChargeID

			' The line delete text is appended with no separator, so the two statements travel and
			' run together.
			sReturnValue &= DBStructure.clsServiceChargeLine.GetSQL_Delete_WMS_ServiceChargeLine(lServiceChargeID, typConnection)

		Catch ex As Exception
			sReturnValue = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
		End Try

		Return sReturnValue

	End Function

#End Region

#Region "Get SQL Functions"

	''' <summary>
	''' The column list matches the names that Populate_WMS_ServiceCharge reads. sCondition is
	''' appended unchanged, so it must begin with a space and a clause such as WHERE; an empty
	''' condition selects every row.
	''' </summary>
	Public Shared Function GetSQL_WMS_ServiceCharge(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

		Dim sReturnValue As String = ""

		Try

			sReturnValue = " SELECT "
			sReturnValue &= "  [ID] "
			sReturnValue &= ", [ServiceChargeNo] "
			sReturnValue &= ", [PrincipalID] "
			sReturnValue &= ", [DebtorID] "
			sReturnValue &= ", [WarehouseID] "
			sReturnValue &= ", [ChargeDate] "
			sReturnValue &= ", [CustomerReference] "
			sReturnValue &= ", [ChargeTotal] "
			sReturnValue &= ", [Tax] "
			sReturnValue &= ", [SubTotal] "
			sReturnValue &= ", [Notes] "
			sReturnValue &= ", [StatusID] "
			sReturnValue &= ", [LastUpdated] "
			sReturnValue &= ", [InvoiceID] "
			sReturnValue &= ", [Generated] "
			sReturnValue &= ", [ReceiverID] "
			sReturnValue &= " FROM [WMS_ServiceCharge] "
			sReturnValue &= sCondition

		Catch ex As Exception
			sReturnValue = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
		End Try

		Return sReturnValue

	End Function

	''' <summary>
	''' Status change guarded by the current value. For example, ID 10, lStatusID 3 and
	''' lExistStatusID 1 changes the row only if its status is still 1; otherwise nothing is
	''' updated. LastUpdated is not touched.
	''' </summary>
	Public Shared Function GetSQL_Update_ServiceChargeFinStatus(ByVal lServiceChargeID As Long, ByVal lStatusID As Long, lExistStatusID As Long, ByVal typConnection As clsConnectionVars) As String

		Dim sReturnValue As String = ""

		Try

			sReturnValue = " UPDATE WMS_ServiceCharge "
			sReturnValue &= " SET StatusID = " & lStatusID
			sReturnValue &= " WHERE ID = " & lServiceChargeID
			sReturnValue &= " AND StatusID = " & lExistStatusID

		Catch ex As Exception
			sReturnValue = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
		End Try

		Return sReturnValue

	End Function

#End Region


#Region "Get Functions"

	''' <summary>
	''' Builds the ID clause and delegates to the overload that takes a search clause.
	''' </summary>
	Public Shared Function GetWMS_ServiceCharge(ByVal lWMS_ServiceChargeID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bGetLines As Boolean = False) As cls_WMS_ServiceCharge

		Dim typReturnWMS_ServiceCharge As New cls_WMS_ServiceCharge

		Try

			typReturnWMS_ServiceCharge = GetWMS_ServiceCharge(" WHERE [ID] = " & lWMS_ServiceChargeID, typConnection, bGetLines)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
		End Try

		Return typReturnWMS_ServiceCharge

	End Function

	''' <summary>
	''' Even if the clause matches several rows, only the first is mapped. The customer is always
	''' resolved from DebtorID here, because no principal is passed; with no match, DebtorID is 0
	''' and a blank customer is attached.
	''' </summary>
	Public Shared Function GetWMS_ServiceCharge(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars, Optional ByVal bGetLines As Boolean = False) As cls_WMS_ServiceCharge

		Dim typReturnWMS_ServiceCharge As New cls_WMS_ServiceCharge

		Try

			Dim sSQL As String = ""

			sSQL = GetSQL_WMS_ServiceCharge(typConnection, sSearchClause)

			typReturnWMS_ServiceCharge = Populate_WMS_ServiceCharge(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

			If bGetLines Then clsServiceChargeLine.GetLines(typReturnWMS_ServiceCharge, True, typConnection)
			PopulateCustomer(typReturnWMS_ServiceCharge, typConnection)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
		End Try

		Return typReturnWMS_ServiceCharge

	End Function

	''' <summary>
	''' Lookup for the text box: an ID search fetches that single row, and a Code search matches
	''' ServiceChargeNo. On success lID and sCode are set to the row's values and sDescription is
	''' cleared.
	''' </summary>
	Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails

		Try

			Dim sSQL As String = ""

			sSQL &= " SELECT "
			' For a code search, two rows are enough to tell a unique match from an ambiguous one,
			' so no more are fetched.
			If Not eSearch = AdvancedTextBox.eSearchField.ID Then sSQL &= " TOP 2 "
			sSQL &= "  [ID] "
			sSQL &= ", [ServiceChargeNo] "
			sSQL &= ", [PrincipalID] "
			sSQL &= " FROM "
			sSQL &= "   [WMS_ServiceCharge] "
			If eSearch = AdvancedTextBox.eSearchField.ID Then
				sSQL &= " WHERE [WMS_ServiceCharge].[ID] = " & lID
			Else
				sSQL &= " WHERE "
				Select Case eSearch
					Case AdvancedTextBox.eSearchField.Code
						sSQL &= " [ServiceChargeNo] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
				End Select

				' Val reads a leading number. "7" limits the match to principal 7, while "" or
				' non-numeric text gives 0 and applies no principal filter.
				If Val(sSearch2) > 0 Then
					sSQL &= " AND PrincipalID = " & CLng(Val(sSearch2))
				End If


			End If

			' Get a record set from the database
			Dim dtsDataset As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)

			' Test that we have a valid record set
			Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsDataset)

				Case DBConnector.TrueFalseErrorType.Error

					' Error Returned from sql command
					chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, Microsoft.VisualBasic.MsgBoxStyle.Information)

					' Return search unsuccessful
					Return False

				Case DBConnector.TrueFalseErrorType.True

					'Return serach unsuccessful
					Return False

				Case DBConnector.TrueFalseErrorType.False

					'Determine whether only 1 row has been returned, -
					'if more than one row returned, set search unsuccessful
					If dtsDataset.Tables(0).Rows.Count > 1 Then
						Return False
					End If

					' Set the detail fields
					sCode = dtsDataset.Tables(0).Rows(0).Item("ServiceChargeNo")
					sDescription = ""
					lID = dtsDataset.Tables(0).Rows(0).Item("ID")

					'Return serach successful
					Return True

			End Select

		Catch ex As Exception
			chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
		End Try

		' Reached only after an exception has been reported, so any error counts as an
		' unsuccessful search.
		Return False

	End Function


#End Region

End Class
