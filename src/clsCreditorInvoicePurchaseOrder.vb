' Reads and writes rows of the FMS_CreditorInvoicePurchaseOrder table, each linking a creditor
' invoice to a purchase order with an amount. Reads go from a search clause through
' GetSQL_FMS_CreditorInvoicePurchaseOrder and the connector's GetDataSet, and Populate then copies
' one DataRow into a cls_FMS_CreditorInvoicePurchaseOrder. Writes build SQL text with the GetSQL_
' builders and append a clsCreditorInvoice statement that sets or clears the invoice link on the
' purchase order, so both changes run in one batch. Errors are passed to
' typConnection.chlHandler.Err_Handler, and the methods return defaults (a blank record, False, an
' empty list) instead of throwing.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports CommonLibrary
Imports DBConnector
Imports DBConnector.clsDBConnectorObj
Imports DBStructure.clsDBStructureObj
Imports LANTAVIA_Enums
Imports LANTAVIAGrid.Grid


''' <summary>
''' Every member is Shared and receives the connection object as a parameter, so the class keeps no
''' state between calls.
''' </summary>
Public Class clsCreditorInvoicePurchaseOrder
'*********************************************************************************************
'* This procedure loads all the details of FMS_CreditorInvoicePurchaseOrder into a single line dataset record
'*********************************************************************************************
	Public Shared Function Populate_FMS_CreditorInvoicePurchaseOrder(ByVal dtsDataset As DataSet, _
															 ByVal typConnection As clsConnectionVars, _
															 Optional ByVal lRow As Long = 0) As _
															 cls_FMS_CreditorInvoicePurchaseOrder
		Dim clsDataRow As DataRow
		Dim typDataRecord As New cls_FMS_CreditorInvoicePurchaseOrder
		Dim bCancel As Boolean

		Try
			With typConnection
				' DatasetIsEmpty gives a three-way result: Error is logged, and True means there
				' are no rows. Either one skips population and returns the blank record.
				Select Case .dbcConnector.DatasetIsEmpty(dtsDataset)
					Case TrueFalseErrorType.Error
						.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, .dbcConnector.GetErrorException, MsgBoxStyle.Critical)
						bCancel = True
					Case TrueFalseErrorType.True
						bCancel = True
				End Select

				If Not bCancel Then
					With dtsDataset.Tables(0)
						' lRow must be a valid row index. An out-of-range index throws before any
						' field is set, and the Catch below logs it.
						clsDataRow = .Rows(lRow)
						' A DBNull column cannot convert to Long or Decimal, so it throws here and
						' leaves this field and the later ones at 0.
						typDataRecord.ID = clsDataRow.Item("ID")
						typDataRecord.CreditorInvoiceID = clsDataRow.Item("CreditorInvoiceID")
						typDataRecord.PurchaseOrderID = clsDataRow.Item("PurchaseOrderID")
						typDataRecord.Amount = clsDataRow.Item("Amount")
					End With
				End If
			End With

		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

		End Try

		' When no row was loaded, the caller gets a record whose ID and other fields are all 0.
		Return typDataRecord
	End Function

	Public Shared Function DeleteFMS_CreditorInvoicePurchaseOrders(ByVal lCreditorInvoiceID As Long, _
																	ByVal lstPurchaseOrderIDs As List(Of Long), _
																	ByVal typConnection As clsConnectionVars) As Boolean
		Dim bSuccess As Boolean

		Try
			Dim sSQL As String = ""

			' Both statements are joined into one batch separated by a line break. The link rows
			' for the invoice are deleted first, then the clsCreditorInvoice statement is built
			' with 0 for its purchase order and last arguments.
			sSQL = clsCreditorInvoicePurchaseOrder.GetSQL_Delete_FMS_CreditorInvoicePurchaseOrders(lCreditorInvoiceID, typConnection)
			sSQL &= vbCrLf & clsCreditorInvoice.GetSQL_RemoveInvoiceIDFromPurchaseOrder(lCreditorInvoiceID, 0, typConnection, 0)
			' ExecSQL runs the batch without this method opening a transaction, unlike the Insert
			' and Update methods below. On failure the connector's last exception is logged.
			bSuccess = typConnection.dbcConnector.ExecSQL(sSQL)
			If Not bSuccess Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
													typConnection.dbcConnector.GetErrorException, _
													MsgBoxStyle.Critical)
			End If

		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

		End Try

		Return bSuccess

	End Function

	Public Shared Function UpdateFMS_CreditorInvoicePurchaseOrder(ByVal typFMS_CreditorInvoicePurchaseOrder As cls_FMS_CreditorInvoicePurchaseOrder, _
																   ByVal typConnection As clsConnectionVars, _
																   Optional ByVal bWithinTxn As Boolean = False) As Boolean
		Dim bSuccess As Boolean

		Try
			Dim bCancel As Boolean = False
			Dim sSQL As String = ""

			sSQL = GetSQL_Update_FMS_CreditorInvoicePurchaseOrder(typFMS_CreditorInvoicePurchaseOrder, typConnection)
			' The clearing statement is appended to the UPDATE text, so both reach the database in
			' the single ExecTransaction call below.
			sSQL &= clsCreditorInvoice.GetSQL_RemoveInvoiceIDFromPurchaseOrder(typFMS_CreditorInvoicePurchaseOrder.CreditorInvoiceID, typFMS_CreditorInvoicePurchaseOrder.PurchaseOrderID, typConnection, 0)
			' With bWithinTxn True the caller owns an open transaction and must commit or roll
			' back, and this method only executes. When this method owns the transaction and
			' BeginTransaction fails, it returns False without logging.
			If Not bWithinTxn Then
				bCancel = Not typConnection.dbcConnector.BeginTransaction
				If bCancel Then
					Return bSuccess
				End If
			End If
			If Not bCancel Then
				bCancel = Not typConnection.dbcConnector.ExecTransaction(sSQL)
			End If
			' Commit is attempted only when execution succeeded. A failure in either step rolls
			' back, but only when this method opened the transaction. Inside a caller's
			' transaction, rollback is left to the caller.
			If Not bWithinTxn Then
				If Not bCancel Then
					bCancel = Not typConnection.dbcConnector.CommitTransaction
				End If
				If bCancel Then
					typConnection.dbcConnector.RollbackTransaction()
				End If
			End If

			If bCancel Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
													typConnection.dbcConnector.GetErrorException, _
													MsgBoxStyle.Critical)
			End If

			' True only when execution succeeded and, if this method owned the transaction, the
			' commit succeeded too.
			bSuccess = Not bCancel

		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

		End Try

		Return bSuccess

	End Function

	Public Shared Function InsertFMS_CreditorInvoicePurchaseOrder(ByVal typFMS_CreditorInvoicePurchaseOrder As cls_FMS_CreditorInvoicePurchaseOrder, _
																   ByVal typConnection As clsConnectionVars, _
																   Optional ByVal bWithinTxn As Boolean = False) As Boolean
		Dim bSuccess As Boolean

		Try
			Dim bCancel As Boolean = False
			Dim sSQL As String = ""

			sSQL = GetSQL_Insert_FMS_CreditorInvoicePurchaseOrder(typFMS_CreditorInvoicePurchaseOrder, typConnection)
			' The purchase order is stamped with the invoice ID in the same batch as the new link
			' row, so a rollback undoes both together.
			sSQL &= clsCreditorInvoice.GetSQL_SetInvoiceIDToPurchaseOrder(typFMS_CreditorInvoicePurchaseOrder.CreditorInvoiceID, typFMS_CreditorInvoicePurchaseOrder.PurchaseOrderID, typConnection)
			If Not bWithinTxn Then
				bCancel = Not typConnection.dbcConnector.BeginTransaction
				If bCancel Then
					Return bSuccess
				End If
			End If
			If Not bCancel Then
				bCancel = Not typConnection.dbcConnector.ExecTransaction(sSQL)
			End If
			If Not bWithinTxn Then
				If Not bCancel Then
					bCancel = Not typConnection.dbcConnector.CommitTransaction
				End If
				If bCancel Then
					typConnection.dbcConnector.RollbackTransaction()
				End If
			End If

			If bCancel Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
													typConnection.dbcConnector.GetErrorException, _
													MsgBoxStyle.Critical)
			End If

			bSuccess = Not bCancel

		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

		End Try

		Return bSuccess

	End Function

	''' <summary>
	''' ID is not supplied, so the database must assign it. Values are concatenated as numeric
	''' literals: for CreditorInvoiceID 7, PurchaseOrderID 42 and Amount 100 the result ends in
	''' VALUES (  7, 42, 100 ).
	''' </summary>
	Public Shared Function GetSQL_Insert_FMS_CreditorInvoicePurchaseOrder( _
		ByVal typFMS_CreditorInvoicePurchaseOrder As cls_FMS_CreditorInvoicePurchaseOrder, _
		ByVal typConnection As clsConnectionVars) As String

		Dim sSQL As String = ""

		Try
			With typFMS_CreditorInvoicePurchaseOrder
				sSQL = " INSERT INTO [FMS_CreditorInvoicePurchaseOrder] "
				sSQL &= " ( "
				sSQL &= "  [CreditorInvoiceID] "
				sSQL &= ", [PurchaseOrderID] "
				sSQL &= ", [Amount] "
				sSQL &= " ) "
				sSQL &= " VALUES "
				sSQL &= " ( "
				sSQL &= "  " & .CreditorInvoiceID
				sSQL &= ", " & .PurchaseOrderID
				sSQL &= ", " & .Amount
				sSQL &= " ) "
			End With

		Catch excError As Exception
			' On an exception the returned text executes LogCriticalError with this method's name.
			' A caller that runs it logs the failure instead of inserting.
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

		End Try

		Return sSQL
	End Function

	''' <summary>
	''' All three data columns are overwritten for the row matched by ID. For ID 5 the text ends in
	''' WHERE  [ID]  =  5, and an ID of 0 matches no row unless such a row exists.
	''' </summary>
	Public Shared Function GetSQL_Update_FMS_CreditorInvoicePurchaseOrder(ByVal typFMS_CreditorInvoicePurchaseOrder As cls_FMS_CreditorInvoicePurchaseOrder, _
																		   ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""

		Try
			With typFMS_CreditorInvoicePurchaseOrder
				sSQL = " UPDATE [FMS_CreditorInvoicePurchaseOrder] "
				sSQL &= " SET "
				sSQL &= "  [CreditorInvoiceID] = " & .CreditorInvoiceID
				sSQL &= ", [PurchaseOrderID] = " & .PurchaseOrderID
				sSQL &= ", [Amount] = " & .Amount
				sSQL &= " WHERE "
				sSQL &= " [ID] "
				sSQL &= " = "
				sSQL &= .ID
			End With

		Catch excError As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

		End Try

		Return sSQL
	End Function

	''' <summary>
	''' Removes one link row by its ID only. The purchase order's invoice link is left as it is
	''' unless the caller adds a statement for it.
	''' </summary>
	Public Shared Function GetSQL_Delete_FMS_CreditorInvoicePurchaseOrder(ByVal typFMS_CreditorInvoicePurchaseOrder As cls_FMS_CreditorInvoicePurchaseOrder, _
																		   ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""

		Try
			sSQL = " DELETE [FMS_CreditorInvoicePurchaseOrder] "
			sSQL &= " WHERE "
			sSQL &= " [ID] = " & typFMS_CreditorInvoicePurchaseOrder.ID

		Catch excError As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

		End Try

		Return sSQL
	End Function

	''' <summary>
	''' Removes every link row for the invoice. An lCreditorInvoiceID of 0 matches any rows stored
	''' with CreditorInvoiceID 0.
	''' </summary>
	Public Shared Function GetSQL_Delete_FMS_CreditorInvoicePurchaseOrders(ByVal lCreditorInvoiceID As Long, _
																		   ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""

		Try
			sSQL = " DELETE [FMS_CreditorInvoicePurchaseOrder] "
			sSQL &= " WHERE "
			sSQL &= " [CreditorInvoiceID] = " & lCreditorInvoiceID

		Catch excError As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

		End Try

		Return sSQL
	End Function

	''' <summary>
	''' sCondition is appended verbatim after the FROM clause, so it must begin with a space and a
	''' keyword such as WHERE. An empty condition selects every row.
	''' </summary>
	Public Shared Function GetSQL_FMS_CreditorInvoicePurchaseOrder(ByVal typConnection As clsConnectionVars, _
																	Optional ByVal sCondition As String = "") As String
		Dim sSQL As String = ""

		Try
			sSQL = " SELECT "
			sSQL &= "  [ID] "
			sSQL &= ", [CreditorInvoiceID] "
			sSQL &= ", [PurchaseOrderID] "
			sSQL &= ", [Amount] "
			sSQL &= " FROM [FMS_CreditorInvoicePurchaseOrder] "
			sSQL &= sCondition

		Catch excError As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

		End Try

		Return sSQL
	End Function

	Public Shared Function GetFMS_CreditorInvoicePurchaseOrder(ByVal lFMS_CreditorInvoicePurchaseOrderID As Long, _
																ByVal typConnection As clsConnectionVars) As cls_FMS_CreditorInvoicePurchaseOrder
		Dim typDataRecord As New cls_FMS_CreditorInvoicePurchaseOrder

		Try
			' For ID 9 the clause becomes " WHERE [ID] = 9", which is then handled by the
			' search-clause overload below.
			typDataRecord = GetFMS_CreditorInvoicePurchaseOrder(" WHERE [ID] = " & lFMS_CreditorInvoicePurchaseOrderID, typConnection)
		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

		End Try

		Return typDataRecord
	End Function

	Public Shared Function GetFMS_CreditorInvoicePurchaseOrder(ByVal sSearchClause As String, _
																ByVal typConnection As clsConnectionVars) As cls_FMS_CreditorInvoicePurchaseOrder
		Dim typDataRecord As New cls_FMS_CreditorInvoicePurchaseOrder

		Try
			' Only row 0 is populated. If the clause matches several rows the rest are ignored,
			' and if it matches none the blank record comes back.
			typDataRecord = Populate_FMS_CreditorInvoicePurchaseOrder(GetFMS_CreditorInvoicePurchaseOrderDataSet(sSearchClause, typConnection), typConnection, 0)
		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

		End Try

		Return typDataRecord
	End Function

	Public Shared Function GetFMS_CreditorInvoicePurchaseOrderDataSet(ByVal sSearchClause As String, _
																	   ByVal typConnection As clsConnectionVars) As DataSet
		' Starts as an empty DataSet, so a failed query returns a DataSet with no tables rather
		' than Nothing.
		Dim dtsDataset As New DataSet
		Dim sSQL As String

		Try
			sSQL = GetSQL_FMS_CreditorInvoicePurchaseOrder(typConnection, sSearchClause)
			dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

		End Try

		Return dtsDataset
	End Function

	Public Shared Function GetFMS_CreditorInvoicePurchaseOrder_List(ByVal lCreditorInvoiceID As Long, ByVal typConnection As clsConnectionVars) As List(Of cls_FMS_CreditorInvoicePurchaseOrder)
		Dim dtsDataSet As New DataSet
		Dim typRecord As New cls_FMS_CreditorInvoicePurchaseOrder
		Dim lstRecords As New List(Of cls_FMS_CreditorInvoicePurchaseOrder)
		Dim iCount As Integer = 0
		Dim sSQL As String
		Dim sCondition As String


		Try
			sCondition = " WHERE [CreditorInvoiceID] = " & lCreditorInvoiceID

			sSQL = GetSQL_FMS_CreditorInvoicePurchaseOrder(typConnection, sCondition)
			dtsDataSet = typConnection.dbcConnector.GetDataSet(sSQL)

			' The index starts at -1 and is incremented before use, so rows 0 to Count-1 are
			' visited. Three rows give 0, 1, 2, and zero rows skip the loop and leave an empty
			' list.
			iCount = -1
			Do While iCount < dtsDataSet.Tables(0).Rows.Count - 1
				iCount = iCount + 1
				' Each row is copied into a new record object by Populate, so the list holds no
				' shared instances. An exception partway through returns the records added so far.
				typRecord = Populate_FMS_CreditorInvoicePurchaseOrder(dtsDataSet, typConnection, iCount)
				lstRecords.Add(typRecord)
			Loop

		Catch excError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

		End Try

		Return lstRecords

	End Function

End Class
