' Builds back orders from an existing sales order, works out each line's extension, discount, tax
' and total, applies promotion pricing and recomputes order totals. PopulateBackOrder turns the
' back-ordered quantities into a new numbered order and, when _UsePromotionPricing is set on the
' source order, hands it to CalculatePromotionPrices. That method sends the order's lines, plus
' lines already despatched under the same order number, to the promotion engine. It then flags
' removed lines, recalculates updated lines through CalculateOrderLine, appends new lines through
' AddLineToOrder and finishes with CalculateTotals. The shared _typDefault settings are created on
' first use, and tax rates are cached in _hstTaxRates by TaxID. Every method catches its
' exceptions and passes them to the connection's Err_Handler instead of rethrowing them here.
Option Strict Off
Option Explicit On

Imports System.Reflection
Imports System.Windows.Forms
Imports DBConnector.DBCommon
Imports CommonLibrary.StringFunctions
Imports CommonLibrary.ArrayFunctions
Imports CommonLibrary.CollectionFunctions
Imports AdvancedTextBox
Imports DBConnector
Imports CommonLibrary
Imports CentralHandlerLibrary
Imports ICS_Security
Imports ManageParameters
Imports DevExpress.XtraReports.UI
Imports Pricing

Partial Public Class clsSalesOrder
    Implements iGetDetails

    ''' <summary>
    ''' Returns the back order built from typSalesOrder, or whatever had been built when an
    ''' exception reached the handler; because typBackOrder starts as a New object, the result is
    ''' not Nothing even if Clone fails.
    ''' </summary>
    Private Shared Function PopulateBackOrder(ByVal typSalesOrder As cls_SalesOrder, ByVal typConnection As clsConnectionVars) As cls_SalesOrder
        Dim typBackOrder As New cls_SalesOrder

        Try
            Dim oOrderNo As Double
            Dim sOrderNo As String
            Dim arrSalesOrderLine() As cls_SalesOrderLine
            Dim iCount As Integer
            Dim l As Integer
            Dim typSOLine As cls_SalesOrderLine
            Dim decTaxRate As Decimal
            Dim decTax As Decimal
            Dim decLineExtension As Decimal
            Dim decDiscountAmount As Decimal

            ' TAX_DECIMALS is read through the shared defaults object; Val gives 0 for a missing
            ' or non-numeric value, and 0 is then treated as 2 decimals.
            If _typDefault Is Nothing Then _typDefault = New clsDefaultValueVar(typConnection, "SALES_ORDER")
            Dim decTaxDecimals As Integer = Val(_typDefault.GetValue("TAX_DECIMALS", clsDefaultValueVar.EnumReturnValue.DefaultValue))
            If decTaxDecimals = 0 Then decTaxDecimals = 2

            ' Every later change is made to the object returned by Clone.
            typBackOrder = typSalesOrder.Clone(typConnection)

            ' The back-order suffix is the source suffix plus one, formatted to at least two
            ' digits: "03" becomes 4 and then "04", and 9 becomes "10".
            oOrderNo = Val(typBackOrder.BackOrderNo) + 1
            sOrderNo = oOrderNo.ToString("00")
            typBackOrder._CreateBackOrder = False
            typBackOrder.BackOrderNo = sOrderNo
            typBackOrder.OperationalStatusID = clsSalesOrderPhysicalStatusVariables.GetStatusID(eSalesOrdPhysicalStatus.Entered, typConnection)
            ' The back order is non-invoiceable when the source asks for non-financial back orders
            ' or is itself non-invoiceable; otherwise it starts as Priced.
            If typSalesOrder._BackOrdersNonFinancial Or (typSalesOrder.FinancialStatusID = clsSalesOrderFinancialStatusVariables.GetStatusID(eSalesOrdFinancialStatus.NonInvoiceable, typConnection)) Then
                typBackOrder.FinancialStatusID = clsSalesOrderFinancialStatusVariables.GetStatusID(eSalesOrdFinancialStatus.NonInvoiceable, typConnection)
            Else
                typBackOrder.FinancialStatusID = clsSalesOrderFinancialStatusVariables.GetStatusID(eSalesOrdFinancialStatus.Priced, typConnection)
            End If
            ' Print flags, dates, invoice links and money totals are reset; the totals must start
            ' at zero because the loop below adds each kept line into them.
            typBackOrder.OrderPrinted = 0
            typBackOrder.DespatchDockedPrinted = 0
            typBackOrder.ConsignmentReference = ""
            typBackOrder.LastUpdated = Now
            typBackOrder.DespatchDate = Nothing
            typBackOrder.InvoiceDate = Nothing
            typBackOrder.SubTotal = 0
            typBackOrder.TotalAmount = 0
            typBackOrder.TotalExtraCharges = 0
            typBackOrder.Tax = 0
            typBackOrder.InvoiceID = 0
            typBackOrder.ProFormaInvoiceID = 0

            'RUN THROUGH GOODS LINES AND SET VARIABLES
            typBackOrder.SalesOrderExtraCharges = New cls_SalesOrderExtraCharge() {}
            ' ReDim to -1 gives a zero-length array, so the first kept line goes in at index 0.
            ReDim arrSalesOrderLine(-1)
            typBackOrder.PackageLines.Clear()
            For l = 0 To typBackOrder.SalesOrderLines.Length - 1
                With typBackOrder.SalesOrderLines(l)
                    ' A line is carried only when it has a positive back-order quantity, is not
                    ' deleted and is not promotion-priced; promotion pricing runs again at the end
                    ' when the source order uses it.
                    If .BackOrderQty > 0 And Not ._IsDeleted And .PromotionPriceID = 0 Then

                        'POPULATE VARIABLES FOR NEW SALES ORDER LINE
                        iCount = arrSalesOrderLine.Length
                        typSOLine = New cls_SalesOrderLine
                        ' Kept lines are renumbered from 1 in the order they are found, so gaps
                        ' left by dropped lines disappear.
                        typSOLine.LineNumber = CStr(iCount + 1)
                        typSOLine.LineTypeID = .LineTypeID
                        typSOLine.ProductID = .ProductID
                        typSOLine.ProductUOMID = .ProductUOMID
                        typSOLine.QtyOrdered = .BackOrderQty
                        ' Stock quantities are in base units: 2 back-ordered cartons with a
                        ' conversion of 12 give 24.
                        typSOLine.SOHQtyOrdered = (.BackOrderQty * ._UOMConvQty)
                        typSOLine.SOHQuantity = (.BackOrderQty * ._UOMConvQty)
                        typSOLine._UOMConvQty = ._UOMConvQty
                        typSOLine.LineCompleted = 0
                        Dim typProdAltUOM As cls_ProdAltUOM = clsProdAltUOM.GetProdAltUOM(.ProductUOMID, typConnection)
                        typSOLine.UnitCost = .UnitCost
                        typSOLine.ManualCost = .ManualCost
                        typSOLine.NonInventory = .NonInventory
                        ' Non-financial back orders carry zero price and excise rate, which gives
                        ' zero extension, tax and total for the line.
                        If typSalesOrder._BackOrdersNonFinancial Then
                            typSOLine.UnitPrice = 0
                            typSOLine.ExciseRate = 0
                        Else
                            typSOLine.UnitPrice = .UnitPrice
                            typSOLine.UnitPriceInclTax = .UnitPriceInclTax
                            typSOLine.ExciseRate = .ExciseRate
                            typSOLine.SystemPrice = .SystemPrice
                        End If
                        typSOLine.ExciseID = .ExciseID
                        typSOLine.ExciseUnit = .ExciseUnit
                        typSOLine.TaxID = .TaxID
                        typSOLine.TaxRate = .TaxRate
                        typSOLine.DiscPercentage = .DiscPercentage
                        ' OrigSalesOrderLineID always points at the first line in the chain: a
                        ' line that came from an earlier back order keeps its origin, otherwise
                        ' the source line's own ID is used.
                        If .OrigSalesOrderLineID = 0 Then
                            typSOLine.OrigSalesOrderLineID = .ID
                        Else
                            typSOLine.OrigSalesOrderLineID = .OrigSalesOrderLineID
                        End If
                        typSOLine._ProductGroupID = ._ProductGroupID
                        typSOLine._ParamUOMID = ._ParamUOMID
                        typSOLine._TraceabilityID = ._TraceabilityID

                        'PERFORM CALCULATIONS FOR LINE TO OBTAIN LINE TOTAL
                        Dim decQty As Decimal = typSOLine.QtyOrdered
                        Dim decUnitPrice As Decimal = typSOLine.UnitPrice
                        ' Same arithmetic as CalculateOrderLine on the ordered quantity: qty 3 at
                        ' 10.00 gives 30.00; a 10% discount gives 3.00 off and an extension of
                        ' 27.00.
                        decLineExtension = gcmlFunction.RoundNumber(decQty * decUnitPrice, -1)
                        decDiscountAmount = 0
                        decTaxRate = .DiscPercentage
                        If decTaxRate <> 0 Then
                            decTaxRate = decTaxRate / 100
                            decDiscountAmount = gcmlFunction.RoundNumber(decLineExtension * decTaxRate, -1)
                            decLineExtension = gcmlFunction.RoundNumber(decLineExtension - decDiscountAmount, -1)
                        End If

                        ' The rate for each TaxID is fetched from the TAX parameters once and then
                        ' read from the shared cache; with a rate of 10, an extension of 27.00
                        ' gives tax 2.70 at two decimals.
                        If _hstTaxRates(.TaxID) Is Nothing Then
                            decTaxRate = typConnection.prmParameters.GetParamID("TAX", SearchParam_Types.ID, .TaxID, SearchParam_SortByTypes.Code)
                            _hstTaxRates(.TaxID) = decTaxRate
                        Else
                            decTaxRate = _hstTaxRates(.TaxID)
                        End If
                        decTax = gcmlFunction.RoundNumber(decLineExtension * (decTaxRate / 100), decTaxDecimals)

                        'SET TOTALS IN SALES ORDER
                        typBackOrder.SubTotal += decLineExtension
                        typBackOrder.Tax += decTax
                        typBackOrder.TotalAmount += decTax + decLineExtension
                        'line level GST Totals
                        typSOLine.Tax = decTax
                        typSOLine.LineExtension = decLineExtension
                        typSOLine.DiscountAmount = decDiscountAmount
                        typSOLine.LineTotal = gcmlFunction.RoundNumber(decLineExtension + decTax, -1)

                        typSOLine.Comment = .Comment
                        typSOLine.Tint = .Tint
                        typSOLine.WarehouseID = .WarehouseID
                        typSOLine.DespatchDate = .DespatchDate
                        Dim lProductUOMID As Long = .ProductUOMID

                        ' ReDim Preserve grows the array by one for each kept line, keeping the
                        ' lines already stored.
                        ReDim Preserve arrSalesOrderLine(iCount)
                        arrSalesOrderLine(iCount) = typSOLine
                    End If
                End With
            Next l
            ' The new array replaces the cloned lines, so lines with nothing back-ordered are
            ' dropped from the back order.
            typBackOrder.SalesOrderLines = arrSalesOrderLine

            If typSalesOrder._UsePromotionPricing Then CalculatePromotionPrices(typBackOrder, typConnection)

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

        Return typBackOrder

    End Function

    ''' <summary>
    ''' Recomputes a single line's LineExtension, DiscountAmount, Tax and LineTotal from its
    ''' UnitPrice, DiscPercentage and TaxID, using QtyShipped when bIsDespatching is set and
    ''' QtyOrdered otherwise; order totals are left for CalculateTotals.
    ''' </summary>
    Public Shared Sub CalculateOrderLine(ByVal typLine As cls_SalesOrderLine, ByVal bIsDespatching As Boolean, ByVal typConnection As clsConnectionVars)
        Try

            Dim decTax As Decimal
            Dim decLineExtension As Decimal
            Dim decUnitPrice As Decimal
            Dim decTaxRate As Decimal
            Dim decDiscountAmount As Decimal
            Dim decQty As Decimal

            If bIsDespatching Then
                decQty = typLine.QtyShipped
            Else
                decQty = typLine.QtyOrdered
            End If

            If _typDefault Is Nothing Then _typDefault = New clsDefaultValueVar(typConnection, "SALES_ORDER")
            Dim decTaxDecimals As Integer = Val(_typDefault.GetValue("TAX_DECIMALS", clsDefaultValueVar.EnumReturnValue.DefaultValue))
            If decTaxDecimals = 0 Then decTaxDecimals = 2

            decUnitPrice = typLine.UnitPrice
            decLineExtension = gcmlFunction.RoundNumber(decQty * decUnitPrice, -1)
            decTaxRate = typLine.DiscPercentage
            ' With no discount percentage, decDiscountAmount keeps its default of 0, so
            ' DiscountAmount is written as 0.
            If decTaxRate <> 0 Then
                decTaxRate = decTaxRate / 100
                decDiscountAmount = gcmlFunction.RoundNumber(decLineExtension * decTaxRate, -1)
                decLineExtension = gcmlFunction.RoundNumber(decLineExtension - decDiscountAmount, -1)
            End If

            If _hstTaxRates(typLine.TaxID) Is Nothing Then
                decTaxRate = typConnection.prmParameters.GetParamID("TAX", SearchParam_Types.ID, typLine.TaxID, SearchParam_SortByTypes.Code)
                _hstTaxRates(typLine.TaxID) = decTaxRate
            Else
                decTaxRate = _hstTaxRates(typLine.TaxID)
            End If
            decTax = gcmlFunction.RoundNumber(decLineExtension * (decTaxRate / 100), decTaxDecimals)

            typLine.Tax = decTax
            typLine.LineExtension = decLineExtension
            typLine.DiscountAmount = decDiscountAmount
            typLine.LineTotal = gcmlFunction.RoundNumber(decLineExtension + decTax, -1)

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the promotion engine over the order and applies its result; if PricedOK is false, no
    ''' line or total is changed.
    ''' </summary>
    Public Shared Sub CalculatePromotionPrices(ByVal typSalesOrder As cls_SalesOrder, ByVal typConnection As clsConnectionVars)
        Try
            Dim typPriceHeader As New cls_GetPromoPriceHeader
            Dim typPriceLine As cls_GetPromoPriceLine
            With typPriceHeader
                .IsSalesOrder = True
                .CustomerID = typSalesOrder.CustomerID
                .CustomerGroupID = typSalesOrder.Customer.CustomGroupID
                .AltCustomerGroupID = typSalesOrder.Customer.AltCustomerGroupID
                .PriceDate = typSalesOrder.OrderDate
                .OrderDate = typSalesOrder.OrderDate
                .PromoProductID = typSalesOrder._PromotionProductID
                .WarehouseID = typSalesOrder.WarehouseID
            End With

            ' The physical status ID is mapped through NumField1 of SALES_ORDER_PHYSICAL_STATUS to
            ' the status enum, and each of the three dispatched states switches pricing to shipped
            ' quantities.
            Dim iStatusID As Integer = clsParamVar.GetEnum(typConnection, "SALES_ORDER_PHYSICAL_STATUS", typSalesOrder.OperationalStatusID, ReturnTypes.NumField1, False)
            Dim bPricingShipped As Boolean

            If iStatusID = eSalesOrdPhysicalStatus.Dispatched _
                    OrElse _
                iStatusID = eSalesOrdPhysicalStatus.Dispatched_PartialReturnToStock _
                    OrElse _
                iStatusID = eSalesOrdPhysicalStatus.Dispatched_ReturnedToStock Then
                bPricingShipped = True
            Else
                bPricingShipped = False
            End If

            For Each typSOLine As cls_SalesOrderLine In typSalesOrder.SalesOrderLines
                typPriceLine = PopulatePromoLine(typSOLine, bPricingShipped, False, typConnection)
                ' Lines with zero quantity are sent only if they already carry a promotion price.
                If typPriceLine.Qty <> 0 Or typPriceLine.PromotionPriceID > 0 Then typPriceHeader.Lines.Add(typPriceLine)
            Next typSOLine

            ' For a saved back order, lines despatched under the same order number are added as
            ' previous-order lines priced on their shipped quantity, so the engine sees what has
            ' already gone out.
            If typSalesOrder.ID > 0 AndAlso Val(typSalesOrder.BackOrderNo) > 0 Then
                typSalesOrder._OrigLinesDespatched = GetOrigQtysDespatched(typSalesOrder.OrderNo, 999999, typConnection)
                If typConnection.dbcConnector.DatasetIsEmpty(typSalesOrder._OrigLinesDespatched) = TrueFalseErrorType.False Then
                    For Each rowLine As DataRow In typSalesOrder._OrigLinesDespatched.Tables(0).Rows
                        ' Rows with no product are skipped.
                        If Val(rowLine("ProductID").ToString) > 0 Then
                            typPriceLine = PopulatePromoLine(rowLine, True, typConnection)
                            If typPriceLine.Qty <> 0 Or typPriceLine.PromotionPriceID > 0 Then typPriceHeader.Lines.Add(typPriceLine)
                        End If
                    Next rowLine
                End If
            End If

            Dim typPromoPriceResult As cls_GetPromoPriceResult = clsGetPromoPrice.CalcPromoPrice(typPriceHeader, typConnection.chlHandler, typConnection.prmParameters, Nothing, False)
            If typPromoPriceResult.PricedOK Then
                Dim typPriceDefaults As New clsDefaultValueVar(typConnection, "SALES_ORDER_PRICING")
                Dim typSODef As New clsDefaultValueVar(typConnection, "SALES_ORDER")

                ' CALC_GST_BEFORE_APPLY_QTY decides whether AddLineToOrder works out tax per unit
                ' before multiplying by quantity or on the whole line.
                Dim bCalcGSTFirst As Boolean = typPriceDefaults.GetValue_DefaultValue("CALC_GST_BEFORE_APPLY_QTY") = clsYesNoVar.Yes(typConnection)
                Dim iTaxDecimals As Integer = typSODef.GetValue_DefaultValue("TAX_DECIMALS")
                If iTaxDecimals = 0 Then iTaxDecimals = 2

                ' Removed lines are only flagged _IsDeleted and stay in the array; CalculateTotals
                ' leaves them out. Only IDs above zero can match a line, and the search stops at
                ' the first match.
                For Each lLineID As Long In typPromoPriceResult.RemoveLines
                    If lLineID > 0 Then
                        For Each typSOLine As cls_SalesOrderLine In typSalesOrder.SalesOrderLines
                            If typSOLine.ID = lLineID Then
                                typSOLine._IsDeleted = True
                                Exit For
                            End If
                        Next typSOLine
                    End If
                Next lLineID

                ' Updated lines take the engine's quantity, and also its shipped quantity when
                ' pricing on shipped quantities; their back-order quantity is cleared and their
                ' money values are recalculated at the existing UnitPrice.
                For Each typPromoLine As cls_GetPromoPriceResultLine In typPromoPriceResult.UpdateLines
                    If typPromoLine.ID > 0 Then
                        For Each typSOLine As cls_SalesOrderLine In typSalesOrder.SalesOrderLines
                            If typSOLine.ID = typPromoLine.ID Then
                                typSOLine.QtyOrdered = typPromoLine.Qty
                                If bPricingShipped Then typSOLine.QtyShipped = typPromoLine.Qty
                                typSOLine.BackOrderQty = 0
                                CalculateOrderLine(typSOLine, bPricingShipped, typConnection)
                                Exit For
                            End If
                        Next typSOLine
                    End If
                Next typPromoLine

                ' Lines added by the promotion are appended to the end of SalesOrderLines.
                For Each typPromoLine As cls_GetPromoPriceResultLine In typPromoPriceResult.NewLines
                    AddLineToOrder(typPromoLine, typSalesOrder, bCalcGSTFirst, iTaxDecimals, typConnection)
                Next typPromoLine

                ' Totals are rebuilt last because the line-level steps above change line values
                ' only.
                CalculateTotals(typSalesOrder, typConnection)
            End If

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Turns a despatched-line row into a promotion line; the row's fields go into a temporary
    ''' order line, which the other overload converts.
    ''' </summary>
    Private Shared Function PopulatePromoLine(ByVal rowLine As DataRow, ByVal bIsPrevOrder As Boolean, ByVal typConnection As clsConnectionVars) As cls_GetPromoPriceLine
        Try
            Dim typLine As New cls_SalesOrderLine With {
                .ID = CLng(rowLine("ID")),
                .ProductID = CLng(rowLine("ProductID")),
                ._ProductGroupID = CLng(rowLine("ProductGroupID")),
                ._ParamUOMID = CLng(rowLine("ParamUOMID"))
            }
            ' Previous-order rows take QtyShipped and other rows take QtyOrdered; the same flag is
            ' passed for both arguments below, so previous-order rows are always priced on shipped
            ' quantity.
            If bIsPrevOrder Then typLine.QtyShipped = CDbl(rowLine("QtyShipped")) Else typLine.QtyOrdered = CDbl(rowLine("QtyOrdered"))
            typLine.UnitPrice = CDec(rowLine("UnitPrice"))
            typLine.TaxID = CLng(rowLine("TaxID"))
            typLine.PromotionPriceID = CLng(rowLine("PromotionPriceID"))
            Return PopulatePromoLine(typLine, bIsPrevOrder, bIsPrevOrder, typConnection)
        Catch Ex As Exception
            ' A DBNull in any of these columns makes the conversion throw, and Nothing is then
            ' returned.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Copies the fields the promotion engine needs from an order line, picking shipped or ordered
    ''' quantity with bUseShippedQty and marking the line with bIsPrevOrder.
    ''' </summary>
    Private Shared Function PopulatePromoLine(ByVal typLine As cls_SalesOrderLine, ByVal bUseShippedQty As Boolean, ByVal bIsPrevOrder As Boolean, ByVal typConnection As clsConnectionVars) As cls_GetPromoPriceLine
        Dim typPriceLine As New cls_GetPromoPriceLine
        Try
            With typPriceLine
                .ID = typLine.ID
                .ProductID = typLine.ProductID
                .ProductGroupID = typLine._ProductGroupID
                .ParamUOMID = typLine._ParamUOMID
                If bUseShippedQty Then .Qty = typLine.QtyShipped Else .Qty = typLine.QtyOrdered
                .UnitPrice = typLine.UnitPrice
                .TaxID = typLine.TaxID
                .PromotionPriceID = typLine.PromotionPriceID
                .IsPrevOrder = bIsPrevOrder
            End With
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return typPriceLine
    End Function

    ''' <summary>
    ''' Builds a new order line from a promotion result line, loading the product, its warehouse
    ''' record, the tax rate and a unit of measure, then appends it to the order.
    ''' </summary>
    Private Shared Sub AddLineToOrder(ByVal typResultLine As cls_GetPromoPriceResultLine, ByVal typSalesOrder As cls_SalesOrder, ByVal bCalcGSTFirst As Boolean, ByVal iTaxDecimals As Integer, ByVal typConnection As clsConnectionVars)
        Try
            Dim typNewLine As New cls_SalesOrderLine
            Dim typProductWarehouse As cls_WMS_ProdWH
            Dim typProduct As cls_Product
            Dim typProdAltUOM As cls_ProdAltUOM
            Dim typTaxParam As cls_Param
            Dim decTaxRate As Decimal
            Dim decLineTotal As Decimal
            Dim decUnitTax As Decimal
            Dim decTax As Decimal
            Dim decLineExtension As Decimal
            Dim decUnitPrice As Decimal
            Dim decUnitPriceInclTax As Decimal
            ' Principal -1 is passed to both the warehouse-product lookup and the unit-of-measure
            ' lookup.
            Dim lPrincipalID As Long = -1

            typProductWarehouse = clsProductWarehouse.GetWMS_ProdWH(typSalesOrder.WarehouseID, lPrincipalID, typResultLine.ProductID, typConnection)
            typProduct = clsProduct.GetProduct(typConnection, typProductWarehouse.ProductID, False, True)
            typTaxParam = typConnection.prmParameters.GetParamClass("TAX", typResultLine.TaxID)
            ' The tax percentage comes from NumField1 of the TAX parameter named by the result
            ' line.
            decTaxRate = typTaxParam.NumField1
            typProdAltUOM = GetProdAltUOM(typResultLine, lPrincipalID, typConnection)

            With typNewLine
                ' The new number is the last line's number plus one, so "7" gives "8"; an empty
                ' SalesOrderLines array makes this index -1 and the exception goes to the handler.
                Dim iLineNumber As Integer = CInt(Val(typSalesOrder.SalesOrderLines(typSalesOrder.SalesOrderLines.Length - 1).LineNumber))
                iLineNumber += 1
                .LineNumber = CStr(iLineNumber)
                .ProductID = typProduct.ID
                ._ProductCode = typProduct.Code
                ._ProductGroupID = typProduct.ProductGroupID
                ._NonInventory = typProduct.NonInventoryItem
                ._TraceabilityID = typProduct.TraceabilityID
                .ProductUOMID = typProdAltUOM.ID
                ._ParamUOMID = typProdAltUOM.UOMID
                ._UOMConvQty = typProdAltUOM.ConversionQty
                ._ProductUOMCode = typProdAltUOM._UOM_Code
                .UnitCost = 0
                .ManualCost = YesNoType.No
                .NonInventory = YesNoType.No
                If clsSalesOrderLine.IsNonInventoryLine(typSalesOrder.OrderTypeID, iLineNumber, typConnection) Then .NonInventory = YesNoType.Yes
                .ManualPrice = YesNoType.Yes
                .CataloguePrice = YesNoType.No
                .TaxID = typTaxParam.ID
                .ExciseID = typProduct.ExciseDutyID
                .ExciseRate = 0
                .ExciseUnit = 0
                ._PackSize = typProduct.PackSize
                ._BinLocationID = typProductWarehouse.BinLocationID
                .DespatchDate = typSalesOrder.DespatchDate
                .UnitPrice = typResultLine.UnitPrice
                .ProductDesc = typResultLine.ProductDesc
                .QtyOrdered = typResultLine.Qty
                .PromotionPriceID = typResultLine.PromotionPriceID
                decUnitPrice = typResultLine.UnitPrice
                ' The two branches can give different results: at 0.04 each, qty 100 and 10% tax,
                ' working per unit gives unit tax 0.00, total 4.00, extension 3.64 and tax 0.36,
                ' while working per line gives extension 4.00, tax 0.40 and total 4.40.
                If bCalcGSTFirst Then
                    decUnitTax = gcmlFunction.RoundNumber((decUnitPrice * (decTaxRate / 100)), iTaxDecimals)
                    decUnitPriceInclTax = decUnitPrice + decUnitTax
                    decLineTotal = gcmlFunction.RoundNumber(typResultLine.Qty * decUnitPriceInclTax, -1)
                    ' A rate of -100 would make the divisor 1 + (-1) zero, so the extension is set
                    ' to zero instead.
                    If decTaxRate = -100 Then
                        decLineExtension = gcmlFunction.RoundNumber(0D, iTaxDecimals)
                    Else
                        decLineExtension = gcmlFunction.RoundNumber(decLineTotal / (1 + (decTaxRate / 100)), iTaxDecimals)
                    End If
                    decTax = gcmlFunction.RoundNumber(decLineTotal - decLineExtension, -1)
                Else
                    decUnitTax = gcmlFunction.RoundNumber((decUnitPrice * (decTaxRate / 100)), iTaxDecimals)
                    decUnitPriceInclTax = decUnitPrice + decUnitTax
                    decLineExtension = gcmlFunction.RoundNumber(typResultLine.Qty * decUnitPrice, -1)
                    decTax = gcmlFunction.RoundNumber(decLineExtension * (decTaxRate / 100), iTaxDecimals)
                    decLineTotal = gcmlFunction.RoundNumber(decLineExtension + decTax, -1)
                End If
                .UnitPrice = decUnitPrice
                .UnitPriceInclTax = decUnitTax
                .DiscountAmount = 0
                .DiscPercentage = 0
                .Tax = decTax
                .TaxRate = decTaxRate
                .UnitPriceInclTax = decUnitPriceInclTax
                .LineExtension = decLineExtension
                .LineTotal = gcmlFunction.RoundNumber(decLineTotal, -1)
                .WarehouseID = typSalesOrder.WarehouseID
            End With
            ' The array is grown by one and the new line is stored in the last slot.
            ReDim Preserve typSalesOrder.SalesOrderLines(typSalesOrder.SalesOrderLines.Length)
            typSalesOrder.SalesOrderLines(typSalesOrder.SalesOrderLines.Length - 1) = typNewLine
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the unit-of-measure record for the product, principal and UOM; if none exists, one
    ''' is inserted with conversion 1 and active, then read back so the returned record has its
    ''' stored ID.
    ''' </summary>
    Private Shared Function GetProdAltUOM(ByVal typResultLine As cls_GetPromoPriceResultLine, ByVal lPrincipalID As Long, ByVal typConnection As clsConnectionVars) As cls_ProdAltUOM
        Dim typProdAltUOM As New cls_ProdAltUOM
        Try
            typProdAltUOM = clsProdAltUOM.GetProdAltUOM(typConnection, lPrincipalID, typResultLine.ProductID, typResultLine.Param_UOMID)
            If typProdAltUOM.ID = 0 Then
                typProdAltUOM.ProductID = typResultLine.ProductID
                typProdAltUOM.ConversionQty = 1
                typProdAltUOM.Active = YesNoType.Yes
                typProdAltUOM.PrincipalID = lPrincipalID
                typProdAltUOM.UOMID = typResultLine.Param_UOMID
                clsProdAltUOM.InsertProdAltUOM(typProdAltUOM, typConnection, False)
                typProdAltUOM = clsProdAltUOM.GetProdAltUOM(typConnection, lPrincipalID, typResultLine.ProductID, typResultLine.Param_UOMID)
            End If
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
        ' If an exception occurs, whatever object was last assigned is returned, starting with the
        ' empty one created above.
        Return typProdAltUOM
    End Function

    ''' <summary>
    ''' Recomputes the order's SubTotal, Tax, TotalExtraCharges and TotalAmount from the lines not
    ''' flagged deleted and from every extra charge.
    ''' </summary>
    Public Shared Sub CalculateTotals(ByVal typSalesOrder As cls_SalesOrder, ByVal typConnection As clsConnectionVars)
        Try
            Dim decSubTotal As Decimal = 0
            Dim decTax As Decimal = 0
            Dim decTotalAmount As Decimal = 0
            Dim decTotalExtraCharges As Decimal = 0

            For Each typSalesOrderLine As cls_SalesOrderLine In typSalesOrder.SalesOrderLines
                With typSalesOrderLine
                    If Not ._IsDeleted Then
                        ' Each line's extension is rounded before it is added, while line tax is
                        ' summed as stored.
                        decSubTotal += gcmlFunction.RoundNumber(.LineExtension, -1)
                        decTax += .Tax
                    End If
                End With
            Next typSalesOrderLine

            ' Extra charges add their tax to the order tax and their ChargeTotal to the
            ' extra-charge total.
            For Each typExtraCharge As cls_SalesOrderExtraCharge In typSalesOrder.SalesOrderExtraCharges
                With typExtraCharge
                    decTax += .Tax
                    decTotalExtraCharges += gcmlFunction.RoundNumber(.ChargeTotal, -1)
                End With
            Next typExtraCharge

            ' TotalAmount adds the three rounded parts: subtotal 27.00, tax 2.70 plus charge tax
            ' 0.50, and charges 5.00 give 35.20; the stored SubTotal and Tax are the unrounded
            ' sums.
            decTotalAmount = gcmlFunction.RoundNumber(decSubTotal, -1) + gcmlFunction.RoundNumber(decTax, -1) + gcmlFunction.RoundNumber(decTotalExtraCharges, -1)
            typSalesOrder.SubTotal = decSubTotal
            typSalesOrder.Tax = decTax
            typSalesOrder.TotalExtraCharges = decTotalExtraCharges
            typSalesOrder.TotalAmount = decTotalAmount
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
