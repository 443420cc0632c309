' Turns pre-invoice records into final invoices in a batch, and saves, loads and lays out invoice
' headers with their lines and distributions. CreateInvoice works through the supplied entries one
' by one. For each, it copies the pre-invoice into an invoice, marks the source documents as
' invoiced and deletes the pre-invoice. It then adds any admin fee, fuel levy or invoice minimum,
' all inside one transaction that it opens and commits unless the caller already holds one.
' InsertInvoice and UpdateInvoice each write a header with its lines and distributions as SQL
' batches, and SaveInvoice picks between them by ID. Several shared fields, such as
' _lStatusEnteredID and the fuel levy IDs, are filled lazily and kept across calls.
Imports DBConnector.DBCommon
Imports ICS_Security.UserAccess
Imports ICS_Enums.enumSecurityPrivileges
Imports ICS_Enums.enumICSModules
Imports ICS_Security.LoggedInUser
Imports ICS_Enums.enumSecurityLevels
Imports SystemPublicInterface.ICS_GlobalEnumerations
Imports SystemPublicInterface.InvoiceRun
Imports Pricing.clsPrice
Imports ManageParameters.clsParamUtils
Imports ConvRate.clsConvRate.enumConvRateColumns
Imports ManageParameters.clsParamTypeDefs.EnumParamCols
Imports LogSystem.clsLogSystem
Imports CentralHandlerLibrary.Handler
Imports System.Reflection.MethodBase
Imports CommonLibrary.StringFunctions
Imports Warehouse.clsWarehouse
Imports SystemPublicInterface.PublicFunctions

Partial Public Class clsInvoice
    Implements IDisposable
    Implements AdvancedTextBox.iGetDetails

#Region "Variables"
#End Region
#Region "Initialise Variables"

#End Region


#Region "Create Invoice"
    ''' <summary>
    ''' This will create a Tax Invoice based on an array of WH Tax Invoice ID's
    ''' </summary>
    Public Shared Function CreateInvoice(ByVal lInvRunID As Long _
            , ByVal dteInvoiceDate As Date _
            , ByVal typInvInfo() As cls_InvoiceInfo _
            , ByVal prgProgress As ProgressBar _
            , ByVal lblProgress As Label _
            , ByVal typConnection As clsConnectionVars _
            , Optional ByRef bInTransaction As Boolean = False _
            ) As Boolean
        ' Passed to CopyPreInvoiceToInvoice for each entry and then used as the invoice ID for the
        ' status SQL, header reloads and new fee lines.
        Dim lTaxInvID As Long

        ' Stays False when typInvInfo is Nothing, so that case returns False without opening a
        ' transaction.
        Dim bSuccess As Boolean = False
        ' Set only when the service charge defaults are first loaded, so the value found then
        ' applies to every later invoice in the same call.
        Dim bCalcFuelLevy As Boolean
        Dim dFuelLevyCharge As Decimal
        ' Declared outside the loop, so the admin fee values are passed to
        ' GetDebtorTMSInvoiceAdminFee and read afterwards to price the fee line, and they carry
        ' over between invoices.
        Dim dblBaseValue As Decimal
        Dim eValAddedCalcType As Pricing.enumValueAddCalcType
        ' Compared with SubTotal plus TotalExtras to decide whether an invoice minimum line is
        ' needed.
        Dim dblMinValue As Decimal
        Try
            ' Exit Try jumps straight to the result assignment, so no transaction is begun and no
            ' progress is shown.
            If IsNothing(typInvInfo) = True Then
                Exit Try
            End If

            Dim sSQLStr As String = ""
            Dim lIdx As Integer = 0
            ' The run type chooses which status SQL is built and whether the WMS fee logic or the
            ' consignment admin fee and minimum logic runs.
            Dim eInvRunType = clsInvoiceRun.GetInvoiceRunType(lInvRunID, typConnection)
            Dim typDefaultValue As clsDefaultValueVar = Nothing
            Dim dFuelCharge As Decimal
            Dim typFuelInvoice As cls_FMS_InvoiceHeader
            Dim bChargeAdminFee As Boolean = False

            ' Cached in a shared field and looked up only while it is still zero, so the parameter
            ' lookup happens once per process.
            If _lStatusEnteredID = 0 Then _lStatusEnteredID = typConnection.prmParameters.GetParamID(ICS_Enums.enumParameters.INVOICE_STATUS, CType(5, ManageParameters.SearchParam_Types), CStr(eInvoiceStatus.Entered), CType(6, ManageParameters.SearchParam_SortByTypes))


            ' When the caller already owns a transaction, none is begun here and this method never
            ' commits or rolls back; the caller must do so.
            If bInTransaction = False Then typConnection.dbcConnector.BeginTransaction()

            'Set up the progress bar control to data
            prgProgress.Value = 0
            ' The maximum equals the number of entries, and the label shows "done / total", for
            ' example "0 / 12" before the first invoice.
            prgProgress.Maximum = typInvInfo.Length
            prgProgress.Visible = True
            lblProgress.Visible = True
            lblProgress.Text = "0 / " & typInvInfo.Length
            ' DoEvents lets the form repaint while the long loop runs, and other UI events can run
            ' while the transaction is open.
            Application.DoEvents()

            ' Each pass handles one pre-invoice. The first failure exits the loop with bSuccess
            ' False, which causes the rollback after the loop.
            For lIdx = 0 To typInvInfo.Length - 1 Step 1
                'This will copy and create a Invoice from a Pre Invoice ID and delete 
                bSuccess = CopyPreInvoiceToInvoice(typInvInfo(lIdx).ID, dteInvoiceDate, lTaxInvID, typConnection)

                ' Builds SQL that marks the source documents as invoiced against the new invoice
                ' ID; the kind of document depends on the run type.
                Select Case eInvRunType
                    Case eInvoiceRunType.Consignment
                        sSQLStr = GetSQL_UpdateTMSDocumentStatus(typInvInfo(lIdx).ID, True, lTaxInvID, typConnection)
                    Case eInvoiceRunType.WMS_Inventory, eInvoiceRunType.WMS_Invoice
                        ' The WMS status IDs are loaded on demand, and a zero pre-invoice status
                        ' ID is taken to mean Initialise has not run yet.
                        If clsWMS_Variables._lCustOrdFinStatusID_PreInvoice = 0 Then
                            clsWMS_Variables.Initialise(typConnection)
                        End If
                        ' Consolidated entries update status by the consolidated record, and other
                        ' entries update it line by line.
                        If typInvInfo(lIdx).ConsolidateInv = DBConnector.YesNoType.Yes Then
                            'UpdateWMSStatusConsolidated
                            sSQLStr = GetSQL_UpdateWMSStatusConsolidated(typInvInfo(lIdx).ID _
                                                                         , eCustOrdFinancialStatus.Invoiced _
                                                                         , lTaxInvID _
                                                                         , typConnection)
                        Else
                            'UpdateWMSStatusDetail
                            sSQLStr = GetSQL_UpdateWMSStatusDetail(typInvInfo(lIdx).ID _
                                                                         , eCustOrdFinancialStatus.Invoiced _
                                                                         , lTaxInvID _
                                                                         , typConnection)
                        End If

                End Select

                ' Appending the pre-invoice delete puts the status update and the delete in one
                ' ExecTransaction batch, so they succeed or fail together.
                sSQLStr &= GetSQL_DeletePreInvoice(typInvInfo(lIdx).ID, typConnection)

                ' The SQL runs only if the copy succeeded; otherwise bSuccess is already False and
                ' the loop exits on the next check.
                If bSuccess = True Then
                    bSuccess = typConnection.dbcConnector.ExecTransaction(sSQLStr)

                End If

                'Abort if SQL fails
                If bSuccess = False Then Exit For

                'If Tax Invoice is for a WMS or Service Invoice then check if Fuel Levy applies
                If eInvRunType <> eInvoiceRunType.Consignment Then

                    ' Only WMS_Invoice runs get admin fee and fuel levy handling; other
                    ' non-consignment run types go straight to the progress update.
                    If eInvRunType = eInvoiceRunType.WMS_Invoice Then

                        ' typDefaultValue is Nothing only on the first WMS_Invoice pass, so the
                        ' service charge defaults and shared IDs are loaded once per call.
                        If typDefaultValue Is Nothing Then
                            typDefaultValue = New clsDefaultValueVar(typConnection, ICS_Enums.enumDefaultValues.SERVICE_CHARGES)
                            ' Val followed by CLng turns the stored default text into a number,
                            ' and non-numeric text becomes 0.
                            Dim fuelStatus As Long = CLng(Val(typDefaultValue.GetValue(clsFuelLevyVar.ValueType.CALCULATE_FUEL_LEVY _
                                                        , clsDefaultValueVar.EnumReturnValue.DefaultValue)))

                            ' The fuel levy is enabled only when the stored setting equals the ID
                            ' of the Yes value returned here.
                            Dim charge_fuel_lvevy = clsYesNoVar.GetValue(typConnection,
                                                DBConnector.YesNoType.Yes,
                                                CType(6, ManageParameters.ReturnTypes))
                            If fuelStatus = charge_fuel_lvevy Then
                                bCalcFuelLevy = True
                                _lFuelLevyTypeID = CLng(Val(typDefaultValue.GetValue(clsFuelLevyVar.ValueType.FUEL_LEVY_CHARGE _
                                                                                     , clsDefaultValueVar.EnumReturnValue.DefaultValue)))
                                ' A missing fuel levy charge code stops the whole batch with a
                                ' message, and the transaction is rolled back below.
                                If _lFuelLevyTypeID = 0 Then
                                    typConnection.chlHandler.MLMsg_Handler("clsInvoice_1", MsgBoxStyle.Exclamation)
                                    bSuccess = False
                                    Exit For
                                End If
                                ' These shared fields are filled only when the levy is enabled and
                                ' are not passed as arguments to the save calls below.
                                _sFuelLevyDesc = typConnection.prmParameters.GetParamID("SERVICE_CODE", CType(1, ManageParameters.SearchParam_Types), CStr(_lFuelLevyTypeID), CType(2, ManageParameters.SearchParam_SortByTypes))
                                _lFuelLevyUOMID = CLng(Val(typDefaultValue.GetValue(clsFuelLevyVar.ValueType.FUEL_LEVY_UOM _
                                                                                    , clsDefaultValueVar.EnumReturnValue.DefaultValue)))
                                _sFuelLevyUOMCode = typConnection.prmParameters.GetParamID(ICS_Enums.enumParameters.UNIT_OF_MEASURE, CType(1, ManageParameters.SearchParam_Types), CStr(_lFuelLevyUOMID), CType(1, ManageParameters.SearchParam_SortByTypes))
                                _lDGStorageChargeID = CLng(Val(typDefaultValue.GetValue(clsStorageChargeVar.ValueType.DG_STORAGE_CODE _
                                                                                        , clsDefaultValueVar.EnumReturnValue.DefaultValue)))
                                _lNonDGStorageChargeID = CLng(Val(typDefaultValue.GetValue(clsStorageChargeVar.ValueType.NON_DG_STORAGE_CODE _
                                                                                           , clsDefaultValueVar.EnumReturnValue.DefaultValue)))
                                ' The minimum storage charge ID is found by looking up the service
                                ' code "MS".
                                _lMinStorageChargeID = typConnection.prmParameters.GetParamID("SERVICE_CODE", CType(2, ManageParameters.SearchParam_Types), "MS", CType(6, ManageParameters.SearchParam_SortByTypes))
                            End If

                            ' The transport service type ID is looked up whether or not the levy
                            ' is enabled.
                            _lTransportTypeID = CLng(Val(typConnection.prmParameters.GetParamID(ICS_Enums.enumParameters.SERVICE_CODE_TYPE,
                                                                                   CType(5, ManageParameters.SearchParam_Types),
                                                                                   CStr(eServiceCodeType.Transport_Services),
                                                                                   CType(6, ManageParameters.SearchParam_SortByTypes))))
                        End If
                        ' Reset for each invoice before SaveWMSAdminFeeToInvoice is given it along
                        ' with the reloaded header.
                        bChargeAdminFee = False
                        ' The header is reloaded so it includes what the copy step wrote; headers
                        ' whose NumField4 equals 4 skip the admin fee.
                        typFuelInvoice = clsInvoiceHeader.GetFMS_InvoiceHeader(lTaxInvID, typConnection)
                        If Not typFuelInvoice.NumField4 = 4 Then
                            bSuccess = SaveWMSAdminFeeToInvoice(typFuelInvoice, typFuelInvoice.NumField2, bChargeAdminFee, typConnection)
                            If bSuccess = False Then Exit For
                        End If

                        ' If an admin fee was charged while the fuel levy is enabled, the batch
                        ' aborts with a message and everything is rolled back.
                        If (bChargeAdminFee) And (bCalcFuelLevy = True) Then
                            typConnection.chlHandler.MLMsg_Handler("clsInvoice_2", MsgBoxStyle.Exclamation)
                            bSuccess = False
                            Exit For
                        End If

                        If bCalcFuelLevy = True Then
                            ' Reloaded again, because the admin fee save may have changed the
                            ' header since the previous read.
                            typFuelInvoice = clsInvoiceHeader.GetFMS_InvoiceHeader(lTaxInvID, typConnection)
                            If Not typFuelInvoice.NumField4 = 4 Then
                                ' A result of -1 signals failure and aborts the batch. A result of
                                ' 0 means there are no transport charges, so no levy line is
                                ' saved.
                                dFuelCharge = GetTotalTransportCharges(typFuelInvoice.ID, typConnection)
                                If dFuelCharge = -1 Then
                                    bSuccess = False
                                    Exit For
                                End If
                                If dFuelCharge > 0 Then
                                    bSuccess = SaveFuelLevyCharge(typFuelInvoice, typFuelInvoice.NumField2, dFuelCharge, typConnection)

                                    If bSuccess = False Then
                                        Exit For
                                    End If
                                End If
                            End If
                        End If
                    End If

                Else
                    'Check if an Administration Fee or an Invoice Minimum applies
                    Dim bAddMinCharge As Boolean = False
                    ' Consignment branch: adds an admin fee line and/or an invoice minimum line,
                    ' except on invoices of the credit note record type.
                    Dim lCreditNoteTypeID As Long
                    Dim dTaxRate As Decimal
                    Dim sAdminFeeDesc As String = ""

                    ' Invoices whose Type_InvCred equals this ID skip both the admin fee and the
                    ' minimum charge.
                    lCreditNoteTypeID = CLng(Val(typConnection.prmParameters.GetParamID(ICS_Enums.enumParameters.INVOICE_RECORD_TYPE,
                                                                                         CType(5, ManageParameters.SearchParam_Types),
                                                                                         CStr(2),
                                                                                         CType(6, ManageParameters.SearchParam_SortByTypes))))
                    ' The rate is a percentage and is divided by 100 wherever it is applied, so 10
                    ' gives 10% tax.
                    dTaxRate = clsTax.GetDefaultTaxRate(typConnection)
                    typFuelInvoice = clsInvoiceHeader.GetFMS_InvoiceHeader(lTaxInvID, typConnection)
                    If typFuelInvoice.Type_InvCred <> lCreditNoteTypeID Then
                        bChargeAdminFee = False
                        With typFuelInvoice
                            ' A True result marks the admin fee for this invoice; the customer and
                            ' the header's DateField1 are passed to the lookup.
                            If GetDebtorTMSInvoiceAdminFee(.CustID, .DateField1, dblBaseValue, eValAddedCalcType, sAdminFeeDesc, typConnection) Then
                                bChargeAdminFee = True
                            End If
                            ' The minimum applies only when SubTotal plus TotalExtras is below it.
                            ' For example, a subtotal of 80 with extras of 5 against a minimum of
                            ' 100 builds the update SQL, and empty SQL means no minimum line is
                            ' added.
                            If GetDebtorInvoiceMinimum(.CustID, .DateField1, dblMinValue, typConnection) AndAlso (.SubTotal + .TotalExtras) < dblMinValue Then
                                sSQLStr = GetSQL_UpdateInvoiceMinimum(.ID, .CustID, dblMinValue, dTaxRate, typConnection)
                                If sSQLStr <> "" Then
                                    bAddMinCharge = True
                                    bSuccess = typConnection.dbcConnector.ExecTransaction(sSQLStr)
                                    If bSuccess = False Then Exit For
                                End If
                            End If
                        End With

                        'Add the Administration Fee line
                        If bSuccess And bChargeAdminFee Then
                            ' Reloaded so the fee is based on totals that include any minimum
                            ' update made just above.
                            typFuelInvoice = clsInvoiceHeader.GetFMS_InvoiceHeader(lTaxInvID, typConnection)
                            ' If the invoice carries no tax, the admin fee is left untaxed too.
                            If typFuelInvoice.TotalTax = 0 Then
                                dTaxRate = 0
                            End If
                            Dim typAdminLine As New cls_FMS_InvoiceLines
                            ' The new line's LineID is the current line count plus one, so it
                            ' follows the existing lines.
                            Dim iLineCount As Integer = clsInvoiceLines.GetInvoiceLines(typFuelInvoice.ID, typConnection).Count()
                            ' The fee percentage is applied to the invoice value before tax.
                            Dim dInvoiceValue As Decimal = typFuelInvoice.TotalAmount - typFuelInvoice.TotalTax
                            Dim dAdminFee As Decimal = 0
                            ' For types 0 and 2 the base value is the fee itself; for type 1 it is
                            ' a percentage of the pre-tax value, so 2 on 500 gives 10. Any other
                            ' type leaves the fee at 0.
                            Select Case eValAddedCalcType
                                Case 0, 2
                                    dAdminFee = dblBaseValue
                                Case 1
                                    dAdminFee = CDec(CDbl(dInvoiceValue) * (CDbl(dblBaseValue) / 100))
                            End Select
                            Dim dAdminTax As Decimal = 0
                            If dTaxRate > 0 Then
                                ' Tax is fee times rate over 100 and then rounded, so a fee of 10
                                ' at 10% gives 1 before rounding.
                                dAdminTax = gcmlFunction.RoundNumber(CDbl(dAdminFee) * (CDbl(dTaxRate) / 100), -1)
                            End If
                            With typAdminLine
                                .InvoiceHeaderID = typFuelInvoice.ID
                                .Qty = 1
                                .LineID = iLineCount + 1
                                ' A blank description from the debtor lookup falls back to a fixed
                                ' note.
                                If sAdminFeeDesc = "" Then
                                    .Notes = "Invoice Administration Fee"
                                Else
                                    .Notes = sAdminFeeDesc
                                End If
                                .TextField1 = ""
                                .TextField2 = ""
                                .TextField3 = ""
                                .TextField4 = ""
                                .TextField5 = ""
                                .TextField6 = ""
                                .TextField7 = ""
                                .TextField8 = ""
                                .TextField9 = ""
                                .NumField1 = 0
                                ' NumField2 holds the rounded fee, NumField3 the tax and Amount
                                ' their rounded sum; the same rounded figures are added to the
                                ' header totals below.
                                .NumField2 = CDbl(gcmlFunction.RoundNumber(dAdminFee, 2))
                                .NumField3 = CDbl(dAdminTax)
                                .Amount = CDbl(gcmlFunction.RoundNumber(dAdminFee + dAdminTax, -1))
                                .NumField4 = 0
                                .NumField5 = 0
                                .NumField6 = 0
                                .NumField7 = 4
                                .NumField8 = typFuelInvoice.CustID
                                .DateField1 = Now
                                .DateField2 = Now
                            End With
                            ' The line is written before the header totals change, so a failed
                            ' insert leaves the header untouched before the rollback.
                            bSuccess = clsInvoiceLines.InsertFMS_InvoiceLines(typAdminLine, typConnection)
                            If Not bSuccess Then
                                Exit For
                            End If
                            ' The header totals are raised by the same rounded fee and tax used on
                            ' the line, so the header matches its lines.
                            With typFuelInvoice
                                .SubTotal = .SubTotal + gcmlFunction.RoundNumber(dAdminFee, 2)
                                .TotalTax = .TotalTax + dAdminTax
                                .TotalAmount = .TotalAmount + gcmlFunction.RoundNumber(dAdminFee + dAdminTax, -1)
                            End With
                            bSuccess = clsInvoiceHeader.UpdateFMS_InvoiceHeader(typFuelInvoice, typConnection)
                            If Not bSuccess Then
                                Exit For
                            End If
                        End If

                        'Add the Invoice Minimum line
                        If bSuccess And bAddMinCharge Then
                            ' Reloaded so the minimum line sees any admin fee line and totals
                            ' written just above.
                            typFuelInvoice = clsInvoiceHeader.GetFMS_InvoiceHeader(lTaxInvID, typConnection)
                            If typFuelInvoice.TotalTax = 0 Then
                                dTaxRate = 0
                            End If
                            Dim typMinLine As New cls_FMS_InvoiceLines
                            Dim typLines() As cls_FMS_InvoiceLines = clsInvoiceLines.GetInvoiceLines(typFuelInvoice.ID, typConnection)
                            Dim iMinLineCount As Integer = typLines.Count()
                            ' The starting tax is the header InvoiceMinimum times the rate,
                            ' rounded.
                            Dim dMinTax As Decimal = gcmlFunction.RoundNumber(typFuelInvoice.InvoiceMinimum * (dTaxRate / 100), 2)
                            If dTaxRate > 0 Then
                                ' With tax applied, the tax on the minimum is recomputed as the
                                ' minimum's full tax less the tax already on every existing line,
                                ' including any admin fee line. For example, a minimum of 100 at
                                ' 10% gives 10, and lines already taxed 8.5 leave 1.5.
                                Dim dCalcTax As Decimal = CDec(CDbl(dblMinValue) * (CDbl(dTaxRate) / 100))
                                For Each typLine As cls_FMS_InvoiceLines In typLines
                                    dCalcTax = CDec(CDbl(dCalcTax) - typLine.NumField3)
                                Next
                                If dCalcTax <> dMinTax Then
                                    dMinTax = dCalcTax
                                End If
                            End If
                            typMinLine.InvoiceHeaderID = typFuelInvoice.ID
                            typMinLine.Qty = 1
                            typMinLine.LineID = iMinLineCount + 1
                            typMinLine.Notes = "Invoice Minimum Charge"
                            typMinLine.TextField1 = ""
                            typMinLine.TextField2 = ""
                            typMinLine.TextField3 = ""
                            typMinLine.TextField4 = ""
                            typMinLine.TextField5 = ""
                            typMinLine.TextField6 = ""
                            typMinLine.TextField7 = ""
                            typMinLine.TextField8 = ""
                            typMinLine.TextField9 = ""
                            typMinLine.NumField1 = 0
                            ' The amounts come from the header InvoiceMinimum read back after the
                            ' update, not from dblMinValue.
                            typMinLine.NumField2 = CDbl(gcmlFunction.RoundNumber(typFuelInvoice.InvoiceMinimum, 2))
                            typMinLine.NumField3 = CDbl(dMinTax)
                            typMinLine.Amount = CDbl(gcmlFunction.RoundNumber(typFuelInvoice.InvoiceMinimum + dMinTax, -1))
                            typMinLine.NumField4 = 0
                            typMinLine.NumField5 = 0
                            typMinLine.NumField6 = 0
                            typMinLine.NumField8 = typFuelInvoice.CustID
                            typMinLine.NumField7 = 3
                            typMinLine.DateField1 = Now
                            typMinLine.DateField2 = Now
                            bSuccess = clsInvoiceLines.InsertFMS_InvoiceLines(typMinLine, typConnection)
                            If Not bSuccess Then
                                Exit For
                            End If
                        End If
                    End If
                End If

                ' The progress bar and label advance only for invoices that finished every step
                ' without exiting the loop.
                prgProgress.Increment(1)
                lblProgress.Text = (lIdx + 1) & " / " & typInvInfo.Length
                Application.DoEvents()
            Next


            ' Forces the bar to full even when the loop exited early.
            prgProgress.Value = prgProgress.Maximum
            ' With its own transaction, the method commits only on success. On any failure it
            ' rolls back and reports a database error if the connector holds one.
            If bInTransaction = False Then
                If bSuccess Then bSuccess = typConnection.dbcConnector.CommitTransaction
                If bSuccess = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    If typConnection.dbcConnector.GetErrorException() IsNot Nothing Then _
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If

                ' The run's invoiced flag is set only after a successful commit, outside the
                ' rolled-back work.
                If bSuccess Then
                    bSuccess = clsInvoiceRun.UpdateInvoiceRunInvoicedFlag(lInvRunID, typConnection)
                End If

            Else
                ' Inside the caller's transaction, the invoiced-flag SQL runs in that same
                ' transaction, and committing is left to the caller.
                If bSuccess Then
                    sSQLStr = clsInvoiceRun.GetSQL_UpdateInvoiceRunInvoicedFlag(lInvRunID, typConnection)
                    bSuccess = typConnection.dbcConnector.ExecTransaction(sSQLStr)
                End If
            End If

        Catch ex As Exception
            ' Rolls back only a transaction this method began; the result is whatever bSuccess
            ' last held.
            If bInTransaction = False Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        CreateInvoice = bSuccess
    End Function

#End Region


#Region "Invoice Header"

    ''' <summary>
    ''' bInTransaction - Don't Create Transaction if set
    ''' </summary>
    Public Shared Function InsertInvoice(ByVal typInvoice As cls_FMS_InvoiceHeader _
            , ByVal typConnection As clsConnectionVars _
            , Optional ByVal bInTransaction As Boolean = False _
            ) As Boolean

        'Constants defined for use
        Const sTaxInvTypeVar As String = " @InvNo "
        ' These SQL variable names are pasted into the batch text, and the spaces around them keep
        ' them apart from the surrounding SQL.
        Const sLookupID As String = " @InvHeaderAutoID "


        Dim sSQLStr As String = ""
        Dim bSuccess As Boolean = False
        Dim sType As String = ""
        Try
            ' The prefix returned for warehouse 0 is passed into number generation for every
            ' document type.
            Dim sPrefix As String = clsWarehouse.GetOrderNumberPrefix_IfUsed(0, typConnection)

            ' As in CreateInvoice, an outer transaction means no begin, commit or rollback here.
            If bInTransaction = False Then
                typConnection.dbcConnector.BeginTransaction()
            End If


            ' The number series is chosen in order: quote first, then credit note, and within each
            ' the service flag picks the service variant.
            With typInvoice
                'Re-generate order number
                If ._IsQuote = True Then
                    sType = "MANUAL_QUOTE"
                Else
                    If ._IsCreditNotes = True Then
                        If ._IsServiceInvoiceCreditNote = True Then
                            sType = "SERVICE_CREDITNOTE"
                        Else
                            sType = "CREDIT_NOTES"
                        End If
                    Else
                        If ._IsServiceInvoiceCreditNote = True Then
                            sType = "SERVICE_INVOICE"
                        Else
                            sType = "INVOICE"
                        End If
                    End If
                End If

                ' The document number is produced inside the same SQL batch as the header insert:
                ' a variable is declared, set from GenerateNumber's expression and used by the
                ' insert.
                sSQLStr = "DECLARE " & sTaxInvTypeVar & " AS Varchar(50) " & vbNewLine
                sSQLStr &= " SET " & sTaxInvTypeVar & " = (" & clsCommonFunctions.GenerateNumber(sType, typConnection, sPrefix) & ")"
                sSQLStr &= clsInvoiceHeader.GetSQL_Insert_FMS_InvoiceHeader(typInvoice, typConnection, sTaxInvTypeVar) & vbNewLine
                bSuccess = typConnection.dbcConnector.ExecTransaction(sSQLStr)

                If bSuccess = True Then
                    ' The new header ID is read back before the line batch runs, and the header is
                    ' reloaded to copy the generated InvoiceNo into the object.
                    .ID = typConnection.dbcConnector.Identity()
                    .InvoiceNo = clsInvoiceHeader.GetFMS_InvoiceHeader(.ID, typConnection).InvoiceNo
                    ' Lines and distributions are linked to the header through a declared variable
                    ' holding the new ID; empty arrays leave only the declaration to run, and a
                    ' Nothing array throws into the Catch.
                    sSQLStr = "DECLARE " & sLookupID & " AS BIGINT "
                    sSQLStr &= "SET " & sLookupID & " = " & typInvoice.ID
                    For i As Integer = 0 To .InvoiceLines.Length - 1 Step 1
                        sSQLStr &= clsInvoiceLines.GetSQL_Insert_FMS_InvoiceLines(typInvoice.InvoiceLines(i), typConnection, sLookupID) & vbNewLine
                    Next

                    For i As Integer = 0 To .InvoiceDistributions.Length - 1 Step 1
                        sSQLStr &= clsInvoiceDistribution.GetSQL_Insert_FMS_InvoiceDistribution(typInvoice.InvoiceDistributions(i), typConnection, sLookupID) & vbNewLine
                    Next

                    bSuccess = typConnection.dbcConnector.ExecTransaction(sSQLStr)
                End If
            End With

            ' Returns False after a rollback, and the connector's stored exception is reported.
            If bInTransaction = False Then
                If bSuccess Then bSuccess = typConnection.dbcConnector.CommitTransaction
                If bSuccess = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                End If
            End If

        Catch Ex As Exception
            ' Any exception returns False and rolls back only a transaction begun here.
            If bInTransaction = False Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
            Return False
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' This will update the Invoice in the db from the details supplied
    ''' </summary>
    Public Shared Function UpdateInvoice(ByVal typInvoice As cls_FMS_InvoiceHeader _
            , ByVal typConnection As clsConnectionVars _
            , Optional ByVal bInTransaction As Boolean = False _
            ) As Boolean


        Dim sSQLStr As String = ""
        Dim bSuccess As Boolean = False

        Try

            With typInvoice

                ' One batch updates the header, deletes all of its lines and distributions, and
                ' inserts them again from the object, so removed lines disappear and the rest are
                ' renumbered from the arrays.
                sSQLStr = sSQLStr & clsInvoiceHeader.GetSQL_Update_FMS_InvoiceHeader(typInvoice, typConnection) & vbNewLine

                'Deletes the current Invoice Lines and Distributions (they will be re-added)
                sSQLStr = sSQLStr & clsInvoiceLines.GetSQL_Delete_FMS_InvoiceLines(typInvoice.ID, typConnection) & vbNewLine
                sSQLStr = sSQLStr & clsInvoiceDistribution.GetSQL_Delete_FMS_InvoiceDistribution(typInvoice.ID, typConnection) & vbNewLine


                For i As Integer = 0 To .InvoiceLines.Length - 1 Step 1
                    ' Each line's header ID is forced to the invoice ID, and no lookup variable is
                    ' passed because the ID is already known.
                    typInvoice.InvoiceLines(i).InvoiceHeaderID = .ID
                    sSQLStr = sSQLStr & clsInvoiceLines.GetSQL_Insert_FMS_InvoiceLines(typInvoice.InvoiceLines(i), typConnection, "") & vbNewLine
                Next

                For i As Integer = 0 To .InvoiceDistributions.Length - 1 Step 1
                    typInvoice.InvoiceDistributions(i).InvoiceHeaderID = .ID
                    sSQLStr = sSQLStr & clsInvoiceDistribution.GetSQL_Insert_FMS_InvoiceDistribution(typInvoice.InvoiceDistributions(i), typConnection, "") & vbNewLine
                Next

                ' Inside a caller's transaction the batch just runs; otherwise CompleteTransaction
                ' handles the whole batch on its own.
                If bInTransaction = True Then
                    bSuccess = typConnection.dbcConnector.ExecTransaction(sSQLStr)
                Else
                    bSuccess = clsCommonFunctions.CompleteTransaction(typConnection, sSQLStr)
                End If

            End With

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Saves the supplied Invoice either calling UpdateInvoice on a valid Invoice ID or InsertInvoice if the ID is 0
    ''' </summary>
    Public Shared Function SaveInvoice(
        ByVal typInvoice As cls_FMS_InvoiceHeader _
        , ByVal typConnection As clsConnectionVars _
        , Optional ByVal bInTransaction As Boolean = False _
        ) As Boolean


        Dim bSuccess As Boolean = False

        Try

            ' An ID above zero means the invoice already exists; zero or a negative ID goes to
            ' InsertInvoice.
            If typInvoice.ID > 0 Then
                bSuccess = UpdateInvoice(typInvoice, typConnection, bInTransaction)
            Else
                bSuccess = InsertInvoice(typInvoice, typConnection, bInTransaction)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess

    End Function
    ''' <summary>
    ''' This procedure will fill the listbox with all available Invoice Costing Types
    ''' </summary>
    Public Shared Function FillInvoiceRecordTypesToCheckListbox(ByRef lstCheckListbox As ListBox _
            , ByVal typConnection As clsConnectionVars _
            ) As Boolean
        Dim bSuccess As Boolean = False
        Try

            ' The filter hides rows whose FlagField1 is set. When the warehouse module is missing,
            ' the WMS record types are also excluded, giving for example " FlagField1 = 0 AND NOT
            ' Numfield1 IN ( a, b ) ".
            bSuccess = True
            Dim sFilter As String = ""
            Dim dvActiveProfiles As DataView = typConnection.prmParameters.GetParamDataView(ICS_Enums.enumParameters.INVOICE_RECORD_TYPE, True)

            With dvActiveProfiles
                'don't display "Other" profile
                sFilter = sFilter & " FlagField1 = " & CStr(0)
                If Not clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.enumWarehouse, typConnection) Then
                    sFilter = sFilter & " AND NOT Numfield1 IN ( " & CStr(eInvoiceRecordType.WMS_Inventory) & ", " & CStr(eInvoiceRecordType.WMS_Charges) & " ) "
                End If
                .RowFilter = sFilter
                ' Rows are listed in NumField1 order.
                .Sort = "NumField1"
            End With

            ' Each item displays Description and carries ID as its value.
            clsCommonFunctions.PopulateList(lstCheckListbox, dvActiveProfiles, "Description", "ID", typConnection)
            bSuccess = True

        Catch ex As Exception
            ' On an exception the list may be partly filled and False is returned.
            bSuccess = False
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess

    End Function
    ''' <summary>
    '''Creates a Grid for use in Over/Short Charges
    ''' </summary>
    Public Shared Function GetDefaultExtraCharges(ByVal typConnection As clsConnectionVars) As DataView
        Dim dvGrid As New DataView(New DataTable("Table"))

        Try
            ' Grid code binds to these column names and types, so renaming or retyping one breaks
            ' that binding.
            With dvGrid.Table.Columns
                .Add("LineNo", GetType(String))
                .Add("Code", GetType(String))
                .Add("Description", GetType(String))
                .Add("Qty", GetType(Decimal))
                .Add("Price", GetType(Decimal))
                .Add("PriceIncGST", GetType(Decimal))
                .Add("LocalPrice", GetType(Decimal))
                .Add("TaxCode", GetType(String))
                .Add("TaxRate", GetType(Decimal))
                .Add("TaxAmount", GetType(Decimal))
                .Add("Total", GetType(Decimal))
                .Add("LocalTotal", GetType(Decimal))
                .Add("TaxID", GetType(Long))
                .Add("CodeID", GetType(Long))
                .Add("ID", GetType(Long))
            End With

            ' The table is placed in a DataSet so that SetDefault can process it, and the returned
            ' view still wraps the same table.
            Dim ds As New DataSet
            ds.Tables.Add(dvGrid.Table)
            gcmlFunction.SetDefault(ds, "")

        Catch ex As Exception
            ' On an exception the view is still returned, holding whatever columns were added
            ' before the failure.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dvGrid
    End Function

    ''' <summary>
    '''Creates a Grid for use Invoice Lines
    ''' </summary>
    Public Shared Function GetDefaultInvoiceLines(ByVal typConnection As clsConnectionVars) As DataView
        Dim dvGrid As New DataView(New DataTable("Table"))

        Try
            ' Same layout as the extra charges grid, except Reference replaces Code and there is
            ' no CodeID column.
            With dvGrid.Table.Columns
                .Add("LineNo", GetType(String))
                .Add("Reference", GetType(String))
                .Add("Description", GetType(String))
                .Add("Qty", GetType(Decimal))
                .Add("Price", GetType(Decimal))
                .Add("PriceIncGST", GetType(Decimal))
                .Add("LocalPrice", GetType(Decimal))
                .Add("TaxCode", GetType(String))
                .Add("TaxRate", GetType(Decimal))
                .Add("TaxAmount", GetType(Decimal))
                .Add("Total", GetType(Decimal))
                .Add("LocalTotal", GetType(Decimal))
                .Add("TaxID", GetType(Long))
                .Add("ID", GetType(Long))
            End With

            Dim ds As New DataSet
            ds.Tables.Add(dvGrid.Table)
            gcmlFunction.SetDefault(ds, "")

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dvGrid
    End Function



    '''<summary>
    '''Creates a Grid for use in GL Distribution
    ''' </summary>
    Public Shared Function GetDefaultGLDistribution(ByVal typConnection As clsConnectionVars) As DataView
        Dim dvGrid As New DataView(New DataTable("Table"))

        Try
            ' Holds GL location and account names with their IDs, the amount and a foreign
            ' currency amount for each distribution row.
            With dvGrid.Table.Columns
                .Add("GL_Location", GetType(String))
                .Add("GL_AcctNo", GetType(String))
                .Add("GL_AcctName", GetType(String))
                .Add("Description", GetType(String))
                .Add("Amount", GetType(Decimal))
                .Add("GL_LocationID", GetType(Long))
                .Add("GL_AccountID", GetType(Long))
                .Add("ForeignAmount", GetType(Decimal))
            End With

            Dim ds As New DataSet
            ds.Tables.Add(dvGrid.Table)
            gcmlFunction.SetDefault(ds, "")

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dvGrid
    End Function

#End Region


#Region "Invoice Details"

    ''' <summary>
    ''' This procedure will return an Invoice as an object including the Header, Lines and Distributions
    ''' </summary>
    Public Shared Function GetInvoiceDetail(ByVal lInvoiceID As Long _
            , ByVal typConnection As clsConnectionVars _
            ) As cls_FMS_InvoiceHeader


        ' The empty arrays mean that if the header load throws, the caller still gets an object
        ' whose line and distribution arrays are not Nothing.
        Dim typInvoice As New cls_FMS_InvoiceHeader
        typInvoice.InvoiceLines = New cls_FMS_InvoiceLines() {}
        typInvoice.InvoiceDistributions = New cls_FMS_InvoiceDistribution() {}

        ' The header read replaces the object, then its lines and distributions are read by the
        ' same invoice ID and attached.
        Try
            'Get the Header Details
            typInvoice = clsInvoiceHeader.GetFMS_InvoiceHeader(lInvoiceID, typConnection)

            'Get all Invoice Lines
            typInvoice.InvoiceLines = clsInvoiceLines.GetInvoiceLines(lInvoiceID, typConnection)

            'Get all Invoice Distributions
            typInvoice.InvoiceDistributions = clsInvoiceDistribution.GetInvoiceDistributions(lInvoiceID, typConnection)

        Catch ex As Exception
            ' Errors are reported rather than thrown, so callers always receive an invoice object,
            ' possibly only partly filled.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typInvoice

    End Function


#End Region

#Region "Disposal"


#End Region

End Class
