' Maps customer order batch detail rows between the CustomerOrderBatchDetail table and
' cls_CustomerOrderBatchDetail objects, and builds the SQL that keeps warehouse stock figures in
' step with those rows. The GetSQL_ functions only return text for callers to run, often joined
' into one batch. On an exception each of them returns an EXEC LogCriticalError statement instead.
' One large SELECT feeds both loaders, Populate_CustomerOrderBatchDetail reads its columns back
' into objects, and SaveCustomerOrderBatchDetais inserts objects. Stock changes come in mirror
' pairs: rollback functions subtract an order's quantities from batch commitments or bin
' reservations and reapply functions add them back, so a rollback must run while the lines it
' reads still exist.
Option Explicit On

Imports DBConnector
Imports ManageParameters

''' <summary>
''' Every member is Shared, so the class keeps no state of its own. Each call takes a
''' clsConnectionVars, which supplies the connector that formats and runs SQL, the error handler and
''' the current language ID.
''' </summary>
Public Class clsCustomerOrderBatchDetail

    ''' <summary>
    ''' Copies row lRow of the view into a new object, reading columns by name, so the view must
    ''' come from GetSQL_CustomerOrderBatchDetail or a query with the same column names. lRow is a
    ''' Long but is narrowed with CInt, so it must fit an Integer. Any exception goes to Err_Handler
    ''' and is not rethrown, and the partly filled object is still returned. Causes include a
    ''' missing column, a row out of range, or a DBNull in a column assigned without a check. Fields
    ''' after the failing one keep their defaults.
    ''' </summary>
    Public Shared Function Populate_CustomerOrderBatchDetail(ByVal dtvView As DataView, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_CustomerOrderBatchDetail

        Dim typCustomerOrderBatchDetail As New cls_CustomerOrderBatchDetail

        Try

            With dtvView(CInt(lRow))
                typCustomerOrderBatchDetail.ID = .Item("ID")
                typCustomerOrderBatchDetail.CustomerOrderID = .Item("CustomerOrderID")
                typCustomerOrderBatchDetail.CustomerOrderLineID = .Item("CustomerOrderLineID")
                typCustomerOrderBatchDetail.ProductID = .Item("ProductID")
                typCustomerOrderBatchDetail.SerialBatchID = .Item("SerialBatchID")
                ' ToString turns a DBNull SerialBatch into empty text instead of throwing, which
                ' the direct assignments above and below would do.
                typCustomerOrderBatchDetail.SerialBatch = .Item("SerialBatch").ToString()
                typCustomerOrderBatchDetail.QtyOrdered = .Item("QtyOrdered")
                typCustomerOrderBatchDetail.QtyShipped = .Item("QtyShipped")
                ' Only UseByDate and MfgDate are guarded against DBNull. When either is NULL the
                ' field keeps the value the new object starts with, and the insert and update SQL
                ' later write that value through Date2SQL.
                If Not IsDBNull(.Item("UseByDate")) Then typCustomerOrderBatchDetail.UseByDate = .Item("UseByDate")
                typCustomerOrderBatchDetail.GradeID = .Item("GradeID")
                If Not IsDBNull(.Item("MfgDate")) Then typCustomerOrderBatchDetail.MfgDate = .Item("MfgDate")
                typCustomerOrderBatchDetail.ProdWHBatchBinID = .Item("ProdWHBatchBinID")
                typCustomerOrderBatchDetail.SOHQtyOrdered = .Item("SOHQtyOrdered")
                typCustomerOrderBatchDetail.SOHQtyShipped = .Item("SOHQtyShipped")
                typCustomerOrderBatchDetail.PackageID = .Item("PackageID")
                typCustomerOrderBatchDetail.ChargeQuantity = .Item("ChargeQuantity")
                typCustomerOrderBatchDetail.ChargingUOMID = .Item("ChargingUOMID")
                typCustomerOrderBatchDetail.QtyPicked = .Item("QtyPicked")
                typCustomerOrderBatchDetail.PickedFlag = .Item("PickedFlag")
                typCustomerOrderBatchDetail.ScannedFlag = .Item("ScannedFlag")
                typCustomerOrderBatchDetail.SOHQtyAllocated = .Item("SOHQtyAllocated")
                ' BinLocationID comes from the LEFT JOIN to WMS_ProdWHBatchBin and is NULL for a
                ' line with no matching bin. ToString and Val turn that into 0 instead of
                ' throwing. OrigProdWHBatchBinID is the query's copy of ProdWHBatchBinID taken at
                ' load time. Both values go straight into the underscore fields.
                typCustomerOrderBatchDetail._BinLocationID = Val(.Item("BinLocationID").ToString)
                typCustomerOrderBatchDetail._OrigProdWHBatchBinID = Val(.Item("OrigProdWHBatchBinID").ToString)

                ' Runs last because it needs ProductID, which is set above. It makes one
                ' GetProduct call for every row populated.
                typCustomerOrderBatchDetail.Product = clsProduct.GetProduct(typConnection, typCustomerOrderBatchDetail.ProductID, False, True)
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Populate_CustomerOrderBatchDetail = typCustomerOrderBatchDetail
    End Function


    ''' <summary>
    ''' Builds an INSERT for every mapped column except ID, which the database assigns;
    ''' SaveCustomerOrderBatchDetais reads it back through Identity. The column list and the VALUES
    ''' list are matched by position, so a new column must go in the same place in both. The UPDATE
    ''' below uses the same order.
    ''' </summary>
    Public Shared Function GetSQL_Insert_CustomerOrderBatchDetail(ByVal typCustomerOrderBatchDetail As cls_CustomerOrderBatchDetail, ByVal typConnection As clsConnectionVars) As String

        GetSQL_Insert_CustomerOrderBatchDetail = ""

        Try

            With typCustomerOrderBatchDetail

                GetSQL_Insert_CustomerOrderBatchDetail = " INSERT INTO [CustomerOrderBatchDetail] "
                GetSQL_Insert_CustomerOrderBatchDetail &= " ( "
                GetSQL_Insert_CustomerOrderBatchDetail &= "  [CustomerOrderID] "
                GetSQL_Insert_CustomerOrderBatchDetail &= ", [CustomerOrderLineID] "
                GetSQL_Insert_CustomerOrderBatchDetail &= ", [ProductID] "
                GetSQL_Insert_CustomerOrderBatchDetail &= ", [SerialBatchID] "
                GetSQL_Insert_CustomerOrderBatchDetail &= ", [SerialBatch] "
                GetSQL_Insert_CustomerOrderBatchDetail &= ", [QtyOrdered] "
                GetSQL_Insert_CustomerOrderBatchDetail &= ", [QtyShipped] "
                GetSQL_Insert_CustomerOrderBatchDetail &= ", [UseByDate] "
                GetSQL_Insert_CustomerOrderBatchDetail &= ", [GradeID] "
                GetSQL_Insert_CustomerOrderBatchDetail &= ", [MfgDate] "
                GetSQL_Insert_CustomerOrderBatchDetail &= ", [ProdWHBatchBinID] "
                GetSQL_Insert_CustomerOrderBatchDetail &= ", [SOHQtyOrdered] "
                GetSQL_Insert_CustomerOrderBatchDetail &= ", [SOHQtyShipped] "
                GetSQL_Insert_CustomerOrderBatchDetail &= ", [PackageID] "
                GetSQL_Insert_CustomerOrderBatchDetail &= ", [ChargeQuantity] "
                GetSQL_Insert_CustomerOrderBatchDetail &= ", [ChargingUOMID] "
                GetSQL_Insert_CustomerOrderBatchDetail &= ", [QtyPicked] "
                GetSQL_Insert_CustomerOrderBatchDetail &= ", [PickedFlag] "
                GetSQL_Insert_CustomerOrderBatchDetail &= ", [ScannedFlag] "
                GetSQL_Insert_CustomerOrderBatchDetail &= ", [SOHQtyAllocated] "
                GetSQL_Insert_CustomerOrderBatchDetail &= " ) "
                GetSQL_Insert_CustomerOrderBatchDetail &= " VALUES "
                GetSQL_Insert_CustomerOrderBatchDetail &= " ( "
                GetSQL_Insert_CustomerOrderBatchDetail &= "  " & .CustomerOrderID
                GetSQL_Insert_CustomerOrderBatchDetail &= ", " & .CustomerOrderLineID
                GetSQL_Insert_CustomerOrderBatchDetail &= ", " & .ProductID
                GetSQL_Insert_CustomerOrderBatchDetail &= ", " & .SerialBatchID
                ' SerialBatch is the only value passed through Str2SQL, and UseByDate and MfgDate
                ' the only ones passed through Date2SQL. Every other value, the flags included, is
                ' concatenated as its string form.
                GetSQL_Insert_CustomerOrderBatchDetail &= ", " & typConnection.dbcConnector.Str2SQL(.SerialBatch)
                GetSQL_Insert_CustomerOrderBatchDetail &= ", " & .QtyOrdered
                GetSQL_Insert_CustomerOrderBatchDetail &= ", " & .QtyShipped
                GetSQL_Insert_CustomerOrderBatchDetail &= ", " & typConnection.dbcConnector.Date2SQL(.UseByDate)
                GetSQL_Insert_CustomerOrderBatchDetail &= ", " & .GradeID
                GetSQL_Insert_CustomerOrderBatchDetail &= ", " & typConnection.dbcConnector.Date2SQL(.MfgDate)
                GetSQL_Insert_CustomerOrderBatchDetail &= ", " & .ProdWHBatchBinID
                GetSQL_Insert_CustomerOrderBatchDetail &= ", " & .SOHQtyOrdered
                GetSQL_Insert_CustomerOrderBatchDetail &= ", " & .SOHQtyShipped
                GetSQL_Insert_CustomerOrderBatchDetail &= ", " & .PackageID
                GetSQL_Insert_CustomerOrderBatchDetail &= ", " & .ChargeQuantity
                GetSQL_Insert_CustomerOrderBatchDetail &= ", " & .ChargingUOMID
                GetSQL_Insert_CustomerOrderBatchDetail &= ", " & .QtyPicked
                GetSQL_Insert_CustomerOrderBatchDetail &= ", " & .PickedFlag
                GetSQL_Insert_CustomerOrderBatchDetail &= ", " & .ScannedFlag
                GetSQL_Insert_CustomerOrderBatchDetail &= ", " & .SOHQtyAllocated
                GetSQL_Insert_CustomerOrderBatchDetail &= " ) "
            End With

        Catch ex As Exception
            ' On failure the result is replaced, not appended to, so a caller that runs the text
            ' gets a complete LogCriticalError call naming this method instead of half-built SQL.
            ' The other GetSQL_ functions follow the same pattern.
            GetSQL_Insert_CustomerOrderBatchDetail = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Rewrites every mapped column of the row whose ID matches, including CustomerOrderID,
    ''' CustomerOrderLineID and ProductID. The object's ID must therefore be the saved row's ID; an
    ''' unsaved object with ID 0 matches no row. Keep the SET list in step with the INSERT when
    ''' adding columns.
    ''' </summary>
    Public Shared Function GetSQL_Update_CustomerOrderBatchDetail(ByVal typCustomerOrderBatchDetail As cls_CustomerOrderBatchDetail, ByVal typConnection As clsConnectionVars) As String

        GetSQL_Update_CustomerOrderBatchDetail = ""

        Try

            With typCustomerOrderBatchDetail

                GetSQL_Update_CustomerOrderBatchDetail = " UPDATE [CustomerOrderBatchDetail] "
                GetSQL_Update_CustomerOrderBatchDetail &= " SET "
                GetSQL_Update_CustomerOrderBatchDetail &= "  [CustomerOrderID] = " & .CustomerOrderID
                GetSQL_Update_CustomerOrderBatchDetail &= ", [CustomerOrderLineID] = " & .CustomerOrderLineID
                GetSQL_Update_CustomerOrderBatchDetail &= ", [ProductID] = " & .ProductID
                GetSQL_Update_CustomerOrderBatchDetail &= ", [SerialBatchID] = " & .SerialBatchID
                GetSQL_Update_CustomerOrderBatchDetail &= ", [SerialBatch] = " & typConnection.dbcConnector.Str2SQL(.SerialBatch)
                GetSQL_Update_CustomerOrderBatchDetail &= ", [QtyOrdered] = " & .QtyOrdered
                GetSQL_Update_CustomerOrderBatchDetail &= ", [QtyShipped] = " & .QtyShipped
                GetSQL_Update_CustomerOrderBatchDetail &= ", [UseByDate] = " & typConnection.dbcConnector.Date2SQL(.UseByDate)
                GetSQL_Update_CustomerOrderBatchDetail &= ", [GradeID] = " & .GradeID
                GetSQL_Update_CustomerOrderBatchDetail &= ", [MfgDate] = " & typConnection.dbcConnector.Date2SQL(.MfgDate)
                GetSQL_Update_CustomerOrderBatchDetail &= ", [ProdWHBatchBinID] = " & .ProdWHBatchBinID
                GetSQL_Update_CustomerOrderBatchDetail &= ", [SOHQtyOrdered] = " & .SOHQtyOrdered
                GetSQL_Update_CustomerOrderBatchDetail &= ", [SOHQtyShipped] = " & .SOHQtyShipped
                GetSQL_Update_CustomerOrderBatchDetail &= ", [PackageID] = " & .PackageID
                GetSQL_Update_CustomerOrderBatchDetail &= ", [ChargeQuantity] = " & .ChargeQuantity
                GetSQL_Update_CustomerOrderBatchDetail &= ", [ChargingUOMID] = " & .ChargingUOMID
                GetSQL_Update_CustomerOrderBatchDetail &= ", [QtyPicked] = " & .QtyPicked
                GetSQL_Update_CustomerOrderBatchDetail &= ", [PickedFlag] = " & .PickedFlag
                GetSQL_Update_CustomerOrderBatchDetail &= ", [ScannedFlag] = " & .ScannedFlag
                GetSQL_Update_CustomerOrderBatchDetail &= ", [SOHQtyAllocated] = " & .SOHQtyAllocated
                GetSQL_Update_CustomerOrderBatchDetail &= " WHERE "
                GetSQL_Update_CustomerOrderBatchDetail &= " [ID] "
                GetSQL_Update_CustomerOrderBatchDetail &= " = "
                GetSQL_Update_CustomerOrderBatchDetail &= .ID
            End With

        Catch ex As Exception
            GetSQL_Update_CustomerOrderBatchDetail = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    Public Shared Function GetSQL_Delete_CustomerOrderBatchDetail(ByVal typCustomerOrderBatchDetail As cls_CustomerOrderBatchDetail, ByVal typConnection As clsConnectionVars) As String

        ' Only the object's ID is read, so the statement deletes one row by primary key whatever
        ' the other fields hold.
        GetSQL_Delete_CustomerOrderBatchDetail = ""

        Try

            GetSQL_Delete_CustomerOrderBatchDetail = " DELETE [CustomerOrderBatchDetail] "
            GetSQL_Delete_CustomerOrderBatchDetail &= " WHERE "
            GetSQL_Delete_CustomerOrderBatchDetail &= " [ID] = " & typCustomerOrderBatchDetail.ID

        Catch ex As Exception
            GetSQL_Delete_CustomerOrderBatchDetail = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds the shared read query for batch lines. It joins each line to its order, order line,
    ''' product, bin, batch, package and parameter tables, with codes and descriptions translated
    ''' into the current language. sCondition is appended unchanged after the last JOIN, so it must
    ''' start with WHERE and may refer to any joined table or alias. Both loaders pass WHERE
    ''' CustomerOrderBatchDetail.CustomerOrderID = n. Every join is a LEFT JOIN, so each batch line
    ''' gives at least one row even when its bin, batch or package is missing.
    ''' </summary>
    Public Shared Function GetSQL_CustomerOrderBatchDetail(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        GetSQL_CustomerOrderBatchDetail = ""

        Try

            GetSQL_CustomerOrderBatchDetail = " SELECT "
            GetSQL_CustomerOrderBatchDetail &= "  [CustomerOrderBatchDetail].[ID] " & _
                                     vbNewLine
            GetSQL_CustomerOrderBatchDetail &= ", [CustomerOrderBatchDetail].[CustomerOrderID] " & _
                                     vbNewLine
            GetSQL_CustomerOrderBatchDetail &= ", [CustomerOrderBatchDetail].[CustomerOrderLineID] " & _
                                     vbNewLine
            GetSQL_CustomerOrderBatchDetail &= ", [CustomerOrderBatchDetail].[ProductID] " & _
                                     vbNewLine
            GetSQL_CustomerOrderBatchDetail &= ", [CustomerOrderBatchDetail].[SerialBatchID] " & _
                                     vbNewLine
            GetSQL_CustomerOrderBatchDetail &= ", [CustomerOrderBatchDetail].[SerialBatch] " & _
                                     vbNewLine
            GetSQL_CustomerOrderBatchDetail &= ", [CustomerOrderBatchDetail].[QtyOrdered] " & _
                                     vbNewLine
            GetSQL_CustomerOrderBatchDetail &= ", [CustomerOrderBatchDetail].[QtyShipped] " & _
                                     vbNewLine
            GetSQL_CustomerOrderBatchDetail &= ", [CustomerOrderBatchDetail].[UseByDate] " & _
                                     vbNewLine
            GetSQL_CustomerOrderBatchDetail &= ", [CustomerOrderBatchDetail].[GradeID] " & _
                                     vbNewLine
            GetSQL_CustomerOrderBatchDetail &= ", [CustomerOrderBatchDetail].[MfgDate] " & _
                                     vbNewLine
            GetSQL_CustomerOrderBatchDetail &= ", [CustomerOrderBatchDetail].[ProdWHBatchBinID] " & _
                                     vbNewLine
            GetSQL_CustomerOrderBatchDetail &= ", [CustomerOrderBatchDetail].[SOHQtyOrdered] " & _
                                     vbNewLine
            GetSQL_CustomerOrderBatchDetail &= ", [CustomerOrderBatchDetail].[SOHQtyShipped] " & _
                                     vbNewLine
            GetSQL_CustomerOrderBatchDetail &= ", [CustomerOrderBatchDetail].[PackageID] " & _
                                     vbNewLine
            GetSQL_CustomerOrderBatchDetail &= ", [CustomerOrderBatchDetail].[ChargeQuantity] " & _
                                     vbNewLine
            GetSQL_CustomerOrderBatchDetail &= ", [CustomerOrderBatchDetail].[ChargingUOMID] " & _
                                     vbNewLine
            GetSQL_CustomerOrderBatchDetail &= ", [CustomerOrderBatchDetail].[QtyPicked] " & _
                                     vbNewLine
            GetSQL_CustomerOrderBatchDetail &= ", [CustomerOrderBatchDetail].[PickedFlag] " & _
                                     vbNewLine
            GetSQL_CustomerOrderBatchDetail &= ", [CustomerOrderBatchDetail].[ScannedFlag] " & _
                                     vbNewLine
            GetSQL_CustomerOrderBatchDetail &= ", [CustomerOrderBatchDetail].[SOHQtyAllocated] " & _
                                     vbNewLine
            ' OrigSOHQuantity is the larger of the two stock-on-hand quantities; equal values give
            ' SOHQtyOrdered. For example, ordered 10 and shipped 12 give 12, and ordered 10 and
            ' shipped 0 give 10. The commitment rollback and reapply use the same rule, and
            ' GetCustomerOrderBatchDetails adds this value to AvailQty.
            GetSQL_CustomerOrderBatchDetail &= ", CASE WHEN [CustomerOrderBatchDetail].[SOHQtyShipped] > [CustomerOrderBatchDetail].[SOHQtyOrdered] THEN" & _
                                     vbNewLine
            GetSQL_CustomerOrderBatchDetail &= "      [CustomerOrderBatchDetail].[SOHQtyShipped] " & _
                                     vbNewLine
            GetSQL_CustomerOrderBatchDetail &= "  ELSE " & _
                                     vbNewLine
            GetSQL_CustomerOrderBatchDetail &= "      [CustomerOrderBatchDetail].[SOHQtyOrdered] " & _
                                     vbNewLine
            GetSQL_CustomerOrderBatchDetail &= "  END AS OrigSOHQuantity " & _
                                     vbNewLine
            ' The Orig columns and PrevReservedQty repeat the current values under other names, so
            ' the loaded rows carry a copy of the line as it stood when read. Populate reads
            ' OrigProdWHBatchBinID back into _OrigProdWHBatchBinID.
            GetSQL_CustomerOrderBatchDetail &= ", [CustomerOrderBatchDetail].[GradeID] AS [OrigGradeID] " & _
                                     vbNewLine
            GetSQL_CustomerOrderBatchDetail &= ", [CustomerOrderBatchDetail].ProductID AS [OrigProductID] " & _
                                     vbNewLine
            GetSQL_CustomerOrderBatchDetail &= ", [CustomerOrderBatchDetail].[SerialBatch] AS [OrigSerialBatch] " & _
                                     vbNewLine
            GetSQL_CustomerOrderBatchDetail &= ", [CustomerOrderBatchDetail].[ProdWHBatchBinID] AS [OrigProdWHBatchBinID] " & _
                                     vbNewLine
            GetSQL_CustomerOrderBatchDetail &= ", [CustomerOrderBatchDetail].[PackageID] AS [OrigPackageID] " & _
                                                vbNewLine
            GetSQL_CustomerOrderBatchDetail &= ", [CustomerOrderBatchDetail].[SOHQtyOrdered] AS [OrigSOHQtyOrdered] " & _
                                     vbNewLine
            GetSQL_CustomerOrderBatchDetail &= ", [CustomerOrderBatchDetail].[SOHQtyShipped] AS [OrigSOHQtyShipped] " & _
                                     vbNewLine
            GetSQL_CustomerOrderBatchDetail &= ", [CustomerOrderBatchDetail].[SOHQtyShipped] AS [PrevReservedQty] "
            GetSQL_CustomerOrderBatchDetail &= ", [CustomerOrderBatchDetail].[SerialBatchID] AS [OrigSerialBatchID] " & _
                                     vbNewLine
            GetSQL_CustomerOrderBatchDetail &= ", Product.Code AS BinProductCode " & _
                                     vbNewLine
            GetSQL_CustomerOrderBatchDetail &= ", Product.LongDescription AS BinProductDescription " & _
                                     vbNewLine
            ' A bin location ID of -99 is not looked up. Its code shows as '?????' and its
            ' description as the translated 'Short Stock location' text from the TRANSLATIONS
            ' parameters. Any other bin gets the multilingual field that GetSQL_MLField builds
            ' over WMS_BinLocation and WMS_BinLocation_ML.
            GetSQL_CustomerOrderBatchDetail &= ", CASE WHEN WMS_ProdWHBatchBin.BinLocationID = -99 THEN " & _
                                     vbNewLine
            GetSQL_CustomerOrderBatchDetail &= "         '?????'" & vbNewLine & "ELSE " & vbNewLine & "         " & _
            clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "WMS_BinLocation", "WMS_BinLocation_ML", "") & "END AS BinLocationCode "

            GetSQL_CustomerOrderBatchDetail &= ", CASE WHEN WMS_ProdWHBatchBin.BinLocationID = -99 THEN " & _
                                     vbNewLine
            ' The translated text is fetched once while the SQL is built, not for each row, and is
            ' embedded as a literal through Str2SQL.
            GetSQL_CustomerOrderBatchDetail &= "         " & typConnection.dbcConnector.Str2SQL( _
            clsParamVar.GetValue(typConnection, "TRANSLATIONS", ReturnTypes.Code, _
            "Short Stock location", ReturnTypes.Description, False, False)) & vbNewLine & "ELSE " & _
            vbNewLine & "         " & _
            clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "WMS_BinLocation", "WMS_BinLocation_ML", "") & "END AS BinLocationDesc "

            ' The table names passed here must match the GradeParam and GradeParam_ML aliases in
            ' the JOINs below. GradeCode and OrigGradeCode come from the same join, so both hold
            ' the code of the grade the line has when loaded.
            GetSQL_CustomerOrderBatchDetail &= "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "GradeParam", "GradeParam_ML", "GradeCode")
            GetSQL_CustomerOrderBatchDetail &= "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "GradeParam", "GradeParam_ML", "OrigGradeCode")
            GetSQL_CustomerOrderBatchDetail &= "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "GradeParam", "GradeParam_ML", "GradeDesc")

            GetSQL_CustomerOrderBatchDetail &= ", [WMS_ProdWHBatchBin].[BinLocationID] " & _
                                     vbNewLine
            ' AvailQty depends on how specific the line is. A line with a bin gets that bin's
            ' SOHQty minus ReservedQty; for example, SOHQty 80 and ReservedQty 30 give 50. A line
            ' with only a batch gets the batch's SOHQty minus CommittedQty. Any other line gets
            ' the stock of all batches of its product and grade in the order's warehouse, less a
            ' reserved figure.
            GetSQL_CustomerOrderBatchDetail &= ", CASE WHEN CustomerOrderBatchDetail.ProdWHBatchBinID > 0 THEN " & _
                                     vbNewLine
            GetSQL_CustomerOrderBatchDetail &= "      [WMS_ProdWHBatchBin].[SOHQty] - [WMS_ProdWHBatchBin].[ReservedQty] " & _
                                     vbNewLine
            GetSQL_CustomerOrderBatchDetail &= "  WHEN CustomerOrderBatchDetail.SerialBatchID > 0 THEN " & vbNewLine

            GetSQL_CustomerOrderBatchDetail &= "      [WMS_ProdWHBatch].[SOHQty] - [WMS_ProdWHBatch].[CommittedQty] " & vbNewLine
            GetSQL_CustomerOrderBatchDetail &= "  ELSE " & vbNewLine
            ' If no batch matches the product, warehouse and grade, SUM returns NULL, and
            ' subtracting from NULL makes the whole AvailQty NULL.
            GetSQL_CustomerOrderBatchDetail &= "     (SELECT SUM(SOHQty) FROM WMS_ProdWHBatch WHERE WMS_ProdWHBatch.ProductID = CustomerOrderLine.ProductID " & vbNewLine
            GetSQL_CustomerOrderBatchDetail &= "        AND WMS_ProdWHBatch.WarehouseID = CustomerOrder.WarehouseID AND WMS_ProdWHBatch.GradeID = CustomerOrderBatchDetail.GradeID) " & vbNewLine
            GetSQL_CustomerOrderBatchDetail &= "       - " & vbNewLine
            ' Grade 0 subtracts the product-warehouse ReservedQty from the WMS_ProdWH join. Any
            ' other grade subtracts the QtyOrdered total of batch lines with the same grade, on
            ' orders in an outstanding status for the same warehouse, principal and product. Those
            ' QtyOrdered values are summed as stored, not as stock-on-hand quantities.
            GetSQL_CustomerOrderBatchDetail &= "      CASE WHEN CustomerOrderBatchDetail.GradeID = 0 THEN " & vbNewLine
            GetSQL_CustomerOrderBatchDetail &= "         WMS_ProdWH.ReservedQty " & vbNewLine
            GetSQL_CustomerOrderBatchDetail &= "      ELSE " & vbNewLine
            GetSQL_CustomerOrderBatchDetail &= "         (SELECT SUM(InnerBatch.QtyOrdered) FROM CustomerOrder AS InnerOrder" & vbNewLine
            GetSQL_CustomerOrderBatchDetail &= "          INNER JOIN CustomerOrderLine AS InnerOrderLine ON InnerOrderLine.CustomerOrderID = InnerOrder.ID" & vbNewLine
            GetSQL_CustomerOrderBatchDetail &= "          INNER JOIN CustomerOrderBatchDetail AS InnerBatch ON InnerBatch.CustomerOrderLineID = InnerOrderLine.ID" & vbNewLine

            ' The status list is rebuilt through GetOutstandingStatusIDs each time this SQL is
            ' built.
            GetSQL_CustomerOrderBatchDetail &= "          WHERE InnerOrder.OperationalStatusID IN (" & GetOutstandingStatusIDs(typConnection) & ")" & vbNewLine
            GetSQL_CustomerOrderBatchDetail &= "          AND InnerOrder.WarehouseID = [CustomerOrder].WarehouseID" & vbNewLine
            GetSQL_CustomerOrderBatchDetail &= "          AND InnerOrder.PrincipalID = [CustomerOrder].PrincipalID" & vbNewLine
            GetSQL_CustomerOrderBatchDetail &= "          AND InnerOrderLine.ProductID = [CustomerOrderLine].ProductID" & vbNewLine
            GetSQL_CustomerOrderBatchDetail &= "          AND InnerBatch.GradeID = [CustomerOrderBatchDetail].GradeID) " & vbNewLine

            GetSQL_CustomerOrderBatchDetail &= "      END"
            GetSQL_CustomerOrderBatchDetail &= "  END AS [AvailQty] " & _
                                     vbNewLine
            GetSQL_CustomerOrderBatchDetail &= ", CustomerOrderLine.ProductUOMID " & _
                                     vbNewLine
            ' ReservedQty is the bin's reservation for a line with a bin and 0 for any other line.
            GetSQL_CustomerOrderBatchDetail &= ", CASE WHEN CustomerOrderBatchDetail.ProdWHBatchBinID > 0 THEN " & _
                                     vbNewLine
            GetSQL_CustomerOrderBatchDetail &= "      [WMS_ProdWHBatchBin].[ReservedQty] " & _
                                     vbNewLine
            GetSQL_CustomerOrderBatchDetail &= "  ELSE " & _
                                     vbNewLine
            GetSQL_CustomerOrderBatchDetail &= "      0 "
            GetSQL_CustomerOrderBatchDetail &= "  END AS [ReservedQty] " & _
                                     vbNewLine
            GetSQL_CustomerOrderBatchDetail &= ", [WMS_ProdWHBatchBin].[LastReceiptDate] " & _
                                     vbNewLine
            ' A line with no package, or a package with no pallet number, gets an empty PalletNo
            ' rather than NULL.
            GetSQL_CustomerOrderBatchDetail &= ", CASE WHEN WMS_Package.PalletNo IS NULL THEN '' ELSE WMS_Package.PalletNo END AS [PalletNo] " & _
                                     vbNewLine
            ' The package type description and the charging UOM code fall back to the base Param
            ' values when no translation row exists for the current language.
            GetSQL_CustomerOrderBatchDetail &= ", ISNULL(P_PackageType_ML.Description, P_PackageType.Description) AS PackageType " & _
                                     vbNewLine
            GetSQL_CustomerOrderBatchDetail &= ", ISNULL(P_ChargeUOM_ML.Code, P_ChargeUOM.Code) AS ChargingUOMCode " & _
                                     vbNewLine
            ' IncludeSlipsheetCode comes from the YESNO parameter whose NumField1 equals the
            ' package's IncludeSlipsheet value. It is NULL for lines without a package.
            GetSQL_CustomerOrderBatchDetail &= ", [P_IncludeSlipsheet].Code AS IncludeSlipsheetCode "
            GetSQL_CustomerOrderBatchDetail &= " FROM [CustomerOrderBatchDetail] " & _
                                     vbNewLine
            GetSQL_CustomerOrderBatchDetail &= " LEFT JOIN CustomerOrder ON CustomerOrder.ID = CustomerOrderBatchDetail.CustomerOrderID " & _
                                    vbNewLine
            GetSQL_CustomerOrderBatchDetail &= " LEFT JOIN CustomerOrderLine ON CustomerOrderLine.ID = CustomerOrderBatchDetail.CustomerOrderLineID " & _
                                     vbNewLine
            GetSQL_CustomerOrderBatchDetail &= " LEFT JOIN [Param] AS [GradeParam] " & _
                                     "ON [GradeParam].[ID] = [CustomerOrderBatchDetail].[GradeID] " & _
                                     vbNewLine
            ' The current language ID is concatenated into the ON clause, so the _ML join only
            ' picks up translations in that language and leaves the columns NULL when none exist.
            GetSQL_CustomerOrderBatchDetail &= " LEFT JOIN [Param_ML] AS [GradeParam_ML] ON [GradeParam_ML].[ParamID] = [GradeParam].[ID] AND [GradeParam_ML].[LanguageID] = " & _
            typConnection.chlHandler.Language.CurrentLanguageID & vbNewLine

            GetSQL_CustomerOrderBatchDetail &= " LEFT JOIN [WMS_ProdWHBatchBin] " & _
                                     "ON [WMS_ProdWHBatchBin].[ID] = [CustomerOrderBatchDetail].[ProdWHBatchBinID] " & _
                                      vbNewLine
            ' Product is joined on the batch line's own ProductID. BinProductCode and
            ' BinProductDescription therefore describe the line's product, which
            ' GetSQL_UpdateReservations shows can differ from the order line's.
            GetSQL_CustomerOrderBatchDetail &= " LEFT JOIN Product ON Product.ID = CustomerOrderBatchDetail.ProductID " & _
                                     vbNewLine
            GetSQL_CustomerOrderBatchDetail &= " LEFT JOIN [WMS_ProdWHBatch] " & _
                                     "ON [WMS_ProdWHBatch].[ID] = [CustomerOrderBatchDetail].[SerialBatchID] " & _
                                     vbNewLine
            GetSQL_CustomerOrderBatchDetail &= " LEFT JOIN [WMS_BinLocation] " & _
                                     "ON [WMS_BinLocation].[ID] = [WMS_ProdWHBatchBin].[BinLocationID] " & _
                                     vbNewLine

            GetSQL_CustomerOrderBatchDetail &= " LEFT JOIN [WMS_BinLocation_ML] " & _
                                     "ON [WMS_BinLocation_ML].[WMS_BinLocationID] = [WMS_BinLocation].[ID] AND [WMS_BinLocation_ML].[LanguageID] = " & _
                                     typConnection.chlHandler.Language.CurrentLanguageID & vbNewLine

            GetSQL_CustomerOrderBatchDetail &= " LEFT JOIN WMS_Package ON CustomerOrderBatchDetail.PackageID = WMS_Package.ID " & _
                                     vbNewLine
            GetSQL_CustomerOrderBatchDetail &= " LEFT JOIN Param AS P_PackageType ON P_PackageType.ID = WMS_Package.PackageTypeID " & _
                                     vbNewLine

            GetSQL_CustomerOrderBatchDetail &= " LEFT JOIN Param_ML AS P_PackageType_ML ON P_PackageType_ML.ParamID = P_PackageType.ID AND P_PackageType_ML.LanguageID = " & _
                typConnection.chlHandler.Language.CurrentLanguageID & vbNewLine

            GetSQL_CustomerOrderBatchDetail &= " LEFT JOIN Param AS P_ChargeUOM ON P_ChargeUOM.ID = CustomerOrderBatchDetail.ChargingUOMID " & _
                                     vbNewLine
            GetSQL_CustomerOrderBatchDetail &= " LEFT JOIN Param_ML AS P_ChargeUOM_ML ON P_ChargeUOM_ML.ParamID = P_ChargeUOM.ID AND P_ChargeUOM_ML.LanguageID = " & _
                typConnection.chlHandler.Language.CurrentLanguageID & vbNewLine

            ' WMS_ProdWH is matched on the order line's product and the order's warehouse and
            ' principal. It is read only by the grade-0 branch of AvailQty.
            GetSQL_CustomerOrderBatchDetail &= " LEFT JOIN WMS_ProdWH ON WMS_ProdWH.ProductID = CustomerOrderLine.ProductID AND WMS_ProdWH.WarehouseID = CustomerOrder.WarehouseID AND WMS_ProdWH.PrincipalID = CustomerOrder.PrincipalID "

            GetSQL_CustomerOrderBatchDetail &= " LEFT JOIN Param AS P_IncludeSlipsheet ON P_IncludeSlipsheet.Param = 'YESNO' AND P_IncludeSlipsheet.NumField1 = WMS_Package.Includeslipsheet "

            GetSQL_CustomerOrderBatchDetail &= sCondition


        Catch ex As Exception
            GetSQL_CustomerOrderBatchDetail = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns the IDs of five CUSTOMER_ORDER_PHYSICAL_STATUS parameters, looked up by the values 1
    ''' to 5 against NumField1, as a comma-separated list for an SQL IN (...) clause. Each call
    ''' repeats the five clsParamVar lookups. If a lookup throws, the error goes to Err_Handler and
    ''' the list built so far is returned. A failure on the third lookup, for instance, returns only
    ''' the first two IDs, and a failure on the first returns an empty list.
    ''' </summary>
    Private Shared Function GetOutstandingStatusIDs(ByVal typConnection As clsConnectionVars) As String

        Dim sOutstandingStatus As String = ""
        Try
            sOutstandingStatus &= clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", _
            1, ReturnTypes.NumField1, False)
            sOutstandingStatus &= ", " & clsParamVar.GetID(typConnection, _
            "CUSTOMER_ORDER_PHYSICAL_STATUS", 2, ReturnTypes.NumField1, False)
            sOutstandingStatus &= ", " & clsParamVar.GetID(typConnection, _
            "CUSTOMER_ORDER_PHYSICAL_STATUS", _
            3, ReturnTypes.NumField1, False)
            sOutstandingStatus &= ", " & clsParamVar.GetID(typConnection, _
            "CUSTOMER_ORDER_PHYSICAL_STATUS", _
            4, ReturnTypes.NumField1, False)
            sOutstandingStatus &= ", " & clsParamVar.GetID(typConnection, _
            "CUSTOMER_ORDER_PHYSICAL_STATUS", _
            5, ReturnTypes.NumField1, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        GetOutstandingStatusIDs = sOutstandingStatus

    End Function

    ''' <summary>
    ''' Builds an UPDATE that lowers WMS_ProdWHBatch.CommittedQty by what the order's batch lines
    ''' hold against each batch, using the larger of SOHQtyShipped and SOHQtyOrdered per line.
    ''' GetSQL_ReApplyCommitmentsBatch is its mirror. Running this, changing the lines, and then
    ''' reapplying moves CommittedQty by the difference. For example, a line ordered 10 and shipped
    ''' 12 is rolled back by 12; if it is then edited to ordered 15 and shipped 0, the reapply adds
    ''' 15, a net change of +3.
    ''' </summary>
    Public Shared Function GetSQL_RollbackCommitmentsBatch(ByVal lCustomerOrderID As Long, ByVal typConnection As clsConnectionVars) As String

        GetSQL_RollbackCommitmentsBatch = ""

        Try

            GetSQL_RollbackCommitmentsBatch &= "  UPDATE "
            GetSQL_RollbackCommitmentsBatch &= " [WMS_ProdWHBatch] " & _
                                     vbNewLine
            GetSQL_RollbackCommitmentsBatch &= " SET " & _
                                     vbNewLine
            GetSQL_RollbackCommitmentsBatch &= " [CommittedQty] = [CommittedQty] - [CustomerOrderBatchDetail].[SOHQuantity] " & _
                                     vbNewLine
            GetSQL_RollbackCommitmentsBatch &= " FROM " & _
                                     vbNewLine
            GetSQL_RollbackCommitmentsBatch &= "  ( " & _
                                     vbNewLine
            GetSQL_RollbackCommitmentsBatch &= "       [WMS_ProdWHBatch] " & _
                                     vbNewLine
            GetSQL_RollbackCommitmentsBatch &= "   	INNER JOIN " & _
                                     vbNewLine
            GetSQL_RollbackCommitmentsBatch &= "        ( SELECT " & _
                                     vbNewLine
            GetSQL_RollbackCommitmentsBatch &= "            Sum(CASE WHEN [CustomerOrderBatchDetail].[SOHQtyShipped] > [CustomerOrderBatchDetail].[SOHQtyOrdered] THEN" & _
                             vbNewLine
            GetSQL_RollbackCommitmentsBatch &= "               [CustomerOrderBatchDetail].[SOHQtyShipped] " & _
                                     vbNewLine
            GetSQL_RollbackCommitmentsBatch &= "            ELSE " & vbNewLine
            GetSQL_RollbackCommitmentsBatch &= "               [CustomerOrderBatchDetail].[SOHQtyOrdered] " & vbNewLine
            GetSQL_RollbackCommitmentsBatch &= "            END) as SOHQuantity, " & vbNewLine
            ' Each line's batch is found through its bin first. When the bin matches a
            ' WMS_ProdWHBatch row on product, principal, serial/batch, grade, both dates and
            ' warehouse, that batch ID is used. Otherwise, including for lines with no bin, the
            ' line's own SerialBatchID is used.
            GetSQL_RollbackCommitmentsBatch &= "            CASE WHEN Batch.ID IS NOT NULL THEN" & vbNewLine
            GetSQL_RollbackCommitmentsBatch &= "               Batch.ID " & vbNewLine
            GetSQL_RollbackCommitmentsBatch &= "            ELSE " & vbNewLine
            GetSQL_RollbackCommitmentsBatch &= "               [CustomerOrderBatchDetail].[SerialBatchID] "
            GetSQL_RollbackCommitmentsBatch &= "            END AS SerialBatchID "
            GetSQL_RollbackCommitmentsBatch &= "          FROM " & _
                                     vbNewLine
            GetSQL_RollbackCommitmentsBatch &= "             [CustomerOrderBatchDetail] " & _
                                     vbNewLine
            GetSQL_RollbackCommitmentsBatch &= "          LEFT JOIN WMS_ProdWHBatchBin AS [Bin] ON Bin.ID = CustomerOrderBatchDetail.ProdWHBatchBinID " & _
                                     vbNewLine
            GetSQL_RollbackCommitmentsBatch &= "          LEFT JOIN WMS_ProdWHBatch AS Batch ON Batch.ProductID = Bin.ProductID AND Batch.PrincipalID = Bin.PrincipalID " & _
                                     vbNewLine
            GetSQL_RollbackCommitmentsBatch &= "          AND Batch.Serial_Batch = Bin.Serial_Batch AND Batch.GradeID = Bin.GradeID "
            ' Dates need the explicit NULL-to-NULL match because = is never true when either side
            ' is NULL. Without it, a bin and a batch that both lack a use-by or manufacturing date
            ' would not pair.
            GetSQL_RollbackCommitmentsBatch &= "          AND (Batch.UseByDate = Bin.UseByDate OR (Bin.UseByDate IS NULL AND Batch.UseByDate IS NULL)) "
            GetSQL_RollbackCommitmentsBatch &= "          AND (Batch.MfgDate = Bin.MfgDate OR (Bin.MfgDate IS NULL AND Batch.MfgDate IS NULL)) "
            GetSQL_RollbackCommitmentsBatch &= "          AND Batch.WarehouseID = Bin.WarehouseID "
            GetSQL_RollbackCommitmentsBatch &= " 		   WHERE [CustomerOrderBatchDetail].[CustomerOrderID] = " & lCustomerOrderID & _
                                     vbNewLine
            ' In SQL Server a select alias is not allowed in GROUP BY, so [SerialBatchID] here is
            ' the line's source column. Together with Batch.ID it gives one summed row for each
            ' pair of line batch and resolved batch.
            GetSQL_RollbackCommitmentsBatch &= " 		   GROUP BY [SerialBatchID], Batch.ID " & _
                                     vbNewLine
            GetSQL_RollbackCommitmentsBatch &= " 	     ) AS [CustomerOrderBatchDetail] " & _
                                    vbNewLine
            GetSQL_RollbackCommitmentsBatch &= "  	    ON " & _
                                     vbNewLine
            GetSQL_RollbackCommitmentsBatch &= "  	    ( " & _
                                     vbNewLine
            ' The INNER JOIN leaves batches that no line of this order resolves to unchanged.
            GetSQL_RollbackCommitmentsBatch &= "  		   [WMS_ProdWHBatch].[ID] = [CustomerOrderBatchDetail].[SerialBatchID]"
            GetSQL_RollbackCommitmentsBatch &= "       ) " & _
                                     vbNewLine
            GetSQL_RollbackCommitmentsBatch &= "  ) " & _
                                     vbNewLine

        Catch ex As Exception
            GetSQL_RollbackCommitmentsBatch = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' The same statement as GetSQL_RollbackCommitmentsBatch, but it raises CommittedQty instead of
    ''' lowering it. The batch matching and grouping must stay identical in both, or a rollback and
    ''' reapply over unchanged lines will not cancel out.
    ''' </summary>
    Public Shared Function GetSQL_ReApplyCommitmentsBatch(ByVal lCustomerOrderID As Long, ByVal typConnection As clsConnectionVars) As String

        GetSQL_ReApplyCommitmentsBatch = ""

        Try

            GetSQL_ReApplyCommitmentsBatch &= "  UPDATE "
            GetSQL_ReApplyCommitmentsBatch &= " [WMS_ProdWHBatch] " & _
                                     vbNewLine
            GetSQL_ReApplyCommitmentsBatch &= " SET " & _
                                     vbNewLine
            GetSQL_ReApplyCommitmentsBatch &= " [CommittedQty] = [CommittedQty] + [CustomerOrderBatchDetail].[SOHQuantity] " & _
                                     vbNewLine
            GetSQL_ReApplyCommitmentsBatch &= " FROM " & _
                                     vbNewLine
            GetSQL_ReApplyCommitmentsBatch &= "  ( " & _
                                     vbNewLine
            GetSQL_ReApplyCommitmentsBatch &= "       [WMS_ProdWHBatch] " & _
                                     vbNewLine
            GetSQL_ReApplyCommitmentsBatch &= "   	INNER JOIN " & _
                                     vbNewLine
            GetSQL_ReApplyCommitmentsBatch &= "        ( SELECT " & _
                                     vbNewLine
            GetSQL_ReApplyCommitmentsBatch &= "            Sum(CASE WHEN [CustomerOrderBatchDetail].[SOHQtyShipped] > [CustomerOrderBatchDetail].[SOHQtyOrdered] THEN" & _
                             vbNewLine
            GetSQL_ReApplyCommitmentsBatch &= "               [CustomerOrderBatchDetail].[SOHQtyShipped] " & _
                                     vbNewLine
            GetSQL_ReApplyCommitmentsBatch &= "            ELSE " & vbNewLine
            GetSQL_ReApplyCommitmentsBatch &= "               [CustomerOrderBatchDetail].[SOHQtyOrdered] " & vbNewLine
            GetSQL_ReApplyCommitmentsBatch &= "            END) as SOHQuantity, " & vbNewLine
            GetSQL_ReApplyCommitmentsBatch &= "            CASE WHEN Batch.ID IS NOT NULL THEN" & vbNewLine
            GetSQL_ReApplyCommitmentsBatch &= "               Batch.ID " & vbNewLine
            GetSQL_ReApplyCommitmentsBatch &= "            ELSE " & vbNewLine
            GetSQL_ReApplyCommitmentsBatch &= "               [CustomerOrderBatchDetail].[SerialBatchID] "
            GetSQL_ReApplyCommitmentsBatch &= "            END AS SerialBatchID "
            GetSQL_ReApplyCommitmentsBatch &= "          FROM " & _
                                     vbNewLine
            GetSQL_ReApplyCommitmentsBatch &= "             [CustomerOrderBatchDetail] " & _
                                     vbNewLine
            GetSQL_ReApplyCommitmentsBatch &= "          LEFT JOIN WMS_ProdWHBatchBin AS [Bin] ON Bin.ID = CustomerOrderBatchDetail.ProdWHBatchBinID " & _
                                     vbNewLine
            GetSQL_ReApplyCommitmentsBatch &= "          LEFT JOIN WMS_ProdWHBatch AS Batch ON Batch.ProductID = Bin.ProductID AND Batch.PrincipalID = Bin.PrincipalID " & _
                                vbNewLine
            GetSQL_ReApplyCommitmentsBatch &= "          AND Batch.Serial_Batch = Bin.Serial_Batch AND Batch.GradeID = Bin.GradeID "
            GetSQL_ReApplyCommitmentsBatch &= "          AND (Batch.UseByDate = Bin.UseByDate OR (Bin.UseByDate IS NULL AND Batch.UseByDate IS NULL)) "
            GetSQL_ReApplyCommitmentsBatch &= "          AND (Batch.MfgDate = Bin.MfgDate OR (Bin.MfgDate IS NULL AND Batch.MfgDate IS NULL)) "
            GetSQL_ReApplyCommitmentsBatch &= "          AND Batch.WarehouseID = Bin.WarehouseID "
            GetSQL_ReApplyCommitmentsBatch &= " 		   WHERE [CustomerOrderBatchDetail].[CustomerOrderID] = " & lCustomerOrderID & _
                                     vbNewLine
            GetSQL_ReApplyCommitmentsBatch &= " 		   GROUP BY [SerialBatchID], Batch.ID " & _
                                     vbNewLine
            GetSQL_ReApplyCommitmentsBatch &= " 	     ) AS [CustomerOrderBatchDetail] " & _
                                    vbNewLine
            GetSQL_ReApplyCommitmentsBatch &= "  	    ON " & _
                                     vbNewLine
            GetSQL_ReApplyCommitmentsBatch &= "  	    ( " & _
                                     vbNewLine
            GetSQL_ReApplyCommitmentsBatch &= "  		   [WMS_ProdWHBatch].[ID] = [CustomerOrderBatchDetail].[SerialBatchID]"
            GetSQL_ReApplyCommitmentsBatch &= "       ) " & _
                                     vbNewLine
            GetSQL_ReApplyCommitmentsBatch &= "  ) " & _
                                     vbNewLine

        Catch ex As Exception
            GetSQL_ReApplyCommitmentsBatch = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds SQL that lowers WMS_ProdWHBatchBin.ReservedQty by the order's SOHQtyShipped totals
    ''' and can then delete all of the order's batch lines. Only lines with ProdWHBatchBinID &gt; 0
    ''' count, and bins whose BinLocationID is -99 are never changed. bWasPicked chooses which bins
    ''' are reduced: the matching rows in the dispatch bin, or the lines' own bins.
    ''' </summary>
    Public Shared Function GetSQL_RollbackReservations(ByVal lCustomerOrderID As Long, _
    ByVal bWasPicked As Boolean, ByVal lDispatchBinID As Long, _
    ByVal bDoNotDelete As Boolean, ByVal typConnection As clsConnectionVars) As String

        GetSQL_RollbackReservations = ""

        Try

            If bWasPicked Then

                ' Picked stock: lines are grouped by their source bin's product, serial/batch,
                ' use-by and manufacturing dates, together with the line's grade. Each group's
                ' shipped total is taken off the bin row in lDispatchBinID that has the same
                ' attributes. For example, two lines shipping 4 and 6 of one batch from different
                ' source bins reduce the matching dispatch bin row by 10.
                GetSQL_RollbackReservations &= "UPDATE " & vbNewLine
                GetSQL_RollbackReservations &= "	[WMS_ProdWHBatchBin] " & vbNewLine
                GetSQL_RollbackReservations &= "SET " & vbNewLine
                GetSQL_RollbackReservations &= "	[ReservedQty] = [ReservedQty] - [Lines].[SOHQuantity] " & vbNewLine
                GetSQL_RollbackReservations &= "FROM " & vbNewLine
                GetSQL_RollbackReservations &= " 	WMS_ProdWHBatchBin " & vbNewLine
                GetSQL_RollbackReservations &= "INNER JOIN ( " & vbNewLine
                GetSQL_RollbackReservations &= "	SELECT " & vbNewLine
                GetSQL_RollbackReservations &= "         Sum([CustomerOrderBatchDetail].[SOHQtyShipped]) as SOHQuantity " & vbNewLine
                GetSQL_RollbackReservations &= "		, WMS_ProdWHBatchBin.Serial_Batch AS SerialBatch " & vbNewLine
                GetSQL_RollbackReservations &= "		, WMS_ProdWHBatchBin.ProductID " & vbNewLine
                GetSQL_RollbackReservations &= "		, CustomerOrderBatchDetail.GradeID " & vbNewLine
                GetSQL_RollbackReservations &= "       , WMS_ProdWHBatchBin.UseByDate " & vbNewLine
                GetSQL_RollbackReservations &= "       , WMS_ProdWHBatchBin.MfgDate " & vbNewLine
                GetSQL_RollbackReservations &= "	FROM " & vbNewLine
                GetSQL_RollbackReservations &= "		CustomerOrderBatchDetail " & vbNewLine
                GetSQL_RollbackReservations &= "		INNER JOIN WMS_ProdWHBatchBin ON WMS_ProdWHBatchBin.ID = CustomerOrderBatchDetail.ProdWHBatchBinID " & vbNewLine
                GetSQL_RollbackReservations &= "	WHERE CustomerOrderBatchDetail.CustomerOrderID = " & lCustomerOrderID & " AND ProdWHBatchBinID > 0 " & vbNewLine
                GetSQL_RollbackReservations &= "	GROUP BY WMS_ProdWHBatchBin.ProductID, CustomerOrderBatchDetail.GradeID, WMS_ProdWHBatchBin.Serial_Batch, "
                GetSQL_RollbackReservations &= "   WMS_ProdWHBatchBin.UseByDate, WMS_ProdWHBatchBin.MfgDate " & vbNewLine
                GetSQL_RollbackReservations &= ") AS Lines ON (Lines.ProductID = WMS_ProdWHBatchBin.ProductID AND Lines.SerialBatch = WMS_ProdWHBatchBin.Serial_Batch" & vbNewLine
                GetSQL_RollbackReservations &= " AND WMS_ProdWHBatchbin.GradeID = Lines.GradeID AND WMS_ProdWHBatchBin.BinLocationID = " & lDispatchBinID & vbNewLine
                GetSQL_RollbackReservations &= " AND (WMS_ProdWHBatchbin.UseByDate = Lines.UseByDate OR (WMS_ProdWHBatchbin.UseByDate IS NULL AND  Lines.UseByDate IS NULL)) " & vbNewLine
                GetSQL_RollbackReservations &= " AND (WMS_ProdWHBatchbin.MfgDate = Lines.MfgDate OR (WMS_ProdWHBatchbin.MfgDate IS NULL AND  Lines.MfgDate IS NULL)) " & vbNewLine
                GetSQL_RollbackReservations &= ")" & vbNewLine
                GetSQL_RollbackReservations &= " WHERE WMS_ProdWHBatchBin.BinLocationID <> -99 "

            Else

                ' Unpicked stock: shipped totals are summed for each ProdWHBatchBinID and taken
                ' off those same bins. For example, two lines on bin 7 shipping 3 and 5 reduce bin
                ' 7's ReservedQty by 8.
                GetSQL_RollbackReservations &= "           UPDATE " & _
                                               vbNewLine
                GetSQL_RollbackReservations &= "              [WMS_ProdWHBatchBin] " & _
                                               vbNewLine
                GetSQL_RollbackReservations &= "           SET " & _
                                               vbNewLine
                GetSQL_RollbackReservations &= "              [ReservedQty] = [ReservedQty] - [CustomerOrderBatchDetail].[SOHQuantity] " & _
                                               vbNewLine
                GetSQL_RollbackReservations &= "           FROM " & _
                                               vbNewLine
                GetSQL_RollbackReservations &= "            ( " & vbNewLine
                GetSQL_RollbackReservations &= "               [WMS_ProdWHBatchBin] " & vbNewLine
                GetSQL_RollbackReservations &= "             	INNER JOIN " & vbNewLine
                GetSQL_RollbackReservations &= "                  ( SELECT " & vbNewLine
                GetSQL_RollbackReservations &= "                      Sum([CustomerOrderBatchDetail].[SOHQtyShipped]) as SOHQuantity, " & vbNewLine
                GetSQL_RollbackReservations &= "                      [CustomerOrderBatchDetail].[ProdWHBatchBinID] " & vbNewLine
                GetSQL_RollbackReservations &= "                    FROM " & vbNewLine
                GetSQL_RollbackReservations &= "                       [CustomerOrderBatchDetail] " & vbNewLine
                GetSQL_RollbackReservations &= "          		     INNER JOIN " & vbNewLine
                GetSQL_RollbackReservations &= "            	        [CustomerOrder] " & vbNewLine
                GetSQL_RollbackReservations &= "              	     ON [CustomerOrder].[ID] = [CustomerOrderBatchDetail].[CustomerOrderID] " & vbNewLine
                GetSQL_RollbackReservations &= "             	     WHERE  [CustomerOrder].[ID] = " & lCustomerOrderID & " AND ProdWHBatchBinID > 0 " & vbNewLine
                GetSQL_RollbackReservations &= "             	     GROUP BY [ProdWHBatchBinID] " & vbNewLine
                GetSQL_RollbackReservations &= "             	   ) AS CustomerOrderBatchDetail " & vbNewLine
                GetSQL_RollbackReservations &= "              	   ON " & vbNewLine
                GetSQL_RollbackReservations &= "              	   ( " & vbNewLine
                GetSQL_RollbackReservations &= "                      [WMS_ProdWHBatchBin].[ID] = [CustomerOrderBatchDetail].[ProdWHBatchBinID] " & vbNewLine
                GetSQL_RollbackReservations &= "                  ) " & vbNewLine
                GetSQL_RollbackReservations &= "            ) " & vbNewLine
                GetSQL_RollbackReservations &= " WHERE WMS_ProdWHBatchBin.BinLocationID <> -99 "

            End If

            'Delete the lines so that they can be reapplied with the new order quantities
            If bDoNotDelete = False Then
                ' The DELETE is appended after the UPDATE in the same text, so it runs only after
                ' the rollback has read the lines. Run first, it would leave the UPDATE nothing to
                ' join and no reservation would be released. The trailing space of the preceding
                ' WHERE clause keeps the two statements apart.
                GetSQL_RollbackReservations &= " DELETE FROM [CustomerOrderBatchDetail] WHERE [CustomerOrderID] = " & lCustomerOrderID & vbNewLine
            End If

        Catch ex As Exception
            GetSQL_RollbackReservations = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Mirror of GetSQL_RollbackReservations: it raises ReservedQty, uses the same grouping,
    ''' dispatch-bin matching and -99 exclusion, and never deletes lines. If bIsPicked differs from
    ''' the bWasPicked of the matching rollback, the pair moves reservations between the dispatch
    ''' bin and the lines' own bins rather than restoring them.
    ''' </summary>
    Public Shared Function GetSQL_ReApplyReservations(ByVal lCustomerOrderID As Long, _
    ByVal bIsPicked As Boolean, ByVal lDispatchBinID As Long, ByVal typConnection As clsConnectionVars) As String

        GetSQL_ReApplyReservations = ""

        Try

            If bIsPicked Then

                GetSQL_ReApplyReservations &= "UPDATE " & vbNewLine
                GetSQL_ReApplyReservations &= "	[WMS_ProdWHBatchBin] " & vbNewLine
                GetSQL_ReApplyReservations &= "SET " & vbNewLine
                GetSQL_ReApplyReservations &= "	[ReservedQty] = [ReservedQty] + [Lines].[SOHQuantity] " & vbNewLine
                GetSQL_ReApplyReservations &= "FROM " & vbNewLine
                GetSQL_ReApplyReservations &= " 	WMS_ProdWHBatchBin " & vbNewLine
                GetSQL_ReApplyReservations &= "INNER JOIN ( " & vbNewLine
                GetSQL_ReApplyReservations &= "	SELECT " & vbNewLine
                GetSQL_ReApplyReservations &= "         Sum([CustomerOrderBatchDetail].[SOHQtyShipped]) as SOHQuantity " & vbNewLine
                GetSQL_ReApplyReservations &= "		, WMS_ProdWHBatchBin.Serial_Batch AS SerialBatch " & vbNewLine
                GetSQL_ReApplyReservations &= "		, WMS_ProdWHBatchBin.ProductID " & vbNewLine
                GetSQL_ReApplyReservations &= "		, CustomerOrderBatchDetail.GradeID " & vbNewLine
                GetSQL_ReApplyReservations &= "       , WMS_ProdWHBatchBin.UseByDate " & vbNewLine
                GetSQL_ReApplyReservations &= "       , WMS_ProdWHBatchBin.MfgDate " & vbNewLine
                GetSQL_ReApplyReservations &= "	FROM " & vbNewLine
                GetSQL_ReApplyReservations &= "		CustomerOrderBatchDetail " & vbNewLine
                GetSQL_ReApplyReservations &= "		INNER JOIN WMS_ProdWHBatchBin ON WMS_ProdWHBatchBin.ID = CustomerOrderBatchDetail.ProdWHBatchBinID " & vbNewLine
                GetSQL_ReApplyReservations &= "	WHERE CustomerOrderBatchDetail.CustomerOrderID = " & lCustomerOrderID & " AND ProdWHBatchBinID > 0 " & vbNewLine
                GetSQL_ReApplyReservations &= "	GROUP BY WMS_ProdWHBatchBin.ProductID, CustomerOrderBatchDetail.GradeID, WMS_ProdWHBatchBin.Serial_Batch, "
                GetSQL_ReApplyReservations &= "   WMS_ProdWHBatchBin.UseByDate, WMS_ProdWHBatchBin.MfgDate " & vbNewLine
                GetSQL_ReApplyReservations &= ") AS Lines ON (Lines.ProductID = WMS_ProdWHBatchBin.ProductID AND Lines.SerialBatch = WMS_ProdWHBatchBin.Serial_Batch" & vbNewLine
                GetSQL_ReApplyReservations &= " AND WMS_ProdWHBatchbin.GradeID = Lines.GradeID AND WMS_ProdWHBatchBin.BinLocationID = " & lDispatchBinID & vbNewLine
                GetSQL_ReApplyReservations &= " AND (WMS_ProdWHBatchbin.UseByDate = Lines.UseByDate OR (WMS_ProdWHBatchbin.UseByDate IS NULL AND  Lines.UseByDate IS NULL)) " & vbNewLine
                GetSQL_ReApplyReservations &= " AND (WMS_ProdWHBatchbin.MfgDate = Lines.MfgDate OR (WMS_ProdWHBatchbin.MfgDate IS NULL AND  Lines.MfgDate IS NULL)) " & vbNewLine
                GetSQL_ReApplyReservations &= ")" & vbNewLine
                GetSQL_ReApplyReservations &= " WHERE WMS_ProdWHBatchBin.BinLocationID <> -99 "

            Else

                GetSQL_ReApplyReservations &= "           UPDATE " & _
                                              vbNewLine
                GetSQL_ReApplyReservations &= "              [WMS_ProdWHBatchBin] " & _
                                              vbNewLine
                GetSQL_ReApplyReservations &= "           SET " & _
                                              vbNewLine
                GetSQL_ReApplyReservations &= "              [ReservedQty] = [ReservedQty] + [CustomerOrderBatchDetail].[SOHQuantity] " & _
                                              vbNewLine
                GetSQL_ReApplyReservations &= "           FROM " & _
                                              vbNewLine
                GetSQL_ReApplyReservations &= "            ( " & vbNewLine
                GetSQL_ReApplyReservations &= "               [WMS_ProdWHBatchBin] " & vbNewLine
                GetSQL_ReApplyReservations &= "             	INNER JOIN " & vbNewLine
                GetSQL_ReApplyReservations &= "                  ( SELECT " & vbNewLine
                GetSQL_ReApplyReservations &= "                      Sum([CustomerOrderBatchDetail].[SOHQtyShipped]) as SOHQuantity, " & vbNewLine
                GetSQL_ReApplyReservations &= "                      [CustomerOrderBatchDetail].[ProdWHBatchBinID] " & vbNewLine
                GetSQL_ReApplyReservations &= "                    FROM " & vbNewLine
                GetSQL_ReApplyReservations &= "                       [CustomerOrderBatchDetail] " & vbNewLine
                GetSQL_ReApplyReservations &= "          		     INNER JOIN " & vbNewLine
                GetSQL_ReApplyReservations &= "            	        [CustomerOrder] " & vbNewLine
                GetSQL_ReApplyReservations &= "              	     ON [CustomerOrder].[ID] = [CustomerOrderBatchDetail].[CustomerOrderID] " & vbNewLine
                GetSQL_ReApplyReservations &= "             	     WHERE  [CustomerOrder].[ID] = " & lCustomerOrderID & " AND ProdWHBatchBinID > 0 " & vbNewLine
                GetSQL_ReApplyReservations &= "             	     GROUP BY [ProdWHBatchBinID] " & vbNewLine
                GetSQL_ReApplyReservations &= "             	   ) AS CustomerOrderBatchDetail " & vbNewLine
                GetSQL_ReApplyReservations &= "              	   ON " & vbNewLine
                GetSQL_ReApplyReservations &= "              	   ( " & vbNewLine
                GetSQL_ReApplyReservations &= "                      [WMS_ProdWHBatchBin].[ID] = [CustomerOrderBatchDetail].[ProdWHBatchBinID] " & _
                                   vbNewLine
                GetSQL_ReApplyReservations &= "                  ) " & vbNewLine
                GetSQL_ReApplyReservations &= "            ) " & vbNewLine
                GetSQL_ReApplyReservations &= " WHERE WMS_ProdWHBatchBin.BinLocationID <> -99 "

            End If


        Catch ex As Exception
            GetSQL_ReApplyReservations = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds an UPDATE that adds to or subtracts from WMS_ProdWH.GradedReservedQty the order's
    ''' SOHQtyAllocated total for each product, warehouse and principal. Only lines with GradeID
    ''' &gt; 0 on order lines with ProductID &gt; 0 count, and the product is taken from the order
    ''' line. For example, lines allocating 5 and 7 of one product change that product's row by 12.
    ''' Products with no WMS_ProdWH row are skipped by the INNER JOIN.
    ''' </summary>
    Public Shared Function GetSQL_AlterProdWHGradedReservations(ByVal lCustomerOrderID As Long, _
    ByVal bIncrease As Boolean, ByVal typConnection As clsConnectionVars) As String

        GetSQL_AlterProdWHGradedReservations = ""

        Try

            GetSQL_AlterProdWHGradedReservations &= "  UPDATE "
            GetSQL_AlterProdWHGradedReservations &= " [WMS_ProdWH] " & vbNewLine
            GetSQL_AlterProdWHGradedReservations &= " SET " & vbNewLine
            GetSQL_AlterProdWHGradedReservations &= " [GradedReservedQty] = [GradedReservedQty] "
            ' The direction comes only from the operator inserted into the SET expression, so
            ' raising and lowering share one subquery and always use the same total.
            If bIncrease Then
                GetSQL_AlterProdWHGradedReservations &= " + "
            Else
                GetSQL_AlterProdWHGradedReservations &= " - "
            End If
            GetSQL_AlterProdWHGradedReservations &= "  [CustomerOrderBatchDetail].[SOHQtyAllocated] " & vbNewLine
            GetSQL_AlterProdWHGradedReservations &= " FROM " & vbNewLine
            GetSQL_AlterProdWHGradedReservations &= "       [WMS_ProdWH] " & vbNewLine
            GetSQL_AlterProdWHGradedReservations &= " INNER JOIN " & vbNewLine
            GetSQL_AlterProdWHGradedReservations &= "        ( SELECT " & vbNewLine
            GetSQL_AlterProdWHGradedReservations &= "            Sum(CustomerOrderBatchDetail.SOHQtyAllocated) as SOHQtyAllocated " & vbNewLine
            GetSQL_AlterProdWHGradedReservations &= "            , CustomerOrderLine.ProductID " & vbNewLine
            GetSQL_AlterProdWHGradedReservations &= "            , CustomerOrder.PrincipalID " & vbNewLine
            GetSQL_AlterProdWHGradedReservations &= "            , CustomerOrder.WarehouseID " & vbNewLine
            GetSQL_AlterProdWHGradedReservations &= "          FROM " & vbNewLine
            GetSQL_AlterProdWHGradedReservations &= "             [CustomerOrderBatchDetail] " & vbNewLine
            GetSQL_AlterProdWHGradedReservations &= "          INNER JOIN CustomerOrder on CustomerOrder.ID = CustomerOrderBatchDetail.CustomerorderID " & vbNewLine
            GetSQL_AlterProdWHGradedReservations &= "          INNER JOIN CustomerOrderLine ON CustomerOrderLine.ID = CustomerOrderBatchDetail.CustomerOrderLineID " & vbNewLine
            GetSQL_AlterProdWHGradedReservations &= " 		   WHERE [CustomerOrderBatchDetail].[CustomerOrderID] = " & lCustomerOrderID & vbNewLine
            GetSQL_AlterProdWHGradedReservations &= "          AND [CustomerOrderBatchDetail].GradeID > 0"
            GetSQL_AlterProdWHGradedReservations &= "          AND [CustomerOrderLine].[ProductID] > 0 "
            GetSQL_AlterProdWHGradedReservations &= " 		   GROUP BY CustomerOrderLine.ProductID, CustomerOrder.WarehouseID, CustomerOrder.PrincipalID " & vbNewLine
            GetSQL_AlterProdWHGradedReservations &= " 	     ) AS [CustomerOrderBatchDetail] " & vbNewLine
            GetSQL_AlterProdWHGradedReservations &= "  	    ON " & vbNewLine
            GetSQL_AlterProdWHGradedReservations &= "  	    ( " & vbNewLine
            GetSQL_AlterProdWHGradedReservations &= "  		   [WMS_ProdWH].[ProductID] = [CustomerOrderBatchDetail].[ProductID]"
            GetSQL_AlterProdWHGradedReservations &= "  		    AND [WMS_ProdWH].[WarehouseID] = [CustomerOrderBatchDetail].[WarehouseID]"
            GetSQL_AlterProdWHGradedReservations &= "  		    AND [WMS_ProdWH].[PrincipalID] = [CustomerOrderBatchDetail].[PrincipalID]"
            GetSQL_AlterProdWHGradedReservations &= "       ) " & vbNewLine


        Catch ex As Exception
            GetSQL_AlterProdWHGradedReservations = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try


    End Function

    ''' <summary>
    ''' Returns SQL for a single row with two totals, each turned into 0 by ISNULL when missing.
    ''' SOHQty is the stock of all batches for the product, principal, warehouse and grade.
    ''' ReservedQty is the QtyOrdered total of that grade's batch lines on outstanding orders for
    ''' the same warehouse, principal and product. For example, batches of 40 and 60 with
    ''' outstanding lines of 30 give SOHQty 100 and ReservedQty 30.
    ''' </summary>
    Public Shared Function GetSQL_GradeAvailQty(ByVal lPrincipalID As Long, ByVal lProductID As Long, _
    ByVal lGradeID As Long, ByVal lWarehouseID As Long, ByVal typConnection As clsConnectionVars) As String

        GetSQL_GradeAvailQty = ""

        Try

            ' A product ID of 0 or less skips the lookup and returns a constant row. That row has
            ' only the SOHQty column, not ReservedQty.
            If lProductID <= 0 Then
                GetSQL_GradeAvailQty = "SELECT 0 AS SOHQty "
                Exit Function
            End If

            GetSQL_GradeAvailQty = " SELECT ISNULL(SUM(SOHQty), 0) AS SOHQty"
            GetSQL_GradeAvailQty &= "  , ISNULL((SELECT SUM(InnerBatch.QtyOrdered) FROM CustomerOrder AS InnerOrder" & vbNewLine
            GetSQL_GradeAvailQty &= "      INNER JOIN CustomerOrderLine AS InnerOrderLine ON InnerOrderLine.CustomerOrderID = InnerOrder.ID" & vbNewLine
            GetSQL_GradeAvailQty &= "      INNER JOIN CustomerOrderBatchDetail AS InnerBatch ON InnerBatch.CustomerOrderLineID = InnerOrderLine.ID" & vbNewLine

            ' This is the outstanding-order subquery from the grade branch of AvailQty, but the
            ' warehouse, principal, product and grade are inlined as literals instead of taken
            ' from the current order row.
            GetSQL_GradeAvailQty &= "      WHERE InnerOrder.OperationalStatusID IN (" & GetOutstandingStatusIDs(typConnection) & ")" & vbNewLine
            GetSQL_GradeAvailQty &= "      AND InnerOrder.WarehouseID = " & lWarehouseID & vbNewLine
            GetSQL_GradeAvailQty &= "      AND InnerOrder.PrincipalID = " & lPrincipalID & vbNewLine
            GetSQL_GradeAvailQty &= "      AND InnerOrderLine.ProductID = " & lProductID & vbNewLine
            GetSQL_GradeAvailQty &= "      AND InnerBatch.GradeID = " & lGradeID & ") " & vbNewLine
            GetSQL_GradeAvailQty &= "  ,0) AS [ReservedQty] " & vbNewLine
            GetSQL_GradeAvailQty &= " FROM WMS_ProdWHBatch "
            GetSQL_GradeAvailQty &= " WHERE WMS_ProdWHBatch.ProductID = " & lProductID & vbNewLine
            GetSQL_GradeAvailQty &= " AND WMS_ProdWHBatch.PrincipalID = " & lPrincipalID
            GetSQL_GradeAvailQty &= " AND WMS_ProdWHBatch.WarehouseID = " & lWarehouseID
            GetSQL_GradeAvailQty &= " AND WMS_ProdWHBatch.GradeID = " & lGradeID & vbNewLine


        Catch ex As Exception
            GetSQL_GradeAvailQty = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Loads the order's batch lines and rewrites AvailQty in each line's product UOM. Lines are
    ''' grouped by bin, batch or grade. For each group, the AvailQty of the first row met is added
    ''' to the OrigSOHQuantity of every line in the group. The total is then converted by
    ''' clsUnitOfMeasure.GetFromStockOnHandUOMQty for each distinct ProductUOMID. After a read error
    ''' the data set is still returned, while an exception leaves the function returning Nothing.
    ''' </summary>
    Public Shared Function GetCustomerOrderBatchDetails(ByVal typCustomerOrder As cls_CustomerOrder, ByVal typConnection As clsConnectionVars) As DataSet

        Dim dsDataSet As DataSet

        Try

            Dim sContext As String = ""
            sContext = GetSQL_CustomerOrderBatchDetail(typConnection, " WHERE CustomerOrderBatchDetail.CustomerOrderID = " & typCustomerOrder.ID)

            dsDataSet = typConnection.dbcConnector.GetDataSet(sContext)
            ' DatasetIsEmpty has three outcomes: Error passes the connector's stored exception to
            ' Err_Handler, True means there are no rows and only SetDefault runs, and False means
            ' there are rows to rework.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsDataSet)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

                Case TrueFalseErrorType.[True]
                    gcmlFunction.SetDefault(dsDataSet, "")

                Case TrueFalseErrorType.[False]
                    ' Two views share one table. dtvGradeSortedLines walks the rows in key order.
                    ' dtvBatchDetailLines is refiltered for each group and sorted by ProductUOMID,
                    ' so rows with the same UOM are adjacent and each UOM is converted once per
                    ' group.
                    Dim dtvBatchDetailLines As New DataView(dsDataSet.Tables(0))
                    dtvBatchDetailLines.Sort = "ProductUOMID"
                    Dim dtvGradeSortedLines As New DataView(dsDataSet.Tables(0))

                    ' The sort column comes from the first row only: its bin, else its batch, else
                    ' its grade. Sorting on the key keeps each group's rows together, so a group
                    ' is processed once.
                    If dtvGradeSortedLines(0)("ProdWHBatchBinID") > 0 Then
                        dtvGradeSortedLines.Sort = "ProdWHBatchBinID"
                    ElseIf dtvGradeSortedLines(0)("SerialBatchID") > 0 Then
                        dtvGradeSortedLines.Sort = "SerialBatchID"
                    Else
                        dtvGradeSortedLines.Sort = "GradeID"
                    End If

                    Dim dOrigQuantity As Decimal
                    Dim lLast As Long
                    Dim lCurrent As Long = 0
                    Dim lCurrentUOM As Long = 0
                    Dim lIndex As Integer
                    Dim dAvailQty As Decimal

                    For lIndex = 0 To dtvGradeSortedLines.Count - 1

                        With dtvGradeSortedLines(lIndex)

                            ' Each row's key uses the same bin, batch, grade order of preference
                            ' as the sort.
                            If .Item("ProdWHBatchBinID") > 0 Then
                                lCurrent = .Item("ProdWHBatchBinID")

                            ElseIf .Item("SerialBatchID") > 0 Then
                                lCurrent = .Item("SerialBatchID")

                            Else
                                lCurrent = .Item("GradeID")
                            End If

                            ' Only the first row of each group does the work, and later rows with
                            ' the same key are skipped. lLast starts at 0, so a first group whose
                            ' key is 0 (a grade-0 line with no bin or batch) is never recomputed
                            ' and keeps the query's AvailQty.
                            If lCurrent <> lLast Then

                                lLast = lCurrent

                                ' The filter uses the same column as the key, so the detail view
                                ' shows the rows that share the key's value.
                                If .Item("ProdWHBatchBinID") > 0 Then
                                    dtvBatchDetailLines.RowFilter = "ProdWHBatchBinID = " & lLast

                                ElseIf .Item("SerialBatchID") > 0 Then
                                    dtvBatchDetailLines.RowFilter = "SerialBatchID = " & lLast

                                Else
                                    dtvBatchDetailLines.RowFilter = "GradeID = " & lLast
                                End If

                                'Get the original on-hand quantity from the batch line(s)
                                dOrigQuantity = gcmlFunction.GetValue(.Item("AvailQty").ToString, 6)
                                ' For example, a group whose first row has AvailQty 50, holding
                                ' two lines with OrigSOHQuantity 10 and 5, ends at 65 in
                                ' stock-on-hand units.
                                For lLoop As Integer = 0 To dtvBatchDetailLines.Count - 1
                                    dOrigQuantity += dtvBatchDetailLines(lLoop).Item("OrigSOHQuantity")
                                Next

                                'Convert the original on-hand quantity to the current product UOM
                                lCurrentUOM = 0
                                For lLoop As Integer = 0 To dtvBatchDetailLines.Count - 1
                                    ' lCurrentUOM is reset for each group, so the first row
                                    ' converts the total. Because the view is sorted by
                                    ' ProductUOMID, the conversion reruns only when the UOM
                                    ' changes, and each row receives the figure for its own UOM.
                                    If lCurrentUOM <> dtvBatchDetailLines(lLoop).Item("ProductUOMID") Then
                                        lCurrentUOM = dtvBatchDetailLines(lLoop).Item("ProductUOMID")
                                        dAvailQty = clsUnitOfMeasure.GetFromStockOnHandUOMQty(lCurrentUOM, dOrigQuantity, typConnection)
                                    End If
                                    ' Writing through the view changes the underlying table row
                                    ' that both views share. AvailQty is neither a sort nor a
                                    ' filter column, so these edits do not reorder either view
                                    ' during the loop.
                                    dtvBatchDetailLines(lLoop).Item("AvailQty") = dAvailQty
                                Next

                            End If

                        End With

                    Next

                    ' AcceptChanges marks the rewritten AvailQty values as unchanged, so the
                    ' returned data set carries no pending edits from this computed column.
                    dsDataSet.AcceptChanges()
                    gcmlFunction.SetDefault(dsDataSet, "")

            End Select

            GetCustomerOrderBatchDetails = dsDataSet

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Converts each batch line's QtyOrdered and QtyShipped into stock-on-hand units by multiplying
    ''' by the order line UOM's ConversionQty. It stores the results in SOHQtyOrdered and
    ''' SOHQtyShipped on the line objects themselves and appends SQL that raises reservations by the
    ''' shipped amount. For example, QtyOrdered 3 and QtyShipped 2 with ConversionQty 12 give 36 and
    ''' 24, and 24 is reserved. Because the lines themselves change, a later save writes the
    ''' converted values.
    ''' </summary>
    Public Shared Function GetSQL_UpdateReservations(ByVal typCustomerOrderLine As cls_CustomerOrderLine, ByVal lWarehouseID As Long, ByVal lPrincipalID As Long, _
    ByVal bWasPicked As Boolean, ByVal lDispatchBinID As Long, ByVal typConnection As clsConnectionVars) As String

        GetSQL_UpdateReservations = ""

        Try

            Dim lIndex As Integer
            Dim dQuantity As Decimal
            Dim lBinID As Long
            Dim dCommitQty As Decimal
            Dim lCurrentUOM As Long
            Dim typStockTransaction As New cls_WMS_StockTransaction
            Dim typProdAltUOM As New cls_ProdAltUOM

            ' Warehouse and principal are set once. The same transaction object is reused for
            ' every line, and only its per-line fields are overwritten.
            If bWasPicked Then
                typStockTransaction.WarehouseID = lWarehouseID
                typStockTransaction.PrincipalID = lPrincipalID
            End If

            'The batch lines should all now have been converted to the new
            'header UOM quantity but the pack UOM has to be worked out per line 
            'as they differ with grading and batches
            For lIndex = 0 To typCustomerOrderLine.BatchDetailLines.Count - 1

                ' The order line's UOM is the same for every batch line, so the alternate UOM is
                ' fetched on the first pass and again after a line for another product.
                If lCurrentUOM <> typCustomerOrderLine.ProductUOMID Then
                    lCurrentUOM = typCustomerOrderLine.ProductUOMID
                    typProdAltUOM = clsProdAltUOM.GetProdAltUOM(lCurrentUOM, typConnection)
                End If

                With typCustomerOrderLine.BatchDetailLines(lIndex)

                    ' A batch line for another product cannot use the order line's UOM, so its
                    ' quantities are treated as already in stock-on-hand units, with a factor of
                    ' 1. This overwrites ConversionQty on the shared typProdAltUOM object, so
                    ' lCurrentUOM is cleared to make the next line fetch the real conversion
                    ' again.
                    If .ProductID <> typCustomerOrderLine.ProductID And .ProductID > 0 Then
                        typProdAltUOM.ConversionQty = 1
                        lCurrentUOM = 0
                    End If

                    lBinID = .ProdWHBatchBinID
                    dQuantity = .QtyOrdered
                    dCommitQty = dQuantity * typProdAltUOM.ConversionQty
                    .SOHQtyOrdered = dCommitQty

                    dQuantity = .QtyShipped
                    dCommitQty = dQuantity * typProdAltUOM.ConversionQty
                    .SOHQtyShipped = dCommitQty

                    ' Picked lines reserve on the dispatch bin row that has the line's product,
                    ' grade, serial/batch and dates, described through the stock transaction.
                    ' Unpicked lines reserve on their own ProdWHBatchBinID. At this point
                    ' dCommitQty holds the shipped amount, so the ordered amount is never reserved
                    ' here.
                    If bWasPicked Then
                        typStockTransaction.ProductID = .ProductID
                        typStockTransaction.Qty = dCommitQty
                        typStockTransaction.BinLocationID = lDispatchBinID
                        typStockTransaction.GradeID = .GradeID
                        typStockTransaction.Serial_Batch = .SerialBatch
                        typStockTransaction.UseByDate = .UseByDate
                        typStockTransaction.MfgDate = .MfgDate
                        GetSQL_UpdateReservations &= clsProductWarehouseBatchBin.GetSQL_IncreaseAmounts(typStockTransaction, typConnection, True)

                    Else
                        GetSQL_UpdateReservations &= clsProductWarehouseBatchBin.GetSQL_IncreaseAmounts(dCommitQty, 0, lBinID, typConnection)
                    End If

                End With

            Next

        Catch ex As Exception
            GetSQL_UpdateReservations = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Inserts the lines one at a time in list order, each through its own ExecTransaction call,
    ''' and writes each new identity back into the object's ID so later updates and deletes can find
    ''' the row. An empty list returns True without touching the database. The first failure stops
    ''' the loop and returns False. Lines already inserted are not removed here, and the remaining
    ''' lines keep their previous IDs.
    ''' </summary>
    Public Shared Function SaveCustomerOrderBatchDetais(ByVal typBatchDetails As List(Of cls_CustomerOrderBatchDetail), _
    ByVal typConnection As clsConnectionVars) As Boolean

        Dim bCheck As Boolean
        Dim lIndex As Integer
        Dim sCommand As String

        Try

            'Create command
            sCommand = ""
            If typBatchDetails.Count = 0 Then Return True

            'Execute each command
            For lIndex = 0 To typBatchDetails.Count - 1
                sCommand = GetSQL_Insert_CustomerOrderBatchDetail(typBatchDetails(lIndex), typConnection) & vbNewLine
                bCheck = typConnection.dbcConnector.ExecTransaction(sCommand)

                If bCheck = False Then
                    Exit For
                Else
                    ' Identity is read straight after this line's insert and before the next one
                    ' runs.
                    typBatchDetails(lIndex).ID = typConnection.dbcConnector.Identity
                End If

                If bCheck = False Then Exit For
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            bCheck = False
        End Try


        Return bCheck

    End Function

    ''' <summary>
    ''' Runs the same query for an order ID but returns a view over the raw rows: AvailQty stays as
    ''' the SQL computed it, with no grouping or UOM conversion. The result starts as an empty
    ''' DataView, so a read error or an exception yields an empty view rather than Nothing, and a
    ''' query with no rows still returns a view over its empty table.
    ''' </summary>
    Public Shared Function GetCustomerOrderBatchDetails(ByVal lCustomerOrderID As Long, ByVal typConnection As clsConnectionVars) As DataView

        GetCustomerOrderBatchDetails = New DataView

        Try

            Dim sContext As String = ""
            Dim sCondition As String = ""
            sCondition = " WHERE CustomerOrderBatchDetail.CustomerOrderID = " & lCustomerOrderID
            sContext = GetSQL_CustomerOrderBatchDetail(typConnection, sCondition)
            Dim dsDataSet As DataSet = typConnection.dbcConnector.GetDataSet(sContext)
            If typConnection.dbcConnector.DatasetIsEmpty(dsDataSet) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            Else
                gcmlFunction.SetDefault(dsDataSet, "")
                GetCustomerOrderBatchDetails = New DataView(dsDataSet.Tables(0))
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

End Class
