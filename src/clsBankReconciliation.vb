''' <summary>
''' This class builds the lists, save batches and lookups for bank, credit card and GL account
''' reconciliations. Each save is built as a single SQL batch that runs in order.
''' </summary>
Public Class clsBankReconciliation
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' This is set by the constructor and decides which column GetDetails returns as Code and
    ''' searches by.
    ''' </summary>
    Private _bUseReconciliationNo As Boolean

    ''' <summary>
    ''' Leaves _bUseReconciliationNo at False. GetDetails then returns StatementNo as Code, matches
    ''' codes against StatementNo, and can narrow a code search to one bank account through
    ''' sSearch1.
    ''' </summary>
    Public Sub New()

        MyBase.New()

    End Sub

    ''' <summary>
    ''' With bSearchByRecNo True, GetDetails selects and matches ReconciliationNo instead. The
    ''' sSearch1 bank account filter is never applied in that case, because it sits only in the
    ''' StatementNo branch.
    ''' </summary>
    Public Sub New(ByVal bSearchByRecNo As Boolean)

        MyBase.New()
        _bUseReconciliationNo = bSearchByRecNo

    End Sub

    ''' <summary>
    ''' The approved and posted IDs are written side by side into the IN list of the general journal
    ''' part, so a journal is listed only while its review status is one of the two. Both stay at 0
    ''' until InitialiseVar has run.
    ''' </summary>
    Private Shared _lJournalStatusID_Approved As Int64
    Private Shared _lJournalStatusID_Posted As Int64
    ''' <summary>
    ''' Unlike the other shared IDs, InitialiseVar never sets this one. GetSQL_CreditReconciliation
    ''' fills it on its first call, and the creditor invoice part compares StatusID against it to
    ''' drop cancelled invoices.
    ''' </summary>
    Private Shared _lInvCancelledStatusID As Int64

    ''' <summary>
    ''' Settings reader for the BANK_RECONCILIATION group. InitialiseVar creates it and reads the
    ''' default tax-free ID, the auto EFT setting and the POS consolidation setting through it.
    ''' </summary>
    Private Shared _typClientPref As clsDefaultValueVar
    ''' <summary>
    ''' Shared by every instance in the process. While it is False, each call to InitialiseVar
    ''' reloads every setting. Once it is True, later calls return at once.
    ''' </summary>
    Private Shared _bInitilised As Boolean = False
    ''' <summary>
    ''' Passed with _lDefaultTaxFreeID to GetTaxDetailFromBankRecExtra when Thai tax rows are built
    ''' for a reconciliation extra.
    ''' </summary>
    Private Shared _lDocTypeID As Int64
    Private Shared _lDefaultTaxFreeID As Int64
    ''' <summary>
    ''' Read in two builders. GetSQL_BankReconciliation adds the auto EFT part when it is True.
    ''' Under the same test, the creditor payment part adds the direct debit join and the IS NULL
    ''' filter.
    ''' </summary>
    Private Shared _bUseCreditorPaymentAutoEFT As Boolean = False
    ''' <summary>
    ''' Only direct debit registers with this status are listed in the auto EFT part. Only registers
    ''' with this status hide their creditor payments from the creditor payment part.
    ''' </summary>
    Private Shared _lDirectDebitRegisterStatusID_Created As Int64 = 0
    ''' <summary>
    ''' When True, the deposit part is added to the union, and the cash receipt and prompt payment
    ''' parts drop rows already attached to a deposit. Flipping it changes three builders at once.
    ''' </summary>
    Private Shared _bConsolidatePOSTransactions As Boolean = False

    ''' <summary>
    ''' Settings are loaded into shared fields once per process. Later calls keep the first values,
    ''' even when they pass a different connection.
    ''' </summary>
    Public Shared Sub InitialiseVar(ByVal typConnection As clsConnectionVars)

        ' An exception anywhere in this block goes to the handler and leaves _bInitilised False.
        ' Fields assigned before the failing line keep their new values, and the next call reloads
        ' all of them.
        Try
            'If the init variable has been already initialised, leave.
            If _bInitilised Then Exit Sub

            ' Created before the lookups below, because the tax-free, auto EFT and POS
            ' consolidation settings are all read through this object.
            _typClientPref = New clsDefaultValueVar(typConnection, "BANK_RECONCILIATION")

            ' Both journal IDs are found by searching JOURNAL_REVIEW_PROCESS_STATUS on NumField1.
            ' The journal part only ever uses them as a pair, in its IN list.
            _lJournalStatusID_Approved = typConnection.prmParameters.GetParamID("JOURNAL_REVIEW_PROCESS_STATUS", ManageParameters.SearchParam_Types.NumField1, 2)
            _lJournalStatusID_Posted = typConnection.prmParameters.GetParamID("JOURNAL_REVIEW_PROCESS_STATUS", ManageParameters.SearchParam_Types.NumField1, 3)


            ' The document reference type looked up here is handed to the Thai tax builder as
            ' _lDocTypeID. No other code here reads it.
            _lDocTypeID = typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE", ManageParameters.SearchParam_Types.NumField1, 15)
            ' Val gives 0 for an empty or non-numeric setting.
            _lDefaultTaxFreeID = Val(_typClientPref.GetValue("BR_DEFAULT_TAXFREE", clsDefaultValueVar.EnumReturnValue.DefaultValue))

            ' The register status found here goes into both the auto EFT WHERE clause and the
            ' direct debit join of the creditor payment part. Both parts therefore agree on which
            ' registers count.
            _lDirectDebitRegisterStatusID_Created = typConnection.prmParameters.GetParamID("DIRECTDEBITREGISTER_STATUS", ManageParameters.SearchParam_Types.NumField1, 0)
            ' Val turns the stored text into a number. An empty or non-numeric setting gives 0,
            ' which fails the comparison below unless the looked-up ID is also 0.
            Dim lUseCreditorPaymentAutoEFT As Int64 = Val(_typClientPref.GetValue("USE_CREDITOR_PAYMENT_AUTO_EFT", clsDefaultValueVar.EnumReturnValue.DefaultValue))
            Dim lNo As Int64 = clsParamVar.GetID(typConnection, "YESNO", 1)
            ' _bUseCreditorPaymentAutoEFT starts False and is set to True only here, when the
            ' setting equals the ID that GetID returns for YESNO and 1.
            If lUseCreditorPaymentAutoEFT = lNo Then
                _bUseCreditorPaymentAutoEFT = True
            End If
            ' When POS consolidation is on, deposits are listed as single rows and their receipts
            ' and prompt payments are hidden.
            If _typClientPref.GetValue_DefaultValue("CONSOLIDATE_POS_PAYMENT") = clsYesNoVar.Yes(typConnection) Then
                ' As with the auto EFT flag, nothing in this class sets it back to False within
                ' the process once it is True.
                _bConsolidatePOSTransactions = True
            End If

            ' The flag is set only after every lookup succeeds, so a failed load is tried again on
            ' the next call.
            _bInitilised = True
        Catch ex As Exception
            ' The handler reports the error, and then the Sub returns normally. The caller carries
            ' on with whatever shared fields were set before the failure.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' This builds an empty table with the same column names the reconciliation SQL returns, so a
    ''' new reconciliation binds the grid to the same shape as a loaded one.
    ''' </summary>
    Public Shared Function GetInitialisedDataview(ByVal typConnection As clsConnectionVars) As DataView
        ' Created outside the Try, so the view on the last line can still be built if an exception
        ' is raised partway through adding columns.
        Dim dsDataset As New DataSet
        Try

            ' A new DataSet holds no tables, so this test always passes here. "Table" becomes
            ' Tables(0), the table the returned view wraps.
            If dsDataset.Tables.Item("Table") Is Nothing Then dsDataset.Tables.Add("Table")


            ' The names and types mirror the 27 columns of the reconciliation query, but not all
            ' of their positions. Here TaxAmount and TaxRate follow ChequeNo, while the query puts
            ' them before PaymentMethodDesc. Code reading either shape should therefore use column
            ' names, not indexes.
            With dsDataset.Tables.Item("Table").Columns
                .Add("Select", GetType(System.Int32))
                .Add("TxnDate", GetType(System.DateTime))
                .Add("TxnDate_Statement", GetType(System.DateTime))
                .Add("TxnType", GetType(System.String))
                .Add("Reference", GetType(System.String))
                .Add("CreditorDebtor", GetType(System.String))
                .Add("Deposit", GetType(System.Double))
                .Add("Withdrawal", GetType(System.Double))
                .Add("PaymentMethodDesc", GetType(System.String))
                .Add("ChequeNo", GetType(System.String))
                .Add("TaxAmount", GetType(System.Double))
                .Add("TaxRate", GetType(System.Double))
                .Add("ReferenceID", GetType(System.Int64))
                .Add("ReferenceTypeID", GetType(System.Int64))
                .Add("ID", GetType(System.Int64))
                .Add("BankAccountID", GetType(System.Int64))
                .Add("GLAccountID", GetType(System.Int64))
                .Add("GLLocationID", GetType(System.Int64))
                .Add("ReconciliatedExtraStatusID", GetType(System.Int64))
                .Add("ReconciliationTypeID", GetType(System.Int64))
                .Add("DocNumber", GetType(System.String))
                .Add("RefCode", GetType(System.String))
                .Add("RefName", GetType(System.String))
                .Add("ABN", GetType(System.String))
                .Add("CompBranch", GetType(System.String))
                .Add("BAS_CategoryID", GetType(System.Int64))
                .Add("BasGSTFreeAmount", GetType(System.Double))


            End With
            ' Called only after every column has been added, so it sees the complete table.
            gcmlFunction.SetDefault(dsDataset, "Table")


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' On the normal path the returned view has the full column set and no rows. After an
        ' exception it has only the columns added before the failure.
        Return New DataView(dsDataset.Tables(0))
    End Function

    ''' <summary>
    ''' sCondition is passed unchanged to the header loader, so it must already be a complete
    ''' condition, such as the " WHERE [ID] = n" that the overload below builds.
    ''' </summary>
    Public Shared Function GetBankReconciliation(ByVal sCondition As String, ByVal bGetDetails As Boolean, ByVal typConnection As clsConnectionVars) As cls_FMS_BankReconciliation
        Dim BankRec As New cls_FMS_BankReconciliation

        Try
            ' This replaces the blank object created above. If the call throws, the caller
            ' receives that blank object.
            BankRec = clsFMS_BankReconciliation.GetFMS_BankReconciliation(sCondition, typConnection)
            With BankRec
                If bGetDetails Then
                    ' Details are loaded only when a header was found (ID > 0).
                    If .ID > 0 Then
                        .Details = clsFMS_BankReconciliation_Detail.GetFMS_BankReconciliation_Details(.ID, typConnection)
                    End If
                Else
                    ' Details becomes an empty array, not Nothing, so loops over Details.Length
                    ' run zero times.
                    ReDim .Details(-1)
                End If
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' An ID of 0 or less on the returned object is what this method itself takes to mean that
        ' no header was found.
        Return BankRec

    End Function

    ''' <summary>
    ''' Builds the condition from the ID and delegates, so both overloads share the same detail
    ''' loading rule. ChangeBankRecStatus calls this with bGetDetails False and gets an empty
    ''' Details array.
    ''' </summary>
    Public Shared Function GetBankReconciliation(ByVal lBankReconciliationID As Int64, ByVal bGetDetails As Boolean, ByVal typConnection As clsConnectionVars) As cls_FMS_BankReconciliation
        Dim BankReconciliation As New cls_FMS_BankReconciliation

        Try
            BankReconciliation = GetBankReconciliation(" WHERE [ID] = " & lBankReconciliationID, bGetDetails, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return BankReconciliation

    End Function

    ''' <summary>
    ''' Runs the same header query as the loaders but reads only the ID column of the first row.
    ''' When several headers match, which one comes first depends on the order the query returns.
    ''' </summary>
    Public Shared Function GetBankReconciliationID(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As Int64
        Dim lID As Int64 = 0
        Try
            Dim sSQL As String = ""
            sSQL = clsFMS_BankReconciliation.GetSQL_FMS_BankReconciliation(typConnection, sCondition)

            With typConnection
                Dim dsData As DataSet
                With .dbcConnector
                    dsData = .GetDataSet(sSQL)
                    ' DatasetIsEmpty gives three results: Error, True for no rows, and False for
                    ' at least one row. Only the False case reads a row, so Rows(0) is never read
                    ' from an empty table.
                    Select Case .DatasetIsEmpty(dsData)
                        Case DBConnector.TrueFalseErrorType.Error
                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                        Case DBConnector.TrueFalseErrorType.False
                            ' The first row's ID is returned. The result stays 0 when nothing
                            ' matches or an error occurs.
                            lID = Val(dsData.Tables(0).Rows(0).Item("ID").ToString)
                    End Select
                End With
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lID
    End Function

    ''' <summary>
    ''' grdGrid is passed ByRef, but only its DataSource property is set. The grid reference itself
    ''' is never replaced.
    ''' </summary>
    Public Shared Function LoadBankReconciliationDetailToGrid(ByRef grdGrid As ICSGrid.StdGrid, _
                                                           ByVal lBankReconciliationID As Int64, _
                                                           ByVal lBankAccountID As Int64, _
                                                           ByVal dteUpToDate As Date, _
                                                           ByVal typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try

            ' Any ID below 1, including 0 and negative values, is treated as a reconciliation that
            ' has not been saved.
            If lBankReconciliationID < 1 Then
                ' With no saved reconciliation the grid gets the empty table; otherwise it gets
                ' the list with saved lines ticked.
                grdGrid.DataSource = GetInitialisedDataview(typConnection)
            Else
                Dim sSQL As String = ""
                ' Passing True with the saved ID joins this reconciliation's detail rows. Saved
                ' lines then come back with Select 1, their own detail ID and their saved
                ' statement dates.
                sSQL = GetSQL_BankReconciliation(dteUpToDate, lBankAccountID, True, lBankReconciliationID, typConnection)
                With typConnection
                    grdGrid.DataSource = .dbcConnector.GetDataView(sSQL)
                End With
            End If

            ' Set only when no exception was raised while building the query and assigning the
            ' data source.
            bResult = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult

    End Function

    ''' <summary>
    ''' Lists the open items for a new reconciliation. No saved detail is joined, so every optional
    ''' row starts unticked and its ID column is 0.
    ''' </summary>
    Public Shared Function GetBankReconciliationDataview(ByVal dteUpToDate As Date, ByVal lBankAccountID As Int64, ByVal typConnection As clsConnectionVars) As DataView

        Dim dsData As New DataSet

        Try
            ' Passing 0 as the saved reconciliation ID means the extras part matches only detail
            ' rows whose BankReconciliationID is 0, because that part always joins on the ID it is
            ' given.
            dsData = typConnection.dbcConnector.GetDataSet(GetSQL_BankReconciliation(dteUpToDate, lBankAccountID, False, 0, typConnection))

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return New DataView(dsData.Tables(0))

    End Function

    Private Shared Function GetSQL_BankReconciliation(ByVal dteUpToDate As Date, ByVal lBankAccountID As Int64, ByVal bJoinPreBankRecDetail As Boolean, ByVal lPreBankRecID As Int64, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try

            ' Each part builder reads the shared flags and status IDs, so they are loaded here
            ' before any part is built. Callers therefore need not call InitialiseVar first.
            InitialiseVar(typConnection)
            ' Moving the cut-off to 23:59:59 lets the <= filters in every part include
            ' transactions stamped at any time on that day, for example a receipt entered at
            ' 14:30.
            dteUpToDate = New DateTime(dteUpToDate.Year, dteUpToDate.Month, dteUpToDate.Day, 23, 59, 59)

            '2011.08.05
            '-----------------------------------------------------------------------------------
            sSQL = " SELECT " & vbNewLine
            ' Every part joined by UNION ALL below must return the same 27 columns in the same
            ' order. UNION matches columns by position, and the names in the result come from the
            ' first part, the cash receipt query.
            sSQL &= " * " & vbNewLine
            ' The union is wrapped in a derived table named MainTable, so one ORDER BY can sort
            ' the combined rows from every part.
            sSQL &= " FROM " & vbNewLine
            sSQL &= " ( " & vbNewLine

            'Cash Receipt
            sSQL &= GetSQL_BankReconciliation_CashReceipt(bJoinPreBankRecDetail, lPreBankRecID, lBankAccountID, dteUpToDate, typConnection)
            ' UNION ALL keeps every row from every part and removes no duplicates. Two rows with
            ' equal values from different sources both appear.
            sSQL &= " UNION ALL" & vbNewLine

            'Creditor Payment
            sSQL &= GetSQL_BankReconciliation_CreditorPayment(bJoinPreBankRecDetail, lPreBankRecID, lBankAccountID, dteUpToDate, typConnection)
            sSQL &= " UNION ALL" & vbNewLine

            'Prompt Payment
            sSQL &= GetSQL_BankReconciliation_PromptPayment(bJoinPreBankRecDetail, lPreBankRecID, lBankAccountID, dteUpToDate, typConnection)
            sSQL &= " UNION ALL" & vbNewLine

            'General Journal / Month End Journal
            sSQL &= GetSQL_BankReconciliation_GeneralJournal(bJoinPreBankRecDetail, lPreBankRecID, lBankAccountID, dteUpToDate, typConnection)
            ' The reconciliation extra part that follows takes no bJoinPreBankRecDetail, and its
            ' arguments come in a different order from its siblings: bank account, date, then the
            ' saved reconciliation ID.
            sSQL &= " UNION ALL" & vbNewLine

            'Reconciliation Extra
            sSQL &= GetSQL_BankReconciliation_ReconciliationExtra(lBankAccountID, dteUpToDate, lPreBankRecID, typConnection)

            '2015.02.11
            '-----------------------------------------------------------------------------------
            'Auto EFT
            If _bUseCreditorPaymentAutoEFT Then
                sSQL &= " UNION ALL" & vbNewLine
                ' Auto EFT rows are listed only when the setting is on. The creditor payment part
                ' uses the same flag to hide payments that belong to a register, so the two must
                ' change together.
                sSQL &= GetSQL_BankReconciliation_AutoEFT(bJoinPreBankRecDetail, lPreBankRecID, lBankAccountID, dteUpToDate, typConnection)
            End If

            '2017.03.15
            '------------------------------------------------------------------------------------
            'Concolidate POS Transactions 
            If _bConsolidatePOSTransactions Then
                sSQL &= " UNION ALL" & vbNewLine
                ' The deposit part is added only when consolidation is on. This matches the
                ' BankDepositID = 0 and DepositID = 0 filters in the receipt and prompt payment
                ' parts, so the flag and those filters must change together.
                sSQL &= GetSQL_BankReconciliation_BankDeposit(bJoinPreBankRecDetail, lPreBankRecID, lBankAccountID, dteUpToDate, typConnection)
            End If

            sSQL &= " ) AS [MainTable] " & vbNewLine
            ' Only TxnDate is sorted, so rows that share a date come back in no guaranteed order
            ' among themselves.
            sSQL &= " ORDER BY [TxnDate] " & vbNewLine

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' After an exception, the string built so far is returned as it stands.
        Return sSQL

    End Function

    ''' <summary>
    ''' Builds the union part for direct debit registers: one row per register, with the register
    ''' total as the withdrawal. The Select column, statement date and detail join follow the same
    ''' pattern as the other payment parts.
    ''' </summary>
    Private Shared Function GetSQL_BankReconciliation_AutoEFT(ByVal bJoinPreBankRecDetail As Boolean, ByVal lPreBankRecID As Int64, ByVal lBankAccountID As Int64, ByVal dteUpToDate As Date, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Try


            Dim sSQLParts As String = ""
            ' ---------------------------------------------------------------
            '2. Auto EFT
            sSQLParts = ""
            sSQLParts &= " SELECT " & vbNewLine
            If bJoinPreBankRecDetail Then
                ' Select is 1 when the item is already saved on this reconciliation, so reopening
                ' it ticks the same lines. Without the join, every row starts unticked.
                sSQLParts &= "   CASE WHEN BRD.ID IS NOT NULL THEN " & vbNewLine
                ' The numbers 1 and 0 are concatenated into the SQL text as literals.
                sSQLParts &= "       " & 1 & vbNewLine
                sSQLParts &= "   ELSE " & vbNewLine
                sSQLParts &= "       " & 0 & vbNewLine
                sSQLParts &= "   END " & vbNewLine
                sSQLParts &= "   AS [Select] " & vbNewLine
            Else
                sSQLParts &= "   " & 0 & " AS [Select] " & vbNewLine
            End If
            sSQLParts &= "   , EFT.PaymentDate AS [TxnDate] " & vbNewLine
            If bJoinPreBankRecDetail Then
                ' For lines already on this reconciliation the saved statement date is kept.
                ' Otherwise the payment date is used.
                sSQLParts &= "  , CASE WHEN BRD.ID IS NOT NULL THEN " & vbNewLine
                sSQLParts &= "       BRD.StatementDate " & vbNewLine
                sSQLParts &= "   ELSE " & vbNewLine
                sSQLParts &= "       EFT.PaymentDate " & vbNewLine
                sSQLParts &= "   END " & vbNewLine
                sSQLParts &= "   AS [TxnDate_Statement] " & vbNewLine
            Else
                sSQLParts &= ", EFT.PaymentDate AS [TxnDate_Statement] " & vbNewLine
            End If
            ' The reference type description is written in as a quoted literal through Str2SQL.
            ' Every auto EFT row therefore shows the same text in TxnType and again in
            ' PaymentMethodDesc.
            sSQLParts &= "   , " & typConnection.dbcConnector.Str2SQL(clsBankRecVariables.BankRecReferenceType_Creditorpayment_AutoEFT.Description) & " AS [TxnType] " & vbNewLine
            sSQLParts &= "   , EFT.RegisterNo AS [Reference] " & vbNewLine
            ' A register row shows the bank account description in CreditorDebtor. GetSQL_MLField
            ' builds it from the BankAccount and BankAccount_ML joins below.
            sSQLParts &= "   , " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "BankAccount", "BankAccount_ML", "CreditorDebtor") & vbNewLine
            sSQLParts &= "   , 0 AS [Deposit] " & vbNewLine
            ' The register's TotalAmount is the single withdrawal for all of its payments. Those
            ' payments are kept out of the creditor payment part, so the money is not counted
            ' twice.
            sSQLParts &= "   , EFT.[TotalAmount] AS [Withdrawal] " & vbNewLine
            sSQLParts &= "   , 0 AS [TaxAmount] " & vbNewLine
            sSQLParts &= "   , 0 AS [TaxRate] " & vbNewLine
            sSQLParts &= "   , " & typConnection.dbcConnector.Str2SQL(clsBankRecVariables.BankRecReferenceType_Creditorpayment_AutoEFT.Description) & " AS [PaymentMethodDesc] " & vbNewLine
            sSQLParts &= "   , '' AS ChequeNo " & vbNewLine
            ' ReferenceID and ReferenceTypeID together identify the source row. On save, the type
            ' picks the branch and the flag table, and the ID goes into the WHERE clause of the
            ' flag update.
            sSQLParts &= "   , EFT.ID AS [ReferenceID] " & vbNewLine
            sSQLParts &= "   , " & clsBankRecVariables.BankRecReferenceType_Creditorpayment_AutoEFT.ID & " AS [ReferenceTypeID] " & vbNewLine
            If bJoinPreBankRecDetail Then
                sSQLParts &= "   , BRD.ID AS [ID] " & vbNewLine
            Else
                sSQLParts &= "   , 0 AS [ID] " & vbNewLine
            End If
            ' These zero and empty columns only hold positions so that the union lines up. The
            ' reconciliation extra part is the only one that fills them with real values.
            sSQLParts &= "   , 0 AS [BankAccountID] " & vbNewLine
            sSQLParts &= "   , 0 AS [GLAccountID] " & vbNewLine
            sSQLParts &= "   , 0 AS [GLLocationID] " & vbNewLine
            sSQLParts &= "   , 0 AS [ReconciliatedExtraStatusID] " & vbNewLine
            sSQLParts &= "   , 0 AS [ReconciliationTypeID] " & vbNewLine
            sSQLParts &= "   , '' AS [DocNumber] " & vbNewLine
            sSQLParts &= "   , '' AS [RefCode] " & vbNewLine
            sSQLParts &= "   , '' AS [RefName] " & vbNewLine
            sSQLParts &= "   , '' AS [ABN] " & vbNewLine
            sSQLParts &= "   , '' AS [CompBranch] " & vbNewLine
            sSQLParts &= "   , 0 AS [BAS_CategoryID] " & vbNewLine
            sSQLParts &= "   , 0 AS [BasGSTFreeAmount] " & vbNewLine
            sSQLParts &= " FROM " & vbNewLine
            sSQLParts &= "   [FMS_DirectDebitHeader] EFT " & vbNewLine
            sSQLParts &= "   LEFT JOIN [FMS_BankAccount] BankAccount ON EFT.BankAccountID = BankAccount.ID " & vbNewLine
            sSQLParts &= "   LEFT JOIN [FMS_BankAccount_ML] BankAccount_ML ON BankAccount.ID = BankAccount_ML.BankAccountID " & vbNewLine
            If bJoinPreBankRecDetail Then
                ' The join is limited to lPreBankRecID, so detail rows from other reconciliations
                ' do not mark a row as selected.
                sSQLParts &= "   LEFT JOIN [FMS_BankReconciliation_Detail] AS [BRD] ON (EFT.ID = BRD.ReferenceID"
                sSQLParts &= " AND BRD.ReferenceTypeID = " & clsBankRecVariables.BankRecReferenceType_Creditorpayment_AutoEFT.ID
                sSQLParts &= " AND BRD.BankReconciliationID = " & lPreBankRecID & ") " & vbNewLine
            End If

            sSQLParts &= " WHERE " & vbNewLine
            ' Registers already reconciled are left out. Saving an auto EFT line sets this flag on
            ' FMS_DirectDebitHeader through GetSQL_UpdateReconciliationFlag, and removing or
            ' cancelling the line resets it.
            sSQLParts &= " ReconciliatedFlag = " & 0 & vbNewLine
            ' Date2SQL writes the end-of-day cut-off set in GetSQL_BankReconciliation as a SQL
            ' date literal.
            sSQLParts &= " AND [PaymentDate] <= " & typConnection.dbcConnector.Date2SQL(dteUpToDate) & vbNewLine
            sSQLParts &= " AND EFT.BankAccountID = " & lBankAccountID & vbNewLine
            ' A register with any status other than the created status is not listed.
            sSQLParts &= " AND EFT.StatusID = " & _lDirectDebitRegisterStatusID_Created & vbNewLine

            sSQL = sSQLParts

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds the union part for POS bank deposits: one row per deposit, with a net amount worked
    ''' out from the receipts, prompt payments and till transactions linked to it. It is added only
    ''' when POS consolidation is on.
    ''' </summary>
    Private Shared Function GetSQL_BankReconciliation_BankDeposit(ByVal bJoinPreBankRecDetail As Boolean, ByVal lPreBankRecID As Int64, ByVal lBankAccountID As Int64, ByVal dteUpToDate As Date, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Try

            '----------------------------------------------------------------------------------
            'TOTAL [FMS_CASHRECEIPTSHEADER.TOTALAMOUNT] + [FMS_PROMPTPAYMENT.AMOUNT]

            '----------------------------------------------------------------------------------

            Dim sSQLParts As String = ""

            sSQLParts = ""
            sSQLParts &= " SELECT " & vbNewLine
            If bJoinPreBankRecDetail Then
                sSQLParts &= "   CASE WHEN BRD.ID IS NOT NULL THEN " & vbNewLine
                sSQLParts &= "       " & 1 & vbNewLine
                sSQLParts &= "   ELSE " & vbNewLine
                sSQLParts &= "       " & 0 & vbNewLine
                sSQLParts &= "   END " & vbNewLine
                sSQLParts &= "   AS [Select] " & vbNewLine
            Else
                sSQLParts &= "   " & 0 & " AS [Select] " & vbNewLine
            End If
            ' The deposit's ReceiptDate serves as the transaction date. It is also the statement
            ' date, unless a saved detail row gives one.
            sSQLParts &= "   , Deposit.ReceiptDate AS [TxnDate] " & vbNewLine
            If bJoinPreBankRecDetail Then
                sSQLParts &= "  , CASE WHEN BRD.ID IS NOT NULL THEN " & vbNewLine
                sSQLParts &= "       BRD.StatementDate " & vbNewLine
                sSQLParts &= "   ELSE " & vbNewLine
                sSQLParts &= "       Deposit.ReceiptDate  " & vbNewLine
                sSQLParts &= "   END " & vbNewLine
                sSQLParts &= "   AS [TxnDate_Statement] " & vbNewLine
            Else
                sSQLParts &= ", Deposit.ReceiptDate AS [TxnDate_Statement] " & vbNewLine
            End If
            sSQLParts &= "   , " & typConnection.dbcConnector.Str2SQL(clsBankRecVariables.BankRecReferenceType_BankDeposit.Description) & " AS [TxnType] " & vbNewLine
            sSQLParts &= "   , Deposit.DepositNo AS [Reference] " & vbNewLine
            ' The warehouse description fills CreditorDebtor. With no matching warehouse, the LEFT
            ' JOIN leaves it NULL.
            sSQLParts &= "   , WMS_Warehouse.Description AS CreditorDebtor" & vbNewLine
            ' Deposit = receipts total − prompt payments − till transactions linked to this
            ' deposit. For example, receipts of 500, prompt payments of 50 and till transactions
            ' of 20 give 430. SUM skips the NULL from a subquery that matches no rows, so a
            ' deposit with receipts only still gets its amount.
            sSQLParts &= "   , (SELECT SUM(Amount) AS Amount FROM "
            sSQLParts &= vbTab & "( "
            sSQLParts &= vbTab & "   SELECT SUM(TotalAmount) AS Amount FROM FMS_CashReceiptsHeader WHERE BankDepositID = Deposit.ID "
            sSQLParts &= vbTab & "   UNION ALL "
            sSQLParts &= vbTab & "   SELECT SUM(Amount * -1) AS Amount FROM FMS_PromptPayment WHERE DepositID = Deposit.ID "
            sSQLParts &= vbTab & "   UNION ALL "
            sSQLParts &= vbTab & "   SELECT SUM(Amount * -1) AS Amount FROM TillTransaction WHERE DepositID = Deposit.ID "
            ' The inner subquery is correlated on Deposit.ID, so the sum is worked out separately
            ' for each deposit row. If all three inner sums are NULL, the Deposit column is NULL.
            sSQLParts &= ") AS InnerLines) AS [Deposit] " & vbNewLine
            sSQLParts &= "   , 0 AS [Withdrawal] " & vbNewLine
            sSQLParts &= "   , 0 AS [TaxAmount] " & vbNewLine
            sSQLParts &= "   , 0 AS [TaxRate] " & vbNewLine
            ' Unlike the receipt and payment parts, the payment type description is taken straight
            ' from Param, with no translated fallback.
            sSQLParts &= "   , P_PaymentType.Description AS [PaymentMethodDesc] " & vbNewLine
            sSQLParts &= "   , '' AS ChequeNo " & vbNewLine
            sSQLParts &= "   , Deposit.ID AS [ReferenceID] " & vbNewLine
            ' GetSQL_UpdateReconciliationFlag maps this type ID to FMS_BankDeposit and its
            ' IsReconciled column.
            sSQLParts &= "   , " & clsBankRecVariables.BankRecReferenceType_BankDeposit.ID & " AS [ReferenceTypeID] " & vbNewLine
            If bJoinPreBankRecDetail Then
                sSQLParts &= "   , BRD.ID AS [ID] " & vbNewLine
            Else
                sSQLParts &= "   , 0 AS [ID] " & vbNewLine
            End If
            sSQLParts &= "   , 0 AS [BankAccountID] " & vbNewLine
            sSQLParts &= "   , 0 AS [GLAccountID] " & vbNewLine
            sSQLParts &= "   , 0 AS [GLLocationID] " & vbNewLine
            sSQLParts &= "   , 0 AS [ReconciliatedExtraStatusID] " & vbNewLine
            sSQLParts &= "   , 0 AS [ReconciliationTypeID] " & vbNewLine
            sSQLParts &= "   , '' AS [DocNumber] " & vbNewLine
            sSQLParts &= "   , '' AS [RefCode] " & vbNewLine
            sSQLParts &= "   , '' AS [RefName] " & vbNewLine
            sSQLParts &= "   , '' AS [ABN] " & vbNewLine
            sSQLParts &= "   , '' AS [CompBranch] " & vbNewLine
            sSQLParts &= "   , 0 AS [BAS_CategoryID] " & vbNewLine
            sSQLParts &= "   , 0 AS [BasGSTFreeAmount] " & vbNewLine

            sSQLParts &= " FROM " & vbNewLine
            sSQLParts &= "   [FMS_BankDeposit] AS Deposit " & vbNewLine

            sSQLParts &= "   LEFT JOIN [FMS_BankAccount] BankAccount ON Deposit.BankAccountID = BankAccount.ID  " & vbNewLine
            sSQLParts &= "   LEFT JOIN [FMS_BankAccount_ML] BankAccount_ML ON BankAccount.ID = BankAccount_ML.BankAccountID " & vbNewLine

            If bJoinPreBankRecDetail Then
                sSQLParts &= "   LEFT JOIN [FMS_BankReconciliation_Detail] AS [BRD] ON (Deposit.ID = BRD.ReferenceID "
                sSQLParts &= " AND BRD.ReferenceTypeID = " & clsBankRecVariables.BankRecReferenceType_BankDeposit.ID
                sSQLParts &= " AND BRD.BankReconciliationID = " & lPreBankRecID & ") " & vbNewLine
            End If

            ' The LEFT JOIN keeps deposits that have no matching payment type. PaymentMethodDesc
            ' is then NULL.
            sSQLParts &= " LEFT JOIN Param AS P_PaymentType ON P_PaymentType.ID = Deposit.PaymentTypeID "
            sSQLParts &= " LEFT JOIN WMS_Warehouse ON WMS_Warehouse.ID = Deposit.WarehouseID "

            sSQLParts &= " WHERE " & vbNewLine
            ' Deposits use IsReconciled rather than ReconciliatedFlag. This is the same column the
            ' save and cancel batches set for this reference type.
            sSQLParts &= " Deposit.IsReconciled = " & 0 & vbNewLine
            sSQLParts &= " AND Deposit.[ReceiptDate] <= " & typConnection.dbcConnector.Date2SQL(dteUpToDate) & vbNewLine
            sSQLParts &= " AND Deposit.BankAccountID = " & lBankAccountID & vbNewLine

            sSQL = sSQLParts

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds the union part for cash receipts on the bank account: one row per receipt header,
    ''' with its TotalAmount as the deposit and no tax values.
    ''' </summary>
    Private Shared Function GetSQL_BankReconciliation_CashReceipt(ByVal bJoinPreBankRecDetail As Boolean, ByVal lPreBankRecID As Int64, ByVal lBankAccountID As Int64, ByVal dteUpToDate As Date, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try

            Dim sSQLParts As String = ""
            ' ---------------------------------------------------------------
            '1. Cash Receipt
            sSQLParts = ""
            sSQLParts &= " SELECT " & vbNewLine
            If bJoinPreBankRecDetail Then
                sSQLParts &= "   CASE WHEN BRD.ID IS NOT NULL THEN " & vbNewLine
                sSQLParts &= "       " & 1 & vbNewLine
                sSQLParts &= "   ELSE " & vbNewLine
                sSQLParts &= "       " & 0 & vbNewLine
                sSQLParts &= "   END " & vbNewLine
                sSQLParts &= "   AS [Select] " & vbNewLine
            Else
                sSQLParts &= "   " & 0 & " AS [Select] " & vbNewLine
            End If
            sSQLParts &= "   , Debit.ReceiptDate AS [TxnDate] " & vbNewLine
            ' Cash receipts always show their own receipt date as the statement date, even when
            ' they are saved on a reconciliation.
            sSQLParts &= "   , Debit.ReceiptDate AS [TxnDate_Statement] " & vbNewLine
            ' TxnType is the cash receipt reference type description, quoted through Str2SQL.
            sSQLParts &= "   , " & typConnection.dbcConnector.Str2SQL(clsBankRecVariables.BankRecReferenceType_CashReceipt.Description) & " AS [TxnType] " & vbNewLine
            sSQLParts &= "   , Debit.ReceiptNo AS [Reference] " & vbNewLine
            ' The debtor name comes through GetSQL_MLField over the Debtor and Debtor_ML joins,
            ' and the Debtor_ML join is limited to the current language.
            sSQLParts &= "   , " & clsCommonFunctions.GetSQL_MLField(typConnection, "DebtorName", "Debtor", "Debtor_ML", "CreditorDebtor") & vbNewLine
            sSQLParts &= "   , Debit.[TotalAmount] AS [Deposit] " & vbNewLine
            sSQLParts &= "   , 0 AS [Withdrawal] " & vbNewLine
            sSQLParts &= "   , 0 AS [TaxAmount] " & vbNewLine
            sSQLParts &= "   , 0 AS [TaxRate] " & vbNewLine
            ' The translated payment method description is used when a Param_ML row exists for the
            ' current language. Otherwise the base Param description is used.
            sSQLParts &= "   , CASE WHEN P_PaymentMethod_ML.ID IS NULL THEN " & vbNewLine
            sSQLParts &= "       P_PaymentMethod.Description " & vbNewLine
            sSQLParts &= "   ELSE " & vbNewLine
            sSQLParts &= "       P_PaymentMethod_ML.Description " & vbNewLine
            sSQLParts &= "   END AS PaymentMethodDesc " & vbNewLine
            sSQLParts &= "   , '' AS ChequeNo " & vbNewLine
            sSQLParts &= "   , Debit.ID AS [ReferenceID] " & vbNewLine
            ' When the line is saved, this receipt type ID maps to
            ' FMS_CashReceiptsHeader.ReconciliatedFlag.
            sSQLParts &= "   , " & clsBankRecVariables.BankRecReferenceType_CashReceipt.ID & " AS [ReferenceTypeID] " & vbNewLine
            If bJoinPreBankRecDetail Then
                sSQLParts &= "   , BRD.ID AS [ID] " & vbNewLine
            Else
                sSQLParts &= "   , 0 AS [ID] " & vbNewLine
            End If
            sSQLParts &= "   , 0 AS [BankAccountID] " & vbNewLine
            sSQLParts &= "   , 0 AS [GLAccountID] " & vbNewLine
            sSQLParts &= "   , 0 AS [GLLocationID] " & vbNewLine
            sSQLParts &= "   , 0 AS [ReconciliatedExtraStatusID] " & vbNewLine
            sSQLParts &= "   , 0 AS [ReconciliationTypeID] " & vbNewLine
            sSQLParts &= "   , '' AS [DocNumber] " & vbNewLine
            sSQLParts &= "   , '' AS [RefCode] " & vbNewLine
            sSQLParts &= "   , '' AS [RefName] " & vbNewLine
            sSQLParts &= "   , '' AS [ABN] " & vbNewLine
            sSQLParts &= "   , '' AS [CompBranch] " & vbNewLine
            sSQLParts &= "   , 0 AS [BAS_CategoryID] " & vbNewLine
            sSQLParts &= "   , 0 AS [BasGSTFreeAmount] " & vbNewLine
            sSQLParts &= " FROM " & vbNewLine
            sSQLParts &= "   [FMS_CashReceiptsHeader] AS [Debit] " & vbNewLine
            sSQLParts &= "   LEFT JOIN [Debtor]    ON Debit.CustomerID = Debtor.ID " & vbNewLine
            ' The language test sits inside the ON clause, so a receipt whose debtor has no row in
            ' the current language is still listed rather than dropped.
            sSQLParts &= "   LEFT JOIN [Debtor_ML] ON (Debtor.ID = Debtor_ML.DebtorID AND Debtor_ML.[LanguageID] = " & sysInfo.CurrentLanguageID & ") " & vbNewLine
            sSQLParts &= "   LEFT JOIN Param AS P_PaymentMethod ON P_PaymentMethod.ID = Debit.PaymentMethodID " & vbNewLine
            sSQLParts &= "   LEFT JOIN Param_ML AS P_PaymentMethod_ML ON (P_PaymentMethod_ML.ParamID = P_PaymentMethod.ID "
            sSQLParts &= "   AND P_PaymentMethod_ML.LanguageID = " & sysInfo.CurrentLanguageID & " ) " & vbNewLine
            If bJoinPreBankRecDetail Then
                ' The detail join is limited to this reference type and this reconciliation, so a
                ' receipt saved on another reconciliation does not come back ticked.
                sSQLParts &= "   LEFT JOIN [FMS_BankReconciliation_Detail] AS [BRD] ON (Debit.ID = BRD.ReferenceID AND BRD.ReferenceTypeID = " & clsBankRecVariables.BankRecReferenceType_CashReceipt.ID & " AND BRD.BankReconciliationID = " & lPreBankRecID & ") " & vbNewLine
            End If
            sSQLParts &= " WHERE " & vbNewLine
            ' Only rows with an empty FolioNo are listed. The creditor payment, journal and
            ' credit-side payment parts and GetLastStatementClosingBalance apply the same test.
            sSQLParts &= " FolioNo = '' " & vbNewLine
            sSQLParts &= " AND ReconciliatedFlag = " & 0 & vbNewLine
            sSQLParts &= " AND [ReceiptDate] <= " & typConnection.dbcConnector.Date2SQL(dteUpToDate) & vbNewLine
            ' Limits the list to receipts on the chosen bank account.
            sSQLParts &= " AND BankAccountID = " & lBankAccountID & vbNewLine

            '2017.03.15
            '----------------------------------------------------------------------------------------------------------------
            If _bConsolidatePOSTransactions Then
                ' With POS consolidation on, receipts already grouped into a bank deposit are left
                ' out here. They are counted through the deposit row, so they are not listed
                ' twice.
                sSQLParts &= " AND BankDepositID = 0 "
            End If

            sSQL = sSQLParts

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds the union part for creditor payments from the bank account: one row per payment, with
    ''' its TotalAmount as the withdrawal and its cheque number when it has one.
    ''' </summary>
    Private Shared Function GetSQL_BankReconciliation_CreditorPayment(ByVal bJoinPreBankRecDetail As Boolean, ByVal lPreBankRecID As Int64, ByVal lBankAccountID As Int64, ByVal dteUpToDate As Date, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try

            Dim sSQLParts As String = ""
            ' ---------------------------------------------------------------
            '2. Creditor Payment
            sSQLParts = ""
            sSQLParts &= " SELECT " & vbNewLine
            If bJoinPreBankRecDetail Then
                sSQLParts &= "   CASE WHEN BRD.ID IS NOT NULL THEN " & vbNewLine
                sSQLParts &= "       " & 1 & vbNewLine
                sSQLParts &= "   ELSE " & vbNewLine
                sSQLParts &= "       " & 0 & vbNewLine
                sSQLParts &= "   END " & vbNewLine
                sSQLParts &= "   AS [Select] " & vbNewLine
            Else
                sSQLParts &= "   " & 0 & " AS [Select] " & vbNewLine
            End If
            ' PaymentDate gives the transaction date, and also the statement date unless a saved
            ' detail row supplies one.
            sSQLParts &= "   , CreditorPayment.PaymentDate AS [TxnDate] " & vbNewLine
            If bJoinPreBankRecDetail Then
                sSQLParts &= "  , CASE WHEN BRD.ID IS NOT NULL THEN " & vbNewLine
                sSQLParts &= "       BRD.StatementDate " & vbNewLine
                sSQLParts &= "   ELSE " & vbNewLine
                sSQLParts &= "       CreditorPayment.PaymentDate " & vbNewLine
                sSQLParts &= "   END " & vbNewLine
                sSQLParts &= "   AS [TxnDate_Statement] " & vbNewLine
            Else
                sSQLParts &= ", CreditorPayment.PaymentDate AS [TxnDate_Statement] " & vbNewLine
            End If
            sSQLParts &= "   , " & typConnection.dbcConnector.Str2SQL(clsBankRecVariables.BankRecReferenceType_Creditorpayment.Description) & " AS [TxnType] " & vbNewLine
            sSQLParts &= "   , CreditorPayment.PaymentNo AS [Reference] " & vbNewLine
            sSQLParts &= "   , " & clsCommonFunctions.GetSQL_MLField(typConnection, "Name", "Creditor", "Creditor_ML", "CreditorDebtor") & vbNewLine
            sSQLParts &= "   , 0 AS [Deposit] " & vbNewLine
            sSQLParts &= "   , CreditorPayment.[TotalAmount] AS [Withdrawal] " & vbNewLine
            sSQLParts &= "   , 0 AS [TaxAmount] " & vbNewLine
            sSQLParts &= "   , 0 AS [TaxRate] " & vbNewLine
            sSQLParts &= "   , CASE WHEN P_PaymentMethod_ML.ID IS NULL THEN " & vbNewLine
            sSQLParts &= "       P_PaymentMethod.Description " & vbNewLine
            sSQLParts &= "   ELSE " & vbNewLine
            sSQLParts &= "       P_PaymentMethod_ML.Description " & vbNewLine
            sSQLParts &= "   END AS PaymentMethodDesc " & vbNewLine
            ' FMS_ChequeRegister is LEFT JOINed on the payment's ChequeID, so a payment without a
            ' cheque shows a NULL ChequeNo.
            sSQLParts &= "   , FMS_ChequeRegister.ChequeNo " & vbNewLine
            sSQLParts &= "   , CreditorPayment.ID AS [ReferenceID] " & vbNewLine
            sSQLParts &= "   , " & clsBankRecVariables.BankRecReferenceType_Creditorpayment.ID & " AS [ReferenceTypeID] " & vbNewLine
            If bJoinPreBankRecDetail Then
                sSQLParts &= "   , BRD.ID AS [ID] " & vbNewLine
            Else
                sSQLParts &= "   , 0 AS [ID] " & vbNewLine
            End If
            sSQLParts &= "   , 0 AS [BankAccountID] " & vbNewLine
            sSQLParts &= "   , 0 AS [GLAccountID] " & vbNewLine
            sSQLParts &= "   , 0 AS [GLLocationID] " & vbNewLine
            sSQLParts &= "   , 0 AS [ReconciliatedExtraStatusID] " & vbNewLine
            sSQLParts &= "   , 0 AS [ReconciliationTypeID] " & vbNewLine
            sSQLParts &= "   , '' AS [DocNumber] " & vbNewLine
            sSQLParts &= "   , '' AS [RefCode] " & vbNewLine
            sSQLParts &= "   , '' AS [RefName] " & vbNewLine
            sSQLParts &= "   , '' AS [ABN] " & vbNewLine
            sSQLParts &= "   , '' AS [CompBranch] " & vbNewLine
            sSQLParts &= "   , 0 AS [BAS_CategoryID] " & vbNewLine
            sSQLParts &= "   , 0 AS [BasGSTFreeAmount] " & vbNewLine

            sSQLParts &= " FROM " & vbNewLine
            sSQLParts &= "   [FMS_CreditorPaymentsHeader] AS [CreditorPayment] " & vbNewLine
            sSQLParts &= "   LEFT JOIN [Creditor]    ON CreditorPayment.CreditorID = Creditor.ID " & vbNewLine
            sSQLParts &= "   LEFT JOIN [Creditor_ML] ON (Creditor.ID = Creditor_ML.CreditorID AND Creditor_ML.[LanguageID] = " & sysInfo.CurrentLanguageID & ") " & vbNewLine
            sSQLParts &= "   LEFT JOIN Param AS P_PaymentMethod ON P_PaymentMethod.ID = CreditorPayment.PaymentMethodID " & vbNewLine
            sSQLParts &= "   LEFT JOIN Param_ML AS P_PaymentMethod_ML ON (P_PaymentMethod_ML.ParamID = P_PaymentMethod.ID "
            sSQLParts &= "   AND P_PaymentMethod_ML.LanguageID = " & sysInfo.CurrentLanguageID & " ) " & vbNewLine
            ' This is the same ChequeID link that GetSQL_UpdateChequePresentation follows when it
            ' sets presented dates.
            sSQLParts &= "   LEFT JOIN [FMS_ChequeRegister] ON FMS_ChequeRegister.ID = CreditorPayment.ChequeID " & vbNewLine
            If bJoinPreBankRecDetail Then
                sSQLParts &= "   LEFT JOIN [FMS_BankReconciliation_Detail] AS [BRD] ON (CreditorPayment.ID = BRD.ReferenceID"
                sSQLParts &= " AND BRD.ReferenceTypeID = " & clsBankRecVariables.BankRecReferenceType_Creditorpayment.ID
                ' Limited to the creditor payment type and this reconciliation, so only this
                ' reconciliation's saved lines come back ticked.
                sSQLParts &= " AND BRD.BankReconciliationID = " & lPreBankRecID & ") " & vbNewLine
            End If

            ' With auto EFT on, each creditor payment is joined to any created direct debit
            ' register that has not been reconciled.
            If _bUseCreditorPaymentAutoEFT Then
                sSQLParts &= "   LEFT JOIN  " & vbNewLine
                ' The inner join between register detail and header sits inside the parentheses
                ' and is LEFT JOINed as one unit. A payment with no matching created, unreconciled
                ' register therefore keeps NULL in every register column.
                sSQLParts &= "      (           [FMS_DirectDebitDetail] " & vbNewLine
                sSQLParts &= "       INNER JOIN [FMS_DirectDebitHeader] ON " & vbNewLine
                sSQLParts &= "             (    FMS_DirectDebitDetail.DirectDebitHeaderID = FMS_DirectDebitHeader.ID " & vbNewLine
                sSQLParts &= "              AND FMS_DirectDebitHeader.StatusID = " & _lDirectDebitRegisterStatusID_Created & vbNewLine
                ' Registers already reconciled do not hide their payments in this list.
                sSQLParts &= "              AND FMS_DirectDebitHeader.ReconciliatedFlag <> " & 1 & vbNewLine
                sSQLParts &= "             ) "
                sSQLParts &= "      ) ON CreditorPayment.ID = FMS_DirectDebitDetail.CreditorPaymentID " & vbNewLine
            End If

            sSQLParts &= " WHERE " & vbNewLine
            sSQLParts &= " FolioNo = '' " & vbNewLine
            ' The column is qualified with CreditorPayment. FMS_DirectDebitHeader, joined above
            ' when auto EFT is on, has its own ReconciliatedFlag, and an unqualified name would
            ' then be ambiguous.
            sSQLParts &= " AND CreditorPayment.ReconciliatedFlag = " & 0 & vbNewLine
            sSQLParts &= " AND CreditorPayment.[PaymentDate] <= " & typConnection.dbcConnector.Date2SQL(dteUpToDate) & vbNewLine
            sSQLParts &= " AND CreditorPayment.BankAccountID = " & lBankAccountID & vbNewLine
            If _bUseCreditorPaymentAutoEFT Then
                ' Payments that belong to such a register are dropped here, and the register is
                ' reconciled as one row in the auto EFT part. Payments with no such register still
                ' pass, because the LEFT JOIN leaves the register ID NULL.
                sSQLParts &= " AND FMS_DirectDebitHeader.ID IS NULL " & vbNewLine
            End If

            sSQL = sSQLParts

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds the union part for prompt payments on the bank account: one row per distributed
    ''' payment, with its Amount as the withdrawal.
    ''' </summary>
    Private Shared Function GetSQL_BankReconciliation_PromptPayment(ByVal bJoinPreBankRecDetail As Boolean, ByVal lPreBankRecID As Int64, ByVal lBankAccountID As Int64, ByVal dteUpToDate As Date, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Try


            Dim sSQLParts As String = ""
            ' ---------------------------------------------------------------
            '3. Prompt Payment
            sSQLParts = ""
            sSQLParts &= " SELECT " & vbNewLine
            If bJoinPreBankRecDetail Then
                sSQLParts &= "   CASE WHEN BRD.ID IS NOT NULL THEN " & vbNewLine
                sSQLParts &= "       " & 1 & vbNewLine
                sSQLParts &= "   ELSE " & vbNewLine
                sSQLParts &= "       " & 0 & vbNewLine
                sSQLParts &= "   END " & vbNewLine
                sSQLParts &= "   AS [Select] " & vbNewLine
            Else
                sSQLParts &= "   " & 0 & " AS [Select] " & vbNewLine
            End If
            sSQLParts &= "   , PromptPay.PaymentDate AS [TxnDate] " & vbNewLine
            If bJoinPreBankRecDetail Then
                sSQLParts &= "  , CASE WHEN BRD.ID IS NOT NULL THEN " & vbNewLine
                sSQLParts &= "       BRD.StatementDate " & vbNewLine
                sSQLParts &= "   ELSE " & vbNewLine
                sSQLParts &= "       PromptPay.PaymentDate " & vbNewLine
                sSQLParts &= "   END " & vbNewLine
                sSQLParts &= "   AS [TxnDate_Statement] " & vbNewLine
            Else
                sSQLParts &= ", PromptPay.PaymentDate AS [TxnDate_Statement] " & vbNewLine
            End If
            sSQLParts &= "   , " & typConnection.dbcConnector.Str2SQL(clsBankRecVariables.BankRecReferenceType_PromptPay.Description) & " AS [TxnType] " & vbNewLine
            sSQLParts &= "   , PromptPay.PaymentNo AS [Reference] " & vbNewLine
            ' This column has no alias. It still ends up in CreditorDebtor because the union takes
            ' its column names from the first SELECT.
            sSQLParts &= "   , PromptPay.PayeeName"
            sSQLParts &= "   , 0 AS [Deposit] " & vbNewLine
            sSQLParts &= "   , PromptPay.[Amount] AS [Withdrawal] " & vbNewLine
            sSQLParts &= "   , 0 AS [TaxAmount] " & vbNewLine
            sSQLParts &= "   , 0 AS [TaxRate] " & vbNewLine
            sSQLParts &= "   , CASE WHEN P_PaymentMethod_ML.ID IS NULL THEN " & vbNewLine
            sSQLParts &= "       P_PaymentMethod.Description " & vbNewLine
            sSQLParts &= "   ELSE " & vbNewLine
            sSQLParts &= "       P_PaymentMethod_ML.Description " & vbNewLine
            sSQLParts &= "   END AS PaymentMethodDesc " & vbNewLine
            ' ChequeNo comes from the cheque register row whose PromptPaymentID points at this
            ' payment. When there is no such row, it is NULL.
            sSQLParts &= "   , FMS_ChequeRegister.ChequeNo " & vbNewLine
            sSQLParts &= "   , PromptPay.ID AS [ReferenceID] " & vbNewLine
            sSQLParts &= "   , " & clsBankRecVariables.BankRecReferenceType_PromptPay.ID & " AS [ReferenceTypeID] " & vbNewLine
            If bJoinPreBankRecDetail Then
                sSQLParts &= "   , BRD.ID AS [ID] " & vbNewLine
            Else
                sSQLParts &= "   , 0 AS [ID] " & vbNewLine
            End If
            sSQLParts &= "   , 0 AS [BankAccountID] " & vbNewLine
            sSQLParts &= "   , 0 AS [GLAccountID] " & vbNewLine
            sSQLParts &= "   , 0 AS [GLLocationID] " & vbNewLine
            sSQLParts &= "   , 0 AS [ReconciliatedExtraStatusID] " & vbNewLine
            sSQLParts &= "   , 0 AS [ReconciliationTypeID] " & vbNewLine
            sSQLParts &= "   , '' AS [DocNumber] " & vbNewLine
            sSQLParts &= "   , '' AS [RefCode] " & vbNewLine
            sSQLParts &= "   , '' AS [RefName] " & vbNewLine
            sSQLParts &= "   , '' AS [ABN] " & vbNewLine
            sSQLParts &= "   , '' AS [CompBranch] " & vbNewLine
            sSQLParts &= "   , 0 AS [BAS_CategoryID] " & vbNewLine
            sSQLParts &= "   , 0 AS [BasGSTFreeAmount] " & vbNewLine
            sSQLParts &= " FROM " & vbNewLine
            sSQLParts &= "   [FMS_PromptPayment] AS [PromptPay] " & vbNewLine
            sSQLParts &= "   LEFT JOIN Param AS P_PaymentMethod ON P_PaymentMethod.ID = PromptPay.PaymentMethodID " & vbNewLine
            sSQLParts &= "   LEFT JOIN Param_ML AS P_PaymentMethod_ML ON (P_PaymentMethod_ML.ParamID = P_PaymentMethod.ID "
            sSQLParts &= "   AND P_PaymentMethod_ML.LanguageID = " & sysInfo.CurrentLanguageID & " ) " & vbNewLine
            ' GetSQL_UpdateChequePresentation and GetSQL_ResetChequePresentation reach the cheque
            ' through FMS_PromptPayment.ChequeID, not through this PromptPaymentID link.
            sSQLParts &= "   LEFT JOIN [FMS_ChequeRegister] ON FMS_ChequeRegister.PromptPaymentID = PromptPay.ID " & vbNewLine
            If bJoinPreBankRecDetail Then
                sSQLParts &= "   LEFT JOIN [FMS_BankReconciliation_Detail] AS [BRD] ON (PromptPay.ID = BRD.ReferenceID"
                sSQLParts &= " AND BRD.ReferenceTypeID = " & clsBankRecVariables.BankRecReferenceType_PromptPay.ID
                sSQLParts &= " AND BRD.BankReconciliationID = " & lPreBankRecID & ") " & vbNewLine
            End If

            sSQLParts &= " WHERE " & vbNewLine
            sSQLParts &= "     ReconciliatedFlag = " & 0 & vbNewLine
            sSQLParts &= " AND [PaymentDate] <= " & typConnection.dbcConnector.Date2SQL(dteUpToDate) & vbNewLine
            sSQLParts &= " AND PromptPay.BankAccountID = " & lBankAccountID & vbNewLine
            ' Only distributed prompt payments are listed.
            sSQLParts &= " AND PromptPay.DistributedFlag = " & 1 & vbNewLine

            '2017.03.15
            '----------------------------------------------------------------------------------------------------------------
            If _bConsolidatePOSTransactions Then
                ' With POS consolidation on, prompt payments already attached to a deposit are
                ' left out. The deposit row subtracts them instead.
                sSQLParts &= " AND PromptPay.DepositID = 0 "
            End If

            sSQL = sSQLParts

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds the union part for general and month end journals: one row per journal detail line
    ''' posted to the bank account's GL account. ReferenceID is the detail line ID, so each line is
    ''' reconciled and flagged on its own.
    ''' </summary>
    Private Shared Function GetSQL_BankReconciliation_GeneralJournal(ByVal bJoinPreBankRecDetail As Boolean, ByVal lPreBankRecID As Int64, ByVal lBankAccountID As Int64, ByVal dteUpToDate As Date, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Try

            Dim sSQLParts As String = ""
            ' ---------------------------------------------------------------
            '2. General Journal
            sSQLParts = ""
            sSQLParts &= " SELECT " & vbNewLine
            If bJoinPreBankRecDetail Then
                sSQLParts &= "   CASE WHEN BRD.ID IS NOT NULL THEN " & vbNewLine
                sSQLParts &= "       " & 1 & vbNewLine
                sSQLParts &= "   ELSE " & vbNewLine
                sSQLParts &= "       " & 0 & vbNewLine
                sSQLParts &= "   END " & vbNewLine
                sSQLParts &= "   AS [Select] " & vbNewLine
            Else
                sSQLParts &= "   " & 0 & " AS [Select] " & vbNewLine
            End If
            ' Journal lines always show the journal date as the statement date, even when they are
            ' saved on a reconciliation, the same as cash receipts.
            sSQLParts &= "   , JH.JournalDate AS [TxnDate] " & vbNewLine
            sSQLParts &= "   , JH.JournalDate AS [TxnDate_Statement] " & vbNewLine
            sSQLParts &= "   , " & typConnection.dbcConnector.Str2SQL(clsBankRecVariables.BankRecReferenceType_Journal.Description) & " AS [TxnType] " & vbNewLine
            sSQLParts &= "   , JH.JournalNo AS [Reference] " & vbNewLine
            ' Journal lines carry no creditor, debtor, payment method or cheque, so these columns
            ' are empty text.
            sSQLParts &= "   , '' AS [CreditorDebtor] " & vbNewLine
            ' The signed journal amount is split into two columns: positive amounts go to Deposit,
            ' and negative amounts go to Withdrawal as a positive number. An amount of -250 gives
            ' Deposit 0 and Withdrawal 250.
            sSQLParts &= "   , CASE WHEN JD.[Amount] > 0 THEN JD.[Amount] ELSE 0 END AS [Deposit] " & vbNewLine
            sSQLParts &= "   , CASE WHEN JD.[Amount] < 0 THEN (JD.[Amount] * -1) ELSE 0 END AS [Withdrawal] " & vbNewLine
            sSQLParts &= "   , 0 AS [TaxAmount] " & vbNewLine
            sSQLParts &= "   , 0 AS [TaxRate] " & vbNewLine
            sSQLParts &= "   , '' AS PaymentMethodDesc " & vbNewLine
            sSQLParts &= "   , '' AS ChequeNo " & vbNewLine
            ' Saving sets FMS_JournalDetail.IsReconciled for this ID. That is why the join below
            ' tests JD.IsReconciled rather than a header flag.
            sSQLParts &= "   , JD.ID AS [ReferenceID] " & vbNewLine
            sSQLParts &= "   , " & clsBankRecVariables.BankRecReferenceType_Journal.ID & " AS [ReferenceTypeID] " & vbNewLine
            If bJoinPreBankRecDetail Then
                sSQLParts &= "   , BRD.ID AS [ID] " & vbNewLine
            Else
                sSQLParts &= "   , 0 AS [ID] " & vbNewLine
            End If
            sSQLParts &= "   , 0 AS [BankAccountID] " & vbNewLine
            sSQLParts &= "   , 0 AS [GLAccountID] " & vbNewLine
            sSQLParts &= "   , 0 AS [GLLocationID] " & vbNewLine
            sSQLParts &= "   , 0 AS [ReconciliatedExtraStatusID] " & vbNewLine
            sSQLParts &= "   , 0 AS [ReconciliationTypeID] " & vbNewLine
            sSQLParts &= "   , '' AS [DocNumber] " & vbNewLine
            sSQLParts &= "   , '' AS [RefCode] " & vbNewLine
            sSQLParts &= "   , '' AS [RefName] " & vbNewLine
            sSQLParts &= "   , '' AS [ABN] " & vbNewLine
            sSQLParts &= "   , '' AS [CompBranch] " & vbNewLine
            sSQLParts &= "   , 0 AS [BAS_CategoryID] " & vbNewLine
            sSQLParts &= "   , 0 AS [BasGSTFreeAmount] " & vbNewLine
            sSQLParts &= " FROM " & vbNewLine
            sSQLParts &= "   [FMS_JournalHeader] AS [JH] " & vbNewLine
            ' Only journals flagged for bank reconciliation are included, with unreconciled detail
            ' lines and an approved or posted review status.
            sSQLParts &= "   INNER JOIN [FMS_JournalDetail] AS [JD] ON (JH.ID = JD.JournalHeaderID AND JH.IsBankRec = " & 1
            sSQLParts &= " AND JD.IsReconciled = " & 0
            sSQLParts &= " AND JH.ReviewProcessStatusID IN (" & _lJournalStatusID_Approved & ", " & _lJournalStatusID_Posted & ") ) " & vbNewLine

            ' A journal line belongs to this bank account when its GL account equals the bank
            ' account's GL account.
            sSQLParts &= "   INNER JOIN [FMS_BankAccount] AS [BANK] ON (JD.GL_AccountID = BANK.GL_AccountID AND BANK.ID = " & lBankAccountID & ") " & vbNewLine
            If bJoinPreBankRecDetail Then
                sSQLParts &= "   LEFT JOIN [FMS_BankReconciliation_Detail] AS [BRD] ON (JD.ID = BRD.ReferenceID"
                sSQLParts &= " AND BRD.ReferenceTypeID = " & clsBankRecVariables.BankRecReferenceType_Journal.ID
                sSQLParts &= " AND BRD.BankReconciliationID = " & lPreBankRecID & ") " & vbNewLine
            End If

            sSQLParts &= " WHERE " & vbNewLine
            ' Journal rows also need an empty FolioNo. The column is left unqualified here.
            sSQLParts &= " FolioNo = '' " & vbNewLine
            ' The date filter is on the header's JournalDate, so every line of a journal passes or
            ' fails it together.
            sSQLParts &= " AND JH.[JournalDate] <= " & typConnection.dbcConnector.Date2SQL(dteUpToDate) & vbNewLine

            sSQL = sSQLParts

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds the union part for reconciliation extras. It is the only part that fills the GL,
    ''' status, type, document and BAS columns, which every other part leaves at zero or empty.
    ''' </summary>
    Private Shared Function GetSQL_BankReconciliation_ReconciliationExtra(ByVal lBankAccountID As Int64, ByVal dteUpToDate As Date, ByVal lPreBankRecID As Int64, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Try

            Dim sSQLParts As String = ""
            ' ---------------------------------------------------------------
            '2. Reconciliation Extra ie. Bank Charges, Interest
            sSQLParts = ""
            sSQLParts &= " SELECT " & vbNewLine
            sSQLParts &= "   " & 1 & " AS [Select] " & vbNewLine 'Cannot be unselectable
            sSQLParts &= "   , RecExtra.TranDate AS [TxnDate] " & vbNewLine
            sSQLParts &= "   , RecExtra.TranDate AS [TxnDate_Statement] " & vbNewLine
            sSQLParts &= "   , " & typConnection.dbcConnector.Str2SQL(clsBankRecVariables.BankRecReferenceType_ReconciliationExtra.Description) & " AS [TxnType] " & vbNewLine
            sSQLParts &= "   , RecExtra.DocNumber AS [Reference] " & vbNewLine
            sSQLParts &= "   , RecExtra.Description AS [CreditorDebtor] " & vbNewLine
            ' Income extras fill Deposit and expense extras fill Withdrawal. Any other type shows
            ' 0 in both columns.
            sSQLParts &= "   , CASE WHEN RecExtra.TypeID = " & clsBankRecVariables.ReconciliationExtraType_Income.ID & " THEN " & vbNewLine
            sSQLParts &= "       RecExtra.Amount " & vbNewLine
            sSQLParts &= "     ELSE " & vbNewLine
            sSQLParts &= "       0 " & vbNewLine
            sSQLParts &= "     END AS [Deposit] " & vbNewLine
            sSQLParts &= "   , CASE WHEN RecExtra.TypeID = " & clsBankRecVariables.ReconciliationExtraType_Expense.ID & " THEN " & vbNewLine
            sSQLParts &= "       RecExtra.Amount " & vbNewLine
            sSQLParts &= "     ELSE " & vbNewLine
            sSQLParts &= "       0 " & vbNewLine
            sSQLParts &= "     END AS [Withdrawal] " & vbNewLine
            ' These are the extra's own tax values. This is the only part in which TaxAmount and
            ' TaxRate are not 0.
            sSQLParts &= "   , RecExtra.TaxAmount AS [TaxAmount] " & vbNewLine
            sSQLParts &= "   , RecExtra.TaxRate AS [TaxRate] " & vbNewLine
            sSQLParts &= "   , '' AS PaymentMethodDesc " & vbNewLine
            sSQLParts &= "   , '' AS ChequeNo " & vbNewLine
            sSQLParts &= "   , RecExtra.ID AS [ReferenceID] " & vbNewLine
            sSQLParts &= "   , " & clsBankRecVariables.BankRecReferenceType_ReconciliationExtra.ID & " AS [ReferenceTypeID] " & vbNewLine
            ' The detail table drives this query, so the ID column always holds a saved detail ID
            ' here and is never NULL.
            sSQLParts &= "   , BRD.ID AS [ID] " & vbNewLine
            sSQLParts &= "   , RecExtra.BankAccountID AS [BankAccountID] " & vbNewLine
            sSQLParts &= "   , RecExtra.GLAccountID AS [GLAccountID] " & vbNewLine
            sSQLParts &= "   , RecExtra.GLLocationID AS [GLLocationID] " & vbNewLine
            sSQLParts &= "   , RecExtra.StatusID AS [ReconciliatedExtraStatusID] " & vbNewLine
            sSQLParts &= "   , RecExtra.TypeID AS [ReconciliationTypeID] " & vbNewLine
            ' These columns have no alias, but their names already match the names the first part
            ' of the union gives.
            sSQLParts &= "   , RecExtra.DocNumber " & vbNewLine
            sSQLParts &= "   , RecExtra.RefCode " & vbNewLine
            sSQLParts &= "   , RecExtra.RefName " & vbNewLine
            sSQLParts &= "   , RecExtra.ABN " & vbNewLine
            sSQLParts &= "   , RecExtra.CompBranch " & vbNewLine
            sSQLParts &= "   , RecExtra.BAS_CategoryID " & vbNewLine
            sSQLParts &= "   , RecExtra.BasGSTFreeAmount " & vbNewLine
            ' This part is driven by saved detail rows. Only extras already saved on lPreBankRecID
            ' appear, whatever bJoinPreBankRecDetail is set to.
            sSQLParts &= " FROM [FMS_BankReconciliation_Detail] AS [BRD] " & vbNewLine
            sSQLParts &= " INNER JOIN [FMS_ReconciliationExtra] AS [RecExtra] ON (BRD.ReferenceID = RecExtra.ID"
            sSQLParts &= " AND BRD.ReferenceTypeID = " & clsBankRecVariables.BankRecReferenceType_ReconciliationExtra.ID
            sSQLParts &= " AND BRD.BankReconciliationID = " & lPreBankRecID & ") " & vbNewLine
            ' Only extras that are still unreconciled, fall on or before the cut-off and belong to
            ' this bank account are listed.
            sSQLParts &= " WHERE RecExtra.ReconciliatedFlag = " & 0 & vbNewLine
            sSQLParts &= " AND RecExtra.[TranDate] <= " & typConnection.dbcConnector.Date2SQL(dteUpToDate) & vbNewLine
            sSQLParts &= " AND RecExtra.BankAccountID = " & lBankAccountID & vbNewLine
            ' Cancelled extras are excluded here. CancelBankReconciliation marks extras cancelled
            ' rather than deleting them.
            sSQLParts &= " AND RecExtra.StatusID <> " & clsBankRecVariables.ReconciliationExtraStatusID_Cancelled & vbNewLine
            sSQL = sSQLParts

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Follows the same pattern as the bank loader. An unsaved ID binds the empty table, and a
    ''' saved ID binds the creditor list with this reconciliation's lines ticked.
    ''' </summary>
    Public Shared Function LoadCreditReconciliationToGrid(ByVal grdGrid As ICSGrid.StdGrid, _
                                                          ByVal lBankReconciliationID As Int64, _
                                                          ByVal lCreditorID As Int64, _
                                                          ByVal dteUpToDate As Date, _
                                                          ByVal typConnection As clsConnectionVars) As Boolean
        Try

            If lBankReconciliationID < 1 Then
                grdGrid.DataSource = GetInitialisedDataview(typConnection)
            Else
                Dim sSQL As String = ""
                sSQL = GetSQL_CreditReconciliation(dteUpToDate, lCreditorID, True, lBankReconciliationID, typConnection)
                With typConnection
                    grdGrid.DataSource = .dbcConnector.GetDataView(sSQL)
                End With
            End If

            ' False is returned only after an exception, because the normal path returns from
            ' inside the Try.
            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Lists the open creditor invoices, adjustment notes and payments for a new card
    ''' reconciliation. Nothing is joined from saved details, so every row starts unticked.
    ''' </summary>
    Public Shared Function GetCreditReconciliationDataview(ByVal dteUpToDate As Date, ByVal lCreditorID As Int64, ByVal typConnection As clsConnectionVars) As DataView

        Dim dsData As New DataSet

        Try
            dsData = typConnection.dbcConnector.GetDataSet(GetSQL_CreditReconciliation(dteUpToDate, lCreditorID, False, 0, typConnection))

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return New DataView(dsData.Tables(0))

    End Function

    ''' <summary>
    ''' Builds the full credit card reconciliation query for one creditor. Unlike
    ''' GetSQL_BankReconciliation it does not call InitialiseVar. It needs only the cancelled
    ''' invoice status, which it loads itself.
    ''' </summary>
    Public Shared Function GetSQL_CreditReconciliation(ByVal dteUpToDate As Date, ByVal lCreditorID As Int64, ByVal bJoinPreBankRecDetail As Boolean, ByVal lPreBankRecID As Int64, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try

            ' The status is looked up lazily, and 0 means it has not been looked up yet.
            If _lInvCancelledStatusID = 0 Then _lInvCancelledStatusID = typConnection.prmParameters.GetParamID("INVOICE_STATUS", ManageParameters.SearchParam_Types.NumField1, 3)
            ' The cut-off is moved to the end of the day, as in GetSQL_BankReconciliation, so that
            ' invoices and payments stamped later that day still pass the <= filters.
            dteUpToDate = New DateTime(dteUpToDate.Year, dteUpToDate.Month, dteUpToDate.Day, 23, 59, 59)

            '2011.08.05
            '-----------------------------------------------------------------------------------
            sSQL = "DECLARE @CREDITOR_INV BIGINT "
            ' The three variables are declared at the head of the batch. The invoice part reads
            ' @CREDITOR_INV, @CREDITOR_ADJ and @PRE_BANKREC_ID, so its SQL only works inside this
            ' batch.
            sSQL &= "DECLARE @CREDITOR_ADJ BIGINT "
            sSQL &= "DECLARE @PRE_BANKREC_ID BIGINT "

            ' The type IDs go into the SET statements as literals taken from clsBankRecVariables.
            sSQL &= " SET @CREDITOR_INV =  " & clsBankRecVariables.BankRecReferenceType_CreditorInvoice.ID
            sSQL &= " SET @CREDITOR_ADJ =  " & clsBankRecVariables.BankRecReferenceType_CreditorAdjustmentNote.ID
            ' Only the invoice part reads @PRE_BANKREC_ID. That is why the invoice builder below
            ' gets no saved reconciliation ID, while the payment part is given lPreBankRecID and
            ' writes it in as a literal.
            sSQL &= " SET @PRE_BANKREC_ID =  " & lPreBankRecID
            sSQL &= " SELECT " & vbNewLine
            sSQL &= " * " & vbNewLine
            sSQL &= " FROM " & vbNewLine
            sSQL &= " ( " & vbNewLine

            'Creditor Invoice
            sSQL &= GetSQL_CreditReconciliation_CreditorInvoice(bJoinPreBankRecDetail, lCreditorID, dteUpToDate, typConnection) & vbNewLine

            'Creditor Payment
            sSQL &= " UNION ALL" & vbNewLine
            ' The payment part is the second part of the union, so its columns line up with the
            ' invoice part by position.
            sSQL &= GetSQL_CreditReconciliation_CreditorPayment(bJoinPreBankRecDetail, lPreBankRecID, lCreditorID, dteUpToDate, typConnection) & vbNewLine

            sSQL &= " ) AS [MainTable] " & vbNewLine
            ' Rows are sorted by date only, so an invoice and a payment on the same day come back
            ' in no fixed order.
            sSQL &= " ORDER BY [TxnDate] " & vbNewLine

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Builds the credit union part for creditor invoices and adjustment notes: one row per
    ''' invoice, with its GrossAmount as the withdrawal. AdjustNoteFlag picks both the TxnType text
    ''' and the reference type ID.
    ''' </summary>
    Private Shared Function GetSQL_CreditReconciliation_CreditorInvoice(ByVal bJoinPreBankRecDetail As Boolean, ByVal lCreditorID As Int64, ByVal dteUpToDate As Date, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try

            Dim sSQLParts As String = ""
            ' ---------------------------------------------------------------
            '1. Creditor Invoice / Adjustment Note
            sSQLParts = ""
            sSQLParts &= " SELECT " & vbNewLine
            If bJoinPreBankRecDetail Then
                sSQLParts &= "   CASE WHEN BRD.ID IS NOT NULL THEN " & vbNewLine
                sSQLParts &= "       " & 1 & vbNewLine
                sSQLParts &= "   ELSE " & vbNewLine
                sSQLParts &= "       " & 0 & vbNewLine
                sSQLParts &= "   END " & vbNewLine
                sSQLParts &= "   AS [Select] " & vbNewLine
            Else
                sSQLParts &= "   " & 0 & " AS [Select] " & vbNewLine
            End If
            sSQLParts &= "   , FMS_CreditorInvoice.InvoiceDate AS [TxnDate] " & vbNewLine
            sSQLParts &= "   , FMS_CreditorInvoice.InvoiceDate AS [TxnDate_Statement] " & vbNewLine
            ' TxnType is the Code of the invoice or adjustment Param row, chosen by AdjustNoteFlag
            ' 0 or 1. Any other flag value gives empty text. The other parts show a Description
            ' instead.
            sSQLParts &= "   ,  CASE AdjustNoteFlag "
            sSQLParts &= " WHEN 0 THEN "
            sSQLParts &= " (SELECT CODE FROM PARAM WHERE ID = @CREDITOR_INV) "
            sSQLParts &= " WHEN 1 THEN "
            sSQLParts &= " (SELECT CODE FROM PARAM WHERE ID = @CREDITOR_ADJ) "
            sSQLParts &= " ELSE "
            sSQLParts &= "'' "
            sSQLParts &= " END As TxnType "
            sSQLParts &= "   , FMS_CreditorInvoice.InvoiceNo AS [Reference] " & vbNewLine
            ' The cast limits CreditorDebtor to 250 characters, so longer notes are cut off.
            sSQLParts &= "   , CAST (FMS_CreditorInvoice.Notes AS Nvarchar(250)) AS CreditorDebtor"
            ' In both parts of the creditor union Withdrawal comes before Deposit, which is the
            ' reverse of the bank union. The two parts must stay in step, since the union matches
            ' columns by position.
            sSQLParts &= "   , FMS_CreditorInvoice.[GrossAmount] AS [Withdrawal] " & vbNewLine
            sSQLParts &= "   , 0 AS [Deposit] " & vbNewLine
            sSQLParts &= "   , 0 AS [TaxAmount] " & vbNewLine
            sSQLParts &= "   , 0 AS [TaxRate] " & vbNewLine
            sSQLParts &= "   , '' AS PaymentMethodDesc " & vbNewLine
            sSQLParts &= "   , '' AS ChequeNo " & vbNewLine
            sSQLParts &= "   , FMS_CreditorInvoice.ID AS [ReferenceID] " & vbNewLine
            sSQLParts &= "   ,  "
            ' The same CASE text is used again in the detail join below, so the type ID shown and
            ' the type ID matched stay equal.
            sSQLParts &= GetCaseStatementForInvoiceOrAdjustment(typConnection)
            sSQLParts &= " As ReferenceTypeID "
            If bJoinPreBankRecDetail Then
                sSQLParts &= "   , BRD.ID AS [ID] " & vbNewLine
            Else
                sSQLParts &= "   , 0 AS [ID] " & vbNewLine
            End If
            sSQLParts &= "   , 0 AS [BankAccountID] " & vbNewLine
            sSQLParts &= "   , 0 AS [GLAccountID] " & vbNewLine
            sSQLParts &= "   , 0 AS [GLLocationID] " & vbNewLine
            sSQLParts &= "   , 0 AS [ReconciliatedExtraStatusID] " & vbNewLine
            sSQLParts &= "   , 0 AS [ReconciliationTypeID] " & vbNewLine
            sSQLParts &= "   , '' AS [DocNumber] " & vbNewLine
            sSQLParts &= "   , '' AS [RefCode] " & vbNewLine
            sSQLParts &= "   , '' AS [RefName] " & vbNewLine
            sSQLParts &= "   , '' AS [ABN] " & vbNewLine
            sSQLParts &= "   , '' AS [CompBranch] " & vbNewLine
            sSQLParts &= "   , 0 AS [BAS_CategoryID] " & vbNewLine
            sSQLParts &= "   , 0 AS [BasGSTFreeAmount] " & vbNewLine

            sSQLParts &= " FROM " & vbNewLine
            sSQLParts &= "   [FMS_CreditorInvoice] " & vbNewLine
            If bJoinPreBankRecDetail Then
                ' The detail join uses the same CASE as the ReferenceTypeID column, so invoices
                ' and adjustment notes match only details of their own type.
                sSQLParts &= "   LEFT JOIN [FMS_BankReconciliation_Detail] AS [BRD] ON (FMS_CreditorInvoice.ID = BRD.ReferenceID AND BRD.ReferenceTypeID = " & GetCaseStatementForInvoiceOrAdjustment(typConnection) & " AND BRD.BankReconciliationID = @PRE_BANKREC_ID) " & vbNewLine
            End If

            sSQLParts &= " WHERE " & vbNewLine
            ' This flag on FMS_CreditorInvoice is the one GetSQL_UpdateReconciliationFlag sets for
            ' both the invoice type and the adjustment note type.
            sSQLParts &= " ReconciliatedFlag = " & 0 & vbNewLine
            sSQLParts &= " AND [InvoiceDate] <= " & typConnection.dbcConnector.Date2SQL(dteUpToDate) & vbNewLine
            sSQLParts &= " AND CreditorID = " & lCreditorID & vbNewLine
            ' Compares against _lInvCancelledStatusID, which GetSQL_CreditReconciliation loads
            ' before it calls this builder.
            sSQLParts &= " AND StatusID <> " & _lInvCancelledStatusID & vbNewLine

            sSQL = sSQLParts

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function


    Private Shared Function GetCaseStatementForInvoiceOrAdjustment(ByVal typConnection As clsConnectionVars)
        Dim sSQL As String = ""
        Try
            sSQL &= " CASE AdjustNoteFlag "
            sSQL &= " WHEN 0 THEN "
            sSQL &= " @CREDITOR_INV "
            sSQL &= " WHEN 1 THEN "
            sSQL &= " @CREDITOR_ADJ "
            sSQL &= " ELSE "
            sSQL &= "'0' "
            sSQL &= " END"
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds the credit union part for payments made to the card's creditor: one row per payment,
    ''' with its TotalAmount as the deposit.
    ''' </summary>
    Private Shared Function GetSQL_CreditReconciliation_CreditorPayment(ByVal bJoinPreBankRecDetail As Boolean, ByVal lPreBankRecID As Int64, ByVal lCreditorID As Int64, ByVal dteUpToDate As Date, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try

            Dim sSQLParts As String = ""
            ' ---------------------------------------------------------------
            '2. Creditor Payment
            sSQLParts = ""
            sSQLParts &= " SELECT " & vbNewLine
            If bJoinPreBankRecDetail Then
                sSQLParts &= "   CASE WHEN BRD.ID IS NOT NULL THEN " & vbNewLine
                sSQLParts &= "       " & 1 & vbNewLine
                sSQLParts &= "   ELSE " & vbNewLine
                sSQLParts &= "       " & 0 & vbNewLine
                sSQLParts &= "   END " & vbNewLine
                sSQLParts &= "   AS [Select] " & vbNewLine
            Else
                sSQLParts &= "   " & 0 & " AS [Select] " & vbNewLine
            End If
            sSQLParts &= "   , FMS_CreditorPaymentsHeader.PaymentDate AS [TxnDate] " & vbNewLine
            sSQLParts &= "   , FMS_CreditorPaymentsHeader.PaymentDate AS [TxnDate_Statement] " & vbNewLine
            sSQLParts &= "   , " & typConnection.dbcConnector.Str2SQL(clsBankRecVariables.BankRecReferenceType_Creditorpayment.Description) & " AS [TxnType] " & vbNewLine
            sSQLParts &= "   , FMS_CreditorPaymentsHeader.PaymentNo AS [Reference] " & vbNewLine
            ' PaymentReference fills CreditorDebtor here, where the bank-side creditor payment
            ' part shows the creditor's name.
            sSQLParts &= "   , FMS_CreditorPaymentsHeader.PaymentReference AS [CreditorDebtor] " & vbNewLine
            ' Withdrawal comes before Deposit here as well, to match the creditor invoice part by
            ' position. On the card side a payment is shown as a Deposit and an invoice as a
            ' Withdrawal.
            sSQLParts &= "   , 0 AS [Withdrawal] " & vbNewLine
            sSQLParts &= "   , FMS_CreditorPaymentsHeader.[TotalAmount] AS [Deposit] " & vbNewLine
            sSQLParts &= "   , 0 AS [TaxAmount] " & vbNewLine
            sSQLParts &= "   , 0 AS [TaxRate] " & vbNewLine
            sSQLParts &= "   , CASE WHEN P_PaymentMethod_ML.ID IS NULL THEN " & vbNewLine
            sSQLParts &= "       P_PaymentMethod.Description " & vbNewLine
            sSQLParts &= "   ELSE " & vbNewLine
            sSQLParts &= "       P_PaymentMethod_ML.Description " & vbNewLine
            sSQLParts &= "   END AS PaymentMethodDesc "
            sSQLParts &= "   , '' AS ChequeNo " & vbNewLine
            sSQLParts &= "   , FMS_CreditorPaymentsHeader.ID AS [ReferenceID] " & vbNewLine
            sSQLParts &= "   , " & clsBankRecVariables.BankRecReferenceType_Creditorpayment.ID & " AS [ReferenceTypeID] " & vbNewLine
            If bJoinPreBankRecDetail Then
                sSQLParts &= "   , BRD.ID AS [ID] " & vbNewLine
            Else
                sSQLParts &= "   , 0 AS [ID] " & vbNewLine
            End If
            sSQLParts &= "   , 0 AS [BankAccountID] " & vbNewLine
            sSQLParts &= "   , 0 AS [GLAccountID] " & vbNewLine
            sSQLParts &= "   , 0 AS [GLLocationID] " & vbNewLine
            sSQLParts &= "   , 0 AS [ReconciliatedExtraStatusID] " & vbNewLine
            sSQLParts &= "   , 0 AS [ReconciliationTypeID] " & vbNewLine
            sSQLParts &= "   , '' AS [DocNumber] " & vbNewLine
            sSQLParts &= "   , '' AS [RefCode] " & vbNewLine
            sSQLParts &= "   , '' AS [RefName] " & vbNewLine
            sSQLParts &= "   , '' AS [ABN] " & vbNewLine
            sSQLParts &= "   , '' AS [CompBranch] " & vbNewLine
            sSQLParts &= "   , 0 AS [BAS_CategoryID] " & vbNewLine
            sSQLParts &= "   , 0 AS [BasGSTFreeAmount] " & vbNewLine

            sSQLParts &= " FROM " & vbNewLine
            sSQLParts &= "   [FMS_CreditorPaymentsHeader]  " & vbNewLine
            If bJoinPreBankRecDetail Then
                sSQLParts &= "   LEFT JOIN [FMS_BankReconciliation_Detail] AS [BRD] ON (FMS_CreditorPaymentsHeader.ID = BRD.ReferenceID"
                sSQLParts &= " AND BRD.ReferenceTypeID = " & clsBankRecVariables.BankRecReferenceType_Creditorpayment.ID
                ' Limited to the creditor payment type and this reconciliation. This part uses the
                ' literal ID, not @PRE_BANKREC_ID.
                sSQLParts &= " AND BRD.BankReconciliationID = " & lPreBankRecID & ") " & vbNewLine
            End If
            sSQLParts &= "   LEFT JOIN Param AS P_PaymentMethod ON P_PaymentMethod.ID = FMS_CreditorPaymentsHeader.PaymentMethodID " & vbNewLine
            sSQLParts &= "   LEFT JOIN Param_ML AS P_PaymentMethod_ML ON (P_PaymentMethod_ML.ParamID = P_PaymentMethod.ID "
            sSQLParts &= " AND P_PaymentMethod_ML.LanguageID = " & sysInfo.CurrentLanguageID & " )"

            sSQLParts &= " WHERE " & vbNewLine
            sSQLParts &= " FolioNo = '' " & vbNewLine
            ' Credit card reconciliation uses CreditReconcileFlag, not ReconciliatedFlag. This
            ' keeps a payment's bank and card reconciliation apart, and
            ' GetSQL_UpdateReconciliationFlag sets the same field when bIsCreditCard is True.
            sSQLParts &= " AND CreditReconcileFlag = " & 0 & vbNewLine
            sSQLParts &= " AND [PaymentDate] <= " & typConnection.dbcConnector.Date2SQL(dteUpToDate) & vbNewLine
            ' Payments are chosen by creditor alone. No bank account filter is applied.
            sSQLParts &= " AND CreditorID = " & lCreditorID & vbNewLine

            sSQL = sSQLParts

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Gets the next reconciliation number from the shared generator under the BANK_RECONCILIATION
    ''' key. An exception leaves the result as empty text.
    ''' </summary>
    Public Shared Function GetBankReconciliationNo(ByVal typConnection As clsConnectionVars) As String
        Dim sNo As String = ""
        Try
            sNo = clsCommonFunctions.GenerateNumber("BANK_RECONCILIATION", typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sNo
    End Function

    ''' <summary>
    ''' Works like GetBankReconciliationNo but uses the PRE_BANK_RECONCILIATION key, so the two
    ''' number series are independent.
    ''' </summary>
    Public Shared Function GetPreBankReconciliationNo(ByVal typConnection As clsConnectionVars) As String
        Dim sNo As String = ""
        Try
            sNo = clsCommonFunctions.GenerateNumber("PRE_BANK_RECONCILIATION", typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sNo
    End Function

    ''' <summary>
    ''' Returns one batch without running it. The batch inserts the header, then each detail line
    ''' with its flag update and any extra and tax rows, and finally sets the cheque presented
    ''' dates. Details must not be Nothing, since the loop reads its Length.
    ''' </summary>
    Public Shared Function GetSQL_InsertBankReconciliation(ByVal typBankReconciliation As cls_FMS_BankReconciliation, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Try

            With typBankReconciliation
                ' The names carry spaces on both sides, so they can be concatenated straight into
                ' SQL text.
                Dim sBankRecIDParam As String = " @BankRecID "
                Dim sRecExtraIDParam As String = " @RecExtraID "


                ' Both variables are declared once at the head of the batch. @RecExtraID is
                ' overwritten for each extra line in turn.
                sSQL &= " DECLARE " & sBankRecIDParam & " AS BIGINT " & vbNewLine
                sSQL &= " DECLARE " & sRecExtraIDParam & " AS BIGINT " & vbNewLine
                ' The header insert must come first, because every later statement refers to the
                ' ID captured from it.
                sSQL &= clsFMS_BankReconciliation.GetSQL_Insert_FMS_BankReconciliation(typBankReconciliation, typConnection) & vbNewLine & vbNewLine
                ' @@IDENTITY is read straight after the header insert. Any insert placed between
                ' the two would leave @BankRecID pointing at the wrong row, and every detail,
                ' extra and cheque update below takes the header ID from this variable.
                sSQL &= " SET " & sBankRecIDParam & " = @@IDENTITY " & vbNewLine & vbNewLine

                ' Lines are emitted in the order of Details. An empty array gives a batch with
                ' only the header insert and the cheque update.
                For iCount As Integer = 0 To .Details.Length - 1
                    If .Details(iCount).ReferenceTypeID = clsBankRecVariables.BankRecReferenceType_ReconciliationExtra.ID Then

                        ' The extra is inserted with the header variable, which links it to the
                        ' header created earlier in this batch.
                        sSQL &= clsReconciliationExtra.GetSQL_Insert_FMS_ReconciliationExtra(.Details(iCount)._ReconciliationExtra, typConnection, sBankRecIDParam) & vbNewLine & vbNewLine
                        ' This is captured after the extra insert and before the detail insert,
                        ' because the detail insert replaces @@IDENTITY. The detail row, the flag
                        ' update and the tax rows below all take the new extra's ID from
                        ' @RecExtraID.
                        sSQL &= " SET " & sRecExtraIDParam & " = @@IDENTITY " & vbNewLine & vbNewLine
                        sSQL &= clsFMS_BankReconciliation_Detail.GetSQL_Insert_FMS_BankReconciliation_Detail(.Details(iCount), typConnection, sBankRecIDParam, sRecExtraIDParam) & vbNewLine & vbNewLine

                        ' The flag update finds the extra through @RecExtraID, not through the
                        ' detail's ReferenceID, because the extra row only gets its ID inside this
                        ' batch.
                        sSQL &= GetSQL_UpdateReconciliationFlag(.Details(iCount).ReferenceTypeID, .Details(iCount).ReferenceID, typBankReconciliation._IsCreditCard, typConnection, sRecExtraIDParam)

                        ' With the Thai GST module installed, Thai tax rows are written instead of
                        ' BAS rows, never both.
                        If clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.enumICSThaiGST, typConnection) Then
                            ' The Thai tax rows are keyed to the extra through @RecExtraID, the
                            ' same as the BAS rows in the other branch.
                            sSQL &= GetSQL_ThaiTaxDetail(.Details(iCount)._ReconciliationExtra, sRecExtraIDParam, typConnection) & vbNewLine
                        Else
                            sSQL &= GetSQL_BASDetail(.Details(iCount)._ReconciliationExtra, sRecExtraIDParam, typConnection)
                        End If
                    ' An auto EFT line flags the register itself and, through the second call,
                    ' every creditor payment in it.
                    ElseIf .Details(iCount).ReferenceTypeID = clsBankRecVariables.BankRecReferenceType_Creditorpayment_AutoEFT.ID Then

                        ' Only the header variable is passed. ReferenceID, the register ID, is
                        ' already known.
                        sSQL &= clsFMS_BankReconciliation_Detail.GetSQL_Insert_FMS_BankReconciliation_Detail(.Details(iCount), typConnection, sBankRecIDParam) & vbNewLine & vbNewLine

                        sSQL &= GetSQL_UpdateReconciliationFlag(.Details(iCount).ReferenceTypeID, .Details(iCount).ReferenceID, ._IsCreditCard, typConnection)
                        ' The ID passed is the register ID, and the helper sets ReconciliatedFlag
                        ' on each payment in that register.
                        sSQL &= GetSQL_UpdateCreditorPaymentReconciliationFlag_ForAutoEFT(.Details(iCount).ReferenceID, typConnection)
                    Else
                        ' Any other type gets one detail row and one flag update.
                        sSQL &= clsFMS_BankReconciliation_Detail.GetSQL_Insert_FMS_BankReconciliation_Detail(.Details(iCount), typConnection, sBankRecIDParam) & vbNewLine & vbNewLine
                        ' _IsCreditCard decides whether a creditor payment is marked through
                        ' CreditReconcileFlag or ReconciliatedFlag.
                        sSQL &= GetSQL_UpdateReconciliationFlag(.Details(iCount).ReferenceTypeID, .Details(iCount).ReferenceID, ._IsCreditCard, typConnection)

                    End If
                Next
                ' This must stay after the loop. It finds cheques by joining the detail rows of
                ' this reconciliation, so it only sees rows already inserted. Passing 0 makes it
                ' compare against the @BankRecID variable instead of a literal ID.
                sSQL &= GetSQL_UpdateChequePresentation(0, sBankRecIDParam, typConnection)
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Returns a batch that rewrites a saved reconciliation. It updates the header, deletes its
    ''' extras and details, re-inserts every line from Details, resets the items in RemovedLines and
    ''' then refreshes the cheque presented dates.
    ''' </summary>
    Public Shared Function GetSQL_UpdateBankReconciliation(ByVal typBankReconciliation As cls_FMS_BankReconciliation, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try

            With typBankReconciliation
                ' Only @RecExtraID is needed. The header ID is already known and is written in as
                ' a literal.
                Dim sRecExtraIDParam As String = " @RecExtraID "


                sSQL &= " DECLARE " & sRecExtraIDParam & " AS BIGINT " & vbNewLine & vbNewLine
                ' The header is updated, then every extra and detail row of this reconciliation is
                ' deleted, and all lines are re-inserted from Details. Details must therefore hold
                ' every line that stays on the reconciliation, not only new or changed ones.
                sSQL &= clsFMS_BankReconciliation.GetSQL_Update_FMS_BankReconciliation(typBankReconciliation, typConnection) & vbNewLine & vbNewLine
                ' The old extras are deleted by reconciliation ID. Extras that stay on the
                ' reconciliation are inserted again below and get new IDs.
                sSQL &= clsReconciliationExtra.GetSQL_Delete_FMS_ReconciliationExtra(.ID, typConnection) & vbNewLine & vbNewLine
                ' Deleting before re-inserting leaves each kept line with exactly one detail row.
                sSQL &= clsFMS_BankReconciliation_Detail.GetSQL_Delete_FMS_BankReconciliation_Detail(.ID, typConnection) & vbNewLine & vbNewLine


                For iCount As Integer = 0 To .Details.Length - 1

                    ' Reset the id
                    .Details(iCount).BankReconciliationID = .ID

                    ' For an extra, its old BAS rows are deleted by its old ID first, because the
                    ' extra is re-inserted with a new ID and the fresh BAS rows are keyed to that
                    ' ID through @RecExtraID.
                    If .Details(iCount).ReferenceTypeID = clsBankRecVariables.BankRecReferenceType_ReconciliationExtra.ID Then
                        '--------------------------------------------------------------------------------
                        sSQL &= clsBASDetail.GetSQL_Delete_FMS_BAS_Detail(clsBankRecVariables.ExtraItemBASDocumentTypeID, .Details(iCount).ReferenceID, typConnection) & vbNewLine & vbNewLine

                        ' Reset the id
                        .Details(iCount)._ReconciliationExtra.BankReconciliationID = typBankReconciliation.ID

                        ' No header variable is passed, since BankReconciliationID was set on the
                        ' object just above.
                        sSQL &= clsReconciliationExtra.GetSQL_Insert_FMS_ReconciliationExtra(.Details(iCount)._ReconciliationExtra, typConnection) & vbNewLine & vbNewLine
                        ' Captured straight after the extra insert, before the detail insert
                        ' replaces @@IDENTITY.
                        sSQL &= " SET " & sRecExtraIDParam & " = @@IDENTITY " & vbNewLine & vbNewLine
                        ' No SQL variable is passed for the header. The detail carries the
                        ' BankReconciliationID set from .ID above, and the extra's new ID comes
                        ' from @RecExtraID.
                        sSQL &= clsFMS_BankReconciliation_Detail.GetSQL_Insert_FMS_BankReconciliation_Detail(.Details(iCount), typConnection, "", sRecExtraIDParam) & vbNewLine & vbNewLine
                        ' As in the insert batch, the flag update finds the new extra through
                        ' @RecExtraID.
                        sSQL &= GetSQL_UpdateReconciliationFlag(.Details(iCount).ReferenceTypeID, .Details(iCount).ReferenceID, ._IsCreditCard, typConnection, sRecExtraIDParam)

                        If clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.enumICSThaiGST, typConnection) Then
                            sSQL &= GetSQL_ThaiTaxDetail(.Details(iCount)._ReconciliationExtra, sRecExtraIDParam, typConnection) & vbNewLine
                        Else
                            sSQL &= GetSQL_BASDetail(.Details(iCount)._ReconciliationExtra, sRecExtraIDParam, typConnection)
                        End If
                        '--------------------------------------------------------------------------------
                    ElseIf .Details(iCount).ReferenceTypeID = clsBankRecVariables.BankRecReferenceType_Creditorpayment_AutoEFT.ID Then
                        '--------------------------------------------------------------------------------
                        sSQL &= clsFMS_BankReconciliation_Detail.GetSQL_Insert_FMS_BankReconciliation_Detail(.Details(iCount), typConnection) & vbNewLine & vbNewLine
                        ' No SQL variables are passed to the detail insert above. The detail
                        ' carries the literal header ID set at the top of the loop.
                        sSQL &= GetSQL_UpdateReconciliationFlag(.Details(iCount).ReferenceTypeID, .Details(iCount).ReferenceID, ._IsCreditCard, typConnection)
                        ' The payments are flagged again on every save. The helper's <> condition
                        ' skips payments already at the target value.
                        sSQL &= GetSQL_UpdateCreditorPaymentReconciliationFlag_ForAutoEFT(.Details(iCount).ReferenceID, typConnection)
                        '--------------------------------------------------------------------------------
                    Else
                        '--------------------------------------------------------------------------------
                        sSQL &= clsFMS_BankReconciliation_Detail.GetSQL_Insert_FMS_BankReconciliation_Detail(.Details(iCount), typConnection) & vbNewLine & vbNewLine
                        sSQL &= GetSQL_UpdateReconciliationFlag(.Details(iCount).ReferenceTypeID, .Details(iCount).ReferenceID, ._IsCreditCard, typConnection)
                        '--------------------------------------------------------------------------------
                    End If

                Next
                ' Removed lines are handled after all current lines. If the same item is in both
                ' lists, the reset to No runs last and wins.
                For Each RemovedLine As cls_FMS_BankReconciliation_Detail In .RemovedLines

                    If RemovedLine.ReferenceTypeID = clsBankRecVariables.BankRecReferenceType_Creditorpayment_AutoEFT.ID Then
                        ' An auto EFT line going back to unreconciled resets the register and
                        ' every creditor payment in it.
                        sSQL &= GetSQL_UpdateReconciliationFlag(RemovedLine.ReferenceTypeID, RemovedLine.ReferenceID, ._IsCreditCard, typConnection, , DBConnector.YesNoType.No)
                        sSQL &= GetSQL_UpdateCreditorPaymentReconciliationFlag_ForAutoEFT(RemovedLine.ReferenceID, typConnection, DBConnector.YesNoType.No)
                    ElseIf RemovedLine.ReferenceTypeID = clsBankRecVariables.BankRecReferenceType_Creditorpayment.ID Then
                        ' _IsCreditCard decides here too which creditor payment flag goes back to
                        ' No, so a card reconciliation resets CreditReconcileFlag.
                        sSQL &= GetSQL_UpdateReconciliationFlag(RemovedLine.ReferenceTypeID, RemovedLine.ReferenceID, ._IsCreditCard, typConnection, , DBConnector.YesNoType.No)
                        ' A removed creditor payment is marked unreconciled and its cheque's
                        ' presented date is cleared.
                        sSQL &= GetSQL_ResetCheckPresentationForSinglePayment(RemovedLine.ReferenceID, typConnection)
                    ElseIf RemovedLine.ReferenceTypeID = clsBankRecVariables.BankRecReferenceType_ReconciliationExtra.ID Then
                        ' For a removed extra only its BAS rows are deleted here. No
                        ' reconciliation flag is reset.
                        sSQL &= clsBASDetail.GetSQL_Delete_FMS_BAS_Detail(clsBankRecVariables.ExtraItemBASDocumentTypeID, RemovedLine.ReferenceID, typConnection) & vbNewLine & vbNewLine
                    Else
                        ' Any other removed type only has its flag reset to No.
                        sSQL &= GetSQL_UpdateReconciliationFlag(RemovedLine.ReferenceTypeID, RemovedLine.ReferenceID, ._IsCreditCard, typConnection, , DBConnector.YesNoType.No)
                    End If
                Next

            End With
            ' This again runs last and uses the literal ID, so presented dates follow the
            ' statement dates of the re-inserted details.
            sSQL &= GetSQL_UpdateChequePresentation(typBankReconciliation.ID, "", typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Returns BAS detail inserts for one reconciliation extra: one row, or two rows when a G10 or
    ''' G11 extra has a GST-free amount. Every amount comes from the extra object, and the link to
    ''' the extra comes from the SQL variable.
    ''' </summary>
    Private Shared Function GetSQL_BASDetail(ByVal typReconciliationExtra As cls_FMS_ReconciliationExtra, ByVal sSQL_RecExtraID As String, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Try

            ' This object is passed to GetBASPeriod, and its ID is then used as BASPeriodID on
            ' every row.
            Dim typBASPeriod As New cls_FMS_BAS_Calendar
            ' An extra with no BAS category produces no BAS rows and an empty string.
            If typReconciliationExtra.BAS_CategoryID = 0 Then Exit Try
            ' No BAS rows are produced when the transaction date falls in no BAS period.
            If clsBAS_Calendar.GetBASPeriod(typReconciliationExtra.TranDate, typBASPeriod, True, typConnection) = False Then Exit Try

            ' -------------------------------------------
            ' 2016.05.04 : URL/BAS Screen - GST Amount greater than GST required

            Dim dTaxAmount As Decimal = typReconciliationExtra.TaxAmount
            ' The tax is held as Decimal, so the arithmetic below stays in Decimal. Only the
            ' GST-free branch converts it to Double for the rate multiplication.
            Dim decGrossAmount As Decimal
            Dim decGSTAmount As Decimal
            Dim decNetAmount As Decimal
            Dim bAddGSTFreeDetail As Boolean
            ' G10 and G11 extras may be split into a taxable row and a GST-free row. Every other
            ' category gets a single row.
            Select Case typReconciliationExtra.BAS_CategoryID
                Case clsBASCategory.GetBASCategoryID(eBASCategories.G10, typConnection), clsBASCategory.GetBASCategoryID(eBASCategories.G11, typConnection)
                    ' -------------------------------------------
                    ' 2016.05.04 : URL/BAS Screen - GST Amount greater than GST required
                    If typReconciliationExtra.BasGSTFreeAmount = 0 Then
                        decGrossAmount = typReconciliationExtra.Amount
                        decGSTAmount = dTaxAmount
                        ' For example, an Amount of 110 with TaxAmount 10 gives gross 110, net 100
                        ' and GST 10.
                        decNetAmount = typReconciliationExtra.Amount - typReconciliationExtra.TaxAmount
                        bAddGSTFreeDetail = False
                    Else
                        ' With a GST-free amount, net is derived from the tax and rate, and gross
                        ' is net plus tax. The GST-free part is written as a separate row below.
                        decNetAmount = gcmlFunction.RoundNumber(CDbl(dTaxAmount) * typReconciliationExtra.TaxRate, -1)
                        ' For example, tax 10 with a TaxRate of 10 gives a net of 100 before
                        ' RoundNumber is applied, and the gross is that net plus 10.
                        decGrossAmount = decNetAmount + dTaxAmount
                        decGSTAmount = dTaxAmount
                        bAddGSTFreeDetail = True
                    End If
                ' Uses the same amounts as the G10 and G11 case without a GST-free amount. For
                ' example, Amount 55 with tax 5 gives gross 55, net 50 and GST 5.
                Case Else
                    decGrossAmount = typReconciliationExtra.Amount
                    decNetAmount = typReconciliationExtra.Amount - typReconciliationExtra.TaxAmount
                    decGSTAmount = dTaxAmount
                    bAddGSTFreeDetail = False
            End Select

            ' The first row always uses the extra's own category.
            Dim typBASDetail As New cls_FMS_BAS_Detail
            With typBASDetail
                .BASPeriodID = typBASPeriod.ID
                .BASCategoryID = typReconciliationExtra.BAS_CategoryID
                .GrossAmount = decGrossAmount
                .NetAmount = decNetAmount
                .GSTAmount = decGSTAmount
                ' The update and cancel paths use this same document type ID when they delete
                ' these rows, so they can find them again.
                .DocTypeID = clsBankRecVariables.ExtraItemBASDocumentTypeID
                .DocID = typReconciliationExtra.ID
                'Make the reconciliation code, description already created in the BAS Reconciliation
                .DocDate = typReconciliationExtra.TranDate
                .RefCode = typReconciliationExtra.RefCode
                .RefName = typReconciliationExtra.RefName
                .ABN = typReconciliationExtra.ABN
                .TxnDate = typReconciliationExtra.TranDate
            End With

            ' Every BAS row is keyed to the extra through sSQL_RecExtraID, so it follows the ID
            ' the extra gets in the same batch.
            sSQL = clsBASDetail.GetSQL_Insert_FMS_BAS_Detail(typBASDetail, typConnection, sSQL_RecExtraID)

            '---------------------------------------------------------------------------------
            '2016.05.04
            '---------------------------------------------------------------------------------
            If bAddGSTFreeDetail Then
                ' The GST-free row is recorded under G14 with no GST. A BasGSTFreeAmount of 40
                ' gives gross 40, net 40 and GST 0.
                typBASDetail = New cls_FMS_BAS_Detail
                With typBASDetail
                    .BASPeriodID = typBASPeriod.ID
                    .BASCategoryID = clsBASCategory.GetBASCategoryID(eBASCategories.G14, typConnection)
                    .GrossAmount = typReconciliationExtra.BasGSTFreeAmount
                    .NetAmount = typReconciliationExtra.BasGSTFreeAmount
                    .GSTAmount = 0
                    .DocTypeID = clsBankRecVariables.ExtraItemBASDocumentTypeID
                    .DocID = typReconciliationExtra.ID
                    'Make the reconciliation code, description already created in the BAS Reconciliation
                    .DocDate = typReconciliationExtra.TranDate
                    .RefCode = typReconciliationExtra.RefCode
                    .RefName = typReconciliationExtra.RefName
                    .ABN = typReconciliationExtra.ABN
                    .TxnDate = typReconciliationExtra.TranDate
                End With
                sSQL &= clsBASDetail.GetSQL_Insert_FMS_BAS_Detail(typBASDetail, typConnection, sSQL_RecExtraID)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Returns one insert per Thai tax detail built from the extra, each keyed to the SQL variable
    ''' that holds the extra's new ID. The save batches use it instead of BAS rows when the Thai GST
    ''' module is installed.
    ''' </summary>
    Private Shared Function GetSQL_ThaiTaxDetail(ByVal typReconciliationExtra As cls_FMS_ReconciliationExtra, ByVal sSQL_RecExtraID As String, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Try

            Dim typTaxDetail() As cls_ThaiTax_Detail = New cls_ThaiTax_Detail() {}
            ' One insert is written per tax detail returned. An empty result adds nothing.
            typTaxDetail = clsThaiTax_Detail.GetTaxDetailFromBankRecExtra(typReconciliationExtra, _lDocTypeID, _lDefaultTaxFreeID, typConnection)

            For iCount As Integer = 0 To typTaxDetail.Length - 1
                ' Each insert is placed on its own line, in the order the builder returned the
                ' details.
                sSQL &= clsThaiTax_Detail.GetSQL_Insert_ThaiTax_Detail(typTaxDetail(iCount), typConnection, sSQL_RecExtraID) & vbNewLine
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' The cheque presented date is set to the detail's statement date for creditor payments and
    ''' prompt payments on this reconciliation. ChequeID &gt; 0 skips payments with no cheque.
    ''' </summary>
    Public Shared Function GetSQL_UpdateChequePresentation(ByVal lBankReconciliationID As Int64, ByVal sBankRecIDSQL As String, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try

            ' Uses the T-SQL UPDATE ... FROM form: each cheque reached through a detail row of
            ' this reconciliation takes that detail's StatementDate.
            sSQL &= " UPDATE FMS_ChequeRegister " & vbNewLine
            sSQL &= "   SET PresentedDate = FMS_BankReconciliation_Detail.StatementDate " & vbNewLine
            sSQL &= " FROM FMS_BankReconciliation_Detail " & vbNewLine
            sSQL &= " INNER JOIN FMS_CreditorPaymentsHeader ON FMS_CreditorPaymentsHeader.ID = FMS_BankReconciliation_Detail.ReferenceID " & vbNewLine
            sSQL &= " INNER JOIN FMS_ChequeRegister ON FMS_ChequeRegister.ID = FMS_CreditorPaymentsHeader.ChequeID " & vbNewLine
            sSQL &= " WHERE FMS_BankReconciliation_Detail.ReferenceTypeID = " & clsBankRecVariables.BankRecReferenceType_Creditorpayment.ID & vbNewLine
            sSQL &= " AND   FMS_CreditorPaymentsHeader.ChequeID > 0" & vbNewLine
            ' The literal ID is used when it is known; otherwise the SQL variable declared in the
            ' same batch is used.
            If lBankReconciliationID > 0 Then
                sSQL &= " AND   FMS_BankReconciliation_Detail.BankReconciliationID = " & lBankReconciliationID & vbNewLine
            Else
                sSQL &= " AND   FMS_BankReconciliation_Detail.BankReconciliationID = " & sBankRecIDSQL & vbNewLine
            End If

            ' The second statement does the same for prompt payments, reaching the cheque through
            ' FMS_PromptPayment.ChequeID.
            sSQL &= " UPDATE FMS_ChequeRegister " & vbNewLine
            sSQL &= "   SET PresentedDate = FMS_BankReconciliation_Detail.StatementDate " & vbNewLine
            sSQL &= " FROM FMS_BankReconciliation_Detail " & vbNewLine
            sSQL &= " INNER JOIN FMS_PromptPayment ON FMS_PromptPayment.ID = FMS_BankReconciliation_Detail.ReferenceID " & vbNewLine
            sSQL &= " INNER JOIN FMS_ChequeRegister ON FMS_ChequeRegister.ID = FMS_PromptPayment.ChequeID " & vbNewLine
            sSQL &= " WHERE FMS_BankReconciliation_Detail.ReferenceTypeID = " & clsBankRecVariables.BankRecReferenceType_PromptPay.ID & vbNewLine
            sSQL &= " AND   FMS_PromptPayment.ChequeID > 0 " & vbNewLine
            If lBankReconciliationID > 0 Then
                sSQL &= " AND   FMS_BankReconciliation_Detail.BankReconciliationID = " & lBankReconciliationID & vbNewLine
            Else
                sSQL &= " AND   FMS_BankReconciliation_Detail.BankReconciliationID = " & sBankRecIDSQL & vbNewLine
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Clears the presented date of one creditor payment's cheque, found by payment ID alone with
    ''' no reconciliation join. The update batch uses it for removed creditor payment lines.
    ''' </summary>
    Public Shared Function GetSQL_ResetCheckPresentationForSinglePayment(ByVal lCreditorPaymentID As Int64, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try

            sSQL &= " UPDATE FMS_ChequeRegister " & vbNewLine
            sSQL &= "   SET PresentedDate = NULL " & vbNewLine
            sSQL &= " FROM FMS_CreditorPaymentsHeader " & vbNewLine
            sSQL &= " INNER JOIN FMS_ChequeRegister ON FMS_ChequeRegister.ID = FMS_CreditorPaymentsHeader.ChequeID" & vbNewLine
            sSQL &= " WHERE FMS_CreditorPaymentsHeader.ID = " & lCreditorPaymentID & vbNewLine
            sSQL &= " AND   FMS_CreditorPaymentsHeader.ChequeID > 0" & vbNewLine

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function


    ''' <summary>
    ''' Reverses GetSQL_UpdateChequePresentation for a known reconciliation ID, using the same two
    ''' joins but setting PresentedDate to NULL. It depends on the detail rows still existing, which
    ''' holds in CancelBankReconciliation because that method never deletes them.
    ''' </summary>
    Public Shared Function GetSQL_ResetChequePresentation(ByVal lBankReconciliationID As Int64, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL &= " UPDATE FMS_ChequeRegister " & vbNewLine
            sSQL &= "   SET PresentedDate = NULL " & vbNewLine
            sSQL &= " FROM FMS_BankReconciliation_Detail " & vbNewLine
            sSQL &= " INNER JOIN FMS_CreditorPaymentsHeader ON FMS_CreditorPaymentsHeader.ID = FMS_BankReconciliation_Detail.ReferenceID" & vbNewLine
            sSQL &= " INNER JOIN FMS_ChequeRegister ON FMS_ChequeRegister.ID = FMS_CreditorPaymentsHeader.ChequeID" & vbNewLine
            sSQL &= " WHERE FMS_BankReconciliation_Detail.ReferenceTypeID = " & clsBankRecVariables.BankRecReferenceType_Creditorpayment.ID & vbNewLine
            sSQL &= " AND   FMS_CreditorPaymentsHeader.ChequeID > 0" & vbNewLine
            ' Only the literal ID form exists here, so it applies only to a reconciliation already
            ' saved.
            sSQL &= " AND   FMS_BankReconciliation_Detail.BankReconciliationID = " & lBankReconciliationID & vbNewLine

            ' The second statement clears prompt payment cheques in the same way.
            sSQL &= " UPDATE FMS_ChequeRegister " & vbNewLine
            sSQL &= "   SET PresentedDate = NULL " & vbNewLine
            sSQL &= " FROM FMS_BankReconciliation_Detail" & vbNewLine
            sSQL &= " INNER JOIN FMS_PromptPayment ON FMS_PromptPayment.ID = FMS_BankReconciliation_Detail.ReferenceID" & vbNewLine
            sSQL &= " INNER JOIN FMS_ChequeRegister ON FMS_ChequeRegister.ID = FMS_PromptPayment.ChequeID" & vbNewLine
            sSQL &= " WHERE FMS_BankReconciliation_Detail.ReferenceTypeID = " & clsBankRecVariables.BankRecReferenceType_PromptPay.ID & vbNewLine
            sSQL &= " AND   FMS_PromptPayment.ChequeID > 0" & vbNewLine
            sSQL &= " AND   FMS_BankReconciliation_Detail.BankReconciliationID = " & lBankReconciliationID & vbNewLine
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function


    ''' <summary>
    ''' Generates the SQL to update the reconciliation flag of a reference
    ''' </summary>
    ''' <param name="lRefTypeID">Reference Type - Receipt, Creditor Payment, Reconciliation Extra</param>
    ''' <param name="lRefID">Reference ID - refers to the table of the particular reference type. Required.</param>
    ''' <param name="bIsCreditCard">True when a credit card account is reconciled</param>
    ''' <param name="typConnection"></param>
    ''' <param name="sSQL_RefID">(Optional) Sql string to pass in as RefID. </param>
    ''' <param name="ynReconciled"></param>
    ''' <returns>String for Sql query</returns>
    ''' <remarks></remarks>
    Private Shared Function GetSQL_UpdateReconciliationFlag(ByVal lRefTypeID As Int64, ByVal lRefID As Int64, ByVal bIsCreditCard As Boolean, ByVal typConnection As clsConnectionVars, Optional ByVal sSQL_RefID As String = "", Optional ByVal ynReconciled As DBConnector.YesNoType = DBConnector.YesNoType.Yes) As String

        Dim sSQL As String = ""
        Try


            Dim sTable As String = ""
            Dim sField As String = ""

            ' Each supported reference type fixes one table and one flag column. The ID in the
            ' WHERE clause is always a row ID of that table.
            Select Case lRefTypeID

                Case clsBankRecVariables.BankRecReferenceType_CashReceipt.ID
                    sTable = "FMS_CashReceiptsHeader"
                    sField = "ReconciliatedFlag"

                ' Creditor payments are the only type whose column depends on bIsCreditCard.
                Case clsBankRecVariables.BankRecReferenceType_Creditorpayment.ID
                    sTable = "FMS_CreditorPaymentsHeader"
                    ' For card reconciliations creditor payments are marked in their own field.
                    ' This is the field the credit reconciliation list filters on.
                    If bIsCreditCard = True Then
                        sField = "CreditReconcileFlag"
                    Else
                        sField = "ReconciliatedFlag"
                    End If

                ' For auto EFT, only the register header is flagged here. Its payments are handled
                ' separately by GetSQL_UpdateCreditorPaymentReconciliationFlag_ForAutoEFT.
                Case clsBankRecVariables.BankRecReferenceType_Creditorpayment_AutoEFT.ID
                    sTable = "FMS_DirectDebitHeader"
                    sField = "ReconciliatedFlag"

                ' Journals are flagged per detail line, matching the JD.ID that the journal part
                ' reports as ReferenceID.
                Case clsBankRecVariables.BankRecReferenceType_Journal.ID
                    sTable = "FMS_JournalDetail"
                    sField = "IsReconciled"

                Case clsBankRecVariables.BankRecReferenceType_ReconciliationExtra.ID
                    sTable = "FMS_ReconciliationExtra"
                    sField = "ReconciliatedFlag"

                ' Invoices and adjustment notes share one table, so either type ID updates
                ' FMS_CreditorInvoice.
                Case clsBankRecVariables.BankRecReferenceType_CreditorInvoice.ID, _
                        clsBankRecVariables.BankRecReferenceType_CreditorAdjustmentNote.ID

                    sTable = "FMS_CreditorInvoice"
                    sField = "ReconciliatedFlag"

                Case clsBankRecVariables.BankRecReferenceType_PromptPay.ID
                    sTable = "FMS_PromptPayment"
                    sField = "ReconciliatedFlag"

                ' Deposits use IsReconciled, the column the deposit part filters on.
                Case clsBankRecVariables.BankRecReferenceType_BankDeposit.ID
                    sTable = "FMS_BankDeposit"
                    sField = "IsReconciled"

            End Select

            ' The YesNoType value is concatenated as its number. Each case above pairs a reference
            ' type with the table and flag column its list query filters on.
            sSQL = " UPDATE " & sTable & " SET " & sField & " = " & ynReconciled & " WHERE [ID] = "

            ' When a SQL variable is given it is used instead of lRefID. This lets a row inserted
            ' in the same batch be flagged.
            If sSQL_RefID <> "" Then
                sSQL &= sSQL_RefID & vbNewLine
            Else
                sSQL &= lRefID & vbNewLine
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' lDirectDebitHeaderID is the register ID, which auto EFT detail lines carry as ReferenceID.
    ''' Only ReconciliatedFlag is touched, never CreditReconcileFlag, whatever kind of account is
    ''' being reconciled.
    ''' </summary>
    Private Shared Function GetSQL_UpdateCreditorPaymentReconciliationFlag_ForAutoEFT(ByVal lDirectDebitHeaderID As Int64, ByVal typConnection As clsConnectionVars, Optional ByVal ynReconciled As DBConnector.YesNoType = DBConnector.YesNoType.Yes) As String

        Dim sSQL As String = ""
        Try
            ' This sets the flag on every creditor payment in the register. The <> condition skips
            ' payments already at the target value.
            sSQL = "" _
                 & " UPDATE CreditorPayment" & vbNewLine _
                 & "     SET ReconciliatedFlag = " & ynReconciled & vbNewLine _
                 & " FROM FMS_DirectDebitHeader DirectDebitHeader" & vbNewLine _
                 & " INNER JOIN FMS_DirectDebitDetail DirectDebitDetail " _
                 & "     ON DirectDebitHeader.ID = DirectDebitDetail.DirectDebitHeaderID " & vbNewLine _
                 & " INNER JOIN FMS_CreditorPaymentsHeader CreditorPayment " _
                 & "     ON (DirectDebitDetail.CreditorPaymentID = CreditorPayment.ID " _
                 & "     AND CreditorPayment.ReconciliatedFlag <> " & ynReconciled & ")" & vbNewLine _
                 & " WHERE" & vbTab & "DirectDebitHeader.ID = " & lDirectDebitHeaderID & vbNewLine


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Reports through DBConnector.TrueFalseErrorType, so callers can tell a database error apart
    ''' from no match.
    ''' </summary>
    Public Shared Function IsExistBankRecociliation(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As DBConnector.TrueFalseErrorType

        Try
            Dim sSQL As String = ""

            sSQL = " SELECT " & vbNewLine
            sSQL &= "   [ID] " & vbNewLine
            sSQL &= " FROM " & vbNewLine
            sSQL &= " [FMS_BankReconciliation] " & vbNewLine
            ' sCondition is appended as given, so it must start with WHERE or be empty.
            sSQL &= sCondition

            ' Only the ID column is read, since the method needs nothing beyond whether a row
            ' exists.
            Dim dsCheckExist As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsCheckExist)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return DBConnector.TrueFalseErrorType.Error
                ' An empty result means no reconciliation matched and returns TFE_False. Any row
                ' returns TFE_True.
                Case DBConnector.TrueFalseErrorType.True
                    Return DBConnector.TrueFalseErrorType.False
                Case DBConnector.TrueFalseErrorType.False
                    Return DBConnector.TrueFalseErrorType.True
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Pass in the Bank Account ID, date and this will return the 
    ''' closing account balance from the last closed bank statement
    ''' </summary>
    ''' <param name="lBankID">Bank ID</param>
    ''' <param name="typConnection">Connection Variables</param>
    ''' <returns>Decimal value of the last closed bank statement</returns>
    ''' <remarks></remarks>
    Public Shared Function GetLastStatementClosingBalance(ByRef bRecordFound As Boolean, ByVal lBankID As Int64, ByVal dteDate As Date, ByRef dteOpeningDate As Date, ByVal typConnection As clsConnectionVars) As Decimal

        ' Finds the newest non-cancelled statement for the bank account up to the given day.
        ' bRecordFound, dteOpeningDate and the returned balance all come from that one row.
        Dim decLastStatementClosing As Decimal
        Try
            ' Set to False first, so any exit without a row, including an error, reports that no
            ' record was found.
            bRecordFound = False

            Dim sSQL As String = ""
            Dim sWhere As String = ""
            ' Create a new datetime with the specified date with times at 23:59:59

            dteDate = New DateTime(dteDate.Year, dteDate.Month, dteDate.Day, 23, 59, 59)

            ' Only statements of this bank account are considered.
            sWhere = " WHERE [BankAccountID] = " & lBankID
            ' StatementDate is compared with the end of dteDate. A statement dated on dteDate
            ' itself therefore counts as the last closed statement.
            sWhere &= " AND [StatementDate] < " & typConnection.dbcConnector.Date2SQL(dteDate)
            sWhere &= " AND [FolioNo] = '' "
            ' Cancelled reconciliations never supply the closing balance.
            sWhere &= " AND [StatusID] <> " & clsBankRecVariables.BankRecStatusID_Cancelled
            ' The newest statement comes first, and ID breaks ties between statements on the same
            ' date. Only the first row is read.
            sWhere &= " ORDER BY [StatementDate] DESC, [ID] DESC "

            ' The whole of sWhere, ORDER BY included, is handed to the header query builder as its
            ' condition.
            sSQL = clsFMS_BankReconciliation.GetSQL_FMS_BankReconciliation(typConnection, sWhere)

            With typConnection
                Dim dsRecordData As DataSet
                With .dbcConnector
                    dsRecordData = .GetDataSet(sSQL)
                    Select Case .DatasetIsEmpty(dsRecordData)
                        Case DBConnector.TrueFalseErrorType.Error
                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                        Case DBConnector.TrueFalseErrorType.False
                            bRecordFound = True
                            ' GetValue turns the ClosingBalance text into the number that is
                            ' returned.
                            decLastStatementClosing = gcmlFunction.GetValue(dsRecordData.Tables(0).Rows(0).Item("ClosingBalance").ToString)
                            ' The next statement opens one day after the last statement date.
                            dteOpeningDate = CDate(dsRecordData.Tables(0).Rows(0).Item("StatementDate")).AddDays(1)

                    End Select
                End With
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' With no matching statement the result is 0, and dteOpeningDate keeps whatever value the
        ' caller passed in.
        Return decLastStatementClosing
    End Function

    ''' <summary>
    ''' Prints a saved reconciliation, choosing the report by whether its header has a GL account.
    ''' </summary>
    Public Shared Sub PrintBankReconciliation(ByVal lBankRecID As Int64, ByVal typConnection As clsConnectionVars)


        Try

            Dim hshParameters As New Hashtable

            ' clsBankRecVariables is initialised before anything in this method uses it.
            clsBankRecVariables.Initialise(typConnection)

            ' The key with percent signs is handed to clsPrinting.Print, with the reconciliation
            ' ID as its value.
            hshParameters.Item("%BankReconciliationID%") = lBankRecID
            ' A reconciliation with no GL account prints the bank report. One with a GL account
            ' prints the GL account report.
            If clsFMS_BankReconciliation.GetFMS_BankReconciliation(lBankRecID, typConnection).GLAccountID = 0 Then
                ' The header is loaded a second time, by ID, only to read GLAccountID for this
                ' choice.
                clsPrinting.Print("FMS_BankReconciliation", typConnection, hshParameters)
            Else
                clsPrinting.Print("FMS_GLAccountReconciliation", typConnection, hshParameters)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


    End Sub

    ''' <summary>
    ''' Returns the next statement number for one bank account. The number is generated inside SQL,
    ''' so the numbering can be limited to that account's non-cancelled statements.
    ''' </summary>
    Public Shared Function GetStatementNo_AutoNumber(ByVal lBankAccountID As Int64, ByVal typConnection As clsConnectionVars) As String
        Dim sStatementNo As String = ""
        Try
            Dim sSQL As String = ""
            Dim sWhere As String = ""
            With typConnection


                ' The condition starts with AND because it is added to a condition inside the
                ' number generator.
                sWhere &= " AND BankAccountID = " & lBankAccountID
                ' Cancelled statements are kept out of the condition passed to the generator.
                sWhere &= " AND StatusID <> " & clsBankRecVariables.BankRecStatusID_Cancelled

                ' The variable holds the generated number so that the final SELECT can return it
                ' as a single named column.
                sSQL &= " DECLARE @StatementNo AS VARCHAR(50)" & vbNewLine
                ' The number is generated inside the SQL batch and read back from the single row
                ' it selects.
                sSQL &= " SET @StatementNo = (" & clsCommonFunctions.GenerateNumber("BANK_RECONCILIATION_STATEMENTNO", typConnection, , , , sWhere) & ") " & vbNewLine
                sSQL &= " SELECT @StatementNo AS StatementNo"

                ' Using disposes the dataset once the number has been read.
                Using dsRecordNo As DataSet = .dbcConnector.GetDataSet(sSQL)
                    With .dbcConnector
                        Select Case .DatasetIsEmpty(dsRecordNo)
                            Case DBConnector.TrueFalseErrorType.Error
                                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                            Case DBConnector.TrueFalseErrorType.False
                                sStatementNo = dsRecordNo.Tables(0).Rows(0).Item("StatementNo").ToString
                        End Select
                    End With
                End Using
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Empty text when the query fails, returns no row or throws.
        Return sStatementNo
    End Function

    ''' <summary>
    ''' Builds one batch that cancels a saved reconciliation. It resets every source item's flag,
    ''' removes tax rows, marks extras cancelled, clears cheque dates and writes an audit entry,
    ''' then runs it all with CompleteTransaction. Returns True only when that batch succeeds.
    ''' </summary>
    Public Shared Function CancelBankReconciliation(ByVal typBankReconciliation As cls_FMS_BankReconciliation, _
                                                             ByVal typConnection As clsConnectionVars) As Boolean

        Dim bResult As Boolean = False

        Try

            Dim sSQL As String = ""

            ' INITIALISATION
            Dim bIsCreditCard As Boolean = (clsBankAccount.GetFMS_BankAccount(typBankReconciliation.BankAccountID, typConnection).CreditorID > 0)
            ' An account counts as a credit card when its bank account has CreditorID > 0, and
            ' that decides which creditor payment flag is reset. Details are read from the
            ' database, so the cancellation undoes what was saved, not what
            ' typBankReconciliation.Details holds.
            Dim ltypBankRecDetail() As cls_FMS_BankReconciliation_Detail = clsFMS_BankReconciliation_Detail.GetFMS_BankReconciliation_Details(typBankReconciliation.ID, typConnection)

            ' The status update only starts the batch. Nothing runs until CompleteTransaction at
            ' the end, so an early exit leaves the database unchanged.
            sSQL = clsFMS_BankReconciliation.GetSQL_UpdateStatus(typBankReconciliation.ID, clsBankRecVariables.BankRecStatusID_Cancelled, typConnection)

            ' Every saved line has its flag reset to No, extras and auto EFT registers included,
            ' before its type-specific steps.
            For Each typDetail As cls_FMS_BankReconciliation_Detail In ltypBankRecDetail
                ' ---------------------------------------------
                ' Reset Reconciliation Flags
                ' ---------------------------------------------
                sSQL &= GetSQL_UpdateReconciliationFlag(typDetail.ReferenceTypeID, typDetail.ReferenceID, bIsCreditCard, typConnection, , DBConnector.YesNoType.No)

                ' ------------------------------------------------------------------
                '2. Reconciliation Extra - Reconciliation Flags (DELETE)
                ' ------------------------------------------------------------------
                If typDetail.ReferenceTypeID = clsBankRecVariables.BankRecReferenceType_ReconciliationExtra.ID Then
                    If clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.enumICSThaiGST, typConnection) Then
                        ' With Thai GST installed, the extra's Thai tax rows are deleted. No BAS
                        ' period check is made on this path.
                        sSQL &= clsThaiTax_Detail.GetSQL_Delete_ThaiTax_Detail(typDetail.ReferenceTypeID, typDetail.ReferenceID, typConnection)
                    Else
                        '2015.03.20:CONFIRMED - VAT / BAS

                        'Check if any of the affected BAS period is locked, if yes then do not delete 
                        If clsBAS_Calendar.GetFMS_BAS_Calendar(clsBASDetail.GetFMS_BAS_Detail(clsBankRecVariables.ExtraItemBASDocumentTypeID, typDetail.ReferenceID, typConnection).BASPeriodID, typConnection).PeriodStatusID = clsParamVar.GetID(typConnection, "BAS_PERIOD_STATUS", 2) Then
                            ' The extra's BAS row leads to its period, and the period status is
                            ' compared with the ID GetID returns for BAS_PERIOD_STATUS and 2. On a
                            ' match this message is shown and the method stops.
                            typConnection.chlHandler.MLMsg_Handler("clsBankReconciliation_3", MsgBoxStyle.Exclamation)
                            ' Leaving here skips CompleteTransaction, so no part of the
                            ' cancellation is applied and False is returned.
                            Exit Function
                        Else
                            sSQL &= clsBASDetail.GetSQL_Delete_FMS_BAS_Detail(clsBankRecVariables.ExtraItemBASDocumentTypeID, typDetail.ReferenceID, typConnection)
                        End If
                    End If
                    ' Extras are marked cancelled rather than deleted, which keeps them out of the
                    ' extras query.
                    sSQL &= clsReconciliationExtra.GetSQL_UpdateStatus(typDetail.ReferenceID, clsBankRecVariables.ReconciliationExtraStatusID_Cancelled, typConnection)

                    '2015.02.11
                    '-----------------------------------------------------------------------------------------------
                ElseIf typDetail.ReferenceTypeID = clsBankRecVariables.BankRecReferenceType_Creditorpayment_AutoEFT.ID Then
                    ' The flag reset above covers the register itself. This line also resets the
                    ' creditor payments inside it.
                    sSQL &= GetSQL_UpdateCreditorPaymentReconciliationFlag_ForAutoEFT(typDetail.ReferenceID, typConnection, DBConnector.YesNoType.No)
                End If
            Next

            ' After the loop, the presented dates are cleared for cheques of creditor payments and
            ' prompt payments on this reconciliation.
            sSQL &= GetSQL_ResetChequePresentation(typBankReconciliation.ID, typConnection)
            ' The audit entry is part of the same batch, so it is written only together with the
            ' cancellation.
            sSQL &= clsAuditLog.GetSQLAuditLog(EnumAuditLog_SourceName.Account_Reconciliation, EnumAuditLog_Action.Cancel, typBankReconciliation.ID, typBankReconciliation.StatementNo, typConnection) & vbNewLine


            ' 3. Execute. - Return message
            bResult = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
            ' The flag updates, deletions, status changes, cheque resets and audit entry either
            ' succeed together in the batch run above or are reported here as one failure.
            If bResult = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' GetAccountBalanceAtDate
    ''' </summary>
    ''' <param name="dteEffective">Date</param>
    ''' <param name="lBankAccountID">Bank Account ID</param>
    ''' <param name="lCreditorID"></param>
    ''' <param name="lGLAccountID">GL Account ID</param>
    ''' <param name="typConnection">Connection Vars</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Updates
    ''' 20090407  Gets the balance if a Creditor card is being reconciled
    ''' </remarks>
    Public Shared Function GetAccountBalanceAtDate(ByVal dteEffective As Date, ByVal lBankAccountID As Int64, ByVal lCreditorID As Int64, ByVal lGLAccountID As Int64, ByVal typConnection As clsConnectionVars) As Decimal

        ' Picks the balance source from the IDs given: the GL account balance when there is no
        ' bank account, the creditor balance for a card account, and the bank account balance
        ' otherwise.
        Dim decReturn As Decimal
        Try

            Dim sSQL As String = ""
            Dim dsData As DataSet
            Dim typPeriodDetail As New cls_FMS_GL_Calendar
            ' With neither a bank account nor a GL account, 0 is returned without a query.
            If lBankAccountID = 0 And lGLAccountID = 0 Then Return 0

            ' With no bank account the GL account balance is used.
            If lBankAccountID = 0 Then

                ' The database function dbo.GetGLAccountBalanceAtDate computes the balance.
                ' dteEffective is passed as given and is not moved to the end of the day.
                sSQL = " SELECT dbo.GetGLAccountBalanceAtDate(" & lGLAccountID & ", " & typConnection.dbcConnector.Date2SQL(dteEffective) & ") AS Balance" & vbNewLine
                With typConnection
                    With .dbcConnector
                        dsData = .GetDataSet(sSQL)
                        Select Case .DatasetIsEmpty(dsData)
                            Case DBConnector.TrueFalseErrorType.False

                                decReturn = gcmlFunction.GetValue(dsData.Tables(0).Rows(0).Item("Balance").ToString)
                            Case DBConnector.TrueFalseErrorType.Error
                                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                        End Select
                    End With
                End With

            ElseIf lCreditorID > 0 Then
                ' A card account balance is the creditor's opening balance for the GL period plus
                ' the period's transactions up to the date. For example, an opening balance of
                ' 1,000 with transactions of 200 and -50 gives 1,150.
                clsGL_CalendarFunction.GetGLPeriodID(dteEffective, typPeriodDetail, False, typConnection)
                ' This branch runs when a bank account has a creditor, which marks it as a card
                ' account. GetGLPeriodID is given typPeriodDetail for the period holding
                ' dteEffective, and that period's GLPeriod and ID choose the opening balance and
                ' the transactions summed below.
                decReturn = clsCreditorTransaction.GetOpeningBalance(lCreditorID, typPeriodDetail.GLPeriod, typConnection)
                sSQL = "SELECT SUM(TransactionAmount) AS Amount FROM FMS_CreditorTransaction WHERE CreditorID = " & lCreditorID
                sSQL &= " AND GLPeriodID = " & typPeriodDetail.ID
                ' RecordDate is compared with dteEffective as given, so the time part of
                ' dteEffective matters.
                sSQL &= " AND RecordDate <=" & typConnection.dbcConnector.Date2SQL(dteEffective)
                dsData = typConnection.dbcConnector.GetDataSet(sSQL)

                Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
                    Case DBConnector.TrueFalseErrorType.False
                        ' A NULL sum means the period has no transactions yet, so the opening
                        ' balance stands.
                        If IsDBNull(dsData.Tables(0).Rows(0).Item("Amount")) = False Then decReturn += dsData.Tables(0).Rows(0).Item("Amount")
                    Case DBConnector.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End Select
            Else

                ' Ordinary bank accounts use the database function
                ' dbo.GetBankAccountBalanceAtDate.
                sSQL = " SELECT dbo.GetBankAccountBalanceAtDate(" & lBankAccountID & ", " & typConnection.dbcConnector.Date2SQL(dteEffective) & ") AS Balance" & vbNewLine
                With typConnection
                    With .dbcConnector
                        dsData = .GetDataSet(sSQL)
                        Select Case .DatasetIsEmpty(dsData)
                            Case DBConnector.TrueFalseErrorType.False

                                decReturn = gcmlFunction.GetValue(dsData.Tables(0).Rows(0).Item("Balance").ToString)
                            Case DBConnector.TrueFalseErrorType.Error
                                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                        End Select
                    End With
                End With
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Returns 0 when the chosen query yields no row or fails.
        Return decReturn
    End Function

    ''' <summary>
    ''' Changes a header's status only if it still has the status the caller expects and nobody
    ''' holds a record lock on it. Returns True when the update runs.
    ''' </summary>
    Public Shared Function ChangeBankRecStatus(ByVal lBankRecID As Int64, _
                                                    ByVal lNewStatusID As Int64, _
                                                    ByVal lExpectedStatusID As Int64, _
                                                    ByVal typConnection As clsConnectionVars) As Boolean

        Try
            Dim sSQL As String = ""
            Dim sLockerUsername As String = ""
            Dim typBankRec As cls_FMS_BankReconciliation
            ' The record is reloaded so that its current status can be compared with the status
            ' the caller saw when it loaded the record.
            typBankRec = GetBankReconciliation(lBankRecID, False, typConnection)
            ' Check what the status the record had when it was loaded
            If typBankRec.StatusID <> lExpectedStatusID Then

                typConnection.chlHandler.MLMsg_Handler("clsBankReconciliation_4", MsgBoxStyle.Exclamation, typBankRec.ReconciliationNo)
                Return False
            End If

            ' Check if anybody has a lock on the Bank Reconciliation.
            If clsRecordLock.CheckLock(typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", ManageParameters.SearchParam_Types.NumField1, 169), lBankRecID, False, typConnection, sLockerUsername) <> DBConnector.TrueFalseErrorType.False Then
                ' Any result other than TFE_False, including an error from the lock check, is
                ' treated as locked.
                typConnection.chlHandler.MLMsg_Handler("stdRecordLocked", MsgBoxStyle.Exclamation, sLockerUsername)
                ' Returning here leaves the status unchanged. The message above names the user
                ' held in sLockerUsername after CheckLock.
                Return False
            End If

            ' Only StatusID is written. The header's other fields are left alone.
            sSQL = "UPDATE FMS_BankReconciliation SET StatusID = " & lNewStatusID & " WHERE ID = " & lBankRecID

            ' Complete the transaction.
            Dim bResult As Boolean = typConnection.dbcConnector.ExecSQL(sSQL)
            ' ExecSQL ran this single statement on its own, outside CompleteTransaction.
            If bResult = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' The error is cleared after it is reported, so the next statement on this
                ' connection does not pick it up.
                typConnection.dbcConnector.ClearErrorException()
            End If
            Return bResult
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the stored procedure dbo.CreatePOSBankDeposits with no arguments, and returns True when
    ''' it completes.
    ''' </summary>
    Public Shared Function CreateDeposits(ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = "EXEC dbo.CreatePOSBankDeposits "

            If typConnection.dbcConnector.ExecSQL(sSQL) = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Cleared after it is reported, the same as in ChangeBankRecStatus.
                typConnection.dbcConnector.ClearErrorException()
                Return False
            End If

            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Called only by the advanced text box
    ''' </summary>
    ''' <param name="lID"></param>
    ''' <param name="sCode"></param>
    ''' <param name="sDescription"></param>
    ''' <param name="sSearch1"></param>
    ''' <param name="sSearch2"></param>
    ''' <param name="eSearch"></param>
    ''' <param name="chlHandler"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' 20081202  Based on property of class, search using either Code or Reconciliation No.
    ''' </remarks>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        ' Looks up a header for the advanced text box, by ID or by code. lID and sCode are filled
        ' only when exactly one row matches.
        Try

            Dim sSQL As String = ""

            sSQL &= " SELECT "
            If eSearch <> AdvancedTextBox.eSearchField.ID Then
                ' TOP 2 is enough to tell a single match from several without reading every row.
                ' Several matches return False so that the grid is shown.
                sSQL &= " TOP 2 "
            End If

            sSQL &= "  [FMS_BankReconciliation].[ID] "
            ' The Code column is ReconciliationNo or StatementNo, as chosen by the constructor,
            ' and the code search below matches the same column.
            If _bUseReconciliationNo Then
                sSQL &= ", [FMS_BankReconciliation].[ReconciliationNo] AS Code "
            Else
                sSQL &= ", [FMS_BankReconciliation].[StatementNo] AS Code"
            End If
            sSQL &= " FROM [FMS_BankReconciliation] "

            If eSearch = AdvancedTextBox.eSearchField.ID Then
                ' A search by ID runs without TOP. For any search field other than ID or Code no
                ' WHERE clause is added.
                sSQL &= " WHERE [FMS_BankReconciliation].[ID] = " & lID

            ElseIf eSearch = AdvancedTextBox.eSearchField.Code Then

                If _bUseReconciliationNo Then
                    ' ReconciliationNo is matched across all bank accounts.
                    sSQL &= " WHERE [FMS_BankReconciliation].[ReconciliationNo] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                Else
                    sSQL &= " WHERE [FMS_BankReconciliation].[StatementNo] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    ' A nonzero Val(sSearch1) limits the code search to that bank account. An
                    ' empty or non-numeric value searches all accounts.
                    If Val(sSearch1) <> 0 Then
                        ' Val keeps only the leading number, so an sSearch1 of "12abc" filters on
                        ' bank account 12.
                        sSQL &= " AND BankAccountID=" & Val(sSearch1)
                    End If
                End If

            End If

            ' Queries through chlHandler.DatabaseObject, since this interface method receives a
            ' handler, not a connection.
            Dim dsItemList As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dsItemList)

                Case DBConnector.TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False

                ' True from DatasetIsEmpty means no rows, so nothing is filled.
                Case DBConnector.TrueFalseErrorType.True
                    Return False

                Case DBConnector.TrueFalseErrorType.False

                    ' If there is more than one record found, 
                    ' return false, so that the grid can be brought up
                    If dsItemList.Tables(0).Rows.Count > 1 Then
                        Return False
                    End If

                    ' Gets the first record's details.
                    sCode = dsItemList.Tables(0).Rows(0).Item("Code").ToString
                    ' The description is always returned blank.
                    sDescription = ""
                    ' lID is overwritten as well, so after a code search the caller holds the ID
                    ' of the matched row.
                    lID = CLng(dsItemList.Tables(0).Rows(0).Item("ID"))
                    Return True
            End Select


        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


        ' Reached only after an exception.
        Return False
    End Function
End Class
