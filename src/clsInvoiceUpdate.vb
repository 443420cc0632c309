' Posts invoices and credit notes to the debtor ledger and reverses those postings.
' GetInvoiceUpdateFromInvoice turns an invoice header into a cls_InvoiceUpdate holding a debtor
' transaction, monthly and yearly movements, daily sales, and BAS or Thai tax lines.
' GetSQL_Save_InvoiceUpdate turns that object into one SQL script, and InvoiceUpdate runs the
' script inside a database transaction and then allocates any deposits. The two
' GenerateInvoiceUpdate overloads run this for a batch, with record-lock checks and a progress
' bar. ReverseInvoiceUpdate validates a batch, negates the header amounts and replays the same
' path with the reverse flag. The shared fields hold parameter IDs that SetCommonVariables loads
' once per process, so it has to run before any method that reads them.
Imports DBConnector
Imports ManageParameters
Imports CentralHandlerLibrary
Imports ICSGrid.ICSGrid

Public Class clsInvoiceUpdate
    'Purpose : Update Invoice Related Transactions

    Private Shared _lInvoiceTypeID As Int64
    ''' <summary>
    ''' These document, transaction and record type IDs stay 0 until SetCommonVariables fills them.
    ''' As shared fields they last for the whole process and are read by every caller, whatever
    ''' connection it passes.
    ''' </summary>
    Private Shared _lCreditNoteTypeID As Int64
    Private Shared _lInvoiceTransactionTypeID As Int64
    Private Shared _lCreditNoteTransactionTypeID As Int64
    Private Shared _lRevInvoiceTransactionTypeID As Int64
    Private Shared _lRevCreditTransactionTypeID As Int64
    ''' <summary>
    ''' Created once by SetCommonVariables. It is handed to the BAS and Thai tax detail builders and
    ''' checked by clsBAS.ValidateBASVariables before a batch starts.
    ''' </summary>
    Private Shared _typBASVars As clsDebtorBAS_Variables

    ''' <summary>
    ''' Compared with a header's Type_InvCred to tell plain and service invoices and credit notes
    ''' apart; the service types go down the same credit or invoice paths as their plain
    ''' counterparts.
    ''' </summary>
    Private Shared _lRecordTypeInvoice As Int64
    Private Shared _lRecordTypeCreditNote As Int64
    Private Shared _lRecordTypeServiceInvoice As Int64
    Private Shared _lRecordTypeServiceCreditNote As Int64
    ''' <summary>
    ''' Built on the first SQL build from the CONSIGNMENT_INVOICING defaults and reused by every
    ''' later call.
    ''' </summary>
    Private Shared _typClientPrefConsInv As clsDefaultValueVar
    Private Shared _bUpdateConsignmentCosts As Boolean = False


    ''' <summary>
    ''' Builds the debtor ledger row for one header, touching the database only for lookups. A
    ''' forward invoice starts a new balance at its own total. A forward credit note, and any
    ''' reversal, continue the balance of an existing invoice transaction by adding the header total
    ''' to its closing balance. When a check fails the method returns before GLPeriodID is assigned,
    ''' and the caller reads GLPeriodID = 0 as the failure.
    ''' </summary>
    Private Shared Function GetDebtorTransactionFromInvoice(ByVal typInvHeader As cls_FMS_InvoiceHeader, ByVal bIsReverse As Boolean, ByVal typConnection As clsConnectionVars) As cls_DebtorTransaction
        'Purpose : Get Debtor Transaction From Invoice/Credit Note

        Dim typTransaction As New cls_DebtorTransaction

        Try
            Dim typGLPeriod As New cls_FMS_GL_Calendar
            Dim typInvRef As cls_FMS_InvoiceHeader

            'update GL Period Status
            If bIsReverse Then
                ' A reversal reuses the period already stored on the header, which
                ' ReverseInvoiceUpdate has checked is open for debtor invoicing. A forward posting
                ' finds the period from the document date and needs its debtor invoicing status to
                ' allow posting.
                typGLPeriod = clsGL_Calendar.GetFMS_GL_Calendar(typInvHeader.GLPeriodID, typConnection)
            Else
                If Not clsGL_CalendarFunction.GetGLPeriodID(CDate(typInvHeader.DateField1), typGLPeriod, True, typConnection, eGLPeriodStatusField.DebtorsInvoicingStatus) Then
                    typConnection.chlHandler.MLMsg_Handler("clsInvoiceUpdate_12", MsgBoxStyle.Exclamation, CDate(typInvHeader.DateField1).ToString)
                    Exit Try
                End If
            End If

            If typInvHeader.CreditNotesInvoiceID > 0 Then
                'get invoice related to this credit note
                Dim strInvoiceDate As String = ""
                Dim strCreditNoteDate As String = ""

                If bIsReverse = False Then
                    'Check credit note date is after invoice date
                    typInvRef = clsInvoiceHeader.GetFMS_InvoiceHeader(typInvHeader.CreditNotesInvoiceID, typConnection)
                    ' Only the date parts are compared, so equal dates pass. Example: an invoice
                    ' dated the 10th with a credit note dated the 5th fails here and shows message
                    ' clsInvoiceUpdate_13 with both dates.
                    If typInvRef.DateField1.Date > typInvHeader.DateField1.Date Then
                        strInvoiceDate = typConnection.mlpProcessor.FormatDate(typInvRef.DateField1, "DATE_Short")
                        strCreditNoteDate = typConnection.mlpProcessor.FormatDate(typInvHeader.DateField1, "DATE_Short")
                        typConnection.chlHandler.MLMsg_Handler("clsInvoiceUpdate_13", MsgBoxStyle.Exclamation, typInvHeader.InvoiceNo, strCreditNoteDate, strInvoiceDate)
                        Exit Try
                    End If

                    'Check customers
                    If typInvRef.CustID <> typInvHeader.CustID Then
                        typConnection.chlHandler.MLMsg_Handler("clsInvoiceUpdate_14", MsgBoxStyle.Exclamation, typInvHeader.InvoiceNo)
                        Exit Try
                    End If
                End If

                ' Fetches the original invoice's ledger row by the invoice document type and the
                ' linked invoice ID, as at the credit note's date. Its closing balance becomes the
                ' starting point for the credit note row built below.
                typTransaction = clsDebtorTransaction.GetDebtorTransaction(_lInvoiceTypeID, typInvHeader.CreditNotesInvoiceID, typInvHeader.DateField1, typConnection)
                If typTransaction.ID = 0 Then Exit Try

                ' This hide flag only survives on reversals, because every forward posting sets
                ' HideOnStatement back to No further down.
                If typTransaction.ShownOnStatement = YesNoType.No Then
                    typTransaction.HideOnStatement = YesNoType.Yes
                End If
            ElseIf bIsReverse = True Then
                typTransaction = clsDebtorTransaction.GetDebtorTransaction(_lInvoiceTypeID, typInvHeader.ID, typInvHeader.DateField1, typConnection)

                If typTransaction.ShownOnStatement = YesNoType.No Then
                    typTransaction.HideOnStatement = YesNoType.Yes
                End If
            End If
            With typTransaction
                .AutoAllocation = YesNoType.Yes
                .DebtorID = typInvHeader.CustID
                If bIsReverse Then
                    'Invoices turn into debtor credits PaymentRef = Invoice id, Balanmce + Invoice Total
                    .PaymentReferenceID = typInvHeader.ID
                    ' On a reversal the payment type follows the header's record type, so
                    ' reversing a service credit note is treated the same as reversing a plain
                    ' one.
                    If typInvHeader.Type_InvCred = _lRecordTypeCreditNote Or typInvHeader.Type_InvCred = _lRecordTypeServiceCreditNote Then
                        .PaymentTypeID = _lCreditNoteTypeID
                    Else
                        .PaymentTypeID = _lInvoiceTypeID
                    End If

                    ' Worked example: ReverseInvoiceUpdate has already negated the total. An
                    ' invoice of 100 whose row closes at 100 therefore opens at 100 and closes at
                    ' 100 + (-100) = 0, which then records this period as the fully paid one.
                    .OpeningBalanceAmount = .ClosingBalanceAmount
                    .ClosingBalanceAmount = .ClosingBalanceAmount + CDbl(typInvHeader.TotalAmount)

                    .IsReversed = YesNoType.Yes
                ElseIf typInvHeader.CreditNotesInvoiceID > 0 Then
                    'Credit note - PaymentReferenceID = Credit Note Id
                    .PaymentReferenceID = typInvHeader.ID
                    .PaymentTypeID = _lCreditNoteTypeID

                    ' Credit note rows carry on from the invoice's balance. With the invoice row
                    ' closing at 100, a credit note total of -30 gives an opening balance of 100
                    ' and a closing balance of 70.
                    .OpeningBalanceAmount = .ClosingBalanceAmount
                    .ClosingBalanceAmount = .ClosingBalanceAmount + CDbl(typInvHeader.TotalAmount)

                    .IsReversed = YesNoType.No
                Else
                    'Invoice - ID = Invoice ID
                    .DocumentReferenceID = typInvHeader.ID
                    ' A forward invoice starts its own document. The document fields point at the
                    ' invoice, the due date comes from clsDocumentAgeing.GetDueDate for the
                    ' customer and invoice date, and the balance runs from 0 to the full total.
                    .DocumentTypeID = _lInvoiceTypeID

                    .DueDate = clsDocumentAgeing.GetDueDate(typInvHeader.CustID, typInvHeader.DateField1, typConnection, 1)
                    .OriginalDate = CDate(typInvHeader.DateField1).Date
                    .OriginalAmount = CDbl(typInvHeader.TotalAmount)
                    .OpeningBalanceAmount = 0
                    .ClosingBalanceAmount = CDbl(typInvHeader.TotalAmount)

                    ' The payment fields are zeroed so the row carries no payment reference.
                    ' GetSQL_Save_InvoiceUpdate compares PaymentReferenceID with
                    ' DocumentReferenceID only on reversals.
                    .PaymentReferenceID = 0
                    .PaymentTypeID = 0
                    .IsReversed = YesNoType.No
                End If
                If bIsReverse = False Then .HideOnStatement = YesNoType.No
                ' A zero closing balance records this period as the one in which the document
                ' became fully paid; any other balance stores 0 there.
                If .ClosingBalanceAmount = 0 Then
                    .GLPeriodID_FullyPaid_Allocated = typGLPeriod.ID
                Else
                    .GLPeriodID_FullyPaid_Allocated = 0
                End If
                .GLPeriodID = typGLPeriod.ID

                ' Cleared so the object describes a new row rather than carrying over the identity
                ' of the row fetched above.
                .ID = 0
                .Notes = ""
                .RecordDate = CDate(typInvHeader.DateField1).Date
                ' The signed header total. It feeds the movement amounts, the debtor current
                ' balance update and the batch total reported after posting.
                .TransactionAmount = CDbl(typInvHeader.TotalAmount)
                .CurrencyID = typInvHeader.CurrencyID

                ' Picks one of four transaction types from two choices: reversal or not, and
                ' credit note (plain or service) or any other record type.
                If bIsReverse Then
                    If typInvHeader.Type_InvCred = _lRecordTypeCreditNote Or typInvHeader.Type_InvCred = _lRecordTypeServiceCreditNote Then
                        .TransactionTypeID = _lRevCreditTransactionTypeID
                    Else
                        .TransactionTypeID = _lRevInvoiceTransactionTypeID
                    End If
                ElseIf typInvHeader.Type_InvCred = _lRecordTypeCreditNote Or typInvHeader.Type_InvCred = _lRecordTypeServiceCreditNote Then
                    .TransactionTypeID = _lCreditNoteTransactionTypeID
                Else
                    .TransactionTypeID = _lInvoiceTransactionTypeID
                End If
            End With
        Catch ex As Exception
            ' Errors are logged and the transaction is returned in whatever state it had reached.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return typTransaction
    End Function

    ''' <summary>
    ''' Collects everything one posting needs into a cls_InvoiceUpdate. InvoiceID is the success
    ''' signal: it is set to lInvoiceID when the main branch starts and reset to 0 on any failed
    ''' check, and callers test it before saving. A header passed in is used as it is, so
    ''' ReverseInvoiceUpdate can supply headers whose amounts it has already negated.
    ''' </summary>
    Public Shared Function GetInvoiceUpdateFromInvoice(ByVal lInvoiceID As Int64, ByVal typConnection As clsConnectionVars, _
                                                       Optional ByVal typInvHeader As cls_FMS_InvoiceHeader = Nothing, Optional ByVal bIsReverse As Boolean = False) As cls_InvoiceUpdate
        'Purpose : GET Invoice Update From Invoice

        Dim typInvUpdate As New cls_InvoiceUpdate

        Try
            ' Loads the shared IDs before the header is compared with any of them.
            SetCommonVariables(typConnection)

            'get invoice header record
            If typInvHeader Is Nothing Then typInvHeader = clsInvoiceHeader.GetFMS_InvoiceHeader(lInvoiceID, typConnection)

            'populate invoice update
            typInvUpdate.InvoiceNo = typInvHeader.InvoiceNo

            ' A currency equal to the company's operating currency is written back to the header
            ' as 0, so home-currency documents carry 0 into the ledger and movements. A header
            ' supplied by the caller is changed as well.
            If typInvHeader.CurrencyID = clsCompanyInfo.GetCompanyInfo(typConnection).OperCurrencyID Then typInvHeader.CurrencyID = 0


            ' Work is done only when the invoice is not yet posted (or this is a reversal) and its
            ' status differs from the INVOICE_STATUS entry found with NumField1 3. Otherwise the
            ' update comes back without InvoiceID being set here, and the batch callers pass it
            ' over.
            If (typInvHeader.InvoiceUpdated = YesNoType.No Or bIsReverse) And typInvHeader.StatusID <> clsParamVar.GetID(typConnection, "INVOICE_STATUS", 3, ReturnTypes.NumField1) Then
                'invoice status not edit and invoice not updated

                With typInvUpdate
                    .InvoiceID = lInvoiceID

                    'check rounded totals
                    If bIsReverse = False Then
                        ' Forward postings need a total that gcmlFunction.RoundNumber leaves
                        ' unchanged. Reversals skip this check, since their totals are the negated
                        ' totals of headers posted earlier.
                        If typInvHeader.TotalAmount <> gcmlFunction.RoundNumber(typInvHeader.TotalAmount) Then
                            typConnection.chlHandler.MLMsg_Handler("clsInvoiceUpdate_19", MsgBoxStyle.Exclamation, typInvHeader.InvoiceNo)
                            .InvoiceID = 0
                            Exit Try
                        End If
                    End If


                    'Doc Type
                    .Type_InvCred = typInvHeader.Type_InvCred

                    'get debtor transaction from invoice
                    .DebtorTransaction = GetDebtorTransactionFromInvoice(typInvHeader, bIsReverse, typConnection)
                    ' A GLPeriodID of 0 is the only failure signal GetDebtorTransactionFromInvoice
                    ' gives.
                    If .DebtorTransaction.GLPeriodID = 0 Then 'error from GetTransaction function
                        .InvoiceID = 0
                        Exit Try
                    End If

                    'debtor movement according to transaction type
                    If typInvHeader.Type_InvCred = _lRecordTypeCreditNote Or typInvHeader.Type_InvCred = _lRecordTypeServiceCreditNote Then
                        ' Credit notes add their amount to the debtor's credit movements, and
                        ' every other record type adds to the invoice movements, for the
                        ' transaction's period and currency. On a reversal the amount passed is
                        ' the negated total.
                        .MonthlyMovement = clsDebtorMonthlyMovement.GetUpdateMonthlyMovementAmount(
                                               .DebtorTransaction.DebtorID,
                                               .DebtorTransaction.GLPeriodID,
                                               CDec(.DebtorTransaction.TransactionAmount),
                                               eDebtorUpdateMovementTypes.Credits,
                                               typConnection,
                                               .DebtorTransaction.CurrencyID)
                        .YearlyMovement = clsDebtorYearlyMovement.GetUpdateYearlyMovementAmount(
                                              .DebtorTransaction.DebtorID,
                                              .DebtorTransaction.GLPeriodID,
                                              CDec(.DebtorTransaction.TransactionAmount),
                                              eDebtorUpdateMovementTypes.Credits,
                                              typConnection,
                                              .DebtorTransaction.CurrencyID)
                    Else
                        .MonthlyMovement = clsDebtorMonthlyMovement.GetUpdateMonthlyMovementAmount(
                                               .DebtorTransaction.DebtorID,
                                               .DebtorTransaction.GLPeriodID,
                                               CDec(.DebtorTransaction.TransactionAmount),
                                               eDebtorUpdateMovementTypes.Invoices,
                                               typConnection,
                                               .DebtorTransaction.CurrencyID)

                        .YearlyMovement = clsDebtorYearlyMovement.GetUpdateYearlyMovementAmount(
                                              .DebtorTransaction.DebtorID,
                                              .DebtorTransaction.GLPeriodID,
                                              CDec(.DebtorTransaction.TransactionAmount),
                                              eDebtorUpdateMovementTypes.Invoices,
                                              typConnection,
                                              .DebtorTransaction.CurrencyID)
                    End If

                    ' Only sales-order invoices fill daily sales. Example: a SubTotal of 90 and
                    ' TotalExtras of 10 put 100 into MTDSales and YTDSales, while TotalInvoices
                    ' takes the full TotalAmount, tax included, and TotalGST takes TotalTax.
                    If typInvHeader.NumField10 = CType(clsDebtorBAS_Variables.lInvoiceTypeID_SalesOrder, Int64) Then
                        'Daily Sales
                        .MonthlyMovement.MTDSales = CDbl(typInvHeader.SubTotal + typInvHeader.TotalExtras)
                        .YearlyMovement.YTDSales = CDbl(typInvHeader.SubTotal + typInvHeader.TotalExtras)
                        .DailySales.SalesDate = CDate(typInvHeader.DateField1).Date
                        .DailySales.GLPeriodID = .DebtorTransaction.GLPeriodID
                        .DailySales.TotalInvoices = CDbl(typInvHeader.TotalAmount)
                        .DailySales.TotalGST = CDbl(typInvHeader.TotalTax)
                        .DailySales.TotalExcise = typInvHeader.NumField4
                    End If

                    .UpdateConsignmentCosts = False
                    ' The consignment cost flag is raised only for forward postings of consignment
                    ' invoices that are not credit notes of either kind.
                    If typInvHeader.NumField10 = CType(clsDebtorBAS_Variables.lInvoiceTypeID_Consignment, Int64) _
                    And Not typInvHeader.Type_InvCred = _lRecordTypeCreditNote _
                    And Not typInvHeader.Type_InvCred = _lRecordTypeServiceCreditNote _
                    And bIsReverse = False Then
                        .UpdateConsignmentCosts = True
                    End If

                    'get tax details according to amount
                    If clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.ThaiTax, typConnection) Then
                        'Thai Tax
                        ReDim .BAS_Detail(-1)

                        'Get Thai Tax only if TotalAmount not zero
                        If typInvHeader.TotalAmount <> 0 Then
                            'Invoice - calculate Thai Tax
                            If typInvHeader.Type_InvCred <> _lRecordTypeServiceInvoice _
                            And typInvHeader.Type_InvCred <> _lRecordTypeServiceCreditNote Then

                                ' Only plain invoices and credit notes get Thai tax lines; service
                                ' record types and zero totals end with an empty array. A credit
                                ' note is passed the credit note document type, and every other
                                ' record type is passed the invoice type.
                                If typInvHeader.Type_InvCred = _lRecordTypeCreditNote Then
                                    .ThaiTax_Detail = clsThaiTax_Detail.GetTaxDetailFromInvoice(_typBASVars, _lCreditNoteTypeID, typInvHeader, bIsReverse, typConnection)
                                Else
                                    .ThaiTax_Detail = clsThaiTax_Detail.GetTaxDetailFromInvoice(_typBASVars, _lInvoiceTypeID, typInvHeader, bIsReverse, typConnection)
                                End If
                            End If

                            ' A Nothing result becomes an empty array. GetSQL_Save_InvoiceUpdate
                            ' needs this because it loops over the Length of both tax arrays with
                            ' no Nothing check.
                            If .ThaiTax_Detail Is Nothing Then ReDim .ThaiTax_Detail(-1)
                        Else
                            ReDim .ThaiTax_Detail(-1)
                        End If
                    Else
                        'BAS
                        ReDim .ThaiTax_Detail(-1)

                        'Get BAS only if TotalAmount not zero
                        If typInvHeader.TotalAmount <> 0 Then
                            'Credit Note - calculate BAS
                            If typInvHeader.Type_InvCred = _lRecordTypeCreditNote Or typInvHeader.Type_InvCred = _lRecordTypeServiceCreditNote Then

                                ' Plain and service credit note record types both take the
                                ' credit-note BAS call.
                                .BAS_Detail = clsBAS.GetBASDetailFromInvoice(_typBASVars, _
                                                                              CType(clsDebtorBAS_Variables.lBASDocTypeID_CreditNote, Int64), typInvHeader, _
                                                                              True, False, typConnection, bIsReverse)

                            Else
                                'Invoice - Calculate BAS
                                .BAS_Detail = clsBAS.GetBASDetailFromInvoice(_typBASVars, _
                                                                              CType(clsDebtorBAS_Variables.lBASDocTypeID_Invoice, Int64), typInvHeader, _
                                                                              False, False, typConnection, bIsReverse)
                            End If

                            'If BAS function fails - .InvoiceID = 0
                            If .BAS_Detail Is Nothing Then
                                ' Unlike the Thai path, a Nothing result from the BAS builder
                                ' counts as failure. The array is still emptied before the update
                                ' is marked invalid.
                                ReDim .BAS_Detail(-1)
                                .InvoiceID = 0
                                Exit Try
                            End If
                        Else
                            ' A zero total produces no BAS lines, so no tax SQL is written for it.
                            ReDim .BAS_Detail(-1)
                        End If
                    End If
                End With
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

        Return typInvUpdate
    End Function

    ''' <summary>
    ''' Builds one SQL script for a prepared cls_InvoiceUpdate without running it. Each builder's
    ''' output is checked for its empty or error form, and any failure makes the method return an
    ''' empty string, because strSQL is assigned only after every step has passed. The script writes
    ''' the ledger rows first, then the movements, the invoice flag, the debtor balance, daily sales
    ''' and the reversal update, and finally the tax lines.
    ''' </summary>
    Public Shared Function GetSQL_Save_InvoiceUpdate(ByVal typInvoiceUpdate As cls_InvoiceUpdate, _
                                                     ByVal typConnection As clsConnectionVars, Optional ByVal bIsReverse As Boolean = False) As String
        ' Purpose : This Function returns the sql to save debtor updates for invoice
        '           It does NOT execute or bracket the sql in a transaction
        Dim strSQL As String = ""

        Try
            Dim strTempSQL As String = ""
            Dim strTotalSQL As String = ""
            Dim lGLPeriodID As Int64
            Dim enuUpdated As YesNoType = YesNoType.Yes

            If _typClientPrefConsInv Is Nothing Then
                _typClientPrefConsInv = New clsDefaultValueVar(typConnection, "CONSIGNMENT_INVOICING")
            End If

            ' A reversal writes No to the invoice's updated flag, so GetInvoiceUpdateFromInvoice
            ' will accept the invoice for posting again.
            If bIsReverse Then enuUpdated = YesNoType.No

            With typInvoiceUpdate
                ' The new transaction's period is stored against the invoice together with the
                ' updated flag.
                lGLPeriodID = .DebtorTransaction.GLPeriodID

                'update all other transaction (allocated payments etc from current to opening balance)
                strTempSQL = clsDebtorTransaction.GetSQL_UpdateForwardTransactions(typInvoiceUpdate.DebtorTransaction, typConnection)
                ' The forward-transaction builder reports failure as "-1" and the fully paid
                ' builder as an empty string. The other builders are tested after two vbNewLine
                ' are appended, so a blank result shows up as exactly vbNewLine & vbNewLine.
                If strTempSQL = "-1" Then Exit Try
                strTotalSQL &= strTempSQL

                strTempSQL = clsDebtorTransaction.GetSQL_Insert_DebtorTransaction(.DebtorTransaction, typConnection, "", "") & vbNewLine & vbNewLine
                If strTempSQL = vbNewLine & vbNewLine Then Exit Try
                strTotalSQL &= strTempSQL

                'update GLPeriodID_FullyPaid from zero to current period if closing balance = 0
                strTempSQL = clsDebtorTransaction.GetSQL_UpdateDebtorTxn_GLPeriodID_FullyPaid(.DebtorTransaction.DocumentTypeID, .DebtorTransaction.DocumentReferenceID, True, typConnection)
                If strTempSQL = "" Then Exit Try
                strTotalSQL &= strTempSQL

                'update Movements totals
                strTempSQL = clsDebtorMonthlyMovement.GetSQL_Save_MonthlyMovement(.MonthlyMovement, typConnection) & vbNewLine & vbNewLine
                If strTempSQL = vbNewLine & vbNewLine Then Exit Try
                strTotalSQL &= strTempSQL

                strTempSQL = clsDebtorYearlyMovement.GetSQL_Save_YearlyMovement(.YearlyMovement, True, typConnection) & vbNewLine & vbNewLine
                If strTempSQL = vbNewLine & vbNewLine Then Exit Try
                strTotalSQL &= strTempSQL

                'update Invoice Updated Flag
                strTempSQL = clsInvoiceHeader.GetSQL_UpdateInvoiceUpdatedFlag(typInvoiceUpdate.InvoiceID, enuUpdated, lGLPeriodID, typConnection) & vbNewLine & vbNewLine
                If strTempSQL = vbNewLine & vbNewLine Then Exit Try
                strTotalSQL &= strTempSQL

                'update Debtor Current Balance
                strTempSQL = clsDebtor.GetSQL_Update_DebtorCurrentBalance(.DebtorTransaction.DebtorID, .DebtorTransaction.TransactionAmount, typConnection) & vbNewLine & vbNewLine
                ' The balance update receives the signed TransactionAmount, so on a reversal it
                ' gets the negated total.
                If strTempSQL = vbNewLine & vbNewLine Then Exit Try
                strTotalSQL &= strTempSQL

                ' Tax statements are gathered apart from the rest and appended at the very end,
                ' after daily sales and the reversal update.
                strTempSQL = ""
                ' For each BAS line, the GST amount is added to the invoice's reported tax and the
                ' BAS detail is inserted. An empty array adds nothing.
                For lCount As Integer = 0 To .BAS_Detail.Length - 1
                    'Add tax amount to InvoiceLines
                    strTempSQL &= clsInvoice.GetSQL_AddTaxReportedAmount(.InvoiceID, CDec(.BAS_Detail(lCount).GSTAmount), typConnection) & vbNewLine & vbNewLine
                    'save FMS BAS Detail
                    strTempSQL &= clsBASDetail.GetSQL_Insert_FMS_BAS_Detail(.BAS_Detail(lCount), typConnection) & vbNewLine & vbNewLine
                Next lCount

                For lCount As Integer = 0 To .ThaiTax_Detail.Length - 1
                    'Add tax amount to InvoiceLines
                    strTempSQL &= clsInvoice.GetSQL_AddTaxReportedAmount(.InvoiceID, CDec(.ThaiTax_Detail(lCount).TaxAmount), typConnection) & vbNewLine & vbNewLine

                    ' Reversed or replaced Thai tax details get reverse SQL. Every other detail is
                    ' inserted, and a Replacement whose _OrigUpdated is False also gets a
                    ' GetSQL_Insert_Replaced statement for the detail named by ReplDetailID.
                    If .ThaiTax_Detail(lCount).Status = eThaiTaxStatus.Reversed _
                    Or .ThaiTax_Detail(lCount).Status = eThaiTaxStatus.Replaced Then
                        'save Thai Tax Detail
                        strTempSQL &= clsThaiTax_Detail.GetSQL_Reverse_ThaiTax_Detail(.ThaiTax_Detail(lCount), typConnection) & vbNewLine & vbNewLine
                    Else
                        'save Thai Tax Detail
                        strTempSQL &= clsThaiTax_Detail.GetSQL_Insert_ThaiTax_Detail(.ThaiTax_Detail(lCount), typConnection) & vbNewLine & vbNewLine
                        If .ThaiTax_Detail(lCount).Status = eThaiTaxStatus.Replacement Then
                            If Not .ThaiTax_Detail(lCount)._OrigUpdated Then
                                'replace original
                                strTempSQL &= clsThaiTax_Detail.GetSQL_Insert_Replaced(.ThaiTax_Detail(lCount).ReplDetailID, typConnection) & vbNewLine & vbNewLine
                            End If
                        End If
                    End If
                Next lCount

                ' A daily sales row is saved only when TotalInvoices is non-zero, which only
                ' sales-order headers with a non-zero total set.
                If .DailySales.TotalInvoices <> 0 Then
                    strTotalSQL &= clsDailySales.GetSQL_SaveDailySales(.DailySales, typConnection)
                End If

                _bUpdateConsignmentCosts = (clsParamVar.GetEnum(typConnection, "YESNO", _typClientPrefConsInv.GetValue_DefaultValue("CALC_CONSIGNMENT_COSTS"), ReturnTypes.NumField1) = YesNoType.Yes)

                ' On a reversal the original ledger rows are marked IsReversed, and also hidden
                ' when the rebuilt transaction was flagged HideOnStatement. Enum values are
                ' concatenated as their numbers.
                If bIsReverse Then
                    'reverse original transaction
                    strTotalSQL &= " UPDATE FMS_DebtorTransaction SET IsReversed = " & YesNoType.Yes
                    If .DebtorTransaction.HideOnStatement = YesNoType.Yes Then
                        strTotalSQL &= ", HideOnStatement = " & YesNoType.Yes
                    End If
                    ' A plain invoice reversal was fetched by the invoice's own ID, so its payment
                    ' and document references are both that ID and rows are matched by document. A
                    ' credit note reversal has the original invoice as its document but the credit
                    ' note as its payment reference, so rows are matched by payment type and
                    ' reference.
                    If .DebtorTransaction.PaymentReferenceID <> .DebtorTransaction.DocumentReferenceID Then
                        strTotalSQL &= " WHERE PaymentTypeID = " & .DebtorTransaction.PaymentTypeID
                        strTotalSQL &= " AND PaymentReferenceID = " & .DebtorTransaction.PaymentReferenceID & vbNewLine
                    Else
                        strTotalSQL &= " WHERE DocumentTypeID = " & .DebtorTransaction.DocumentTypeID
                        strTotalSQL &= " AND DocumentReferenceID = " & .DebtorTransaction.DocumentReferenceID & vbNewLine
                    End If
                End If

                ' The tax statements are appended last, after the reversal update.
                strTotalSQL &= strTempSQL

                strSQL = strTotalSQL
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Fills the shared IDs only while _lInvoiceTypeID is still 0, so the lookups run once per
    ''' process; if that first lookup itself returns 0, every call repeats them. Each ID is found by
    ''' its parameter group and NumField1 value, sorted by ID. _typBASVars has its own Nothing test
    ''' and is created only once.
    ''' </summary>
    Public Shared Sub SetCommonVariables(ByVal typConnection As clsConnectionVars)
        'Purpose : Set all common transaction variables

        Try
            If _lInvoiceTypeID = 0 Then
                'DocRef TypeID
                _lInvoiceTypeID = typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE", ManageParameters.SearchParam_Types.NumField1, CStr(1), ManageParameters.SearchParam_SortByTypes.ID)
                _lCreditNoteTypeID = typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE", ManageParameters.SearchParam_Types.NumField1, CStr(4), ManageParameters.SearchParam_SortByTypes.ID)

                'Transaction TypeID
                _lInvoiceTransactionTypeID = typConnection.prmParameters.GetParamID("DEBTOR_TXN_RECORD_TYPE", ManageParameters.SearchParam_Types.NumField1, CStr(1), ManageParameters.SearchParam_SortByTypes.ID)
                _lCreditNoteTransactionTypeID = typConnection.prmParameters.GetParamID("DEBTOR_TXN_RECORD_TYPE", ManageParameters.SearchParam_Types.NumField1, CStr(4), ManageParameters.SearchParam_SortByTypes.ID)

                'INVOICE_RECORD_TYPE
                _lRecordTypeInvoice = typConnection.prmParameters.GetParamID("INVOICE_RECORD_TYPE", ManageParameters.SearchParam_Types.NumField1, CStr(1), ManageParameters.SearchParam_SortByTypes.ID)
                _lRecordTypeCreditNote = typConnection.prmParameters.GetParamID("INVOICE_RECORD_TYPE", ManageParameters.SearchParam_Types.NumField1, CStr(2), ManageParameters.SearchParam_SortByTypes.ID)
                _lRecordTypeServiceInvoice = typConnection.prmParameters.GetParamID("INVOICE_RECORD_TYPE", ManageParameters.SearchParam_Types.NumField1, CStr(4), ManageParameters.SearchParam_SortByTypes.ID)
                _lRecordTypeServiceCreditNote = typConnection.prmParameters.GetParamID("INVOICE_RECORD_TYPE", ManageParameters.SearchParam_Types.NumField1, CStr(5), ManageParameters.SearchParam_SortByTypes.ID)

                'Reversed txn
                _lRevCreditTransactionTypeID = typConnection.prmParameters.GetParamID("DEBTOR_TXN_RECORD_TYPE", ManageParameters.SearchParam_Types.NumField1, CStr(10), ManageParameters.SearchParam_SortByTypes.ID)
                _lRevInvoiceTransactionTypeID = typConnection.prmParameters.GetParamID("DEBTOR_TXN_RECORD_TYPE", ManageParameters.SearchParam_Types.NumField1, CStr(9), ManageParameters.SearchParam_SortByTypes.ID)
            End If

            If _typBASVars Is Nothing Then
                _typBASVars = New clsDebtorBAS_Variables(typConnection)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Saves one prepared update and, unless bFromSyncProcess is set, allocates deposits to the
    ''' invoice and writes an audit entry. Returns True only when every step succeeded.
    ''' </summary>
    Public Shared Function InvoiceUpdate(ByVal typInvUpdate As cls_InvoiceUpdate, ByVal bInTransaction As Boolean, _
                                         ByVal typConnection As clsConnectionVars, Optional ByVal bFromSyncProcess As Boolean = False) As Boolean
        'Purpose - Invoice Update

        Dim blnSuccess As Boolean = False

        Try
            Dim strSQL As String

            ' Returns False for Nothing or for an update whose InvoiceID is below 1, so a rejected
            ' GetInvoiceUpdateFromInvoice result is never saved.
            If typInvUpdate Is Nothing OrElse typInvUpdate.InvoiceID < 1 Then Exit Try

            strSQL = GetSQL_Save_InvoiceUpdate(typInvUpdate, typConnection)

            ' When bInTransaction is True the caller has already begun the transaction and owns
            ' it. This method then neither begins, commits nor rolls back.
            If bInTransaction = False Then
                blnSuccess = typConnection.dbcConnector.BeginTransaction()
            Else
                blnSuccess = True
            End If

            If blnSuccess Then
                blnSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If

            ' Sync processing skips deposit allocation and the audit log and runs only the posting
            ' SQL.
            If Not bFromSyncProcess Then
                If blnSuccess Then
                    blnSuccess = AllocateDepositsToInvoice(typInvUpdate, typConnection)
                End If

                If blnSuccess Then
                    If blnSuccess Then
                        Call clsAuditLog.AuditLog(EnumAuditLog_SourceName.Invoice_Update, EnumAuditLog_Action.Edit, CStr(typInvUpdate.InvoiceID), "Invoice No : " & typInvUpdate.InvoiceNo, typConnection)
                    End If
                End If
            End If

            ' When this method owns the transaction it commits on success. On any failure,
            ' including a failed deposit allocation, it rolls back the posting SQL as well and
            ' reports the connector's error.
            If bInTransaction = False Then
                If blnSuccess Then
                    blnSuccess = typConnection.dbcConnector.CommitTransaction()
                End If

                If Not blnSuccess Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return blnSuccess
    End Function

    ''' <summary>
    ''' Moves deposits received against the invoice onto it. It finds receipts whose
    ''' ProFormaInvoiceID is this invoice, whose status is the CASH_RECEIPT_STATUS entry for
    ''' NumField1 0, and whose latest ledger row still has a non-zero closing balance. For each one
    ''' it writes a zero-total distributed receipt with two opposing lines, then runs
    ''' dbo.UpdateDebtorDocumentBalance. Returns True when there is nothing to allocate.
    ''' </summary>
    Public Shared Function AllocateDepositsToInvoice(ByVal typInvUpdate As cls_InvoiceUpdate, ByVal typConnection As clsConnectionVars) As Boolean

        Dim blnSuccess As Boolean
        Try
            Dim typCashReceiptsHeader As cls_FMS_CashReceiptsHeader
            Dim strSQL As String = ""
            Dim dtSet As DataSet
            Dim tblLines As DataTable
            Dim lReceiptTxnType As Int64 = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", 5, ReturnTypes.NumField1)
            Dim lInvoiceTxnType As Int64 = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", 1, ReturnTypes.NumField1)

            'get list of deposits distributed to invoice
            strSQL = "SELECT * FROM ("
            strSQL &= "    SELECT FMS_CashReceiptsHeader.ID, FMS_CashReceiptsHeader.ReceiptDate, FMS_CashReceiptsHeader.GLPeriodID, FMS_CashReceiptsHeader.BankAccountID "
            strSQL &= "    , FMS_CashReceiptsHeader.CustomerID, FMS_CashReceiptsHeader.TotalAmount "
            ' The subquery takes each receipt's latest ledger row, ordered by RecordDate then ID,
            ' both descending, as its remaining balance.
            strSQL &= "    , (SELECT TOP 1 ClosingBalanceAmount FROM FMS_DebtorTransaction "
            strSQL &= "        WHERE DocumentTypeID = " & lReceiptTxnType & " AND DocumentReferenceID = FMS_CashReceiptsHeader.ID ORDER BY RecordDate DESC, ID DESC) AS ClosingBalance "
            strSQL &= "    FROM FMS_CashReceiptsHeader "
            strSQL &= "    WHERE ProFormaInvoiceID = " & typInvUpdate.InvoiceID
            strSQL &= "    AND FMS_CashReceiptsHeader.StatusID = " & clsParamVar.GetID(typConnection, "CASH_RECEIPT_STATUS", 0, ReturnTypes.NumField1)
            strSQL &= " ) AS Lines WHERE ClosingBalance <> 0 "

            dtSet = typConnection.dbcConnector.GetDataSet(strSQL)

            ' Of the three dataset states, Error returns False because blnSuccess still holds its
            ' default value, and an empty result returns True at once.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtSet)
                Case DBConnector.TrueFalseErrorType.Error
                    'error getting dataset - or no dataset exists
                    Exit Try
                Case DBConnector.TrueFalseErrorType.False
                    'Get exisitng allocated lines
                    tblLines = dtSet.Tables(0)
                Case DBConnector.TrueFalseErrorType.True
                    'no deposits distributed to invoice
                    blnSuccess = True
                    Exit Try
            End Select

            For Each lRow As DataRow In tblLines.Rows
                typCashReceiptsHeader = New cls_FMS_CashReceiptsHeader
                typCashReceiptsHeader.BankAccountID = CLng(lRow("BankAccountID"))
                ' The receipt total is zero because its two lines cancel each other out.
                typCashReceiptsHeader.TotalAmount = 0
                typCashReceiptsHeader.PaymentReference = typInvUpdate.InvoiceNo
                typCashReceiptsHeader.CustomerID = CLng(lRow("CustomerID"))
                typCashReceiptsHeader.GLPeriodID = typInvUpdate.DebtorTransaction.GLPeriodID
                typCashReceiptsHeader.PaymentMethodID = clsParamVar.GetID(typConnection, "PAYMENT_TYPE", 0, ReturnTypes.NumField1)
                typCashReceiptsHeader.ReceiptDate = typInvUpdate.DebtorTransaction.RecordDate
                typCashReceiptsHeader.StatusID = clsParamVar.GetID(typConnection, "CASH_RECEIPT_STATUS", 0, ReturnTypes.NumField1)   'Unposted
                typCashReceiptsHeader.IsDistributed = YesNoType.Yes

                ' ReDim with an upper bound of 1 gives two elements: index 0 for the deposit and
                ' index 1 for the invoice.
                ReDim typCashReceiptsHeader.Details(1)

                typCashReceiptsHeader.Details(0) = New cls_FMS_CashReceiptsLines
                With typCashReceiptsHeader.Details(0)
                    .DocRefID = CType(lRow("ID"), Long)
                    .DocRefTypeID = lReceiptTxnType
                    ' Example: a deposit closing at -50 gives AmountPaid -50 and opening -50. The
                    ' closing balance is then -50 - (-50) minus the discount, withholding and
                    ' adjustment fields, which this code never sets, so it is 0 when those are
                    ' zero.
                    .AmountPaid = CType(lRow("ClosingBalance"), Decimal)
                    ._OriginalAmount = CType(lRow("TotalAmount"), Decimal)
                    ._OpeningBalance = CType(.AmountPaid, Decimal)
                    ._ClosingBalance = CType(._OpeningBalance - .AmountPaid - .DiscountAllowed - .WithholdingTaxAmount - .Adjustments, Decimal)
                    ._OriginalDate = CType(lRow("ReceiptDate"), Date)
                    ._DueDate = typCashReceiptsHeader.ReceiptDate
                    ._DebtorID = typCashReceiptsHeader.CustomerID
                End With

                'Updated account
                typCashReceiptsHeader.Details(1) = New cls_FMS_CashReceiptsLines
                With typCashReceiptsHeader.Details(1)
                    .DocRefID = typInvUpdate.InvoiceID
                    .DocRefTypeID = lInvoiceTxnType
                    ' The invoice line mirrors the deposit line. With the deposit at -50 it pays
                    ' 50; an invoice row closing at 200 then opens at 200 and closes at 150 when
                    ' the other three fields are zero.
                    .AmountPaid = typCashReceiptsHeader.Details(0).AmountPaid * -1
                    ._OriginalAmount = CDec(typInvUpdate.DebtorTransaction.OriginalAmount)
                    ._OriginalDate = CType(typInvUpdate.DebtorTransaction.OriginalDate, Date)
                    ._OpeningBalance = CDec(typInvUpdate.DebtorTransaction.ClosingBalanceAmount)
                    ._ClosingBalance = CType(._OpeningBalance - .AmountPaid - .DiscountAllowed - .WithholdingTaxAmount - .Adjustments, Decimal)
                    ._DueDate = typCashReceiptsHeader.ReceiptDate
                    ._DebtorID = typCashReceiptsHeader.CustomerID
                End With

                ' Each receipt is inserted as distributed in the invoice's period and run at once.
                ' The first failure stops the loop and returns False.
                strSQL = clsCashReceipt.GetSQL_InsertCashReceipt(typCashReceiptsHeader, True, typCashReceiptsHeader.GLPeriodID, typConnection)

                If Not typConnection.dbcConnector.ExecTransaction(strSQL) Then
                    blnSuccess = False
                    Exit Try
                End If
            Next

            'update document balance fields
            strSQL = "EXEC dbo.UpdateDebtorDocumentBalance " & typInvUpdate.DebtorTransaction.DocumentTypeID & ", " & typInvUpdate.DebtorTransaction.DocumentReferenceID
            ' The procedure receives the transaction's document type and reference, which for a
            ' credit note are those of the original invoice.
            If Not typConnection.dbcConnector.ExecTransaction(strSQL) Then
                blnSuccess = False
                Exit Try
            End If

            blnSuccess = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
            blnSuccess = False
        End Try

        Return blnSuccess
    End Function

    ''' <summary>
    ''' Posts every invoice named in the table's ID column, in row order, skipping locked invoices
    ''' and reporting them afterwards. It stops at the first failed posting and returns False
    ''' without the summary message. Invoices already posted stay committed unless bInTransaction
    ''' leaves the transaction to the caller.
    ''' </summary>
    Public Shared Function GenerateInvoiceUpdate(ByVal dtlTable As System.Data.DataTable, _
                                                 ByVal prgProgress As System.Windows.Forms.ProgressBar, _
                                                 ByVal lblProgress As System.Windows.Forms.Label, _
                                                 ByVal typConnection As clsConnectionVars, _
                                                 Optional ByVal bInTransaction As Boolean = False) As Boolean

        Dim bSuccess As Boolean = False

        Try
            If IsNothing(dtlTable) Then Exit Try

            Dim lCount As Integer
            Dim typInvUpdate As cls_InvoiceUpdate
            Dim lCounter As Integer = 0
            Dim dblValue As Decimal = 0
            Dim lLockType As Int64

            Dim strMsg As String = ""

            Dim strNameMsg As String = ""

            Dim lRecordLockType As Int64
            Dim lInvoiceTypeID As Int64

            lLockType = typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", SearchParam_Types.NumField1, CStr(38), SearchParam_SortByTypes.ID)
            lRecordLockType = typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", SearchParam_Types.NumField1, CStr(39), SearchParam_SortByTypes.ID)
            ' This is the same lookup that fills _lRecordTypeCreditNote. Updates of that record
            ' type are checked against the second lock type, and all others against the first.
            lInvoiceTypeID = typConnection.prmParameters.GetParamID("INVOICE_RECORD_TYPE", SearchParam_Types.NumField1, CStr(2), SearchParam_SortByTypes.ID)

            SetCommonVariables(typConnection)

            ' The BAS variables are validated once; if they fail, the method returns False before
            ' the progress bar is touched.
            If clsBAS.ValidateBASVariables(_typBASVars, typConnection) = False Then Exit Function

            'set up progressbar
            prgProgress.Value = 0
            prgProgress.Maximum = dtlTable.Rows.Count
            prgProgress.Visible = True
            lblProgress.Visible = True
            lblProgress.Text = "0 / " & dtlTable.Rows.Count

            For lCount = 0 To dtlTable.Rows.Count - 1
                Dim lLockTypeID As Int64

                ' Invoices that GetInvoiceUpdateFromInvoice rejects or skips are passed over
                ' without a message but still move the progress bar on.
                typInvUpdate = GetInvoiceUpdateFromInvoice(CLng(dtlTable.Rows(lCount)("ID")), typConnection)

                If typInvUpdate.InvoiceID > 0 Then
                    If typInvUpdate.Type_InvCred = lInvoiceTypeID Then
                        lLockTypeID = lRecordLockType
                    Else
                        lLockTypeID = lLockType
                    End If

                    Dim objLock As cls_RecordLock = clsRecordLock.Populate(lLockTypeID, typInvUpdate.InvoiceID, typConnection)
                    ' A locked invoice is added as a tab-indented line naming the lock holder, and
                    ' all of them are shown together once the loop ends.
                    If clsRecordLock.CheckLock(objLock, False, typConnection, strNameMsg) Then
                        strMsg &= vbTab & typInvUpdate.InvoiceNo & " locked by " & strNameMsg & vbNewLine
                    Else
                        bSuccess = InvoiceUpdate(typInvUpdate, bInTransaction, typConnection)

                        If bSuccess = False Then
                            Exit Try
                        End If

                        lCounter += 1
                        ' Counts posted invoices and sums their signed transaction amounts for the
                        ' closing message.
                        dblValue += typInvUpdate.DebtorTransaction.TransactionAmount
                    End If
                End If

                prgProgress.Increment(1)
                lblProgress.Text = CStr(lCount + 1) & " / " & CStr(dtlTable.Rows.Count)

                ' Lets the form repaint the progress bar and label between invoices.
                Application.DoEvents()
            Next

            prgProgress.Value = prgProgress.Maximum

            If strMsg <> "" Then
                ' Drops the final vbNewLine, which is two characters, before the list is shown.
                strMsg = strMsg.Substring(0, strMsg.Length - 2)
                typConnection.chlHandler.MLMsg_Handler("stdRecordsLocked", vbOKOnly, strMsg)
            End If

            ' Reports the number of invoices posted and their total, formatted as currency.
            typConnection.chlHandler.MLMsg_Handler("clsInvoiceUpdate_18", MsgBoxStyle.Information, lCounter, typConnection.mlpProcessor.FormatNumber(dblValue, "Currency"))

            bSuccess = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        GenerateInvoiceUpdate = bSuccess
    End Function

    ''' <summary>
    ''' Works the same way as the table overload, but takes invoice IDs from a list and checks every
    ''' invoice against a single lock type. It keeps its own counter for the progress label.
    ''' </summary>
    Public Shared Function GenerateInvoiceUpdate(ByVal lstInvoiceIDs As List(Of Long), _
                                           ByVal prgProgress As System.Windows.Forms.ProgressBar, _
                                           ByVal lblProgress As System.Windows.Forms.Label, _
                                           ByVal typConnection As clsConnectionVars, _
                                            Optional ByVal bInTransaction As Boolean = False) As Boolean

        Dim bSuccess As Boolean = False

        Try
            ' An empty list returns False with no message.
            If lstInvoiceIDs.Count = 0 Then Exit Try

            Dim lCount As Integer
            Dim typInvUpdate As cls_InvoiceUpdate
            Dim lCounter As Integer = 0
            Dim dblValue As Decimal = 0
            Dim lLockType As Int64

            Dim strMsg As String = ""

            Dim strNameMsg As String = ""

            lLockType = typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", SearchParam_Types.NumField1, CStr(38), SearchParam_SortByTypes.ID)

            SetCommonVariables(typConnection)

            If clsBAS.ValidateBASVariables(_typBASVars, typConnection) = False Then Exit Function

            'set up progressbar
            prgProgress.Value = 0
            prgProgress.Maximum = lstInvoiceIDs.Count
            prgProgress.Visible = True
            lblProgress.Visible = True
            lblProgress.Text = "0 / " & lstInvoiceIDs.Count

            For Each lInvoiceID As Long In lstInvoiceIDs
                typInvUpdate = GetInvoiceUpdateFromInvoice(lInvoiceID, typConnection)

                If typInvUpdate.InvoiceID > 0 Then
                    Dim objLock As cls_RecordLock = clsRecordLock.Populate(lLockType, typInvUpdate.InvoiceID, typConnection)
                    If clsRecordLock.CheckLock(objLock, False, typConnection, strNameMsg) Then
                        strMsg &= vbTab & typInvUpdate.InvoiceNo & " locked by " & strNameMsg & vbNewLine
                    Else
                        bSuccess = InvoiceUpdate(typInvUpdate, bInTransaction, typConnection)

                        If bSuccess = False Then
                            Exit Try
                        End If

                        lCounter += 1
                        dblValue += typInvUpdate.DebtorTransaction.TransactionAmount
                    End If
                End If

                prgProgress.Increment(1)
                lblProgress.Text = CStr(lCount + 1) & " / " & CStr(lstInvoiceIDs.Count)
                lCount += 1

                Application.DoEvents()
            Next

            prgProgress.Value = prgProgress.Maximum

            If strMsg <> "" Then
                strMsg = strMsg.Substring(0, strMsg.Length - 2)
                typConnection.chlHandler.MLMsg_Handler("stdRecordsLocked", vbOKOnly, strMsg)
            End If

            typConnection.chlHandler.MLMsg_Handler("clsInvoiceUpdate_18", MsgBoxStyle.Information, lCounter, typConnection.mlpProcessor.FormatNumber(dblValue, "Currency"))

            bSuccess = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Runs in two phases. First every invoice is validated and its header negated, with no
    ''' database writes; then all reversals run in one transaction. A single failing invoice
    ''' therefore stops the whole batch, and with bWithinTxn False any reversals already run are
    ''' rolled back.
    ''' </summary>
    Public Shared Function ReverseInvoiceUpdate(ByVal lstInvoiceIDs As List(Of Long), _
                                                ByVal typConnection As clsConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean
        'Purpose - Reverse the Debtor Transaction created by the Invoice Update

        Dim bSuccess As Boolean = False
        Dim bTxnStarted As Boolean = False

        Try
            Dim typInvoiceHeader As cls_FMS_InvoiceHeader
            Dim lstInvoices As New List(Of cls_FMS_InvoiceHeader)
            Dim strSQL As String = ""
            Dim dtSet As DataSet
            Dim lstGLPeriods As New List(Of Long)

            SetCommonVariables(typConnection)

            'check all invoices and get invoice headers
            For lCount As Integer = 0 To lstInvoiceIDs.Count - 1
                typInvoiceHeader = clsInvoiceHeader.GetFMS_InvoiceHeader(lstInvoiceIDs(lCount), typConnection)

                ' Each invoice must have the INVOICE_STATUS entry for NumField1 1; the first one
                ' that does not stops the batch before any transaction begins.
                If typInvoiceHeader.StatusID <> clsParamVar.GetID(typConnection, "INVOICE_STATUS", 1, ReturnTypes.NumField1) Then
                    typConnection.chlHandler.MLMsg_Handler("clsInvoiceUpdate_15", MsgBoxStyle.Exclamation, typInvoiceHeader.InvoiceNo)
                    bSuccess = False
                    Exit Try
                End If

                'Check that the debtor transaction for this invoice has not already been allocated
                If typInvoiceHeader.CreditNotesInvoiceID = 0 Then
                    'invoice
                    strSQL = "SELECT TOP 1 ClosingBalanceAmount FROM FMS_DebtorTransaction WHERE DocumentReferenceID = " & typInvoiceHeader.ID
                    strSQL &= " AND DocumentTypeID = " & _lInvoiceTypeID
                    strSQL &= " ORDER BY RecordDate DESC, ID DESC"

                    ' Only plain invoices are checked here: their latest ledger row must still
                    ' close at the invoice total. Example: a total of 100 with a 40 payment
                    ' allocated leaves 60, so message clsInvoiceUpdate_16 shows 60 and 100 and the
                    ' batch stops.
                    dtSet = typConnection.dbcConnector.GetDataSet(strSQL)

                    Select Case typConnection.dbcConnector.DatasetIsEmpty(dtSet)
                        Case TrueFalseErrorType.Error
                            'error getting dataset - or not records exist
                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
                        Case TrueFalseErrorType.False
                            'only check where a transaction exists
                            If dtSet.Tables(0).Rows(0).Item("ClosingBalanceAmount") <> typInvoiceHeader.TotalAmount Then
                                Dim strClosingBalanceAmount As String = ""
                                Dim strInvTotalAmount As String = ""

                                strClosingBalanceAmount = typConnection.mlpProcessor.FormatNumber(CType(dtSet.Tables(0).Rows(0).Item("ClosingBalanceAmount"), Double), "Currency")
                                strInvTotalAmount = typConnection.mlpProcessor.FormatNumber(CDbl(typInvoiceHeader.TotalAmount), "Currency")

                                typConnection.chlHandler.MLMsg_Handler("clsInvoiceUpdate_16", MsgBoxStyle.Exclamation, typInvoiceHeader.InvoiceNo, strClosingBalanceAmount, strInvTotalAmount)
                                bSuccess = False
                                Exit Try
                            End If
                    End Select

                End If

                'check GL Period
                If Not lstGLPeriods.Contains(typInvoiceHeader.GLPeriodID) Then
                    ' Each distinct period is fetched and checked only once; lstGLPeriods
                    ' remembers those that passed.
                    Dim typGLPeriod As cls_FMS_GL_Calendar = clsGL_Calendar.GetFMS_GL_Calendar(typInvoiceHeader.GLPeriodID, typConnection)

                    If typGLPeriod.DebtorsInvoicingStatusID <> clsParamVar.GetID(typConnection, "GL_PERIOD_STATUS", 1, ReturnTypes.NumField1) Then   'Not Open
                        typConnection.chlHandler.MLMsg_Handler("clsInvoiceUpdate_17", MsgBoxStyle.Exclamation, typInvoiceHeader.InvoiceNo, typGLPeriod.GLPeriod)
                        bSuccess = False
                        Exit Try
                    End If

                    lstGLPeriods.Add(typInvoiceHeader.GLPeriodID)
                End If

                ' Negating the total, tax, subtotal, extras and NumField4 makes the reverse path
                ' produce mirror amounts, because the ledger row, movements, daily sales and tax
                ' builders all read these header fields.
                With typInvoiceHeader
                    .TotalAmount *= -1
                    .TotalTax *= -1
                    .SubTotal *= -1
                    .TotalExtras *= -1
                    .NumField4 *= -1
                End With
                lstInvoices.Add(typInvoiceHeader)
            Next

            ' A transaction is started only when the caller has not supplied one, and bTxnStarted
            ' records it so the error handler knows whether to roll back.
            If bWithinTxn = False Then
                bSuccess = typConnection.dbcConnector.BeginTransaction()
                bTxnStarted = bSuccess

                If bSuccess = False Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
                    typConnection.dbcConnector.ClearErrorException()
                    bSuccess = False
                    Exit Try
                End If
            End If

            For lCount As Integer = 0 To lstInvoices.Count - 1
                'get sql
                Dim typRevUpdate As cls_InvoiceUpdate = GetInvoiceUpdateFromInvoice(lstInvoices(lCount).ID, typConnection, lstInvoices(lCount), True)
                If typRevUpdate.InvoiceID < 1 Then
                    bSuccess = False
                    Exit For
                End If
                strSQL = GetSQL_Save_InvoiceUpdate(typRevUpdate, typConnection, True)
                bSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)

                If Not bSuccess Then
                    Exit For
                End If
            Next

            ' With an empty list, the result is the outcome of beginning and committing when this
            ' method owns the transaction, and False when bWithinTxn is True.
            If bWithinTxn = False Then
                If bSuccess Then
                    bSuccess = typConnection.dbcConnector.CommitTransaction()
                End If

                If Not bSuccess Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
                End If
            End If

        Catch ex As Exception
            ' Rolls back only a transaction this method started; a caller-owned transaction is
            ' left for the caller to handle.
            If bTxnStarted Then typConnection.dbcConnector.RollbackTransaction()

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        ReverseInvoiceUpdate = bSuccess
    End Function

End Class
