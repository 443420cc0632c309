' Maps rows of the PurchaseRequestLine table to and from cls_PurchaseRequestLine objects, and
' builds select, insert, update and delete statements by joining strings. Reads run a SQL string
' into a DataSet, adjust its ID column, and then Populate_PurchaseRequestLine copies one row into
' an object; PopulatePurchaseRequestLines fills a request's whole line array this way.
' SavePurchaseRequestLines walks that array, picks delete, update or insert for each line, and
' runs them with ExecTransaction without beginning or committing, so the caller owns the
' transaction. Errors go to typConnection.chlHandler.Err_Handler instead of being thrown, so
' callers get default objects, Nothing or False.
Imports AdvancedTextBox
Imports CentralHandlerLibrary
Imports DBConnector
Imports Tax
Imports ICS_Security
''' <summary>
''' Every member is Shared and the class keeps no state; each call gets its database connector and
''' error handler from the typConnection argument.
''' </summary>
Public Class clsPurchaseRequestLine

#Region "Populate Function"
	''' <summary>
	''' Copies row iRow of the view into a new object and always returns that object. When iRow is
	''' past the end, for example on an empty view, the object keeps its default values rather than
	''' being Nothing.
	''' </summary>
	Public Shared Function Populate_PurchaseRequestLine(ByVal dtvLines As DataView, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Long = 0) As cls_PurchaseRequestLine

		Dim PurchaseRequestLine As New cls_PurchaseRequestLine

		Try
			' A missing view or table is reported with the connector's last stored error, not an
			' exception from this method.
			If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
			Else
				' Count must be strictly greater than iRow: with 3 rows, iRow 0 to 2 are read and
				' iRow 3 is skipped.
				If dtvLines.Count > iRow Then
					With dtvLines(iRow)
						PurchaseRequestLine.ID = .Item("ID")
						' Text columns use ToString, so a DBNull becomes an empty string. Only the
						' two dates below are checked for DBNull. A DBNull in any other column
						' raises an exception, which is caught and reported, and the object comes
						' back filled only up to that column.
						PurchaseRequestLine.LineNumber = .Item("LineNumber").ToString
						PurchaseRequestLine.PurchaseRequestID = .Item("PurchaseRequestID")
						PurchaseRequestLine.WarehouseID = .Item("WarehouseID")
						PurchaseRequestLine.ProductID = .Item("ProductID")
						PurchaseRequestLine.ProductDesc = .Item("ProductDesc").ToString
						PurchaseRequestLine.ProductUOMID = .Item("ProductUOMID")
						PurchaseRequestLine.QtyRequested = .Item("QtyRequested")
						PurchaseRequestLine.SOHQtyRequested = .Item("SOHQtyRequested")
						PurchaseRequestLine.QtyApproved = .Item("QtyApproved")
						PurchaseRequestLine.SOHQtyApproved = .Item("SOHQtyApproved")
						' A null date leaves the property at its default value instead of failing
						' the conversion.
						If Not IsDBNull(.Item("RequiredDate")) Then PurchaseRequestLine.RequiredDate = .Item("RequiredDate")
						If Not IsDBNull(.Item("ApprovedDate")) Then PurchaseRequestLine.ApprovedDate = .Item("ApprovedDate")
						PurchaseRequestLine.ApprovedByID = .Item("ApprovedByID")
						PurchaseRequestLine.LineStatusID = .Item("LineStatusID")
						PurchaseRequestLine.PurchaseOrderID = .Item("PurchaseOrderID")
						PurchaseRequestLine.UnitCost = .Item("UnitCost")
						PurchaseRequestLine.LineExtendedCost = .Item("LineExtendedCost")
						PurchaseRequestLine.TaxID = .Item("TaxID")
						PurchaseRequestLine.Tax = .Item("Tax")
						PurchaseRequestLine.LineTotal = .Item("LineTotal")
						PurchaseRequestLine.Notes = .Item("Notes").ToString
					End With
				End If
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return PurchaseRequestLine

	End Function
#End Region

#Region "Update / Insert / Get SQL Functions"
	''' <summary>
	''' Update the PurchaseRequestLine table
	''' </summary>
	Public Shared Function UpdatePurchaseRequestLine(ByVal typPurchaseRequestLine As cls_PurchaseRequestLine, ByVal typConnection As clsConnectionVars) As Boolean

		' Runs the statement with ExecSQL, not ExecTransaction, so this path does not join a
		' transaction the way SavePurchaseRequestLines does.
		Dim bResult As Boolean = False

		Try
			Dim sSQL As String = ""

			' If the builder failed, it returns the EXEC LogCriticalError text, and that text is
			' what gets executed here.
			sSQL = GetSQL_Update_PurchaseRequestLine(typPurchaseRequestLine, typConnection)
			bResult = typConnection.dbcConnector.ExecSQL(sSQL)

			If (Not bResult) Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return bResult

	End Function

	''' <summary>
	''' Insert a Purchase Request Line into the PurchaseRequestLine table
	''' </summary>
	Public Shared Function InsertPurchaseRequestLine(ByVal typPurchaseRequestLine As cls_PurchaseRequestLine, ByVal typConnection As clsConnectionVars) As Boolean

		Dim bResult As Boolean = False

		Try
			Dim sSQL As String = ""

			' The new row's identity is not read back on this path; only SavePurchaseRequestLines
			' stores it in .ID.
			sSQL = GetSQL_Insert_PurchaseRequestLine(typPurchaseRequestLine, typConnection)
			bResult = typConnection.dbcConnector.ExecSQL(sSQL)

			If (Not bResult) Then
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return bResult

	End Function

	''' <summary>
	''' Return the SQL command to insert a Purchase Request Line Into the PurchaseRequestLine Table
	''' </summary>
	Public Shared Function GetSQL_Insert_PurchaseRequestLine(ByVal typPurchaseRequestLine As cls_PurchaseRequestLine, ByVal typConnection As clsConnectionVars) As String

		Dim sSQL As String = ""

		Try
			With typPurchaseRequestLine
				' ID is left out of the column list, so the database assigns it. The column list
				' and the VALUES list below must stay in the same order.
				sSQL = sSQL & " INSERT INTO [PurchaseRequestLine] "
				sSQL = sSQL & " ( "
				sSQL = sSQL & "  [LineNumber] "
				sSQL = sSQL & ", [PurchaseRequestID] "
				sSQL = sSQL & ", [WarehouseID] "
				sSQL = sSQL & ", [ProductID] "
				sSQL = sSQL & ", [ProductDesc] "
				sSQL = sSQL & ", [ProductUOMID] "
				sSQL = sSQL & ", [QtyRequested] "
				sSQL = sSQL & ", [SOHQtyRequested] "
				sSQL = sSQL & ", [QtyApproved] "
				sSQL = sSQL & ", [SOHQtyApproved] "
				sSQL = sSQL & ", [RequiredDate] "
				sSQL = sSQL & ", [ApprovedDate] "
				sSQL = sSQL & ", [ApprovedByID] "
				sSQL = sSQL & ", [LineStatusID] "
				sSQL = sSQL & ", [PurchaseOrderID] "
				sSQL = sSQL & ", [UnitCost] "
				sSQL = sSQL & ", [LineExtendedCost] "
				sSQL = sSQL & ", [TaxID] "
				sSQL = sSQL & ", [Tax] "
				sSQL = sSQL & ", [LineTotal] "
				sSQL = sSQL & ", [Notes] "
				sSQL = sSQL & " ) "
				sSQL = sSQL & " VALUES "
				sSQL = sSQL & " ( "
				' Text values go through Str2SQL and dates through Date2SQL. Numeric properties
				' are joined into the text by implicit conversion to string.
				sSQL = sSQL & "  " & typConnection.dbcConnector.Str2SQL(.LineNumber)
				sSQL = sSQL & ", " & .PurchaseRequestID
				sSQL = sSQL & ", " & .WarehouseID
				sSQL = sSQL & ", " & .ProductID
				sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.ProductDesc)
				sSQL = sSQL & ", " & .ProductUOMID
				sSQL = sSQL & ", " & .QtyRequested
				sSQL = sSQL & ", " & .SOHQtyRequested
				sSQL = sSQL & ", " & .QtyApproved
				sSQL = sSQL & ", " & .SOHQtyApproved
				sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.RequiredDate)
				sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.ApprovedDate)
				sSQL = sSQL & ", " & .ApprovedByID
				sSQL = sSQL & ", " & .LineStatusID
				sSQL = sSQL & ", " & .PurchaseOrderID
				sSQL = sSQL & ", " & .UnitCost
				sSQL = sSQL & ", " & .LineExtendedCost
				sSQL = sSQL & ", " & .TaxID
				sSQL = sSQL & ", " & .Tax
				sSQL = sSQL & ", " & .LineTotal
				sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Notes)
				sSQL = sSQL & " ) "
			End With
		Catch ex As Exception
			' On an exception, the partial statement is replaced by a call to LogCriticalError
			' naming this method, so a caller that runs the returned text executes that call
			' instead.
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
		typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	''' <summary>
	''' Return the SQL command to Update a Purchase Request Line into the PurchaseRequestLine Table
	''' </summary>
	Public Shared Function GetSQL_Update_PurchaseRequestLine(ByVal typPurchaseRequestLine As cls_PurchaseRequestLine, ByVal typConnection As clsConnectionVars) As String

		Dim sSQL As String = ""

		Try
			With typPurchaseRequestLine
				' Every column is overwritten from the object. The object should therefore be
				' fully loaded, for example through Populate_PurchaseRequestLine, or unset fields
				' are written as their defaults.
				sSQL = sSQL & " UPDATE [PurchaseRequestLine] "
				sSQL = sSQL & " SET "
				sSQL = sSQL & "  [LineNumber] = " & typConnection.dbcConnector.Str2SQL(.LineNumber)
				sSQL = sSQL & ", [PurchaseRequestID] = " & .PurchaseRequestID
				sSQL = sSQL & ", [WarehouseID] = " & .WarehouseID
				sSQL = sSQL & ", [ProductID] = " & .ProductID
				sSQL = sSQL & ", [ProductDesc] = " & typConnection.dbcConnector.Str2SQL(.ProductDesc)
				sSQL = sSQL & ", [ProductUOMID] = " & .ProductUOMID
				sSQL = sSQL & ", [QtyRequested] = " & .QtyRequested
				sSQL = sSQL & ", [SOHQtyRequested] = " & .SOHQtyRequested
				sSQL = sSQL & ", [QtyApproved] = " & .QtyApproved
				sSQL = sSQL & ", [SOHQtyApproved] = " & .SOHQtyApproved
				sSQL = sSQL & ", [RequiredDate] = " & typConnection.dbcConnector.Date2SQL(.RequiredDate)
				sSQL = sSQL & ", [ApprovedDate] = " & typConnection.dbcConnector.Date2SQL(.ApprovedDate)
				sSQL = sSQL & ", [ApprovedByID] = " & .ApprovedByID
				sSQL = sSQL & ", [LineStatusID] = " & .LineStatusID
				sSQL = sSQL & ", [PurchaseOrderID] = " & .PurchaseOrderID
				sSQL = sSQL & ", [UnitCost] = " & .UnitCost
				sSQL = sSQL & ", [LineExtendedCost] = " & .LineExtendedCost
				sSQL = sSQL & ", [TaxID] = " & .TaxID
				sSQL = sSQL & ", [Tax] = " & .Tax
				sSQL = sSQL & ", [LineTotal] = " & .LineTotal
				sSQL = sSQL & ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
				' The row is chosen only by .ID; PurchaseRequestID is overwritten like any other
				' column, not used as a filter.
				sSQL = sSQL & " WHERE "
				sSQL = sSQL & " [ID] "
				sSQL = sSQL & " = "
				sSQL = sSQL & .ID
			End With
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
		typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	''' <summary>
	''' Return the SQL command to Delete a Purchase Request Line From the PurchaseRequestLine Table
	''' </summary>
	Public Shared Function GetSQL_Delete_PurchaseRequestLine(ByVal typPurchaseRequestLine As cls_PurchaseRequestLine, ByVal typConnection As clsConnectionVars) As String

		Dim sSQL As String = ""

		Try
			' Only .ID is used; the other properties have no effect on the statement.
			sSQL = " DELETE [PurchaseRequestLine] "
			sSQL = sSQL & " WHERE "
			sSQL = sSQL & " [ID] = " & typPurchaseRequestLine.ID
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
		typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	''' <summary>
	''' Return the select command for the Purchase Request Lines
	''' </summary>
	Public Shared Function GetSQL_PurchaseRequestLine(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

		Dim sSQL As String = ""

		Try

			' These column names are the ones Populate_PurchaseRequestLine reads, so a new column
			' has to be added in both places.
			sSQL = " SELECT "
			sSQL = sSQL & "  [ID] "
			sSQL = sSQL & ", [LineNumber] "
			sSQL = sSQL & ", [PurchaseRequestID] "
			sSQL = sSQL & ", [WarehouseID] "
			sSQL = sSQL & ", [ProductID] "
			sSQL = sSQL & ", [ProductDesc] "
			sSQL = sSQL & ", [ProductUOMID] "
			sSQL = sSQL & ", [QtyRequested] "
			sSQL = sSQL & ", [SOHQtyRequested] "
			sSQL = sSQL & ", [QtyApproved] "
			sSQL = sSQL & ", [SOHQtyApproved] "
			sSQL = sSQL & ", [RequiredDate] "
			sSQL = sSQL & ", [ApprovedDate] "
			sSQL = sSQL & ", [ApprovedByID] "
			sSQL = sSQL & ", [LineStatusID] "
			sSQL = sSQL & ", [PurchaseOrderID] "
			sSQL = sSQL & ", [UnitCost] "
			sSQL = sSQL & ", [LineExtendedCost] "
			sSQL = sSQL & ", [TaxID] "
			sSQL = sSQL & ", [Tax] "
			sSQL = sSQL & ", [LineTotal] "
			sSQL = sSQL & ", [Notes] "
			sSQL = sSQL & " FROM [PurchaseRequestLine] "
			' sCondition is appended right after the FROM clause, so it must carry its own leading
			' space and keyword, for example " WHERE [ID] = 42".
			sSQL = sSQL & sCondition
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
		typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

#End Region

#Region "Public Function"
	''' <summary>
	''' Get the Purchase Request Line
	''' </summary>
	Public Shared Function GetPurchaseRequestLine(ByVal lPurchaseRequestLineID As Long, ByVal typConnection As clsConnectionVars) As cls_PurchaseRequestLine

		Dim typPurchaseRequestLine As New cls_PurchaseRequestLine

		Try
			' Builds the clause and hands it to the string overload. ID 42 gives " WHERE [ID] =
			' 42". When no row matches, the result is a default object, because Populate skips a
			' row index that does not exist.
			typPurchaseRequestLine = GetPurchaseRequestLine(" WHERE [ID] = " & lPurchaseRequestLineID, typConnection)
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typPurchaseRequestLine

	End Function
	''' <summary>
	''' Get the Purchase Request Line
	''' </summary>
	Public Shared Function GetPurchaseRequestLine(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_PurchaseRequestLine

		Dim typPurchaseRequestLine As New cls_PurchaseRequestLine

		Try
			Dim sSQL As String = ""

			sSQL = GetSQL_PurchaseRequestLine(typConnection, sSearchClause)

			Dim dstGeneral As DataSet
			dstGeneral = typConnection.dbcConnector.GetDataSet(sSQL)
			' Only the Error result counts as a failure. An empty result still goes to Populate,
			' which then returns a default object.
			Select Case (typConnection.dbcConnector.DatasetIsEmpty(dstGeneral))
				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
				Case Else
					gcmlFunction.SetDefault(dstGeneral)
					' The ID default is cleared before AutoIncrement is switched on, because
					' ADO.NET rejects AutoIncrement on a column that has a DefaultValue. New
					' in-memory rows are then numbered from the current tick count, a very large
					' value.
					dstGeneral.Tables(0).Columns("ID").DefaultValue = Nothing
					dstGeneral.Tables(0).Columns("ID").AutoIncrement = True
					dstGeneral.Tables(0).Columns("ID").AutoIncrementSeed = Now.Ticks
					typPurchaseRequestLine = Populate_PurchaseRequestLine(New DataView(dstGeneral.Tables(0)), typConnection)
			End Select
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typPurchaseRequestLine

	End Function

	''' <summary>
	''' Populates the Purchase Request Line Array for the Purchase Request
	''' </summary>
	Public Shared Sub PopulatePurchaseRequestLines(ByVal typPurchaseRequest As cls_PurchaseRequest, ByVal typConnection As clsConnectionVars)

		Try
			' Decides sundry by comparing the header's RequestTypeID with the ID of the sundry
			' request type parameter. The save path reads _IsSundry instead.
			Dim bIsSundry As Boolean = (typPurchaseRequest.RequestTypeID = clsPurchaseRequestVar.GetTypeValue(ePurchaseRequestType.SundryRequest, typConnection, ManageParameters.ReturnTypes.ID))

			Dim dtvPurchaseRequestLines As DataView = clsPurchaseRequestLine.GetPurchaseRequestLines(typPurchaseRequest.ID, bIsSundry, typConnection)
			Dim typPurchaseRequestLine As cls_PurchaseRequestLine

			' If the query failed and returned Nothing, the existing line array is left untouched.
			If Not dtvPurchaseRequestLines Is Nothing AndAlso Not dtvPurchaseRequestLines.Table Is Nothing Then
				' With zero rows this is ReDim of upper bound -1, which gives an empty array
				' rather than Nothing.
				ReDim typPurchaseRequest.PurchaseRequestLines(dtvPurchaseRequestLines.Count - 1)

				For iIndex As Integer = 0 To dtvPurchaseRequestLines.Count - 1
					typPurchaseRequestLine = clsPurchaseRequestLine.Populate_PurchaseRequestLine(dtvPurchaseRequestLines, typConnection, iIndex)
					typPurchaseRequest.PurchaseRequestLines(iIndex) = typPurchaseRequestLine

				Next
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

	End Sub

	''' <summary>
	''' Returns a dataview that contains the Purchase Request Lines
	''' </summary>
	Public Shared Function GetPurchaseRequestLines(ByVal lPurchaseRequestID As Long, ByVal bIsSundry As Boolean, ByVal typConnection As clsConnectionVars, Optional ByVal sGridName As String = "grdPurchaseRequestProduct") As DataView

		Dim dtvPurchaseRequestLines As DataView = Nothing

		Try
			Dim sSQL As String = ""

			' An empty grid name returns Nothing before any query is built.
			If sGridName = "" Then Return Nothing

			' The query text and its ordering come from the stored grid statement whose Name
			' matches sGridName; placeholders in that text are filled in below.
			Dim typSQLStatements As cls_SQLStatements = clsGridInfo.GetSQLStatement("WHERE Name = " & typConnection.dbcConnector.Str2SQL(sGridName), typConnection)

			sSQL = typSQLStatements.SQL_Statement
			' ORDER BY is appended before the replacements, so placeholders inside Order_By are
			' substituted too.
			sSQL = sSQL & " ORDER BY " & typSQLStatements.Order_By
			' For request 15, every "%PurchaseRequestID%" becomes "15". "%IsSundry%" becomes the
			' integer form of whatever BooleanToYesNo returns, and "%LangID%" becomes the current
			' language ID.
			sSQL = sSQL.Replace("%PurchaseRequestID%", lPurchaseRequestID)
			sSQL = sSQL.Replace("%IsSundry%", CInt(clsCommonFunctions.BooleanToYesNo(bIsSundry, typConnection)))
			sSQL = sSQL.Replace("%LangID%", typConnection.chlHandler.Language.CurrentLanguageID)

			Dim dstGeneral As DataSet
			dstGeneral = typConnection.dbcConnector.GetDataSet(sSQL)
			Select Case (typConnection.dbcConnector.DatasetIsEmpty(dstGeneral))
				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
				Case Else
					gcmlFunction.SetDefault(dstGeneral)
					dstGeneral.Tables(0).Columns("ID").DefaultValue = Nothing
					dstGeneral.Tables(0).Columns("ID").AutoIncrement = True
					dstGeneral.Tables(0).Columns("ID").AutoIncrementSeed = Now.Ticks
					dtvPurchaseRequestLines = New DataView(dstGeneral.Tables(0))
			End Select
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return dtvPurchaseRequestLines

	End Function

	''' <summary>
	''' Save the Purchase Request Lines
	''' </summary>
	Public Shared Function SavePurchaseRequestLines(ByVal typPurchaseRequest As cls_PurchaseRequest, ByVal typConnection As clsConnectionVars) As Boolean

		' bResult starts as False, so an empty line array, where the loop never runs, also returns
		' False.
		Dim bResult As Boolean
		Try
			Dim sSQL As String = ""

			If typPurchaseRequest.PurchaseRequestLines Is Nothing Then Return False

			For iIndex As Integer = 0 To typPurchaseRequest.PurchaseRequestLines.Length - 1
				With typPurchaseRequest.PurchaseRequestLines(iIndex)
					' Stamps the header's ID on every line, so the header must already have its
					' database ID before lines are saved.
					.PurchaseRequestID = typPurchaseRequest.ID

					' Sundry lines keep their quantities as entered. Other lines are converted
					' through the unit's ConversionQty: QtyRequested 3 with ConversionQty 12
					' stores SOHQtyRequested 36.
					If typPurchaseRequest._IsSundry Then
						.SOHQtyRequested = .QtyRequested
						.SOHQtyApproved = .QtyApproved
					Else
						Dim typProdAltUOM As New cls_ProdAltUOM
						' This lookup runs for every non-sundry line, including lines about to be
						' deleted.
						typProdAltUOM = clsProdAltUOM.GetProdAltUOM(.ProductUOMID, typConnection)

						.SOHQtyRequested = (.QtyRequested * typProdAltUOM.ConversionQty)
						.SOHQtyApproved = (.QtyApproved * typProdAltUOM.ConversionQty)
					End If

					' Deletion is checked first. After that, an ID above 0 marks a row already in
					' the database, and anything else is inserted.
					If ._IsDeleted Then
						sSQL = GetSQL_Delete_PurchaseRequestLine(typPurchaseRequest.PurchaseRequestLines(iIndex), typConnection)
						bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
					ElseIf .ID > 0 Then
						sSQL = GetSQL_Update_PurchaseRequestLine(typPurchaseRequest.PurchaseRequestLines(iIndex), typConnection)
						bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
					Else
						sSQL = GetSQL_Insert_PurchaseRequestLine(typPurchaseRequest.PurchaseRequestLines(iIndex), typConnection)
						bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
						'Get the new Identity
						.ID = typConnection.dbcConnector.Identity
					End If

					' Stops at the first failed statement and returns False. Later lines are not
					' attempted, and earlier statements stay in the caller's transaction for it to
					' commit or roll back.
					If Not bResult Then Exit For
				End With
			Next

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return bResult

	End Function


	''' <summary>
	''' Get the Max Status ID of the Purchase Request
	''' </summary>
	Public Shared Function GetMaxLineStatus(ByVal lPurchaseRequestID As Long, ByVal typConnection As clsConnectionVars) As ePurchaseRequestLineStatus

		' eResult stays at its default of 0 when the query errors or an exception is caught.
		Dim eResult As ePurchaseRequestLineStatus

		Try
			Dim sSQL As String = ""
			Dim iLine As Integer
			Dim dstStatus As DataSet
			Dim iMaxValue As Integer = 0

			' The LEFT JOIN keeps lines whose status has no Param row; their NumField1 comes back
			' null and is ignored below.
			sSQL = sSQL & " SELECT LineStatusID "
			sSQL = sSQL & "      , PRS.NumField1 AS LineStatusValue "
			sSQL = sSQL & " FROM PurchaseRequestLine AS PRL "
			sSQL = sSQL & " LEFT JOIN Param AS PRS ON PRS.ID = PRL.LineStatusID "
			sSQL = sSQL & " WHERE PRL.PurchaseRequestID = " & lPurchaseRequestID

			dstStatus = typConnection.dbcConnector.GetDataSet(sSQL)
			Select Case (typConnection.dbcConnector.DatasetIsEmpty(dstStatus))
				Case TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
				Case Else
					' Keeps the largest NumField1. Values 10, 30 and null give 30. No lines, or
					' all nulls, give 0. The NumField1 value, not the Param ID, becomes the enum
					' value.
					For iLine = 0 To dstStatus.Tables(0).Rows.Count - 1
						With dstStatus.Tables(0).Rows(iLine)
							If Not IsDBNull(.Item("LineStatusValue")) AndAlso .Item("LineStatusValue") > iMaxValue Then
								iMaxValue = .Item("LineStatusValue")
							End If
						End With
					Next
					eResult = iMaxValue
			End Select

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return eResult

	End Function

	''' <summary>
	''' Update the line status
	''' </summary>
	Public Shared Function UpdateLineStatus(ByVal lPurchaseRequestLineID As Long, ByVal lStatusID As Long, ByVal bWithinTxn As Boolean, ByVal typConnection As clsConnectionVars) As Boolean

		Dim bResult As Boolean

		Try
			Dim sSQL As String = ""

			' With bWithinTxn True, the statement runs inside the caller's open transaction.
			' Otherwise this method opens its own and returns False if it cannot.
			If Not bWithinTxn AndAlso typConnection.dbcConnector.BeginTransaction = False Then
				Return False
			End If

			sSQL = sSQL & " UPDATE PurchaseRequestLine "
			' lStatusID is written as given, so it must be the status Param ID, not its NumField1
			' value.
			sSQL = sSQL & "    SET LineStatusID = " & lStatusID
			sSQL = sSQL & " WHERE ID = " & lPurchaseRequestLineID

			bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

			' Only a transaction opened here is committed or rolled back; a caller's transaction
			' is left for the caller to finish.
			If Not bWithinTxn Then
				If bResult Then bResult = typConnection.dbcConnector.CommitTransaction
				If Not bResult Then
					typConnection.dbcConnector.RollbackTransaction()
					' The handler is called only when the connector holds an exception; a plain
					' False commit with no exception is not reported.
					If typConnection.dbcConnector.GetErrorException Is Nothing = False Then
						typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					End If
				End If
			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return bResult

	End Function

	''' <summary>
	''' Mark the line as complete and creates the Purchase Request Order
	''' </summary>
	Public Shared Function CompleteLine(ByVal lPurchaseRequestLineID As Long, ByVal lPurchaseOrderID As Long, ByVal bWithinTxn As Boolean, ByVal typConnection As clsConnectionVars) As Boolean

		Dim bResult As Boolean

		Try
			Dim sSQL As String = ""

			' Same transaction handling as UpdateLineStatus: join the caller's transaction, or
			' open one and finish it below.
			If Not bWithinTxn AndAlso typConnection.dbcConnector.BeginTransaction = False Then
				Return False
			End If

			' Completes the line and links it to the purchase order. This UPDATE must come before
			' the check below, so the line just completed no longer counts as open.
			sSQL = sSQL & " UPDATE PurchaseRequestLine "
			sSQL = sSQL & "    SET LineStatusID = " & clsPurchaseRequestVar.GetLineStatusValue(ePurchaseRequestLineStatus.Completed, typConnection, ManageParameters.ReturnTypes.ID)
			sSQL = sSQL & "      , PurchaseOrderID = " & lPurchaseOrderID
			sSQL = sSQL & " WHERE ID = " & lPurchaseRequestLineID

			'---------------------------------------------- If All the lines are completed then update Header ------------------------------------------------
			sSQL = sSQL & " IF NOT EXISTS"
			sSQL = sSQL & " (" & vbTab & "SELECT ID FROM PurchaseRequestLine "
			sSQL = sSQL & " " & vbTab & "WHERE PurchaseRequestID = "
			' The request is found through the line's own ID, so the caller passes only the line
			' ID. The vbTab characters are just whitespace in the SQL.
			sSQL = sSQL & " " & vbTab & "(" & vbTab & "SELECT PurchaseRequestID FROM PurchaseRequestLine WHERE ID = " & lPurchaseRequestLineID & " )"
			sSQL = sSQL & " " & vbTab & "AND LineStatusID IN "
			sSQL = sSQL & " " & vbTab & "( " & clsPurchaseRequestVar.GetLineStatusValue(ePurchaseRequestLineStatus.Entered, typConnection, ManageParameters.ReturnTypes.ID)
			sSQL = sSQL & "   , " & clsPurchaseRequestVar.GetLineStatusValue(ePurchaseRequestLineStatus.Approved, typConnection, ManageParameters.ReturnTypes.ID) & " ) "
			sSQL = sSQL & " ) "

			sSQL = sSQL & " " & vbTab & "BEGIN "
			sSQL = sSQL & "     UPDATE PurchaseRequest "
			sSQL = sSQL & "       SET StatusID = " & clsPurchaseRequestVar.GetStatusValue(ePurchaseRequestStatus.Completed, typConnection, ManageParameters.ReturnTypes.ID)
			' The header is found through the same line-ID subquery used in the check above.
			sSQL = sSQL & "     WHERE ID = (SELECT PurchaseRequestID FROM PurchaseRequestLine WHERE ID = " & lPurchaseRequestLineID & " )"
			sSQL = sSQL & " " & vbTab & "END "

			bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

			If Not bWithinTxn Then
				If bResult Then bResult = typConnection.dbcConnector.CommitTransaction
				If Not bResult Then
					typConnection.dbcConnector.RollbackTransaction()
					If typConnection.dbcConnector.GetErrorException Is Nothing = False Then
						typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					End If
				End If
			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return bResult

	End Function

	''' <summary>
	''' Change the warehouse and validate the qty has been set
	''' </summary>
	Public Shared Function ChangeWarehouse(ByVal lPurchaseRequestLineID As Long, ByVal lWarehouseID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean

		Dim bResult As Boolean

		Try
			Dim sSQL As String = ""

			' Only the WarehouseID column is changed.
			sSQL = sSQL & " UPDATE PurchaseRequestLine "
			sSQL = sSQL & "    SET WarehouseID = " & lWarehouseID
			sSQL = sSQL & " WHERE ID = " & lPurchaseRequestLineID

			' bWithinTxn picks ExecTransaction inside the caller's transaction, or ExecSQL on its
			' own. Unlike the two status methods, this one never begins, commits or rolls back a
			' transaction itself.
			If bWithinTxn Then
				bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
			Else
				bResult = typConnection.dbcConnector.ExecSQL(sSQL)
			End If

		Catch ex As Exception
			' Failures from ExecTransaction or ExecSQL are returned as False without being passed
			' to the error handler; only exceptions are reported.
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return bResult

    End Function

#End Region

End Class
