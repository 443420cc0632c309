' Recomputes purchase order totals after exchange rate changes, writes received unit costs into
' supplier product records, and revalues the creditor invoice linked to an order.
' RequireReCalcExchangeRate stamps a new buy rate and a recalc flag on open orders of one
' currency. ReCalcExchangeRates then passes every flagged order through ReCalculateTotals. That
' method either clears the flag on cancelled or receipted orders or loads lines and extra charges,
' recalculates and saves. UpdateSupplierProduct builds one SQL batch, with insert blocks from
' GetSQL_InsertSupplierProduct, and runs it as a single transaction.
' UpdateCreditorInvoice_FromPurchaseOrder rebuilds the invoice's GL distribution and totals from
' the order's distribution detail, and every method reports exceptions through the connection's
' error handler instead of rethrowing.
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports ICS.Connect.Utilities
Imports DBConnector.DBConnection

Partial Public Class clsPurchaseOrder
    Implements AdvancedTextBox.iGetDetails


#Region "PO Status Changes"

    ''' <summary>
    ''' Recalculates and saves one order's totals, or, for cancelled or receipted orders, only
    ''' clears the recalc flag. The result starts as True, so it stays True if an exception occurs
    ''' before either database call assigns it.
    ''' </summary>
    Public Shared Function ReCalculateTotals(ByVal typPurchaseOrder As cls_PurchaseOrder,
                                              ByVal typConnection As clsConnectionVars) As Boolean

        ReCalculateTotals = True

        Try

            Dim strSQL As String = ""
            Dim lCancelled As Long = CLng(clsPurchaseOrderStatusVar.GetValue(ePurchaseOrderStatus.Cancelled, typConnection, ManageParameters.ReturnTypes.ID))
            Dim lReceipted As Long = CLng(clsPurchaseOrderStatusVar.GetValue(ePurchaseOrderStatus.Receipted, typConnection, ManageParameters.ReturnTypes.ID))


            ' reset the flag to false if the po is cancelled or reciepted
            If typPurchaseOrder.StatusID = CDbl(clsPurchaseOrderStatusVar.GetValue(ePurchaseOrderStatus.Cancelled, typConnection, ManageParameters.ReturnTypes.ID)) Or _
                typPurchaseOrder.StatusID = CDbl(clsPurchaseOrderStatusVar.GetValue(ePurchaseOrderStatus.Receipted, typConnection, ManageParameters.ReturnTypes.ID)) Then

                ' Cancelled and receipted orders are never revalued; clearing IsReCalcExchangeRate
                ' keeps ReCalcExchangeRates, which selects only flagged rows, from picking this
                ' order up again.
                strSQL = "UPDATE PurchaseOrder SET IsReCalcExchangeRate = 0"
                strSQL &= " WHERE PurchaseOrderID = " & typPurchaseOrder.ID
                ReCalculateTotals = typConnection.dbcConnector.ExecSQL(strSQL)

                ' Leaving here makes the ExecSQL result the return value; totals of closed orders
                ' are not recalculated.
                Exit Function
            End If

            'Make sure the PO Lines is populated before using it.
            If (typPurchaseOrder.PurchaseOrderLines Is Nothing OrElse typPurchaseOrder.PurchaseOrderLines.Count = 0) Then clsPurchaseOrderLine.PopulatePurchaseOrderLines(typPurchaseOrder, typConnection, False)
            'Make sure the PO extra charges is populated before using it.
            If (typPurchaseOrder.PurchaseOrderExtraCharges Is Nothing OrElse typPurchaseOrder.PurchaseOrderExtraCharges.Count = 0) Then clsPurchaseOrderExtraCharges.PopulateExtraChargesLines(typPurchaseOrder, typConnection)


            'Calculate the totals
            CalculateTotals(typPurchaseOrder, typConnection)

            ' update the purchase order
            ReCalculateTotals = UpdatePurchaseOrder(typPurchaseOrder, False, typConnection)

        Catch ex As Exception
            ' The error is reported with critical style and swallowed, so callers see only the
            ' Boolean.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Stamps dFXRate as the buy rate on every order in lCurrencyID that is neither cancelled nor
    ''' receipted and whose rate differs, and flags those orders for recalculation. It then returns
    ''' how many orders of that currency carry the flag, or 0 when the count query yields no rows or
    ''' an error occurs.
    ''' </summary>
    Public Shared Function RequireReCalcExchangeRate(ByVal lCurrencyID As Long, ByVal dFXRate As Decimal, ByVal typconnection As clsConnectionVars) As Integer

        RequireReCalcExchangeRate = 0
        Dim strSQL As String = ""

        Try
            Dim lCancelled As Long = CLng(clsPurchaseOrderStatusVar.GetValue(ePurchaseOrderStatus.Cancelled, typconnection, ManageParameters.ReturnTypes.ID))
            Dim lReceipted As Long = CLng(clsPurchaseOrderStatusVar.GetValue(ePurchaseOrderStatus.Receipted, typconnection, ManageParameters.ReturnTypes.ID))

            'set flag for all purchase orders of this currency to be recalculated except for CANCELLED or receipted one              
            strSQL = "UPDATE PurchaseOrder SET IsReCalcExchangeRate = 1, BuyExchangeRate = " & dFXRate
            strSQL &= " WHERE CurrencyID = " & lCurrencyID
            ' Orders already at this rate are left untouched, so a second call with the same rate
            ' flags nothing new.
            strSQL &= " AND BuyExchangeRate <> " & dFXRate
            strSQL &= " AND StatusID <> " & lCancelled
            strSQL &= " AND StatusID <> " & lReceipted

            typconnection.dbcConnector.ExecSQL(strSQL)

            'find out if there are any orders to be recalculated
            strSQL = "Select COUNT(ID) as Count From PurchaseOrder WHERE IsReCalcExchangeRate = 1"
            ' The count also includes orders of this currency that earlier calls flagged and that
            ' have not yet been recalculated, not just those updated above.
            strSQL &= " AND CurrencyID = " & lCurrencyID
            Dim DstData As DataSet = typconnection.dbcConnector.GetDataSet(strSQL)
            If typconnection.dbcConnector.DatasetIsEmpty(DstData) = DBConnector.TrueFalseErrorType.False Then
                RequireReCalcExchangeRate = CInt(DstData.Tables(0).Rows(0)("Count"))
            End If

        Catch ex As Exception
            typconnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Processes every flagged order across all currencies and reloads each one from the database
    ''' before recalculating it. The flags come from RequireReCalcExchangeRate.
    ''' </summary>
    Public Shared Function ReCalcExchangeRates(ByVal typconnection As clsConnectionVars) As Boolean

        ReCalcExchangeRates = False

        Dim strSQL As String = ""
        Try

            Dim typPurchaseOrder As New cls_PurchaseOrder
            strSQL = "SELECT ID FROM PurchaseOrder WHERE IsReCalcExchangeRate = 1"
            Dim DstData As DataSet = typconnection.dbcConnector.GetDataSet(strSQL)
            If typconnection.dbcConnector.DatasetIsEmpty(DstData) = DBConnector.TrueFalseErrorType.False Then
                For Each DtrRow As DataRow In DstData.Tables(0).Rows
                    typPurchaseOrder = clsPurchaseOrder.GetPurchaseOrder(CType(DtrRow("ID"), Long), typconnection, False)
                    ' The result is overwritten on each pass, so the value returned is that of the
                    ' last order processed; it stays False when no order is flagged.
                    ReCalcExchangeRates = ReCalculateTotals(typPurchaseOrder, typconnection)
                Next

            End If

        Catch ex As Exception
            typconnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

    Private Shared Function UpdateSupplierProduct(ByVal typPurchaseOrder As cls_PurchaseOrder, ByVal typConnection As clsConnectionVars) As Boolean

        Try
            Dim strSQL As String = ""
            Dim lCounter As Integer

            Dim bIsBackOrder As Boolean = False, bDoNotUpdateSupplierProducts As Boolean = False

            ' _typPODefaults is a shared cache of the PURCHASE_ORDER default values, built on
            ' first use and reused by later calls.
            If _typPODefaults Is Nothing Then _typPODefaults = New clsDefaultValueVar(typConnection, "PURCHASE_ORDER")

            'Is there maybe any other task type there for the other order types to NOT update the supplier products?
            bIsBackOrder = typPurchaseOrder.OrderTypeID = clsParamVar.GetID(typConnection, "PURCHASE_ORDER_TYPE", 3, ManageParameters.ReturnTypes.NumField1, False)

            'DoNotUpdateSupplierPrice
            If Val(_typPODefaults.GetValue("DO_NOT_UPDATE_SUPPLIER_PRODUCT", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ManageParameters.ReturnTypes.ID) Then bDoNotUpdateSupplierProducts = True

            'get out of here if we need to
            If typPurchaseOrder._IsSundry OrElse bIsBackOrder OrElse bDoNotUpdateSupplierProducts Then Return True

            ' @Ranking is declared once for the whole batch because each insert block from
            ' GetSQL_InsertSupplierProduct reuses it, and T-SQL allows a variable to be declared
            ' only once per batch. If every line is skipped, the batch holds only this
            ' declaration.
            strSQL = "DECLARE @Ranking AS Int" & vbNewLine
            For lCounter = 0 To typPurchaseOrder.PurchaseOrderLines.Length - 1
                With typPurchaseOrder.PurchaseOrderLines(lCounter)

                    'Do not update supplier product for special price lines
                    If .SpecialPriceFlag = DBConnector.YesNoType.Yes Then Continue For

                    ' if product is a pick and product in supplier product table
                    ' then update the supplier product table
                    strSQL &= "IF NOT EXISTS(SELECT ID FROM WMS_SupplierProduct WHERE ProductID = " & .ProductID
                    ' Supplier products are keyed by product, supplier and UOM. A line with no
                    ' matching row gets an insert; otherwise the existing row is updated.
                    strSQL &= " AND SupplierID = " & typPurchaseOrder.SupplierID
                    strSQL &= " AND UOMID = " & .ProductUOMID
                    strSQL &= " ) " & vbNewLine
                    strSQL &= vbTab & "BEGIN" & vbNewLine
                    strSQL &= GetSQL_InsertSupplierProduct(typPurchaseOrder, lCounter, typConnection)
                    strSQL &= vbTab & "END" & vbNewLine
                    strSQL &= "ELSE" & vbNewLine
                    strSQL &= vbTab & "BEGIN" & vbNewLine
                    strSQL &= "     UPDATE WMS_SupplierProduct"
                    strSQL &= "     SET" & vbNewLine
                    ' Within one UPDATE the right-hand side reads pre-update values, so the old
                    ' current price, date and currency move into the previous columns before being
                    ' overwritten.
                    strSQL &= "       PreviousPrice = CurrentPrice" & vbNewLine
                    strSQL &= vbTab & vbTab & ", PreviousDate = CurrentDate" & vbNewLine
                    strSQL &= vbTab & vbTab & ", PrevCurrencyID = CurCurrencyID" & vbNewLine
                    strSQL &= vbTab & vbTab & ", CurrentPrice = " & .UnitCost & vbNewLine
                    ' The order's ReceiptDate, not the date of the run, becomes the new
                    ' CurrentDate.
                    strSQL &= vbTab & vbTab & ", CurrentDate = " & typConnection.dbcConnector.Date2SQL(typPurchaseOrder.ReceiptDate) & vbNewLine
                    strSQL &= vbTab & vbTab & ", CurCurrencyID = " & typPurchaseOrder.CurrencyID & vbNewLine
                    strSQL &= vbTab & "  WHERE " & vbNewLine
                    strSQL &= vbTab & "  WMS_SupplierProduct.ProductID = " & .ProductID
                    strSQL &= "     AND SupplierID = " & typPurchaseOrder.SupplierID
                    strSQL &= "     AND UOMID = " & .ProductUOMID
                    ' Rows whose price and currency already match the line are skipped, so the
                    ' previous values are not replaced with identical ones.
                    strSQL &= "     AND (WMS_SupplierProduct.CurrentPrice <> " & .UnitCost
                    strSQL &= " OR WMS_SupplierProduct.CurCurrencyID <> " & typPurchaseOrder.CurrencyID & ")" & vbNewLine
                    strSQL &= vbTab & "END" & vbNewLine
                End With
            Next

            'update the supplier product table
            Return typConnection.dbcConnector.ExecTransaction(strSQL)

        Catch ex As Exception
            ' After the error is reported, the function returns the Boolean default False.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    Private Shared Function GetSQL_InsertSupplierProduct(ByVal typPurchaseOrder As cls_PurchaseOrder, ByVal iCounter As Integer, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typPurchaseOrder.PurchaseOrderLines(iCounter)
                'get a new ranking number
                strSQL &= "SET @Ranking = (SELECT MAX(Ranking) + 1 FROM WMS_SupplierProduct WHERE ProductID ="
                ' The new row ranks after every existing supplier of this product and UOM: with
                ' rankings 1 and 2 present, MAX + 1 gives 3; with none, MAX is NULL and the next
                ' statement sets 1.
                strSQL &= .ProductID & " AND UOMID = " & .ProductUOMID & ")" & vbNewLine

                strSQL &= "IF (@Ranking IS NULL) SET @Ranking = 1" & vbNewLine
                strSQL &= "INSERT INTO WMS_SupplierProduct("
                strSQL &= " ProductID "
                strSQL &= ", SupplierID "
                strSQL &= ", CurrentPrice "
                strSQL &= ", CurrentDate "
                strSQL &= ", CurCurrencyID "
                strSQL &= ", Ranking "
                strSQL &= ", Active "
                strSQL &= ", LastUpdated "
                strSQL &= ", UOMID "
                strSQL &= ", MinOrderQty "
                strSQL &= ", OrderMultiple "
                strSQL &= ")" & vbNewLine
                strSQL &= "SELECT "
                strSQL &= .ProductID
                strSQL &= ", " & typPurchaseOrder.SupplierID
                strSQL &= ", " & .UnitCost
                strSQL &= ", " & typConnection.dbcConnector.Date2SQL(typPurchaseOrder.ReceiptDate)
                strSQL &= ", " & typPurchaseOrder.CurrencyID
                strSQL &= ", @Ranking "
                strSQL &= ", 1 "
                strSQL &= ", GetDate() "
                strSQL &= ", " & .ProductUOMID
                ' The warehouse minimum order quantity and order multiple are divided by the
                ' chosen UOM's ConversionQty and rounded up with CEILING, expressing them in that
                ' UOM.
                strSQL &= ", CEILING(WMS_ProdWH.MinOrderQty / ProdAltUOM.ConversionQty) "
                strSQL &= ", CEILING(WMS_ProdWH.OrderMultiple / ProdAltUOM.ConversionQty) "
                strSQL &= " FROM WMS_ProdWH "
                strSQL &= " INNER JOIN ProdAltUOM ON ProdAltUOM.ID = " & .ProductUOMID
                strSQL &= " WHERE WMS_ProdWH.ProductID = " & .ProductID
                ' If the product has no WMS_ProdWH row for the order's warehouse, the SELECT
                ' returns no rows and nothing is inserted.
                strSQL &= " AND WMS_ProdWH.WarehouseID = " & typPurchaseOrder.WarehouseID & vbNewLine
            End With

        Catch ex As Exception
            ' On error the generated text is replaced by a call to LogCriticalError, so the
            ' caller's batch runs that procedure instead of the insert.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Revalues the creditor invoice linked to a foreign-currency order at the order's buy rate. It
    ''' returns True without changes when no invoice is linked, the order is in the operating
    ''' currency, no order IDs are found or the distribution is empty. It returns False when the
    ''' invoice is already updated or its currency differs from the order's.
    ''' </summary>
    Private Shared Function UpdateCreditorInvoice_FromPurchaseOrder(ByVal typPurchaseOrder As cls_PurchaseOrder, ByVal typConnection As clsConnectionVars) As Boolean

        UpdateCreditorInvoice_FromPurchaseOrder = False

        Try

            If typPurchaseOrder.InvoiceID = 0 Then Return True
            Dim typinvoice As New cls_FMS_CreditorInvoice

            Dim lst_POIDs As New List(Of Long)
            Dim i As Integer = 0
            Dim DstDistribution As New DataSet
            ' The order's buy rate sets the invoice exchange rate and also converts row tax in the
            ' loop below.
            Dim decExchangeRate As Decimal = typPurchaseOrder.BuyExchangeRate


            ' Amount to be calculated
            Dim decLocalAmt As Decimal = 0
            Dim decForeignAmt As Decimal = 0
            Dim decFX As Decimal = 0
            Dim decExtraCharge As Decimal = 0
            Dim decFXExtraCharge As Decimal = 0
            Dim decTaxAmt As Decimal = 0
            Dim decAmountIncl As Decimal = 0
            Dim decPOFXAmt As Decimal = 0
            Dim decTotFGross As Decimal = 0 'Foreign Gst Total
            Dim decFXGST As Decimal = 0
            Dim decTaxLineAmount As Decimal = 0
            Dim decForeign As Decimal = 0
            Dim decGross As Decimal = 0
            Dim decDiscount As Decimal = 0

            Dim decPODisc As Decimal = CDec(typPurchaseOrder.Discount)
            Dim decFreightCharge As Decimal = 0
            Dim decFreightTax As Decimal = 0  'GST for the freight line
            Dim decTotalFreightTax As Decimal = 0
            Dim decFXFreightTax As Decimal = 0
            Dim decFXLocalBas As Decimal = 0
            Dim decFreightChargeDivided As Decimal = 0
            Dim decFreightTaxDivided As Decimal = 0
            Dim decForeignFreightChargeDivided As Decimal = 0
            Dim decForeignFreightTaxDivided As Decimal = 0
            Dim decForeignFreightCharge As Decimal = 0
            Dim decTotalGrossAmount As Decimal = 0 'Total net (Total incl - total tax). Basis only
            Dim decForeignTotalGrossAmount As Decimal = 0
            Dim decNettTaxAmount As Decimal = 0 'Actual tax amount.
            Dim decPOFX_IncFreightGST As Decimal = 0
            Dim decForeigncalhdrfrex As Decimal = 0
            Dim decForeignDiscount As Decimal = 0
            Dim decForeignCalc As Decimal = 0

            Dim decHeaderDiscount As Decimal = 0
            Dim decNettAmount As Decimal = 0
            Dim blnIsFirst As Boolean = True
            Dim decForeignNettAmount As Decimal = 0
            Dim lCurTransactionCurrencyID As Long = 0


            If typPurchaseOrder.CurrencyID = clsCompanyInfo.GetCompanyInfo(typConnection).OperCurrencyID Then Return True
            typinvoice = clsCreditorInvoice.GetFMS_CreditorInvoice(typPurchaseOrder.InvoiceID, typConnection, True, True)

            ' An invoice already marked InvoiceUpdated is not revalued; the user is warned with
            ' its reference and False is returned.
            If typinvoice.InvoiceUpdated = DBConnector.YesNoType.Yes Then
                typConnection.chlHandler.MLMsg_Handler("frmPurchaseOrder_69", MsgBoxStyle.Exclamation, typinvoice.InvoiceRef)
                Return False
            End If


            'We do not want to set on the creditor invoice the Currency ID and the Exchange rate if it has already been set
            'on the creditor invoice.
            'Unless the Currency ID = 0, because the creditor which originated the PO does not trade in foreign currency. 

            If clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.MULTICURRENCY, typConnection, False) = True And typinvoice.CurrencyID > 0 Then

                ' When multicurrency is installed and the invoice already has a currency, only a
                ' matching currency receives the new rate; a mismatch shows an error and stops.
                If typinvoice.CurrencyID = typPurchaseOrder.CurrencyID Then
                    typinvoice.ExchangeRate = CDbl(decExchangeRate)
                Else
                    typconnection.chlHandler.MLMsg_Handler("frmCreditorInvoice_22", MsgBoxStyle.Critical)
                    Return False
                End If
            Else
                Dim lOperCur As Long = clsCompanyInfo.GetCompanyInfo(typConnection).OperCurrencyID
                ' Otherwise the invoice is treated as local, with currency 0 and rate 1.
                typinvoice.CurrencyID = 0
                typinvoice.ExchangeRate = 1
            End If

            ' A single linked order ID takes precedence; otherwise every order in
            ' InvoicePurchaseOrder contributes to the distribution.
            If typinvoice.PurchaseOrderID > 0 Then
                lst_POIDs.Add(typinvoice.PurchaseOrderID)
            Else
                For i = 0 To typinvoice.InvoicePurchaseOrder.Count - 1
                    lst_POIDs.Add(typinvoice.InvoicePurchaseOrder(i).ID)
                Next
            End If


            If lst_POIDs.Count = 0 Then Return True

            Dim lLocationID As Long = 0
            Dim strLocationCode As String = ""
            Dim lWarehouseID As Long = 0
            Dim typGLLocation As New clsGL_Location

            DstDistribution = GetDistributionDetail(lst_POIDs, typConnection)
            If typconnection.dbcConnector.DatasetIsEmpty(DstDistribution) = DBConnector.TrueFalseErrorType.True Then Return True

            ' assign the gl locationid based on the warehouse
            ' go through the product lines.
            ' populate the invoice detail array for 
            ' updating the database
            If Not DstDistribution.Tables(0).Columns.Contains("GL_LocationID") Then DstDistribution.Tables(0).Columns.Add("GL_LocationID", GetType(Integer))
            ' Output columns are added only when GetDistributionDetail did not return them, so
            ' each row can be filled in place and then handed to SaveGLDistributionToClass.
            If Not DstDistribution.Tables(0).Columns.Contains("GL_AccountID") Then DstDistribution.Tables(0).Columns.Add("GL_AccountID", GetType(Integer))
            If Not DstDistribution.Tables(0).Columns.Contains("Amount") Then DstDistribution.Tables(0).Columns.Add("Amount", GetType(Decimal))
            If Not DstDistribution.Tables(0).Columns.Contains("ForeignAmount") Then DstDistribution.Tables(0).Columns.Add("ForeignAmount", GetType(Decimal))
            If Not DstDistribution.Tables(0).Columns.Contains("TaxInclAmount") Then DstDistribution.Tables(0).Columns.Add("TaxInclAmount", GetType(Decimal))
            If Not DstDistribution.Tables(0).Columns.Contains("TaxID") Then DstDistribution.Tables(0).Columns.Add("TaxID", GetType(Integer))
            If Not DstDistribution.Tables(0).Columns.Contains("Description") Then DstDistribution.Tables(0).Columns.Add("Description", GetType(String))
         
            For i = 0 To DstDistribution.Tables(0).Rows.Count - 1
                With DstDistribution.Tables(0).Rows(i)
                    ' The GL location is looked up only when the warehouse differs from the
                    ' previous row's; i = 0 forces the first lookup because lWarehouseID starts at
                    ' 0.
                    If lWarehouseID <> .Item("WarehouseID") Or i = 0 Then
                        lLocationID = clsGLMatrix.GetGLLocationID_FromWarehouseID(CLng(.Item("WarehouseID")), typConnection)

                        'Get details of the GL location
                        typGLLocation.GetDetails(lLocationID, strLocationCode, "", "", "", AdvancedTextBox.eSearchField.Code, typConnection.chlHandler)

                        'Set the warehouse
                        lWarehouseID = .Item("WarehouseID")

                    End If


                    lCurTransactionCurrencyID = .Item("CurrencyID") 'This should never change in a purchase order


                    .Item("GL_LocationID") = lLocationID
                    ' Val turns a blank GLAccountID into 0.
                    .Item("GL_AccountID") = Val(.Item("GLAccountID").ToString)

                    ' Foreign treatment needs both a currency on the invoice and a row currency
                    ' other than the operating one; otherwise the row carries only its local
                    ' amount.
                    If typinvoice.CurrencyID > 0 AndAlso lCurTransactionCurrencyID <> clsCompanyInfo.GetCompanyInfo(typConnection).OperCurrencyID Then

                        .Item("ForeignAmount") = .Item("LineExtendedCost")
                        .Item("Amount") = Mod_GlobalVariables.gcmlFunction.RoundNumber(.Item("LocalExtendedCost"))

                        If blnIsFirst Then
                            ' While blnIsFirst is True, the row tax is divided by the buy rate and
                            ' rounded to cents before being added; for example, Tax 15 at rate 1.5
                            ' adds 10.00.
                            decTotalGrossAmount += Math.Round(.Item("Tax") / decExchangeRate, 2)
                        Else
                            decTotalGrossAmount += .Item("Tax")
                        End If

                    Else
                        .Item("ForeignAmount") = 0
                        .Item("Amount") = .Item("LocalExtendedCost")

                        decTotalGrossAmount += .Item("Tax")

                    End If

                    .Item("TaxID") = 0
                    .Item("TaxInclAmount") = 0
                    ' A tax-inclusive amount is recorded only for rows that carry tax, and TaxID
                    ' is written as 0 on every row.
                    If Val(.Item("Tax")) <> 0 Then
                        .Item("TaxInclAmount") = .Item("Amount")
                    End If

                    ' decGross accumulates the local Amount of every row.
                    decGross += .Item("Amount")
                End With
            Next

            decTaxAmt = decTotalGrossAmount
            ' At this point decTotalGrossAmount holds the summed tax, so the inclusive amount is
            ' gross plus tax; for example, rows of 100 and 50 with tax 15 give 165.
            decAmountIncl = decGross + decTotalGrossAmount
            decPOFXAmt = decGross + decTotalGrossAmount

            ' The tax total is zeroed only after decAmountIncl has been computed. The invoice
            ' gross therefore still includes the summed tax, while TaxAmount is written as 0.
            If typinvoice._Creditor.GSTExempt = 1 Or typinvoice._Creditor.IsMerchant = 1 Then 'If creditor is labelled GSTExempt (usa)
                decTotalGrossAmount = 0
                decPOFX_IncFreightGST = 0
            End If

            decDiscount = CDec(typinvoice.Discount)
            ' The invoice discount is added as stored; for example, 165 with a discount of -5
            ' gives a nett amount of 160.
            decNettAmount = decAmountIncl + decDiscount

            ' The foreign figures are derived only when a nonzero rate is present, which avoids
            ' dividing by zero.
            If decExchangeRate <> 0 Then
                decForeignCalc = CDec(Math.Round(decNettAmount / decExchangeRate, 2))
                decHeaderDiscount = CDec(Math.Round(decDiscount / decExchangeRate, 2))
            End If

            typinvoice.GrossAmount = CDbl(decAmountIncl)
            typinvoice.TaxAmount = CDbl(decTotalGrossAmount)
            typinvoice.Discount = CDbl(decDiscount)
            typinvoice.NettAmount = decNettAmount
            typinvoice.BasGSTFreeAmount = 0

            'Copy the line items from this dataset into the 
            'class variable "_Distribution" which will be
            'used to update the database. 
            UpdateCreditorInvoice_FromPurchaseOrder = SaveGLDistributionToClass(typinvoice, DstDistribution, typConnection)

            ' The invoice is written only when its distribution rows were copied into it
            ' successfully.
            If UpdateCreditorInvoice_FromPurchaseOrder Then UpdateCreditorInvoice_FromPurchaseOrder = clsCreditorInvoice.UpdateFMS_CreditorInvoice(typinvoice, typConnection, True, True)

        Catch ex As Exception
            ' The result keeps its last assigned value, which is False unless the distribution
            ' save had already succeeded.
            typconnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

End Class
