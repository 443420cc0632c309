' Posts general-ledger distributions for prompt payments. GenerateDistributions opens one
' transaction and creates a single journal header from GetJournalHeader. For each listed payment
' that is not cancelled and not record-locked, it inserts the lines built by GetDistribution and
' flags the payment as distributed. It then builds journal detail from those lines, updates the
' header's amount and date, and commits. CreateJournal later sets a journal to approved, raising a
' creditor invoice through CreateCreditCardInvoice for credit card payments, and CancelJournal
' clears the distributed flag on every payment a journal's lines refer to. The shared fields hold
' cached lookups, and GetDistribution reads the shared bank account, so that account must already
' be loaded for the payment being distributed.
Option Strict Off
Option Explicit On

Imports DBStructure.clsPurchases
Imports DBStructure.clsWebPayments
Imports DBStructure.clsPayroll
Imports DBStructure.DistributionsHelper
Imports DBStructure.clsTrustTransfer
Imports DBStructure.clsAJCT
Imports System.Reflection

Public Class clsDistributions_PromptPayment
	Implements IGLDistributionsInterface

	''' <summary>
	''' Review-process status ID given to new journal headers. Zero means not yet looked up;
	''' GetJournalHeader fills it on first use and every later call in the process reuses it.
	''' </summary>
	Private Shared _lJournalEnteredID As Long
	''' <summary>
	''' Document reference type ID stamped on every distribution line. GenerateDistributions loads
	''' it once, before any call to GetDistribution, which reads it without checking it.
	''' </summary>
	Private Shared _lPromptPayDocTypeID As Long
    ''' <summary>
    ''' Bank account used for the last payment processed. GenerateDistributions reloads it only when
    ''' a payment's BankAccountID differs from the cached ID, and GetDistribution takes the GL
    ''' account and location of its bank lines from here.
    ''' </summary>
    Private Shared _typBankAccount As New cls_FMS_BankAccount

    ''' <summary>
    ''' Returns True straight away for an empty table. Otherwise it returns True only when at least
    ''' one distribution line was written and every SQL step and the commit succeeded. Locked
    ''' payments are skipped and listed in a message at the end; cancelled payments are skipped
    ''' without a message. Any failed step rolls back the header, lines and flags together.
    ''' </summary>
    Public Function GenerateDistributions(ByVal dtlTable As DataTable, ByRef lstPreviewJournalIDs As List(Of Long), ByVal prgProgress As ProgressBar, ByVal lblProgress As Label, ByVal typConnection As clsConnectionVars) As Boolean Implements IGLDistributionsInterface.GenerateDistributions
        Dim didTrans As Boolean
        Try
            Dim sSQL As String
            Dim bKeepGoing As Boolean
            Dim lGLPeriodID, lHeaderID, lRecLockTypeID As Long
            Dim iCount, iDistCount As Integer

            sSQL = ""

            Dim iValue As Integer
            Dim lPromptPayID As Long
            Dim typPayment As cls_FMS_PromptPayment
            Dim lblPayNos As String = ""
            Dim sAuthName As String = ""
            Dim curPayAmount As Decimal = 0
            Dim dtmPaymentDate As Date = Nothing
            Dim aarDetails() As cls_FMS_DistributionDetail

            ' An empty selection returns before any transaction is started and before any header
            ' is created.
            If dtlTable.Rows.Count = 0 Then
                Return True
            End If

            ' Error in Journal creation if PromptPayDocTypeId is not set to transaction Document type (16)
            If _lPromptPayDocTypeID = 0 Then _lPromptPayDocTypeID = typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE", ManageParameters.SearchParam_Types.NumField1, 16, ManageParameters.SearchParam_SortByTypes.Code)

            'get record lock type, to check for records locked by other users
            lRecLockTypeID = typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", ManageParameters.SearchParam_Types.NumField1, 109, ManageParameters.SearchParam_SortByTypes.Code)

            ' This stays 0 if the header insert is never attempted, and the check after the insert
            ' turns that into failure.
            lHeaderID = 0

            ' Begin a transaction for db updates
            didTrans = typConnection.dbcConnector.BeginTransaction = True

            ' The bar counts input rows, not distributed payments, so skipped rows still advance
            ' it.
            prgProgress.Value = 0
            prgProgress.Maximum = dtlTable.Rows.Count
            prgProgress.Visible = True
            lblProgress.Visible = True
            lblProgress.Text = "0 / " & dtlTable.Rows.Count
            ' Lets the progress controls repaint before the long database loop starts.
            Call Application.DoEvents()

            'Create More Information
            Dim typJournal As cls_FMS_JournalHeader
            ' GetJournalHeader returns a header with JournalTypeID 0 when the period, journal type
            ' or status lookup fails, and the check below treats that as failure.
            typJournal = GetJournalHeader(typConnection)

            If (didTrans = True) Then
                didTrans = (typJournal.JournalTypeID > 0)
            End If

            If didTrans Then
                'sql - insert header
                sSQL = clsJournalHeader.GetSQL_Insert_FMS_JournalHeader(typJournal, True, typConnection) & vbCrLf & vbCrLf
                ' Inserts the header inside the open transaction. All later SQL in this method
                ' runs in the same transaction.
                didTrans = typConnection.dbcConnector.ExecTransaction(sSQL)
                ' Identity is taken as the new header's ID; anything below 1 fails the batch just
                ' below.
                lHeaderID = typConnection.dbcConnector.Identity
            End If

            If lHeaderID < 1 Then didTrans = False
            ' The header ID is added to the caller's list even when it is 0 and the batch has
            ' already failed.
            lstPreviewJournalIDs.Add(lHeaderID)

            If didTrans = True Then
                For iValue = 0 To (dtlTable.Rows.Count - 1)
                    ' Each row must carry an ID column convertible to Long. The payment is then
                    ' reloaded from the database by that ID.
                    lPromptPayID = CLng(dtlTable.Rows(iValue).Item("ID"))
                    typPayment = clsPromptPayment.GetFMS_PromptPayment(lPromptPayID, typConnection)

                    ' Cancelled payments produce no lines and no message, but still advance the
                    ' progress bar.
                    bKeepGoing = (typPayment.StatusID <> clsPromptPaymentStatusVar.GetValue(ePromptPaymentStatus.Cancelled, typConnection))

                    'check if payment record is locked
                    If bKeepGoing Then
                        ' CheckLock returning True or Error both count as locked. sAuthName
                        ' receives the lock holder's name, used in the message shown at the end.
                        Dim recordLock As cls_RecordLock = clsRecordLock.Populate(lRecLockTypeID, lPromptPayID, typConnection)
                        Dim blnAdd As Boolean = False

                        If clsRecordLock.CheckLock(recordLock, blnAdd, typConnection, sAuthName) <> DBConnector.TrueFalseErrorType.False Then
                            'record is locked, do not allow payment
                            lblPayNos &= vbTab & typPayment.PaymentNo & " locked by " & sAuthName & vbNewLine
                            bKeepGoing = False
                        Else
                            ' A payment that passed the lock check is processed.
                            bKeepGoing = True
                        End If
                    End If

                    If bKeepGoing = True Then
                        ' Adjustments and withholding tax are attached to the payment here because
                        ' GetDistribution reads them from the payment object.
                        typPayment.Adjustments = clsPaymentAdjustments.GetPaymentAdjustments(lPromptPayID, ePaymentAdjustmentRefType.Prompt_Payment, typConnection)
                        typPayment.WithholdingTax = clsWithholdingTax.GetWithholdingTax(lPromptPayID, eWTReferenceType.Prompt_Payment, typConnection)

                        ' The cached bank account must match this payment before GetDistribution
                        ' runs, since its bank lines use the shared field.
                        If typPayment.BankAccountID <> _typBankAccount.ID Then
                            _typBankAccount = clsBankAccount.GetFMS_BankAccount(typPayment.BankAccountID, typConnection)
                        End If

                        ' dtmPaymentDate starts as Date's minimum value, so the first processed
                        ' payment always replaces it. It ends as the latest payment date in the
                        ' batch.
                        If dtmPaymentDate < typPayment.PaymentDate Then
                            dtmPaymentDate = typPayment.PaymentDate
                        End If

                        ' set glperiodid for later header update
                        lGLPeriodID = typPayment.GLPeriodID

                        ' An empty array means GetDistribution failed or found no lines, and that
                        ' aborts the whole batch.
                        aarDetails = GetDistribution(lHeaderID, typPayment, typConnection)
                        didTrans = (aarDetails.Length > 0)

                        If Not didTrans Then Exit For

                        For iCount = 0 To (aarDetails.Length - 1)

                            ' Counts lines across all payments. A total of zero at the end fails
                            ' the batch, which also covers a selection where every payment was
                            ' cancelled or locked.
                            iDistCount += 1

                            ' sum distribution amounts for later header update
                            If aarDetails(iCount).Amount > 0 Then
                                ' Only positive amounts are summed, so the header total is the
                                ' debit side. For example, lines of 100, 20 and -120 give 120.
                                curPayAmount += aarDetails(iCount).Amount
                            End If

                            ' Each line goes through its own ExecTransaction call inside the outer
                            ' transaction. A failed insert stops the inner loop, and the payment
                            ' is then neither flagged nor committed.
                            sSQL = clsDistributionDetailFunction.GetSQL_Insert_FMS_DistributionDetail(aarDetails(iCount), typConnection) & vbCrLf
                            didTrans = typConnection.dbcConnector.ExecTransaction(sSQL)
                            If (Not didTrans) Then
                                Exit For
                            End If
                        Next
                        'set as distributed
                        sSQL = "UPDATE FMS_PromptPayment SET DistributedFlag = " & clsPromptPayment.ePromptPaymentDistFlags.Distributed & " WHERE ID = " & CStr(lPromptPayID)
                        ' The payment is flagged as distributed only when all of its lines were
                        ' inserted.
                        If didTrans Then didTrans = typConnection.dbcConnector.ExecTransaction(sSQL)

                        If Not didTrans Then
                            Exit For
                        End If
                    End If

                    ' The label shows rows handled so far, counting skipped rows too.
                    prgProgress.Increment(1)
                    lblProgress.Text = CStr(iValue + 1) & " / " & dtlTable.Rows.Count
                    Call Application.DoEvents()

                    ' The first failure ends the outer loop, and the rollback below undoes every
                    ' payment processed so far.
                    If (didTrans = False) Then
                        Exit For
                    End If
                Next
            End If

            ' Check if any distributions were done
            If iDistCount = 0 Then
                ' With nothing distributed, the journal detail and header update are skipped and
                ' the transaction is rolled back.
                didTrans = False
            Else
                ' check if dtmPaymentDate (Greatest value of payment date from all rows in table) has correct value
                Dim typPeriod As cls_FMS_GL_Calendar = clsGL_Calendar.GetFMS_GL_Calendar(lGLPeriodID, typConnection)
                If dtmPaymentDate < typPeriod.PeriodStartDate Or dtmPaymentDate > typPeriod.PeriodEndDate Then
                    dtmPaymentDate = typPeriod.PeriodStartDate
                End If
                typPeriod = Nothing
            End If

            If didTrans Then
                ' Journal detail is generated from the distribution lines already inserted under
                ' this header.
                sSQL = clsJournalDetail.GetSQL_SaveJournalDetailFromDistribution(lHeaderID, typConnection) & vbCrLf & vbCrLf
                didTrans = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            ' Update Amount and Date
            If didTrans Then
                'sql - update header amount, date
                sSQL = clsJournalHeader.GetSQL_UpdateAmountAndDate(curPayAmount, lHeaderID, dtmPaymentDate, lGLPeriodID, typConnection) & vbCrLf & vbCrLf
                ' Writes the positive-line total, the chosen date and the period onto the header.
                didTrans = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            If (didTrans = True) Then
                ' Committing is the last step; a failed commit also leads to the rollback below.
                didTrans = typConnection.dbcConnector.CommitTransaction = True
            End If

            If (didTrans = False) Then
                ' The error dialog appears only when the connector holds an exception. A batch
                ' rejected for having no lines rolls back with no dialog here.
                typConnection.dbcConnector.RollbackTransaction()
                If (Not typConnection.dbcConnector.GetErrorException Is Nothing) Then typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

            If (didTrans = False) Then
                ' The progress controls stay visible after success and are hidden only on failure.
                prgProgress.Visible = False
                lblProgress.Visible = False
            End If

            If lblPayNos <> "" Then
                ' get rid of the last vbnewline
                lblPayNos = lblPayNos.Substring(0, lblPayNos.Length - 2)
                typConnection.chlHandler.MLMsg_Handler("stdRecordsLocked", MsgBoxStyle.Exclamation, lblPayNos)

            End If

        Catch ex As Exception
            ' Any exception reports the error, rolls back, and returns False.
            didTrans = False
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex)
            typConnection.dbcConnector.RollbackTransaction()
        End Try

        Return didTrans
    End Function

	''' <summary>
	''' Sets an existing journal to approved and then, for each payment in the view, creates a
	''' creditor invoice when the payment method is credit card. When the Payroll module is not
	''' installed, it also inserts BAS detail. The approval SQL and the per-payment steps share one
	''' transaction, and the first failure stops the loop, rolls back and reports the error.
	''' </summary>
	Public Shared Function CreateJournal(ByVal lJournalHeaderID As Long, ByVal dtvPayments As DataView, ByVal typConnection As clsConnectionVars) As Boolean
		Try
			Dim iCount As Integer
			Dim sSQL As String = ""
			Dim didTrans As Boolean
			Dim typPayment As cls_FMS_PromptPayment

            ' The approval SQL is built before the transaction begins and runs first inside it.
            sSQL = clsJournalFunction.GetSQL_CreateJournal(lJournalHeaderID, typConnection, eJournalReviewProcessStatus.Approved)

			didTrans = typConnection.dbcConnector.BeginTransaction
			If didTrans = True Then
				didTrans = typConnection.dbcConnector.ExecTransaction(sSQL)

				If didTrans = True Then
				For iCount = 0 To dtvPayments.Count - 1
					' Each payment is reloaded from the database by the view's ID column.
					typPayment = clsPromptPayment.GetFMS_PromptPayment(CLng(dtvPayments(iCount)("ID").ToString), typConnection)

					' Only the credit card payment type gets an invoice. Other methods pass this
					' step as success.
					If Val(dtvPayments(iCount)("PaymentMethodID").ToString) = clsPayment.PaymentTypeVar(typConnection).lPaymentTypeID_CreditCard Then
						'=This Is credit card payment per Prepaid Cards or Credit Cards
						didTrans = CreateCreditCardInvoice(typPayment, typConnection)
					Else
						didTrans = True
					End If

                    ' BAS detail is written only when Payroll is not installed; with Payroll
                    ' installed this step is skipped for every payment.
                    If Not clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.Payroll, typConnection, False) Then
                        If didTrans = True Then
                            didTrans = clsPromptPaymentDist.InsertBASDetail(typPayment, typConnection)
                        End If
                    End If

					If didTrans = False Then
						Exit For
					End If
				Next iCount
				End If

			End If  'If didTrans = True Then

			If didTrans = True Then
				' Commits only if every payment succeeded.
				didTrans = typConnection.dbcConnector.CommitTransaction
			End If

			If didTrans = False Then
				typConnection.dbcConnector.RollbackTransaction()
				' Any failure path, including a failed commit, rolls back and reports the
				' connector's stored exception.
				typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End If

            Return didTrans

        Catch ex As Exception
            ' An exception rolls back the transaction and returns False.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Raises a creditor invoice for a credit card prompt payment. The creditor is the one linked
    ''' to the payment's bank account, the due date comes from that creditor's trading terms, and
    ''' four distribution lines are built from GL settings. After the insert it runs the invoice
    ''' update for the new invoice. It returns False as soon as any GL lookup fails or any account
    ''' or location ID is below 1.
    ''' </summary>
    Friend Shared Function CreateCreditCardInvoice(ByVal typPromptPayment As cls_FMS_PromptPayment, ByVal typConnection As clsConnectionVars) As Boolean

		Try
			Dim typInvoice As cls_FMS_CreditorInvoice

			typInvoice = New cls_FMS_CreditorInvoice

			Dim typInvoiceType As New clsCreditorInvoiceTypeVar(typConnection)
			Dim typBankAcc As cls_FMS_BankAccount
			Dim typCreditor As cls_Creditor
			Dim typParam As ManageParameters.cls_Param

			typBankAcc = clsBankAccount.GetFMS_BankAccount(typPromptPayment.BankAccountID, typConnection)
			typCreditor = clsCreditor.GetCreditor(typBankAcc.CreditorID, typConnection)
			' NumField1 of the creditor's TRADING_TERMS parameter is the number of days added to
			' the invoice date to get the due date.
			typParam = typConnection.prmParameters.GetParamClass("TRADING_TERMS", typCreditor.TermsID)

			Dim lTradeCredGLAccntID As Long
			Dim lTradeCredGL_LocID As Long

			Dim lCredTaxGLAccntID As Long
			Dim lCredTaxGL_LocID As Long
			Dim lCredDiscGLAccntID As Long
            Dim lCredDiscGL_LocID As Long
            ' Each of these three calls fills its two IDs by reference. A False result from any of
            ' them returns False with no message shown.
            Dim bttcSuccess As Boolean = gcsiClient.GeneralLedger.SetTradeCreditor_GLDetails(lTradeCredGLAccntID, lTradeCredGL_LocID)
            If Not bttcSuccess Then Return False
			Dim bHadError As Boolean
            bHadError = gcsiClient.GeneralLedger.SetCreditorTax_GLDetails(lCredTaxGLAccntID, lCredTaxGL_LocID)
            If Not bHadError Then Return False
			bHadError = gcsiClient.GeneralLedger.SetCreditorDisc_GLDetails(lCredDiscGLAccntID, lCredDiscGL_LocID)
			If Not bHadError Then Return False

			' Each of the six IDs is checked separately so the user gets a message specific to the
			' missing account.
			If lTradeCredGLAccntID < 1 Then
				typConnection.chlHandler.MLMsg_Handler("TradeCreditorAccount_1", MsgBoxStyle.Exclamation)
				Return False
			End If

			If lTradeCredGL_LocID < 1 Then
				typConnection.chlHandler.MLMsg_Handler("TradeCreditorAccount_2", MsgBoxStyle.Exclamation)
				Return False
			End If

			If lCredTaxGL_LocID < 1 Then
				typConnection.chlHandler.MLMsg_Handler("CreditorTaxAccount_1", MsgBoxStyle.Exclamation)
				Return False
			End If

			If lCredTaxGLAccntID < 1 Then
				typConnection.chlHandler.MLMsg_Handler("CreditorTaxAccount_2", MsgBoxStyle.Exclamation)
				Return False
			End If

			If lCredDiscGL_LocID < 1 Then
				typConnection.chlHandler.MLMsg_Handler("CreditorDiscAccount_1", MsgBoxStyle.Exclamation)
				Return False

			End If

			If lCredDiscGLAccntID < 1 Then
				typConnection.chlHandler.MLMsg_Handler("CreditorDiscAccount_2", MsgBoxStyle.Exclamation)
				Return False
			End If

			'Check to see IF we are going to use the Default PayTo Account details for the Invoice
			'Else we will use the default from the Parameters Listing|
			Dim typDefaultVal As New clsDefaultValueVar(typConnection, "CREDITOR")
			' When TRADECREDITOR_BY_CREDGROUP defaults to Yes, the creditor group's trade creditor
			' accounts replace the general ones. The replacement happens only when both returned
			' IDs are positive; otherwise the general IDs stay.
			If Val(typDefaultVal.GetValue("TRADECREDITOR_BY_CREDGROUP", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes) Then
				'Get Credtiors Group ID
				Dim lCredGroupID As Long
				lCredGroupID = clsCreditor.GetCreditor(typBankAcc.CreditorID, typConnection, True).CreditorGroupID

				Dim lDefaultTradeCreditor_GLLocID, lDefaultTradeCreditor_GLAccNtID As Long

                Dim bReturn As Boolean = gcsiClient.GeneralLedger.SetTradeCreditors_ByCreditorGroup(lCredGroupID, lDefaultTradeCreditor_GLAccNtID, lDefaultTradeCreditor_GLLocID)

				If lDefaultTradeCreditor_GLLocID > 0 And lDefaultTradeCreditor_GLAccNtID > 0 Then
					lTradeCredGL_LocID = lDefaultTradeCreditor_GLLocID
					lTradeCredGLAccntID = lDefaultTradeCreditor_GLAccNtID
				End If

			End If

			With typInvoice
				Dim typDefault As New clsDefaultValueVar(typConnection, "CREDITOR_INVOICE")
				' When AUTO_CREDITORINVOICENO is Yes, the payment number goes into InvoiceRef;
				' otherwise it becomes the InvoiceNo itself.
				Dim iAutoTranRef As Integer = Val(typDefault.GetValue("AUTO_CREDITORINVOICENO", clsDefaultValueVar.EnumReturnValue.DefaultValue))
				._AutoInvoiceNo = iAutoTranRef = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes)

				If ._AutoInvoiceNo Then
					.InvoiceRef = typPromptPayment.PaymentNo
				Else
					.InvoiceNo = typPromptPayment.PaymentNo
				End If

                .CreditorID = typBankAcc.CreditorID

                .BasCategoryID = 0
				.DocReferenceID = 0

                ' Marks the invoice as a credit card invoice.
                .DocReferenceTypeID = clsCreditorInvoiceTypeVar.GetValue(e_Creditor_Invoice_Type.CreditCardInvoice, ManageParameters.ReturnTypes.Code, typConnection)

                ' Gross and nett both equal the payment amount, with tax and discount fixed at
                ' zero.
                .GrossAmount = typPromptPayment.Amount
				.TaxAmount = 0
				.Discount = 0
				.NettAmount = typPromptPayment.Amount
				.BasGSTFreeAmount = 0

				.Reference = typPromptPayment.PayeeName
				.Notes = typPromptPayment.PaymentRef
				.InvoiceDate = typPromptPayment.PaymentDate

				' With 30 days in NumField1 and an invoice date of the 1st, the due date is the
				' 31st. A value of zero or less makes the invoice due on its own date.
				If typParam.NumField1 > 0 Then
					.DueDate = .InvoiceDate.AddDays(typParam.NumField1)
				Else
					.DueDate = .InvoiceDate
				End If

				'If this is Adjustment Note then set the Adjustment Flag to Yes
				'The primary Merchandise Credit flag will be set to No/False as This is a Credit Card Refund
				If typPromptPayment.StatusID = clsPromptPaymentStatusVar.GetValue(ePromptPaymentStatus.Correcting, typConnection) Then
					' Payments in Correcting status become adjustment notes.
					.AdjustNoteFlag = eCreditorInvoiceRecType.AdjustmentNote
				End If

				.LastUpdatedByID = typConnection.chlHandler.UserID
                .EnteredByID = typConnection.chlHandler.UserID

                ' The array holds four lines, indexes 0 to 3. The tax and discount lines carry
                ' zero, the bank account line carries plus the amount and the trade creditor line
                ' minus it. A payment of 250 gives 0, 0, 250 and -250.
                .InvoiceDistributions = New cls_FMS_CreditorInvoiceDist(3) {}

                .InvoiceDistributions(0) = New cls_FMS_CreditorInvoiceDist
				With .InvoiceDistributions(0)
					.Amount = 0
					.GL_AccountID = lCredTaxGLAccntID
					.GL_LocationID = lCredTaxGL_LocID
				End With

				.InvoiceDistributions(1) = New cls_FMS_CreditorInvoiceDist
				With .InvoiceDistributions(1)
					.Amount = 0
					.GL_AccountID = lCredDiscGLAccntID
					.GL_LocationID = lCredDiscGL_LocID
				End With

				.InvoiceDistributions(2) = New cls_FMS_CreditorInvoiceDist
				With .InvoiceDistributions(2)
					.Amount = typPromptPayment.Amount
					.GL_AccountID = typBankAcc.GL_AccountID
					.GL_LocationID = typBankAcc.GL_LocationID
				End With

				.InvoiceDistributions(3) = New cls_FMS_CreditorInvoiceDist
				With .InvoiceDistributions(3)
					.Amount = typPromptPayment.Amount * -1
					.GL_AccountID = lTradeCredGL_LocID
					.GL_LocationID = lTradeCredGLAccntID
				End With
			End With

			' The insert result becomes the return value, so a failed insert returns False and
			' skips the invoice update.
			CreateCreditCardInvoice = clsCreditorInvoice.InsertFMS_CreditorInvoice(typInvoice, typConnection, True)
			If CreateCreditCardInvoice Then
				'Ok, now generate Invoice Update Record as well..
				Dim dtlAddTable As New DataTable("Table")
				dtlAddTable.Columns.Add("ID", GetType(Long))

				Dim drwData As DataRow
				drwData = dtlAddTable.NewRow
				drwData.Item("ID") = typInvoice.ID
				dtlAddTable.Rows.Add(drwData)

				CreateCreditCardInvoice = clsCreditorInvoiceUpdate.GenerateInvoiceUpdate(dtlAddTable, typConnection, True)
			End If
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex)
		End Try
    End Function

	''' <summary>
	''' Builds an unsaved journal header for the current date's GL period, using the journal type
	''' and review status found through parameters. The same user is recorded as creator and
	''' approver at the same moment. If any lookup fails it returns a blank header with
	''' JournalTypeID 0, which GenerateDistributions treats as failure.
	''' </summary>
	Private Shared Function GetJournalHeader(typConnection As clsConnectionVars) As cls_FMS_JournalHeader

		Dim typHeader As New cls_FMS_JournalHeader
		Try

			Dim typPeriod As New cls_FMS_GL_Calendar
			Dim typJournalType As New AdvancedTextBox.AdvancedTextBox

			' The period must exist for the current date and pass the period-status check.
			' Otherwise the user sees a message and gets the blank header.
			If clsGL_CalendarFunction.GetGLPeriodID(Now, typPeriod, True, typConnection, eGLPeriodStatusField.PeriodStatus) = False Then
				typConnection.chlHandler.MLMsg_Handler("CurrentPeriodNotFound", MsgBoxStyle.Exclamation)
				Return typHeader
			End If

            typConnection.prmParameters.SearchParamID("JOURNAL_TYPE", ManageParameters.SearchParam_Types.NumField1, typJournalType, 17)

            ' A missing journal type returns the blank header without a message.
            If typJournalType.ID < 1 Then Return typHeader

            If _lJournalEnteredID = 0 Then _lJournalEnteredID = typConnection.prmParameters.GetParamID("JOURNAL_REVIEW_PROCESS_STATUS", ManageParameters.SearchParam_Types.NumField1, 1, ManageParameters.SearchParam_SortByTypes.Code)
			If _lJournalEnteredID < 1 Then Return typHeader

			'Create More Information
			typHeader.Active = DBConnector.YesNoType.Yes
            typHeader.CreatedByID = typConnection.chlHandler.UserID
            ' CreatedDate and ApprovedDate are set to the same instant.
            typHeader.CreatedDate = Now
            typHeader.ApprovedByID = typConnection.chlHandler.UserID
            typHeader.ApprovedDate = typHeader.CreatedDate
            ' JournalDate starts as now; GenerateDistributions later passes the chosen payment
            ' date to the header update.
            typHeader.JournalDate = Now
			typHeader.GL_PeriodID = typPeriod.ID

			typHeader.JournalDescription = typJournalType.Description
			typHeader.JournalTypeID = typJournalType.ID
			typHeader.ReviewProcessStatusID = _lJournalEnteredID

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex)
		End Try

		Return typHeader
    End Function


    ''' <summary>
    ''' Builds the distribution lines for one payment without writing anything. It adds one line per
    ''' stored distribution row, then one negative withholding-tax line when there is tax and
    ''' Payroll is installed, one negative line per adjustment, a positive bank line for additional
    ''' adjustments, and finally a bank line of minus the payment amount. It returns an empty array
    ''' on any GL lookup failure or exception.
    ''' </summary>
    Private Shared Function GetDistribution(ByVal lHeaderID As Long, ByVal typPayment As cls_FMS_PromptPayment, ByVal typConnection As clsConnectionVars) As cls_FMS_DistributionDetail()

        Dim lGL_AccountID, lGL_LocationID As Long
        Dim decWTAmount, decAdditional As Decimal
        ' A bound of -1 gives a zero-length array, the empty result the caller checks for.
        Dim aarDetails(-1) As cls_FMS_DistributionDetail
        Try
            ReDim aarDetails(-1)
            Dim dtvPromptPayDist As DataView = clsPromptPaymentDist.GetPromptPaymentDists(typPayment.ID, typConnection)
            Dim iCount As Integer
            Dim iDistIndex As Integer
            Dim decWholeAmount As Decimal

            ' With no stored distribution rows the payment yields nothing, and the caller aborts
            ' the batch.
            If dtvPromptPayDist Is Nothing Then Return aarDetails
            For iCount = 0 To dtvPromptPayDist.Count - 1
                ' The array grows by one slot per line through ReDim Preserve, so the lines keep
                ' the order they were added in.
                iDistIndex = aarDetails.Length
                ReDim Preserve aarDetails(iDistIndex)
                aarDetails(iDistIndex) = New cls_FMS_DistributionDetail
                With aarDetails(iDistIndex)
                    .Amount = CDec(dtvPromptPayDist(iCount)("Amount"))
                    .DocumentDate = typPayment.PaymentDate
                    .DocumentRefID = typPayment.ID
                    .DocumentTypeID = _lPromptPayDocTypeID
                    .GL_AccountID = CLng(dtvPromptPayDist(iCount)("GL_AccountID"))
                    .GL_LocationID = CLng(dtvPromptPayDist(iCount)("GL_LocationID"))
                    .GL_PeriodID = typPayment.GLPeriodID
                    .JournalHeaderID = lHeaderID
                End With
            Next iCount

            ' The whole payment amount is kept for the final bank credit line.
            decWholeAmount = typPayment.Amount

            If typPayment.WithholdingTax.Count > 0 And clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.Payroll, typConnection, False) = True Then
                ' A failed GL lookup throws away every line built so far and returns empty.
                If (gcsiClient.GeneralLedger.SetCredPayment_WTax_GLAccountID_GLLocationID(lGL_AccountID, lGL_LocationID) = False) Then
                    ReDim aarDetails(-1)
                    Return aarDetails
                End If
                For iCount = 0 To typPayment.WithholdingTax.Count - 1
                    ' All withholding-tax entries become one line. Amounts of 10 and 5 give a
                    ' single line of -15.
                    decWTAmount += typPayment.WithholdingTax(iCount).WTAmount
                Next

                iDistIndex = aarDetails.Length
                ReDim Preserve aarDetails(iDistIndex)
                aarDetails(iDistIndex) = New cls_FMS_DistributionDetail
                With aarDetails(iDistIndex)
                    .Amount = decWTAmount * -1
                    .DocumentDate = typPayment.PaymentDate
                    .DocumentRefID = typPayment.ID
                    .DocumentTypeID = _lPromptPayDocTypeID
                    .GL_AccountID = lGL_AccountID
                    .GL_LocationID = lGL_LocationID
                    .GL_PeriodID = typPayment.GLPeriodID
                    .JournalHeaderID = lHeaderID
                End With
            End If

            If typPayment.Adjustments.Count > 0 Then
                For iCount = 0 To typPayment.Adjustments.Count - 1
                    ' The GL account and location depend on each adjustment's type. One failed
                    ' lookup empties the whole result.
                    If gcsiClient.GeneralLedger.SetCredPayment_AdjParam_GLAccountID_GLLocationID(typPayment.Adjustments(iCount).AdjustmentTypeID, lGL_AccountID, lGL_LocationID) = False Then
                        ReDim aarDetails(-1)
                        Return aarDetails
                    End If

                    iDistIndex = aarDetails.Length
                    ReDim Preserve aarDetails(iDistIndex)
                    aarDetails(iDistIndex) = New cls_FMS_DistributionDetail
                    With aarDetails(iDistIndex)
                        ' Each adjustment is posted negated, so an adjustment of 15 gives -15.
                        .Amount = typPayment.Adjustments(iCount).Amount * -1
                        .DocumentDate = typPayment.PaymentDate
                        .DocumentRefID = typPayment.ID
                        .DocumentTypeID = _lPromptPayDocTypeID
                        .GL_AccountID = lGL_AccountID
                        .GL_LocationID = lGL_LocationID
                        .GL_PeriodID = typPayment.GLPeriodID
                        .JournalHeaderID = lHeaderID
                    End With

                    ' Adjustments flagged Additional are also totalled into one bank debit. For
                    ' additional adjustments of 15 and 5, the bank line is +20 next to the -15 and
                    ' -5 lines.
                    If typPayment.Adjustments(iCount).Additional = DBConnector.YesNoType.Yes Then
                        decAdditional = CType(decAdditional + typPayment.Adjustments(iCount).Amount, Decimal)
                    End If
                Next iCount

                'get bank amount with Adjustment
                If decAdditional <> 0 Then
                    iDistIndex = aarDetails.Length
                    ReDim Preserve aarDetails(iDistIndex)
                    aarDetails(iDistIndex) = New cls_FMS_DistributionDetail
                    With aarDetails(iDistIndex)
                        .Amount = decAdditional
                        .DocumentDate = typPayment.PaymentDate
                        .DocumentRefID = typPayment.ID
                        .DocumentTypeID = _lPromptPayDocTypeID
                        ' This bank line and the final one read the shared cached account, which
                        ' must already be this payment's account.
                        .GL_AccountID = _typBankAccount.GL_AccountID
                        .GL_LocationID = _typBankAccount.GL_LocationID
                        .GL_PeriodID = typPayment.GLPeriodID
                        .JournalHeaderID = lHeaderID
                    End With
                End If
            End If

            iDistIndex = aarDetails.Length
            ReDim Preserve aarDetails(iDistIndex)
            aarDetails(iDistIndex) = New cls_FMS_DistributionDetail
            With aarDetails(iDistIndex)
                ' The final bank line credits the full payment amount, so a payment of 500 gives
                ' -500.
                .Amount = decWholeAmount * -1
                .DocumentDate = typPayment.PaymentDate
                .DocumentRefID = typPayment.ID
                .DocumentTypeID = _lPromptPayDocTypeID
                .GL_AccountID = _typBankAccount.GL_AccountID
                .GL_LocationID = _typBankAccount.GL_LocationID
                .GL_PeriodID = typPayment.GLPeriodID
                .JournalHeaderID = lHeaderID
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex)
            ' An exception returns an empty array, so the caller aborts.
            ReDim aarDetails(-1)
        End Try

        Return aarDetails
    End Function

	''' <summary>
	''' Clears the distributed flag on every prompt payment referenced by the given journal's
	''' distribution lines, so those payments can be distributed again. It does not remove the
	''' journal or its lines. All updates are sent in a single ExecTransaction call.
	''' </summary>
	Public Shared Function CancelJournal(typJournal As cls_FMS_JournalHeader, typConnection As clsConnectionVars) As Boolean
		Try
			Dim didTrans As Boolean
			Dim sSQL As String

            sSQL = ""
            Dim lEnteredStatusID As Long = clsPromptPaymentStatusVar.GetValue(ePromptPaymentStatus.Entered, typConnection)
            sSQL = " SELECT Distinct DocumentRefID FROM FMS_DistributionDetail "
            sSQL &= " WHERE JournalHeaderID = " & typJournal.ID
            Dim dstDocumentRefs As DataSet
            dstDocumentRefs = typConnection.dbcConnector.GetDataSet(sSQL)
            ' Only an Error result stops here. An empty result is allowed, and the loop then adds
            ' no statements.
            If typConnection.dbcConnector.DatasetIsEmpty(dstDocumentRefs) = DBConnector.TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            End If
            sSQL = ""
            For i As Integer = 0 To dstDocumentRefs.Tables(0).Rows.Count - 1
                Dim lAccNum As Long = CType(dstDocumentRefs.Tables(0).Rows(i)("DocumentRefID"), Long)
                ' One UPDATE per distinct document reference, joined by line breaks and sent
                ' together.
                sSQL &= "UPDATE FMS_PromptPayment SET DistributedFlag = 0 WHERE ID = " & lAccNum & vbNewLine
            Next
            didTrans = typConnection.dbcConnector.ExecTransaction(sSQL)

            If didTrans = False Then
                typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

            Return didTrans
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex)
            Return False
		End Try
	End Function

End Class
