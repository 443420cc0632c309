' Turns bank reconciliation extras (extra income or expense lines) into general ledger
' distributions under one new journal header, all inside one database transaction.
' GenerateDistributions builds a fresh instance, whose constructor loads the tax accounts and lock
' type. CreateDistributions then inserts the header and walks the rows, calling GetDistribution
' for the balanced lines of each extra, and finally writes journal details and header totals. The
' bank account cache and the last bank reconciliation ID are per-instance state carried between
' rows. The shared CancelJournal and ExistsDistributedReconcilationExtra functions reset or query
' extra statuses outside that flow.
Imports System.Collections.Generic
Imports CentralHandlerLibrary.Handler
Imports DBConnector
Imports DBConnector.DBConnector


Public Class clsDistributions_BankReconciliation

    Implements DBStructure.IGLDistributionsInterface

    ''' <summary>
    ''' Cached bank account of the current row; it is reloaded only when a row's BankAccountID
    ''' differs, so runs of rows on the same account reuse it.
    ''' </summary>
    Private _typBankAccount As New cls_FMS_BankAccount
    Private _lBankRecLockTypeID As Long
    ''' <summary>
    ''' Bank reconciliation whose lock was last checked; the lock check runs again only when this
    ''' changes from row to row.
    ''' </summary>
    Private _lLastBankRecID As Long
    Private _lExtraIncomeTaxAccountID As Long
    Private _lExtraIncomeTaxLocationID As Long
    Private _lExtraExpenseTaxAccountID As Long
    Private _lExtraExpenseTaxLocationID As Long
    ''' <summary>
    ''' Shared, so once a non-zero review status ID is read it is reused by every later instance
    ''' without another parameter lookup.
    ''' </summary>
    Private Shared _lJournalEnteredID As Long

    ''' <summary>
    ''' Interface entry point: it builds a new instance per call so the per-instance caches start
    ''' empty for each run. Any exception is reported and turned into False.
    ''' </summary>
    Public Function GenerateDistributions(ByVal dtlTable As DataTable, ByRef lstPreviewJournalIDs As List(Of Long), _
                  ByVal prgProgress As System.Windows.Forms.ProgressBar, ByVal lblProgress As System.Windows.Forms.Label, _
                  ByVal typConnection As clsConnectionVars) As Boolean Implements DBStructure.IGLDistributionsInterface.GenerateDistributions
        Try

            Dim typDistributionLevel As New clsDistributions_BankReconciliation(typConnection)

            Return typDistributionLevel.CreateDistributions(dtlTable, lstPreviewJournalIDs, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Loads everything CreateDistributions needs before it can run. The tax lookups report their
    ''' own failures and their return values are ignored here; CreateDistributions later refuses to
    ''' run when any of the four IDs is still zero.
    ''' </summary>
    Sub New(ByVal typConnection As clsConnectionVars)
        Try
            'load all static variables
            clsBankRecVariables.Initialise(typConnection)
            GetTaxIncomeDetails(_lExtraIncomeTaxAccountID, _lExtraIncomeTaxLocationID, typConnection)
            GetTaxExpenseDetails(_lExtraExpenseTaxAccountID, _lExtraExpenseTaxLocationID, typConnection)
            _lBankRecLockTypeID = Val(typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", , CStr(169)))

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True with nothing written when the table is empty or when no row was in the entered
    ''' status. Otherwise it returns True only if the header, every distribution with its status
    ''' update, the journal details and the header totals were all written and committed. On failure
    ''' everything is rolled back, but the header ID stays in lstPreviewJournalIDs.
    ''' </summary>
    Private Function CreateDistributions(ByVal dtlTable As DataTable, ByRef lstPreviewJournalIDs As List(Of Long), ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnResult As Boolean
        Try

            Dim sSQL As String = ""
            Dim i, k As Integer
            Dim lTransID, lGLPeriodID As Long
            Dim typTran As cls_FMS_ReconciliationExtra
            Dim typDistributions() As cls_FMS_DistributionDetail
            Dim typJournal As cls_FMS_JournalHeader
            Dim lHeaderID As Long = 0
            Dim dTotalAmount As Decimal = 0
            Dim dtLastPeriodDate As Date = Nothing
            Dim strDummy As String = ""

            If dtlTable.Rows.Count = 0 Then Return True

            ' Checked before the transaction starts, so a missing tax account just returns False
            ' with nothing to roll back.
            If (_lExtraIncomeTaxAccountID = 0 Or _lExtraIncomeTaxLocationID = 0) Then Return False
            If (_lExtraExpenseTaxAccountID = 0 Or _lExtraExpenseTaxLocationID = 0) Then Return False

            blnResult = typConnection.dbcConnector.BeginTransaction()

            'Get journal header
            typJournal = GetJournalHeader(typConnection)
            ' GetJournalHeader returns an unfilled header on any failure; a JournalTypeID that is
            ' not above zero is the only sign of that here.
            If blnResult = True Then blnResult = (typJournal.JournalTypeID > 0)

            If blnResult = True Then
                sSQL = clsJournalHeader.GetSQL_Insert_FMS_JournalHeader(typJournal, True, typConnection) & vbNewLine & vbNewLine
                blnResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                ' The new header's identity becomes the JournalHeaderID of every distribution
                ' written below.
                lHeaderID = typConnection.dbcConnector.Identity()
            End If

            If lHeaderID < 1 Then blnResult = False

            lstPreviewJournalIDs.Add(lHeaderID)

            If blnResult = True Then
                For i = 0 To dtlTable.Rows.Count - 1
                    ' Each row only supplies an extra's ID; the extra itself is re-read from the
                    ' database.
                    lTransID = dtlTable.Rows(i)("ID")

                    typTran = clsReconciliationExtra.GetFMS_ReconciliationExtra(lTransID, typConnection)
                    'Only work with entered distributions
                    If Not typTran.StatusID = clsBankRecVariables.ReconciliationExtraStatusID_Entered Then GoTo skip_reconciliation

                    If Not typTran.BankAccountID = _typBankAccount.ID Then _typBankAccount = clsBankAccount.GetFMS_BankAccount(typTran.BankAccountID, typConnection)

                    ' Tracks the latest transaction date among processed rows; it becomes the
                    ' journal date unless it falls outside the period checked below.
                    If dtLastPeriodDate < typTran.TranDate Then dtLastPeriodDate = typTran.TranDate
                    ' Overwritten on each processed row, so the last entered row decides the
                    ' period of the whole journal.
                    lGLPeriodID = typTran.GLPeriodID

                    If Not _lLastBankRecID = typTran.BankReconciliationID Then

                        _lLastBankRecID = typTran.BankReconciliationID

                        'Check if transaction is locked
                        If (clsRecordLock.CheckLock(_lBankRecLockTypeID, _
                                                    typTran.BankReconciliationID, _
                                                    False, _
                                                    typConnection, _
                                                    strDummy, _
                                                    "", _
                                                    0) <> DBConnector.TrueFalseErrorType.False) Then
                            ' A locked reconciliation (or an error from the check) stops the whole
                            ' batch, and the rollback below undoes rows already written.
                            typConnection.chlHandler.MLMsg_Handler("clsReconciliationExtraDist_1", MsgBoxStyle.Exclamation, {typTran.Description, strDummy})
                            blnResult = False
                            ' This Exit For leaves the row loop, not the distribution loop.
                            Exit For
                        End If
                    End If

                    'Get Distributions
                    typDistributions = GetDistribution(lHeaderID, typTran, typConnection)

                    For k = 0 To typDistributions.Length - 1
                        ' Only positive amounts are summed, giving the debit side. Expense of 110
                        ' with 10 tax: lines of 100, 10 and -110 give 110. Income of the same:
                        ' -100, -10 and +110 also give 110.
                        If typDistributions(k).Amount > 0 Then dTotalAmount += typDistributions(k).Amount
                        sSQL = clsDistributionDetailFunction.GetSQL_Insert_FMS_DistributionDetail(typDistributions(k), typConnection) & vbNewLine
                        ' The status update is appended to every distribution's batch, so the
                        ' extra is marked distributed once per line; all of them run inside the
                        ' same transaction.
                        sSQL &= clsReconciliationExtra.GetSQL_UpdateStatus(lTransID, clsBankRecVariables.ReconciliationExtraStatusID_Distributed, typConnection) & vbNewLine & vbNewLine
                        blnResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                        If blnResult = False Then Exit For
                    Next
skip_reconciliation:
                    ' Also reached by the skip label, so a failed inner distribution write ends
                    ' the outer row loop too.
                    If blnResult = False Then Exit For
                Next
            End If

            ' Nothing was distributed, so the empty header is not kept.
            If blnResult = True AndAlso lGLPeriodID = 0 Then
                typConnection.dbcConnector.RollbackTransaction()
                lstPreviewJournalIDs.Remove(lHeaderID)
                Return True
            End If

            Dim cal As cls_FMS_GL_Calendar = clsGL_Calendar.GetFMS_GL_Calendar(lGLPeriodID, typConnection)
            ' A journal date outside the chosen period is pulled back to the period's first day.
            ' If the latest transaction is dated after PeriodEndDate, the journal date becomes
            ' PeriodStartDate.
            If dtLastPeriodDate < cal.PeriodStartDate Or dtLastPeriodDate > cal.PeriodEndDate Then dtLastPeriodDate = cal.PeriodStartDate
            cal = Nothing

            If blnResult = True Then
                ' Builds the journal detail lines from the distribution rows already inserted for
                ' this header, so it must run after the row loop.
                sSQL = clsJournalDetail.GetSQL_SaveJournalDetailFromDistribution(lHeaderID, typConnection) & vbNewLine & vbNewLine
                blnResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            If blnResult = True Then
                ' Header amount and date are only known after all rows are processed, hence the
                ' update after the insert.
                sSQL = clsJournalHeader.GetSQL_UpdateAmountAndDate(dTotalAmount, lHeaderID, dtLastPeriodDate, lGLPeriodID, typConnection) & vbNewLine & vbNewLine
                blnResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            If blnResult = True Then blnResult = typConnection.dbcConnector.CommitTransaction()

            ' One rollback covers every failed step above, including a failed commit.
            If Not blnResult Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

            Return blnResult

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' Returns whatever blnResult held when the exception happened.
            typConnection.dbcConnector.RollbackTransaction()
            Return blnResult
        End Try
    End Function

    ''' <summary>
    ''' Fills a header for today's GL period with the configured journal type and review status; the
    ''' current user is both creator and approver, with the same timestamp. Any failed lookup jumps
    ''' to ExitRoutine and returns the header with no fields set.
    ''' </summary>
    Private Function GetJournalHeader(ByVal typConnection As clsConnectionVars) As cls_FMS_JournalHeader
        Dim typHeader As New cls_FMS_JournalHeader

        Try
            Dim typGLPeriod As New cls_FMS_GL_Calendar
            Dim typJournalType As New AdvancedTextBox.AdvancedTextBox
            'Get GL Period from Current Date
            If Not clsGL_CalendarFunction.GetGLPeriodID(Now(), typGLPeriod, True, typConnection, eGLPeriodStatusField.PeriodStatus) Then GoTo ExitRoutine
            'Get Journal Type
            typConnection.prmParameters.SearchParamID("JOURNAL_TYPE", , typJournalType, CStr(14))
            If typJournalType.ID < 1 Then GoTo ExitRoutine
            ' Read only while the shared cache is still zero.
            If _lJournalEnteredID = 0 Then _lJournalEnteredID = typConnection.prmParameters.GetParamID("JOURNAL_REVIEW_PROCESS_STATUS", , CStr(1))
            If _lJournalEnteredID < 1 Then GoTo ExitRoutine

            typHeader.Active = YesNoType.Yes
            typHeader.CreatedByID = typConnection.chlHandler.UserID
            typHeader.CreatedDate = Now()
            typHeader.ApprovedByID = typConnection.chlHandler.UserID
            typHeader.ApprovedDate = typHeader.CreatedDate

            typHeader.JournalDate = Now()
            typHeader.GL_PeriodID = typGLPeriod.ID
            typHeader.JournalDescription = typJournalType.Description
            typHeader.JournalTypeID = typJournalType.ID
            typHeader.ReviewProcessStatusID = _lJournalEnteredID

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
ExitRoutine:

        Return typHeader
    End Function

    Private Function GetDistribution(ByVal lHeaderID As Long, _
                           ByVal typExtra As cls_FMS_ReconciliationExtra, _
                           ByVal typConnection As clsConnectionVars) As cls_FMS_DistributionDetail()

        Dim typDistributions(-1) As cls_FMS_DistributionDetail
        Try

            Dim dTranAmount, dTaxAmount As Decimal
            Dim lAccountID, lLocationID As Long
            Dim lCurrencyID As Long
            Dim dExchangeRate As Decimal
            ' Used only as a flag: -1 is non-zero and so True in the If tests below, and 0 is
            ' False.
            Dim lCurrencyIDFlagOnPassed As Decimal = 0
            Dim typExtraLocal As cls_FMS_ReconciliationExtra

            ReDim typDistributions(2)

            typExtraLocal = typExtra

            lAccountID = typExtraLocal.GLAccountID
            lLocationID = typExtraLocal.GLLocationID

            ' Foreign-currency handling applies only when the financial module is installed and
            ' the bank account's currency is set and differs from the company's operating
            ' currency.
            If _
            clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.IcsFinancial, typConnection, False) _
            AndAlso _typBankAccount.CurrencyID <> 0 _
            AndAlso _typBankAccount.CurrencyID <> clsCompanyInfo.GetCompanyInfo(typConnection).OperCurrencyID Then
                lCurrencyIDFlagOnPassed = -1
                dExchangeRate = clsExchangeRate.GetExchangeRateValue(_typBankAccount.CurrencyID, typExtraLocal.TranDate, typConnection)
                ' A missing rate falls back to 1, so amounts pass through unchanged instead of
                ' dividing by zero.
                If dExchangeRate = 0 Then
                    dExchangeRate = 1
                End If
                lCurrencyID = _typBankAccount.CurrencyID
            End If

            ' Income lines are negated relative to expense lines so the bank line ends up with the
            ' opposite sign in each case.
            If typExtraLocal.TypeID = clsBankRecVariables.ReconciliationExtraType_Income.ID Then
                dTranAmount = (typExtraLocal.Amount - typExtraLocal.TaxAmount) * -1
                dTaxAmount = typExtraLocal.TaxAmount * -1
                lAccountID = _lExtraIncomeTaxAccountID
                lLocationID = _lExtraIncomeTaxLocationID
            Else
                dTranAmount = (typExtraLocal.Amount - typExtraLocal.TaxAmount)
                dTaxAmount = typExtraLocal.TaxAmount
                lAccountID = _lExtraExpenseTaxAccountID
                lLocationID = _lExtraExpenseTaxLocationID
            End If

            typDistributions(0) = New cls_FMS_DistributionDetail
            If lCurrencyIDFlagOnPassed Then
                ' In foreign currency, the two GL lines are divided by the exchange rate and
                ' rounded.
                typDistributions(0).Amount = gcmlFunction.RoundNumber(dTranAmount / dExchangeRate, -1)
            Else
                typDistributions(0).Amount = dTranAmount
            End If
            typDistributions(0).DocumentDate = typExtraLocal.TranDate
            typDistributions(0).DocumentRefID = typExtraLocal.ID
            typDistributions(0).DocumentTypeID = clsBankRecVariables.BankRecReferenceType_ReconciliationExtra.ID
            typDistributions(0).GL_AccountID = typExtraLocal.GLAccountID
            typDistributions(0).GL_LocationID = typExtraLocal.GLLocationID
            typDistributions(0).GL_PeriodID = typExtraLocal.GLPeriodID
            typDistributions(0).JournalHeaderID = lHeaderID

            typDistributions(1) = New cls_FMS_DistributionDetail
            If lCurrencyIDFlagOnPassed Then
                typDistributions(1).Amount = gcmlFunction.RoundNumber(dTaxAmount / dExchangeRate, -1)
            Else
                typDistributions(1).Amount = dTaxAmount
            End If
            typDistributions(1).DocumentDate = typExtraLocal.TranDate
            typDistributions(1).DocumentRefID = typExtraLocal.ID
            typDistributions(1).DocumentTypeID = clsBankRecVariables.BankRecReferenceType_ReconciliationExtra.ID
            typDistributions(1).GL_AccountID = lAccountID
            typDistributions(1).GL_LocationID = lLocationID
            typDistributions(1).GL_PeriodID = typExtraLocal.GLPeriodID
            typDistributions(1).JournalHeaderID = lHeaderID

            dTranAmount = dTranAmount * -1
            dTaxAmount = dTaxAmount * -1

            typDistributions(2) = New cls_FMS_DistributionDetail
            ' The bank line stays the unconverted sum and carries the CurrencyID and ExchangeRate
            ' instead.
            typDistributions(2).Amount = dTranAmount + dTaxAmount
            typDistributions(2).DocumentDate = typExtraLocal.TranDate
            typDistributions(2).DocumentRefID = typExtraLocal.ID
            typDistributions(2).DocumentTypeID = clsBankRecVariables.BankRecReferenceType_ReconciliationExtra.ID
            ' When no bank account was loaded, the GL account comes from the bank reconciliation
            ' record; the location still comes from the empty cached account.
            If _typBankAccount.ID = 0 Then
                typDistributions(2).GL_AccountID = clsBankReconciliation.GetBankReconciliation(typExtraLocal.BankReconciliationID, False, typConnection).GLAccountID
            Else
                typDistributions(2).GL_AccountID = _typBankAccount.GL_AccountID
            End If
            typDistributions(2).GL_LocationID = _typBankAccount.GL_LocationID
            typDistributions(2).GL_PeriodID = typExtraLocal.GLPeriodID
            typDistributions(2).JournalHeaderID = lHeaderID
            typDistributions(2).CurrencyID = lCurrencyID
            If lCurrencyIDFlagOnPassed Then
                typDistributions(2).ExchangeRate = dExchangeRate
            End If

            If lCurrencyIDFlagOnPassed Then
                ' Rounding each part separately can differ from rounding the total. The difference
                ' is posted as an extra line to the foreign-currency rounding account so the
                ' converted lines still balance.
                If (gcmlFunction.RoundNumber(dTranAmount / dExchangeRate, -1) + gcmlFunction.RoundNumber(dTaxAmount / dExchangeRate, -1)) <> gcmlFunction.RoundNumber((dTranAmount + dTaxAmount) / dExchangeRate, -1) Then
                    Dim lRoundAccountID As Long = Nothing
                    Dim lRoundLocationID As Long = Nothing
                    'Get GL A/c & Location for Rounding
                    gcsiClient.GeneralLedger.SetForeignCurrencyRounding_GLAccountID_GLLocationID(lRoundAccountID, lRoundLocationID)
                    'Add extra Rounding distribution
                    ReDim Preserve typDistributions(typDistributions.Length)
                    typDistributions(3) = New cls_FMS_DistributionDetail
                    ' Computed from the already negated amounts, so its sign follows the bank line
                    ' side.
                    typDistributions(3).Amount = (gcmlFunction.RoundNumber(dTranAmount / dExchangeRate, -1) + gcmlFunction.RoundNumber(dTaxAmount / dExchangeRate, -1)) - gcmlFunction.RoundNumber((dTranAmount + dTaxAmount) / dExchangeRate, -1)
                    typDistributions(3).DocumentDate = typExtraLocal.TranDate
                    typDistributions(3).DocumentRefID = typExtraLocal.ID
                    typDistributions(3).DocumentTypeID = clsBankRecVariables.BankRecReferenceType_ReconciliationExtra.ID
                    typDistributions(3).GL_AccountID = lRoundAccountID
                    typDistributions(3).GL_LocationID = lRoundLocationID
                    typDistributions(3).GL_PeriodID = typExtraLocal.GLPeriodID
                    typDistributions(3).JournalHeaderID = lHeaderID

                End If
            End If

            typExtraLocal = Nothing

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' After an exception this may hold unfilled entries; the caller's loop reads Amount on
        ' each element.
        Return typDistributions

    End Function

    ''' <summary>
    ''' Looks up the extra-income tax GL matrix and returns its account and location through the
    ''' ByRef arguments. It reports the problem and returns False when either comes back zero. The
    ''' -1 seeds are overwritten by whatever GetGLMatrix fills in.
    ''' </summary>
    Private Function GetTaxIncomeDetails(ByRef lTaxAccountID As Long, ByRef lTaxLocationID As Long, ByVal typConnection As clsConnectionVars) As Boolean

        Try
            Dim typMatrix As New cls_GLMatrixHeader

            typMatrix.GLMatrixCodeID = clsBankRecVariables.ExtraIncomeTaxMatrixID

            With typMatrix
                .GLMatrixDetail.LocationID = -1
                .GLMatrixDetail.AccountID = -1
            End With

            clsGLMatrix.GetGLMatrix(typMatrix, typConnection)

            lTaxAccountID = typMatrix.GLMatrixDetail.AccountID
            lTaxLocationID = typMatrix.GLMatrixDetail.LocationID

            If lTaxAccountID = 0 Or lTaxLocationID = 0 Then
                typConnection.chlHandler.MLMsg_Handler("clsBankReconciliation_1", MsgBoxStyle.Exclamation)
                Return False
            End If

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same lookup as GetTaxIncomeDetails, but for the extra-expense tax matrix and with its own
    ''' message key.
    ''' </summary>
    Private Function GetTaxExpenseDetails(ByRef lTaxAccountID As Long, ByRef lTaxLocationID As Long, ByVal typConnection As clsConnectionVars) As Boolean

        Try
            Dim typMatrix As New cls_GLMatrixHeader

            typMatrix.GLMatrixCodeID = clsBankRecVariables.ExtraExpenseTaxMatrixID

            With typMatrix
                .GLMatrixDetail.LocationID = -1
                .GLMatrixDetail.AccountID = -1
            End With

            clsGLMatrix.GetGLMatrix(typMatrix, typConnection)

            lTaxAccountID = typMatrix.GLMatrixDetail.AccountID
            lTaxLocationID = typMatrix.GLMatrixDetail.LocationID

            If lTaxAccountID = 0 Or lTaxLocationID = 0 Then
                typConnection.chlHandler.MLMsg_Handler("clsBankReconciliation_2", MsgBoxStyle.Exclamation)
                Return False
            End If

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Resets the status of every extra referenced by a journal's distribution lines, by distinct
    ''' DocumentRefID, so they can be distributed again. All updates run as one batch through
    ''' ExecTransaction. Returns False on a query error, a failed batch or an exception.
    ''' </summary>
    Public Shared Function CancelJournal(ByVal typJournal As cls_FMS_JournalHeader, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnResult As Boolean
        Try
            Dim sSQL As String = ""
            Dim typDS As DataSet
            Dim i As Integer
            Dim lRefID As Long

            Dim lStatusID As Long = typConnection.prmParameters.GetParamID("RECONCILIATION_EXTRA_STATUS", , CStr(1))

            sSQL = " SELECT Distinct DocumentRefID FROM FMS_DistributionDetail "
            sSQL &= " WHERE JournalHeaderID = " & typJournal.ID

            typDS = typConnection.dbcConnector.GetDataSet(sSQL)

            If typConnection.dbcConnector.DatasetIsEmpty(typDS) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Return False
            End If

            sSQL = ""

            ' Builds one batch so all status resets succeed or fail together.
            For i = 0 To typDS.Tables(0).Rows.Count - 1
                lRefID = typDS.Tables(0).Rows(i)("DocumentRefID")
                sSQL &= clsReconciliationExtra.GetSQL_UpdateStatus(lRefID, lStatusID, typConnection) & vbNewLine & vbNewLine
            Next

            blnResult = typConnection.dbcConnector.ExecTransaction(sSQL)

            If Not blnResult = True Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnResult
    End Function

    ''' <summary>
    ''' Returns True when the bank reconciliation has at least one linked extra in the status named
    ''' by the parameter. Query errors also return True so callers err on the side of blocking
    ''' updates. An exception falls through to False.
    ''' </summary>
    Public Shared Function ExistsDistributedReconcilationExtra(ByVal lBankReconciliationID As Long, ByVal typConnection As clsConnectionVars) As Boolean

        Try
            Dim sSQL As String = ""
            Dim typDS As DataSet

            Dim lStatusID As Long = typConnection.prmParameters.GetParamID("RECONCILIATION_EXTRA_STATUS", , CStr(2))
            Dim lDocumentRefType As Long = typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE", , CStr(15))

            ' TOP 1 is enough because only the presence of a row matters.
            sSQL &= " SELECT TOP 1 BRD.ID "
            sSQL &= " FROM [FMS_BankReconciliation_Detail] AS BRD"
            sSQL &= " INNER JOIN [FMS_ReconciliationExtra] AS BRE ON BRE.ID = BRD.ReferenceID"
            sSQL &= " WHERE BRD.[BankReconciliationID] = " & lBankReconciliationID
            sSQL &= " AND   BRD.ReferenceTypeID = " & lDocumentRefType
            sSQL &= " AND   BRE.StatusID = " & lStatusID

            typDS = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(typDS)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return True 'if error assume it exists so no updating if occurs
                Case YesNoType.No
                    Return True
                Case YesNoType.Yes
                    Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False
    End Function
End Class
