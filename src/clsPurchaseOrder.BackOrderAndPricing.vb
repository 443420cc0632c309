' Turns a partly received purchase order into its next back order and reprices it, all on the
' shared order object passed in. PopulateBackOrder keeps only lines and lab tests with outstanding
' quantities, resets their received figures, rebuilds the header totals and may then set an
' authorised status. When the order uses promotion pricing, CalculatePromotionPrices turns the
' order lines (and, for saved back orders, quantities already received on the order number) into a
' pricing request. ProcessPricingResults then appends each returned line through AddLineToOrder
' and recalculates every total with CalculateTotals. Each method passes exceptions to the
' connection's error handler without rethrowing, so a caller carries on with whatever state was
' reached.
Imports DBConnector
Imports DBConnector.DBConnection
Imports CommonLibrary
Imports System.Reflection
Imports iGetDetails = AdvancedTextBox.iGetDetails
Imports System.Xml.Serialization
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraReports.Parameters
Imports DevExpress.XtraReports
Imports DevExpress.XtraReports.UI
Imports PrintPreview.PrintCls

Partial Public Class clsPurchaseOrder
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' Rewrites typPurchaseOrder in place so that it describes the back order; the caller keeps the
    ''' same object, whose line array is replaced by the surviving lines.
    ''' </summary>
    Private Shared Sub PopulateBackOrder(ByVal typPurchaseOrder As cls_PurchaseOrder, ByVal typConnection As clsConnectionVars)
        Try
            Dim dValue As Double
            Dim lPOLineCount As Integer
            Dim typNewPOLines() As cls_PurchaseOrderLine
            ' Back order lines get IDs -1, -2, -3 and so on in the order they are kept, marking
            ' them as lines not yet stored.
            Dim lBackOrderLineNo As Long = -1        ' initialise the back order negative line numbers.
            Dim lUOMID As Long
            Dim colBODetails As New List(Of cls_PurchaseOrderBatchDetail)
            Dim colLabTests As New List(Of cls_PurchaseOrderLabTest)
            ' Holds the highest line number, so that lines added later by promotion pricing never
            ' reuse a number.
            Dim dMaxTempLine As Integer

            ' Set the Status to Part Received
            With typPurchaseOrder
                ' Header totals are zeroed below and rebuilt only from the lines that survive the
                ' loop.
                .StatusID = typConnection.prmParameters.GetParamID("PURCHASE_ORDER_STATUS", ManageParameters.SearchParam_Types.NumField1, 1, ManageParameters.SearchParam_SortByTypes.ID)
                ' Set the Financial Status to Not Paid
                .FinancialStatusID = typConnection.prmParameters.GetParamID("PURCHASE_ORDER_FIN_STATUS", ManageParameters.SearchParam_Types.NumField1, 2, ManageParameters.SearchParam_SortByTypes.ID)
                ' Val ignores text it cannot read, so a blank or "00" number becomes "01" and "09"
                ' becomes "10"; the two-digit format keeps the numbering padded.
                dValue = Val(.BackOrderNo) + 1
                .BackOrderNo = dValue.ToString("00")
                ._CreateBackOrder = False
                ._IsReceipt = False
                .PrintedFlag = YesNoType.No
                .LastUpdated = Now
                .InvoiceID = 0

                ' Receipting details not filled in yet, so blank them out.
                .ReceiptedByID = 0
                .ReceiptDate = Nothing

                ' Values for the Back order.
                .LocalSubTotal = 0.0
                .LocalTax = 0.0
                .LocalTotalAmount = 0.0
                .LocalTotalExtraCharges = 0.0
                .SubTotal = 0.0
                .Tax = 0.0
                .TotalAmount = 0.0
                .TotalExtraCharges = 0.0
                ' Get the last line number used in the PO.
                dMaxTempLine = Val(typPurchaseOrder.PurchaseOrderLines(typPurchaseOrder.PurchaseOrderLines.Length - 1).LineNumber)
                If dMaxTempLine > .MaxNumberUsed Then .MaxNumberUsed = dMaxTempLine
            End With
            ' Local amounts are worked out by multiplying by the inverse of the buy rate: a rate
            ' of 0.8 gives 1.25, so 100 in order currency becomes 125 locally.
            Dim decPOExchRate As Decimal = typPurchaseOrder.BuyExchangeRate
            ' A rate of zero or below is left as it is, so every local amount worked out with it
            ' becomes zero.
            If decPOExchRate > 0.0 Then
                decPOExchRate = 1 / decPOExchRate 'need to invert for multiply of exch
            End If
            ' The defaults object is a shared field created on first use and reused by later
            ' calls.
            If _typPODefaults Is Nothing Then
                _typPODefaults = New clsDefaultValueVar(typConnection, "PURCHASE_ORDER")
            End If
            Dim RetainOrigCost As Long = _typPODefaults.GetValue_DefaultValue("RETAIN_ORIGINAL_COST")

            ' Lines are collected into a fresh array and the extra charges are emptied, so the
            ' back order carries no charges from the earlier delivery.
            typNewPOLines = New cls_PurchaseOrderLine() {}
            typPurchaseOrder.PurchaseOrderExtraCharges = New cls_PurchaseOrderExtraCharges() {}

            For lPOLineCount = 0 To typPurchaseOrder.PurchaseOrderLines.Length - 1
                With typPurchaseOrder.PurchaseOrderLines(lPOLineCount)
                    ' A line is dropped when nothing is back ordered or it came from a promotion;
                    ' a lab test order line is still kept if any of its lab tests has a back order
                    ' quantity above zero. For example, a line with QtyBackOrder 0 on a lab test
                    ' order with one test at 2 outstanding is kept.
                    If .QtyBackOrder <= 0 OrElse .PromotionPriceID <> 0 Then
                        If Not ._IsLabTestPurchaseOrder OrElse .PurchaseOrderLabTest.Find(Function(value) value.QtyBackOrder > 0) Is Nothing Then Continue For
                    End If
                    ' Add the Back order line to the collection of new lines.
                    ReDim Preserve typNewPOLines(typNewPOLines.Length)
                    typNewPOLines(typNewPOLines.Length - 1) = typPurchaseOrder.PurchaseOrderLines(lPOLineCount)

                    ' Set up the back order line.
                    With typNewPOLines(typNewPOLines.Length - 1)
                        ' When the retain-original-cost default matches the YESNO entry looked up
                        ' by NumField1 1, the line reverts to its original unit cost before the
                        ' totals are worked out.
                        If RetainOrigCost = clsParamVar.GetID(typConnection, "YESNO", 1, ManageParameters.ReturnTypes.NumField1, False) Then
                            .UnitCost = .OrigUnitCost
                        End If

                        ' Blank out the Received quantity.
                        .QtyConfirmed = .QtyConfirmed - .QtyReceived
                        If .QtyConfirmed < 0.0 Then .QtyConfirmed = 0.0
                        .SOHQtyConfirmed = .SOHQtyConfirmed - .SOHQtyReceived
                        .QtyReceived = 0.0
                        .SOHQtyReceived = 0.0
                        ' Set the ordered quantities.
                        If typPurchaseOrder._IsSundry Or ._IsLabTestPurchaseOrder Then
                            .SOHQtyOrdered = .QtyBackOrder

                        Else
                            .SOHQtyOrdered = clsUnitOfMeasure.GetStockOnHandUOMQty(.ProductUOMID, .QtyBackOrder, typConnection)
                        End If
                        .QtyOrdered = .QtyBackOrder
                        If IsDBNull(.OriginalDate) Then .OriginalDate = typPurchaseOrder.DateWanted

                        ' Calculate the totals for the order line for the back order.
                        .LineExtendedCost = .QtyOrdered * .UnitCost
                        ' Tax uses the line's stored tax percentage: 4 units at 12.50 cost 50.00,
                        ' and at 10% tax the line total is 55.00.
                        .Tax = gcmlFunction.RoundNumber(.LineExtendedCost * (._TaxPercentage / 100.0), -1)
                        .LineTotal = .LineExtendedCost + .Tax
                        ' Local totals
                        .LocalExtendedCost = gcmlFunction.RoundNumber(.LineExtendedCost * decPOExchRate, -1)

                        ' Populate the details for the Back orders order line.
                        If .OrigPurchaseOrderLineID = 0 Then .OrigPurchaseOrderLineID = .ID
                        .ID = lBackOrderLineNo
                        .PromoDiscValue = 0.0
                        lBackOrderLineNo = lBackOrderLineNo - 1

                        ' keep the UOM ID
                        lUOMID = .ProductUOMID
                        ' Handle the batches.
                        colBODetails = New List(Of cls_PurchaseOrderBatchDetail)
                        For lCount As Integer = 0 To .BatchDetailLines.Count - 1
                            If .BatchDetailLines(lCount).QtyBackOrder <= 0 Then Continue For
                            colBODetails.Add(.BatchDetailLines(lCount))
                            With colBODetails(colBODetails.Count - 1)
                                .QtyConfirmed = .QtyConfirmed - .QtyReceived
                                If .QtyConfirmed < 0.0 Then .QtyConfirmed = 0.0
                                .SOHQtyConfirmed = .SOHQtyConfirmed - .SOHQtyReceived
                                .QtyReceived = 0.0
                                .SOHQtyReceived = 0.0
                                ' Unlike the line itself, batch details convert to stock-on-hand
                                ' units for lab test orders as well; only sundry orders skip the
                                ' conversion.
                                If typPurchaseOrder._IsSundry Then
                                    .SOHQtyOrdered = .QtyBackOrder

                                Else
                                    .SOHQtyOrdered = clsUnitOfMeasure.GetStockOnHandUOMQty(lUOMID, .QtyBackOrder, typConnection)
                                End If
                                .QtyOrdered = .QtyBackOrder
                                ' Remove the link that is referring to the original order line.
                                .PurchaseOrderAnswers.Clear()
                            End With
                        Next
                        .BatchDetailLines = colBODetails

                        ' handle lab test
                        colLabTests = New List(Of cls_PurchaseOrderLabTest)
                        For lCount As Integer = 0 To .PurchaseOrderLabTest.Count - 1
                            If .PurchaseOrderLabTest(lCount).QtyBackOrder <= 0 Then Continue For

                            colLabTests.Add(.PurchaseOrderLabTest(lCount))
                            With colLabTests(colLabTests.Count - 1)
                                .QtyOrdered = .QtyBackOrder
                                .QtyReceived = 0.0
                                .QtyBackOrder = 0.0
                                .ExtCost = .QtyOrdered * .UnitCost
                                ' The tax percentage is read from the TAX parameter's NumField1
                                ' for the test's TaxID rather than from the line, so each test can
                                ' carry its own rate.
                                .TaxAmount = gcmlFunction.RoundNumber(.ExtCost * (clsParamVar.GetValue(typConnection, "TAX", ManageParameters.ReturnTypes.ID, .TaxID, ManageParameters.ReturnTypes.NumField1, False, False) / 100.0), -1)
                                .LineTotal = .ExtCost + .TaxAmount

                                ' Add to the purchase order header totals.
                                typPurchaseOrder.SubTotal += .ExtCost
                                typPurchaseOrder.Tax += .TaxAmount
                                typPurchaseOrder.TotalAmount += .LineTotal
                            End With
                        Next
                        .PurchaseOrderLabTest = colLabTests

                        ' Add to the purchase order header totals.
                        typPurchaseOrder.SubTotal += .LineExtendedCost
                        typPurchaseOrder.Tax += .Tax
                        typPurchaseOrder.TotalAmount += .LineExtendedCost + .Tax

                    End With
                End With
            Next lPOLineCount
            typPurchaseOrder.PurchaseOrderLines = typNewPOLines

            ' Calculate the total local values.
            With typPurchaseOrder
                ' Local header totals are converted once, after all lines have been added, using
                ' the inverted rate from above.
                .LocalSubTotal = gcmlFunction.RoundNumber(.SubTotal * decPOExchRate, -1)
                .LocalTotalExtraCharges = gcmlFunction.RoundNumber(.TotalExtraCharges * decPOExchRate, -1)
                .LocalTax = gcmlFunction.RoundNumber(.Tax * decPOExchRate, -1)
                .LocalTotalAmount = gcmlFunction.RoundNumber(.TotalAmount * decPOExchRate, -1)

            End With
            ' Promotion pricing runs after the back order lines are final, so any free or
            ' discounted lines it adds are numbered after MaxNumberUsed.
            If typPurchaseOrder._UsePromotionPricing Then
                CalculatePromotionPrices(typPurchaseOrder, typConnection)
            End If
            ' Authorisation is only checked when the PURCH_REQUIRE_AUTH default equals Yes;
            ' otherwise the status set at the top stays.
            If _typPODefaults.GetValue_DefaultValue("PURCH_REQUIRE_AUTH") = clsYesNoVar.Yes(typConnection) Then
                Dim lGroupID As Long = ICS_Security.clsUser.GetAuthorisationLevelID(typConnection.chlHandler.UserID)
                Dim decAuthLimit As Decimal = gcmlFunction.GetValue(clsParamVar.GetValue(typConnection, "PURCHASE_ORDER_AUTH_LEVEL", ManageParameters.ReturnTypes.ID, lGroupID, ManageParameters.ReturnTypes.NumField1, False, False), 6)
                ' A total at or under the user's authorisation limit moves the order to the status
                ' whose NumField1 is 4; a zero total moves it only when the looked-up
                ' authorisation level value equals 1.
                If typPurchaseOrder.TotalAmount <= decAuthLimit Then
                    If Not typPurchaseOrder.TotalAmount = 0 Then
                        typPurchaseOrder.StatusID = clsParamVar.GetID(typConnection, "PURCHASE_ORDER_STATUS", 4, ManageParameters.ReturnTypes.NumField1, False)
                    Else
                        Dim dCanCreateZero As Double = Val(clsParamVar.GetValue(typConnection, "PURCHASE_ORDER_AUTH_LEVEL", ManageParameters.ReturnTypes.ID, lGroupID, ManageParameters.ReturnTypes.NumField1, False, False))
                        If dCanCreateZero = 1 Then 'yes - can create zero value orders without authorisation
                            typPurchaseOrder.StatusID = clsParamVar.GetID(typConnection, "PURCHASE_ORDER_STATUS", 4, ManageParameters.ReturnTypes.NumField1, False)
                        End If

                    End If
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Builds one promotion pricing request from the order header and its lines and hands the
    ''' result to ProcessPricingResults only when pricing reports success.
    ''' </summary>
    Private Shared Sub CalculatePromotionPrices(typPurchaseOrder As cls_PurchaseOrder, typConnection As clsConnectionVars)
        Try
            Dim typPromoPriceHeader As New Pricing.cls_GetPromoPriceHeader
            Dim linePromo As Pricing.cls_GetPromoPriceLine
            typPromoPriceHeader.IsSalesOrder = False
            typPromoPriceHeader.CreditorID = typPurchaseOrder.SupplierID
            typPromoPriceHeader.CreditorGroupID = typPurchaseOrder._SuppCreditorGroupID
            typPromoPriceHeader.PriceDate = typPurchaseOrder.OrderDate
            typPromoPriceHeader.PromoProductID = typPurchaseOrder._PromotionProductID
            typPromoPriceHeader.WarehouseID = typPurchaseOrder.WarehouseID
            ' Each order line is passed as a typed line, so the cls_PurchaseOrderLine overload of
            ' PopulatePromoLine is used; lines with zero quantity and no promotion price are left
            ' out.
            For Each line As cls_PurchaseOrderLine In typPurchaseOrder.PurchaseOrderLines
                linePromo = PopulatePromoLine(line, False, typConnection)
                If linePromo.Qty <> 0 Or linePromo.PromotionPriceID > 0 Then
                    typPromoPriceHeader.Lines.Add(linePromo)
                End If
            Next

            'if PO is backorder then we need to check if we are receiving some items from the original PO that qualify for promotion
            If typPurchaseOrder.ID > 0 AndAlso Val(typPurchaseOrder.BackOrderNo) > 0 Then
                typPurchaseOrder._OrigLinesReceived = GetOrigQtysReceived(typPurchaseOrder.OrderNo, 999999, typConnection)
                If typPurchaseOrder._OrigLinesReceived IsNot Nothing Then
                    For Each rowLine As DataRowView In typPurchaseOrder._OrigLinesReceived
                        ' Rows with no ProductID are skipped, so a set holding only the empty
                        ' placeholder row adds nothing to the request.
                        If Val(rowLine("ProductID").ToString) > 0 Then 'line with no ProductID is used in SQL so that an empty row is returned if no lines are received from the original PO. We can then skip the line.
                            ' Rows are marked as previous-order lines, which makes the quantity
                            ' sent the received quantity, not the ordered one.
                            linePromo = PopulatePromoLine(rowLine, True, typConnection)
                            If linePromo.Qty <> 0 Or linePromo.PromotionPriceID > 0 Then
                                typPromoPriceHeader.Lines.Add(linePromo)
                            End If
                        End If
                    Next
                End If
            End If

            Dim typPriceResults As Pricing.cls_GetPromoPriceResult = Pricing.clsGetPromoPrice.CalcPromoPrice(typPromoPriceHeader, typConnection.chlHandler, typConnection.prmParameters, Nothing, False)
            If typPriceResults.PricedOK = True Then ProcessPricingResults(typPurchaseOrder, typPriceResults, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Adds each new line returned by pricing to the order, then recalculates every line's local
    ''' amounts and the header totals from the full line array.
    ''' </summary>
    Private Shared Sub ProcessPricingResults(typPurchaseOrder As cls_PurchaseOrder, typPriceResult As Pricing.cls_GetPromoPriceResult, typConnection As clsConnectionVars)
        Dim lStockCategoryID As Long
        Try
            Dim typDefaults As New clsDefaultValueVar(typConnection, "PURCHASE_ORDER")
            ' The stock category default is read once here and passed down as the last fallback
            ' for each new line's purchase category.
            lStockCategoryID = Val(typDefaults.GetValue("IMS_STOCK_CATEGORY", clsDefaultValueVar.EnumReturnValue.DefaultValue))
            For Each resultLine As Pricing.cls_GetPromoPriceResultLine In typPriceResult.NewLines
                AddLineToOrder(resultLine, typPurchaseOrder, lStockCategoryID, typConnection)
            Next

            CalculateTotals(typPurchaseOrder, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the needed columns from a data row into a temporary order line, then defers to the
    ''' line overload so rows and typed lines are mapped the same way.
    ''' </summary>
    Private Shared Function PopulatePromoLine(rowLine As DataRowView, bIsPrevOrder As Boolean, typConnection As clsConnectionVars) As Pricing.cls_GetPromoPriceLine
        Try
            Dim line As New cls_PurchaseOrderLine
            line.ID = rowLine("ID")
            line.ProductID = rowLine("ProductID")
            line._ProductGroupID = rowLine("ProductGroupID")
            line._UOMID = rowLine("UOMID")
            ' Only the quantity field that the other overload reads for this flag is copied:
            ' received for previous orders, ordered otherwise.
            If bIsPrevOrder Then
                line.QtyReceived = rowLine("QtyReceived")
            Else
                line.QtyOrdered = rowLine("QtyOrdered")
            End If
            line.UnitCost = rowLine("UnitCost")
            line.TaxID = rowLine("TaxID")
            line.PromotionPriceID = rowLine("PromotionPriceID")
            Return PopulatePromoLine(line, bIsPrevOrder, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Maps an order line to a pricing line; because newLine is created before the Try, a failure
    ''' part way through still returns a partly filled line.
    ''' </summary>
    Private Shared Function PopulatePromoLine(typLine As cls_PurchaseOrderLine, bIsPrevOrder As Boolean, typConnection As clsConnectionVars) As Pricing.cls_GetPromoPriceLine
        Dim newLine As New Pricing.cls_GetPromoPriceLine
        Try

            newLine.ID = typLine.ID
            newLine.ProductID = typLine.ProductID
            newLine.ProductGroupID = typLine._ProductGroupID
            newLine.ParamUOMID = typLine._UOMID
            ' For previous-order lines the pricing quantity is what was received; for current
            ' lines it is what is ordered.
            If bIsPrevOrder Then
                newLine.Qty = typLine.QtyReceived
            Else
                newLine.Qty = typLine.QtyOrdered
            End If
            newLine.UnitPrice = typLine.UnitCost
            newLine.TaxID = typLine.TaxID
            newLine.PromotionPriceID = typLine.PromotionPriceID
            newLine.IsPrevOrder = bIsPrevOrder

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return newLine
    End Function

    ''' <summary>
    ''' Builds a complete order line for a product returned by promotion pricing and appends it to
    ''' the order's line array.
    ''' </summary>
    Private Shared Sub AddLineToOrder(typResultLine As Pricing.cls_GetPromoPriceResultLine, ByVal typPurchaseOrder As cls_PurchaseOrder, lStockCategoryID As Long, typConnection As clsConnectionVars)
        Try
            Dim lineEx As New cls_PurchaseOrderLine
            ' The product is reached through its warehouse record for the order's warehouse and
            ' principal, and the product ID from that record is used to load the full product with
            ' its excise details.
            Dim typWMS_ProdWH As cls_WMS_ProdWH = clsProductWarehouse.GetWMS_ProdWH(typPurchaseOrder.WarehouseID, typPurchaseOrder.PrincipalID, typResultLine.ProductID, typConnection)
            Dim typProduct As cls_Product = clsProduct.GetProduct(typConnection, typWMS_ProdWH.ProductID, False, True)
            clsProduct.PopulateExcise(typConnection, typProduct)
            Dim typParamTax As ManageParameters.cls_Param = typConnection.prmParameters.GetParamClass("TAX", typResultLine.TaxID)
            Dim typProdAltUOM As cls_ProdAltUOM = GetProdAltUOM(typResultLine, typPurchaseOrder.PrincipalID, typConnection)
            Dim decExchangeRate As Decimal
            Dim lPurchaseCategoryID As Long

            'Get Purchase category
            lPurchaseCategoryID = clsParamVar.GetID(typConnection, "PURCHASE_CATEGORY", typProduct.ProductTypeID, ManageParameters.ReturnTypes.NumField2, False)
            If lPurchaseCategoryID = 0 Then lPurchaseCategoryID = clsParamVar.GetID(typConnection, "PURCHASE_CATEGORY", typProduct.ProductGroupID, ManageParameters.ReturnTypes.NumField3, False)
            If lPurchaseCategoryID = 0 Then lPurchaseCategoryID = lStockCategoryID

            'Populate PO line from promotion output
            With lineEx
                ' The new number is one past the last line, raised above MaxNumberUsed when
                ' needed: a last line of "5" with MaxNumberUsed 7 gives 8.
                Dim lLastLineNumber As Integer = Val(typPurchaseOrder.PurchaseOrderLines(typPurchaseOrder.PurchaseOrderLines.Length - 1).LineNumber)
                lLastLineNumber += 1
                If lLastLineNumber <= typPurchaseOrder.MaxNumberUsed Then
                    lLastLineNumber = typPurchaseOrder.MaxNumberUsed + 1
                End If
                .LineNumber = lLastLineNumber
                .ProductID = typProduct.ID
                ._ProductCode = typProduct.Code
                ._ProductGroupID = typProduct.ProductGroupID
                ._NonInventory = typProduct.NonInventoryItem
                ._TraceabilityID = typProduct.TraceabilityID
                ._COARequired = YesNoType.No
                ._MandQARelease = YesNoType.No
                .ProductUOMID = typProdAltUOM.ID
                ._UOMID = typProdAltUOM.UOMID
                ._UOMConvQty = typProdAltUOM.ConversionQty
                ._ProductUOMCode = typProdAltUOM._UOM_Code
                .ManualPrice = YesNoType.Yes
                .TaxID = typParamTax.ID
                ._TaxPercentage = typParamTax.NumField1
                ._LeadtTime = 0
                .ExciseID = typProduct.ExciseDutyID
                .ExciseRate = typProduct._ExciseRate
                .ExciseUnit = 0
                .PurchaseCategoryID = lPurchaseCategoryID
                .OriginalDate = typPurchaseOrder.DateWanted
                .ETADate = typPurchaseOrder.ETADate
                .ProductDesc = typResultLine.ProductDesc
                'need to set the unitcost etc before doing the exch calc so that it is calculated
                .UnitCost = typResultLine.UnitPrice
                .QtyOrdered = typResultLine.Qty
                .PromotionPriceID = typResultLine.PromotionPriceID
                ' A promotion line of 3 at 10.00 with 10% tax gives extended cost 30.00, tax 3.00
                ' and a line total of 33.00.
                Dim decExtCost As Decimal = typResultLine.UnitPrice * typResultLine.Qty
                Dim decPercent As Decimal = ._TaxPercentage
                Dim decTax As Decimal = decExtCost * (decPercent / 100)
                decTax = gcmlFunction.RoundNumber(decTax, -1)
                .Tax = decTax
                .LineExtendedCost = decExtCost
                .LineTotal = decExtCost + decTax
                ' CalculateTotals, which runs after all new lines are added, recomputes the local
                ' extended and unit costs of every line.
                Dim decLocalExtCost As Decimal = gcmlFunction.RoundNumber(decExtCost * decExchangeRate, -1)
                .LocalExtendedCost = decLocalExtCost
                Dim decLocalUnitCost As Decimal = gcmlFunction.RoundNumber(typResultLine.UnitPrice * decExchangeRate, 6)
                .LocalUnitCost = decLocalUnitCost
                .SpecialPriceFlag = 0
                .DiscountAmount = 0
                .DiscountPerc = 0
                .DiscountedUnitCost = 0
            End With

            'add to the collection
            ReDim Preserve typPurchaseOrder.PurchaseOrderLines(typPurchaseOrder.PurchaseOrderLines.Length)
            typPurchaseOrder.PurchaseOrderLines(typPurchaseOrder.PurchaseOrderLines.Length - 1) = lineEx
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Finds the product's alternate unit of measure for the principal and the unit returned by
    ''' pricing, creating one when none exists.
    ''' </summary>
    Private Shared Function GetProdAltUOM(typResultLine As Pricing.cls_GetPromoPriceResultLine, lPrincipalID As Long, typConnection As clsConnectionVars) As cls_ProdAltUOM
        Dim myProdAltUOM As New DBStructure.cls_ProdAltUOM
        Try
            myProdAltUOM = clsProdAltUOM.GetProdAltUOM(typConnection, lPrincipalID, typResultLine.ProductID, typResultLine.Param_UOMID)
            ' An ID of zero means no match was found; a record with conversion quantity 1 is
            ' inserted, then read back so the returned object carries its stored ID.
            If myProdAltUOM.ID = 0 Then
                myProdAltUOM.ProductID = typResultLine.ProductID
                myProdAltUOM.ConversionQty = 1
                myProdAltUOM.Active = YesNoType.Yes
                myProdAltUOM.PrincipalID = lPrincipalID
                myProdAltUOM.UOMID = typResultLine.Param_UOMID
                clsProdAltUOM.InsertProdAltUOM(myProdAltUOM, typConnection, False)
                myProdAltUOM = clsProdAltUOM.GetProdAltUOM(typConnection, lPrincipalID, typResultLine.ProductID, typResultLine.Param_UOMID)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return myProdAltUOM
    End Function

    ''' <summary>
    ''' Rebuilds the header totals from the current line array alone and refreshes every
    ''' local-currency amount on the lines, the extra charges and the header.
    ''' </summary>
    Private Shared Sub CalculateTotals(typPurchaseOrder As cls_PurchaseOrder, typConnection As clsConnectionVars)
        Try
            Dim decExchangeRate As Decimal
            Dim decSubTot As Decimal = 0
            Dim decTaxTot As Decimal = 0
            Dim decTotal As Decimal = 0
            ' The buy rate is inverted the same way as in PopulateBackOrder, and a rate of zero
            ' leaves every local amount at zero.
            decExchangeRate = typPurchaseOrder.BuyExchangeRate
            If decExchangeRate > 0.0 Then
                decExchangeRate = 1 / decExchangeRate 'need to invert for multiply of exch
            End If
            For Each lineEx As cls_PurchaseOrderLine In typPurchaseOrder.PurchaseOrderLines
                decSubTot += lineEx.LineExtendedCost
                decTaxTot += lineEx.Tax
                ' The header total adds each line's extended cost and tax; extra charges are
                ' converted below but not added to TotalAmount.
                decTotal += lineEx.LineExtendedCost + lineEx.Tax

                lineEx.LocalExtendedCost = gcmlFunction.RoundNumber(lineEx.LineExtendedCost * decExchangeRate, -1)
                ' Local Unit cost
                lineEx.LocalUnitCost = lineEx.UnitCost * decExchangeRate
                ' Calc line freight and duty costs in local currency
                lineEx.PurchaseFreightAmtLocal = Math.Round((lineEx.LocalExtendedCost * (lineEx.PurchaseFreightPct * 0.01)), 2)
                lineEx.ImportDutyAmtLocal = Math.Round((lineEx.LocalExtendedCost * (lineEx.ImportDutyPct * 0.01)), 2)
            Next

            For Each cRecord As cls_PurchaseOrderExtraCharges In typPurchaseOrder.PurchaseOrderExtraCharges
                cRecord.LocalChargeTotal = gcmlFunction.RoundNumber(cRecord.ChargeTotal * decExchangeRate, -1)
            Next

            ' Header totals are replaced, not added to, so amounts put on the header earlier are
            ' overwritten by the sums of the lines.
            With typPurchaseOrder
                .SubTotal = decSubTot
                .Tax = decTaxTot
                .TotalAmount = decTotal

                .LocalSubTotal = gcmlFunction.RoundNumber(CDec(.SubTotal) * decExchangeRate, -1)
                .LocalTotalExtraCharges = gcmlFunction.RoundNumber(CDec(.TotalExtraCharges) * decExchangeRate, -1)
                .LocalTax = gcmlFunction.RoundNumber(CDec(.Tax) * decExchangeRate, -1)
                .LocalTotalAmount = gcmlFunction.RoundNumber(CDec(.TotalAmount) * decExchangeRate, -1)
                ' The flag is cleared once the local amounts have been recalculated with the
                ' current rate.
                .IsReCalcExchangeRate = 0
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
End Class
