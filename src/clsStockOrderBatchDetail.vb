' Maps rows of the StockOrderBatchDetail table to cls_StockOrderBatchDetail objects and back, and
' builds the INSERT, UPDATE, DELETE and SELECT text that the connector runs. Populate reads one
' row of a DataView, such as one returned by GetStockorderBatchDetails. SaveStockOrderBatchDetails
' is the main write path for one stock-order line. It recomputes stock-on-hand quantities, inserts
' each batch row and raises on-order quantities, and for receipts it hands off to
' CreateTransactions, which uses PopulateTransaction to build stock movements and may save new
' product costs. Save and CreateTransactions call ExecTransaction without beginning or committing,
' so the caller must already hold an open transaction; Update and Insert manage their own. The SQL
' builders return an EXEC LogCriticalError statement in place of partial SQL when building fails.
Imports CentralHandlerLibrary
Imports DBConnector
Public Class clsStockOrderBatchDetail

#Region " Populate Functions "

	''' <summary>
	''' Reads row iRow of dtvLines into a new object. A view that is Nothing or has no table, or an
	''' iRow past the end (for example iRow 3 with 3 rows), returns the freshly constructed object
	''' rather than Nothing, so callers can't tell a missing row apart by nullness. A conversion
	''' failure lands in the Catch and returns the object filled only up to the failing column.
	''' </summary>
	Public Shared Function Populate_StockOrderBatchDetail(dtvLines As DataView , _
							 typConnection As clsConnectionVars, _
							 Optional iRow As Integer = 0 _
							 ) As cls_StockOrderBatchDetail
		Dim typStockOrderBatchDetail As cls_StockOrderBatchDetail = New cls_StockOrderBatchDetail()
		Dim drvLine As DataRowView

		Try

			If (dtvLines Is Nothing) OrElse (dtvLines.Table Is Nothing) Then
				'Error with call
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
																				 typConnection.dbcConnector.GetErrorException, _
																				 MsgBoxStyle.Critical)

			ElseIf dtvLines.Count > iRow Then  ' Record Exists for current row?
				'Populate Object with current data row
				drvLine = dtvLines(iRow)

				' Numeric columns go straight through CLng/CDbl, which throw on DBNull, so these
				' columns must be non-null; only UseByDate, MfgDate and OrigQtyReceived are
				' checked for DBNull.
				typStockOrderBatchDetail.ID = CLng(drvLine("ID"))
				typStockOrderBatchDetail.StockOrderID = CLng(drvLine("StockOrderID"))
				typStockOrderBatchDetail.StockOrderLineID = CLng(drvLine("StockOrderLineID"))
        typStockOrderBatchDetail.QtyOrdered = CDbl(drvLine("QtyOrdered"))
        typStockOrderBatchDetail.SOHQtyOrdered = CDbl(drvLine("SOHQtyOrdered"))
        typStockOrderBatchDetail.QtyReceived = CDbl(drvLine("QtyReceived"))
        typStockOrderBatchDetail.SOHQtyReceived = CDbl(drvLine("SOHQtyReceived"))
        ' ToString turns DBNull into an empty string, so SerialBatch and Notes accept nulls
        ' without an explicit check.
        typStockOrderBatchDetail.SerialBatch = drvLine("SerialBatch").ToString
        ' A null date leaves the property at whatever default the new object holds.
        If Not IsDBNull(drvLine("UseByDate")) Then
          typStockOrderBatchDetail.UseByDate = CDate(drvLine("UseByDate"))
        End If
        If Not IsDBNull(drvLine("MfgDate")) Then
          typStockOrderBatchDetail.MfgDate = CDate(drvLine("MfgDate"))
        End If

        typStockOrderBatchDetail.GradeID = CLng(drvLine("GradeID"))
				typStockOrderBatchDetail.BinLocationID = CLng(drvLine("BinLocationID"))
				typStockOrderBatchDetail.QtyBackOrder = CDbl(drvLine("QtyBackOrder"))
				typStockOrderBatchDetail.QtyConfirmed = CDbl(drvLine("QtyConfirmed"))
				typStockOrderBatchDetail.SOHQtyConfirmed = CDbl(drvLine("SOHQtyConfirmed"))
				typStockOrderBatchDetail.UnitCost = CDbl(drvLine("UnitCost"))
				typStockOrderBatchDetail.Notes = drvLine("Notes").ToString
				typStockOrderBatchDetail.ScannedFlag = CType(drvLine("ScannedFlag"), YesNoType)
				typStockOrderBatchDetail.PDAQtyReceived = CDbl(drvLine("PDAQtyReceived"))
				typStockOrderBatchDetail.PackageID = CLng(drvLine("PackageID"))
				' PackageNumberID is read into the underscore field but does not appear in any
				' insert or update built below, so changes to it are not written back by this
				' class.
				typStockOrderBatchDetail._PackageNumberID = CLng(drvLine("PackageNumberID"))
				typStockOrderBatchDetail.IncludeSlipSheet = CType(drvLine("IncludeSlipSheet"), YesNoType)
        ' The column check lets views whose query lacks OrigQtyReceived still populate.
        ' CreateTransactions compares the stored value with QtyReceived to spot an edit that
        ' changed only the received quantity.
        If dtvLines.Table.Columns.Contains("OrigQtyReceived") AndAlso Not IsDBNull(drvLine("OrigQtyReceived")) Then
          typStockOrderBatchDetail._OrigQtyReceived = CDec(drvLine("OrigQtyReceived"))
        End If
        drvLine = Nothing
			End If

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typStockOrderBatchDetail

	End Function

#End Region

#Region " Save/Update Functions "

	''' <summary>
	''' Runs one UPDATE inside its own transaction: begin, execute, and commit only if execution
	''' succeeded. Any false result or exception rolls back and reports, so the return is True only
	''' after a successful commit.
	''' </summary>
	Public Shared Function UpdateStockOrderBatchDetail(typStockOrderBatchDetail As _
													  cls_StockOrderBatchDetail, _
														 typConnection As clsConnectionVars _
														) As Boolean
		Dim bOK As Boolean = False
		Dim sSQL As String = ""

		Try

			typConnection.dbcConnector.BeginTransaction()

			' Execute Update Statement
			sSQL = GetSQL_Update_StockOrderBatchDetail(typStockOrderBatchDetail, typConnection)
			bOK = typConnection.dbcConnector.ExecTransaction(sSQL)

			If bOK Then
				' The commit result replaces bOK, so a failed commit also reaches the rollback
				' below.
				bOK = typConnection.dbcConnector.CommitTransaction
			End If

			If Not bOK Then
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
																						 typConnection.dbcConnector.GetErrorException, _
																						 MsgBoxStyle.Critical)
			End If

		Catch ex As Exception
			typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return bOK

	End Function

	''' <summary>
	''' Same begin/execute/commit pattern as the update. On failure it also clears the connector's
	''' stored error after reporting, so a later GetErrorException call does not return this failure
	''' again.
	''' </summary>
	Public Shared Function InsertStockOrderBatchDetail(typStockOrderBatchDetail As _
													  cls_StockOrderBatchDetail, _
														   typConnection As clsConnectionVars _
														  ) As Boolean
		Dim bOK As Boolean = False
		Dim sSQL As String = ""

		Try

			typConnection.dbcConnector.BeginTransaction()

			' Execute Insert Statement
			sSQL = GetSQL_Insert_StockOrderBatchDetail(typStockOrderBatchDetail, typConnection)
			bOK = typConnection.dbcConnector.ExecTransaction(sSQL)

			If bOK Then
				bOK = typConnection.dbcConnector.CommitTransaction
			End If

			If Not bOK Then
				typConnection.dbcConnector.RollbackTransaction()
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
																						 typConnection.dbcConnector.GetErrorException, _
																						 MsgBoxStyle.Critical)
        ' Only this failure path clears the error; the exception path below leaves it in place.
        typConnection.dbcConnector.ClearErrorException()
      End If

		Catch ex As Exception
			typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return bOK

	End Function

#End Region

#Region " Get SQL Functions "

	''' <summary>
	''' Builds an INSERT of 20 columns with ID left out, so the table supplies it. Column names and
	''' values are added in matching order, so a new field must be added at the same position in
	''' both lists. Numbers are concatenated as text, while strings and dates go through the
	''' connector's Str2SQL and Date2SQL.
	''' </summary>
	Public Shared Function GetSQL_Insert_StockOrderBatchDetail(typStockOrderBatchDetail As _
														 cls_StockOrderBatchDetail, _
															 typConnection As clsConnectionVars _
															) As String
		Dim sSQL As String = ""

		Try

			With typStockOrderBatchDetail

				sSQL = " INSERT INTO [StockOrderBatchDetail] "
				sSQL = sSQL & " ( "
				sSQL = sSQL & "  [StockOrderID] "
				sSQL = sSQL & ", [StockOrderLineID] "
        sSQL = sSQL & ", [QtyOrdered] "
        sSQL = sSQL & ", [SOHQtyOrdered] "
				sSQL = sSQL & ", [QtyReceived] "
				sSQL = sSQL & ", [SOHQtyReceived] "
				sSQL = sSQL & ", [SerialBatch] "
				sSQL = sSQL & ", [UseByDate] "
				sSQL = sSQL & ", [MfgDate] "
				sSQL = sSQL & ", [GradeID] "
				sSQL = sSQL & ", [BinLocationID] "
				sSQL = sSQL & ", [QtyBackOrder] "
				sSQL = sSQL & ", [QtyConfirmed] "
				sSQL = sSQL & ", [SOHQtyConfirmed] "
				sSQL = sSQL & ", [UnitCost] "
				sSQL = sSQL & ", [Notes] "
				sSQL = sSQL & ", [ScannedFlag] "
				sSQL = sSQL & ", [PDAQtyReceived] "
				sSQL = sSQL & ", [PackageID] "
				sSQL = sSQL & ", [IncludeSlipSheet] "
				sSQL = sSQL & " ) "

				sSQL = sSQL & " VALUES "
				sSQL = sSQL & " ( "
				' Each value is prefixed with a comma except the first, matching the column list
				' above.
				sSQL = sSQL & "  " & .StockOrderID
				sSQL = sSQL & ", " & .StockOrderLineID
        sSQL = sSQL & ", " & .QtyOrdered
        sSQL = sSQL & ", " & .SOHQtyOrdered
        sSQL = sSQL & ", " & .QtyReceived
        sSQL = sSQL & ", " & .SOHQtyReceived
				sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.SerialBatch)
				sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.UseByDate)
				sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.MfgDate)
				sSQL = sSQL & ", " & .GradeID
				sSQL = sSQL & ", " & .BinLocationID
				sSQL = sSQL & ", " & .QtyBackOrder
				sSQL = sSQL & ", " & .QtyConfirmed
				sSQL = sSQL & ", " & .SOHQtyConfirmed
				sSQL = sSQL & ", " & .UnitCost
				sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Notes)
				' ScannedFlag and IncludeSlipSheet are YesNoType values; VB concatenation writes
				' their underlying number, not the enum name.
				sSQL = sSQL & ", " & .ScannedFlag
				sSQL = sSQL & ", " & .PDAQtyReceived
				sSQL = sSQL & ", " & .PackageID
				sSQL = sSQL & ", " & .IncludeSlipSheet
				sSQL = sSQL & " ) "

			End With

		Catch ex As Exception
			' On failure, the method returns an EXEC of LogCriticalError naming this method, so a
			' caller that executes the result runs that call instead of a half-built statement.
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	''' <summary>
	''' Sets every persisted column from the object and targets the row by ID alone. The object must
	''' therefore carry the ID of an existing row, for example one set by Populate.
	''' </summary>
	Public Shared Function GetSQL_Update_StockOrderBatchDetail(typStockOrderBatchDetail As _
														 cls_StockOrderBatchDetail, _
															 typConnection As clsConnectionVars _
														  ) As String
		Dim sSQL As String = ""

		Try

			With typStockOrderBatchDetail

				sSQL = " UPDATE [StockOrderBatchDetail] "
				sSQL = sSQL & " SET "
				sSQL = sSQL & "  [StockOrderID] = " & .StockOrderID
				sSQL = sSQL & ", [StockOrderLineID] = " & .StockOrderLineID
        sSQL = sSQL & ", [QtyOrdered] = " & .QtyOrdered
        sSQL = sSQL & ", [SOHQtyOrdered] = " & .SOHQtyOrdered
        sSQL = sSQL & ", [QtyReceived] = " & .QtyReceived
        sSQL = sSQL & ", [SOHQtyReceived] = " & .SOHQtyReceived
        sSQL = sSQL & ", [SerialBatch] = " & typConnection.dbcConnector.Str2SQL(.SerialBatch)
        sSQL = sSQL & ", [UseByDate] = " & typConnection.dbcConnector.Date2SQL(.UseByDate)
        sSQL = sSQL & ", [MfgDate] = " & typConnection.dbcConnector.Date2SQL(.MfgDate)
        sSQL = sSQL & ", [GradeID] = " & .GradeID
        sSQL = sSQL & ", [BinLocationID] = " & .BinLocationID
				sSQL = sSQL & ", [QtyBackOrder] = " & .QtyBackOrder
				sSQL = sSQL & ", [QtyConfirmed] = " & .QtyConfirmed
				sSQL = sSQL & ", [SOHQtyConfirmed] = " & .SOHQtyConfirmed
				sSQL = sSQL & ", [UnitCost] = " & .UnitCost
				sSQL = sSQL & ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
				sSQL = sSQL & ", [ScannedFlag] = " & .ScannedFlag
				sSQL = sSQL & ", [PDAQtyReceived] = " & .PDAQtyReceived
				sSQL = sSQL & ", [PackageID] = " & .PackageID
				sSQL = sSQL & ", [IncludeSlipSheet] = " & .IncludeSlipSheet
				sSQL = sSQL & " WHERE "
				sSQL = sSQL & " [ID] "
				sSQL = sSQL & " = "
				' The ID is appended as a bare number, so the key comparison is numeric.
				sSQL = sSQL & .ID

			End With

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL

	End Function

	''' <summary>
	''' Builds a single-row delete keyed on the object's ID; no other field is used.
	''' </summary>
	Public Shared Function GetSQL_Delete_StockOrderBatchDetail(typStockOrderBatchDetail As _
														 cls_StockOrderBatchDetail, _
															typConnection As clsConnectionVars _
														   ) As String
		Dim sSQL As String = ""

		Try

			sSQL = " DELETE [StockOrderBatchDetail] "
			sSQL = sSQL & " WHERE "
			sSQL = sSQL & " [ID] = "
			sSQL = sSQL & typStockOrderBatchDetail.ID

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL

  End Function


  ''' <summary>
  ''' Builds a delete of every batch row for one stock order. When bDoNotDelete is True, it returns
  ''' an empty string, so callers such as the rollback builder can append the result
  ''' unconditionally.
  ''' </summary>
  Public Shared Function GetSQL_DeleteStockOrderBatchDetails(lStockOrderID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bDoNotDelete As Boolean = False) As String
    Dim sSQL As String = ""
    Try
      If bDoNotDelete = False Then
        sSQL += " DELETE FROM [StockOrderBatchDetail] " & vbCrLf
        ' The trailing blank lines separate this statement from anything appended after it in the
        ' same batch.
        sSQL &= " WHERE	[StockOrderID] = " & lStockOrderID & vbCrLf & vbCrLf
      End If
    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function

#End Region

#Region " Get Standard SQL Functions "

	''' <summary>
	''' Selects the persisted columns plus localized GradeCode and BinLocationCode through
	''' GetSQL_MLField. The LEFT JOINs keep batch rows that have no grade, no bin or no translation.
	''' sCondition is appended verbatim, so it must bring its own leading space and keyword, e.g. "
	''' WHERE [StockOrderBatchDetail].[StockOrderID] = 12".
	''' </summary>
	Public Shared Function GetSQL_StockOrderBatchDetail(typConnection As clsConnectionVars, Optional sCondition As String = "") As String
		Dim sSQL As String = ""

		Try

			sSQL = " SELECT "
			sSQL = sSQL & "  [StockOrderBatchDetail].[ID] "
			sSQL = sSQL & ", [StockOrderBatchDetail].[StockOrderID] "
			sSQL = sSQL & ", [StockOrderBatchDetail].[StockOrderLineID] "
			sSQL = sSQL & ", [StockOrderBatchDetail].[QtyOrdered] "
      sSQL = sSQL & ", [StockOrderBatchDetail].[SOHQtyOrdered] "
			sSQL = sSQL & ", [StockOrderBatchDetail].[QtyReceived] "
			sSQL = sSQL & ", [StockOrderBatchDetail].[SOHQtyReceived] "
			sSQL = sSQL & ", [StockOrderBatchDetail].[SerialBatch] "
			sSQL = sSQL & ", [StockOrderBatchDetail].[UseByDate] "
			sSQL = sSQL & ", [StockOrderBatchDetail].[MfgDate] "
			sSQL = sSQL & ", [StockOrderBatchDetail].[GradeID] "
			sSQL = sSQL & ", [StockOrderBatchDetail].[BinLocationID] "
			sSQL = sSQL & ", [StockOrderBatchDetail].[QtyBackOrder] "
			sSQL = sSQL & ", [StockOrderBatchDetail].[QtyConfirmed] "
			sSQL = sSQL & ", [StockOrderBatchDetail].[SOHQtyConfirmed] "
			sSQL = sSQL & ", [StockOrderBatchDetail].[UnitCost] "
			sSQL = sSQL & ", [StockOrderBatchDetail].[Notes] "
			sSQL = sSQL & ", [StockOrderBatchDetail].[ScannedFlag] "
			sSQL = sSQL & ", [StockOrderBatchDetail].[PDAQtyReceived] "
			sSQL = sSQL & ", [StockOrderBatchDetail].[PackageID] "
			sSQL = sSQL & ", [StockOrderBatchDetail].[IncludeSlipSheet] "
			sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "GradeParam", "GradeParam_ML", "GradeCode")
			sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "WMS_BinLocation", "WMS_BinLocation_ML", "BinLocationCode")
			sSQL = sSQL & " FROM [StockOrderBatchDetail] "
      ' The GradeParam and GradeParam_ML aliases are the names GetSQL_MLField is given for the
      ' grade code, so the aliases and those arguments must change together.
      sSQL = sSQL & " LEFT JOIN [Param] AS [GradeParam] ON [GradeParam].[ID] = [StockOrderBatchDetail].[GradeID] "
			sSQL = sSQL & " LEFT JOIN [Param_ML] AS [GradeParam_ML] ON ([GradeParam_ML].[ParamID] = "
			' The language filter sits in the ON clause rather than a WHERE, which keeps the outer
			' join. In a WHERE it would drop rows lacking a translation in the current language.
			sSQL = sSQL & " [GradeParam].[ID] AND [GradeParam_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & ") "
			sSQL = sSQL & " LEFT JOIN WMS_BinLocation ON WMS_BinLocation.ID = StockOrderBatchDetail.BinLocationID "
			sSQL = sSQL & " LEFT JOIN WMS_BinLocation_ML ON WMS_BinLocation_ML.WMS_BinLocationID = WMS_BinLocation.ID "
			' The bin-location join repeats the grade pattern with the current language from the
			' connection's handler.
			sSQL = sSQL & " AND WMS_BinLocation_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID

			sSQL = sSQL & sCondition

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL

  End Function

  ''' <summary>
  ''' Unless bWasException is True, subtracts each batch key's summed SOHQtyOrdered from OnOrderQty
  ''' in WMS_ProdWHBatch, then appends the delete of the order's batch rows. For example, two detail
  ''' rows for the same principal, warehouse, product, batch, grade and dates with SOHQtyOrdered 4
  ''' and 6 are grouped to 10, so an OnOrderQty of 25 becomes 15. The delete is still appended when
  ''' bWasException is True, unless bDoNotDelete suppresses it.
  ''' </summary>
  Public Shared Function GetSQL_RollbackStockOrderBatchDetails(lStockOrderID As Long, bDoNotDelete As Boolean, ByVal typConnection As clsConnectionVars, Optional bWasException As Boolean = False) As String
    Dim sSQL As String = ""
    Try
      If bWasException = False Then 'if this is false we actually want to move stuff on order
        sSQL += " UPDATE " & vbCrLf
        sSQL &= " 	[WMS_ProdWHBatch] " & vbCrLf
        sSQL &= " SET " & vbCrLf
        sSQL &= " 	[OnOrderQty] = [OnOrderQty] - [StockOrderBatches].[SOHQtyOrdered] " & vbCrLf
        sSQL &= " FROM" & vbCrLf
        sSQL &= " 	(" & vbCrLf
        ' Summing per key before the join gives each WMS_ProdWHBatch row a single matching row. An
        ' UPDATE...FROM with several matching rows per target applies only one of them.
        sSQL &= "       SELECT " &
                      " 		   SUM(StockOrderBatchDetail.SOHQtyOrdered) AS SOHQtyOrdered " &
                      "        , [StockOrder].PrincipalID " & vbCrLf &
                      "        , StockOrder.WarehouseID " & vbCrLf &
                      "        , StockOrderLine.ProductID " & vbCrLf &
                      "        , StockOrderBatchDetail.SerialBatch " & vbCrLf &
                      "        , StockOrderBatchDetail.GradeID " & vbCrLf &
                      "        , StockOrderBatchDetail.UseByDate " & vbCrLf &
                      "        , StockOrderBatchDetail.MfgDate " & vbCrLf &
                      " 		FROM " & vbCrLf &
                      "           [StockOrderBatchDetail] " &
                      "       INNER JOIN [StockOrderLine] ON StockOrderLine.ID = StockOrderBatchDetail.StockOrderLineID " & vbCrLf &
                      "       INNER JOIN StockOrder ON [StockOrder].ID = [StockOrderLine].[StockOrderID] " & vbCrLf
        sSQL &= "       WHERE [StockOrder].[ID] = " & lStockOrderID & vbCrLf
        ' Orders whose StatusID equals the parameter looked up for STOCK_ORDER_STATUS with 5 are
        ' excluded, so their batch rows leave OnOrderQty untouched. They are still deleted by the
        ' appended statement.
        sSQL &= "       AND StockOrder.StatusID <> " & clsParamVar.GetID(typConnection, "STOCK_ORDER_STATUS", 5, ManageParameters.ReturnTypes.NumField1, False)
        sSQL &= "       GROUP BY StockOrder.PrincipalID, StockOrder.WarehouseID, StockOrderLine.ProductID, StockOrderBatchDetail.SerialBatch," &
                "       StockOrderBatchDetail.GradeID, StockOrderBatchDetail.UseByDate, StockOrderBatchDetail.MfgDate "
        sSQL &= " 	) AS StockOrderBatches" & vbCrLf
        sSQL &= " 	INNER JOIN" & vbCrLf
        sSQL &= " 	[WMS_ProdWHBatch] " & vbCrLf
        sSQL &= " 	ON " & vbCrLf
        sSQL &= " 	(" & vbCrLf
        sSQL &= " 		[StockOrderBatches].[PrincipalID] = [WMS_ProdWHBatch].[PrincipalID] " & vbCrLf
        sSQL &= " 		AND" & vbCrLf
        sSQL &= " 		[StockOrderBatches].[WarehouseID] = [WMS_ProdWHBatch].[WarehouseID] " & vbCrLf
        sSQL &= " 		AND" & vbCrLf
        sSQL &= " 		[StockOrderBatches].[ProductID] = [WMS_ProdWHBatch].[ProductID] " & vbCrLf
        sSQL &= " 		AND" & vbCrLf
        ' The detail column SerialBatch matches the batch table's Serial_Batch; the two names
        ' differ.
        sSQL &= " 		[StockOrderBatches].[SerialBatch] = [WMS_ProdWHBatch].[Serial_Batch] " & vbCrLf
        sSQL &= " 		AND" & vbCrLf
        sSQL &= "       [StockOrderBatches].[GradeID] = [WMS_ProdWHBatch].[GradeID] " & vbCrLf
        sSQL &= " 		AND" & vbCrLf
        ' ISNULL maps a null date on both sides to the same literal, so null matches null. A plain
        ' equality would be unknown for two nulls and would skip the update.
        sSQL &= " 		ISNULL([StockOrderBatches].[UseByDate],'19000101') = ISNULL([WMS_ProdWHBatch].[UseByDate],'19000101') "
        sSQL &= " 		AND " & vbCrLf
        sSQL &= " 		ISNULL([StockOrderBatches].[MfgDate],'19000101') = ISNULL([WMS_ProdWHBatch].[MfgDate],'19000101') "
        sSQL &= " 	)" & vbCrLf
      End If
      ' The delete comes after the update because the update's subquery reads the detail rows; the
      ' other order would leave nothing to subtract.
      sSQL &= GetSQL_DeleteStockOrderBatchDetails(lStockOrderID, typConnection, bDoNotDelete)
    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function
#End Region

#Region " Get DataView "

  ''' <summary>
  ''' Takes its query text from the grid definition named sGridName and fills in the %LangID% and
  ''' %StockOrderID% placeholders. On an empty result or an error it returns the initial DataView,
  ''' which has no table, and Populate reports such a view as an error.
  ''' </summary>
  Public Shared Function GetStockorderBatchDetails(lStockOrderID As Long, typConnection As clsConnectionVars, Optional sGridName As String = "grdStockOrderBatches") As DataView
    Dim dtvLines As New DataView
    Dim sSQL As String = ""
    Try

      sSQL = clsGridInfo.GetSQLStatement(" WHERE Name = " & typConnection.dbcConnector.Str2SQL(sGridName), typConnection).SQL_Statement
      ' The language here comes from sysInfo.CurrentLanguageID, not from the connection handler's
      ' language used in GetSQL_StockOrderBatchDetail.
      sSQL = sSQL.Replace("%LangID%", CStr(sysInfo.CurrentLanguageID))
      sSQL = sSQL.Replace("%StockOrderID%", CStr(lStockOrderID))

      Dim dstPick As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
      If typConnection.dbcConnector.DatasetIsEmpty(dstPick) = TriState.True Then
        'Handle if the Dataset is Empty
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
      Else
        'Set Default control values
        gcmlFunction.SetDefault(dstPick, "")
        ' Only the first table of the dataset is exposed.
        dtvLines = New DataView(dstPick.Tables(0))

      End If

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return dtvLines

  End Function

#End Region

#Region " Common functions "

  ''' <summary>
  ''' Saves all batch rows of line iLineCounter within the caller's open transaction and returns
  ''' True when every step succeeded. A line with no batch rows returns True at once. Each batch's
  ''' received and ordered quantities are converted to stock-on-hand units through the line's
  ''' ProductUOMID, written back onto the batch object, stamped with the order and line IDs, and
  ''' inserted. The loop stops at the first failed statement.
  ''' </summary>
  Public Shared Function SaveStockOrderBatchDetails(ByVal typStockOrder As cls_StockOrder, ByVal iLineCounter As Integer,
                                                    ByVal typConnection As clsConnectionVars, ByVal bEditingReceipted As Boolean) As Boolean
    Dim sSQL As String = ""
    Dim bOK As Boolean
    Try
      Dim typProductLine As cls_StockOrderLine = typStockOrder.StockOrderLines(iLineCounter)
      Dim dWOLineQtySOHReceived As Decimal
      Dim dWOLineQtyReceived As Decimal
      Dim dWOLineQtySoHOrdered As Decimal
      Dim dWOLineQtyOrdered As Decimal
      Dim lBinLocationID As Integer
      Dim lPrincipalID As Long = typStockOrder.PrincipalID
      Dim lProductID As Long = typProductLine.ProductID
      Dim lWarehouseID As Long = typStockOrder.WarehouseID
      If typProductLine.BatchDetailLines.Count = 0 Then
        'no batches to save for this line
        Return True
      End If
      Dim lstTransactions(typProductLine.BatchDetailLines.Count - 1) As cls_WMS_StockTransaction

      For Each BatchLine As cls_StockOrderBatchDetail In typProductLine.BatchDetailLines
        lBinLocationID = BatchLine.BinLocationID
        dWOLineQtyReceived = BatchLine.QtyReceived
        ' The stock-on-hand quantities are recomputed on every save, so any SOH values loaded
        ' earlier are overwritten.
        dWOLineQtySOHReceived = clsUnitOfMeasure.GetStockOnHandUOMQty(typProductLine.ProductUOMID, dWOLineQtyReceived, typConnection)
        dWOLineQtyOrdered = BatchLine.QtyOrdered
        dWOLineQtySoHOrdered = clsUnitOfMeasure.GetStockOnHandUOMQty(typProductLine.ProductUOMID, dWOLineQtyOrdered, typConnection)
        ' The write-back changes the caller's batch objects, so CreateTransactions and
        ' PopulateTransaction later read these refreshed SOH quantities.
        BatchLine.SOHQtyReceived = dWOLineQtySOHReceived
        BatchLine.SOHQtyOrdered = dWOLineQtySoHOrdered
        BatchLine.StockOrderID = typStockOrder.ID
        BatchLine.StockOrderLineID = typProductLine.ID
        sSQL = GetSQL_Insert_StockOrderBatchDetail(BatchLine, typConnection) & vbNewLine

        bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
        If bOK = False Then
          Exit For
        End If
        ' On-order quantity is raised only for ordinary orders, meaning neither a receipt nor a
        ' stock return. It is raised only when the product's traceability rule is traceable or the
        ' batch has a grade above 0. Because Or does not short-circuit, the traceability lookup
        ' runs even when GradeID is above 0.
        If typStockOrder._IsReceipt = False And typStockOrder.IsStockReturn = YesNoType.No Then
          If clsProductTraceability.GetProductTraceabilityRule(typProductLine._TraceabilityID, typConnection).IsTraceable Or BatchLine.GradeID > 0 Then
            sSQL = clsProductWarehouseBatch.GetSQL_Update_OnOrderField(typStockOrder.PrincipalID, typStockOrder.WarehouseID, typProductLine.ProductID, BatchLine.SerialBatch,
                               BatchLine.GradeID, BatchLine.UseByDate, BatchLine.MfgDate, BatchLine.SOHQtyOrdered, typConnection, True) & vbNewLine
            bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            If Not bOK Then
              Exit For
            End If
          End If
        End If
      Next
        'only award costs when a stock order is fully confirmed from stock on po
        'do not reaward costs when a stocreceipt is edited
      If (typStockOrder._IsReceipt Or (bEditingReceipted And typStockOrder._ReceiptDetailsChanged)) AndAlso bOK Then
        bOK = CreateTransactions(typStockOrder, iLineCounter, bEditingReceipted, typConnection)
      End If
      typProductLine = Nothing
      Return bOK

    Catch ex As Exception
      ' An exception returns False; rolling back the surrounding transaction is left to the
      ' caller.
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name(), ex, MsgBoxStyle.Critical)
      Return False
    End Try

  End Function

  ''' <summary>
  ''' Builds stock transactions for the batch rows of one line, inserts them and updates bin stock
  ''' levels. If cost display is on, it then saves a new product cost for any line whose unit cost
  ''' differs from the current one. When editing a receipted order, each batch is compared with its
  ''' _OrigBatchLine so that only the difference is posted.
  ''' </summary>
  Public Shared Function CreateTransactions(ByVal typStockOrder As cls_StockOrder, ByVal iProductLine As Integer, bEditingReceipted As Boolean,
  ByVal typConnection As clsConnectionVars) As Boolean
    Dim bOK As Boolean = True
    Try
      Dim lstTransactions As New List(Of cls_WMS_StockTransaction)

      Dim lastTrans As cls_WMS_StockTransaction

      Dim typProductLine As cls_StockOrderLine = typStockOrder.StockOrderLines(iProductLine)
      Dim sSQL As String = ""
      Dim defaultValue As New clsDefaultValueVar(typConnection, "WMS_GEN_DEFAULTS")
      Dim bNegativeAllowed As Boolean
      ' ALLOW_NEGATIVE counts as on only when its value equals the ID of the Yes row; anything else,
      ' including a missing default, turns it off.
      If Val(defaultValue.GetValue("ALLOW_NEGATIVE", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ManageParameters.ReturnTypes.ID) Then
        bNegativeAllowed = True
      Else
        bNegativeAllowed = False
      End If
      ' Cost updates further down run only when the SHOW_COST_PRICE client preference is Yes.
      Dim bShowCosts As Boolean = (clsClientPreferences.GetClientPrefDefaultID("SHOW_COST_PRICE", typConnection) = clsYesNoVar.Yes(typConnection))
      Dim typProductCost As Pricing.cls_ProductCost
      For i = 0 To typStockOrder.StockOrderLines(iProductLine).BatchDetailLines.Count - 1 Step 1
        Dim BatchLine As cls_StockOrderBatchDetail = typStockOrder.StockOrderLines(iProductLine).BatchDetailLines(i)
        ' In edit mode, a batch with no original gets a full transaction. A change to bin, grade,
        ' dates or batch reverses the original and, if QtyReceived is above 0, posts the new row.
        ' A quantity-only change posts just the difference, and an unchanged batch posts nothing.
        If bEditingReceipted Then
          If BatchLine._OrigBatchLine Is Nothing Then
            'a new line wassadded
            lastTrans = PopulateTransaction(typStockOrder, iProductLine, i, False, typConnection)
            lstTransactions.Add(lastTrans)
          Else
            'has anything changed
            If Not (BatchLine.BinLocationID = BatchLine._OrigBatchLine.BinLocationID And
                BatchLine.GradeID = BatchLine._OrigBatchLine.GradeID And
                BatchLine.MfgDate = BatchLine._OrigBatchLine.MfgDate And
                BatchLine.UseByDate = BatchLine._OrigBatchLine.UseByDate And
                BatchLine.SerialBatch = BatchLine._OrigBatchLine.SerialBatch) Then
              'something changed so reverse old line and add new line 
              lastTrans = PopulateTransaction(typStockOrder, iProductLine, i, True, typConnection)
              lstTransactions.Add(lastTrans)
              If BatchLine.QtyReceived > 0 Then
                lastTrans = PopulateTransaction(typStockOrder, iProductLine, i, False, typConnection)
                lstTransactions.Add(lastTrans)
              End If
            ElseIf CDec(BatchLine._OrigQtyReceived) <> BatchLine.QtyReceived Then
              'line is unchanged except for the Qty received we jsut need to add/remove the qty
              lastTrans = PopulateTransaction(typStockOrder, iProductLine, i, False, typConnection)
              ' The delta is computed in both units. For example, an original SOHQtyReceived of 10
              ' edited to 7 gives Qty -3, and the line-unit quantities give TransactionQty the
              ' same way.
              lastTrans.Qty = BatchLine.SOHQtyReceived - BatchLine._OrigBatchLine.SOHQtyReceived
              lastTrans.TransactionQty = BatchLine.QtyReceived - BatchLine._OrigBatchLine.QtyReceived
              lstTransactions.Add(lastTrans)
            End If
          End If
        Else
          ' Outside edit mode, every batch with a non-zero received quantity posts one
          ' transaction, and negative quantities pass through unchanged.
          If BatchLine.QtyReceived <> 0 Then
            lastTrans = PopulateTransaction(typStockOrder, iProductLine, i, False, typConnection)
            lstTransactions.Add(lastTrans)
          End If
        End If
        BatchLine = Nothing
      Next
      ' Stock levels are updated only after the transactions insert, and the negative-stock
      ' setting read above is passed along.
      If lstTransactions.Count > 0 Then
        bOK = clsStockTransaction.InsertStockTransactions(lstTransactions, typConnection)
        If bOK Then bOK = clsProductWarehouseBatchBin.UpdateStockLevels(lstTransactions, typConnection, bNegativeAllowed, False)
      End If

      If bOK And bShowCosts Then
        'update product cost on change
        For Each typProductLine In typStockOrder.StockOrderLines
          If typProductLine.QtyReceived <> 0 Then
            typProductCost = Pricing.clsProductCost.GetProductCost(typStockOrder.ReceiptDate, typProductLine.ProductID,
              typConnection.chlHandler, typConnection.prmParameters)
            ' A new cost effective on the receipt date is saved only when the line's UnitCost
            ' differs from the cost GetProductCost returns for that date.
            If typProductCost.CostPrice <> typProductLine.UnitCost Then
              typProductCost.ProductID = typProductLine.ProductID
              typProductCost.EffectiveDate = typStockOrder.ReceiptDate
              typProductCost.CostPrice = typProductLine.UnitCost
              sSQL = Pricing.clsProductCost.GetSQL_SaveProductCost(typProductCost, typConnection.chlHandler, typConnection.prmParameters)
              bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
              If Not bOK Then
                ' A failed cost write returns False at once, leaving any remaining lines
                ' unchecked.
                Return False
              End If
            End If
          End If
        Next
      End If
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      Return False
    End Try
    Return bOK
  End Function


  ''' <summary>
  ''' Builds one stock transaction from a batch row, or from its _OrigBatchLine when bReverseOrig is
  ''' True, with both quantities negated for a reversal. For example, an original with
  ''' SOHQtyReceived 12 and QtyReceived 1 gives Qty -12 and TransactionQty -1. On an exception it
  ''' returns whatever fields were set before the failure.
  ''' </summary>
  Public Shared Function PopulateTransaction(ByVal typStockOrder As cls_StockOrder, ByVal iLineCounter As Integer, ByVal iBatchCounter As Integer, bReverseOrig As Boolean, ByVal typConnection As clsConnectionVars) As cls_WMS_StockTransaction
    Dim transaction As New cls_WMS_StockTransaction
    Try
      Dim typStockOrderBatch As cls_StockOrderBatchDetail 
      If bReverseOrig Then
        typStockOrderBatch = typStockOrder.StockOrderLines(iLineCounter).BatchDetailLines(iBatchCounter)._OrigBatchLine
      Else
        typStockOrderBatch = typStockOrder.StockOrderLines(iLineCounter).BatchDetailLines(iBatchCounter)
      End If
      Dim typStockOrderLine As cls_StockOrderLine = typStockOrder.StockOrderLines(iLineCounter)

      transaction.PrincipalID = typStockOrder.PrincipalID
      transaction.ProductID = typStockOrderLine.ProductID
      transaction.WarehouseID = typStockOrder.WarehouseID
      transaction.Serial_Batch = typStockOrderBatch.SerialBatch
      transaction.BinLocationID = typStockOrderBatch.BinLocationID
      transaction.GradeID = typStockOrderBatch.GradeID
      transaction.UseByDate = typStockOrderBatch.UseByDate
      transaction.MfgDate = typStockOrderBatch.MfgDate
      If bReverseOrig Then
        ' Qty is in stock-on-hand units, while TransactionQty below is in the line's units,
        ' identified by UOMID.
        transaction.Qty = typStockOrderBatch.SOHQtyReceived * -1
      Else
        transaction.Qty = typStockOrderBatch.SOHQtyReceived
      End If
      ' TransactionDate is the current clock time; DocumentDate carries the order's receipt date.
      transaction.TransactionDate = Now
      transaction.DocumentDate = typStockOrder.ReceiptDate
      transaction.ReferenceID = typStockOrder.ID
      ' The YesNoType is converted to Boolean here, so any non-zero underlying value is treated as
      ' a stock return.
      If typStockOrder.IsStockReturn Then
        transaction.TransactionType = StockTransType.STOCKRETURN
      Else
        transaction.TransactionType = StockTransType.STOCKRECEIPT
      End If
      transaction.UserID = typConnection.chlHandler.UserID
      transaction.UOMID = typStockOrderLine.ProductUOMID
      If bReverseOrig Then
        transaction.TransactionQty = typStockOrderBatch.QtyReceived * -1
      Else
        transaction.TransactionQty = typStockOrderBatch.QtyReceived
      End If
      transaction.PackageID = typStockOrderBatch.PackageID
      typStockOrderLine = Nothing

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return transaction
  End Function


#End Region

End Class
