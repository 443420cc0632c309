' Builds the GL distribution lines of a creditor invoice from a purchase order dataset, and fills
' purchase order objects and their customer and warehouse details from database rows.
' SaveGLDistributionToClass empties the invoice's InvoiceDistributions array and then appends
' lines in a fixed order: tax, then discount, then one line per dataset row that has both a GL
' account and a location, then an optional foreign-currency rounding line, and finally a trade
' creditor line. The tax and discount helper shares a running total with its caller through a
' ByRef argument, and the trade creditor helper takes the negated total and picks its GL codes
' from the creditor group or operations settings. The populate routines each run one query or read
' one DataRow, and report database and conversion errors through the connection's error handler
' instead of passing them on.
Imports VB = Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports CommonLibrary
Imports System.IO
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraPrinting.Control
Imports System.Drawing.Printing

''' <summary>
''' Handles all create / read / update / delete functions from the 
''' dbPurchaseOrder table
''' The customer functionality is in this file, clsPurchaseOrder.vb
''' </summary>
''' <remarks></remarks>
''' <history>
''' Date            Reason
''' 14Apr2009       Rework of the PO Payments schema
''' </history>
Partial Public Class clsPurchaseOrder
    Implements AdvancedTextBox.iGetDetails


#Region "Class level variables"

#End Region

#Region "GL Account functionality to populate from configuration"

    ''' <summary>
    ''' Saves the GL distributions data for the Purchase Order to the
    ''' InvoiceDistributions of the invoice, including the Tax / Discount / Rounding
    ''' and Trade creditor lines.
    ''' </summary>
    ''' <param name="typInvoice"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' Date            Reason
    ''' 16Dec2010       Amended so that GL IDs are populated for migrated databases
    ''' </history>
    Private Shared Function SaveGLDistributionToClass(ByVal typInvoice As cls_FMS_CreditorInvoice, _
                                        ByVal dtsDataset As DataSet, _
                                        ByVal typConnection As clsConnectionVars) As Boolean

        Dim blnReturnValue As Boolean = False
        Dim lngGLLocationID As Long
        Dim lngGLAccountID As Long
        Dim lngForeignCurrencyID As Long
        ' Sum of the row Amounts, built only for foreign-currency invoices; it is compared with
        ' the converted invoice gross to decide whether a rounding line is needed.
        Dim decTotalGrossAmount As Decimal
        Dim dblShowTaxInclusive As Double
        Dim dblUseTaxInclusive As Double
        Dim dblExchangeRate As Decimal
        Dim decForeignTotalCostAmount As Decimal
        ' Sum of the Amount of each item line actually appended. It is used only in the rounding
        ' test, not as the trade creditor amount.
        Dim decTradeCreditorAmount As Decimal

        Dim lngRoundingGLAccountID As Long
        Dim lngRoundingGLLocationID As Long

        Dim k As Integer

        Dim j As Integer
        Dim dblGLResult As Double


        Try

            'set the common variables
            lngForeignCurrencyID = typInvoice.CurrencyID
            decForeignTotalCostAmount = 0
            decTradeCreditorAmount = 0
            lngRoundingGLAccountID = 0
            lngRoundingGLLocationID = 0

            'Set option values
            Dim typDefault As New clsDefaultValueVar(typConnection, "CREDITOR_INVOICE")
            dblShowTaxInclusive = Val(typDefault.GetValue("SHOW_TAXINCLUSIVE", clsDefaultValueVar.EnumReturnValue.DefaultValue))
            dblUseTaxInclusive = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes)

            dblExchangeRate = typInvoice.ExchangeRate
            ' Shrinks the array to zero elements, so every call rebuilds the distributions from
            ' scratch instead of adding to lines left by an earlier call.
            ReDim Preserve typInvoice.InvoiceDistributions(-1)

            decForeignTotalCostAmount = 0

            ' Tax and discount lines go in first, and their ForeignAmounts are added to
            ' decForeignTotalCostAmount by reference before any item row is counted.
            SetTaxAndDiscountGLDistributions(typInvoice, dtsDataset, decForeignTotalCostAmount, typConnection)

            j = -1
            For Each Row As DataRow In dtsDataset.Tables(0).Rows
                j += 1

                'read the location, account and amount of the line
                lngGLLocationID = Val(Row("GL_LocationID").ToString)
                lngGLAccountID = Val(Row("GL_AccountID").ToString)
                dblGLResult = Val(Row("Amount").ToString)
                ' Zero-amount rows add nothing to the totals. A nonzero row is counted even when
                ' it gets no line because it lacks an account or location.
                If dblGLResult <> 0 Then
                    ' An invoice is foreign only when it has a currency and that currency differs
                    ' from the company's operating currency. In that case the total gathers the
                    ' foreign amounts, and decTotalGrossAmount gathers the local ones.
                    If (lngForeignCurrencyID > 0 AndAlso lngForeignCurrencyID <> clsCompanyInfo.GetCompanyInfo(typConnection).OperCurrencyID) Then
                        decForeignTotalCostAmount = decForeignTotalCostAmount + Val(Row("ForeignAmount").ToString)
                        decTotalGrossAmount = decTotalGrossAmount + Val(Row("Amount"))
                    Else
                        decForeignTotalCostAmount = decForeignTotalCostAmount + Val(Row("Amount"))
                    End If
                End If


                'If we enter an account we must enter a location
                If lngGLLocationID > 0 And _
                    lngGLAccountID > 0 Then


                    'add the gl firstly to the GL Distribution for the Invoice
                    k = typInvoice.InvoiceDistributions.Length
                    ' The array grows by one slot for each appended line, so the new line always
                    ' lands at the old Length.
                    ReDim Preserve typInvoice.InvoiceDistributions(k)
                    typInvoice.InvoiceDistributions(k) = New cls_FMS_CreditorInvoiceDist()

                    With typInvoice.InvoiceDistributions(k) 'array element for voucher line
                        .Amount = Row("Amount")
                        ' ForeignAmount is set only when the row's value is nonzero; otherwise it
                        ' keeps whatever the new object starts with.
                        If Val(Row("ForeignAmount").ToString) <> 0 Then
                            .ForeignAmount = Val(Row("ForeignAmount"))
                        End If
                        .Description = Row("Description").ToString
                        .GL_AccountID = lngGLAccountID
                        .GL_LocationID = lngGLLocationID
                        .CreditorInvoiceID = typInvoice.ID
                        .TaxInclAmount = Val(Row("TaxInclAmount").ToString)
                        ' Only rows that produced a distribution reach this sum, unlike the
                        ' foreign total above.
                        decTradeCreditorAmount = decTradeCreditorAmount + .Amount
                    End With
                End If
            Next

            ' The rounding account and location are fetched by reference on every call, even when
            ' no rounding line ends up being added.
            Mod_GlobalVariables.gcsiClient.GeneralLedger.SetForeignCurrencyRounding_GLAccountID_GLLocationID(
                    lngRoundingGLAccountID, lngRoundingGLLocationID)

            'Set up the Rounding GL codes
            If typInvoice.GrossAmount + decTradeCreditorAmount = 0 And _
                  lngForeignCurrencyID > 0 And _
                  lngForeignCurrencyID <> clsCompanyInfo.GetCompanyInfo(typConnection).OperCurrencyID Then
                ' A rounding line is added only for a foreign invoice whose item lines exactly
                ' offset GrossAmount, and only when the converted gross differs from the summed
                ' line Amounts. The line carries that difference: if the rounded conversion gives
                ' 50.00 and the lines sum to 49.99, the rounding line's Amount is 0.01.
                If gcmlFunction.RoundNumber(typInvoice.GrossAmount / dblExchangeRate, -1) <> decTotalGrossAmount Then
                    'Creditor Rounding transaction
                    k = typInvoice.InvoiceDistributions.Length
                    ReDim Preserve typInvoice.InvoiceDistributions(k)
                    typInvoice.InvoiceDistributions(k) = New cls_FMS_CreditorInvoiceDist()

                    ' The rounding line has no description, no foreign amount and ID 0, and it is
                    ' posted to the rounding account and location fetched above.
                    typInvoice.InvoiceDistributions(k).Amount = gcmlFunction.RoundNumber(typInvoice.GrossAmount / dblExchangeRate, -1) - decTotalGrossAmount
                    typInvoice.InvoiceDistributions(k).ForeignAmount = 0
                    typInvoice.InvoiceDistributions(k).Description = ""
                    typInvoice.InvoiceDistributions(k).GL_AccountID = lngRoundingGLAccountID
                    typInvoice.InvoiceDistributions(k).GL_LocationID = lngRoundingGLLocationID
                    typInvoice.InvoiceDistributions(k).ID = 0
                    typInvoice.InvoiceDistributions(k).CreditorInvoiceID = typInvoice.ID
                End If
            End If

            'change the sign on the trade creditor amount
            decForeignTotalCostAmount = decForeignTotalCostAmount * -1

            'Setup Trade Creditor GL codes
            blnReturnValue = SetTradeCreditorDistribution(typInvoice, decForeignTotalCostAmount, typConnection)

        Catch ex As Exception
            ' On any exception the error is reported and False is returned. Lines already appended
            ' stay in the invoice's array.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, VB.MsgBoxStyle.Critical)
        End Try

        ' Before the trade creditor call, the running total is negated so that the creditor line
        ' offsets the tax, discount and item amounts. For example, tax 10, discount 0 and one item
        ' row of 100 give a creditor line of -110. The return value is that helper's result, so it
        ' is True only once the creditor line was appended.
        Return blnReturnValue

    End Function


    ''' <summary>
    ''' Appends the closing trade creditor line with the amount it is given. Foreign invoices use
    ''' codes from the foreign currency's setup, and other invoices use the creditor group's pair or
    ''' the operations pair. It returns False without adding a line when the foreign lookup fails or
    ''' an exception occurs.
    ''' </summary>
    Private Shared Function SetTradeCreditorDistribution(ByVal typInvoice As cls_FMS_CreditorInvoice, _
                                            ByVal decTradeCreditorAmount As Decimal, _
                                            ByVal typConnection As clsConnectionVars) As Boolean
        Dim lngForeignCurrencyID As Long
        Dim lngTradeCreditorGL As Long
        Dim lngForeignTradeCreditorGL As Long
        Dim intInsertIndex As Integer
        Dim blnReturnValue As Boolean = False

        Try

            'Intialise variables
            lngForeignCurrencyID = typInvoice.CurrencyID
            ' Both code pairs start at 0, so a lookup that sets nothing leaves them 0.
            Dim lngCreditorGroupTradeCreditorGL As Long = 0
            Dim lngCreditorGroupForeignTradeCreditor As Long = 0
            Dim lngOperationsTradeCreditorGL As Long = 0
            Dim lngOperationsForeignTradeCreditor As Long = 0

            Dim typDefault As New clsDefaultValueVar(typConnection, "CREDITOR")

            ' The operations-level pair is always read and serves as the fallback for invoices in
            ' the operating currency.
            Mod_GlobalVariables.gcsiClient.GeneralLedger.SetTradeCreditor_GLDetails(lngOperationsTradeCreditorGL, lngOperationsForeignTradeCreditor)

            ' The creditor group pair is read only when the CREDITOR default
            ' TRADECREDITOR_BY_CREDGROUP equals the Yes value for this connection.
            If Val(typDefault.GetValue("TRADECREDITOR_BY_CREDGROUP", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes) Then
                Mod_GlobalVariables.gcsiClient.GeneralLedger.SetTradeCreditors_ByCreditorGroup(typInvoice._Creditor.CreditorGroupID _
                                           , lngCreditorGroupTradeCreditorGL, lngCreditorGroupForeignTradeCreditor)
            End If

            ' This uses the same foreign-currency test as the caller: a currency is set and it
            ' differs from the operating currency.
            If (lngForeignCurrencyID > 0 AndAlso lngForeignCurrencyID <> clsCompanyInfo.GetCompanyInfo(typConnection).OperCurrencyID) Then
                ' For a foreign invoice, the creditor group and operations settings are ignored,
                ' and a failed lookup ends the method before any line is added.
                If Not Mod_GlobalVariables.gcsiClient.GeneralLedger.SetForeignTradeCreditor_GLAccountID_GLLocationID(lngForeignCurrencyID, lngForeignTradeCreditorGL, lngTradeCreditorGL) Then
                    Return False
                End If
            Else
                ' The creditor group pair is used only when both of its values are positive. One
                ' missing value sends the invoice back to the operations pair as a whole.
                If lngCreditorGroupTradeCreditorGL > 0 And lngCreditorGroupForeignTradeCreditor > 0 Then
                    lngForeignTradeCreditorGL = lngCreditorGroupTradeCreditorGL
                    lngTradeCreditorGL = lngCreditorGroupForeignTradeCreditor
                Else
                    lngForeignTradeCreditorGL = lngOperationsTradeCreditorGL
                    lngTradeCreditorGL = lngOperationsForeignTradeCreditor
                End If
            End If

            ' set up the trade creditor account
            With typInvoice
                ' The first value of the chosen pair becomes the line's GL_AccountID and the
                ' second its GL_LocationID. Unlike the other lines, this one also records the
                ' invoice currency.
                intInsertIndex = (.InvoiceDistributions.Length)
                ReDim Preserve .InvoiceDistributions(intInsertIndex)
                .InvoiceDistributions(intInsertIndex) = New cls_FMS_CreditorInvoiceDist()
                With .InvoiceDistributions(intInsertIndex)
                    .Amount = decTradeCreditorAmount
                    .GL_AccountID = lngForeignTradeCreditorGL
                    .GL_LocationID = lngTradeCreditorGL
                    .CreditorInvoiceID = typInvoice.ID
                    .CurrencyID = typInvoice.CurrencyID
                End With

                ' True is set only after the line is stored, so an exception while building the
                ' line leaves the result False.
                blnReturnValue = True
            End With


        Catch ex As Exception
            ' Errors are reported here and not rethrown; the caller only sees the False result.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, VB.MsgBoxStyle.Critical)
        End Try

        Return blnReturnValue

    End Function


    ''' <summary>
    ''' Sets up the Tax and Discount GL Distributions in the class array
    ''' </summary>
    ''' <param name="typInvoice"></param>
    ''' <param name="dtsDataset"></param>
    ''' <param name="decTradeCreditorAmount"></param>
    ''' <param name="typConnection"></param>
    ''' <remarks></remarks>
    Private Shared Sub SetTaxAndDiscountGLDistributions(ByVal typInvoice As cls_FMS_CreditorInvoice, _
                                                        ByVal dtsDataset As DataSet, _
                                                        ByRef decTradeCreditorAmount As Decimal, _
                                                        ByVal typConnection As clsConnectionVars)

        ' Exceptions here are reported and then rethrown, so the caller stops and returns
        ' False without adding the item lines and the creditor line.
        Try
            ' Account and location codes start at 0 and stay 0 if the lookups set nothing, but the
            ' tax and discount lines are still appended.
            Dim lngTaxGLLocation As Long = 0
            Dim lngTaxGLAccount As Long = 0
            Dim lngDiscountGLLocation As Long = 0
            Dim lngDiscountGLAccount As Long = 0


            'Setup the Tax and Discount GL accounts

            'Set up the Tax GL accounts
            Mod_GlobalVariables.gcsiClient.GeneralLedger.SetCreditorTax_GLDetails(lngTaxGLAccount, lngTaxGLLocation)

            Dim intInsertIndex As Integer = 0
            'Tax
            intInsertIndex = typInvoice.InvoiceDistributions.Length
            ' The tax line is added even when TaxAmount is 0, so every rebuilt array starts with a
            ' tax line and a discount line.
            ReDim Preserve typInvoice.InvoiceDistributions(intInsertIndex)
            typInvoice.InvoiceDistributions(intInsertIndex) = New cls_FMS_CreditorInvoiceDist()
            With typInvoice.InvoiceDistributions(intInsertIndex)
                ' The local amount is the foreign tax divided by the exchange rate and rounded to
                ' 2 places, e.g. tax 15 at rate 0.75 gives 20.00. The unconverted tax is kept as
                ' ForeignAmount and added to the caller's total.
                .Amount = Math.Round(typInvoice.TaxAmount / typInvoice.ExchangeRate, 2)
                .ForeignAmount = typInvoice.TaxAmount
                decTradeCreditorAmount = decTradeCreditorAmount + .ForeignAmount
                .Description = ""
                .GL_AccountID = lngTaxGLAccount
                .GL_LocationID = lngTaxGLLocation
                .CreditorInvoiceID = typInvoice.ID
                .TaxInclAmount = 0
            End With


            ' The discount codes are fetched only after the tax line exists, so a failure here
            ' leaves the tax line in place before the rethrow.
            Mod_GlobalVariables.gcsiClient.GeneralLedger.SetCreditorDisc_GLDetails(lngDiscountGLAccount, lngDiscountGLLocation)

            'Discount
            intInsertIndex = typInvoice.InvoiceDistributions.Length
            ReDim Preserve typInvoice.InvoiceDistributions(intInsertIndex)
            typInvoice.InvoiceDistributions(intInsertIndex) = New cls_FMS_CreditorInvoiceDist()

            With typInvoice.InvoiceDistributions(intInsertIndex)

                ' The discount is converted and rounded the same way as the tax, and its
                ' ForeignAmount is likewise added to the shared total.
                .Amount = Math.Round(typInvoice.Discount / typInvoice.ExchangeRate, 2)
                .ForeignAmount = typInvoice.Discount
                decTradeCreditorAmount = decTradeCreditorAmount + .ForeignAmount
                .Description = ""
                .GL_AccountID = lngDiscountGLAccount
                .GL_LocationID = lngDiscountGLLocation
                .CreditorInvoiceID = typInvoice.ID
                .TaxInclAmount = 0

            End With

        Catch ex As Exception
            ' The error is logged here, and the rethrow then makes the caller's own handler log it
            ' a second time.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, VB.MsgBoxStyle.Critical)
            Throw
        End Try

    End Sub    'SetTaxAndDiscountGLDistributions

#End Region

#Region " 'Public shared functions "

    ''' <summary>
    '''This populates the Customer Information
    ''' </summary>
    ''' <param name="typPurchaseOrder"></param>
    ''' <param name="typConnection"></param>
    ''' <remarks></remarks>
    Public Shared Sub PopulateCustomer(ByRef typPurchaseOrder As cls_PurchaseOrder, _
                                ByVal typConnection As clsConnectionVars)

        Dim strSQL As String
        Dim dtsDataset As DataSet

        Try
            ' The PrincipalID is concatenated into the WHERE clause, so a principal ID of 0
            ' matches no row.
            strSQL = clsPrincipal.GetSQL_WMS_Principal(typConnection, " WHERE ID = " & typPurchaseOrder.PrincipalID)
            dtsDataset = typConnection.dbcConnector.GetDataSet(strSQL)

            ' When no principal row is found, _DebtorID is left unchanged. Because the purchase
            ' order is passed ByRef, only this field is altered.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.True
                Case DBConnector.TrueFalseErrorType.False
                    ' Only the first row is read, and Val makes a null or blank CustomerID a
                    ' debtor ID of 0.
                    typPurchaseOrder._DebtorID = Val(dtsDataset.Tables(0).Rows(0).Item("CustomerID").ToString)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, VB.MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, VB.MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    '''This populates the warehouse options , single bin or inStocktake
    ''' </summary>
    ''' <param name="typPurchaseOrder"></param>
    ''' <param name="typConnection"></param>
    ''' <remarks></remarks>
    Public Shared Sub PopulateWarehouse(ByVal typPurchaseOrder As cls_PurchaseOrder, _
                                ByVal typConnection As clsConnectionVars)

        Dim strSQL As String
        Dim dtsDataset As DataSet

        Try
            ' Both flags are cleared first, so they stay False if the warehouse is missing, the
            ' query fails or an exception occurs.
            typPurchaseOrder._WarehouseInStocktake = False
            typPurchaseOrder._WarehouseSingleBin = False

            ' WarehouseID is concatenated into the query; only the two flag columns are fetched.
            strSQL = "SELECT SingleBinProduct,InStocktake FROM WMS_Warehouse WHERE ID = " & typPurchaseOrder.WarehouseID
            dtsDataset = typConnection.dbcConnector.GetDataSet(strSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.True
                Case DBConnector.TrueFalseErrorType.False
                    ' Each flag becomes True only when its column equals the Yes value; any other
                    ' value leaves it False.
                    If dtsDataset.Tables(0).Rows(0).Item("SingleBinProduct") = DBConnector.YesNoType.Yes Then
                        typPurchaseOrder._WarehouseSingleBin = True
                    End If
                    If dtsDataset.Tables(0).Rows(0).Item("InStocktake") = DBConnector.YesNoType.Yes Then
                        typPurchaseOrder._WarehouseInStocktake = True
                    End If

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, VB.MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, VB.MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Returns a populated object of this type
    ''' </summary>
    ''' <param name="dtsDataset"></param>
    ''' <param name="typConnection"></param>
    ''' <param name="lRow"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Populate_PurchaseOrder(ByVal dtsDataset As DataSet, _
                                ByVal typConnection As clsConnectionVars, _
                                Optional ByVal lRow As Long = 0) As cls_PurchaseOrder

        ' A new object is always returned, so an empty or failed dataset gives a default-valued
        ' purchase order rather than Nothing.
        Dim typPurchaseOrder As New cls_PurchaseOrder

        Dim dRow As DataRow

        Try
            ' An empty dataset falls through with the default object, and an error result is
            ' reported before that object is returned.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.True
                Case DBConnector.TrueFalseErrorType.False


                ' lRow picks the row (0 by default); an index past the last row raises an
                ' exception that the handler below reports.
                dRow = dtsDataset.Tables(0).Rows(lRow)

                With typPurchaseOrder
                    .ID = dRow.Item("ID")
                    .OrderNo = dRow.Item("OrderNo").ToString()
                    .BackOrderNo = dRow.Item("BackOrderNo").ToString()
                    .PrincipalID = dRow.Item("PrincipalID")
                    .SupplierID = dRow.Item("SupplierID")
                    .SupplierManFlag = dRow.Item("SupplierManFlag")
                    .SupplierName = dRow.Item("SupplierName").ToString()
                    .SupplierAddressID = dRow.Item("SupplierAddressID")
                    .SupplierSenderReceiverID = dRow.Item("SupplierSenderReceiverID")
                    .SupplierContact = dRow.Item("SupplierContact").ToString()
                    .SupplierTelephone = dRow.Item("SupplierTelephone").ToString()
                    .SupplierFax = dRow.Item("SupplierFax").ToString()
                    .WarehouseID = dRow.Item("WarehouseID")
                    .ReceiverManFlag = dRow.Item("ReceiverManFlag")
                    .ReceiverName = dRow.Item("ReceiverName").ToString()
                    .ReceiverAddressID = dRow.Item("ReceiverAddressID")
                    .ReceiverContact = dRow.Item("ReceiverContact").ToString()
                    .ReceiverTelephone = dRow.Item("ReceiverTelephone").ToString()
                    ' Only the date columns are checked for null. A null in any other non-string
                    ' column raises an exception, so the object comes back only partly filled.
                    If Not IsDBNull(dRow.Item("OrderDate")) Then
                        .OrderDate = dRow.Item("OrderDate")
                    End If
                    If Not IsDBNull(dRow.Item("DateWanted")) Then
                        .DateWanted = dRow.Item("DateWanted")
                    End If
                    .AllowEarlyFlag = dRow.Item("AllowEarlyFlag")
                    .AllowBackorderFlag = dRow.Item("AllowBackorderFlag")
                    .ShipVia = dRow.Item("ShipVia").ToString()
                    ' CustomerOrderID is read only when the query included that column; otherwise
                    ' it keeps its default, which also stops the SalesOrderID backfill below.
                    If dtsDataset.Tables(0).Columns.Contains("CustomerOrderID") Then
                        .CustomerOrderID = dRow.Item("CustomerOrderID")
                    End If
                    .Reference = dRow.Item("Reference").ToString()
                    .OrderTypeID = dRow.Item("OrderTypeID")
                    .EnteredByID = dRow.Item("EnteredByID")
                    .PrintedFlag = dRow.Item("PrintedFlag")
                    .CurrencyID = dRow.Item("CurrencyID")
                    .BuyExchangeRate = dRow.Item("BuyExchangeRate")
                    .BuyExchangeRateOrig = dRow.Item("BuyExchangeRateOrig")
                    .OrigCurrencyID = dRow.Item("OrigCurrencyID")
                    ' If either the original rate or the original currency is 0, both are replaced
                    ' as a pair by the current values. For example, BuyExchangeRateOrig 0 with
                    ' OrigCurrencyID 5 becomes the current rate and CurrencyID.
                    If .BuyExchangeRateOrig = 0 Or .OrigCurrencyID = 0 Then
                        .BuyExchangeRateOrig = .BuyExchangeRate
                        .OrigCurrencyID = .CurrencyID
                    End If

                    .StatusID = dRow.Item("StatusID")
                    .FinancialStatusID = dRow.Item("FinancialStatusID")
                    If Not IsDBNull(dRow.Item("ETADate")) Then
                        .ETADate = dRow.Item("ETADate")
                    End If
                    .Instructions = dRow.Item("Instructions").ToString()
                    .OrderNotes = dRow.Item("OrderNotes").ToString()
                    .DeliveryDocketNo = dRow.Item("DeliveryDocketNo").ToString()
                    If Not IsDBNull(dRow.Item("ReceiptDate")) Then
                        .ReceiptDate = dRow.Item("ReceiptDate")
                    End If
                    .ReceiptedByID = dRow.Item("ReceiptedByID")
                    .ReceiptNotes = dRow.Item("ReceiptNotes").ToString()
                    .SubTotal = dRow.Item("SubTotal")
                    .TotalExtraCharges = dRow.Item("TotalExtraCharges")
                    .Tax = dRow.Item("Tax")
                    .TotalAmount = dRow.Item("TotalAmount")
                    .LocalSubTotal = dRow.Item("LocalSubTotal")
                    .LocalTotalExtraCharges = dRow.Item("LocalTotalExtraCharges")
                    .LocalTax = dRow.Item("LocalTax")
                    .LocalTotalAmount = dRow.Item("LocalTotalAmount")

                    .LastUpdatedByID = dRow.Item("LastUpdatedByID")
                    If Not IsDBNull(dRow.Item("LastUpdated")) Then
                        .LastUpdated = dRow.Item("LastUpdated")
                    End If
                    .ChargeZoneID = dRow.Item("ChargeZoneID")
                    .OverseasOrder = dRow.Item("OverseasOrder")
                    .InvoiceID = dRow.Item("InvoiceID")
                    .MaxNumberUsed = dRow.Item("MaxNumberUsed")
                    .ExtMovementFlag = dRow.Item("ExtMovementFlag")
                    If Not IsDBNull(dRow.Item("ExportedDate")) Then
                        .ExportedDate = dRow.Item("ExportedDate")
                    End If
                    .CostsNotUpdated = dRow.Item("CostsNotUpdated")
                    .IncotermID = dRow.Item("IncotermID")
                    .CostPort = dRow.Item("CostPort")
                    .PaymentTermsID = dRow.Item("PaymentTermsID")

                    ' A SalesOrderID of 0 is replaced below by CustomerOrderID when that value is
                    ' positive.
                    .SalesOrderID = dRow.Item("SalesOrderID")
                    If Not IsDBNull(dRow.Item("DateCreated")) Then .DateCreated = dRow.Item("DateCreated")
                    .IsReCalcExchangeRate = dRow.Item("IsRecalcExchangeRate")
                    .ExpectedCartons = dRow.Item("ExpectedCartons")
                    .AllowReceiptByCarton = dRow.Item("AllowReceiptByCarton")
                    .TotalCartons = dRow.Item("TotalCartons")
                    If Not IsDBNull(dRow.Item("ActualReceiptDate")) Then
                        .ActualReceiptDate = dRow.Item("ActualReceiptDate")
                    End If

                    ' fix for migration error
                    If .SalesOrderID = 0 And .CustomerOrderID > 0 Then .SalesOrderID = .CustomerOrderID

                    ' Keeps the status as loaded, so later code can compare it with a changed
                    ' StatusID.
                    ._OrigStatusID = .StatusID

                End With

                ' Only the local reference is cleared; the row stays in the dataset.
                dRow = Nothing

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, VB.MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception
            ' Exceptions are reported and not rethrown, so callers always get an object back and
            ' cannot tell a partial load from a full one.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, VB.MsgBoxStyle.Critical)
        End Try

        ' The object is returned in every path, whether filled, partly filled or still at its
        ' defaults.
        Return typPurchaseOrder

    End Function



#End Region


End Class
