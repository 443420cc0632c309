' Turns a pre-invoice into a numbered invoice and builds the SQL that marks the transport and
' warehouse documents behind its lines as invoiced or ready for invoice. CopyPreInvoiceToInvoice
' runs its inserts at once, while the GetSQL_ functions only return SQL text for a caller to
' execute, or an EXEC LogCriticalError call after an exception. Each pre-invoice or invoice line
' points at its source document through NumField1 (the document ID) and picks the target table
' through NumField7. Consignment status IDs are cached in shared fields on first use, and
' warehouse status IDs come from clsWMS_Variables. The status SQL reads FMS_PreInvoiceLines, so it
' must be built and run before the batch from GetSQL_DeletePreInvoice removes those lines, and it
' needs the new invoice ID for the InvoiceID columns.
Imports CommonLibrary
Imports System.Web
Imports iTextSharp.text.pdf
Imports iTextSharp.text
Imports AdvancedTextBox
Imports System.Security.Cryptography.Pkcs
Imports PDFsharp
Imports System.Runtime.CompilerServices
Imports ICS_Enums

Partial Public Class clsInvoice
    Implements iGetDetails, IDisposable

    ''' <summary>
    ''' Consignment financial status IDs looked up from the CONSIGN_FIN_STATUS parameter. Zero means
    ''' not loaded yet. Being Shared, the first values loaded serve every later call and every
    ''' connection for the life of the process.
    ''' </summary>
    Private Shared _lConsInvoicedStatusID As Long
    Private Shared _lConsReadyStatusID As Long

    Private Shared _lSalesOrdPricedStatusID As Long
    Private Shared _lSalesOrdCancelledFinStatusID As Long
    Private Shared _lSalesOrdCancelledPhysStatusID As Long
    Private Shared _lPurchaseCreditPricedStatusID As Long

    ''' <summary>
    ''' Written as the StatusID of each new invoice header. CopyPreInvoiceToInvoice reads this field
    ''' but never loads it, so if it is still zero the header is inserted with StatusID 0.
    ''' </summary>
    Private Shared _lStatusEnteredID As Long
    Private Shared _lDefaultWarehouseID As Long
    Private Shared _lFuelLevyTypeID As Long
    Private Shared _sFuelLevyDesc As String
    Private Shared _lFuelLevyUOMID As Long
    Private Shared _sFuelLevyUOMCode As String
    Private Shared _lFuelLevyPricingCodeID As Long
    Private Shared _lTransportTypeID As Long
    Private Shared _lDGStorageChargeID As Long
    Private Shared _lNonDGStorageChargeID As Long
    Private Shared _lMinStorageChargeID As Long

    Private Shared _typDebtorDefaults As clsDefaultValueVar

#Region " IDisposable Support "
    ' IDisposable
    Private disposedValue As Boolean = False        ' To detect redundant calls

#End Region


    ''' <summary>
    ''' Copies a pre-invoice header, its lines and their sublines into the invoice tables and gives
    ''' the new header ID back through lHeaderID. Returns True only when the header insert and every
    ''' line and subline insert reported success. It does not delete the pre-invoice;
    ''' GetSQL_DeletePreInvoice builds that SQL separately.
    ''' </summary>
    Private Shared Function CopyPreInvoiceToInvoice(ByVal lPreInvID As Long, ByVal dteInvoiceDate As Date, ByRef lHeaderID As Long,
                                             ByVal typConnection As clsConnectionVars) As Boolean

        ' Starts at False, so each early Exit Function below reports failure without setting the
        ' result again.
        CopyPreInvoiceToInvoice = False

        Try

            Dim ds As DataSet
            Dim lLineCnt As Integer
            Dim lLineID As Long

            Dim sSQL As String = ""

            Dim sPrefix As String
            Dim enumRecordType As Long

            ' Warehouse 0 is passed, so the prefix does not depend on any one warehouse; it is
            ' handed to every number generator below.
            sPrefix = clsWarehouse.GetOrderNumberPrefix_IfUsed(0, typConnection)

            ' Reads the INVOICE_RECORD_TYPE parameter with NumField1 = 2 and compares the result
            ' with the header's Type_InvCred to choose a credit-note sequence. Val turns a
            ' non-numeric result into 0.
            enumRecordType = Val(typConnection.prmParameters.GetParamID("INVOICE_RECORD_TYPE", ManageParameters.SearchParam_Types.NumField1, 2, ManageParameters.SearchParam_SortByTypes.ID))

            ' Only the line IDs are used from this result. Lines are copied one by one because
            ' each new line's identity is needed as the parent key of its sublines.
            sSQL = "SELECT " & ControlChars.NewLine & _
                    "       ID " & ControlChars.NewLine & _
                    "       ," & clsInvoiceLines.GetSQL_TableFields(typConnection) & ControlChars.NewLine & _
                    "   FROM " & ControlChars.NewLine & _
                    "       [FMS_PreInvoiceLines] " & ControlChars.NewLine & _
                    "   WHERE " & ControlChars.NewLine & _
                    "   [PreInvoiceHeaderID] = " & lPreInvID & ControlChars.NewLine
            ds = typConnection.dbcConnector.GetDataSet(sSQL)

            ' If DatasetIsEmpty returns -1, nothing is written: no header is created, no number is
            ' drawn, and the function returns False.
            If typConnection.dbcConnector.DatasetIsEmpty(ds) = -1 Then
                Return False
            End If

            ' The number is drawn inside the same batch as the header insert, so the sequence is
            ' only used when this batch runs.
            sSQL = " DECLARE @InvNo AS Varchar(50) " & ControlChars.NewLine

            ' A server-side IF on the pre-invoice's Type_InvCred. For example, with enumRecordType
            ' 2 a header whose Type_InvCred is 2 takes the credit-note number, and any other value
            ' takes the invoice number.
            sSQL &= " IF (SELECT Type_InvCred FROM FMS_PreInvoiceHeader WHERE ID = " & lPreInvID & ") = " & enumRecordType & ControlChars.NewLine

            ' With the Transport module installed, the SERVICE_CREDITNOTE and SERVICE_INVOICE
            ' sequences are used; otherwise CREDIT_NOTES and INVOICE are used. Each GenerateNumber
            ' result is embedded as a subquery expression.
            If clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.Transport, typConnection, False) Then
                sSQL &= "   SET @InvNo = (" & clsCommonFunctions.GenerateNumber("SERVICE_CREDITNOTE", typConnection, sPrefix) & ")" & ControlChars.NewLine
                sSQL &= " ELSE " & ControlChars.NewLine
                sSQL &= "   SET @InvNo = (" & clsCommonFunctions.GenerateNumber("SERVICE_INVOICE", typConnection, sPrefix) & ")" & ControlChars.NewLine
            Else
                sSQL &= "   SET @InvNo = (" & clsCommonFunctions.GenerateNumber("CREDIT_NOTES", typConnection, sPrefix) & ")" & ControlChars.NewLine
                sSQL &= " ELSE " & ControlChars.NewLine
                sSQL &= "   SET @InvNo = (" & clsCommonFunctions.GenerateNumber("INVOICE", typConnection, sPrefix) & ")" & ControlChars.NewLine
            End If

            ' Four fixed columns come first and are followed by the shared header field list. The
            ' SELECT below supplies values in exactly that order, so the field list must be
            ' identical in both places.
            sSQL &= " INSERT INTO [FMS_InvoiceHeader] " & ControlChars.NewLine
            sSQL &= " ( " & ControlChars.NewLine
            sSQL &= "  [InvoiceNo] " & ControlChars.NewLine
            sSQL &= "  ,[DateField1] " & ControlChars.NewLine
            sSQL &= "  ,[DateField2] " & ControlChars.NewLine
            sSQL &= "  ,[InvoiceUpdated] " & ControlChars.NewLine
            sSQL &= "  ,[TaxReported] " & ControlChars.NewLine
            sSQL &= "  ,[StatusID] " & ControlChars.NewLine
            sSQL &= "  ," & clsInvoiceHeader.GetSQL_TableFields(typConnection) & ControlChars.NewLine
            sSQL &= " ) " & ControlChars.NewLine
            ' DateField1 takes the invoice date passed in, while DateField2 is carried over from
            ' the pre-invoice header.
            sSQL &= "   SELECT " & ControlChars.NewLine & _
            "       @InvNo" & ControlChars.NewLine & _
            "       ," & typConnection.dbcConnector.Date2SQL(dteInvoiceDate) & ControlChars.NewLine & _
                      "       , [DateField2] " & ControlChars.NewLine
            ' InvoiceUpdated and TaxReported both start at 0 on every new invoice.
            sSQL &= "       , " & 0 & ControlChars.NewLine
            sSQL &= "       , 0 " & ControlChars.NewLine
            ' No line break follows the status ID; the next fragment begins with a comma, so the
            ' SELECT list still parses.
            sSQL &= "       , " & _lStatusEnteredID
            sSQL &= "       ," & clsInvoiceHeader.GetSQL_TableFields(typConnection) & ControlChars.NewLine
            sSQL &= "   FROM " & ControlChars.NewLine & _
            "       [FMS_PreInvoiceHeader] " & ControlChars.NewLine & _
            "   WHERE " & ControlChars.NewLine & _
            "   [ID] = " & lPreInvID & ControlChars.NewLine

            If typConnection.dbcConnector.ExecTransaction(sSQL) = False Then
                Exit Function
            End If
            ' Must be read right after the header insert. Reading it after a line insert would
            ' return that line's identity and attach the lines to the wrong header.
            lHeaderID = typConnection.dbcConnector.Identity()

            ' One pass per pre-invoice line. A failure on any line stops the copy and returns
            ' False.
            For lLineCnt = 0 To ds.Tables(0).Rows.Count - 1

                sSQL = " INSERT INTO [FMS_InvoiceLines] " & ControlChars.NewLine
                sSQL &= " ( " & ControlChars.NewLine
                sSQL &= "  [InvoiceHeaderID] " & ControlChars.NewLine
                sSQL &= "  , " & clsInvoiceLines.GetSQL_TableFields(typConnection) & ControlChars.NewLine
                sSQL &= " ) " & ControlChars.NewLine
                ' The new header ID is embedded as a literal, so each copied line takes the
                ' identity captured above.
                sSQL &= "   SELECT " & ControlChars.NewLine & _
                           "    " & lHeaderID & ControlChars.NewLine
                sSQL &= "       ," & clsInvoiceLines.GetSQL_TableFields(typConnection) & ControlChars.NewLine
                sSQL &= "   FROM " & ControlChars.NewLine & _
                    "       [FMS_PreInvoiceLines] " & ControlChars.NewLine & _
                    "   WHERE " & ControlChars.NewLine & _
                    "   [ID] = " & ds.Tables(0).Rows(lLineCnt).Item("ID") & ControlChars.NewLine

                If typConnection.dbcConnector.ExecTransaction(sSQL) = False Then
                    Exit Function
                End If
                ' Captured before the subline insert, which uses it as the parent key of the
                ' copied sublines.
                lLineID = typConnection.dbcConnector.Identity()

                ' Copies every subline of the original pre-invoice line in one statement, under
                ' the newly created invoice line.
                sSQL = " INSERT INTO [FMS_InvoiceSubLines] " & ControlChars.NewLine
                sSQL &= " ( " & ControlChars.NewLine
                sSQL &= "  [InvoiceLineID] " & ControlChars.NewLine
                sSQL &= "  , " & InvoiceSubline.GetSQL_TableFields(typConnection) & ControlChars.NewLine
                sSQL &= " ) " & ControlChars.NewLine
                sSQL &= "   SELECT " & ControlChars.NewLine & _
                    "   " & lLineID & ControlChars.NewLine
                sSQL &= "       ," & InvoiceSubline.GetSQL_TableFields(typConnection) & ControlChars.NewLine
                sSQL &= "   FROM " & ControlChars.NewLine & _
                    "       [FMS_PreInvoiceSubLines] " & ControlChars.NewLine & _
                    "   WHERE " & ControlChars.NewLine & _
                    "   [PreInvoiceLineID] = " & ds.Tables(0).Rows(lLineCnt).Item("ID") & ControlChars.NewLine

                If typConnection.dbcConnector.ExecTransaction(sSQL) = False Then
                    Exit Function
                End If
            Next

        Catch ex As Exception
            ' Any exception is reported through the connection's error handler, and the function
            ' returns False.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            CopyPreInvoiceToInvoice = False
            Exit Function
        End Try

        ' Reached only when every insert in the loop returned True.
        CopyPreInvoiceToInvoice = True
        Exit Function


    End Function

    ''' <summary>
    ''' Builds, without executing, the batch that removes a pre-invoice: sublines first, then lines,
    ''' then the header, so child rows go before the rows they belong to.
    ''' </summary>
    Private Shared Function GetSQL_DeletePreInvoice(ByVal lPreInvID As Long, typConnection As clsConnectionVars) As String

        GetSQL_DeletePreInvoice = ""

        Dim sSQL As String = ""

        Try

            sSQL &= clsPreInvoiceSubline.GetSQL_Delete_FMS_PreInvoiceSublines(lPreInvID, typConnection)
            sSQL &= clsPreInvoiceLines.GetSQL_Delete_FMS_PreInvoiceLines(lPreInvID, typConnection)
            sSQL &= clsPreInvoiceHeader.GetSQL_Delete_FMS_PreInvoiceHeader(lPreInvID, typConnection)

        Catch ex As Exception
            ' The delete text is replaced by a logging call, so a caller that runs the returned
            ' string records the error and deletes nothing.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ' <summary>
    ' Updates the transporter documents table with the status as per transport module
    ' </summary>
    ' <param name="lPreInvID"></param>
    ' <param name="bIsInvoicing"></param>
    ' <param name="lInvoiceID"> Needed to update the [InvoiceID] field on the transporter document table with the invoice id</param>
    ' <param name="typConnection"></param>
    ' <returns></returns>
    ' <remarks></remarks>
    Public Shared Function GetSQL_UpdateTMSDocumentStatus(ByVal lPreInvID As Long, ByVal bIsInvoicing As Boolean, ByVal lInvoiceID As Long,
                                                          ByVal typConnection As clsConnectionVars) As String

        ' An empty string is only returned if the exception handler itself fails; a completed
        ' build or a caught exception both set a non-empty result.
        GetSQL_UpdateTMSDocumentStatus = ""

        Try

            Dim sSQL As String = ""
            Dim lTransporterDocStatusID As Long
            Dim lCreditDocStatusID As Long

            ' The invoiced ID doubles as the load flag. When it is zero, both consignment IDs are
            ' read together (NumField1 5 and 3). The rollback function may already have set the
            ' ready ID; it is then read again.
            If _lConsInvoicedStatusID = 0 Then

                'get only once the status
                _lConsInvoicedStatusID = typConnection.prmParameters.GetParamID("CONSIGN_FIN_STATUS", ManageParameters.SearchParam_Types.NumField1, 5, ManageParameters.SearchParam_SortByTypes.ID) 'invoiced'
                _lConsReadyStatusID = typConnection.prmParameters.GetParamID("CONSIGN_FIN_STATUS", ManageParameters.SearchParam_Types.NumField1, 3, ManageParameters.SearchParam_SortByTypes.ID) 'Ready for invoice'

            End If


            ' Invoicing writes the invoiced status pair, and anything else writes the
            ' ready-for-invoice pair. Credit-note status IDs are not cached and are looked up on
            ' every call.
            If bIsInvoicing Then

                lTransporterDocStatusID = _lConsInvoicedStatusID
                lCreditDocStatusID = clsConsignCreditStatusVar.GetData(e_ConsignCreditStatus.Invoiced, typConnection, ManageParameters.ReturnTypes.ID)

            Else

                lTransporterDocStatusID = _lConsReadyStatusID
                lCreditDocStatusID = clsConsignCreditStatusVar.GetData(e_ConsignCreditStatus.ReadyToInvoice, typConnection, ManageParameters.ReturnTypes.ID)

            End If

            ' The T-SQL UPDATE … FROM form, where [Consign] is the alias of TMS_Consignment in the
            ' join below. Only consignments referenced by this pre-invoice's lines change.
            sSQL &= " UPDATE [Consign] " & ControlChars.NewLine
            sSQL &= " SET " & ControlChars.NewLine
            sSQL &= "  [Consign].[FinancialStatusID] = " & lTransporterDocStatusID & ControlChars.NewLine

            'A transporter document may be used only once in the invoice header
            'Any of the two invoicing screens (WMS = Consolidated invoicing / TMS = Detail line invoicing) will add the reference to invoice
            'to the transport document. 
            sSQL &= ", [Consign].[InvoiceID] = " & lInvoiceID & ControlChars.NewLine

            sSQL &= " FROM " & ControlChars.NewLine
            sSQL &= " ( " & ControlChars.NewLine
            sSQL &= "   SELECT " & ControlChars.NewLine
            sSQL &= "     [ID] " & ControlChars.NewLine
            sSQL &= "    ,[NumField1] " & ControlChars.NewLine
            sSQL &= "   FROM " & ControlChars.NewLine & _
                    "       [FMS_PreInvoiceLines] " & ControlChars.NewLine & _
                    "   WHERE [PreInvoiceHeaderID] = " & lPreInvID
            ' Lines are split on NumField7: 2 goes to the credit-note update below, and any other
            ' value goes to consignments. A line whose NumField7 is NULL fails both the <> 2 and
            ' the = 2 tests, so it updates neither table.
            sSQL &= "   AND NumField7 <> 2 " & ControlChars.NewLine
            sSQL &= "  ) AS PreInv "
            sSQL &= " INNER JOIN [TMS_Consignment] AS [Consign] ON [PreInv].NumField1 = Consign.[ID] " & ControlChars.NewLine

            '-------------------------------------------------------------------------------
            sSQL &= " UPDATE [TMS_CNCredit] " & ControlChars.NewLine
            sSQL &= " SET " & ControlChars.NewLine
            ' When invoicing, the credit note also receives lInvoiceID, mirroring the consignment
            ' update above.
            sSQL &= "  [TMS_CNCredit].[StatusID] = " & lCreditDocStatusID & ControlChars.NewLine

            'A transporter document is only used once in the invoice header
            'Any of the two invoicing screens (WMS = Consolidated invoicing / TMS = Detail line invoicing) will add the reference to invoice
            'to the transport document. 
            sSQL &= ", [TMS_CNCredit].[InvoiceID] = " & lInvoiceID & ControlChars.NewLine

            sSQL &= " FROM " & ControlChars.NewLine
            sSQL &= " ( " & ControlChars.NewLine
            sSQL &= "   SELECT " & ControlChars.NewLine
            sSQL &= "     [ID] " & ControlChars.NewLine
            sSQL &= "    ,[NumField1] " & ControlChars.NewLine
            sSQL &= "   FROM " & ControlChars.NewLine & _
                    "       [FMS_PreInvoiceLines] " & ControlChars.NewLine & _
                    "   WHERE [PreInvoiceHeaderID] = " & lPreInvID
            sSQL &= "   AND NumField7 = 2 " & ControlChars.NewLine
            sSQL &= "  ) AS PreInv "
            sSQL &= " INNER JOIN [TMS_CNCredit] ON [PreInv].NumField1 = TMS_CNCredit.[ID] " & ControlChars.NewLine


            ' The result is assigned only after both statements are built; an exception partway
            ' through returns the logging call instead.
            GetSQL_UpdateTMSDocumentStatus = sSQL

        Catch ex As Exception
            ' The caller receives a logging call in place of the status updates, so running the
            ' batch changes no document status.
            GetSQL_UpdateTMSDocumentStatus = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Exit Function
        End Try

    End Function

    ' <summary>
    ' If the invoice is abandoned or deleted the Transport document is reinstated to ready for invoice status
    ' </summary>
    ' <param name="lInvoiceID"></param>
    ' <param name="typConnection"></param>
    ' <returns></returns>
    ' <remarks></remarks>
    Public Shared Function GetSQL_RollbackTMSDocumentStatus(ByVal lInvoiceID As Long, ByVal typConnection As clsConnectionVars) As String

        ' Reverses GetSQL_UpdateTMSDocumentStatus for a finished invoice, driven only by the
        ' invoice ID.
        GetSQL_RollbackTMSDocumentStatus = ""
        Try
            Dim sSQL As String = ""

            ' Loads only the ready ID, leaving the invoiced ID at zero. A later invoicing call
            ' therefore still reloads both IDs.
            If _lConsReadyStatusID = 0 Then

                'get only once the status
                _lConsReadyStatusID = typConnection.prmParameters.GetParamID("CONSIGN_FIN_STATUS", ManageParameters.SearchParam_Types.NumField1, 3, ManageParameters.SearchParam_SortByTypes.ID) 'Ready for invoice'

            End If

            ' Matches through FMS_InvoiceLines rather than the pre-invoice, so only lInvoiceID is
            ' needed to find the documents.
            sSQL &= " UPDATE [Consign] " & ControlChars.NewLine
            sSQL &= " SET " & ControlChars.NewLine
            sSQL &= " [FinancialStatusID] = " & _lConsReadyStatusID & ControlChars.NewLine

            'A transporter document is used only once in the invoice header
            'Clear reference to invoice
            sSQL &= ", [Consign].[InvoiceID] = 0 " & ControlChars.NewLine

            ' As in the invoicing update, NumField7 = 2 marks a credit-note line: its NumField1 is
            ' matched against credit notes only, and every other line's against consignments.
            sSQL &= " FROM " & ControlChars.NewLine
            sSQL &= " ( " & ControlChars.NewLine
            sSQL &= "   SELECT " & ControlChars.NewLine
            sSQL &= "     [ID] " & ControlChars.NewLine
            sSQL &= "    ,[NumField1] " & ControlChars.NewLine
            sSQL &= "   FROM " & ControlChars.NewLine & _
                    "       [FMS_InvoiceLines] " & ControlChars.NewLine & _
                    "   WHERE " & ControlChars.NewLine & _
                    "   [InvoiceHeaderID] = " & lInvoiceID & ControlChars.NewLine
            sSQL &= "   AND NumField7 <> 2 " & ControlChars.NewLine
            sSQL &= " ) AS [Invoice] " & ControlChars.NewLine
            sSQL &= " INNER JOIN [TMS_Consignment] AS [Consign] ON [Invoice].NumField1 = Consign.[ID] " & ControlChars.NewLine

            '-------------------------------------------------------------------------------
            sSQL &= " UPDATE [TMS_CNCredit] " & ControlChars.NewLine
            sSQL &= " SET " & ControlChars.NewLine
            ' Credit notes return to the ready-for-invoice status, looked up fresh on each call.
            sSQL &= " [StatusID] = " & clsConsignCreditStatusVar.GetData(e_ConsignCreditStatus.ReadyToInvoice, typConnection, ManageParameters.ReturnTypes.ID) & ControlChars.NewLine

            'A transporter document is only used once in the invoice header
            'Clear reference to invoice
            sSQL &= ", [TMS_CNCredit].[InvoiceID] = 0 " & ControlChars.NewLine

            sSQL &= " FROM " & ControlChars.NewLine
            sSQL &= " ( " & ControlChars.NewLine
            sSQL &= "   SELECT " & ControlChars.NewLine
            sSQL &= "     [ID] " & ControlChars.NewLine
            sSQL &= "    ,[NumField1] " & ControlChars.NewLine
            sSQL &= "   FROM " & ControlChars.NewLine & _
                    "       [FMS_InvoiceLines] " & ControlChars.NewLine & _
                    "   WHERE " & ControlChars.NewLine & _
                    "   [InvoiceHeaderID] = " & lInvoiceID & ControlChars.NewLine
            sSQL &= "   AND NumField7 = 2 " & ControlChars.NewLine
            sSQL &= " ) AS [Invoice] " & ControlChars.NewLine
            sSQL &= " INNER JOIN [TMS_CNCredit] ON [Invoice].NumField1 = TMS_CNCredit.[ID] " & ControlChars.NewLine

            ' Both statements are returned together for the caller to execute as one batch.
            GetSQL_RollbackTMSDocumentStatus = sSQL

        Catch ex As Exception
            GetSQL_RollbackTMSDocumentStatus = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ' <summary>
    ' Updates the WMS tables with the coresponding status depending on which invoicing module was used
    ' </summary>
    ' <param name="lPreInvID"></param>
    ' <param name="eStatus"></param>
    ' <param name="lInvoiceID">Needed to update the [InvoiceID] field on the WMS tables with Invoice ID</param>
    ' <param name="typConnection"></param>
    ' <returns></returns>
    ' <remarks></remarks>
    Public Shared Function GetSQL_UpdateWMSStatusConsolidated(ByVal lPreInvID As Long, ByVal eStatus As eCustOrdFinancialStatus,
                                                    ByVal lInvoiceID As Long, ByVal typConnection As clsConnectionVars) As String
        ' Joins four statements, one per warehouse document type, each chosen by NumField7: 1 for
        ' CustomerOrder, 2 for StockOrder, 3 for WMS_ServiceCharge and 4 for WMS_ServiceCredit.
        ' For example, a line with NumField7 3 and NumField1 55 updates WMS_ServiceCharge row 55.
        GetSQL_UpdateWMSStatusConsolidated = ""
        Try

            ' If one builder fails, its own handler returns a LogCriticalError call, and that call
            ' sits in the batch next to the other three updates.
            GetSQL_UpdateWMSStatusConsolidated = GetSQL_UpdateCustOrdStatusConsol(lPreInvID, eStatus, lInvoiceID, typConnection) & ControlChars.NewLine
            GetSQL_UpdateWMSStatusConsolidated &= GetSQL_UpdateReceiptStatusConsol(lPreInvID, eStatus, lInvoiceID, typConnection) & ControlChars.NewLine
            GetSQL_UpdateWMSStatusConsolidated &= GetSQL_UpdateServChargeStatusConsol(lPreInvID, eStatus, lInvoiceID, typConnection) & ControlChars.NewLine
            GetSQL_UpdateWMSStatusConsolidated &= GetSQL_UpdateServCreditStatusConsol(lPreInvID, eStatus, lInvoiceID, typConnection) & ControlChars.NewLine

        Catch ex As Exception
            ' Reached only if the concatenation itself fails, which discards the whole batch.
            GetSQL_UpdateWMSStatusConsolidated = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Exit Function
        End Try
    End Function

    ' <summary>
    ' Updates the WMS sales orders table with the coresponding status, called by CnInvoiceHeader updateTransaction
    ' </summary>
    ' <param name="lPreInvID"></param>
    ' <param name="eStatus"></param>
    ' <param name="lInvoiceID">Needed to update the [InvoiceID] field on the WMS tables with Invoice ID</param>
    ' <param name="typConnection"></param>
    ' <returns></returns>
    ' <remarks></remarks>
    Private Shared Function GetSQL_UpdateCustOrdStatusConsol(ByVal lPreInvID As Long, ByVal eStatus As eCustOrdFinancialStatus,
                                                    ByVal lInvoiceID As Long, ByVal typConnection As clsConnectionVars) As String

        ' Called by the consolidated builder for lines with NumField7 = 1.
        GetSQL_UpdateCustOrdStatusConsol = ""

        Dim sSQL As String = ""
        Dim lTableStatusID As Long

        Try

            ' Only two statuses are mapped, with no Case Else. Any other eStatus leaves
            ' lTableStatusID at 0, so the SQL writes FinancialStatusID = 0.
            Select Case eStatus
                Case eCustOrdFinancialStatus.ReadyToInvoice
                    lTableStatusID = clsWMS_Variables._lCustOrdFinStatusID_ReadyForInvoice
                Case eCustOrdFinancialStatus.Invoiced
                    lTableStatusID = clsWMS_Variables._lCustOrdFinStatusID_Invoiced
            End Select

            sSQL &= " UPDATE [CustomerOrder] " & ControlChars.NewLine
            sSQL &= " SET " & ControlChars.NewLine
            sSQL &= " [FinancialStatusID] = " & lTableStatusID & ControlChars.NewLine
            ' The same lInvoiceID is written whichever status is chosen.
            sSQL &= ", [CustomerOrder].[InvoiceID] = " & lInvoiceID & ControlChars.NewLine

            sSQL &= " FROM " & ControlChars.NewLine
            sSQL &= " ( " & ControlChars.NewLine
            sSQL &= "   SELECT " & ControlChars.NewLine
            sSQL &= "     [ID] " & ControlChars.NewLine
            sSQL &= "    ,[NumField1] " & ControlChars.NewLine
            sSQL &= "   FROM " & ControlChars.NewLine & _
                    "       [FMS_PreInvoiceLines] " & ControlChars.NewLine & _
                    "   WHERE " & ControlChars.NewLine & _
                    "   [PreInvoiceHeaderID] = " & lPreInvID & ControlChars.NewLine
            ' No line break follows the 1, but the next fragment starts with a space, so the
            ' subquery still closes correctly.
            sSQL &= " AND NumField7 = " & 1
            sSQL &= " ) AS [PreInv] " & ControlChars.NewLine
            sSQL &= " INNER JOIN " & ControlChars.NewLine
            sSQL &= " [CustomerOrder] " & ControlChars.NewLine
            ' An inner join, so orders not referenced by any of this pre-invoice's lines are left
            ' untouched.
            sSQL &= " ON [PreInv].NumField1 = CustomerOrder.[ID] " & ControlChars.NewLine

            GetSQL_UpdateCustOrdStatusConsol = sSQL

        Catch ex As Exception
            GetSQL_UpdateCustOrdStatusConsol = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Exit Function
        End Try

    End Function

    ' <summary>
    ' Updates the WMS stock orders table with the coresponding status
    ' </summary>
    ' <param name="lPreInvID"></param>
    ' <param name="eStatus"></param>
    ' <param name="lInvoiceID">Needed to update the [InvoiceID] field on the WMS tables with Invoice ID</param>
    ' <param name="typConnection"></param>
    ' <returns></returns>
    ' <remarks></remarks>
    Private Shared Function GetSQL_UpdateReceiptStatusConsol(ByVal lPreInvID As Long, ByVal eStatus As eCustOrdFinancialStatus,
                                                    ByVal lInvoiceID As Long, ByVal typConnection As clsConnectionVars) As String

        ' Same shape as the customer-order builder, but for StockOrder rows referenced by lines
        ' with NumField7 = 2.
        GetSQL_UpdateReceiptStatusConsol = ""

        Dim sSQL As String = ""
        Dim lTableStatusID As Long

        Try

            ' Receipt status IDs come from clsWMS_Variables as they stand. An unmapped eStatus
            ' writes 0.
            Select Case eStatus
                Case eCustOrdFinancialStatus.ReadyToInvoice
                    lTableStatusID = clsWMS_Variables._lReceiptFinStatusID_ReadyForInvoice
                Case eCustOrdFinancialStatus.Invoiced
                    lTableStatusID = clsWMS_Variables._lReceiptFinStatusID_Invoiced
            End Select

            sSQL &= " UPDATE [StockOrder] " & ControlChars.NewLine
            sSQL &= " SET " & ControlChars.NewLine
            sSQL &= " [FinancialStatusID] = " & lTableStatusID & ControlChars.NewLine
            ' Links the stock order to the invoice through its InvoiceID column.
            sSQL &= ", [StockOrder].[InvoiceID] = " & lInvoiceID & ControlChars.NewLine

            sSQL &= " FROM " & ControlChars.NewLine
            sSQL &= " ( " & ControlChars.NewLine
            sSQL &= "   SELECT " & ControlChars.NewLine
            sSQL &= "     [ID] " & ControlChars.NewLine
            sSQL &= "    ,[NumField1] " & ControlChars.NewLine
            sSQL &= "   FROM " & ControlChars.NewLine & _
                    "       [FMS_PreInvoiceLines] " & ControlChars.NewLine & _
                    "   WHERE " & ControlChars.NewLine & _
                    "   [PreInvoiceHeaderID] = " & lPreInvID & ControlChars.NewLine
            ' Uses the value 2, which here selects stock orders. In the transport builders, the
            ' same value selects credit notes from the same line table.
            sSQL &= " AND NumField7 = " & 2
            sSQL &= " ) AS [PreInv] " & ControlChars.NewLine
            sSQL &= " INNER JOIN " & ControlChars.NewLine
            sSQL &= " [StockOrder] " & ControlChars.NewLine
            sSQL &= " ON [PreInv].NumField1 = StockOrder.[ID] " & ControlChars.NewLine

            GetSQL_UpdateReceiptStatusConsol = sSQL

        Catch ex As Exception
            GetSQL_UpdateReceiptStatusConsol = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Exit Function
        End Try

    End Function

    ' <summary>
    ' Updates the WMS service charges table with the coresponding status
    ' </summary>
    ' <param name="lPreInvID"></param>
    ' <param name="eStatus"></param>
    ' <param name="lInvoiceID">Needed to update the [InvoiceID] field on the WMS tables with Invoice ID</param>
    ' <param name="typConnection"></param>
    ' <returns></returns>
    ' <remarks></remarks>
    Private Shared Function GetSQL_UpdateServChargeStatusConsol(ByVal lPreInvID As Long, ByVal eStatus As eCustOrdFinancialStatus,
                                                    ByVal lInvoiceID As Long, ByVal typConnection As clsConnectionVars) As String

        ' Updates WMS_ServiceCharge rows referenced by lines with NumField7 = 3. This table's
        ' status column is StatusID rather than FinancialStatusID.
        GetSQL_UpdateServChargeStatusConsol = ""

        Dim sSQL As String = ""
        Dim lTableStatusID As Long

        Try

            ' Any eStatus other than the two listed leaves the status ID at 0.
            Select Case eStatus
                Case eCustOrdFinancialStatus.ReadyToInvoice
                    lTableStatusID = clsWMS_Variables._lServChargeFinStatusID_ReadyForInvoice
                Case eCustOrdFinancialStatus.Invoiced
                    lTableStatusID = clsWMS_Variables._lServChargeFinStatusID_Invoiced
            End Select

            sSQL &= " UPDATE [WMS_ServiceCharge] " & ControlChars.NewLine
            sSQL &= " SET " & ControlChars.NewLine
            sSQL &= " [StatusID] = " & lTableStatusID & ControlChars.NewLine
            sSQL &= ", [WMS_ServiceCharge].[InvoiceID] = " & lInvoiceID & ControlChars.NewLine

            sSQL &= " FROM " & ControlChars.NewLine
            sSQL &= " ( " & ControlChars.NewLine
            sSQL &= "   SELECT " & ControlChars.NewLine
            sSQL &= "     [ID] " & ControlChars.NewLine
            sSQL &= "    ,[NumField1] " & ControlChars.NewLine
            sSQL &= "   FROM " & ControlChars.NewLine & _
                    "       [FMS_PreInvoiceLines] " & ControlChars.NewLine & _
                    "   WHERE " & ControlChars.NewLine & _
                    "   [PreInvoiceHeaderID] = " & lPreInvID & ControlChars.NewLine
            ' The value 3 keeps this update off lines meant for the other three warehouse tables.
            sSQL &= " AND NumField7 = " & 3
            sSQL &= " ) AS [PreInv] " & ControlChars.NewLine
            sSQL &= " INNER JOIN " & ControlChars.NewLine
            sSQL &= " [WMS_ServiceCharge] " & ControlChars.NewLine
            sSQL &= " ON [PreInv].NumField1 = WMS_ServiceCharge.[ID] " & ControlChars.NewLine

            GetSQL_UpdateServChargeStatusConsol = sSQL

        Catch ex As Exception
            GetSQL_UpdateServChargeStatusConsol = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Exit Function
        End Try

    End Function

    ' <summary>
    ' Updates the WMS service credits table with the coresponding status
    ' </summary>
    ' <param name="lPreInvID"></param>
    ' <param name="eStatus"></param>
    ' <param name="lInvoiceID">Needed to update the [InvoiceID] field on the WMS tables with Invoice ID</param>
    ' <param name="typConnection"></param>
    ' <returns></returns>
    ' <remarks></remarks>
    Private Shared Function GetSQL_UpdateServCreditStatusConsol(ByVal lPreInvID As Long, ByVal eStatus As eCustOrdFinancialStatus,
                                                    ByVal lInvoiceID As Long, ByVal typConnection As clsConnectionVars) As String

        ' Updates WMS_ServiceCredit rows referenced by lines with NumField7 = 4. Its status is
        ' also written to StatusID.
        GetSQL_UpdateServCreditStatusConsol = ""

        Dim sSQL As String = ""
        Dim lTableStatusID As Long

        Try

            ' Service-credit status IDs are kept separately from the service-charge ones in
            ' clsWMS_Variables.
            Select Case eStatus
                Case eCustOrdFinancialStatus.ReadyToInvoice
                    lTableStatusID = clsWMS_Variables._lServCreditFinStatusID_ReadyForInvoice
                Case eCustOrdFinancialStatus.Invoiced
                    lTableStatusID = clsWMS_Variables._lServCreditFinStatusID_Invoiced
            End Select

            sSQL &= " UPDATE [WMS_ServiceCredit] " & ControlChars.NewLine
            sSQL &= " SET " & ControlChars.NewLine
            sSQL &= " [StatusID] = " & lTableStatusID & ControlChars.NewLine
            sSQL &= ", [WMS_ServiceCredit].[InvoiceID] = " & lInvoiceID & ControlChars.NewLine

            sSQL &= " FROM " & ControlChars.NewLine
            sSQL &= " ( " & ControlChars.NewLine
            sSQL &= "   SELECT " & ControlChars.NewLine
            sSQL &= "     [ID] " & ControlChars.NewLine
            sSQL &= "    ,[NumField1] " & ControlChars.NewLine
            sSQL &= "   FROM " & ControlChars.NewLine & _
                    "       [FMS_PreInvoiceLines] " & ControlChars.NewLine & _
                    "   WHERE " & ControlChars.NewLine & _
                    "   [PreInvoiceHeaderID] = " & lPreInvID & ControlChars.NewLine
            ' The value 4 is the last of the four line kinds handled by the consolidated batch.
            sSQL &= " AND NumField7 = " & 4
            sSQL &= " ) AS [PreInv] " & ControlChars.NewLine
            sSQL &= " INNER JOIN " & ControlChars.NewLine
            sSQL &= " [WMS_ServiceCredit] " & ControlChars.NewLine
            sSQL &= " ON [PreInv].NumField1 = WMS_ServiceCredit.[ID] " & ControlChars.NewLine

            GetSQL_UpdateServCreditStatusConsol = sSQL

        Catch ex As Exception
            GetSQL_UpdateServCreditStatusConsol = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Exit Function
        End Try

    End Function

    ' <summary>
    ' Updates the WMS tables and sublines tale with the coresponding status depending on which invoicing module was used
    ' </summary>
    ' <param name="lPreInvID"></param>
    ' <param name="eStatus"></param>
    ' <param name="lInvoiceID">Needed to update the [InvoiceID] field on the WMS tables with Invoice ID</param>
    ' <param name="typConnection"></param>
    ' <returns></returns>
    ' <remarks></remarks>
    Public Shared Function GetSQL_UpdateWMSStatusDetail(ByVal lPreInvID As Long, ByVal eStatus As eCustOrdFinancialStatus,
                                                    ByVal lInvoiceID As Long, ByVal typConnection As clsConnectionVars) As String
        ' Builds its batch from the four Detail builders in the same order as the consolidated
        ' version: customer orders, receipts, service charges, then service credits. Each returned
        ' string, including any logging call, is kept, with a line break between statements.
        GetSQL_UpdateWMSStatusDetail = ""
        Try

            GetSQL_UpdateWMSStatusDetail = GetSQL_UpdateCustOrdStatusDetail(lPreInvID, eStatus, lInvoiceID, typConnection) & ControlChars.NewLine
            GetSQL_UpdateWMSStatusDetail &= GetSQL_UpdateReceiptStatusDetail(lPreInvID, eStatus, lInvoiceID, typConnection) & ControlChars.NewLine
            GetSQL_UpdateWMSStatusDetail &= GetSQL_UpdateServChargeStatusDetail(lPreInvID, eStatus, lInvoiceID, typConnection) & ControlChars.NewLine
            GetSQL_UpdateWMSStatusDetail &= GetSQL_UpdateServCreditStatusDetail(lPreInvID, eStatus, lInvoiceID, typConnection) & ControlChars.NewLine

        Catch ex As Exception
            ' An exception here replaces the whole batch with one logging call, so no warehouse
            ' status changes when it runs.
            GetSQL_UpdateWMSStatusDetail = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Exit Function
        End Try
    End Function

End Class
