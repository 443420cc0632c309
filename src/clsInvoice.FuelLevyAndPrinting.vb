' Adds a fuel levy charge to an existing invoice, totals the transport charges linked to an
' invoice, and supplies printing helpers that read an invoice's signature image and its debtor's
' print format. SaveFuelLevyCharge takes a transport total as its base. It gets a percentage rate
' from GetFuelLevyRate, writes a one-line service charge, turns it into an invoice line and
' subline, and then rewrites the invoice header totals. GetTotalTransportCharges builds one SQL
' statement from the per-source SELECT builders, which must all return the same three columns in
' the same order. The default warehouse ID and the fuel levy pricing code ID are shared fields,
' loaded on first use and reused by later calls.
Imports System.ComponentModel
Imports DBStructure.clsInvoiceLines
Imports DBStructure.clsWMS_Variables
Imports InitializeVariables

Partial Public Class clsInvoice
    Implements AdvancedTextBox.iGetDetails, IDisposable

#Region "Variables"

#End Region

#Region "Global Functions"

    ''' <summary>
    ''' Returns True only when every write succeeds, or when no levy applies. The steps run in a
    ''' fixed order: insert the service charge, build the invoice line, insert the line, insert its
    ''' subline with the line's new identity, then update the header. Each later step runs only if
    ''' the one before it succeeded.
    ''' </summary>
    Private Shared Function SaveFuelLevyCharge(ByVal typInvoice As cls_FMS_InvoiceHeader, ByVal lPrincipalID As Long, ByVal decTransCharges As Decimal, ByVal typConnection As clsConnectionVars) As Boolean
        SaveFuelLevyCharge = False

        Try
            Dim sSQL As String = ""
            Dim sChargeNo As String = ""

            Dim decRate As Decimal
            Dim typServCharge As New cls_WMS_ServiceCharge
            Dim typFuelLevyCharge As cls_WMS_ServiceChargeLine

            Dim typInvoicePreinvoice As cls_FMS_PreInvoiceLines
            Dim typInvoiceLines As cls_FMS_InvoiceLines

            ' Zero means the value has not been loaded yet, so the WMS_GEN_DEFAULTS lookup runs
            ' once and later calls reuse the cached ID.
            If _lDefaultWarehouseID = 0 Then
                With New clsDefaultValueVar(typConnection, "WMS_GEN_DEFAULTS")
                    _lDefaultWarehouseID = CLng(Val(.GetValue("WH_DEF", clsDefaultValueVar.EnumReturnValue.DefaultValue)))
                End With
            End If

            'Get Fuel Levy Charge Rate
            decRate = GetFuelLevyRate(typInvoice.CustID, typConnection)
            ' A zero rate means no levy is written, and the method reports success.
            ' GetFuelLevyRate also returns 0 when no pricing row is found or the lookup throws, so
            ' those cases take this exit too.
            If decRate = 0 Then Return True

            typServCharge.InvoiceID = typInvoice.ID
            typServCharge.PrincipalID = lPrincipalID
            typServCharge.DebtorID = typInvoice.CustID
            typServCharge.WarehouseID = _lDefaultWarehouseID
            typServCharge.ChargeDate = Today
            typServCharge.StatusID = _lServChargeFinStatusID_Invoiced
            ' The rate is a percentage. For example, 200.00 of transport charges at a rate of 5
            ' gives 200 × 0.05 = 10.00, rounded through RoundNumber.
            typServCharge.SubTotal = gcmlFunction.RoundNumber(decTransCharges * (decRate / 100), -1)
            ' Tax is charged on the levy subtotal at the default tax rate. With a 10% default, the
            ' 10.00 subtotal gives 1.00 tax, so ChargeTotal is 11.00.
            typServCharge.Tax = CDbl(gcmlFunction.RoundNumber(typServCharge.SubTotal * (clsTax.GetDefaultTaxRate(typConnection) / 100), -1))
            typServCharge.ChargeTotal = CDec(typServCharge.SubTotal + typServCharge.Tax)

            ' The note records the transport base, the invoice number and the rate, each formatted
            ' through the multilingual processor.
            typServCharge.Notes = typConnection.chlHandler.GetMLMessage("FuelLevyMessage", typConnection.mlpProcessor.FormatNumber(CDbl(decTransCharges), "Currency"), typInvoice.InvoiceNo, typConnection.mlpProcessor.FormatNumber(CDbl(decRate), "Percentage"))


            ' The service charge always has exactly one line, the levy itself.
            ReDim typServCharge.ServiceChargeLines(0)

            typServCharge.ServiceChargeLines(0) = New cls_WMS_ServiceChargeLine
            typFuelLevyCharge = typServCharge.ServiceChargeLines(0)

            ' Quantity 1 at a rate equal to the subtotal makes the line total match the header
            ' subtotal. TaxID is resolved from the TAX parameter with code "G".
            With typFuelLevyCharge
                .ChargeTypeID = _lFuelLevyTypeID
                .ChargeQuantity = 1
                .ChargeRate = CDbl(typServCharge.SubTotal)
                .LineTotal = CDbl(typServCharge.SubTotal)
                .Tax = typServCharge.Tax
                .TaxID = CLng(Val(typConnection.prmParameters.GetParamID("TAX", ManageParameters.SearchParam_Types.Code, "G")))
                .UOMID = _lFuelLevyUOMID
                ._ChargeTypeDesc = _sFuelLevyDesc
                ._UOMCode = _sFuelLevyUOMCode
            End With

            ' An empty charge number means the insert failed. The function then returns the False
            ' it started with and writes nothing further.
            sChargeNo = clsServiceCharge.InsertWMS_ServiceCharge(typServCharge, WMS_CommonFunction.e_SystemType.WMS, typConnection, True)
            If sChargeNo <> "" Then
                typServCharge.ServiceChargeNo = sChargeNo

                ' Set early so the result reflects progress so far. Each following ExecTransaction
                ' overwrites it, and the first failure stops the later steps.
                SaveFuelLevyCharge = True

                ' Converts the saved service charge into a consolidated pre-invoice line and
                ' points it at this invoice before building the FMS line.
                typInvoicePreinvoice = clsPreInvoice_ServiceCharge.GetInvoiceLines_Consolidated(typServCharge, typConnection)
                typInvoicePreinvoice.PreInvoiceHeaderID = typInvoice.ID

                typInvoiceLines = clsInvoiceLines.Populate_FMS_InvoiceLines(typInvoicePreinvoice, typConnection)

                ' The header totals grow by the new line's values. Amount goes to TotalAmount,
                ' NumField2 to SubTotal, NumField3 to TotalTax and NumField4 to TotalExtras. These
                ' changes stay in memory until the header update below.
                typInvoice.TotalAmount += typInvoiceLines.Amount
                typInvoice.SubTotal += typInvoiceLines.NumField2
                typInvoice.TotalTax += typInvoiceLines.NumField3
                typInvoice.TotalExtras += typInvoiceLines.NumField4
                ' The header keeps the levy service charge ID in NumField3 and the rate in
                ' NumField5.
                typInvoice.NumField3 = typServCharge.ID

                typInvoice.NumField5 = CDbl(decRate)

                ' The line is inserted before its subline because the subline needs the line's
                ' database identity. The Identity is read straight after this insert, before any
                ' other statement can change it.
                sSQL = clsInvoiceLines.GetSQL_Insert_FMS_InvoiceLines(typInvoiceLines, typConnection, "")
                SaveFuelLevyCharge = typConnection.dbcConnector.ExecTransaction(sSQL)

                If SaveFuelLevyCharge Then
                    typInvoiceLines.ID = typConnection.dbcConnector.Identity
                    ' Only the first subline is linked and inserted.
                    typInvoiceLines.InvoiceSublines(0).InvoiceLineID = typInvoiceLines.ID
                    sSQL = clsInvoiceSubLines.GetSQL_Insert_FMS_InvoiceSublines(typInvoiceLines.InvoiceSublines(0), typConnection)
                    SaveFuelLevyCharge = typConnection.dbcConnector.ExecTransaction(sSQL)
                End If

                ' The header is updated last, so the new totals are saved only after the line and
                ' subline are stored.
                If SaveFuelLevyCharge Then
                    sSQL = clsInvoiceHeader.GetSQL_Update_FMS_InvoiceHeader(typInvoice, typConnection)
                    SaveFuelLevyCharge = typConnection.dbcConnector.ExecTransaction(sSQL)
                End If
            End If
        Catch Ex As Exception
            ' Any exception is reported through the handler and forces a False result.
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
            SaveFuelLevyCharge = False
        End Try

    End Function

    ''' <summary>
    ''' Finds the customer's fuel levy percentage through a debtor pricing search: pricing code,
    ''' customer, today's date and no quantity breaks. The matched FixedValue is used as the rate.
    ''' It returns 0 when the search finds nothing, reports an error, or throws.
    ''' </summary>
    Private Shared Function GetFuelLevyRate(ByVal lCustID As Long, ByVal typConnection As clsConnectionVars) As Decimal
        GetFuelLevyRate = 0
        Try
            Dim typPricing As New Pricing.cls_PricingSearch

            ' The pricing code ID is resolved once and cached in the shared field. The
            ' SERVICE_CODE parameter linked to the fuel levy type is tried first.
            If _lFuelLevyPricingCodeID = 0 Then
                _lFuelLevyPricingCodeID = CLng(Val(clsParamVar.GetValue(typConnection, "SERVICE_CODE", ManageParameters.ReturnTypes.NumField2, _lFuelLevyTypeID, ManageParameters.ReturnTypes.NumField1, False, False).ToString))
            End If

            ' If the service code gives no pricing code, the PRICING_CODE parameter with code
            ' "FUEL" is used instead.
            If _lFuelLevyPricingCodeID = 0 Then
                _lFuelLevyPricingCodeID = CLng(Val(typConnection.prmParameters.GetParamID("PRICING_CODE", ManageParameters.SearchParam_Types.Code, "FUEL")))
            End If

            typPricing.PricingCodeID = _lFuelLevyPricingCodeID
            typPricing.PricingTableID_1 = lCustID
            typPricing.SearchDate = Today
            typPricing.IsQuantityBreak = 0

            ' Only a True result supplies the rate. False and Error both leave the default 0.
            If Pricing.clsPricing.GetDebtorPricingValues(typPricing, typConnection.chlHandler, typConnection.prmParameters) = DBConnector.TrueFalseErrorType.True Then
                GetFuelLevyRate = CDec(typPricing.FixedValue)
            End If
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Sums LineTotal across customer order, stock receipt and service charge rows linked to the
    ''' invoice. Only the transport service-code type counts, and the fuel levy and the three
    ''' storage charge types are left out. For example, transport lines of 100 and 40 plus a 7 fuel
    ''' levy line give 140. It returns 0 when there are no rows or the sum is NULL, and -1 when the
    ''' dataset reports an error.
    ''' </summary>
    Private Shared Function GetTotalTransportCharges(ByVal lInvoiceID As Long, ByVal typConnection As clsConnectionVars) As Decimal
        GetTotalTransportCharges = Nothing

        Try
            Dim sSQL As String = ""

            ' The three builders' SELECTs are wrapped in a derived table named Lines, so the WHERE
            ' filters apply to every source at once.
            sSQL = "SELECT SUM(LineTotal) AS LineTotal FROM ( "
            sSQL += GetCustomerOrderDetails(lInvoiceID, typConnection)
            sSQL += " UNION ALL "
            sSQL += GetStockReceiptDetails(lInvoiceID, typConnection)
            sSQL += " UNION ALL "
            sSQL += GetServiceChargeDetails(lInvoiceID, typConnection)

            sSQL += " ) AS Lines "
            sSQL += " WHERE ServiceCodeTypeID = " & _lTransportTypeID
            ' The levy's own charge type is excluded, so an earlier levy never becomes part of the
            ' base for a new one.
            sSQL += " AND ChargeTypeID <> " & _lFuelLevyTypeID
            sSQL += " AND ChargeTypeID <> " & _lDGStorageChargeID
            sSQL += " AND ChargeTypeID <> " & _lNonDGStorageChargeID
            sSQL += " AND ChargeTypeID <> " & _lMinStorageChargeID

            Dim typDS As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' A SUM over zero rows still returns one row holding NULL, which the IsDBNull check
            ' below turns into 0.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(typDS)
                Case DBConnector.TrueFalseErrorType.Error
                    GetTotalTransportCharges = -1
                Case DBConnector.TrueFalseErrorType.True
                    Exit Function
                Case DBConnector.TrueFalseErrorType.False
                    If Not IsDBNull(typDS.Tables(0).Rows(0).Item("LineTotal")) Then
                        GetTotalTransportCharges = CDec(typDS.Tables(0).Rows(0).Item("LineTotal"))
                    End If
            End Select
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns SQL rather than running it. There are two branches: customer order lines keyed by
    ''' ChargingMethodID and order extra charges keyed by ChargeID. Invoice lines match an order
    ''' through NumField1, with NumField7 holding the CustomerOrder document type. Param.NumField2
    ''' supplies the service code type for the outer filter.
    ''' </summary>
    Private Shared Function GetCustomerOrderDetails(ByVal lInvoiceID As Long, ByVal typConnection As clsConnectionVars) As String
        GetCustomerOrderDetails = ""

        Try
            GetCustomerOrderDetails = "SELECT CustomerOrderLine.LineTotal"
            GetCustomerOrderDetails += ", CustomerOrderLine.ChargingMethodID AS ChargeTypeID "
            GetCustomerOrderDetails += ", Param.NumField2 AS ServiceCodeTypeID "
            GetCustomerOrderDetails += "FROM "
            GetCustomerOrderDetails += " FMS_InvoiceLines "
            GetCustomerOrderDetails += " INNER JOIN CustomerOrderLine ON ("
            GetCustomerOrderDetails += " FMS_InvoiceLines.NumField1 = CustomerOrderLine.CustomerOrderID "
            GetCustomerOrderDetails += " AND FMS_InvoiceLines.NumField7 = " & eWMS_DocumentType.CustomerOrder & ")"
            GetCustomerOrderDetails += " INNER JOIN Param ON Param.ID = CustomerOrderLine.ChargingMethodID "

            GetCustomerOrderDetails += " WHERE FMS_InvoiceLines.InvoiceHeaderID = " & lInvoiceID

            GetCustomerOrderDetails += " UNION ALL "

            ' The column order and aliases must match the first branch and the other builders,
            ' because UNION ALL pairs columns by position.
            GetCustomerOrderDetails += "SELECT CustomerOrderExtraCharges.ChargeTotal AS LineTotal"
            GetCustomerOrderDetails += ", CustomerOrderExtraCharges.ChargeID AS ChargeTypeID "
            GetCustomerOrderDetails += ", Param.NumField2 AS ServiceCodeTypeID "
            GetCustomerOrderDetails += "FROM "
            GetCustomerOrderDetails += " FMS_InvoiceLines "
            GetCustomerOrderDetails += " INNER JOIN CustomerOrderExtraCharges ON ("
            GetCustomerOrderDetails += " FMS_InvoiceLines.NumField1 = CustomerOrderExtraCharges.CustomerOrderID "
            GetCustomerOrderDetails += " AND FMS_InvoiceLines.NumField7 = " & eWMS_DocumentType.CustomerOrder & ")"
            GetCustomerOrderDetails += " INNER JOIN Param ON Param.ID = CustomerOrderExtraCharges.ChargeID "

            GetCustomerOrderDetails += " WHERE FMS_InvoiceLines.InvoiceHeaderID = " & lInvoiceID

        Catch Ex As Exception
            ' On an exception the result is a LogCriticalError call instead of a SELECT.
            GetCustomerOrderDetails = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds the same three-column shape for stock receipts. The line branch uses ServiceID as the
    ''' charge type, and the extra-charge branch uses ChargeID. Both match invoice lines whose
    ''' NumField7 is the StockReceipt document type.
    ''' </summary>
    Private Shared Function GetStockReceiptDetails(ByVal lInvoiceID As Long, ByVal typConnection As clsConnectionVars) As String
        GetStockReceiptDetails = ""

        Try

            GetStockReceiptDetails = "SELECT StockOrderLine.LineTotal "
            GetStockReceiptDetails += ", StockOrderLine.ServiceID AS ChargeTypeID "
            GetStockReceiptDetails += ", Param.NumField2 AS ServiceCodeTypeID "
            GetStockReceiptDetails += "FROM "
            GetStockReceiptDetails += " FMS_InvoiceLines "
            GetStockReceiptDetails += " INNER JOIN StockOrderLine ON ("
            GetStockReceiptDetails += " FMS_InvoiceLines.NumField1 = StockOrderLine.StockOrderID "
            GetStockReceiptDetails += " AND FMS_InvoiceLines.NumField7 = " & eWMS_DocumentType.StockReceipt & ")"
            GetStockReceiptDetails += " INNER JOIN Param ON Param.ID = StockOrderLine.ServiceID "

            GetStockReceiptDetails += " WHERE FMS_InvoiceLines.InvoiceHeaderID = " & lInvoiceID

            GetStockReceiptDetails += " UNION ALL "

            GetStockReceiptDetails += "SELECT StockOrderExtraCharges.ChargeTotal AS LineTotal "
            GetStockReceiptDetails += " , StockOrderExtraCharges.ChargeID AS ChargeTypeID "
            GetStockReceiptDetails += " , Param.NumField2 AS ServiceCodeTypeID "
            GetStockReceiptDetails += " FROM "
            GetStockReceiptDetails += " FMS_InvoiceLines "
            GetStockReceiptDetails += " INNER JOIN StockOrderExtraCharges ON ( "
            GetStockReceiptDetails += " FMS_InvoiceLines.NumField1 = StockOrderExtraCharges.StockOrderID "
            GetStockReceiptDetails += " AND FMS_InvoiceLines.NumField7 = " & eWMS_DocumentType.StockReceipt & ")"
            GetStockReceiptDetails += " INNER JOIN Param ON Param.ID = StockOrderExtraCharges.ChargeID "

            GetStockReceiptDetails += " WHERE FMS_InvoiceLines.InvoiceHeaderID = " & lInvoiceID

        Catch Ex As Exception
            GetStockReceiptDetails = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds a single branch for service charge lines. Their ChargeTypeID is already named as the
    ''' outer query expects, and NumField7 must be the ServiceCharge document type.
    ''' </summary>
    Private Shared Function GetServiceChargeDetails(ByVal lInvoiceID As Long, ByVal typConnection As clsConnectionVars) As String
        GetServiceChargeDetails = ""

        Try
            GetServiceChargeDetails = "SELECT WMS_ServiceChargeLine.LineTotal "
            GetServiceChargeDetails += " , WMS_ServiceChargeLine.ChargeTypeID "
            GetServiceChargeDetails += " , Param.Numfield2 AS ServiceCodeTypeID "
            GetServiceChargeDetails += "FROM "
            GetServiceChargeDetails += " FMS_InvoiceLines "
            GetServiceChargeDetails += " INNER JOIN WMS_ServiceChargeLine ON ("
            GetServiceChargeDetails += " FMS_InvoiceLines.NumField1 = WMS_ServiceChargeLine.ServiceChargeID "
            GetServiceChargeDetails += " AND FMS_InvoiceLines.NumField7 = " & eWMS_DocumentType.ServiceCharge & ")"
            GetServiceChargeDetails += " INNER JOIN Param ON Param.ID = WMS_ServiceChargeLine.ChargeTypeID "

            GetServiceChargeDetails += " WHERE FMS_InvoiceLines.InvoiceHeaderID = " & lInvoiceID
        Catch Ex As Exception
            GetServiceChargeDetails = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds the same three-column shape for service credit lines whose invoice lines carry the
    ''' ServiceCredit document type.
    ''' </summary>
    Private Shared Function GetServiceCreditDetails(ByVal lInvoiceID As Long, ByVal typConnection As clsConnectionVars) As String
        GetServiceCreditDetails = ""

        Try
            GetServiceCreditDetails = "SELECT WMS_ServiceCreditLine.LineTotal "
            GetServiceCreditDetails += " , WMS_ServiceCreditLine.ChargeTypeID "
            GetServiceCreditDetails += " , Param.Numfield2 AS ServiceCodeTypeID "
            GetServiceCreditDetails += "FROM "
            GetServiceCreditDetails += " FMS_InvoiceLines "
            GetServiceCreditDetails += " INNER JOIN WMS_ServiceCreditLine ON ("
            GetServiceCreditDetails += " FMS_InvoiceLines.NumField1 = WMS_ServiceCreditLine.ServiceCreditID "
            GetServiceCreditDetails += " AND FMS_InvoiceLines.NumField7 = " & eWMS_DocumentType.ServiceCredit & ")"
            GetServiceCreditDetails += " INNER JOIN Param ON Param.ID = WMS_ServiceCreditLine.ChargeTypeID  "

            GetServiceCreditDetails += " WHERE FMS_InvoiceLines.InvoiceHeaderID = " & lInvoiceID
        Catch Ex As Exception
            GetServiceCreditDetails = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Stores the invoice's signature image bytes in the hashtable under sHashKey, replacing any
    ''' entry already there. It leaves the table untouched for an empty key, an invoice ID below 1,
    ''' no signature row (ID below 0) or empty image content.
    ''' </summary>
    Public Shared Sub SetInvoiceSignature(ByVal lInvoiceID As Long, ByRef _hstImages As Hashtable, ByVal sHashKey As String, ByVal typConnection As clsConnectionVars)
        Dim typSignature As cls_SignatureImage

        Try
            If sHashKey = "" OrElse
               lInvoiceID < 1 Then Exit Sub

            typSignature = clsSignatureImage.GetSignatureImage(" WHERE InvoiceID = " & lInvoiceID, typConnection)
            If typSignature.ID < 0 Then Exit Sub
            If IsNothing(typSignature.ImageContent) Then Exit Sub

            _hstImages.Item(sHashKey) = typSignature.ImageContent
            typSignature = Nothing
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the print format ID of the invoice's debtor, or 0 when the invoice is not found or
    ''' an error occurs. Dataset errors are reported with the connector's exception. A NULL format
    ''' makes CLng throw, which the Catch reports, and the result stays 0.
    ''' </summary>
    Public Shared Function GetDebtorWMSInvoicePrintFormatID(ByVal lInvoiceID As Long, ByVal typConnection As clsConnectionVars) As Long
        GetDebtorWMSInvoicePrintFormatID = Nothing
        Try
            Dim sSQL As String = ""
            Dim typDS As DataSet
            sSQL = "SELECT Debtor.WMSInvoicePrintingFormatID FROM FMS_InvoiceHeader INNER JOIN Debtor ON Debtor.ID = FMS_InvoiceHeader.CustID WHERE FMS_InvoiceHeader.ID = " & lInvoiceID
            typDS = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(typDS)
                Case DBConnector.TrueFalseErrorType.True
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    GetDebtorWMSInvoicePrintFormatID = CLng(typDS.Tables(0).Rows(0).Item("WMSInvoicePrintingFormatID"))
            End Select
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

#Region "Class Management"


    ''' <summary>
    ''' Releases nothing yet. The flag makes repeated calls do nothing beyond setting it again.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        ' Suppresses finalization because Dispose(True) has already run the cleanup.
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
