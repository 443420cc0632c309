''' <summary>
''' Loads, saves and looks up the lines of a sales order template, held in the
''' SalesOrderLine_Template table. Reads go one of two ways. GetSQL_SalesOrderLine builds a joined
''' SELECT, GetSalesOrderLine runs it, and Populate_SalesOrderLine maps one row into a
''' cls_SalesOrderLine. GetSalesOrderLines instead fills an array from GetSalesOrderLinesDataset,
''' which runs a grid statement stored by name and converts its stock figures into each line's unit.
''' Saving deletes every stored line of the order, then inserts each kept in-memory line and writes
''' the new identity back onto it. The SQL builders report exceptions through the connection's
''' handler and return an EXEC LogCriticalError string instead of throwing.
''' </summary>
Public Class clsSalesOrderLine_Template
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' Copies row lRow of the first table into a new cls_SalesOrderLine. The object is always
    ''' returned, never Nothing. An empty dataset gives a default object. An error, or a conversion
    ''' that throws, gives an object filled up to the failing column. Columns without an IsDBNull or
    ''' Columns.Contains guard must be present and non-null, as GetSQL_SalesOrderLine supplies them.
    ''' </summary>
    Public Shared Function Populate_SalesOrderLine(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_SalesOrderLine
        Dim typSalesOrderLine As New cls_SalesOrderLine

        Try
            ' The connector answers False, True or Error. Only False and Error have a branch, so
            ' an empty result falls through and returns the blank object.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.False
                    ' lRow must be below the table's row count. An out-of-range index throws, and
                    ' the outer Catch reports it.
                    With dtsDataset.Tables(0).Rows(lRow)
                        typSalesOrderLine.ID = CLng(.Item("ID"))
                        typSalesOrderLine.SalesOrderID = CLng(.Item("SalesOrderID"))
                        ' ToString is used for text columns, so a DBNull value becomes an empty
                        ' string instead of throwing as CLng or CDbl would.
                        typSalesOrderLine.LineNumber = .Item("LineNumber").ToString
                        typSalesOrderLine.LineTypeID = CLng(.Item("LineTypeID"))
                        typSalesOrderLine.ProductID = CLng(.Item("ProductID"))
                        typSalesOrderLine.ProductUOMID = CLng(.Item("ProductUOMID"))
                        typSalesOrderLine.QtyOrdered = CDbl(.Item("QtyOrdered"))
                        typSalesOrderLine.SOHQtyOrdered = CDbl(.Item("SOHQtyOrdered"))
                        typSalesOrderLine.QtyShipped = CDbl(.Item("QtyShipped"))
                        typSalesOrderLine.SOHQtyShipped = CDbl(.Item("SOHQtyShipped"))
                        typSalesOrderLine.BackOrderQty = CDbl(.Item("BackOrderQty"))
                        typSalesOrderLine.LineCompleted = CInt(.Item("LineCompleted"))
                        typSalesOrderLine.UnitCost = CDbl(.Item("UnitCost"))
                        typSalesOrderLine.LocalUnitPrice = CDbl(.Item("LocalUnitPrice"))
                        typSalesOrderLine.TaxID = CLng(.Item("TaxID"))
                        typSalesOrderLine.ExciseID = CLng(.Item("ExciseID"))
                        typSalesOrderLine.ExciseUnit = CDbl(.Item("ExciseUnit"))
                        typSalesOrderLine.ExciseRate = CDbl(.Item("ExciseRate"))
                        typSalesOrderLine.TaxRate = CDbl(.Item("TaxRate"))
                        typSalesOrderLine.Tax = CDbl(.Item("Tax"))
                        typSalesOrderLine.LineExtension = CDbl(.Item("LineExtension"))
                        typSalesOrderLine.LocalLineExtension = CDbl(.Item("LocalLineExtension"))
                        typSalesOrderLine.LineTotal = CDbl(.Item("LineTotal"))
                        typSalesOrderLine.Comment = .Item("Comment").ToString
                        typSalesOrderLine.Tint = .Item("Tint").ToString
                        typSalesOrderLine.InvoiceLineID = CLng(.Item("InvoiceLineID"))
                        typSalesOrderLine.ConsolidPickingSlipID = CLng(.Item("ConsolidPickingSlipID"))
                        typSalesOrderLine.SOHQuantity = CDbl(.Item("SOHQuantity"))
                        typSalesOrderLine.DiscPercentage = CDbl(.Item("DiscPercentage"))
                        typSalesOrderLine.DiscountAmount = CDbl(.Item("DiscountAmount"))
                        typSalesOrderLine.UnitPrice = CDec(.Item("UnitPrice"))

                        ' A null despatch date leaves DespatchDate at whatever value the new
                        ' object started with.
                        If Not IsDBNull(.Item("DespatchDate")) Then
                            typSalesOrderLine.DespatchDate = CDate(.Item("DespatchDate"))
                        End If
                        typSalesOrderLine.ManualPrice = CInt(.Item("ManualPrice"))
                        typSalesOrderLine.CataloguePrice = CInt(.Item("CataloguePrice"))
                        typSalesOrderLine.ProductDesc = .Item("ProductDesc").ToString
                        typSalesOrderLine.PromotionPriceID = CLng(.Item("PromotionPriceID"))
                        typSalesOrderLine.KiloPriced = CInt(.Item("KiloPriced"))

                        ' OnCostFreight is read only if the query returned it, so column sets
                        ' without it still load.
                        If dtsDataset.Tables(0).Columns.Contains("OnCostFreight") Then
                            typSalesOrderLine.OnCostFreight = CDec(.Item("OnCostFreight"))
                        End If

                        ' This one check on TotalWeight also guards TotalVolume, so both must come
                        ' together or neither.
                        If dtsDataset.Tables(0).Columns.Contains("TotalWeight") Then
                            typSalesOrderLine.TotalWeight = CDec(.Item("TotalWeight"))
                            typSalesOrderLine.TotalVolume = CDec(.Item("TotalVolume"))
                        End If

                        ' These three columns have no guard, so any query fed to this method must
                        ' include them.
                        typSalesOrderLine.TotalWeightEntered = CDec(.Item("TotalWeightEntered"))
                        typSalesOrderLine.PricingEffectiveID = CLng(.Item("PricingEffectiveID"))
                        typSalesOrderLine.ManualCost = CInt(.Item("ManualCost"))

                        ' The _Orig fields keep the values as loaded. GetSQL_SalesOrderLine
                        ' aliases the same stored columns for them, so right after loading they
                        ' equal the current values, and later edits can be compared against them.
                        typSalesOrderLine._OrigQtyOrdered = CDbl(.Item("OrigQtyOrdered"))
                        If Not IsDBNull(.Item("OrigDespatchDate")) Then
                            typSalesOrderLine._OrigDespatchDate = CDate(.Item("OrigDespatchDate"))
                        End If
                        typSalesOrderLine._OrigQtyShipped = CDbl(.Item("OrigQtyShipped"))
                        typSalesOrderLine._OrigProductID = CLng(.Item("OrigProductID"))
                        typSalesOrderLine._OrigUnitPrice = CDbl(.Item("OrigUnitPrice"))
                        typSalesOrderLine._OrigManualPrice = CInt(.Item("OrigManualPrice"))
                        typSalesOrderLine._OrigProductUOMID = CLng(.Item("OrigProductUOMID"))
                        typSalesOrderLine._OrigDiscPercentage = CDbl(.Item("OrigDiscPercentage"))
                        typSalesOrderLine._ProductCode = .Item("ProductCode").ToString
                        ' _ProductDesc reads the same ProductDesc column already copied into
                        ' ProductDesc above.
                        typSalesOrderLine._ProductDesc = .Item("ProductDesc").ToString
                        typSalesOrderLine._ProductUOMCode = .Item("ProductUOMCode").ToString
                        If Not IsDBNull(.Item("TraceabilityID")) Then
                            typSalesOrderLine._TraceabilityID = CLng(.Item("TraceabilityID"))
                        End If
                        If Not IsDBNull(.Item("PackSize")) Then
                            typSalesOrderLine._PackSize = CDbl(.Item("PackSize"))
                        End If
                        typSalesOrderLine._TaxCode = .Item("TaxCode").ToString
                        If Not IsDBNull(.Item("ProductGroupID")) Then
                            typSalesOrderLine._ProductGroupID = CLng(.Item("ProductGroupID"))
                        End If
                        typSalesOrderLine._ExciseCode = .Item("ExciseCode").ToString
                        ' Val on the text form turns null or non-numeric input into 0 instead of
                        ' throwing. GetSQL_SalesOrderLine always returns 0 here because of its
                        ' CAST.
                        typSalesOrderLine._ProdWHBatchBinID = Val(.Item("ProdWHBatchBinID").ToString)
                        typSalesOrderLine._BinLocationID = Val(.Item("BinLocationID").ToString)
                        If Not IsDBNull(.Item("UOMConvQty")) Then
                            typSalesOrderLine._UOMConvQty = CDec(.Item("UOMConvQty"))
                        End If
                        ' A null NonInventoryItem goes through Val as 0, so the line gets the
                        ' YesNoType member whose value is 0.
                        typSalesOrderLine._NonInventory = CType(Val(.Item("NonInventoryItem").ToString), DBConnector.YesNoType)
                        ' _OrigLineID takes the stored ID. SaveSalesOrderLines later replaces ID
                        ' with the new identity but leaves this field alone, so the ID the line
                        ' was loaded with is kept.
                        typSalesOrderLine._OrigLineID = CLng(.Item("ID"))
                    End With
                ' On Error the exception held by the connector is reported. The object returned is
                ' still the blank one.
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Callers cannot tell from the result alone whether loading failed, because a blank object
        ' also comes back on an empty result or an error.
        Return typSalesOrderLine
    End Function

    ''' <summary>
    ''' Saves every line of the order by deleting all stored lines for its ID and inserting each
    ''' line that is not deleted. Returns True only if the delete and every insert succeed.
    ''' Processing stops at the first failed statement, so later lines are not inserted.
    ''' </summary>
    Public Shared Function SaveSalesOrderLines(ByVal typSalesOrder As cls_SalesOrder, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean
        Dim sSQL As String
        Dim lLineCount As Integer

        Try
            'clear all lines on order
            sSQL = ""
            ' The delete is keyed on the order's ID, so the order must already have its database
            ' ID before lines are saved.
            sSQL = GetSQL_Delete_SalesOrderLines_SalesOrderID(typSalesOrder.ID, typConnection)
            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' GoTo leaves the Try and goes straight to the label, returning False without a report
            ' from this method.
            If Not bResult Then GoTo Error_Handler
            'now add back in the lines
            For lLineCount = 0 To typSalesOrder.SalesOrderLines.Length - 1
                With typSalesOrder.SalesOrderLines(lLineCount)
                    ' A line with no product is marked deleted and skipped. The flag stays set on
                    ' the in-memory object.
                    If .ProductID = 0 Then ._IsDeleted = True

                    If ._IsDeleted = False Then
                        .SalesOrderID = typSalesOrder.ID
                        ' Quantities are converted to stock units with the line's conversion
                        ' quantity. For example, 3 ordered with _UOMConvQty 12 gives SOHQtyOrdered
                        ' 36.
                        .SOHQtyOrdered = .QtyOrdered * CDbl(._UOMConvQty)
                        .SOHQtyShipped = .QtyShipped * CDbl(._UOMConvQty)

                        ' A credit note uses only the shipped quantity. Otherwise the larger of
                        ' ordered and shipped is used. For example, ordered 5, shipped 2 and
                        ' conversion 12 give 60, and so do ordered 2 and shipped 5. Equal values
                        ' take the shipped branch, which gives the same figure.
                        If typSalesOrder.IsCreditNote = DBConnector.YesNoType.Yes Then
                            .SOHQuantity = .QtyShipped * CDbl(._UOMConvQty)
                        Else
                            If .QtyOrdered > .QtyShipped Then
                                .SOHQuantity = .QtyOrdered * CDbl(._UOMConvQty)
                            Else
                                .SOHQuantity = .QtyShipped * CDbl(._UOMConvQty)
                            End If
                        End If
                        ' The SOH fields are recomputed just above so that the INSERT writes the
                        ' converted figures.
                        sSQL = GetSQL_Insert_SalesOrderLine(typSalesOrder.SalesOrderLines(lLineCount), typConnection)
                        bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                        If Not bResult Then GoTo Error_Handler
                        ' Identity is read right after this line's insert and before the next
                        ' statement runs, so each line object gets its own new ID.
                        .ID = typConnection.dbcConnector.Identity
                    End If
                End With
            Next
        Catch ex As Exception
            ' Any exception, such as a Nothing line array, is reported and turns the result into
            ' False.
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bResult = False
        End Try

' This label is reached both by falling through and by GoTo. On the normal path bResult holds the
' outcome of the last statement run.
Error_Handler:
        SaveSalesOrderLines = bResult
    End Function

    ''' <summary>
    ''' Builds an INSERT for one line. The column list and the VALUES list are parallel, 41 entries
    ''' each, so adding or moving a column means editing both at the same position. ID is not
    ''' listed, so the database assigns it. LocalUnitPrice and LocalLineExtension are not stored at
    ''' all.
    ''' </summary>
    Public Shared Function GetSQL_Insert_SalesOrderLine(ByVal typSalesOrderLine As cls_SalesOrderLine, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Dim typTemp As cls_SalesOrderLine
        Try
            typTemp = typSalesOrderLine
            sSQL = " INSERT INTO [SalesOrderLine_Template] "
            sSQL += " ( "
            sSQL += "  [SalesOrderID] "
            sSQL += ", [LineNumber] "
            sSQL += ", [LineTypeID] "
            sSQL += ", [ProductID] "
            sSQL += ", [ProductUOMID] "
            sSQL += ", [QtyOrdered] "
            sSQL += ", [SOHQtyOrdered] "
            sSQL += ", [QtyShipped] "
            sSQL += ", [SOHQtyShipped] "
            sSQL += ", [BackOrderQty] "
            sSQL += ", [LineCompleted] "
            sSQL += ", [UnitCost] "
            sSQL += ", [TaxID] "
            sSQL += ", [ExciseID] "
            sSQL += ", [ExciseUnit] "
            sSQL += ", [ExciseRate] "
            sSQL += ", [TaxRate] "
            sSQL += ", [Tax] "
            sSQL += ", [LineTotal] "
            sSQL += ", [LineExtension] "
            sSQL += ", [Comment] "
            sSQL += ", [Tint] "
            sSQL += ", [InvoiceLineID] "
            sSQL += ", [ConsolidPickingSlipID] "
            sSQL += ", [SOHQuantity] "
            sSQL += ", [DiscPercentage] "
            sSQL += ", [DiscountAmount] "
            sSQL += ", [UnitPrice] "
            sSQL += ", [DespatchDate] "
            sSQL += ", [ManualPrice] "
            sSQL += ", [CataloguePrice] "
            sSQL += ", [UnitPriceInclTax] "
            sSQL += ", [ProductDesc] "
            sSQL += ", [PromotionPriceID] "
            sSQL += ", [KiloPriced] "
            sSQL += ", [TotalWeightEntered] "
            sSQL += ", [PricingEffectiveID] "
            sSQL += ", [OnCostFreight] "
            sSQL += ", [TotalWeight] "
            sSQL += ", [TotalVolume] "
            sSQL += ", [ManualCost] "
            sSQL += " ) "
            sSQL += " VALUES "
            sSQL += " ( "
            sSQL += "  " & typTemp.SalesOrderID
            ' Text values go through Str2SQL and dates through Date2SQL. Numbers are appended
            ' through the language's implicit string conversion.
            sSQL += ", " & typConnection.dbcConnector.Str2SQL(typTemp.LineNumber)
            sSQL += ", " & typTemp.LineTypeID
            sSQL += ", " & typTemp.ProductID
            sSQL += ", " & typTemp.ProductUOMID
            sSQL += ", " & typTemp.QtyOrdered
            sSQL += ", " & typTemp.SOHQtyOrdered
            sSQL += ", " & typTemp.QtyShipped
            sSQL += ", " & typTemp.SOHQtyShipped
            sSQL += ", " & typTemp.BackOrderQty
            sSQL += ", " & typTemp.LineCompleted
            sSQL += ", " & typTemp.UnitCost
            sSQL += ", " & typTemp.TaxID
            sSQL += ", " & typTemp.ExciseID
            sSQL += ", " & typTemp.ExciseUnit
            sSQL += ", " & typTemp.ExciseRate
            sSQL += ", " & typTemp.TaxRate
            sSQL += ", " & typTemp.Tax
            sSQL += ", " & typTemp.LineTotal
            sSQL += ", " & typTemp.LineExtension
            sSQL += ", " & typConnection.dbcConnector.Str2SQL(typTemp.Comment)
            sSQL += ", " & typConnection.dbcConnector.Str2SQL(typTemp.Tint)
            sSQL += ", " & typTemp.InvoiceLineID
            sSQL += ", " & typTemp.ConsolidPickingSlipID
            sSQL += ", " & typTemp.SOHQuantity
            sSQL += ", " & typTemp.DiscPercentage
            sSQL += ", " & typTemp.DiscountAmount
            sSQL += ", " & typTemp.UnitPrice
            ' A line loaded with a null despatch date writes the value the property held by
            ' default, because Populate_SalesOrderLine left it unset.
            sSQL += ", " & typConnection.dbcConnector.Date2SQL(typTemp.DespatchDate)
            sSQL += ", " & typTemp.ManualPrice
            sSQL += ", " & typTemp.CataloguePrice
            ' The stored UnitPriceInclTax comes from the object. When reading,
            ' GetSQL_SalesOrderLine does not return this stored column but recalculates it.
            sSQL += ", " & typTemp.UnitPriceInclTax
            sSQL += ", " & typConnection.dbcConnector.Str2SQL(typTemp.ProductDesc)
            sSQL += ", " & typTemp.PromotionPriceID
            sSQL += ", " & typTemp.KiloPriced
            sSQL += ", " & typTemp.TotalWeightEntered
            sSQL += ", " & typTemp.PricingEffectiveID
            sSQL += ", " & typTemp.OnCostFreight
            sSQL += ", " & typTemp.TotalWeight
            sSQL += ", " & typTemp.TotalVolume
            sSQL += ", " & typTemp.ManualCost
            sSQL += " ) "
            typTemp = Nothing
        Catch ex As Exception
            ' On failure the caller gets an EXEC of LogCriticalError with this method's name
            ' instead of an INSERT, so running the result calls that procedure and inserts
            ' nothing.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetSQL_Insert_SalesOrderLine = sSQL
    End Function

    ''' <summary>
    ''' Builds an UPDATE for the row whose ID equals the line's ID, setting the same 41 columns as
    ''' the INSERT. An ID with no matching row updates nothing. Because each value sits next to its
    ''' column name, the order of the pairs does not matter here.
    ''' </summary>
    Public Shared Function GetSQL_Update_SalesOrderLine(ByVal typSalesOrderLine As cls_SalesOrderLine, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Dim typTemp As cls_SalesOrderLine
        Try
            typTemp = typSalesOrderLine
            sSQL = " UPDATE [SalesOrderLine_Template] "
            sSQL += " SET "
            sSQL += " [SalesOrderID] = " & typTemp.SalesOrderID
            sSQL += ", [LineNumber] = " & typConnection.dbcConnector.Str2SQL(typTemp.LineNumber)
            sSQL += ", [LineTypeID] = " & typTemp.LineTypeID
            sSQL += ", [ProductID] = " & typTemp.ProductID
            sSQL += ", [ProductUOMID] = " & typTemp.ProductUOMID
            sSQL += ", [QtyOrdered] = " & typTemp.QtyOrdered
            sSQL += ", [SOHQtyOrdered] = " & typTemp.SOHQtyOrdered
            sSQL += ", [QtyShipped] = " & typTemp.QtyShipped
            sSQL += ", [SOHQtyShipped] = " & typTemp.SOHQtyShipped
            sSQL += ", [BackOrderQty] = " & typTemp.BackOrderQty
            sSQL += ", [LineCompleted] = " & typTemp.LineCompleted
            sSQL += ", [UnitCost] = " & typTemp.UnitCost
            sSQL += ", [TaxID] = " & typTemp.TaxID
            sSQL += ", [ExciseID] = " & typTemp.ExciseID
            sSQL += ", [ExciseUnit] = " & typTemp.ExciseUnit
            sSQL += ", [ExciseRate] = " & typTemp.ExciseRate
            sSQL += ", [TaxRate] = " & typTemp.TaxRate
            sSQL += ", [Tax] = " & typTemp.Tax
            sSQL += ", [LineExtension] = " & typTemp.LineExtension
            sSQL += ", [LineTotal] = " & typTemp.LineTotal
            sSQL += ", [Comment] = " & typConnection.dbcConnector.Str2SQL(typTemp.Comment)
            sSQL += ", [Tint] = " & typConnection.dbcConnector.Str2SQL(typTemp.Tint)
            sSQL += ", [InvoiceLineID] = " & typTemp.InvoiceLineID
            sSQL += ", [ConsolidPickingSlipID] = " & typTemp.ConsolidPickingSlipID
            sSQL += ", [SOHQuantity] = " & typTemp.SOHQuantity
            sSQL += ", [DiscPercentage] = " & typTemp.DiscPercentage
            sSQL += ", [DiscountAmount] = " & typTemp.DiscountAmount
            sSQL += ", [UnitPrice] = " & typTemp.UnitPrice
            sSQL += ", [DespatchDate] = " & typConnection.dbcConnector.Date2SQL(typTemp.DespatchDate)
            sSQL += ", [ManualPrice] = " & typTemp.ManualPrice
            sSQL += ", [CataloguePrice] = " & typTemp.CataloguePrice
            sSQL += ", [UnitPriceInclTax] = " & typTemp.UnitPriceInclTax
            sSQL += ", [ProductDesc] = " & typConnection.dbcConnector.Str2SQL(typTemp.ProductDesc)
            sSQL += ", [PromotionPriceID] = " & typTemp.PromotionPriceID
            sSQL += ", [KiloPriced] = " & typTemp.KiloPriced
            sSQL += ", [TotalWeightEntered] = " & typTemp.TotalWeightEntered
            sSQL += ", [PricingEffectiveID] = " & typTemp.PricingEffectiveID
            sSQL += ", [OnCostFreight] = " & typTemp.OnCostFreight
            sSQL += ", [TotalWeight] = " & typTemp.TotalWeight
            sSQL += ", [TotalVolume] = " & typTemp.TotalVolume
            sSQL += ", [ManualCost] = " & typTemp.ManualCost
            sSQL += " WHERE "
            sSQL += " [ID] "
            sSQL += " = "
            ' The WHERE needs the database ID, not the temporary grid ID set up by
            ' GetSalesOrderLinesDataset, or no row matches.
            sSQL += CStr(typTemp.ID)
            typTemp = Nothing
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetSQL_Update_SalesOrderLine = sSQL
    End Function

    ''' <summary>
    ''' Returns the text of a single-row DELETE keyed on the line ID. The caller must run it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_SalesOrderLine(ByVal lSalesOrderLineID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = "DELETE FROM SalesOrderLine_Template WHERE ID = " & lSalesOrderLineID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        GetSQL_Delete_SalesOrderLine = sSQL
    End Function

    ''' <summary>
    ''' Removes every line belonging to one order. SaveSalesOrderLines runs it first, before adding
    ''' the lines back.
    ''' </summary>
    Public Shared Function GetSQL_Delete_SalesOrderLines_SalesOrderID(ByVal lSalesOrderID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = "DELETE FROM SalesOrderLine_Template WHERE SalesOrderID = " & lSalesOrderID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        GetSQL_Delete_SalesOrderLines_SalesOrderID = sSQL
    End Function

    ''' <summary>
    ''' Builds the line SELECT with product, unit, tax, excise, stock and customer-product joins. It
    ''' is wrapped as a derived table aliased back to SalesOrderLine_Template, so sCondition can
    ''' refer to output columns such as ID without a table prefix. GetSalesOrderLine, for example,
    ''' passes " WHERE [ID] = 5". Columns fixed at 0 or '' keep the shape that
    ''' Populate_SalesOrderLine and its callers expect.
    ''' </summary>
    Public Shared Function GetSQL_SalesOrderLine(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "", Optional ByVal bInclProductImage As Boolean = False) As String
        Dim sSQL As String = ""

        Try
            ' The outer SELECT * FROM ( ... ) lets the appended condition use aliases and computed
            ' columns, which a WHERE inside the inner query could not reference.
            sSQL = " SELECT * FROM ("
            sSQL += " SELECT "
            sSQL += "  [SalesOrderLine_Template].[ID] "
            sSQL += ", [SalesOrderLine_Template].[SalesOrderID] "
            sSQL += ", [SalesOrderLine_Template].[LineNumber] "
            sSQL += ", [SalesOrderLine_Template].[LineTypeID] "
            sSQL += ", [SalesOrderLine_Template].[ProductID] "
            sSQL += ", [SalesOrderLine_Template].[ProductUOMID] "
            sSQL += ", [SalesOrderLine_Template].[QtyOrdered] "
            sSQL += ", [SalesOrderLine_Template].[SOHQtyOrdered] "
            sSQL += ", [SalesOrderLine_Template].[QtyShipped] "
            sSQL += ", [SalesOrderLine_Template].[SOHQtyShipped] "
            sSQL += ", [SalesOrderLine_Template].[BackOrderQty] "
            sSQL += ", [SalesOrderLine_Template].[LineCompleted] "
            sSQL += ", [SalesOrderLine_Template].[UnitCost] "
            ' LocalUnitPrice and LocalLineExtension come back as constant 0, and
            ' Populate_SalesOrderLine copies those zeros into the object.
            sSQL += ", 0 AS [LocalUnitPrice] "
            sSQL += ", [SalesOrderLine_Template].[TaxID] "
            sSQL += ", [SalesOrderLine_Template].[ExciseID] "
            sSQL += ", [SalesOrderLine_Template].[ExciseUnit] "
            sSQL += ", [SalesOrderLine_Template].[ExciseRate] "
            sSQL += ", [SalesOrderLine_Template].[TaxRate] "
            sSQL += ", [SalesOrderLine_Template].[Tax] "
            sSQL += ", [SalesOrderLine_Template].[LineTotal] "
            sSQL += ", [SalesOrderLine_Template].[LineExtension] "
            sSQL += ", 0 AS [LocalLineExtension] "
            sSQL += ", [SalesOrderLine_Template].[Comment] "
            sSQL += ", [SalesOrderLine_Template].[Tint] "
            sSQL += ", [SalesOrderLine_Template].[InvoiceLineID] "
            sSQL += ", [SalesOrderLine_Template].[ConsolidPickingSlipID] "
            sSQL += ", [SalesOrderLine_Template].[SOHQuantity] "
            sSQL += ", [SalesOrderLine_Template].[DiscPercentage] "
            sSQL += ", [SalesOrderLine_Template].[DiscountAmount] "
            sSQL += ", [SalesOrderLine_Template].[UnitPrice] "
            sSQL += ", [SalesOrderLine_Template].[DespatchDate] "
            sSQL += ", [SalesOrderLine_Template].[ManualPrice] "
            sSQL += ", [SalesOrderLine_Template].[CataloguePrice] "
            ' Placeholder columns with fixed values follow. WarehouseID is the only real value in
            ' this group, taken from the order template.
            sSQL += ", 0 AS VoucherID "
            sSQL += ", SalesOrder_Template.WarehouseID AS WarehouseID "
            sSQL += ", 0 AS ConsignmentID "
            sSQL += ", 0 AS OrigSalesOrderLineID "
            ' Sundry items keep the description typed on the line. Other products take the long
            ' description in the current language, falling back to the product's base description
            ' when no translation row is joined.
            sSQL += ", CASE WHEN Product.SundryItem = 1 THEN "
            sSQL += "       [SalesOrderLine_Template].[ProductDesc] "
            sSQL += "ELSE "
            sSQL += "       ISNULL(Product_ML.LongDescription, Product.LongDescription) "
            sSQL += " END AS ProductDesc "
            sSQL += ", [SalesOrderLine_Template].[ProductID] AS [OrigProductID] "
            sSQL += ", [SalesorderLine_Template].[PromotionPriceID] "
            sSQL += ", [SalesorderLine_Template].[UnitPriceDiscPerc] "
            sSQL += ", [SalesOrderLine_Template].[KiloPriced] "
            sSQL += ", [SalesOrderLine_Template].[TotalWeightEntered] "
            sSQL += ", [SalesOrderLine_Template].[PricingEffectiveID] "
            sSQL += ", [SalesOrderLine_Template].[OnCostFreight] "
            sSQL += ", [SalesOrderLine_Template].[TotalWeight] "
            sSQL += ", [SalesOrderLine_Template].[TotalVolume] "
            sSQL += ", [SalesOrderLine_Template].[SystemPrice] "
            sSQL += ", [SalesOrderLine_Template].[PromoDiscValue] "
            sSQL += ", [SalesOrderLine_Template].[ManualCost] "
            sSQL += ", '' as ColorRow "
            sSQL += ", 0 AS ProductCostProvisionalFlag "
            sSQL += ", 0 AS NonInventory "
            sSQL += ", 0 AS PurchaseOrderLineID "
            sSQL += ", '' AS PurchaseOrderNo "
            sSQL += ", [Product].[KiloPriced] as ProductKiloPriced "
            sSQL += ", [Product].[AlwaysPackaged] "
            sSQL += ", [Product].[PackSize] "
            sSQL += ", [Product].[NonInventoryItem] AS NonInventoryItem "
            sSQL += ", [Product].[ProductGroupID] "
            sSQL += ", [Product].[ProductStyleID] "
            ' The product image is added only on request. Populate_SalesOrderLine does not read
            ' it.
            If bInclProductImage = True Then
                sSQL += ", [Product].[ProductImage] "
            End If
            ' The table names passed to GetSQL_MLField must match the aliases given in the joins
            ' below, such as Product_ML and TaxParam_ML, or the generated expression refers to a
            ' table that is not in the query.
            sSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "Product", "Product_ML", "ProductCode")
            sSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "ProductUOMParam", "ProductUOMParam_ML", "ProductUOMCode")
            sSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "TaxParam", "TaxParam_ML", "TaxCode")
            sSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "Excise", "Excise_ML", "ExciseCode")
            sSQL += ", [Product].[TraceabilityID] "
            sSQL += ", ISNULL([Product].[SundryItem], 0) AS SundryItem "
            ' The conversion quantity comes from the alternative unit chosen on the line. It is
            ' null when no ProdAltUOM row joins, and Populate_SalesOrderLine then leaves
            ' _UOMConvQty unset.
            sSQL += ", [ProductUOM].[ConversionQty] AS UOMConvQty "
            'original details, used to work out delivery note qty
            sSQL += ", [SalesOrderLine_Template].[QtyOrdered] AS [OrigQtyOrdered] "
            sSQL += ", [SalesOrderLine_Template].[DespatchDate] AS [OrigDespatchDate] "
            sSQL += ", [SalesOrderLine_Template].[QtyShipped] AS [OrigQtyShipped] "
            sSQL += ", [SalesOrderLine_Template].[UnitPrice] AS [OrigUnitPrice] "
            sSQL += ", [SalesOrderLine_Template].[ManualPrice] AS [OrigManualPrice] "
            sSQL += ", [SalesOrderLine_Template].[ProductUOMID] AS [OrigProductUOMID] "
            sSQL += ", [SalesOrderLine_Template].[DiscPercentage] AS [OrigDiscPercentage] "
            ' Credit-note templates report an original SOH quantity of 0. All others report the
            ' stored SOHQuantity.
            sSQL += ", CASE WHEN SalesOrder_Template.IsCreditNote = 1 THEN " & vbNewLine
            sSQL += "       0 " & vbNewLine
            sSQL += "  ELSE " & vbNewLine
            sSQL += "       [SalesOrderLine_Template].[SOHQuantity]"
            sSQL += "  END AS [OrigSOHQuantity] "
            sSQL += ", WMS_ProdWH.BinLocationID "
            ' Available stock is on hand less committed, manufacturing committed and stocktake
            ' quantities. For example, 100 - 20 - 5 - 10 gives 65. It is null when no WMS_ProdWH
            ' row joins.
            sSQL += ", [WMS_ProdWH].[SOHQty] - [WMS_ProdWH].[CommittedQty] - [WMS_ProdWH].[MFGCommittedQty] - [WMS_ProdWH].[StocktakeQty] AS AvailQty"
            sSQL += ", [WMS_ProdWH].[SOHQty] AS StockSOHQty "
            sSQL += ", [WMS_ProdWH].[OnOrderQty] + [WMS_ProdWH].[MFGOnOrderQty] AS StockOnOrderQty "
            sSQL += ", [WMS_ProdWH].[CommittedQty] + [WMS_ProdWH].[MFGCommittedQty] AS StockCommittedQty "
            sSQL += ", [WMS_ProdWH].[StocktakeQty] "
            sSQL += ", [WMS_ProdWH].[MinOrderQty] "
            sSQL += ", [WMS_ProdWH].[OrderMultiple] "
            ' The batch bin ID is always 0, cast to BigInt so its type is fixed regardless of the
            ' constant.
            sSQL += ", CAST(0 AS BigInt) AS ProdWHBatchBinID "
            ' Lines with zero or positive shipped quantity count as debit lines. Only a negative
            ' shipped quantity gives 0.
            sSQL += ", CASE WHEN [SalesOrderLine_Template].[QtyShipped] >= 0 THEN " & vbNewLine
            sSQL += "       1 " & vbNewLine
            sSQL += "  ELSE " & vbNewLine
            sSQL += "       0 " & vbNewLine
            sSQL += "  END AS DebitLine "
            sSQL += ", 0 AS LitreUOMID "
            sSQL += ", 0 AS LitreConversionQty "
            ' Only manual-price lines get a tax-inclusive price, computed as UnitPrice times (1 +
            ' TaxRate/100). For example, 10.00 at 15 gives 11.50. Other lines show 0.00.
            sSQL += ", CASE WHEN [SalesOrderLine_Template].[ManualPrice] = " & DBConnector.YesNoType.Yes & " THEN " & " [SalesOrderLine_Template].[UnitPrice] * (1 + ([SalesOrderLine_Template].[TaxRate] / 100)) " & " ELSE 0.00 END AS UnitPriceInclTax "
            sSQL += ", ProductUOM.UOMID AS ParamUOMID "
            sSQL += ", ProductUOM_SOH.ID AS SOHProductUOMID "
            sSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "ProductUOMParam_SOH", "ProductUOMParam_SOH_ML", "SOHProductUOMCode")
            sSQL += ", CustProd.ProductCode AS [CustProdCode] "
            sSQL += ", CustProd.ProductDescription AS [CustProdDesc] "
            sSQL += ", 0 AS RequiresDelivery "
            sSQL += ", '' AS RequiresDeliveryDesc "
            sSQL += " FROM [SalesOrderLine_Template] "
            sSQL += " LEFT JOIN [SalesOrder_Template] ON SalesOrder_Template.ID = SalesOrderLine_Template.SalesOrderID"
            ' Stock comes from the template's warehouse row for the product with PrincipalID -1.
            ' If no such row exists, every stock column is null.
            sSQL += " LEFT JOIN [WMS_ProdWH] ON (WMS_ProdWH.WarehouseID = SalesOrder_Template.WarehouseID "
            sSQL += " AND WMS_ProdWH.ProductID = SalesOrderLine_Template.ProductID AND WMS_ProdWH.PrincipalID = -1 )"
            sSQL += " LEFT JOIN [Product] ON [Product].[ID] = [SalesOrderLine_Template].[ProductID] "
            sSQL += " LEFT JOIN [Product_ML] ON ([Product_ML].[ProductID] = [Product].[ID] "
            ' The current language ID is concatenated into each _ML join, so every translated code
            ' and description follows the handler's language.
            sSQL += " AND [Product_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "
            ' ProdAltUOM is joined twice. ProductUOM is the unit chosen on the line, and
            ' ProductUOM_SOH is the product's own SOH_UOMID unit.
            sSQL += " LEFT JOIN [ProdAltUOM] AS [ProductUOM] ON "
            sSQL += " [ProductUOM].[ID] = [SalesOrderLine_Template].[ProductUOMID]"
            sSQL += " LEFT JOIN [Param] AS [ProductUOMParam] ON [ProductUOMParam].[ID] = [ProductUOM].[UOMID] "
            sSQL += " LEFT JOIN [Param_ML] AS [ProductUOMParam_ML] ON "
            sSQL += " ([ProductUOMParam_ML].[ParamID] = [ProductUOMParam].[ID]"
            sSQL += " AND [ProductUOMParam_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "
            sSQL += " LEFT JOIN [ProdAltUOM] AS [ProductUOM_SOH] ON "
            sSQL += " [ProductUOM_SOH].[ProductID] = [Product].[ID] AND [ProductUOM_SOH].[UOMID] = [Product].[SOH_UOMID] "
            sSQL += " LEFT JOIN [Param] AS [ProductUOMParam_SOH] ON [ProductUOMParam_SOH].[ID] = [ProductUOM_SOH].[UOMID] "
            sSQL += " LEFT JOIN [Param_ML] AS [ProductUOMParam_SOH_ML] ON "
            sSQL += " ([ProductUOMParam_SOH_ML].[ParamID] = [ProductUOMParam_SOH].[ID]"
            sSQL += " AND [ProductUOMParam_SOH_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "
            sSQL += " LEFT JOIN [Param] AS [TaxParam] ON [TaxParam].[ID] = [SalesOrderLine_Template].[TaxID] "
            sSQL += " LEFT JOIN [Param_ML] AS [TaxParam_ML] ON ([TaxParam_ML].[ParamID] = [TaxParam].[ID] "
            sSQL += " AND [TaxParam_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "
            sSQL += " LEFT JOIN [Param] AS [Excise] ON [Excise].[ID] = [SalesOrderLine_Template].[ExciseID] "
            sSQL += " LEFT JOIN [Param_ML] AS [Excise_ML] ON "
            sSQL += " ([Excise_ML].[ParamID] = [Excise].[ID]"
            sSQL += " AND [Excise_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "

            ' Customer-specific product code and description come only from active rows for the
            ' template's customer. If several such rows match, the line appears once for each
            ' match.
            sSQL += " LEFT JOIN [WMS_CustomerProduct] AS [CustProd] ON (" & vbNewLine
            sSQL += " [CustProd].[ProductID] = [Product].[ID] "
            sSQL += " AND [CustProd].[Active] = " & DBConnector.YesNoType.Yes
            sSQL += " AND [CustProd].[CustomerID] = SalesOrder_Template.CustomerID "
            sSQL += " ) " & vbNewLine

            sSQL += " ) AS [SalesOrderLine_Template] "
            ' sCondition is appended as given. The empty default returns every template line, and
            ' a clause can add ORDER BY as well as WHERE.
            sSQL += sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        GetSQL_SalesOrderLine = sSQL

    End Function

    ''' <summary>
    ''' Fills an array from GetSalesOrderLinesDataset, not from GetSQL_SalesOrderLine, so the stored
    ''' grid statement must supply every column Populate_SalesOrderLine requires. The array is
    ''' empty, not Nothing, when there are no rows or an error occurs.
    ''' </summary>
    Public Shared Function GetSalesOrderLines(ByVal lSalesOrderID As Long, ByVal typConnection As clsConnectionVars) As cls_SalesOrderLine()
        Dim typSalesOrderLines() As cls_SalesOrderLine
        Dim lRow As Integer = 0

        ReDim typSalesOrderLines(-1)

        Try
            Dim dtsDataset As DataSet = GetSalesOrderLinesDataset(lSalesOrderID, typConnection)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.False
                    ' The array is sized only once the dataset is known to have rows. Slot n holds
                    ' row n in the statement's ORDER BY order.
                    ReDim typSalesOrderLines(dtsDataset.Tables(0).Rows.Count - 1)
                    For lRow = 0 To dtsDataset.Tables(0).Rows.Count - 1
                        typSalesOrderLines(lRow) = Populate_SalesOrderLine(dtsDataset, typConnection, lRow)
                    Next
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        GetSalesOrderLines = typSalesOrderLines
    End Function

    ''' <summary>
    ''' Looks up one line by ID through the condition-based overload. [ID] resolves against the
    ''' derived table's alias, and a missing ID returns a blank line.
    ''' </summary>
    Public Shared Function GetSalesOrderLine(ByVal lSalesOrderLineID As Long, ByVal typConnection As clsConnectionVars) As cls_SalesOrderLine
        Dim typSalesOrderLine As New cls_SalesOrderLine
        Try
            typSalesOrderLine = GetSalesOrderLine(" WHERE [ID] = " & lSalesOrderLineID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typSalesOrderLine
    End Function

    ''' <summary>
    ''' Runs GetSQL_SalesOrderLine with the given clause and keeps only row 0. Rows after the first
    ''' are ignored, and no match gives the blank object from Populate_SalesOrderLine.
    ''' </summary>
    Public Shared Function GetSalesOrderLine(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_SalesOrderLine
        Dim typSalesOrderLine As New cls_SalesOrderLine

        Try
            Dim sSQL As String = ""
            Dim dtsDataset As DataSet
            sSQL = GetSQL_SalesOrderLine(typConnection, sSearchClause)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            typSalesOrderLine = Populate_SalesOrderLine(dtsDataset, typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typSalesOrderLine
    End Function

    ''' <summary>
    ''' return dataset for the order template
    ''' </summary>
    ''' <param name="lSalesOrderTemplateID">order template id</param>
    ''' <param name="typConnection">connection object</param>
    ''' <returns>template dataset</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSalesOrderLinesDataset(ByVal lSalesOrderTemplateID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bInclProdImage As Boolean = False) As DataSet
        ' Loads the lines through the SQL stored for the grid named grdSalesOrderLines_Template,
        ' then rescales each row's stock figures from stock units into that row's unit of measure.
        ' Finally it makes ID an auto-increment primary key so rows added later get new unique
        ' IDs. Returns Nothing if any step throws.
        Dim dtsData As DataSet
        ' lBatchID holds the product currently being processed. While it still has its starting
        ' value of 0, rows whose ProductID is 0 are not converted.
        Dim lBatchID As Long = 0
        Dim lProdUOMID As Long
        Dim lRowDV As Integer
        Dim lRowUOMDV As Integer

        Dim dblSOHQty As Decimal
        Dim dblCommittedQty As Decimal
        Dim dblOnOrderQty As Decimal
        Dim dblStocktakeQty As Decimal
        Dim wrkAvailQty As Decimal

        Dim dblAvailQty As Decimal
        Dim dblAvailSOHQty As Decimal
        Dim dblAvailStocktakeQty As Decimal
        Dim dblAvailCommittedQty As Decimal
        Dim dblAvailOnOrderQty As Decimal

        Dim dblUOMConvQty As Decimal

        Try
            Dim sSQL As String = ""
            Dim typSQLStatement As cls_SQLStatements
            Dim sGridName As String = "grdSalesOrderLines_Template"

            ' The statement and its ORDER BY are read from the grid definition, so row order and
            ' columns depend on that stored entry.
            typSQLStatement = clsGridInfo.GetSQLStatement("WHERE Name = " & typConnection.dbcConnector.Str2SQL(sGridName), typConnection)
            sSQL = typSQLStatement.SQL_Statement
            sSQL += " ORDER BY " & typSQLStatement.Order_By

            ' The stored text must use the %SalesOrderID% and %LangID% placeholders, which are
            ' replaced with the template ID and the current language ID.
            sSQL = sSQL.Replace("%SalesOrderID%", lSalesOrderTemplateID)
            sSQL = sSQL.Replace("%LangID%", typConnection.chlHandler.Language.CurrentLanguageID)
            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)

            ' Only the Error answer stops processing. An empty result still reaches the ID setup
            ' below, which needs an ID column to exist.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsData) = DBConnector.TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                gcmlFunction.SetDefault(dtsData, "")
                gcmlFunction.MakeDefault(dtsData, "")

                ' Both views share the table's rows. dvView, sorted by ProductID, visits each
                ' product once. dvUOMView is filtered to one product and sorted by ProductUOMID,
                ' so rows that share a unit are next to each other. Values written through a view
                ' change the table row.
                Dim dvView As New DataView(dtsData.Tables(0))
                Dim dvUOMView As New DataView(dtsData.Tables(0))
                dvView.Sort = "ProductID"
                dvUOMView.Sort = "ProductUOMID"

                'products
                For lRowDV = 0 To dvView.Count - 1
                    ' Because of the sort, a new ProductID marks the first row of the next
                    ' product. Later rows of the same product are skipped because the inner loop
                    ' has already rewritten them all.
                    If dvView.Item(lRowDV)("ProductID") <> lBatchID Then
                        lBatchID = CLng(dvView.Item(lRowDV)("ProductID"))
                        wrkAvailQty = CDec(dvView.Item(lRowDV)("AvailQty"))
                        ' The base figures are read from the product's first row before the inner
                        ' loop converts that same row. This order matters, because afterwards the
                        ' row holds converted values.
                        dblCommittedQty = CDec(dvView.Item(lRowDV)("StockCommittedQty"))
                        dblSOHQty = CDec(dvView.Item(lRowDV)("StockSOHQty"))
                        dblOnOrderQty = CDec(dvView.Item(lRowDV)("StockOnOrderQty"))
                        dblStocktakeQty = CDec(dvView.Item(lRowDV)("StocktakeQty"))

                        ' The filter limits the unit view to the current product's rows. It is
                        ' replaced for each new product.
                        dvUOMView.RowFilter = "ProductID = " & lBatchID

                        'product uom
                        wrkAvailQty = dblSOHQty - dblCommittedQty
                        ' Resetting lProdUOMID to 0 forces a fresh conversion for the first unit
                        ' row of every product.
                        lProdUOMID = 0
                        For lRowUOMDV = 0 To dvUOMView.Count - 1
                            ' Quotients are recomputed only when the unit changes. Rows with the
                            ' same ProductUOMID reuse the previous figures.
                            If lProdUOMID <> dvUOMView.Item(lRowUOMDV)("ProductUOMID") Then
                                lProdUOMID = CLng(dvUOMView.Item(lRowUOMDV)("ProductUOMID"))

                                dblUOMConvQty = CDec(dvUOMView.Item(lRowUOMDV)("UOMConvQty"))
                                ' Converts base stock into this row's unit. For example, SOH 120,
                                ' committed 30 and conversion 12 give SOH 10, committed 2.5 and
                                ' available 7.5. A zero conversion quantity gives zero figures.
                                If dblUOMConvQty <> 0 Then
                                    dblAvailQty = wrkAvailQty / dblUOMConvQty
                                    dblAvailCommittedQty = dblCommittedQty / dblUOMConvQty
                                    dblAvailSOHQty = dblSOHQty / dblUOMConvQty
                                    dblAvailOnOrderQty = dblOnOrderQty / dblUOMConvQty
                                    dblAvailStocktakeQty = dblStocktakeQty / dblUOMConvQty
                                Else
                                    dblAvailQty = 0
                                    dblAvailCommittedQty = 0
                                    dblAvailSOHQty = 0
                                    dblAvailOnOrderQty = 0
                                    dblAvailStocktakeQty = 0
                                End If
                            End If
                            ' Every row of the product is overwritten with figures in its own
                            ' unit. Only non-key columns are written, so neither view reorders
                            ' while it is being walked.
                            dvUOMView.Item(lRowUOMDV)("AvailQty") = dblAvailQty
                            dvUOMView.Item(lRowUOMDV)("StockCommittedQty") = dblAvailCommittedQty
                            dvUOMView.Item(lRowUOMDV)("StockSOHQty") = dblAvailSOHQty
                            dvUOMView.Item(lRowUOMDV)("StockOnOrderQty") = dblAvailOnOrderQty
                            dvUOMView.Item(lRowUOMDV)("StocktakeQty") = dblAvailStocktakeQty
                        Next
                    End If
                Next
                ' AcceptChanges marks the converted rows as unchanged, so later change tracking
                ' reflects only edits made after loading.
                dtsData.AcceptChanges()
                ' ID has its default removed and becomes auto-increment seeded with the current
                ' tick count, so rows added in the grid get IDs counting up from that large
                ' number.
                dtsData.Tables(0).Columns("ID").DefaultValue = Nothing
                dtsData.Tables(0).Columns("ID").AutoIncrement = True
                dtsData.Tables(0).Columns("ID").AutoIncrementSeed = Now.Ticks
                ' Making ID the primary key requires unique IDs. A duplicate in the loaded rows
                ' throws here, and the Catch turns that into a Nothing result.
                Dim Pk(0) As DataColumn
                Pk(0) = dtsData.Tables(0).Columns("ID")
                dtsData.Tables(0).PrimaryKey = Pk
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' The exception path jumps to the label and returns Nothing. The normal path returns
            ' the dataset before the label.
            GoTo Error_Handler
        End Try
        Return dtsData

Error_Handler:
        GetSalesOrderLinesDataset = Nothing
    End Function


#Region "IGetDetails"
    ''' <summary>
    ''' Resolves a template line for an AdvancedTextBox by line ID or by order number, optionally
    ''' narrowed to a product. Succeeds only when exactly one row matches, and then sets lID, sCode
    ''' to the order number and sDescription to the debtor number. Zero or several matches return
    ''' False with the ByRef values unchanged. An order with three lines, searched by code without
    ''' sSearch1, returns three rows and so fails.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Dim dtsData As DataSet
        Dim sSQL As String = ""

        Try
            sSQL += " SELECT "
            sSQL += "  [SalesOrderLine_Template].[ID] "
            sSQL += ", [SalesOrder_Template].[OrderNo] "
            sSQL += ", " & clsCommonFunctions.GetSQL_MLField(chlHandler, "DebtorNo", "Debtor", "Debtor_ML", "DebtorNo")
            sSQL += " FROM "
            sSQL += " [SalesOrderLine_Template] "
            sSQL += " LEFT JOIN [SalesOrder_Template] ON [SalesOrder_Template].[ID] = [SalesOrderLine_Template].[SalesOrderID] "
            sSQL += " LEFT JOIN Debtor ON Debtor.ID = SalesOrder_Template.CustomerID "
            sSQL += " LEFT JOIN Debtor_ML ON (Debtor_ML.DebtorID = Debtor.ID "
            sSQL += " AND Debtor_ML.LanguageID = " & chlHandler.Language.CurrentLanguageID & ")"

            ' A description search adds a WHERE that matches only a line with ID -1.
            Select Case eSearch
                Case AdvancedTextBox.eSearchField.ID
                    sSQL += " WHERE SalesOrderLine_Template.ID = " & lID
                Case AdvancedTextBox.eSearchField.Code
                    sSQL += " WHERE SalesOrder_Template.OrderNo = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                Case AdvancedTextBox.eSearchField.Description
                    sSQL += " WHERE SalesOrderLine_Template.ID = -1 "
            End Select

            ' Val turns an empty or non-numeric sSearch1 into 0, which adds no filter. A value
            ' such as "12" adds ProductID = 12.
            If Val(sSearch1) > 0.0# Then
                sSQL += " AND SalesOrderLine_Template.ProductID = " & Val(sSearch1)
            End If

            dtsData = chlHandler.DatabaseObject.GetDataSet(sSQL)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsData)

                Case DBConnector.TrueFalseErrorType.Error
                    chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    GoTo Error_Handler

                Case DBConnector.TrueFalseErrorType.True
                    'record not found
                    GoTo Error_Handler

                Case DBConnector.TrueFalseErrorType.False
                    ' More than one row is ambiguous, so the lookup fails rather than picking one.
                    If dtsData.Tables(0).Rows.Count > 1 Then
                        GoTo Error_Handler
                    End If

                    sCode = dtsData.Tables(0).Rows(0).Item("OrderNo")
                    ' ToString turns a null debtor number into an empty string.
                    sDescription = dtsData.Tables(0).Rows(0).Item("DebtorNo").ToString
                    lID = CLng(dtsData.Tables(0).Rows(0).Item("ID"))
                    GetDetails = True
                    ' Exit Function returns True and skips the label below, which would otherwise
                    ' set the result to False.
                    Exit Function

            End Select
        Catch ex As Exception
            chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

' Reached after an error, no match, several matches or a caught exception. Every such path returns
' False.
Error_Handler:
        GetDetails = False
    End Function
#End Region
End Class
