' Loads, saves and builds SQL for quote sales order lines stored in the SalesOrderLine_Quote
' table, moving data between database rows and cls_SalesOrderLine objects. Reads go through
' GetSQL_SalesOrderLine, whose query joins product, unit of measure, tax, excise, warehouse stock
' and customer product data. Populate_SalesOrderLine then copies one result row into an object,
' and GetSalesOrderLinesDataset first converts the warehouse stock figures into each line's own
' unit. SaveSalesOrderLines writes an order's lines by deleting all of them and inserting those
' not marked deleted, using the statement text from the GetSQL_ builders. Every method catches its
' exceptions, hands them to an error handler and returns a default or fallback value.
Imports CentralHandlerLibrary
Imports DBConnector

''' <summary>
''' Apart from GetDetails, all members are Shared and keep no state of their own. Each call takes
''' its database connector and error handler from the clsConnectionVars passed in. Implementing
''' iGetDetails lets an AdvancedTextBox resolve an entered line ID or order number through an
''' instance of this class.
''' </summary>
Public Class clsSalesOrderLine_Quote
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' Copies row lRow of the dataset's first table into a new cls_SalesOrderLine, expecting the
    ''' columns produced by GetSQL_SalesOrderLine. An empty dataset or a connector error gives back
    ''' a blank object. A missing column, an out-of-range row or an unguarded DBNull raises an
    ''' exception, which is reported, and the object comes back filled only up to the failing field.
    ''' </summary>
    Public Shared Function Populate_SalesOrderLine(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, _
                                                Optional ByVal lRow As Long = 0) As cls_SalesOrderLine
        ' Created before the Try so that a line object is returned on every path, including
        ' errors.
        Dim typSalesOrderLine As cls_SalesOrderLine = New cls_SalesOrderLine

        Try
            ' DatasetIsEmpty gives a three-way answer: Error for a failed query, True for no rows,
            ' and False when there are rows to read.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' No rows: nothing is copied and the caller receives the freshly constructed blank
                ' line.
                Case TrueFalseErrorType.True

                Case TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(lRow)
                        ' Columns assigned directly must not be DBNull, because converting DBNull
                        ' to the property's type throws. Nullable columns are guarded with
                        ' IsDBNull further down. Text columns go through ToString, which turns
                        ' DBNull into an empty string.
                        typSalesOrderLine.ID = .Item("ID")
                        typSalesOrderLine.SalesOrderID = .Item("SalesOrderID")
                        ' LineNumber is held as text and is written back through Str2SQL as a
                        ' string literal by the insert and update builders.
                        typSalesOrderLine.LineNumber = .Item("LineNumber").ToString
                        typSalesOrderLine.LineTypeID = .Item("LineTypeID")
                        typSalesOrderLine.ProductID = .Item("ProductID")
                        typSalesOrderLine.ProductUOMID = .Item("ProductUOMID")
                        typSalesOrderLine.QtyOrdered = .Item("QtyOrdered")
                        typSalesOrderLine.SOHQtyOrdered = .Item("SOHQtyOrdered")
                        typSalesOrderLine.QtyShipped = .Item("QtyShipped")
                        typSalesOrderLine.SOHQtyShipped = .Item("SOHQtyShipped")
                        typSalesOrderLine.BackOrderQty = .Item("BackOrderQty")
                        typSalesOrderLine.LineCompleted = .Item("LineCompleted")
                        typSalesOrderLine.UnitCost = .Item("UnitCost")
                        typSalesOrderLine.LocalUnitPrice = .Item("LocalUnitPrice")
                        typSalesOrderLine.TaxID = .Item("TaxID")
                        typSalesOrderLine.ExciseID = .Item("ExciseID")
                        typSalesOrderLine.ExciseUnit = .Item("ExciseUnit")
                        typSalesOrderLine.ExciseRate = .Item("ExciseRate")
                        typSalesOrderLine.TaxRate = .Item("TaxRate")
                        typSalesOrderLine.Tax = .Item("Tax")
                        typSalesOrderLine.LineExtension = .Item("LineExtension")
                        typSalesOrderLine.LocalLineExtension = .Item("LocalLineExtension")
                        typSalesOrderLine.LineTotal = .Item("LineTotal")
                        typSalesOrderLine.Comment = .Item("Comment").ToString
                        typSalesOrderLine.Tint = .Item("Tint").ToString
                        typSalesOrderLine.InvoiceLineID = .Item("InvoiceLineID")
                        typSalesOrderLine.ConsolidPickingSlipID = .Item("ConsolidPickingSlipID")
                        typSalesOrderLine.SOHQuantity = .Item("SOHQuantity")
                        typSalesOrderLine.DiscPercentage = .Item("DiscPercentage")
                        typSalesOrderLine.DiscountAmount = .Item("DiscountAmount")
                        typSalesOrderLine.UnitPrice = .Item("UnitPrice")
                        ' A NULL despatch date leaves DespatchDate at the value the new object
                        ' starts with.
                        If IsDBNull(.Item("DespatchDate")) = False Then
                            typSalesOrderLine.DespatchDate = .Item("DespatchDate")
                        End If
                        typSalesOrderLine.ManualPrice = .Item("ManualPrice")
                        typSalesOrderLine.CataloguePrice = .Item("CataloguePrice")
                        typSalesOrderLine.ProductDesc = .Item("ProductDesc").ToString
                        typSalesOrderLine.PromotionPriceID = .Item("PromotionPriceID")
                        typSalesOrderLine.KiloPriced = .Item("KiloPriced")
                        ' OnCostFreight and TotalWeight are read only when the table has those
                        ' columns, so datasets from queries without them can still be populated.
                        ' TotalVolume is assumed present whenever TotalWeight is.
                        If dtsDataset.Tables(0).Columns.Contains("OnCostFreight") = True Then
                            typSalesOrderLine.OnCostFreight = .Item("OnCostFreight")
                        End If
                        If dtsDataset.Tables(0).Columns.Contains("TotalWeight") = True Then
                            typSalesOrderLine.TotalWeight = .Item("TotalWeight")
                            typSalesOrderLine.TotalVolume = .Item("TotalVolume")
                        End If
                        typSalesOrderLine.TotalWeightEntered = .Item("TotalWeightEntered")
                        typSalesOrderLine.PricingEffectiveID = .Item("PricingEffectiveID")
                        typSalesOrderLine.SystemPrice = .Item("SystemPrice")
                        typSalesOrderLine.UnitPriceDiscPerc = .Item("UnitPriceDiscPerc")
                        typSalesOrderLine.ManualCost = .Item("ManualCost")

                        ' NonInventory is set to No for every line here. _NonInventory below
                        ' carries the product's NonInventoryItem flag, and the query's own
                        ' NonInventory column, always 0, is not read.
                        typSalesOrderLine.NonInventory = YesNoType.No

                        ' The _Orig fields keep the values as they were loaded, next to the
                        ' editable ones. They come from the query's Orig aliases, which repeat the
                        ' line's stored columns under other names.
                        typSalesOrderLine._OrigQtyOrdered = .Item("OrigQtyOrdered")
                        If IsDBNull(.Item("OrigDespatchDate")) = False Then
                            typSalesOrderLine._OrigDespatchDate = .Item("OrigDespatchDate")
                        End If
                        typSalesOrderLine._OrigQtyShipped = .Item("OrigQtyShipped")
                        typSalesOrderLine._OrigProductID = .Item("OrigProductID")
                        typSalesOrderLine._OrigUnitPrice = .Item("OrigUnitPrice")
                        typSalesOrderLine._OrigManualPrice = .Item("OrigManualPrice")
                        typSalesOrderLine._OrigProductUOMID = .Item("OrigProductUOMID")
                        typSalesOrderLine._OrigDiscPercentage = .Item("OrigDiscPercentage")

                        ' The description goes into both ProductDesc and _ProductDesc. For sundry
                        ' items the query supplies the line's own description; for other products
                        ' it supplies the product's long description in the current language.
                        typSalesOrderLine._ProductCode = .Item("ProductCode").ToString
                        typSalesOrderLine._ProductDesc = .Item("ProductDesc").ToString

                        typSalesOrderLine._ProductUOMCode = .Item("ProductUOMCode").ToString
                        typSalesOrderLine._SOHProductUOMID = .Item("SOHProductUOMID")
                        typSalesOrderLine._SOHProductUOMCode = .Item("SOHProductUOMCode").ToString

                        If IsDBNull(.Item("TraceabilityID")) = False Then
                            typSalesOrderLine._TraceabilityID = .Item("TraceabilityID")
                        End If
                        If IsDBNull(.Item("PackSize")) = False Then
                            typSalesOrderLine._PackSize = .Item("PackSize")
                        End If

                        typSalesOrderLine._TaxCode = .Item("TaxCode").ToString
                        If IsDBNull(.Item("ProductGroupID")) = False Then
                            typSalesOrderLine._ProductGroupID = .Item("ProductGroupID")
                        End If
                        typSalesOrderLine._ExciseCode = .Item("ExciseCode").ToString

                        ' Val over ToString turns a NULL or non-numeric value into 0 instead of
                        ' throwing. The query returns 0 for ProdWHBatchBinID on every row, and
                        ' BinLocationID is NULL when no WMS_ProdWH row matched.
                        typSalesOrderLine._ProdWHBatchBinID = Val(.Item("ProdWHBatchBinID").ToString)
                        typSalesOrderLine._BinLocationID = Val(.Item("BinLocationID").ToString)

                        If IsDBNull(.Item("UOMConvQty")) = False Then
                            typSalesOrderLine._UOMConvQty = .Item("UOMConvQty")
                        End If

                        ' NonInventoryItem comes from the Product join and becomes 0 when the
                        ' product row is missing.
                        typSalesOrderLine._NonInventory = Val(.Item("NonInventoryItem").ToString)

                        ' _OrigLineID keeps the ID the line was loaded with, even after ID is
                        ' replaced. SaveSalesOrderLines, for example, assigns a new identity on
                        ' every save.
                        typSalesOrderLine._OrigLineID = .Item("ID")

                    End With
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' A missing row and an empty line both come back as a constructed object, never Nothing.
        Return typSalesOrderLine
    End Function

    ''' <summary>
    ''' Saves every line of typSalesOrder in two stages. It first deletes all stored lines of the
    ''' order, then inserts each line not flagged _IsDeleted. A line removed in memory therefore
    ''' leaves the database simply by not being reinserted, and each kept line is stored as a new
    ''' row. The method returns False at the first failed statement, without running the later
    ''' inserts. When there is nothing to insert, it returns the result of the delete.
    ''' </summary>
    Public Shared Function SaveSalesOrderLines(ByVal typSalesOrder As cls_SalesOrder,
                                                ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            Dim bSave As Boolean
            Dim nCounter As Integer

            ' The delete has to run before the inserts: run afterwards, it would remove the newly
            ' inserted rows too, since they carry the same SalesOrderID.
            sSQL = GetSQL_Delete_SalesOrderLines_SalesOrderID(typSalesOrder.ID, typConnection)
            bSave = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bSave = False Then
                Return False
            End If

            With typSalesOrder
                For nCounter = 0 To .SalesOrderLines.Length - 1
                    With typSalesOrder.SalesOrderLines(nCounter)
                        If ._IsDeleted = False Then
                            ' The order's ID is stamped onto each line, so every inserted row
                            ' belongs to this order whatever SalesOrderID the line held before.
                            .SalesOrderID = typSalesOrder.ID
                            ' Stock-unit quantities are the line quantities multiplied by the unit
                            ' conversion. For example, 3 ordered in a unit with _UOMConvQty 12
                            ' gives SOHQtyOrdered 36. A _UOMConvQty of 0 makes all three stock
                            ' figures 0.
                            .SOHQtyOrdered = .QtyOrdered * ._UOMConvQty
                            .SOHQtyShipped = .QtyShipped * ._UOMConvQty
                            ' On a credit note, SOHQuantity follows the shipped quantity;
                            ' otherwise it follows the larger of ordered and shipped. With
                            ' conversion 12, ordered 5 and shipped 3 gives 60, while ordered 2 and
                            ' shipped 4 gives 48.
                            If typSalesOrder.IsCreditNote = YesNoType.Yes Then
                                .SOHQuantity = .QtyShipped * ._UOMConvQty
                            Else
                                If .QtyOrdered > .QtyShipped Then
                                    .SOHQuantity = .QtyOrdered * ._UOMConvQty
                                Else
                                    .SOHQuantity = .QtyShipped * ._UOMConvQty
                                End If
                            End If

                            sSQL = GetSQL_Insert_SalesOrderLine(typSalesOrder.SalesOrderLines(nCounter), typConnection)
                            bSave = typConnection.dbcConnector.ExecTransaction(sSQL)
                            If bSave = False Then
                                Return False
                            Else
                                ' The connector's Identity is read straight after each insert,
                                ' giving the in-memory line its new database ID in place of the
                                ' one it was loaded with.
                                .ID = typConnection.dbcConnector.Identity
                            End If
                        End If
                    End With
                Next
            End With

            ' Reaching this point means every executed statement succeeded, so the value returned
            ' is True.
            Return bSave
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Builds an INSERT for one line. The column list and the VALUES list are parallel and must
    ''' stay in the same order when fields are added. ID is left out, since the database generates
    ''' it and SaveSalesOrderLines reads it back. Text goes through Str2SQL and the date through
    ''' Date2SQL; numbers are concatenated as they convert to text.
    ''' </summary>
    Public Shared Function GetSQL_Insert_SalesOrderLine(ByVal typSalesOrderLine As cls_SalesOrderLine, _
                                                    ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try

            With typSalesOrderLine
                sSQL = " INSERT INTO [SalesOrderLine_Quote] "
                sSQL &= " ( "
                sSQL &= "  [SalesOrderID] "
                sSQL &= ", [LineNumber] "
                sSQL &= ", [LineTypeID] "
                sSQL &= ", [ProductID] "
                sSQL &= ", [ProductUOMID] "
                sSQL &= ", [QtyOrdered] "
                sSQL &= ", [SOHQtyOrdered] "
                sSQL &= ", [QtyShipped] "
                sSQL &= ", [SOHQtyShipped] "
                sSQL &= ", [BackOrderQty] "
                sSQL &= ", [LineCompleted] "
                sSQL &= ", [UnitCost] "
                sSQL &= ", [LocalUnitPrice] "
                sSQL &= ", [TaxID] "
                sSQL &= ", [ExciseID] "
                sSQL &= ", [ExciseUnit] "
                sSQL &= ", [ExciseRate] "
                sSQL &= ", [TaxRate] "
                sSQL &= ", [Tax] "
                sSQL &= ", [LineTotal] "
                sSQL &= ", [LineExtension] "
                sSQL &= ", [LocalLineExtension] "
                sSQL &= ", [Comment] "
                sSQL &= ", [Tint] "
                sSQL &= ", [InvoiceLineID] "
                sSQL &= ", [ConsolidPickingSlipID] "
                sSQL &= ", [SOHQuantity] "
                sSQL &= ", [DiscPercentage] "
                sSQL &= ", [DiscountAmount] "
                sSQL &= ", [UnitPrice] "
                sSQL &= ", [DespatchDate] "
                sSQL &= ", [ManualPrice] "
                sSQL &= ", [CataloguePrice] "
                sSQL &= ", [ProductDesc] "
                sSQL &= ", [PromotionPriceID] "
                sSQL &= ", [KiloPriced] "
                sSQL &= ", [TotalWeightEntered] "
                sSQL &= ", [PricingEffectiveID] "
                sSQL &= ", [OnCostFreight] "
                sSQL &= ", [TotalWeight] "
                sSQL &= ", [TotalVolume] "
                sSQL &= ", [UnitPriceDiscPerc] "
                sSQL &= ", [SystemPrice] "
                sSQL &= ", [ManualCost] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .SalesOrderID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.LineNumber)
                sSQL &= ", " & .LineTypeID
                sSQL &= ", " & .ProductID
                sSQL &= ", " & .ProductUOMID
                sSQL &= ", " & .QtyOrdered
                sSQL &= ", " & .SOHQtyOrdered
                sSQL &= ", " & .QtyShipped
                sSQL &= ", " & .SOHQtyShipped
                sSQL &= ", " & .BackOrderQty
                sSQL &= ", " & .LineCompleted
                sSQL &= ", " & .UnitCost
                sSQL &= ", " & .LocalUnitPrice
                sSQL &= ", " & .TaxID
                sSQL &= ", " & .ExciseID
                sSQL &= ", " & .ExciseUnit
                sSQL &= ", " & .ExciseRate
                sSQL &= ", " & .TaxRate
                sSQL &= ", " & .Tax
                sSQL &= ", " & .LineTotal
                sSQL &= ", " & .LineExtension
                sSQL &= ", " & .LocalLineExtension
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Comment)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Tint)
                sSQL &= ", " & .InvoiceLineID
                sSQL &= ", " & .ConsolidPickingSlipID
                sSQL &= ", " & .SOHQuantity
                sSQL &= ", " & .DiscPercentage
                sSQL &= ", " & .DiscountAmount
                sSQL &= ", " & .UnitPrice
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.DespatchDate)
                ' Boolean flags are written through CInt, which in Visual Basic turns True into -1
                ' and False into 0.
                sSQL &= ", " & CInt(.ManualPrice)
                sSQL &= ", " & CInt(.CataloguePrice)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ProductDesc)
                sSQL &= ", " & .PromotionPriceID
                sSQL &= ", " & CInt(.KiloPriced)
                sSQL &= ", " & .TotalWeightEntered
                sSQL &= ", " & .PricingEffectiveID
                sSQL &= ", " & .OnCostFreight
                sSQL &= ", " & .TotalWeight
                sSQL &= ", " & .TotalVolume
                sSQL &= ", " & .UnitPriceDiscPerc
                sSQL &= ", " & .SystemPrice
                sSQL &= ", " & CInt(.ManualCost)
                sSQL &= " ) "
            End With

        Catch ex As Exception
            ' On failure the caller gets a call to LogCriticalError naming this method instead of
            ' a half-built statement. Executing the returned text therefore runs that procedure
            ' rather than a partial INSERT.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds an UPDATE that overwrites every stored column of the row whose ID matches the line's
    ''' ID. It uses the same field set and conversions as GetSQL_Insert_SalesOrderLine. A new field
    ''' needs adding here, in the insert builder, in GetSQL_SalesOrderLine and in
    ''' Populate_SalesOrderLine before it round-trips.
    ''' </summary>
    Public Shared Function GetSQL_Update_SalesOrderLine(ByVal typSalesOrderLine As cls_SalesOrderLine, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typSalesOrderLine
                sSQL = " UPDATE [SalesOrderLine_Quote] "
                sSQL &= " SET "
                sSQL &= " [SalesOrderID] = " & .SalesOrderID
                sSQL &= ", [LineNumber] = " & typConnection.dbcConnector.Str2SQL(.LineNumber)
                sSQL &= ", [LineTypeID] = " & .LineTypeID
                sSQL &= ", [ProductID] = " & .ProductID
                sSQL &= ", [ProductUOMID] = " & .ProductUOMID
                sSQL &= ", [QtyOrdered] = " & .QtyOrdered
                sSQL &= ", [SOHQtyOrdered] = " & .SOHQtyOrdered
                sSQL &= ", [QtyShipped] = " & .QtyShipped
                sSQL &= ", [SOHQtyShipped] = " & .SOHQtyShipped
                sSQL &= ", [BackOrderQty] = " & .BackOrderQty
                sSQL &= ", [LineCompleted] = " & .LineCompleted
                sSQL &= ", [UnitCost] = " & .UnitCost
                sSQL &= ", [LocalUnitPrice] = " & .LocalUnitPrice
                sSQL &= ", [TaxID] = " & .TaxID
                sSQL &= ", [ExciseID] = " & .ExciseID
                sSQL &= ", [ExciseUnit] = " & .ExciseUnit
                sSQL &= ", [ExciseRate] = " & .ExciseRate
                sSQL &= ", [TaxRate] = " & .TaxRate
                sSQL &= ", [Tax] = " & .Tax
                sSQL &= ", [LineExtension] = " & .LineExtension
                sSQL &= ", [LocalLineExtension] = " & .LocalLineExtension
                sSQL &= ", [LineTotal] = " & .LineTotal
                sSQL &= ", [Comment] = " & typConnection.dbcConnector.Str2SQL(.Comment)
                sSQL &= ", [Tint] = " & typConnection.dbcConnector.Str2SQL(.Tint)
                sSQL &= ", [InvoiceLineID] = " & .InvoiceLineID
                sSQL &= ", [ConsolidPickingSlipID] = " & .ConsolidPickingSlipID
                sSQL &= ", [SOHQuantity] = " & .SOHQuantity
                sSQL &= ", [DiscPercentage] = " & .DiscPercentage
                sSQL &= ", [DiscountAmount] = " & .DiscountAmount
                sSQL &= ", [UnitPrice] = " & .UnitPrice
                sSQL &= ", [DespatchDate] = " & typConnection.dbcConnector.Date2SQL(.DespatchDate)
                sSQL &= ", [ManualPrice] = " & CInt(.ManualPrice)
                sSQL &= ", [CataloguePrice] = " & CInt(.CataloguePrice)
                sSQL &= ", [ProductDesc] = " & typConnection.dbcConnector.Str2SQL(.ProductDesc)
                sSQL &= ", [PromotionPriceID] = " & .PromotionPriceID
                sSQL &= ", [KiloPriced] = " & CInt(.KiloPriced)
                sSQL &= ", [TotalWeightEntered] = " & .TotalWeightEntered
                sSQL &= ", [PricingEffectiveID] = " & .PricingEffectiveID
                sSQL &= ", [OnCostFreight] = " & .OnCostFreight
                sSQL &= ", [TotalWeight] = " & .TotalWeight
                sSQL &= ", [TotalVolume] = " & .TotalVolume
                sSQL &= ", [UnitPriceDiscPerc] = " & .UnitPriceDiscPerc
                sSQL &= ", [SystemPrice] = " & .SystemPrice
                sSQL &= ", [ManualCost] = " & CInt(.ManualCost)
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                ' The ID is appended as a bare number. A line whose ID matches no row updates
                ' nothing, and the statement still runs without error.
                sSQL &= .ID
            End With
        Catch ex As Exception
            ' Same fallback as the insert builder: the caller receives a LogCriticalError call in
            ' place of the UPDATE.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds a DELETE for a single line, chosen by its ID.
    ''' </summary>
    Public Shared Function GetSQL_Delete_SalesOrderLine(ByVal lSalesOrderLineID As Long, _
                                                     ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = "DELETE FROM SalesOrderLine_Quote WHERE ID = " & lSalesOrderLineID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds a DELETE for every line of one order. SaveSalesOrderLines runs it before reinserting
    ''' the lines.
    ''' </summary>
    Public Shared Function GetSQL_Delete_SalesOrderLines_SalesOrderID(ByVal lSalesOrderID As Long, _
                                                     ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = "DELETE FROM SalesOrderLine_Quote WHERE SalesOrderID = " & lSalesOrderID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds the SELECT used by every reader in this class. The joined query is wrapped as a
    ''' derived table aliased SalesOrderLine_Quote. This lets sCondition, appended afterwards as raw
    ''' text, filter and sort on output names such as ID, SalesOrderID, ProductCode or AvailQty
    ''' without table prefixes. sCondition must bring its own keyword, e.g. " WHERE [ID] = 5" or
    ''' "WHERE SalesOrderID = 7 ORDER BY ID". bInclProductImage adds the ProductImage column.
    ''' </summary>
    Public Shared Function GetSQL_SalesOrderLine(ByVal typConnection As clsConnectionVars, _
                                                        Optional ByVal sCondition As String = "", _
                                                        Optional ByVal bInclProductImage As Boolean = False) As String
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT * FROM ("
            sSQL &= " SELECT "
            sSQL &= "  [SalesOrderLine_Quote].[ID] "
            sSQL &= ", [SalesOrderLine_Quote].[SalesOrderID] "
            sSQL &= ", [SalesOrderLine_Quote].[LineNumber] "
            sSQL &= ", [SalesOrderLine_Quote].[LineTypeID] "
            sSQL &= ", [SalesOrderLine_Quote].[ProductID] "
            sSQL &= ", [SalesOrderLine_Quote].[ProductUOMID] "
            sSQL &= ", [SalesOrderLine_Quote].[QtyOrdered] "
            sSQL &= ", [SalesOrderLine_Quote].[SOHQtyOrdered] "
            sSQL &= ", [SalesOrderLine_Quote].[QtyShipped] "
            sSQL &= ", [SalesOrderLine_Quote].[SOHQtyShipped] "
            sSQL &= ", [SalesOrderLine_Quote].[BackOrderQty] "
            sSQL &= ", [SalesOrderLine_Quote].[LineCompleted] "
            sSQL &= ", [SalesOrderLine_Quote].[UnitCost] "
            sSQL &= ", [SalesOrderLine_Quote].[LocalUnitPrice] "
            sSQL &= ", [SalesOrderLine_Quote].[TaxID] "
            sSQL &= ", [SalesOrderLine_Quote].[ExciseID] "
            sSQL &= ", [SalesOrderLine_Quote].[ExciseUnit] "
            sSQL &= ", [SalesOrderLine_Quote].[ExciseRate] "
            sSQL &= ", [SalesOrderLine_Quote].[TaxRate] "
            sSQL &= ", [SalesOrderLine_Quote].[Tax] "
            sSQL &= ", [SalesOrderLine_Quote].[LineTotal] "
            sSQL &= ", [SalesOrderLine_Quote].[LineExtension] "
            sSQL &= ", [SalesOrderLine_Quote].[LocalLineExtension] "
            sSQL &= ", [SalesOrderLine_Quote].[Comment] "
            sSQL &= ", [SalesOrderLine_Quote].[Tint] "
            sSQL &= ", [SalesOrderLine_Quote].[InvoiceLineID] "
            sSQL &= ", [SalesOrderLine_Quote].[ConsolidPickingSlipID] "
            sSQL &= ", [SalesOrderLine_Quote].[SOHQuantity] "
            sSQL &= ", [SalesOrderLine_Quote].[DiscPercentage] "
            sSQL &= ", [SalesOrderLine_Quote].[DiscountAmount] "
            sSQL &= ", [SalesOrderLine_Quote].[UnitPrice] "
            sSQL &= ", [SalesOrderLine_Quote].[DespatchDate] "
            sSQL &= ", [SalesOrderLine_Quote].[ManualPrice] "
            sSQL &= ", [SalesOrderLine_Quote].[CataloguePrice] "
            ' Constant columns supply these names with a fixed value of 0 or an empty string for
            ' every line.
            sSQL &= ", 0 AS VoucherID "
            sSQL &= ", SalesOrder_Quote.WarehouseID AS WarehouseID "
            sSQL &= ", 0 AS ConsignmentID "
            sSQL &= ", 0 AS OrigSalesOrderLineID "
            ' Sundry items show the description stored on the line. Other products use the long
            ' description for the current language, falling back to the product's own when no
            ' translation row exists. A missing product row also takes the ELSE branch and gives
            ' NULL.
            sSQL &= ", CASE WHEN Product.SundryItem = 1 THEN "
            sSQL &= "       [SalesOrderLine_Quote].[ProductDesc] "
            sSQL &= "ELSE "
            sSQL &= "       ISNULL(Product_ML.LongDescription, Product.LongDescription) "
            sSQL &= " END AS ProductDesc "
            ' The Orig columns repeat stored values under new names, so Populate_SalesOrderLine
            ' can fill the _Orig fields from the same row.
            sSQL &= ", [SalesOrderLine_Quote].[ProductID] AS [OrigProductID] "
            sSQL &= ", [SalesOrderLine_Quote].[UnitPriceDiscPerc] AS PrevUnitPriceDiscPerc"
            sSQL &= ", [SalesorderLine_Quote].[PromotionPriceID] "
            sSQL &= ", [SalesOrderLine_Quote].[KiloPriced] "
            sSQL &= ", [SalesOrderLine_Quote].[TotalWeightEntered] "
            sSQL &= ", [SalesOrderLine_Quote].[PricingEffectiveID] "
            sSQL &= ", [SalesOrderLine_Quote].[OnCostFreight] "
            sSQL &= ", [SalesOrderLine_Quote].[TotalWeight] "
            sSQL &= ", [SalesOrderLine_Quote].[TotalVolume] "
            sSQL &= ", [SalesOrderLine_Quote].[UnitPriceDiscPerc] "
            sSQL &= ", [SalesOrderLine_Quote].[SystemPrice] "
            sSQL &= ", [SalesOrderLine_Quote].[ManualCost] "
            sSQL &= ", 0 as PromoDiscValue "
            sSQL &= ", 0 AS ProductCostProvisionalFlag "
            sSQL &= ", 0 AS NonInventory "
            sSQL &= ", 0 AS PurchaseOrderLineID "
            sSQL &= ", '' AS PurchaseOrderNo "
            sSQL &= ", '' as ColorRow "
            sSQL &= ", [Product].[KiloPriced] as ProductKiloPriced "
            sSQL &= ", [Product].[AlwaysPackaged] "
            sSQL &= ", [Product].[PackSize] "
            sSQL &= ", [Product].[NonInventoryItem] AS NonInventoryItem "
            sSQL &= ", [Product].[ProductGroupID] "
            sSQL &= ", [Product].[ProductStyleID] "
            sSQL &= ", [Product].[ShortDescription] AS ProductShortDesc "
            If bInclProductImage = True Then
                sSQL &= ", [Product].[ProductImage] "
            End If
            ' GetSQL_MLField is given the column, the base table alias, its _ML alias and the
            ' output name. The _ML joins below are limited to the current language.
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "Product", "Product_ML", "ProductCode")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "ProductUOMParam", "ProductUOMParam_ML", "ProductUOMCode")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "TaxParam", "TaxParam_ML", "TaxCode")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "Excise", "Excise_ML", "ExciseCode")
            sSQL &= ", [Product].[TraceabilityID] "
            sSQL &= ", ISNULL([Product].[SundryItem], 0) AS SundryItem "
            sSQL &= ", [ProductUOM].[ConversionQty] AS UOMConvQty "
            sSQL &= ", [SalesOrderLine_Quote].[QtyOrdered] AS [OrigQtyOrdered] "
            sSQL &= ", [SalesOrderLine_Quote].[DespatchDate] AS [OrigDespatchDate] "
            sSQL &= ", [SalesOrderLine_Quote].[QtyShipped] AS [OrigQtyShipped] "
            sSQL &= ", [SalesOrderLine_Quote].[UnitPrice] AS [OrigUnitPrice] "
            sSQL &= ", [SalesOrderLine_Quote].[ManualPrice] AS [OrigManualPrice] "
            sSQL &= ", [SalesOrderLine_Quote].[ProductUOMID] AS [OrigProductUOMID] "
            sSQL &= ", [SalesOrderLine_Quote].[DiscPercentage] AS [OrigDiscPercentage] "
            ' Credit notes report an OrigSOHQuantity of 0; other orders report the stored
            ' SOHQuantity.
            sSQL &= ", CASE WHEN SalesOrder_Quote.IsCreditNote = 1 THEN " & vbNewLine
            sSQL &= "       0 " & vbNewLine
            sSQL &= "  ELSE " & vbNewLine
            sSQL &= "       [SalesOrderLine_Quote].[SOHQuantity]"
            sSQL &= "  END AS [OrigSOHQuantity] "
            sSQL &= ", WMS_ProdWH.BinLocationID "
            ' AvailQty is stock on hand minus committed, manufacturing committed and stocktake
            ' quantities, all in stock units from WMS_ProdWH. GetSalesOrderLinesDataset later
            ' recomputes these figures and converts them into each line's unit. With no matching
            ' WMS_ProdWH row, every stock column is NULL.
            sSQL &= ", [WMS_ProdWH].[SOHQty] - [WMS_ProdWH].[CommittedQty] - [WMS_ProdWH].[MFGCommittedQty] - [WMS_ProdWH].[StocktakeQty] AS AvailQty"
            sSQL &= ", [WMS_ProdWH].[SOHQty] AS StockSOHQty "
            sSQL &= ", [WMS_ProdWH].[OnOrderQty] + [WMS_ProdWH].[MFGOnOrderQty] AS StockOnOrderQty "
            sSQL &= ", [WMS_ProdWH].[CommittedQty] + [WMS_ProdWH].[MFGCommittedQty] AS StockCommittedQty "
            sSQL &= ", [WMS_ProdWH].[StocktakeQty] "
            sSQL &= ", [WMS_ProdWH].[MinOrderQty] "
            sSQL &= ", [WMS_ProdWH].[OrderMultiple] "
            sSQL &= ", CAST(0 AS BigInt) AS ProdWHBatchBinID "
            ' DebitLine is 1 for a zero or positive shipped quantity and 0 for a negative one.
            sSQL &= ", CASE WHEN [SalesOrderLine_Quote].[QtyShipped] >= 0 THEN " & vbNewLine
            sSQL &= "       1 " & vbNewLine
            sSQL &= "  ELSE " & vbNewLine
            sSQL &= "       0 " & vbNewLine
            sSQL &= "  END AS DebitLine "
            sSQL &= ", 0 AS LitreUOMID "
            sSQL &= ", 0 AS LitreConversionQty "
            ' TaxRate is treated as a percentage: UnitPrice 10 with TaxRate 15 gives 10 × 1.15 =
            ' 11.5.
            sSQL &= ", [SalesOrderLine_Quote].[UnitPrice] * (1 + ([SalesOrderLine_Quote].[TaxRate] / 100)) AS UnitPriceInclTax "
            sSQL &= ", ProductUOM.UOMID AS ParamUOMID "
            ' SOHProductUOMID is the product's alternate-unit record for its stock unit
            ' (Product.SOH_UOMID). It is found by product and unit, not through the line's own
            ' ProductUOMID.
            sSQL &= ", ProductUOM_SOH.ID AS SOHProductUOMID "
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "ProductUOMParam_SOH", "ProductUOMParam_SOH_ML", "SOHProductUOMCode")
            sSQL &= ", CustProd.ProductCode AS [CustProdCode] "
            sSQL &= ", CustProd.ProductDescription AS [CustProdDesc] "
            sSQL &= ", 0 AS RequiresDelivery "
            sSQL &= ", '' AS RequiresDeliveryDesc "
            sSQL &= ", 0 AS HideOnReceipt "
            sSQL &= ", 0 AS ExcludeFromSalesStats "
            sSQL &= " FROM [SalesOrderLine_Quote] "
            ' Every join is a LEFT JOIN. A line is therefore returned even when its order,
            ' product, unit, tax, excise or stock record is missing, with NULLs in those columns.
            sSQL &= " LEFT JOIN [SalesOrder_Quote] ON SalesOrder_Quote.ID = SalesOrderLine_Quote.SalesOrderID"
            ' Stock comes from the order's warehouse for the line's product, limited to the
            ' WMS_ProdWH row whose PrincipalID is -1.
            sSQL &= " LEFT JOIN [WMS_ProdWH] ON (WMS_ProdWH.WarehouseID = SalesOrder_Quote.WarehouseID "
            sSQL &= " AND WMS_ProdWH.ProductID = SalesOrderLine_Quote.ProductID AND WMS_ProdWH.PrincipalID = "
            sSQL &= -1 & " )"
            sSQL &= " LEFT JOIN [Product] ON [Product].[ID] = [SalesOrderLine_Quote].[ProductID] "
            sSQL &= " LEFT JOIN [Product_ML] ON ([Product_ML].[ProductID] = [Product].[ID] "
            sSQL &= " AND [Product_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "
            sSQL &= " LEFT JOIN [ProdAltUOM] AS [ProductUOM] ON "
            sSQL &= " [ProductUOM].[ID] = [SalesOrderLine_Quote].[ProductUOMID]"
            sSQL &= " LEFT JOIN [Param] AS [ProductUOMParam] ON [ProductUOMParam].[ID] = [ProductUOM].[UOMID] "
            sSQL &= " LEFT JOIN [Param_ML] AS [ProductUOMParam_ML] ON "
            sSQL &= " ([ProductUOMParam_ML].[ParamID] = [ProductUOMParam].[ID]"
            sSQL &= " AND [ProductUOMParam_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "
            sSQL &= " LEFT JOIN [ProdAltUOM] AS [ProductUOM_SOH] ON "
            sSQL &= " [ProductUOM_SOH].[ProductID] = [Product].[ID] AND [ProductUOM_SOH].[UOMID] = [Product].[SOH_UOMID] "
            sSQL &= " LEFT JOIN [Param] AS [ProductUOMParam_SOH] ON [ProductUOMParam_SOH].[ID] = [ProductUOM_SOH].[UOMID] "
            sSQL &= " LEFT JOIN [Param_ML] AS [ProductUOMParam_SOH_ML] ON "
            sSQL &= " ([ProductUOMParam_SOH_ML].[ParamID] = [ProductUOMParam_SOH].[ID]"
            sSQL &= " AND [ProductUOMParam_SOH_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "
            sSQL &= " LEFT JOIN [Param] AS [TaxParam] ON [TaxParam].[ID] = [SalesOrderLine_Quote].[TaxID] "
            sSQL &= " LEFT JOIN [Param_ML] AS [TaxParam_ML] ON ([TaxParam_ML].[ParamID] = [TaxParam].[ID] "
            sSQL &= " AND [TaxParam_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "
            sSQL &= " LEFT JOIN [Param] AS [Excise] ON [Excise].[ID] = [SalesOrderLine_Quote].[ExciseID] "
            sSQL &= " LEFT JOIN [Param_ML] AS [Excise_ML] ON "
            sSQL &= " ([Excise_ML].[ParamID] = [Excise].[ID]"
            sSQL &= " AND [Excise_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "
            ' The customer's own code and description for the product come from the active
            ' WMS_CustomerProduct row for the order's customer. If more than one such row matches,
            ' the line appears once per match.
            sSQL &= " LEFT JOIN [WMS_CustomerProduct] AS [CustProd] ON (" & vbNewLine
            sSQL &= " [CustProd].[ProductID] = [Product].[ID] "
            sSQL &= " AND [CustProd].[Active] = " & YesNoType.Yes
            sSQL &= " AND [CustProd].[CustomerID] = SalesOrder_Quote.CustomerID "
            sSQL &= " ) " & vbNewLine
            sSQL &= " ) AS [SalesOrderLine_Quote] "

            sSQL &= sCondition

        Catch ex As Exception
            ' Same fallback as the other builders: on failure the caller receives a
            ' LogCriticalError call instead of the query.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Returns all lines of one order as objects, in ID order. It loads GetSalesOrderLinesDataset
    ''' and populates one object per row. No rows or a reported connector error give an empty array
    ''' rather than Nothing.
    ''' </summary>
    Public Shared Function GetSalesOrderLines(ByVal lSalesOrderID As Long, ByVal typConnection As clsConnectionVars) As cls_SalesOrderLine()
        Dim typSalesOrderLines() As cls_SalesOrderLine = {}

        Try
            Dim dtsDataset As DataSet
            Dim nCounter As Integer

            dtsDataset = GetSalesOrderLinesDataset(lSalesOrderID, typConnection)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True

                Case TrueFalseErrorType.False
                    ' The array is sized to the row count, and each row index is passed to
                    ' Populate_SalesOrderLine, so element n holds row n.
                    ReDim typSalesOrderLines(dtsDataset.Tables(0).Rows.Count - 1)
                    For nCounter = 0 To dtsDataset.Tables(0).Rows.Count - 1
                        typSalesOrderLines(nCounter) = Populate_SalesOrderLine(dtsDataset, typConnection, nCounter)
                    Next
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typSalesOrderLines
    End Function

    ''' <summary>
    ''' Looks up one line by its ID through the clause overload. When no line has that ID, the
    ''' result is a blank line object.
    ''' </summary>
    Public Shared Function GetSalesOrderLine(ByVal lSalesOrderLineID As Long, ByVal typConnection As clsConnectionVars) As cls_SalesOrderLine
        Dim typSalesOrderLine As cls_SalesOrderLine = New cls_SalesOrderLine

        Try
            typSalesOrderLine = GetSalesOrderLine(" WHERE [ID] = " & lSalesOrderLineID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typSalesOrderLine
    End Function

    ''' <summary>
    ''' Runs GetSQL_SalesOrderLine with sSearchClause as its trailing condition and returns the
    ''' first row only; any further matches are ignored. The clause is raw SQL and must begin with
    ''' WHERE or another keyword valid after the derived table.
    ''' </summary>
    Public Shared Function GetSalesOrderLine(ByVal sSearchClause As String, _
                                        ByVal typConnection As clsConnectionVars) As cls_SalesOrderLine
        Dim typSalesOrderLine As cls_SalesOrderLine = New cls_SalesOrderLine

        Try
            Dim dtsDataset As DataSet
            Dim sSQL As String = ""

            sSQL = GetSQL_SalesOrderLine(typConnection, sSearchClause)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            typSalesOrderLine = Populate_SalesOrderLine(dtsDataset, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typSalesOrderLine
    End Function

    ''' <summary>
    ''' Loads an order's lines sorted by ID, then converts each line's warehouse stock figures from
    ''' stock units into the line's own unit. It also prepares the table for in-memory row adding. A
    ''' connector error returns the dataset untouched after reporting it. A caught exception ends
    ''' the function without a Return, so the caller gets Nothing.
    ''' </summary>
    Public Shared Function GetSalesOrderLinesDataset(ByVal lSalesOrderID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bInclProdImage As Boolean = False) As DataSet
        Try
            Dim dtsDS As DataSet
            Dim sSQL As String = ""

            ' Passes True, so the result includes the ProductImage column.
            sSQL = GetSQL_SalesOrderLine(typConnection, "WHERE SalesOrderID = " & lSalesOrderID & " ORDER BY ID", True)
            dtsDS = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDS)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case Else
                    Dim cnt As Integer
                    Dim cntUOM As Integer

                    Dim lLastProductID As Long
                    Dim lLastProductUOMID As Long
                    Dim dSOHAvailQty As Decimal
                    Dim dStockSOHQty As Decimal
                    Dim dStockCommittedQty As Decimal
                    Dim dStockOnOrderQty As Decimal
                    Dim dStocktakeQty As Decimal
                    Dim dNewSOHQty As Decimal
                    Dim dNewCommittedQty As Decimal
                    Dim dNewStockSOHQty As Decimal
                    Dim dNewOnOrderQty As Decimal
                    Dim dNewStocktakeQty As Decimal
                    Dim dDefaultConvQty As Decimal

                    gcmlFunction.SetDefault(dtsDS, "")
                    gcmlFunction.MakeDefault(dtsDS, "")

                    ' Two views share the same rows. The one sorted by ProductID walks the
                    ' products. The one sorted by ProductUOMID is filtered to one product at a
                    ' time, so its rows come grouped by unit. Edits made through either view
                    ' change the shared rows.
                    Dim dtvSalesOrderLine As DataView = New DataView(dtsDS.Tables(0))
                    dtvSalesOrderLine.Sort = "ProductID"

                    Dim dtvSalesOrderLineUOM As DataView = New DataView(dtsDS.Tables(0))
                    dtvSalesOrderLineUOM.Sort = "ProductUOMID"

                    For cnt = 0 To dtvSalesOrderLine.Count - 1

                        ' All lines of one order use the order's warehouse, so every row of a
                        ' product carries the same stock figures. The figures are read from the
                        ' first row of each product, and each product is handled once. Because the
                        ' view is sorted by ProductID, a product's rows are adjacent, and a change
                        ' of ID marks the next product.
                        If dtvSalesOrderLine.Item(cnt).Item("ProductID") <> lLastProductID Then
                            lLastProductID = dtvSalesOrderLine.Item(cnt).Item("ProductID")
                            dSOHAvailQty = dtvSalesOrderLine.Item(cnt).Item("AvailQty")
                            dStockCommittedQty = dtvSalesOrderLine.Item(cnt).Item("StockCommittedQty")
                            dStockSOHQty = dtvSalesOrderLine.Item(cnt).Item("StockSOHQty")
                            dStockOnOrderQty = dtvSalesOrderLine.Item(cnt).Item("StockOnOrderQty")
                            dStocktakeQty = dtvSalesOrderLine.Item(cnt).Item("StocktakeQty")

                            dtvSalesOrderLineUOM.RowFilter = "ProductID = " & lLastProductID
                            ' The available figure actually converted is stock on hand minus
                            ' StockCommittedQty (ordinary plus manufacturing committed), replacing
                            ' the AvailQty read above. For example, SOH 120 and committed 24 give
                            ' 96.
                            dSOHAvailQty = dStockSOHQty - dStockCommittedQty
                            lLastProductUOMID = 0

                            For cntUOM = 0 To dtvSalesOrderLineUOM.Count - 1
                                ' Rows are sorted by unit, so the divisor is taken from the first
                                ' row of each unit and reused for that unit's following rows. With
                                ' the figures above and UOMConvQty 12: AvailQty becomes 96 / 12 =
                                ' 8, StockSOHQty becomes 10 and StockCommittedQty becomes 2.
                                If lLastProductUOMID <> dtvSalesOrderLineUOM.Item(cntUOM).Item("ProductUOMID") Then
                                    lLastProductUOMID = dtvSalesOrderLineUOM.Item(cntUOM).Item("ProductUOMID")
                                    dDefaultConvQty = dtvSalesOrderLineUOM.Item(cntUOM).Item("UOMConvQty")
                                    ' A zero conversion quantity is skipped to avoid dividing by
                                    ' zero, and gives zero figures.
                                    If dDefaultConvQty <> 0 Then
                                        dNewSOHQty = dSOHAvailQty / dDefaultConvQty
                                        dNewCommittedQty = dStockCommittedQty / dDefaultConvQty
                                        dNewStockSOHQty = dStockSOHQty / dDefaultConvQty
                                        dNewOnOrderQty = dStockOnOrderQty / dDefaultConvQty
                                        dNewStocktakeQty = dStocktakeQty / dDefaultConvQty
                                    Else
                                        dNewSOHQty = 0
                                        dNewCommittedQty = 0
                                        dNewStockSOHQty = 0
                                        dNewOnOrderQty = 0
                                        dNewStocktakeQty = 0
                                    End If
                                End If

                                ' Every row is written from the stock-unit totals captured once
                                ' per product. A row is therefore never divided twice, even when
                                ' several lines share a product and unit.
                                dtvSalesOrderLineUOM.Item(cntUOM).Item("AvailQty") = dNewSOHQty
                                dtvSalesOrderLineUOM.Item(cntUOM).Item("StockCommittedQty") = dNewCommittedQty
                                dtvSalesOrderLineUOM.Item(cntUOM).Item("StockSOHQty") = dNewStockSOHQty
                                dtvSalesOrderLineUOM.Item(cntUOM).Item("StockOnOrderQty") = dNewOnOrderQty
                                dtvSalesOrderLineUOM.Item(cntUOM).Item("StocktakeQty") = dNewStocktakeQty
                            Next
                        End If
                    Next

                    ' AcceptChanges makes the converted values the rows' original values. The
                    ' table then shows no pending edits, and later change tracking starts from
                    ' here.
                    dtsDS.AcceptChanges()

                    '----------SET ID AS AUTONUMBER
                    dtsDS.Tables(0).Columns("ID").DefaultValue = Nothing
                    ' ID becomes an auto-increment column seeded from the current tick count, so
                    ' rows added in memory get generated IDs counting up from that seed. Making ID
                    ' the primary key allows rows to be found by ID and rejects duplicate IDs.
                    dtsDS.Tables(0).Columns("ID").AutoIncrement = True
                    dtsDS.Tables(0).Columns("ID").AutoIncrementSeed = Now.Ticks

                    Dim aryParent(0) As DataColumn
                    aryParent(0) = dtsDS.Tables(0).Columns("ID")
                    dtsDS.Tables(0).PrimaryKey = aryParent
                    '------------------------------------------------------------------

            End Select

            ' After a connector error the dataset is handed back as loaded, once the error has
            ' been reported.
            Return dtsDS
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Implements the AdvancedTextBox lookup: finds one quote line by its own ID or by its order's
    ''' number. The search can optionally be limited to the product whose ID is given as a number in
    ''' sSearch1. On exactly one match it fills lID, sets sCode to the order number and sDescription
    ''' to the customer's debtor number. Zero or several matches return False without touching the
    ''' ByRef values.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Try
            Dim sSQL As String = ""
            sSQL &= " SELECT "
            sSQL &= "  [SalesOrderLine_Quote].[ID] "
            sSQL &= ", [SalesOrder_Quote].[OrderNo] "
            ' The debtor number is taken from the Debtor_ML join, which is limited to the current
            ' language.
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(chlHandler, "DebtorNo", "Debtor", "Debtor_ML", "DebtorNo")
            sSQL &= " FROM "
            sSQL &= " [SalesOrderLine_Quote] "
            sSQL &= " LEFT JOIN [SalesOrder_Quote] ON [SalesOrder_Quote].[ID] = [SalesOrderLine_Quote].[SalesOrderID] "
            sSQL &= " LEFT JOIN Debtor ON Debtor.ID = SalesOrder_Quote.CustomerID "
            sSQL &= " LEFT JOIN Debtor_ML ON (Debtor_ML.DebtorID = Debtor.ID "
            sSQL &= " AND Debtor_ML.LanguageID = " & chlHandler.Language.CurrentLanguageID & ")"
            Select Case eSearch
                Case AdvancedTextBox.eSearchField.ID
                    sSQL &= " WHERE SalesOrderLine_Quote.ID = " & lID

                Case AdvancedTextBox.eSearchField.Code
                    sSQL &= " WHERE SalesOrder_Quote.OrderNo = " & chlHandler.DatabaseObject.Str2SQL(sCode)

                ' A description search asks for line ID -1 instead of searching any text.
                Case AdvancedTextBox.eSearchField.Description
                    sSQL &= " WHERE SalesOrderLine_Quote.ID = -1 "

            End Select
            ' Val turns an empty or non-numeric sSearch1 into 0, which adds no product filter;
            ' "12" restricts the search to ProductID 12.
            If Val(sSearch1) > 0 Then
                sSQL &= " AND SalesOrderLine_Quote.ProductID = " & Val(sSearch1)
            End If

            Dim dsTemp As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dsTemp)
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, vbCritical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    ' A code search returns one row per line of the order. An order with several
                    ' lines therefore yields False unless sSearch1 narrows it to a single line.
                    If dsTemp.Tables(0).Rows.Count > 1 Then
                        Return False
                    End If
            End Select

            ' OrderNo is assigned without ToString, so a NULL order number throws; the exception
            ' is caught and the method returns False.
            sCode = dsTemp.Tables(0).Rows(0).Item("OrderNo")
            sDescription = dsTemp.Tables(0).Rows(0).Item("DebtorNo").ToString
            lID = dsTemp.Tables(0).Rows(0).Item("ID")

            Return True

        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        ' Reached only after a caught exception.
        Return False
    End Function

End Class
