''' <summary>
''' Records, reads, updates and deletes rows of the SalesOrderLineAudit table, where each row holds
''' one change to a sales order line as previous and new price, ordered quantity, UOM ID and
''' discount. The GetSQL_ functions only build SQL text. InsertSalesOrderLineAudit executes the
''' insert text through the connector's ExecTransaction. GetSalesOrderLineAudit runs the select text
''' and hands the resulting DataSet to Populate_SalesOrderLineAudit, which maps one row onto a
''' cls_SalesOrderLineAudit. Every function catches its own exceptions and passes them to
''' chlHandler.Err_Handler, then still returns a default object, False or a LogCriticalError
''' statement.
''' </summary>
Public Class clsSalesOrderLineAudit

#Region " Functions "

	''' <summary>
	''' Maps the row chosen by lRow (0 by default) from the first table onto a new
	''' cls_SalesOrderLineAudit. When the connector reports the dataset empty, no case matches and
	''' the unfilled instance is returned. On the Error case or an exception, the handler is called
	''' and the instance comes back with only the fields set before the failure.
	''' </summary>
	Public Shared Function Populate_SalesOrderLineAudit(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_SalesOrderLineAudit

		Dim dtrTempDataView As DataRow
		Dim typReturnVal As New cls_SalesOrderLineAudit

		Try
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

				Case DBConnector.TrueFalseErrorType.False
					' lRow is narrowed with CInt, and an index at or past the row count throws
					' into the Catch below.
					dtrTempDataView = dtsDataset.Tables(0).Rows(CInt(lRow))
					typReturnVal.ID = CLng(dtrTempDataView("ID"))
					typReturnVal.OrderLineID = CLng(dtrTempDataView("OrderLineID"))
					' DateChange is the only column checked for DBNull, and a null leaves it at
					' its default. A null in any other column throws and ends the mapping at that
					' field.
					If Not IsDBNull(dtrTempDataView("DateChange")) Then
						typReturnVal.DateChange = CDate(dtrTempDataView("DateChange"))
					End If
					typReturnVal.PreviousPrice = CDbl(dtrTempDataView("PreviousPrice"))
					typReturnVal.NewPrice = CDbl(dtrTempDataView("NewPrice"))
					typReturnVal.PreviousOrdered = CDbl(dtrTempDataView("PreviousOrdered"))
					typReturnVal.OrderedQty = CDbl(dtrTempDataView("OrderedQty"))
					typReturnVal.PrevUOMID = CLng(dtrTempDataView("PrevUOMID"))
					typReturnVal.UOMID = CLng(dtrTempDataView("UOMID"))
					typReturnVal.PrevDiscountPrec = CDbl(dtrTempDataView("PrevDiscountPrec"))
					typReturnVal.DiscountPerc = CDbl(dtrTempDataView("DiscountPerc"))
					typReturnVal.UserID = CLng(dtrTempDataView("UserID"))

					dtrTempDataView = Nothing

				Case DBConnector.TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)

			End Select

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)

		End Try

		Return typReturnVal

	End Function

	''' <summary>
	''' Returns the connector's result for the built insert, or False when building or executing
	''' throws.
	''' </summary>
	Public Shared Function InsertSalesOrderLineAudit(ByVal typSalesOrderLine As cls_SalesOrderLine, ByVal typConnection As clsConnectionVars) As Boolean

		Dim bolReturnValue As Boolean = False

		Try

			Dim strSQLStmt As String : strSQLStmt = ""

			strSQLStmt = GetSQL_Insert_SalesOrderLineAudit(typSalesOrderLine, typConnection)
			bolReturnValue = typConnection.dbcConnector.ExecTransaction(strSQLStmt)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)

		End Try

		Return bolReturnValue

	End Function

	Public Shared Function GetSQL_Insert_SalesOrderLineAudit(ByVal typSalesOrderLine As cls_SalesOrderLine, ByVal typConnection As clsConnectionVars) As String

		Dim strReturn As String = ""

		Try
			Dim typSalesOrderLineAudit As cls_SalesOrderLine = typSalesOrderLine

			strReturn = " INSERT INTO [SalesOrderLineAudit] "
			strReturn += " ( "
			strReturn += "  [OrderLineID] "
			strReturn += ", [DateChange] "
			strReturn += ", [PreviousPrice] "
			strReturn += ", [NewPrice] "
			strReturn += ", [PreviousOrdered] "
			strReturn += ", [OrderedQty] "
			strReturn += ", [PrevUOMID] "
			strReturn += ", [UOMID] "
			strReturn += ", [PrevDiscountPrec] "
			strReturn += ", [DiscountPerc] "
			strReturn += ", [UserID] "
			strReturn += " ) "
			strReturn += " VALUES "
			strReturn += " ( "
			' The order line's own ID fills OrderLineID, and no value for the audit row's ID
			' column is supplied.
			strReturn += "  " & typSalesOrderLineAudit.ID
			' DateChange comes from the database server's clock, not the client's.
			strReturn += ", GetDate() "
			' Previous values come from the line's _Orig fields and new values from its current
			' fields. Invariant culture keeps a dot separator, so 12.5 is written as 12.5 and not
			' as 12,5, which would read as two SQL values.
			strReturn += ", " & Convert.ToString(typSalesOrderLineAudit._OrigUnitPrice, System.Globalization.CultureInfo.InvariantCulture)
			strReturn += ", " & Convert.ToString(typSalesOrderLineAudit.UnitPrice, System.Globalization.CultureInfo.InvariantCulture)
			strReturn += ", " & Convert.ToString(typSalesOrderLineAudit._OrigQtyOrdered, System.Globalization.CultureInfo.InvariantCulture)
			strReturn += ", " & Convert.ToString(typSalesOrderLineAudit.QtyOrdered, System.Globalization.CultureInfo.InvariantCulture)
			strReturn += ", " & typSalesOrderLineAudit._OrigProductUOMID
			strReturn += ", " & typSalesOrderLineAudit.ProductUOMID
			strReturn += ", " & Convert.ToString(typSalesOrderLineAudit._OrigDiscPercentage, System.Globalization.CultureInfo.InvariantCulture)
			strReturn += ", " & Convert.ToString(typSalesOrderLineAudit.DiscPercentage, System.Globalization.CultureInfo.InvariantCulture)
			strReturn += ", " & typConnection.chlHandler.UserID
			strReturn += " ) "

			typSalesOrderLineAudit = Nothing
		Catch ex As Exception
			' On failure the text becomes a LogCriticalError call naming this function, so a
			' caller that executes the result logs the failure instead of running a partial
			' statement.
			strReturn = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
		End Try
		Return strReturn
	End Function

	''' <summary>
	''' Rewrites every column except ID, matched on the audit's ID. For example, ID 42 makes the
	''' text end with ' WHERE  [ID]  = 42'.
	''' </summary>
	Public Shared Function GetSQL_Update_SalesOrderLineAudit(ByVal typSalesOrderLineAudit As cls_SalesOrderLineAudit, ByVal typConnection As clsConnectionVars) As String

		Dim strReturn As String = ""

		Try
			Dim lAudit As cls_SalesOrderLineAudit = typSalesOrderLineAudit

			strReturn = " UPDATE [SalesOrderLineAudit] "
			strReturn += " SET "
			strReturn += "  [OrderLineID] = " & lAudit.OrderLineID
			' Date2SQL formats the stored date, whereas the insert uses server time.
			strReturn += ", [DateChange] = " & typConnection.dbcConnector.Date2SQL(lAudit.DateChange)
			strReturn += ", [PreviousPrice] = " & Convert.ToString(lAudit.PreviousPrice, System.Globalization.CultureInfo.InvariantCulture)
			strReturn += ", [NewPrice] = " & Convert.ToString(lAudit.NewPrice, System.Globalization.CultureInfo.InvariantCulture)
			strReturn += ", [PreviousOrdered] = " & Convert.ToString(lAudit.PreviousOrdered, System.Globalization.CultureInfo.InvariantCulture)
			strReturn += ", [OrderedQty] = " & Convert.ToString(lAudit.OrderedQty, System.Globalization.CultureInfo.InvariantCulture)
			strReturn += ", [PrevUOMID] = " & lAudit.PrevUOMID
			strReturn += ", [UOMID] = " & lAudit.UOMID
			strReturn += ", [PrevDiscountPrec] = " & Convert.ToString(lAudit.PrevDiscountPrec, System.Globalization.CultureInfo.InvariantCulture)
			strReturn += ", [DiscountPerc] = " & Convert.ToString(lAudit.DiscountPerc, System.Globalization.CultureInfo.InvariantCulture)
			strReturn += ", [UserID] = " & lAudit.UserID

			strReturn += " WHERE "
			strReturn += " [ID] "
			strReturn += " = "
			strReturn += CStr(lAudit.ID)

			lAudit = Nothing
		Catch ex As Exception
			strReturn = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
		End Try

		Return strReturn

	End Function

	''' <summary>
	''' Builds a delete of the one audit row with this ID and executes nothing.
	''' </summary>
	Public Shared Function GetSQL_Delete_SalesOrderLineAudit(ByVal typSalesOrderLineAudit As cls_SalesOrderLineAudit, ByVal typConnection As clsConnectionVars) As String
		Dim strReturn As String = ""
		Try

			strReturn = " DELETE [SalesOrderLineAudit] "
			strReturn += " WHERE "
			strReturn += " [ID] = " & typSalesOrderLineAudit.ID

		Catch ex As Exception
			strReturn = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
		End Try
		Return strReturn
	End Function

	''' <summary>
	''' sCondition is appended verbatim after FROM, so it must start with a space and a keyword such
	''' as WHERE. An empty condition selects every audit row.
	''' </summary>
	Public Shared Function GetSQL_SalesOrderLineAudit(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
		Dim strReturn As String = ""
		Try
			strReturn = " SELECT "
			strReturn += "  [ID] "
			strReturn += ", [OrderLineID] "
			strReturn += ", [DateChange] "
			strReturn += ", [PreviousPrice] "
			strReturn += ", [NewPrice] "
			strReturn += ", [PreviousOrdered] "
			strReturn += ", [OrderedQty] "
			strReturn += ", [PrevUOMID] "
			strReturn += ", [UOMID] "
			strReturn += ", [PrevDiscountPrec] "
			strReturn += ", [DiscountPerc] "
			strReturn += ", [UserID] "
			strReturn += " FROM [SalesOrderLineAudit] "
			strReturn += sCondition

		Catch ex As Exception
			strReturn = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
		End Try
		Return strReturn
	End Function

	''' <summary>
	''' The ID becomes a WHERE clause before the call goes to the string overload. For example, 42
	''' gives ' WHERE [ID] = 42'.
	''' </summary>
	Public Shared Function GetSalesOrderLineAudit(ByVal lSalesOrderLineAuditID As Long, ByVal typConnection As clsConnectionVars) As cls_SalesOrderLineAudit
		Dim lReturnValue As New cls_SalesOrderLineAudit
		Try
			lReturnValue = GetSalesOrderLineAudit(" WHERE [ID] = " & lSalesOrderLineAuditID, typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
		End Try
		Return lReturnValue
	End Function

	''' <summary>
	''' Only the first returned row is mapped. Extra matches are ignored, and no match yields an
	''' unfilled instance.
	''' </summary>
	Public Shared Function GetSalesOrderLineAudit(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_SalesOrderLineAudit
		Dim lReturnValue As New cls_SalesOrderLineAudit
		Try
			Dim strSQLStmt As String : strSQLStmt = ""
			strSQLStmt = GetSQL_SalesOrderLineAudit(typConnection, sSearchClause)
			Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(strSQLStmt)
			lReturnValue = Populate_SalesOrderLineAudit(dtsDataset, typConnection, 0)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
		End Try
		Return lReturnValue
	End Function

#End Region

End Class
