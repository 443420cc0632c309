''' <summary>
''' Reads, writes and creates rows in the GM_StockTransactionAdvice table, and updates the related
''' GM_PurchaseOrder rows when stock is received. Each Add method fills a new
''' cls_GM_StockTransactionAdvice with a message type code and a quantity, often copying batch, line
''' and order fields from a stock transaction request through PopulateAdviceFromRequest. It then
''' turns the object into an INSERT with GetSQL_Insert_GM_StockTransactionAdvice and runs it through
''' the connector's ExecTransaction. Reads go the other way: the GetSQL_GM_StockTransactionAdvice
''' query runs through GetDataSet, and Populate_GM_StockTransactionAdvice maps a row back to an
''' object. All database work goes through the dbcConnector of the passed clsConnectionVars.
''' Failures are reported through chlHandler.Err_Handler and are not rethrown, so callers see only
''' False, a default object or a logging statement.
''' </summary>
Public Class clsGMStockTransactionAdvice
	''' <summary>
	''' Populates a cls_GM_StockTransactionAdvice object from a dataset
	''' </summary>
	Public Shared Function Populate_GM_StockTransactionAdvice(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_GM_StockTransactionAdvice
		' A new object is created up front and returned unchanged when the dataset is empty or
		' reading fails, so callers get default field values and never Nothing.
		Dim typThis As New cls_GM_StockTransactionAdvice
		Try
			' DatasetIsEmpty gives a three-way answer: True for no rows, False for rows, and
			' anything else for an error, which is reported through the connector's stored
			' exception.
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case DBConnector.TrueFalseErrorType.True
					' the dataset is empty
				Case DBConnector.TrueFalseErrorType.False
					' the dataset has records
					With dtsDataset.Tables(0).Rows(CInt(lRow))
						' CLng, CInt and CDbl raise on DBNull, so ID, LineNumber, TransactionQty
						' and the three flag columns must hold values. The text columns use
						' ToString, which turns DBNull into an empty string.
						typThis.ID = CLng(.Item("ID"))
						typThis.BatchNo = .Item("BatchNo").ToString
						typThis.LineNumber = CInt(.Item("LineNumber"))
						typThis.MessageType = .Item("MessageType").ToString
						typThis.CustOrderNo = .Item("CustOrderNo").ToString
						typThis.CustOrderType = .Item("CustOrderType").ToString
						typThis.ProductCode = .Item("ProductCode").ToString
						' A null date leaves the property at its default instead of raising in
						' CDate.
						If Not IsDBNull(.Item("OrderDate")) Then
							typThis.OrderDate = CDate(.Item("OrderDate"))
						End If
						typThis.TransactionQty = CDbl(.Item("TransactionQty"))
						typThis.Reference = .Item("Reference").ToString
						typThis.POrderNumber = .Item("POrderNumber").ToString
						typThis.DeliveryDocketNo = .Item("DeliveryDocketNo").ToString
						typThis.InvoiceNumber = .Item("InvoiceNumber").ToString
						typThis.Comments = .Item("Comments").ToString
						' The stored integers are cast straight to the enum types. CType accepts
						' any integer here, whether or not it matches a defined member.
						typThis.CancelType = CType(CInt(.Item("CancelType")), eGMCancelType)
						typThis.CancelSuccessFlag = CType(CInt(.Item("CancelSuccessFlag")), DBConnector.YesNoType)
						If Not IsDBNull(.Item("DownloadDate")) Then
							typThis.DownloadDate = CDate(.Item("DownloadDate"))
						End If
						typThis.DownloadFlag = CType(CInt(.Item("DownloadFlag")), DBConnector.YesNoType)
					End With
				Case Else
					' error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End Select
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typThis
	End Function

	''' <summary>
	''' Update a single record In the GM_StockTransactionAdvice table
	''' </summary>
	Public Shared Function UpdateGM_StockTransactionAdvice(ByVal typGM_StockTransactionAdvice As cls_GM_StockTransactionAdvice, ByVal typConnection As clsConnectionVars) As Boolean
		Dim bOK As Boolean = False
		Try
			Dim sSQL As String = ""

			' The UPDATE is keyed on the object's ID and rewrites every column, so the object
			' should first be loaded in full, for example with GetGM_StockTransactionAdvice. If
			' building the SQL fails, the string holds a LogCriticalError call, and that is what
			' gets executed.
			sSQL = GetSQL_Update_GM_StockTransactionAdvice(typGM_StockTransactionAdvice, typConnection)
			' Update and Insert run through ExecSQL, while the Add methods below use
			' ExecTransaction.
			bOK = typConnection.dbcConnector.ExecSQL(sSQL)
			If Not bOK Then
				' error
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		' False means either the statement failed or an exception was caught. Both cases have
		' already been reported.
		Return bOK
	End Function

	''' <summary>
	''' Insert a record into the GM_StockTransactionAdvice table
	''' </summary>
	Public Shared Function InsertGM_StockTransactionAdvice(ByVal typGM_StockTransactionAdvice As cls_GM_StockTransactionAdvice, ByVal typConnection As clsConnectionVars) As Boolean
		Dim bOK As Boolean = False
		Try
			Dim sSQL As String = ""

			sSQL = GetSQL_Insert_GM_StockTransactionAdvice(typGM_StockTransactionAdvice, typConnection)
			bOK = typConnection.dbcConnector.ExecSQL(sSQL)
			If Not bOK Then
				' error
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return bOK
	End Function

	''' <summary>
	''' Add a Transaction advice after receiving a request
	''' </summary>
	Public Shared Function AddTransactionAdvice(ByVal lRequestID As Long, ByVal sAction As String, ByVal decTransactionQty As Decimal, ByVal sReference As String, ByVal sDeliveryDocketNo As String, ByVal sInvoiceNo As String, ByVal sComment As String, ByVal typConnection As clsConnectionVars) As Boolean
		Dim sSQL As String = ""
		Dim typAdvice As New cls_GM_StockTransactionAdvice
		Dim typRequest As cls_GM_StockTransactionRequest


		Try

			' The request is loaded by ID, and its batch, line, order, product, date and cancel
			' type are copied onto the advice before the caller's values are applied on top.
			typRequest = clsGMStockTransactionRequest.GetGM_StockTransactionRequest(lRequestID, typConnection)
			PopulateAdviceFromRequest(typRequest, typAdvice, typConnection)

			' sAction is stored as the message type without checking, so any code the caller
			' passes ends up in the inserted row.
			typAdvice.MessageType = sAction
			' The advice holds its quantity as a Double, so the Decimal argument is converted, for
			' example 2.5D becomes 2.5.
			typAdvice.TransactionQty = Convert.ToDouble(decTransactionQty)
			typAdvice.Comments = sComment
			typAdvice.Reference = sReference
			typAdvice.InvoiceNumber = sInvoiceNo
			typAdvice.DeliveryDocketNo = sDeliveryDocketNo

			' Only type "E" is deduplicated. If an "E" advice already exists for the request's
			' batch and line, the method returns True without inserting. CheckNotificationExists
			' also returns False when its lookup fails, and in that case the insert goes ahead.
			If typAdvice.MessageType = "E" Then
				' check if this notification has already been sent
				If CheckNotificationExists(typRequest, typConnection) Then
					Return True
				End If
			End If

			sSQL = GetSQL_Insert_GM_StockTransactionAdvice(typAdvice, typConnection)
			' The insert's success is returned directly. This method does not begin or commit a
			' transaction itself.
			Return typConnection.dbcConnector.ExecTransaction(sSQL)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			Return False
		End Try

	End Function

	''' <summary>
	''' Add a regrade advice for repaired or damaged stock
	''' </summary>
	Public Shared Function AddRegradeAdvice(ByVal bIsRepair As Boolean, ByVal decTransactionQty As Decimal, ByVal sReference As String, ByVal sProductCode As String, ByVal typConnection As clsConnectionVars) As Boolean
		Dim sSQL As String = ""
		Dim typAdvice As New cls_GM_StockTransactionAdvice

		Try

			' A regrade is not tied to a request, so batch, line, customer order and dates keep
			' the values a new object starts with.
			typAdvice.MessageType = "B"		' Regrade
			typAdvice.TransactionQty = Convert.ToDouble(decTransactionQty)
			typAdvice.ProductCode = sProductCode
			' The comment text is looked up by message key through the handler, so the stored
			' wording depends on the handler's message source rather than on a literal here.
			If bIsRepair Then
				typAdvice.Comments = typConnection.chlHandler.GetMLMessage("GMAdviceRepair")
			Else
				typAdvice.Comments = typConnection.chlHandler.GetMLMessage("GMAdviceDamaged")
			End If
			typAdvice.Reference = sReference

			sSQL = GetSQL_Insert_GM_StockTransactionAdvice(typAdvice, typConnection)
			Return typConnection.dbcConnector.ExecTransaction(sSQL)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			Return False
		End Try

	End Function


	''' <summary>
	''' Add a transaction advice after cancelling a request
	''' </summary>
	Public Shared Function AddCancelAdvice(ByVal lRequestID As Long, ByVal bIsPickup As Boolean, ByVal sComments As String, ByVal bSuccess As Boolean, ByVal typConnection As clsConnectionVars) As Object
		Dim sSQL As String = ""
		Dim typAdvice As New cls_GM_StockTransactionAdvice
		Dim typRequest As cls_GM_StockTransactionRequest

		Try

			' The request is loaded by ID and its fields are copied as in AddTransactionAdvice.
			' The cancel type copied from the request is then overwritten below.
			typRequest = clsGMStockTransactionRequest.GetGM_StockTransactionRequest(lRequestID, typConnection)
			PopulateAdviceFromRequest(typRequest, typAdvice, typConnection)

			typAdvice.MessageType = "X"		' Cancel
			' The cancelled quantity is always the request's full quantity. The caller cannot
			' supply a different one.
			typAdvice.TransactionQty = typRequest.TransactionQty
			typAdvice.Comments = sComments
			' bSuccess is stored as a Yes/No flag, so a failed cancellation still produces an
			' advice row, just with CancelSuccessFlag No.
			typAdvice.CancelSuccessFlag = If(bSuccess, DBConnector.YesNoType.Yes, DBConnector.YesNoType.No)
			If bIsPickup Then
				typAdvice.CancelType = eGMCancelType.Pickup
			Else
				typAdvice.CancelType = eGMCancelType.Delivery
			End If
			sSQL = GetSQL_Insert_GM_StockTransactionAdvice(typAdvice, typConnection)
			Return typConnection.dbcConnector.ExecTransaction(sSQL)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Add a transaction advice after receiving stock
	''' </summary>
	Public Shared Function AddStockReceiptAdvice(ByVal lGMPurchaseOrderID As Long, ByVal decQty As Decimal, ByVal sInvoiceNo As String, ByVal sDocketNo As String, ByVal typConnection As clsConnectionVars) As Boolean
		Dim sSQL As String = ""
		Dim bOK As Boolean
		Dim typAdvice As New cls_GM_StockTransactionAdvice
		Dim typPurchaseOrder As cls_GM_PurchaseOrder

		Try

			' The purchase order is loaded by ID to supply the PO number and product code. The
			' advice carries no batch or line, because no request is involved.
			typPurchaseOrder = clsGMPurchaseOrder.GetGM_PurchaseOrder(lGMPurchaseOrderID, typConnection)

			' Today gives the current date with no time part, so OrderDate is the receipt day, not
			' the purchase order's date.
			typAdvice.OrderDate = Today
			typAdvice.POrderNumber = typPurchaseOrder.PurchaseOrderNo
			typAdvice.ProductCode = typPurchaseOrder.ProductCode
			typAdvice.MessageType = "A"		' Stock Receipt
			typAdvice.Comments = typConnection.chlHandler.GetMLMessage("StockDeliveryComment")
			typAdvice.DeliveryDocketNo = sDocketNo
			' A blank or whitespace-only invoice number falls back to the docket number: with
			' sInvoiceNo "  " and sDocketNo "D100", InvoiceNumber becomes "D100". A Nothing
			' invoice number raises at Trim, ends in the Catch and returns False.
			If sInvoiceNo.Trim <> "" Then
				typAdvice.InvoiceNumber = sInvoiceNo
			Else
				typAdvice.InvoiceNumber = sDocketNo
			End If
			typAdvice.TransactionQty = Convert.ToDouble(decQty)

			sSQL = GetSQL_Insert_GM_StockTransactionAdvice(typAdvice, typConnection)
			' The advice insert comes first, and the purchase order's received quantity is raised
			' only if the insert succeeded.
			bOK = typConnection.dbcConnector.ExecTransaction(sSQL)

			' The two statements are separate ExecTransaction calls, and this method does nothing
			' to undo the advice insert when the purchase order update returns False.
			If bOK Then
				' Update the PurchaseOrder QtyReceived
				sSQL = " UPDATE GM_PurchaseOrder SET QtyReceived = QtyReceived + " & decQty & " WHERE ID = " & lGMPurchaseOrderID
				bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
			End If

			Return bOK

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			Return False
		End Try

	End Function

	''' <summary>
	''' Add transaction advice for all requests in a consignment
	''' </summary>
	Public Shared Function AddPickupAdvice(ByVal lConsignmnentID As Long, ByVal bIsDelivered As Boolean, ByVal typConnection As clsConnectionVars) As Boolean
		Dim sSQL As String = ""
		Dim sCondition As String = ""
		Dim dtsDataset As DataSet
		Dim bOK As Boolean
		Dim typAdvice As cls_GM_StockTransactionAdvice
		Dim typRequest As cls_GM_StockTransactionRequest

		Try

			Dim iLoop As Integer

			' Only requests in the consignment whose MessageType is 'S' are picked up. For
			' consignment 7 the clause reads " WHERE ConsignmentID = 7 AND MessageType = 'S'".
			sCondition = " WHERE ConsignmentID = " & lConsignmnentID & " AND MessageType = " & "'" & "S" & "'"
			' The clause is appended to the request table's standard SELECT, so the rows have the
			' columns that Populate_GM_StockTransactionRequest expects.
			sSQL = clsGMStockTransactionRequest.GetSQL_GM_StockTransactionRequest(typConnection, sCondition)
			dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case DBConnector.TrueFalseErrorType.Error
					' error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					Return False

				Case DBConnector.TrueFalseErrorType.False
					For iLoop = 0 To dtsDataset.Tables(0).Rows.Count - 1

						' for each record found create a record in the Stock Transaction Advice table
						typAdvice = New cls_GM_StockTransactionAdvice
						' Each request is built from row iLoop of the same dataset, so no further
						' query is made per request.
						typRequest = clsGMStockTransactionRequest.Populate_GM_StockTransactionRequest(dtsDataset, typConnection, iLoop)
						PopulateAdviceFromRequest(typRequest, typAdvice, typConnection)
						With typAdvice
							' bIsDelivered picks between two message types for every request in
							' the consignment: "F" when delivered, "G" otherwise.
							If bIsDelivered Then
								.MessageType = "F"
							Else
								.MessageType = "G"
							End If
							.TransactionQty = typRequest.TransactionQty
						End With
						sSQL = GetSQL_Insert_GM_StockTransactionAdvice(typAdvice, typConnection)
						bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
						' The loop stops at the first failed insert and returns False. Advices
						' already inserted for earlier rows are not removed here.
						If Not bOK Then Exit For

					Next
					' save the last value of bOK
					Return bOK

				' A consignment with no matching requests is not an error; nothing is inserted and
				' True is returned.
				Case DBConnector.TrueFalseErrorType.True
					' no records
					Return True

			End Select

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			Return False
		End Try

	End Function

	''' <summary>
	''' Add transaction advice for all requests in a customer order
	''' </summary>
	Public Shared Function AddCustomerOrderAdvice(ByVal lOrderID As Long, ByVal bIsDelivered As Boolean, ByVal typConnection As clsConnectionVars) As Boolean

		Dim sSQL As String = ""
		Dim dtsData As DataSet
		Dim bOK As Boolean
		Dim typAdvice As cls_GM_StockTransactionAdvice
		Dim typRequest As cls_GM_StockTransactionRequest

		Try

			Dim iLoop As Integer

			' Each order line supplies only a request ID, and the full request is then loaded
			' separately per line inside the loop.
			sSQL = "SELECT TransactionRequestID FROM CustomerOrderLine WHERE CustomerOrderID = " & lOrderID
			dtsData = typConnection.dbcConnector.GetDataSet(sSQL)

			' There is no case for an empty result, so an order with no lines leaves the Select,
			' reaches the end of the function without a Return and yields the Boolean default
			' False.
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
				Case DBConnector.TrueFalseErrorType.Error
					' error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					Return False

				Case DBConnector.TrueFalseErrorType.False
					For iLoop = 0 To dtsData.Tables(0).Rows.Count - 1

						typAdvice = New cls_GM_StockTransactionAdvice
						' CLng raises if a line's TransactionRequestID is null. The exception is
						' caught below and the method returns False.
						typRequest = clsGMStockTransactionRequest.GetGM_StockTransactionRequest(CLng(dtsData.Tables(0).Rows(iLoop)("TransactionRequestID")), typConnection)
						PopulateAdviceFromRequest(typRequest, typAdvice, typConnection)

						With typAdvice
							' A delivered order gives every line a "D" advice, with no duplicate
							' check.
							If bIsDelivered Then
								.MessageType = "D"
							Else
								' This check runs per line, and the first line whose request
								' already has an "E" advice ends the whole method with True. Lines
								' after it in the loop get no advice on this call.
								If CheckNotificationExists(typRequest, typConnection) Then
									' A cancel request may not come through if we do an update to the qty of the request
									' For this we may never receive a confirm.
									' As a result we won't cancel the request in that instance.
									'--- CheckNotificationExists raises an error if there's a problem ---
									Return True
								Else
									' A new "E" advice carries a fixed comment fetched by message
									' key. That advice is what a later call's
									' CheckNotificationExists will find.
									.MessageType = "E"
									.Comments = typConnection.chlHandler.GetMLMessage("CancelCustomerOrder_3")
								End If
							End If
							.TransactionQty = typRequest.TransactionQty
						End With
						sSQL = GetSQL_Insert_GM_StockTransactionAdvice(typAdvice, typConnection)
						bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
						' As in AddPickupAdvice, the first failed insert stops the loop, and
						' earlier inserts stay in place.
						If Not bOK Then Exit For
					Next
					' save the last value of bOK
					Return bOK

			End Select

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			Return False
		End Try

	End Function

	''' <summary>
	''' Records a stock adjustment as a type "C" advice for a product, with no request or purchase
	''' order behind it. Comments and reference are cut to fit before the insert.
	''' </summary>
	Public Shared Function AddStockAdjustAdvice(ByVal dteOrderDate As Date, ByVal decTransactionQty As Decimal, ByVal sReasonDesc As String, ByVal sProductCode As String, ByVal sReference As String, ByVal typConnection As clsConnectionVars) As Boolean
		Dim sSQL As String
		Dim typStockAdviceToBeAdded As New cls_GM_StockTransactionAdvice
		Try
			sSQL = ""
			With typStockAdviceToBeAdded
				.OrderDate = dteOrderDate
				.MessageType = "C"
				.TransactionQty = Convert.ToDouble(decTransactionQty)
				' Left keeps at most 20 characters, so "Damaged in warehouse fire" is stored as
				' "Damaged in warehouse".
				.Comments = Left(sReasonDesc, 20)
				' The reference is kept to at most 10 characters. Shorter values pass through
				' unchanged.
				.Reference = Left(sReference, 10)
				.ProductCode = sProductCode
			End With

			sSQL = GetSQL_Insert_GM_StockTransactionAdvice(typStockAdviceToBeAdded, typConnection)
			Return typConnection.dbcConnector.ExecTransaction(sSQL)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		' If the code is reached here, there is an error
		Return False

	End Function


	''' <summary>
	''' Reports whether an "E" advice already exists for the request's batch and line. It returns
	''' True only when at least one row is found. No rows, a query error or an exception all give
	''' False, so callers treat a failed lookup as "not sent".
	''' </summary>
	Public Shared Function CheckNotificationExists(typRequest As cls_GM_StockTransactionRequest, typConnection As clsConnectionVars) As Boolean

		Try

			Dim sSQL As String = ""
			With typConnection.dbcConnector
				' The match uses BatchNo and LineNumber only, so any earlier "E" advice for that
				' batch line counts, whatever its quantity or order number.
				sSQL = "SELECT ID FROM GM_StockTransactionAdvice WHERE "
				sSQL = sSQL & "BatchNo = " & .Str2SQL(typRequest.BatchNo)
				sSQL = sSQL & " AND LineNumber = " & typRequest.LineNumber
				sSQL = sSQL & " AND MessageType = " & .Str2SQL("E")
				Dim dtsDataset As DataSet = .GetDataSet(sSQL)
				Select Case .DatasetIsEmpty(dtsDataset)
					Case DBConnector.TrueFalseErrorType.Error
						typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
						Return False
					' The True case (no rows) is not listed, so it leaves the Select and falls
					' through to the final Return False.
					Case DBConnector.TrueFalseErrorType.False
						' found notification
						Return True
				End Select
			End With

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return False

	End Function

	''' <summary>
	''' Set some fields on the transaction advice based on the corresponding transaction request
	''' </summary>
	Public Shared Sub PopulateAdviceFromRequest(ByVal typRequest As cls_GM_StockTransactionRequest, ByVal typAdvice As cls_GM_StockTransactionAdvice, ByVal typConnection As clsConnectionVars)

		' Only these seven fields are copied. MessageType, quantity and comments are left for the
		' caller to set afterwards. If typRequest is Nothing, the first line raises, the error is
		' reported and the advice keeps its earlier values.
		Try
			typAdvice.BatchNo = typRequest.BatchNo
			typAdvice.LineNumber = typRequest.LineNumber
			typAdvice.CustOrderNo = typRequest.CustomerOrderNo
			typAdvice.CustOrderType = typRequest.CustomerOrderType
			typAdvice.ProductCode = typRequest.ProductCode
			typAdvice.OrderDate = typRequest.DocumentDate
			' The request's cancel type is converted to eGMCancelType by value, so the two must
			' use the same numbering.
			typAdvice.CancelType = CType(typRequest.CancelType, eGMCancelType)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Get the qty received value for the given purchase order
	''' </summary>
	Public Shared Function GetPurchaseOrderTotalQtyReceived(ByVal sPurchaseOrderNo As String, ByVal sProductCode As String, ByVal typConnection As clsConnectionVars) As Decimal

		' Adds up QtyReceived over every GM_PurchaseOrder row with the given PO number and
		' product, and returns 0 when nothing is found or a lookup fails.
		Dim decReceived As Decimal = 0

		Try
			Dim sSQL As String = ""
			With typConnection.dbcConnector
				' SUM returns a single row even when no rows match, with a NULL total, so the
				' False branch below also handles the no-match case.
				sSQL = "SELECT SUM(QtyReceived) AS TotalQty FROM [GM_PurchaseOrder] "
				sSQL &= " WHERE "
				sSQL = sSQL & " [PurchaseOrderNo] = " & .Str2SQL(sPurchaseOrderNo)
				sSQL = sSQL & " AND [ProductCode] = " & .Str2SQL(sProductCode)
				Dim dtsDataSet As DataSet = .GetDataSet(sSQL)
				Select Case .DatasetIsEmpty(dtsDataSet)
					Case DBConnector.TrueFalseErrorType.True
						' No received found, return 0

					Case DBConnector.TrueFalseErrorType.False
						With dtsDataSet.Tables(0)
							' A NULL total becomes an empty string, and Val of an empty string is
							' 0. A total of 12.5 is read as 12.5.
							decReceived = New Decimal(Val(.Rows(0)("TotalQty").ToString))
						End With
					Case Else
						' error
						typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
				End Select
			End With
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return decReceived

	End Function

	''' <summary>
	''' Set the given purchase order to processed, meaning it's completely received
	''' </summary>
	Public Shared Function SetPurchaseOrderProcessed(ByVal sPurchaseOrderNo As String, ByVal sProductCode As String, ByVal typConnection As clsConnectionVars, Optional bWithinTxn As Boolean = False) As Boolean

		' Marks every GM_PurchaseOrder row with the given PO number and product as processed,
		' stamping ProcessedDate with the server's current time. When bWithinTxn is True the
		' caller's open transaction is used and not committed here. Otherwise the method begins,
		' commits or rolls back its own transaction.
		Dim bSuccess As Boolean = False

		Try
			Dim sSQL As String = ""
			With typConnection.dbcConnector

				' getdate() is evaluated by the database server, so the stamp follows the server
				' clock rather than the client's.
				sSQL = "UPDATE [GM_PurchaseOrder] SET [Processed] = " & 1 & " , [ProcessedDate] = getdate() "
				sSQL &= " WHERE "
				sSQL = sSQL & " [PurchaseOrderNo] = " & .Str2SQL(sPurchaseOrderNo)
				sSQL = sSQL & " AND [ProductCode] = " & .Str2SQL(sProductCode)

				' With bWithinTxn the begin is skipped and treated as successful, so the statement
				' runs in whatever transaction the caller already opened.
				If Not bWithinTxn Then
					bSuccess = .BeginTransaction
				Else
					bSuccess = True
				End If

				If bSuccess Then
					bSuccess = .ExecTransaction(sSQL)
				End If
				If Not bWithinTxn Then
					If bSuccess Then
						bSuccess = .CommitTransaction
					End If
					' The rollback runs if any of the begin, the execution or the commit returned
					' False, and only when this method owns the transaction.
					If Not bSuccess Then
						.RollbackTransaction()
					End If
				End If
			End With
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return bSuccess

	End Function

	''' <summary>
	''' Set this transaction advice as downloaded
	''' </summary>
	Public Shared Function SetDownloaded(ByVal lStockTransactionAdviceID As Long, ByVal typConnection As clsConnectionVars, Optional bWithinTxn As Boolean = False) As Boolean

		' Marks one advice as downloaded by setting DownloadFlag to 1 and DownloadDate to the
		' server time, with the same bWithinTxn convention as SetPurchaseOrderProcessed.
		Dim bSuccess As Boolean = False

		Try
			Dim sSQL As String = ""
			With typConnection.dbcConnector
				sSQL = "UPDATE [GM_StockTransactionAdvice]"
				sSQL = sSQL & " SET"
				sSQL = sSQL & " [DownloadFlag] = " & 1
				sSQL = sSQL & ",[DownloadDate] = getdate() "
				sSQL = sSQL & " WHERE ID = " & lStockTransactionAdviceID
				' Here the result of BeginTransaction is not kept. Success is decided by the
				' execution and, when the method owns the transaction, by the commit.
				If Not bWithinTxn Then
					.BeginTransaction()
				End If
				bSuccess = .ExecTransaction(sSQL)
				If Not bWithinTxn Then
					If bSuccess Then
						bSuccess = .CommitTransaction
					End If
					If Not bSuccess Then
						.RollbackTransaction()
					End If
				End If
			End With
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return bSuccess

	End Function

	''' <summary>
	''' Generate the SQL to insert a record into the database
	''' </summary>
	Public Shared Function GetSQL_Insert_GM_StockTransactionAdvice(ByVal typGM_StockTransactionAdvice As cls_GM_StockTransactionAdvice, ByVal typConnection As clsConnectionVars) As String
		' Builds the INSERT without the ID column. The column list and the value list have 17
		' entries each and must stay in the same order, because values are matched to columns by
		' position.
		Dim sSQL As String = ""
		Try
			With typGM_StockTransactionAdvice

				' Nothing here checks the message type or quantity, so each Add method sets them
				' before calling this.
				sSQL = " INSERT INTO [GM_StockTransactionAdvice] "
				sSQL &= " ( "
				sSQL = sSQL & "  [BatchNo] "
				sSQL = sSQL & ", [LineNumber] "
				sSQL = sSQL & ", [MessageType] "
				sSQL = sSQL & ", [CustOrderNo] "
				sSQL = sSQL & ", [CustOrderType] "
				sSQL = sSQL & ", [ProductCode] "
				sSQL = sSQL & ", [OrderDate] "
				sSQL = sSQL & ", [TransactionQty] "
				sSQL = sSQL & ", [Reference] "
				sSQL = sSQL & ", [POrderNumber] "
				sSQL = sSQL & ", [DeliveryDocketNo] "
				sSQL = sSQL & ", [InvoiceNumber] "
				sSQL = sSQL & ", [Comments] "
				sSQL = sSQL & ", [CancelType] "
				sSQL = sSQL & ", [CancelSuccessFlag] "
				sSQL = sSQL & ", [DownloadDate] "
				sSQL = sSQL & ", [DownloadFlag] "
				sSQL = sSQL & " ) "
				sSQL = sSQL & " VALUES "
				sSQL = sSQL & " ( "
				' Text goes through Str2SQL and dates through Date2SQL. Numbers are concatenated
				' as they stand, and the enum and flag fields are written as their integer values.
				sSQL = sSQL & "  " & typConnection.dbcConnector.Str2SQL(.BatchNo)
				sSQL = sSQL & ", " & .LineNumber
				sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.MessageType)
				sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.CustOrderNo)
				sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.CustOrderType)
				sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.ProductCode)
				sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.OrderDate)
				' TransactionQty is a Double turned into text by concatenation, so a quantity of
				' 2.5 appears in the SQL as 2.5.
				sSQL = sSQL & ", " & .TransactionQty
				sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Reference)
				sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.POrderNumber)
				sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.DeliveryDocketNo)
				sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.InvoiceNumber)
				sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Comments)
				' The enum fields are written as integers, which
				' Populate_GM_StockTransactionAdvice casts back on read, so their numbering must
				' not change.
				sSQL = sSQL & ", " & CInt(.CancelType)
				sSQL = sSQL & ", " & CInt(.CancelSuccessFlag)
				sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.DownloadDate)
				sSQL = sSQL & ", " & CInt(.DownloadFlag)
				sSQL = sSQL & " ) "

			End With
		Catch ex As Exception
			' On failure the method returns a call such as "EXEC LogCriticalError
			' 'GetSQL_Insert_GM_StockTransactionAdvice'" instead of an empty string, so whatever
			' executes the result logs the failure instead of running broken SQL.
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function

	''' <summary>
	''' Generate the SQL To update a record In the database
	''' </summary>
	Public Shared Function GetSQL_Update_GM_StockTransactionAdvice(ByVal typGM_StockTransactionAdvice As cls_GM_StockTransactionAdvice, ByVal typConnection As clsConnectionVars) As String
		' Builds an UPDATE that rewrites all 17 data columns from the object and matches the row
		' only by ID. Any field left at its default on the object overwrites the stored value.
		Dim sSQL As String = ""
		Try
			With typGM_StockTransactionAdvice

				sSQL = " UPDATE [GM_StockTransactionAdvice] "
				sSQL = sSQL & " SET "
				sSQL = sSQL & "  [BatchNo] = " & typConnection.dbcConnector.Str2SQL(.BatchNo)
				sSQL = sSQL & ", [LineNumber] = " & .LineNumber
				sSQL = sSQL & ", [MessageType] = " & typConnection.dbcConnector.Str2SQL(.MessageType)
				sSQL = sSQL & ", [CustOrderNo] = " & typConnection.dbcConnector.Str2SQL(.CustOrderNo)
				sSQL = sSQL & ", [CustOrderType] = " & typConnection.dbcConnector.Str2SQL(.CustOrderType)
				sSQL = sSQL & ", [ProductCode] = " & typConnection.dbcConnector.Str2SQL(.ProductCode)
				sSQL = sSQL & ", [OrderDate] = " & typConnection.dbcConnector.Date2SQL(.OrderDate)
				sSQL = sSQL & ", [TransactionQty] = " & .TransactionQty
				sSQL = sSQL & ", [Reference] = " & typConnection.dbcConnector.Str2SQL(.Reference)
				sSQL = sSQL & ", [POrderNumber] = " & typConnection.dbcConnector.Str2SQL(.POrderNumber)
				sSQL = sSQL & ", [DeliveryDocketNo] = " & typConnection.dbcConnector.Str2SQL(.DeliveryDocketNo)
				sSQL = sSQL & ", [InvoiceNumber] = " & typConnection.dbcConnector.Str2SQL(.InvoiceNumber)
				sSQL = sSQL & ", [Comments] = " & typConnection.dbcConnector.Str2SQL(.Comments)
				sSQL = sSQL & ", [CancelType] = " & CInt(.CancelType)
				sSQL = sSQL & ", [CancelSuccessFlag] = " & CInt(.CancelSuccessFlag)
				sSQL = sSQL & ", [DownloadDate] = " & typConnection.dbcConnector.Date2SQL(.DownloadDate)
				sSQL = sSQL & ", [DownloadFlag] = " & CInt(.DownloadFlag)
				' The WHERE clause uses .ID alone, so an ID that matches no row updates nothing
				' and no error is raised.
				sSQL = sSQL & " WHERE "
				sSQL = sSQL & " [ID] "
				sSQL = sSQL & " = "
				sSQL = sSQL & .ID

			End With
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function

	''' <summary>
	''' Generate the SQL To delete a single record
	''' </summary>
	Public Shared Function GetSQL_Delete_GM_StockTransactionAdvice(ByVal typGM_StockTransactionAdvice As cls_GM_StockTransactionAdvice, ByVal typConnection As clsConnectionVars) As String
		' Builds a DELETE for a single row by ID and returns the text without executing it.
		' Failures give the same LogCriticalError call as the other builders.
		Dim sSQL As String = ""
		Try
			sSQL = " DELETE [GM_StockTransactionAdvice] "
			sSQL = sSQL & " WHERE "
			sSQL = sSQL & " [ID] = " & typGM_StockTransactionAdvice.ID
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function

	''' <summary>
	''' Get the SQL Select statement for this table
	''' </summary>
	Public Shared Function GetSQL_GM_StockTransactionAdvice(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
		' Lists the columns in the same names that Populate_GM_StockTransactionAdvice reads, so
		' adding a field means changing this list, both builders and the populate method together.
		Dim sSQL As String = ""
		Try
			sSQL = " SELECT "
			sSQL = sSQL & "  [ID] "
			sSQL = sSQL & ", [BatchNo] "
			sSQL = sSQL & ", [LineNumber] "
			sSQL = sSQL & ", [MessageType] "
			sSQL = sSQL & ", [CustOrderNo] "
			sSQL = sSQL & ", [CustOrderType] "
			sSQL = sSQL & ", [ProductCode] "
			sSQL = sSQL & ", [OrderDate] "
			sSQL = sSQL & ", [TransactionQty] "
			sSQL = sSQL & ", [Reference] "
			sSQL = sSQL & ", [POrderNumber] "
			sSQL = sSQL & ", [DeliveryDocketNo] "
			sSQL = sSQL & ", [InvoiceNumber] "
			sSQL = sSQL & ", [Comments] "
			sSQL = sSQL & ", [CancelType] "
			sSQL = sSQL & ", [CancelSuccessFlag] "
			sSQL = sSQL & ", [DownloadDate] "
			sSQL = sSQL & ", [DownloadFlag] "
			sSQL = sSQL & " FROM [GM_StockTransactionAdvice] "
			' sCondition is appended as given, so it must bring its own leading space and keyword,
			' for example " WHERE [ID] = 42". An empty condition selects the whole table.
			sSQL = sSQL & sCondition
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function

	''' <summary>
	''' Populate a cls_GM_StockTransactionAdvice object from the database
	''' </summary>
	Public Shared Function GetGM_StockTransactionAdvice(ByVal lGM_StockTransactionAdviceID As Long, ByVal typConnection As clsConnectionVars) As cls_GM_StockTransactionAdvice
		' Looks up one advice by ID by building the clause " WHERE [ID] = 42" for ID 42 and
		' passing it to the search-clause overload.
		Dim typGM_StockTransactionAdvice As New cls_GM_StockTransactionAdvice
		Try
			typGM_StockTransactionAdvice = GetGM_StockTransactionAdvice(" WHERE [ID] = " & lGM_StockTransactionAdviceID, typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typGM_StockTransactionAdvice
	End Function

	''' <summary>
	''' Populate a cls_GM_StockTransactionAdvice object from the database using a search clause
	''' </summary>
	Public Shared Function GetGM_StockTransactionAdvice(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_GM_StockTransactionAdvice
		' Runs the standard SELECT with the given clause and maps only row 0. A clause matching
		' several rows returns the first one the query yields, and no match returns a default
		' object.
		Dim typGM_StockTransactionAdvice As New cls_GM_StockTransactionAdvice
		Dim dtsDataset As DataSet
		Dim sSQL As String = ""
		Try
			sSQL = GetSQL_GM_StockTransactionAdvice(typConnection, sSearchClause)
			dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
			' The dataset is handed straight to Populate_GM_StockTransactionAdvice, which itself
			' handles the empty and error results, so no further check is made here.
			typGM_StockTransactionAdvice = Populate_GM_StockTransactionAdvice(dtsDataset, typConnection, 0)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typGM_StockTransactionAdvice
	End Function

End Class
