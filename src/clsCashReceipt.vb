' Builds and runs the database work for debtor cash receipts: loading a debtor's open transactions
' into a grid, posting receipt lines as debtor transactions, reversing committed receipts and
' recording BAS tax. Each receipt line becomes a chain of debtor transactions: payment, then
' settlement discount, adjustment and withholding tax, each starting from the balance the previous
' one left. The save methods concatenate these with header, line, tax, voucher and sub-line
' statements into one SQL string that is returned to the caller. Parameter IDs the builders share
' are cached in shared fields and loaded on first use by SetParamIDs.
Imports System.Text.RegularExpressions
Imports CommonLibrary
''' <summary>
''' All working members are Shared, so callers use them without creating an object. An instance
''' carries only the dispose flag, and its IDisposable support releases nothing.
''' </summary>
Public Class clsCashReceipt
    Implements IDisposable

    ''' <summary>
    ''' Cached parameter IDs for the debtor transaction record types, filled by SetParamIDs. This
    ''' field doubles as the load flag. Each method that reads the cache first tests it for zero and
    ''' calls SetParamIDs, so once it holds a non-zero value the lookups are not repeated. If the
    ''' lookup itself yields zero, they run again on every call.
    ''' </summary>
    Private Shared _lDebtorTxnTypeID As Long
    Private Shared _lDebtorTxnSettleTypeID As Long
    Private Shared _lDebtorTxnWithholdingTaxTypeID As Long
    Private Shared _lDebtorTxnAdjustmentTypeID As Long
    ''' <summary>
    ''' Cached document reference type IDs. The debtor-receipt ID is written as PaymentTypeID on
    ''' every transaction this class builds, and it is passed to the Thai tax detail builder. The
    ''' three unallocated IDs become the DocumentTypeID of the unallocated cash, discount and
    ''' adjustment transactions. That DocumentTypeID is the only field that tells those three apart,
    ''' because they share the receipt record type.
    ''' </summary>
    Private Shared _lDocTypeID_DebtorReceipt As Long
    Private Shared _lDocTypeID_UnallocatedCash As Long
    Private Shared _lDocTypeID_UnallocatedDiscount As Long
    Private Shared _lDocTypeID_UnallocatedAdjustment As Long

    ''' <summary>
    ''' Resolves eight parameter rows and stores them in the shared cache: four from
    ''' DEBTOR_TXN_RECORD_TYPE and four from DOCUMENT_REF_TYPE. Each row is found by matching
    ''' NumField1 against an enum value, with results sorted by ID. The assignments run in order
    ''' inside one Try. An exception therefore stops the remaining lookups, is reported through the
    ''' connection's error handler and is not rethrown, so fields not yet reached keep their
    ''' previous values.
    ''' </summary>
    Private Shared Sub SetParamIDs(ByVal typConnection As clsConnectionVars)
        Try
            ' The receipt record type is assigned first. It is the field every caller tests for
            ' zero before calling this method, so once it is set the remaining lookups are treated
            ' as done.
            _lDebtorTxnTypeID = CType(typConnection.prmParameters.GetParamID("DEBTOR_TXN_RECORD_TYPE",
                                      ManageParameters.SearchParam_Types.NumField1,
                                      eDebtorTransactionRecordType.Receipt,
                                      ManageParameters.SearchParam_SortByTypes.ID), Long)
            _lDebtorTxnSettleTypeID = CType(typConnection.prmParameters.GetParamID("DEBTOR_TXN_RECORD_TYPE",
                                          ManageParameters.SearchParam_Types.NumField1,
                                          eDebtorTransactionRecordType.Settlement_Discount,
                                          ManageParameters.SearchParam_SortByTypes.ID), Long)
            _lDebtorTxnWithholdingTaxTypeID = CType(typConnection.prmParameters.GetParamID("DEBTOR_TXN_RECORD_TYPE",
                                          ManageParameters.SearchParam_Types.NumField1,
                                          eDebtorTransactionRecordType.WithholdingTax,
                                          ManageParameters.SearchParam_SortByTypes.ID), Long)
            _lDebtorTxnAdjustmentTypeID = CType(typConnection.prmParameters.GetParamID("DEBTOR_TXN_RECORD_TYPE",
                                                ManageParameters.SearchParam_Types.NumField1,
                                                eDebtorTransactionRecordType.Adjustment,
                                                ManageParameters.SearchParam_SortByTypes.ID), Long)

            ' The document reference types use the same lookup shape, against the
            ' DOCUMENT_REF_TYPE group rather than the debtor transaction record types.
            _lDocTypeID_DebtorReceipt = CType(typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE",
                                                ManageParameters.SearchParam_Types.NumField1,
                                                eDocumentReferenceType.Debtor_Receipt,
                                                ManageParameters.SearchParam_SortByTypes.ID), Long)

            _lDocTypeID_UnallocatedCash = CType(typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE",
                                                ManageParameters.SearchParam_Types.NumField1,
                                                eDocumentReferenceType.UnAllocatedCash,
                                                ManageParameters.SearchParam_SortByTypes.ID), Long)

            _lDocTypeID_UnallocatedDiscount = CType(typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE",
                                                ManageParameters.SearchParam_Types.NumField1,
                                                eDocumentReferenceType.UnAllocatedDiscount,
                                                ManageParameters.SearchParam_SortByTypes.ID), Long)

            _lDocTypeID_UnallocatedAdjustment = CType(typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE",
                                                ManageParameters.SearchParam_Types.NumField1,
                                                eDocumentReferenceType.DebtorUnallocatedAdjustment,
                                                ManageParameters.SearchParam_SortByTypes.ID), Long)
        Catch ex As Exception
            ' The error is shown and swallowed. Callers continue with whatever values the cache
            ' holds at that point.
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Generate Cash Receipt No
    ''' </summary>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <history> 20080922 <![CDATA[ Use empty martix for _          gcmlFunction.Generate_Number parameters based-on new function ]]> </history>
    ''' <history> 20080919 <![CDATA[ Change gcmlFunction.Load_Number_Setup to _          gcmlFunction.Generate_Number based-on new number generator structure ]]> </history>
    ''' <history> 20080826 <![CDATA[ GetCashReceiptNo ]]> </history>
    Public Shared Function GetCashReceiptNo(ByVal typConnection As clsConnectionVars) As String
        Dim sErrMsg As String = ""
        Dim strRefNo As String = ""
        Try
            ' Draws the next number from the CASH_RECEIPT series through the common generator,
            ' with blank, zero and False values for its remaining arguments. If the call throws,
            ' the error is reported and the empty initial value is returned, so callers must treat
            ' an empty string as no number issued.
            strRefNo = clsCommonFunctions.GenerateNumber("CASH_RECEIPT", typConnection, sErrMsg, "", False, "", 0, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strRefNo
    End Function

    ''' <summary>
    '''   Gets the Pre cash receipt No
    ''' </summary>
    ''' <history>
    '''   26/05/2008 - [Change call to new gcmlfunction. load_number_setup]
    ''' </history>
    ''' <param name="typConnection"> </param>
    ''' <returns> </returns>
    Public Shared Function GetPreCashReceiptNo(ByVal typConnection As clsConnectionVars) As String
        Dim strRefNo As String = ""

        Try
            ' Works like GetCashReceiptNo but on the PRE_CASH_RECEIPT series. Where
            ' GetCashReceiptNo passes its own error-message variable, this call passes an empty
            ' literal. An exception is reported and leaves the empty string as the result.
            strRefNo = clsCommonFunctions.GenerateNumber("PRE_CASH_RECEIPT", typConnection, "", "", False, "", 0, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strRefNo
    End Function

    ''' <summary>
    ''' Returns an empty view whose column names and types match the grid of debtor transactions.
    ''' LoadDebtorTxnToGrid binds it when no debtor is chosen, so the grid keeps its layout with no
    ''' rows. The query that fills the grid for a real debtor also returns DocTxnType, ParentFlag,
    ''' PrePaid and ProFormaInvoiceID, which this schema lacks. Code reading those columns cannot
    ''' rely on them while the grid shows this empty view.
    ''' </summary>
    Public Shared Function GetInitialisedDataview(ByVal typConnection As clsConnectionVars) As DataView
        Dim dtsTemp As New DataSet

        Try
            ' A freshly created DataSet has no tables, so this test is always true and the table
            ' named Table is created here. The Tables(0) used when building the view refers to
            ' this same table.
            If dtsTemp.Tables("Table") Is Nothing Then
                dtsTemp.Tables.Add("Table")
            End If

            With dtsTemp.Tables("Table").Columns
                .Add("ID", GetType(Long))
                .Add("LineNo", GetType(String))
                .Add("Debtor", GetType(String))
                .Add("DocType", GetType(String))
                .Add("TransactionDate", GetType(Date))
                .Add("Reference", GetType(String))
                .Add("DocumentReference", GetType(String))
                .Add("OriginalAmount", GetType(Double))
                .Add("BalanceOutstanding", GetType(Double))
                .Add("AmountPaid_Allocated", GetType(Double))
                .Add("DiscountAllowed", GetType(Double))
                .Add("Adjustments", GetType(Double))
                ' WithholdingTaxAmount is typed Decimal while the other amount columns are Double,
                ' so code that adds them together has to convert between the two types.
                .Add("WithholdingTaxAmount", GetType(Decimal))
                .Add("NewBalance", GetType(Double))
                .Add("Select", GetType(Integer))
                .Add("DebtorID", GetType(Long))
                .Add("DocRefTypeID", GetType(Long))
                .Add("DocRefID", GetType(Long))
                .Add("OriginalDate", GetType(Date))
                .Add("DueDate", GetType(Date))
                .Add("ConsolidateInv", GetType(Integer))
                .Add("ServiceInv", GetType(Integer))
            End With

            gcmlFunction.SetDefault(dtsTemp, "Table")

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' The table is added before any column or default is set, so a view is returned even when
        ' adding columns or SetDefault throws. In that case the view has whatever columns were
        ' added before the error.
        Return New DataView(dtsTemp.Tables(0))
    End Function


    ''' <summary>
    '''   Load DebtorTxns
    ''' </summary>
    ''' <param name="grdGrid">        </param>
    ''' <param name="lDebtorID">      </param>
    ''' <param name="dteUpToDate">    </param>
    ''' <param name="typDocRefTypeVar"></param>
    ''' <param name="typConnection">  </param>
    ''' <history>
    '''   20090210 <![CDATA[ change filter criteria logic from CR date to receiptdate field ]]>
    '''   20090829 <![CDATA[ change display information on desciption and doc ref to handle for different doc txn type ]]>
    '''   20090820 <![CDATA[ scroll left invoice notes grid after populate this grid ]]>
    '''   20090730 <![CDATA[ add filter "closing balance > 0" ]]>
    ''' </history>
    ''' <returns>    </returns>
    Public Shared Function LoadDebtorTxnToGrid(ByRef grdGrid As ICSGrid.StdGrid,
                                               ByVal lDebtorID As Long,
                                               ByVal lCashReceiptID As Long,
                                               ByVal dteUpToDate As Date,
                                               ByVal typDocRefTypeVar As clsDocumentReferenceType,
                                               ByVal bInclChildDebtors As Boolean,
                                               ByVal typConnection As clsConnectionVars) As Boolean

        ' Builds one T-SQL batch: variable declarations, then a SELECT over FMS_DebtorTransaction
        ' joined to every kind of source document, then the filter text assembled first. The
        ' result has one row per open document, showing its latest balance. When receipt
        ' lCashReceiptID already has a line for that document, the row carries that line's amounts
        ' and Select is 1. IDs are spliced in as numeric literals and dates through Date2SQL. The
        ' method returns True once the grid's DataSource is assigned; an exception is reported and
        ' returns False.
        Dim blnLoadGridOK As Boolean = False
        Dim strSQL_Filter As String = ""
        Dim strSQL_Select As String = ""

        Try
            'limit dataset columns as an object memory
            'begin 
            If lDebtorID < 1 Then
                ' A debtor ID below 1 means no debtor is chosen. The grid gets the empty schema
                ' and the method still returns True.
                grdGrid.DataSource = clsCashReceipt.GetInitialisedDataview(typConnection)
            Else
                strSQL_Filter = ""
                ' The filter keeps only rows with GLPeriodID_FullyPaid_Allocated below 1 that
                ' belong either to this debtor or to a debtor whose ParentID is this debtor. The
                ' parent test only applies when @InclChildDebtors is 1; with 0 it compares
                ' ParentID against -1. @InclChildDebtors is declared and set in the select
                ' prelude, so this text only works when appended after that prelude in the same
                ' batch.
                strSQL_Filter &= " WHERE " & vbNewLine
                strSQL_Filter &= " [GLPeriodID_FullyPaid_Allocated] < 1 " & vbNewLine
                strSQL_Filter &= " AND " & vbNewLine
                strSQL_Filter &= " ( " & vbNewLine
                strSQL_Filter &= "     DBT_TXN.[DebtorID] = " & lDebtorID & vbNewLine
                strSQL_Filter &= "     OR " & vbNewLine
                strSQL_Filter &= "     [Debtor].[ParentID] = ( CASE WHEN @InclChildDebtors = 1 THEN " & lDebtorID & " ELSE -1 END ) " & vbNewLine
                strSQL_Filter &= " ) " & vbNewLine

                ' A valid cut-off date is widened to 23:59:59 on the same day, so transactions
                ' recorded at any time that day are included; a cut-off at midnight becomes one
                ' second before the next midnight. The widened value is written back to
                ' dteUpToDate, so the subquery below uses it too.
                If gcmlFunction.ValidDate(dteUpToDate) Then
                    dteUpToDate = New Date(dteUpToDate.Year, dteUpToDate.Month, dteUpToDate.Day, 23, 59, 59)
                    strSQL_Filter &= " AND " & vbNewLine
                    strSQL_Filter &= " DBT_TXN.[RecordDate] <= " & typConnection.dbcConnector.Date2SQL(dteUpToDate) & vbNewLine
                End If

                ' Keeps only the newest transaction per source document. Within the same debtor
                ' scope, cut-off and unpaid test, the subquery picks the row with the latest
                ' RecordDate for the same DocumentReferenceID and DocumentTypeID. ID descending
                ' breaks ties: of rows 10, 12 and 14 for one document, where 12 and 14 share the
                ' latest RecordDate, only row 14 is returned.
                strSQL_Filter &= " AND DBT_TXN.ID = (" & vbNewLine
                strSQL_Filter &= "       SELECT TOP 1 CurTrans.ID " & vbNewLine
                strSQL_Filter &= "       FROM " & vbNewLine
                strSQL_Filter &= "         FMS_DebtorTransaction AS CurTrans" & vbNewLine

                ' Inside the subquery the parent test is decided by the VB Boolean rather than the
                ' SQL variable. The debtor join is added only when child debtors are included,
                ' because ParentID is needed only then.
                If bInclChildDebtors Then
                    strSQL_Filter &= "         LEFT JOIN Debtor AS CurDebtor ON CurDebtor.ID = CurTrans.DebtorID" & vbNewLine
                End If

                strSQL_Filter &= "       WHERE (CurTrans.DebtorID = " & lDebtorID
                If bInclChildDebtors Then
                    strSQL_Filter &= " OR CurDebtor.ParentID = " & lDebtorID & vbNewLine
                End If
                strSQL_Filter &= "       ) " & vbNewLine
                If gcmlFunction.ValidDate(dteUpToDate) Then
                    strSQL_Filter &= "         AND RecordDate <= " & typConnection.dbcConnector.Date2SQL(dteUpToDate) & vbNewLine
                End If
                strSQL_Filter &= "         AND GLPeriodID_FullyPaid_Allocated < 1" & vbNewLine
                strSQL_Filter &= "         AND CurTrans.DocumentReferenceID = DBT_TXN.DocumentReferenceID " & vbNewLine
                strSQL_Filter &= "         AND Curtrans.DocumentTypeID = DBT_TXN.DocumentTypeID " & vbNewLine
                strSQL_Filter &= "       ORDER BY CurTrans.RecordDate DESC,CurTrans.ID DESC" & vbNewLine
                strSQL_Filter &= ")" & vbNewLine

                ' The prelude declares the variables used by the filter and the select list.
                ' @ParentFlag is 1 only when receipt lCashReceiptID exists and its ParentFlag is
                ' 1. A missing header makes the scalar subquery NULL, which falls through to 0.
                strSQL_Select = "DECLARE @InclChildDebtors AS INT " & vbNewLine

                strSQL_Select &= "DECLARE @ParentFlag AS INT " & vbNewLine
                strSQL_Select &= "SET @ParentFlag = CASE WHEN (SELECT [ParentFlag] FROM [FMS_CashReceiptsHeader] WHERE [ID] = " & lCashReceiptID & " ) = 1 THEN 1 ELSE 0 END " & vbNewLine

                If bInclChildDebtors Then
                    strSQL_Select &= "SET @InclChildDebtors = 1 " & vbNewLine
                Else
                    strSQL_Select &= "SET @InclChildDebtors = 0 " & vbNewLine
                End If

                strSQL_Select &= " SELECT	" & vbNewLine
                strSQL_Select &= "     DBT_TXN.[ID] AS [ID] " & vbNewLine
                strSQL_Select &= "   , DBT_TXN.DebtorID AS [DebtorID]" & vbNewLine
                strSQL_Select &= "   , Debtor.DebtorNo AS [Debtor]" & vbNewLine
                strSQL_Select &= "   , '' AS [LineNo]" & vbNewLine
                ' Reference takes the number from whichever source document joined, tested in this
                ' order: invoice or credit note number, receipt number for unallocated receipt
                ' rows, journal number, then initial-load reference. A row matching none of these
                ' gets an empty string.
                strSQL_Select &= " 	, CASE WHEN [INV].ID > 0 THEN " & vbNewLine
                strSQL_Select &= "       [INV].InvoiceNo " & vbNewLine
                strSQL_Select &= " 	  WHEN [CASH_REC].ID > 0 THEN " & vbNewLine
                strSQL_Select &= "       [CASH_REC].ReceiptNo " & vbNewLine
                strSQL_Select &= "     WHEN [JOURNAL].[ID] > 0 THEN " & vbNewLine
                strSQL_Select &= "       [JOURNAL].[JournalNo] " & vbNewLine
                strSQL_Select &= "     WHEN [INITIAL].[ID] > 0 THEN " & vbNewLine
                strSQL_Select &= "       [Initial].[Reference] " & vbNewLine
                strSQL_Select &= "     ELSE " & vbNewLine
                strSQL_Select &= "       '' " & vbNewLine
                strSQL_Select &= "     END " & vbNewLine
                strSQL_Select &= "     AS [Reference] " & vbNewLine
                ' For invoices, DocumentReference is TextField1 when the invoice is not
                ' consolidated and its run type's NumField1 is 7 or 10; otherwise it is
                ' TextField13. Unallocated receipt rows give their payment reference, journals an
                ' empty string, and initial loads their description.
                strSQL_Select &= " 	, CASE WHEN [INV].ID > 0 THEN " & vbNewLine
                strSQL_Select &= "       CASE WHEN INV.ConsolidateInv = 0 AND P_InvRunType.NumField1 IN(7, 10) THEN " &
                                                "           INV.TextField1 " &
                                            "       ELSE " &
                                                "           [INV].TextField13" & vbNewLine
                strSQL_Select &= "       END"
                strSQL_Select &= " 	  WHEN [CASH_REC].ID > 0 THEN " & vbNewLine
                strSQL_Select &= "       [CASH_REC].PaymentReference " & vbNewLine
                strSQL_Select &= "     WHEN [JOURNAL].[ID] > 0 THEN " & vbNewLine
                strSQL_Select &= "       '' " & vbNewLine
                strSQL_Select &= "     WHEN [INITIAL].[ID] > 0 THEN " & vbNewLine
                strSQL_Select &= "       [Initial].[Description] " & vbNewLine
                strSQL_Select &= "     ELSE " & vbNewLine
                strSQL_Select &= "       '' " & vbNewLine
                strSQL_Select &= "     END " & vbNewLine
                strSQL_Select &= "     AS [DocumentReference] " & vbNewLine
                strSQL_Select &= "   , DBT_TXN.RecordDate AS [TransactionDate]" & vbNewLine
                strSQL_Select &= "   , DBT_TXN.OriginalDate AS [OriginalDate]" & vbNewLine
                strSQL_Select &= " 	, [DOC_TYP].Description AS [DocType]" & vbNewLine
                strSQL_Select &= " 	, [DOCTXN_TYPE].Description AS [DocTxnType]" & vbNewLine
                strSQL_Select &= " 	, [OriginalAmount]" & vbNewLine
                strSQL_Select &= " 	, DBT_TXN.[ClosingBalanceAmount] AS [BalanceOutstanding]" & vbNewLine
                strSQL_Select &= " 	, DBT_TXN.[OriginalDate] AS [OriginalDate]" & vbNewLine
                strSQL_Select &= " 	, DBT_TXN.[DueDate] AS [DueDate]" & vbNewLine
                ' The PRE_CASHRECEIPT columns hold the line this receipt already has for the same
                ' document, and they prefill the grid's entry columns. Without such a line the
                ' paid, discount, adjustment and tax columns are zero and Select is 0.
                strSQL_Select &= " 	, CASE WHEN [PRE_CASHRECEIPT].ID IS NULL THEN " & vbNewLine
                strSQL_Select &= "       0.00 " & vbNewLine
                strSQL_Select &= "     ELSE " & vbNewLine
                strSQL_Select &= "       [PRE_CASHRECEIPT].AmountPaid " & vbNewLine
                strSQL_Select &= "     END " & vbNewLine
                strSQL_Select &= "     AS [AmountPaid_Allocated]" & vbNewLine
                strSQL_Select &= " 	, CASE WHEN [PRE_CASHRECEIPT].ID IS NULL THEN " & vbNewLine
                strSQL_Select &= "       0.00 " & vbNewLine
                strSQL_Select &= "     ELSE " & vbNewLine
                strSQL_Select &= "       [PRE_CASHRECEIPT].DiscountAllowed " & vbNewLine
                strSQL_Select &= "     END " & vbNewLine
                strSQL_Select &= " 	  AS [DiscountAllowed]	" & vbNewLine
                ' NewBalance subtracts the line's paid, discount, withholding tax and adjustment
                ' amounts from the latest closing balance. For example, a closing balance of 500
                ' with 300 paid, 20 discount, 10 tax and no adjustment gives 170. Without a line,
                ' NewBalance equals the closing balance.
                strSQL_Select &= " 	, CASE WHEN [PRE_CASHRECEIPT].ID IS NULL THEN " & vbNewLine
                strSQL_Select &= "       DBT_TXN.[ClosingBalanceAmount] " & vbNewLine
                strSQL_Select &= "     ELSE " & vbNewLine
                strSQL_Select &= "       DBT_TXN.[ClosingBalanceAmount] " & vbNewLine
                strSQL_Select &= "         - [PRE_CASHRECEIPT].AmountPaid " & vbNewLine
                strSQL_Select &= "         - [PRE_CASHRECEIPT].DiscountAllowed " & vbNewLine
                strSQL_Select &= "         - PRE_CASHRECEIPT.WithholdingTaxAmount " & vbNewLine
                strSQL_Select &= "         - PRE_CASHRECEIPT.Adjustments " & vbNewLine

                strSQL_Select &= "     END " & vbNewLine

                strSQL_Select &= " 	  AS [NewBalance]" & vbNewLine
                strSQL_Select &= " 	, CASE WHEN [PRE_CASHRECEIPT].ID IS NULL THEN " & vbNewLine
                strSQL_Select &= "       " & 0 & vbNewLine
                strSQL_Select &= "     ELSE " & vbNewLine
                strSQL_Select &= "       " & 1 & vbNewLine
                strSQL_Select &= "     END " & vbNewLine
                strSQL_Select &= " 	  AS [Select]" & vbNewLine

                strSQL_Select &= " 	, @ParentFlag AS [ParentFlag] " & vbNewLine

                ' ConsolidateInv, and PrePaid (taken from the invoice's FlagField1), have values
                ' only for invoice and credit note rows. Every other kind of document gets 0 for
                ' both.
                strSQL_Select &= "   , CASE WHEN [INV].ID > 0 THEN " & vbNewLine
                strSQL_Select &= "       [INV].[ConsolidateInv] " & vbNewLine
                strSQL_Select &= "   ELSE " & vbNewLine
                strSQL_Select &= "       0 " & vbNewLine
                strSQL_Select &= "   END AS ConsolidateInv " & vbNewLine
                strSQL_Select &= "   , CASE WHEN [INV].ID > 0 THEN " & vbNewLine
                strSQL_Select &= "       [INV].[FlagField1] " & vbNewLine
                strSQL_Select &= "   ELSE " & vbNewLine
                strSQL_Select &= "       0 " & vbNewLine
                strSQL_Select &= "   END AS PrePaid " & vbNewLine
                strSQL_Select &= " 	, DBT_TXN.DocumentTypeID AS [DocRefTypeID]" & vbNewLine
                strSQL_Select &= " 	, DBT_TXN.DocumentReferenceID AS [DocRefID]" & vbNewLine
                strSQL_Select &= " 	, CASE WHEN [PRE_CASHRECEIPT].ID IS NULL THEN " & vbNewLine
                strSQL_Select &= "       0.000 " & vbNewLine
                strSQL_Select &= "     ELSE " & vbNewLine
                strSQL_Select &= "       PRE_CASHRECEIPT.Adjustments " & vbNewLine
                strSQL_Select &= "     END " & vbNewLine
                strSQL_Select &= " 	  AS [Adjustments]" & vbNewLine
                strSQL_Select &= " 	, CASE WHEN [PRE_CASHRECEIPT].ID IS NULL THEN " & vbNewLine
                strSQL_Select &= "       0.000 " & vbNewLine
                strSQL_Select &= "     ELSE " & vbNewLine
                strSQL_Select &= "       PRE_CASHRECEIPT.WithholdingTaxAmount " & vbNewLine
                strSQL_Select &= "     END " & vbNewLine
                strSQL_Select &= " 	  AS [WithholdingTaxAmount]" & vbNewLine
                ' ServiceInv is 1 when the invoice's Type_InvCred points at a parameter whose
                ' NumField1 equals the service-invoice record type, through the InvRecType join.
                ' ProFormaInvoiceID comes from the receipt joined for unallocated rows and is 0
                ' for everything else.
                strSQL_Select &= "   , CASE WHEN (InvRecType.ID IS NULL) THEN 0 ELSE 1 END AS ServiceInv " & vbNewLine
                strSQL_Select &= "   , ISNULL(CASH_REC.ProFormaInvoiceID, 0) AS ProFormaInvoiceID "
                strSQL_Select &= " FROM " & vbNewLine

                'LEFT JOIN [Debtor] for getting debotor info
                strSQL_Select &= " 	[FMS_DebtorTransaction] AS [DBT_TXN]" & vbNewLine
                strSQL_Select &= " 	LEFT JOIN [Debtor] ON DBT_TXN.DebtorID = Debtor.ID " & vbNewLine
                strSQL_Select &= " 	LEFT JOIN [Param] AS [DOC_TYP] ON [DBT_TXN].DocumentTypeID = DOC_TYP.ID" & vbNewLine
                strSQL_Select &= " 	LEFT JOIN [Param_ML] AS [DOC_TYP_ML] ON [DOC_TYP].ID = DOC_TYP_ML.ParamID" & vbNewLine
                strSQL_Select &= " 	LEFT JOIN [Param] AS [DOCTXN_TYPE] ON [DBT_TXN].TransactionTypeID = DOCTXN_TYPE.ID" & vbNewLine
                strSQL_Select &= " 	LEFT JOIN [Param_ML] AS [DOCTXN_TYPE_ML] ON [DOCTXN_TYPE].ID = DOCTXN_TYPE_ML.ParamID" & vbNewLine
                ' Each source-document join also tests the document type IDs from
                ' typDocRefTypeVar. A DocumentReferenceID therefore matches only the table of its
                ' own type, even though IDs in different tables can coincide. Invoices and credit
                ' notes share FMS_InvoiceHeader.
                strSQL_Select &= " 	LEFT JOIN [FMS_InvoiceHeader] AS [INV] " & vbNewLine
                strSQL_Select &= " 		ON ([DBT_TXN].DocumentReferenceID = INV.ID AND (DBT_TXN.DocumentTypeID = " & typDocRefTypeVar.lDebtorInvoice & " OR DBT_TXN.DocumentTypeID = " & typDocRefTypeVar.lDebtorCreditNote & ") )" & vbNewLine
                strSQL_Select &= "   LEFT JOIN Param AS P_InvRunType ON P_InvRunType.ID = INV.NumField10 "
                strSQL_Select &= "   LEFT JOIN Param as InvRecType ON (INV.Type_InvCred = [InvRecType].[ID] AND InvRecType.NumField1 = " & Val(eInvoiceRecordType.ServiceInvoice) & ") " & vbNewLine
                strSQL_Select &= " 	LEFT JOIN [FMS_CashReceiptsHeader] AS [CRH] " & vbNewLine
                strSQL_Select &= " 		ON ([DBT_TXN].DocumentReferenceID = [CRH].ID  AND DBT_TXN.DocumentTypeID = " & typDocRefTypeVar.lDebtorCashReceipt & " )" & vbNewLine
                ' This join is limited to lines of receipt lCashReceiptID. Passing an ID that has
                ' no lines leaves every amount column at zero and every Select at 0.
                strSQL_Select &= " 	LEFT JOIN [FMS_CashReceiptsLines] AS [PRE_CASHRECEIPT] " & vbNewLine
                strSQL_Select &= " 	    ON ( [DBT_TXN].DocumentTypeID = PRE_CASHRECEIPT.DocRefTypeID AND [DBT_TXN].DocumentReferenceID = [PRE_CASHRECEIPT].DocRefID AND [PRE_CASHRECEIPT].CashReceiptsHeaderID = " & lCashReceiptID & " ) " & vbNewLine
                strSQL_Select &= " 	LEFT JOIN [FMS_CashReceiptsHeader] AS [CASH_REC] " & vbNewLine
                strSQL_Select &= " 		ON ([DBT_TXN].DocumentReferenceID = [CASH_REC].ID AND " &
                                                                        "  ( DBT_TXN.DocumentTypeID = " & typDocRefTypeVar.lUnAllocatedCash & " OR DBT_TXN.DocumentTypeID = " & typDocRefTypeVar.lUnAllocatedDiscount & " OR DBT_TXN.DocumentTypeID = " & typDocRefTypeVar.lDebtorUnAllocatedAdjustment & " )" &
                                                                        " )" & vbNewLine
                strSQL_Select &= " 	LEFT JOIN [FMS_DebtorJournal] AS [Journal] " & vbNewLine
                strSQL_Select &= " 		ON ( [DBT_TXN].DocumentReferenceID = [Journal].ID AND DBT_TXN.DocumentTypeID = " & typDocRefTypeVar.lDebtorJournal & "  )" & vbNewLine
                strSQL_Select &= "   LEFT JOIN [FMS_DebtorInitialLoad] AS [Initial] " & vbNewLine
                strSQL_Select &= "       ON ( [DBT_TXN].DocumentReferenceID = [Initial].[ID] AND DBT_TXN.DocumentTypeID = " & typDocRefTypeVar.lDebtorInitialBalance & " )" & vbNewLine
                ' The WHERE text is appended after all joins, so it can use the Debtor and DBT_TXN
                ' aliases. Rows are then ordered by OriginalDate.
                strSQL_Select &= strSQL_Filter & vbNewLine
                strSQL_Select &= " ORDER BY DBT_TXN.OriginalDate " & vbNewLine

                ' The whole batch, declarations included, runs through the connector in one call,
                ' and the resulting view replaces the grid's data source.
                grdGrid.DataSource = typConnection.dbcConnector.GetDataView(strSQL_Select)
            End If

            'append the filter of Debtor field into filter
            'end

            blnLoadGridOK = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

            Return False
        End Try

        Return blnLoadGridOK

    End Function

    ''' <summary>
    ''' Builds the payment transaction for one receipt line. The amount paid is negated and added to
    ''' the line's _OpeningBalance to give the closing balance: an opening of 500 with 300 paid
    ''' gives an amount of -300 and a closing of 200. The line's _OpeningBalance, _DebtorID,
    ''' _DueDate and original-amount fields must be filled before the call. ID stays 0 and
    ''' PaymentReferenceID is left for GetSQL_CashReceiptDebtorTxn_DebtorCurrentBalance to set. On
    ''' an exception the partly filled object is still returned.
    ''' </summary>
    Public Shared Function GetCashReceiptDebtorTransaction(typCashReceipt As cls_FMS_CashReceiptsHeader,
                                                           ByVal iLineIndex As Integer,
                                                           lGLPeriodID As Long,
                                                           typConnection As clsConnectionVars) As cls_DebtorTransaction
        Dim typDebtorTxn As New cls_DebtorTransaction

        Try
            ' The cache is loaded on first use, because TransactionTypeID and PaymentTypeID below
            ' are read from it.
            If _lDebtorTxnTypeID = 0 Then
                SetParamIDs(typConnection)
            End If

            With typDebtorTxn
                .AutoAllocation = 1
                .DebtorID = typCashReceipt.Details(iLineIndex)._DebtorID
                .DocumentReferenceID = typCashReceipt.Details(iLineIndex).DocRefID
                .DocumentTypeID = typCashReceipt.Details(iLineIndex).DocRefTypeID
                .DueDate = typCashReceipt.Details(iLineIndex)._DueDate
                .GLPeriodID = lGLPeriodID
                .ID = 0
                .Notes = ""
                .TransactionAmount = typCashReceipt.Details(iLineIndex).AmountPaid * -1
                .OpeningBalanceAmount = typCashReceipt.Details(iLineIndex)._OpeningBalance
                .ClosingBalanceAmount = .OpeningBalanceAmount + .TransactionAmount

                .OriginalAmount = typCashReceipt.Details(iLineIndex)._OriginalAmount
                .OriginalDate = typCashReceipt.Details(iLineIndex)._OriginalDate
                .PaymentTypeID = _lDocTypeID_DebtorReceipt
                .RecordDate = typCashReceipt.ReceiptDate
                .TransactionTypeID = _lDebtorTxnTypeID
                .CurrencyID = typCashReceipt.CurrencyID
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typDebtorTxn

    End Function

    ''' <summary>
    ''' Builds the withholding tax transaction for a line. Unlike the payment builder, it starts
    ''' from the line's _ClosingBalance, which the caller must first set to the balance after this
    ''' step; adding the tax back rebuilds the opening balance. For example, with a running balance
    ''' of 175 and tax of 10 the caller sets 165, giving an opening of 175, an amount of -10 and a
    ''' closing of 165.
    ''' </summary>
    Public Shared Function GetWithholdingTaxTransaction(typCashReceipt As cls_FMS_CashReceiptsHeader,
                                                           ByVal iLineIndex As Integer,
                                                           lGLPeriodID As Long,
                                                           typConnection As clsConnectionVars) As cls_DebtorTransaction
        Dim typDebtorTxn As New cls_DebtorTransaction

        Try
            If _lDebtorTxnTypeID = 0 Then
                SetParamIDs(typConnection)
            End If

            With typDebtorTxn
                .AutoAllocation = 1
                .ClosingBalanceAmount = typCashReceipt.Details(iLineIndex)._ClosingBalance
                .DebtorID = typCashReceipt.Details(iLineIndex)._DebtorID
                .DocumentReferenceID = typCashReceipt.Details(iLineIndex).DocRefID
                .DocumentTypeID = typCashReceipt.Details(iLineIndex).DocRefTypeID
                .DueDate = typCashReceipt.Details(iLineIndex)._DueDate
                .GLPeriodID = lGLPeriodID
                .ID = 0
                .Notes = ""
                .OpeningBalanceAmount = typCashReceipt.Details(iLineIndex)._ClosingBalance +
                        typCashReceipt.Details(iLineIndex).WithholdingTaxAmount
                .OriginalAmount = typCashReceipt.Details(iLineIndex)._OriginalAmount
                .OriginalDate = typCashReceipt.Details(iLineIndex)._OriginalDate
                .PaymentTypeID = _lDocTypeID_DebtorReceipt
                .RecordDate = typCashReceipt.ReceiptDate
                .TransactionAmount = typCashReceipt.Details(iLineIndex).WithholdingTaxAmount * -1
                .TransactionTypeID = _lDebtorTxnWithholdingTaxTypeID
                .CurrencyID = typCashReceipt.CurrencyID
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typDebtorTxn

    End Function


    ''' <summary>
    ''' Builds the adjustment transaction, the same way as the withholding tax one but under the
    ''' adjustment record type. The caller sets _ClosingBalance to the balance after the adjustment,
    ''' the opening is that plus Adjustments, and the amount is Adjustments negated. For example, a
    ''' running balance of 180 with an adjustment of 5 gives a closing of 175, an opening of 180 and
    ''' an amount of -5.
    ''' </summary>
    Public Shared Function GetAdjustmentsTransaction(typCashReceipt As cls_FMS_CashReceiptsHeader,
                                                       ByVal iLineIndex As Integer,
                                                       lGLPeriodID As Long,
                                                       typConnection As clsConnectionVars) As cls_DebtorTransaction
        Dim typDebtorTxn As New cls_DebtorTransaction

        Try
            If _lDebtorTxnTypeID = 0 Then
                SetParamIDs(typConnection)
            End If

            With typDebtorTxn
                .AutoAllocation = 1
                .ClosingBalanceAmount = typCashReceipt.Details(iLineIndex)._ClosingBalance
                .DebtorID = typCashReceipt.Details(iLineIndex)._DebtorID
                .DocumentReferenceID = typCashReceipt.Details(iLineIndex).DocRefID
                .DocumentTypeID = typCashReceipt.Details(iLineIndex).DocRefTypeID
                .DueDate = typCashReceipt.Details(iLineIndex)._DueDate
                .GLPeriodID = lGLPeriodID
                .ID = 0
                .Notes = ""
                .OpeningBalanceAmount = typCashReceipt.Details(iLineIndex)._ClosingBalance +
                        typCashReceipt.Details(iLineIndex).Adjustments
                .OriginalAmount = typCashReceipt.Details(iLineIndex)._OriginalAmount
                .OriginalDate = typCashReceipt.Details(iLineIndex)._OriginalDate
                .PaymentTypeID = _lDocTypeID_DebtorReceipt
                .RecordDate = typCashReceipt.ReceiptDate
                .TransactionAmount = typCashReceipt.Details(iLineIndex).Adjustments * -1
                .TransactionTypeID = _lDebtorTxnAdjustmentTypeID
                .CurrencyID = typCashReceipt.CurrencyID
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typDebtorTxn

    End Function

    ''' <summary>
    ''' Builds the settlement discount transaction from DiscountAllowed, with the settlement record
    ''' type. In the save loops it is the first step after the payment, so its opening equals the
    ''' payment's closing. For example, 200 left after payment with a discount of 20 gives a closing
    ''' of 180, an opening of 200 and an amount of -20.
    ''' </summary>
    Public Shared Function GetSettlementDiscountDebtorTransaction(typCashReceipt As cls_FMS_CashReceiptsHeader,
                                                       ByVal iLineIndex As Integer,
                                                       lGLPeriodID As Long,
                                                       typConnection As clsConnectionVars) As cls_DebtorTransaction
        Dim typDebtorTxn As New cls_DebtorTransaction

        Try
            If _lDebtorTxnTypeID = 0 Then
                SetParamIDs(typConnection)
            End If

            With typDebtorTxn
                .AutoAllocation = 1
                .ClosingBalanceAmount = typCashReceipt.Details(iLineIndex)._ClosingBalance
                .DebtorID = typCashReceipt.Details(iLineIndex)._DebtorID
                .DocumentReferenceID = typCashReceipt.Details(iLineIndex).DocRefID
                .DocumentTypeID = typCashReceipt.Details(iLineIndex).DocRefTypeID
                .DueDate = typCashReceipt.Details(iLineIndex)._DueDate
                .GLPeriodID = lGLPeriodID
                .ID = 0
                .Notes = ""
                .OpeningBalanceAmount = typCashReceipt.Details(iLineIndex)._ClosingBalance +
                    typCashReceipt.Details(iLineIndex).DiscountAllowed
                .OriginalAmount = typCashReceipt.Details(iLineIndex)._OriginalAmount
                .OriginalDate = typCashReceipt.Details(iLineIndex)._OriginalDate
                .PaymentTypeID = _lDocTypeID_DebtorReceipt
                .RecordDate = typCashReceipt.ReceiptDate
                .TransactionAmount = typCashReceipt.Details(iLineIndex).DiscountAllowed * -1
                .TransactionTypeID = _lDebtorTxnSettleTypeID
                .CurrencyID = typCashReceipt.CurrencyID
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typDebtorTxn

    End Function

    ''' <summary>
    ''' Builds the transaction for receipt money not applied to any document. It belongs to the
    ''' header's customer and references the receipt itself under the unallocated-cash document
    ''' type, opening at 0. Original, transaction and closing amounts all equal UnAllocatedCash
    ''' negated, so 150 unallocated gives -150 for each. Due, original and record dates are all the
    ''' receipt date, and PaymentReferenceID is the receipt's ID.
    ''' </summary>
    Public Shared Function GetUnallocatedCashDebtorTransaction(typCashReceipt As cls_FMS_CashReceiptsHeader,
                                                               lGLPeriodID As Long,
                                                               typConnection As clsConnectionVars) As cls_DebtorTransaction
        Dim typDebtorTxn As New cls_DebtorTransaction

        Try
            If _lDebtorTxnTypeID = 0 Then
                SetParamIDs(typConnection)
            End If

            With typDebtorTxn
                .AutoAllocation = 1
                .DebtorID = typCashReceipt.CustomerID
                .DocumentReferenceID = typCashReceipt.ID
                .DocumentTypeID = _lDocTypeID_UnallocatedCash
                .DueDate = typCashReceipt.ReceiptDate
                .GLPeriodID = lGLPeriodID
                .ID = 0
                .Notes = ""
                .OpeningBalanceAmount = 0
                .OriginalAmount = typCashReceipt.UnAllocatedCash * -1
                .TransactionAmount = typCashReceipt.UnAllocatedCash * -1
                .OriginalDate = typCashReceipt.ReceiptDate
                .ClosingBalanceAmount = typCashReceipt.UnAllocatedCash * -1
                .PaymentReferenceID = typCashReceipt.ID
                .PaymentTypeID = _lDocTypeID_DebtorReceipt
                .RecordDate = typCashReceipt.ReceiptDate
                ' The record type is the plain receipt type, exactly as for the unallocated
                ' discount and adjustment transactions; only DocumentTypeID tells the three apart.
                .TransactionTypeID = _lDebtorTxnTypeID
                .CurrencyID = typCashReceipt.CurrencyID

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typDebtorTxn


    End Function

    ''' <summary>
    ''' Builds the unallocated discount transaction. It is identical to the unallocated cash builder
    ''' except that the amounts come from UnAllocatedDiscount and the document type is the
    ''' unallocated-discount type.
    ''' </summary>
    Public Shared Function GetUnallocatedDiscountDebtorTransaction(typCashReceipt As cls_FMS_CashReceiptsHeader,
                                                                   lGLPeriodID As Long,
                                                                   typConnection As clsConnectionVars) As cls_DebtorTransaction
        Dim typDebtorTxn As New cls_DebtorTransaction

        Try
            If _lDebtorTxnTypeID = 0 Then
                SetParamIDs(typConnection)
            End If

            With typDebtorTxn
                .AutoAllocation = 1
                .DebtorID = typCashReceipt.CustomerID
                .DocumentReferenceID = typCashReceipt.ID
                .DocumentTypeID = _lDocTypeID_UnallocatedDiscount
                .DueDate = typCashReceipt.ReceiptDate
                .GLPeriodID = lGLPeriodID
                .ID = 0
                .Notes = ""
                .OpeningBalanceAmount = 0
                .OriginalAmount = typCashReceipt.UnAllocatedDiscount * -1
                .TransactionAmount = typCashReceipt.UnAllocatedDiscount * -1
                .OriginalDate = typCashReceipt.ReceiptDate
                .ClosingBalanceAmount = typCashReceipt.UnAllocatedDiscount * -1
                .PaymentReferenceID = typCashReceipt.ID
                .PaymentTypeID = _lDocTypeID_DebtorReceipt
                .RecordDate = typCashReceipt.ReceiptDate
                .TransactionTypeID = _lDebtorTxnTypeID
                .CurrencyID = typCashReceipt.CurrencyID

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typDebtorTxn

    End Function
    ''' <summary>
    ''' Builds the unallocated adjustment transaction, also identical to the unallocated cash
    ''' builder. The amounts come from UnAllocatedAdjustment and the document type is the
    ''' unallocated-adjustment type.
    ''' </summary>
    Public Shared Function GetUnallocatedAdjustmentDebtorTransaction(typCashReceipt As cls_FMS_CashReceiptsHeader,
                                                                   lGLPeriodID As Long,
                                                                   typConnection As clsConnectionVars) As cls_DebtorTransaction
        Dim typDebtorTxn As New cls_DebtorTransaction

        Try
            If _lDebtorTxnTypeID = 0 Then
                SetParamIDs(typConnection)
            End If

            With typDebtorTxn
                .AutoAllocation = 1
                .DebtorID = typCashReceipt.CustomerID
                .DocumentReferenceID = typCashReceipt.ID
                .DocumentTypeID = _lDocTypeID_UnallocatedAdjustment
                .DueDate = typCashReceipt.ReceiptDate
                .GLPeriodID = lGLPeriodID
                .ID = 0
                .Notes = ""
                .OpeningBalanceAmount = 0
                .OriginalAmount = typCashReceipt.UnAllocatedAdjustment * -1
                .TransactionAmount = typCashReceipt.UnAllocatedAdjustment * -1
                .OriginalDate = typCashReceipt.ReceiptDate
                .ClosingBalanceAmount = typCashReceipt.UnAllocatedAdjustment * -1
                .PaymentReferenceID = typCashReceipt.ID
                .PaymentTypeID = _lDocTypeID_DebtorReceipt
                .RecordDate = typCashReceipt.ReceiptDate
                .TransactionTypeID = _lDebtorTxnTypeID
                .CurrencyID = typCashReceipt.CurrencyID

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typDebtorTxn

    End Function

#Region " Insert_Update SQL Generation "

    ''' <summary>
    ''' Produces the SQL that posts one line transaction. It inserts the row, updates forward
    ''' transactions, refreshes the document's fully-paid period, then moves the debtor's current
    ''' balance by TransactionAmount. These statements sit in the batch in that order, so the
    ''' fully-paid and balance updates run after the new row exists. A "-1" from the forward-update
    ''' generator makes this method return an empty string, which both save methods treat as
    ''' failure, abandoning the whole batch.
    ''' </summary>
    Private Shared Function GetSQL_CashReceiptDebtorTxn_DebtorCurrentBalance(ByRef typDebtorTxn As cls_DebtorTransaction,
                                                                             typCashReceipt As cls_FMS_CashReceiptsHeader,
                                                                             bDeclareVariables As Boolean,
                                                                             typConnection As clsConnectionVars,
                                                                             Optional sSQL_CashReceiptID As String = "") As String
        Dim sSQL As String = ""

        Try
            ' typDebtorTxn is taken ByRef, and the receipt ID is stamped on it as the payment
            ' reference before the insert is generated. bDeclareVariables is forwarded to the
            ' fully-paid generator. Both save methods pass True for the first call in a batch and
            ' False after it.
            typDebtorTxn.PaymentReferenceID = typCashReceipt.ID

            ' A non-empty sSQL_CashReceiptID is the SQL variable that holds a newly inserted
            ' header's ID, and it is handed to the insert generator. The update path passes
            ' nothing, so the insert uses the IDs already on the object.
            If sSQL_CashReceiptID <> "" Then
                sSQL &= clsDebtorTransaction.GetSQL_Insert_DebtorTransaction(typDebtorTxn, typConnection, sSQL_CashReceiptID, "")
            Else
                sSQL &= clsDebtorTransaction.GetSQL_Insert_DebtorTransaction(typDebtorTxn, typConnection, "", "")
            End If

            'update forward transactions
            Dim sSQL_UpdateForwardTransactions As String = clsDebtorTransaction.GetSQL_UpdateForwardTransactions(typDebtorTxn, typConnection)
            If sSQL_UpdateForwardTransactions = "-1" Then Return ""
            sSQL &= sSQL_UpdateForwardTransactions

            'update this transaction [GLPeriodID_FullyPaid_Allocated]
            sSQL &= clsDebtorTransaction.GetSQL_UpdateDebtorTxn_GLPeriodID_FullyPaid(typDebtorTxn.DocumentTypeID, typDebtorTxn.DocumentReferenceID, bDeclareVariables, typConnection)

            'update currentbalance of debtor tbl
            sSQL &= clsDebtor.GetSQL_Update_DebtorCurrentBalance(typDebtorTxn.DebtorID, typDebtorTxn.TransactionAmount, typConnection)

        Catch ex As Exception
            ' The exception is reported, and the SQL gathered before it is returned rather than an
            ' empty string.
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
    ''' <summary>
    ''' Posts an unallocated amount: only the insert and the debtor current-balance change, without
    ''' forward or fully-paid updates. The two optional arguments are SQL expressions for the
    ''' payment and document references. The insert path passes the new-header variable for both,
    ''' and the update path leaves them empty.
    ''' </summary>
    Private Shared Function GetSQL_UnAllocated_DebtorTransaction(typDebtorTxn As cls_DebtorTransaction,
                                                                  typConnection As clsConnectionVars,
                                                                  Optional sSQL_PaymentRefID As String = "",
                                                                  Optional sSQL_DocRefID As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL &= clsDebtorTransaction.GetSQL_Insert_DebtorTransaction(typDebtorTxn, typConnection,
                                                                         sSQL_PaymentRefID, sSQL_DocRefID)

            'update currentbalance of debtor tbl
            sSQL &= clsDebtor.GetSQL_Update_DebtorCurrentBalance(typDebtorTxn.DebtorID, typDebtorTxn.TransactionAmount, typConnection)
            Return sSQL
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds the whole update batch for an existing receipt. A draft save (bIsCommit False)
    ''' rewrites the header, lines, withholding tax, adjustments and sub-lines. A commit also stamps
    ''' the GL period and posts each line's debtor transactions, the unallocated amounts, Thai tax
    ''' detail and voucher usage. When any helper signals failure, or an exception occurs, the
    ''' method returns an empty string instead of a partial batch.
    ''' </summary>
    Public Shared Function GetSQL_UpdateCashReceipt(typCashReceipt As cls_FMS_CashReceiptsHeader, bIsCommit As Boolean, _
                                                      lGLPeriodID As Long, typConnection As clsConnectionVars, Optional bDoNotReInsertLines As Boolean = False) As String
        Dim sSQL As String = ""

        Try
            Dim iLoop As Integer
            Dim typDebtorTxn As cls_DebtorTransaction
            Dim typCashReceiptLines As cls_FMS_CashReceiptsLines
            Dim typThaiTaxDetail() As cls_ThaiTax_Detail
            Dim typVoucherTxnTmp As cls_VoucherTxn

            Dim bIsDebtorTotallyReSummarized As Boolean = True
            Dim sSQL_DebtorCurrentBalance As String = ""

            If _lDebtorTxnTypeID = 0 Then
                SetParamIDs(typConnection)
            End If

            ' Only a commit records the GL period on the header, and the header generator receives
            ' Not bIsCommit as its second argument.
            If bIsCommit = True Then
                typCashReceipt.GLPeriodID = lGLPeriodID
            End If
            sSQL &= clsCashReceiptsHeader.GetSQL_Update_FMS_CashReceiptsHeader(typCashReceipt, Not bIsCommit, typConnection) & Environment.NewLine & Environment.NewLine

            ' Lines are replaced wholesale: every line of the receipt is deleted and each detail
            ' is reinserted, unless bDoNotReInsertLines keeps the stored lines. The header ID is
            ' stamped on each detail either way.
            If Not bDoNotReInsertLines Then
                sSQL &= clsCashReceiptsLines.GetSQL_Delete_FMS_CashReceiptsLines(typCashReceipt.ID, typConnection) & Environment.NewLine & Environment.NewLine
            End If

            For iLoop = 0 To typCashReceipt.Details.Length - 1

                typCashReceipt.Details(iLoop).CashReceiptsHeaderID = typCashReceipt.ID

                If Not bDoNotReInsertLines Then
                    'insert FMS_CashReceiptLines
                    sSQL &= clsCashReceiptsLines.GetSQL_Insert_FMS_CashReceiptsLines(typCashReceipt.Details(iLoop), typConnection, "") & Environment.NewLine & Environment.NewLine
                End If

                If bIsCommit Then

                    ' Posting chain for one line: payment first, then settlement discount,
                    ' adjustment and withholding tax, each skipped when zero. Before each extra
                    ' step, the line's _OpeningBalance is set to the previous transaction's
                    ' closing balance and its _ClosingBalance to that minus the step's amount; the
                    ' next builder reads these. For example, a closing of 500 with 300 paid gives
                    ' 200, a discount of 20 gives 180, an adjustment of 5 gives 175, and tax of 10
                    ' gives 165.
                    typDebtorTxn = GetCashReceiptDebtorTransaction(typCashReceipt, iLoop, lGLPeriodID, typConnection)
                    sSQL_DebtorCurrentBalance = GetSQL_CashReceiptDebtorTxn_DebtorCurrentBalance(typDebtorTxn, typCashReceipt, _
                                                                                                               bIsDebtorTotallyReSummarized, _
                                                                                                               typConnection)
                    If sSQL_DebtorCurrentBalance = "" Then Return ""   'there has error of update forward record 
                    sSQL &= sSQL_DebtorCurrentBalance
                    ' After the first posting the flag is cleared, so only the first line
                    ' transaction in the batch passes True to the fully-paid generator.
                    bIsDebtorTotallyReSummarized = False

                    'update cashreceipt settle discount transactions
                    If Not typCashReceipt.Details(iLoop).DiscountAllowed = 0 Then

                        ' The local variable points at the current line only while its running
                        ' balances are set, and is then cleared.
                        ' GetSettlementDiscountDebtorTransaction reads _ClosingBalance from the
                        ' same line to compute its opening balance.
                        typCashReceiptLines = typCashReceipt.Details(iLoop)
                        typCashReceiptLines._OpeningBalance = typDebtorTxn.ClosingBalanceAmount
                        typCashReceiptLines._ClosingBalance = typDebtorTxn.ClosingBalanceAmount - typCashReceiptLines.DiscountAllowed
                        typCashReceiptLines = Nothing

                        typDebtorTxn = GetSettlementDiscountDebtorTransaction(typCashReceipt, iLoop, lGLPeriodID, typConnection)
                        sSQL_DebtorCurrentBalance = GetSQL_CashReceiptDebtorTxn_DebtorCurrentBalance(typDebtorTxn, typCashReceipt, _
                                                                                                   bIsDebtorTotallyReSummarized, _
                                                                                                   typConnection)
                        If sSQL_DebtorCurrentBalance = "" Then Return ""   'there has error of update forward record 
                        sSQL &= sSQL_DebtorCurrentBalance
                    End If

                    'update cashreceipt adjustment transaction
                    If Not typCashReceipt.Details(iLoop).Adjustments = 0 Then

                        typCashReceiptLines = typCashReceipt.Details(iLoop)
                        typCashReceiptLines._OpeningBalance = typDebtorTxn.ClosingBalanceAmount
                        typCashReceiptLines._ClosingBalance = typDebtorTxn.ClosingBalanceAmount - typCashReceiptLines.Adjustments
                        typCashReceiptLines = Nothing

                        typDebtorTxn = GetAdjustmentsTransaction(typCashReceipt, iLoop, lGLPeriodID, typConnection)
                        sSQL_DebtorCurrentBalance = GetSQL_CashReceiptDebtorTxn_DebtorCurrentBalance(typDebtorTxn, typCashReceipt, _
                                                                                                   bIsDebtorTotallyReSummarized, _
                                                                                                   typConnection)
                        If sSQL_DebtorCurrentBalance = "" Then Return ""   'there has error of update forward record 
                        sSQL &= sSQL_DebtorCurrentBalance
                    End If

                    'update withholding tax transaction
                    If Not typCashReceipt.Details(iLoop).WithholdingTaxAmount = 0 Then

                        typCashReceiptLines = typCashReceipt.Details(iLoop)
                        typCashReceiptLines._OpeningBalance = typDebtorTxn.ClosingBalanceAmount
                        typCashReceiptLines._ClosingBalance = typDebtorTxn.ClosingBalanceAmount - typCashReceiptLines.WithholdingTaxAmount
                        typCashReceiptLines = Nothing

                        typDebtorTxn = GetWithholdingTaxTransaction(typCashReceipt, iLoop, lGLPeriodID, typConnection)
                        sSQL_DebtorCurrentBalance = GetSQL_CashReceiptDebtorTxn_DebtorCurrentBalance(typDebtorTxn, typCashReceipt, _
                                                                                                               bIsDebtorTotallyReSummarized, _
                                                                                                               typConnection)

                        If sSQL_DebtorCurrentBalance = "" Then Return ""   'there has error of update forward record 
                        sSQL &= sSQL_DebtorCurrentBalance
                    End If

                    'update consignment status to paid in ics where the invoice is pre-paid and the invoice is fully paid
                    With typCashReceipt.Details(iLoop)
                        ' A prepaid line whose closing balance is exactly 0 triggers the
                        ' consignment status update. When none of the three extra steps ran,
                        ' _ClosingBalance is whatever the line already carried, because the
                        ' payment step does not set it. A "-1" from the update means the
                        ' consignment is locked, and the whole save returns an empty string.
                        If ._PrePaid = 1 And ._ClosingBalance = 0 Then
                            sSQL_DebtorCurrentBalance = GetSQL_UpdateConsignmentStatus(typCashReceipt.Details(iLoop).DocRefID, typConnection)
                            If sSQL_DebtorCurrentBalance = "-1" Then Return ""   'there has error of update forward record 
                            sSQL &= sSQL_DebtorCurrentBalance
                        End If
                    End With

                End If
            Next

            'update table [FMS_WithholdingTaxHeader] -----------------------------------------------------------------------------

            With typCashReceipt
                ' The withholding tax form follows the current and previous flags. If it is still
                ' ticked, the form is updated; if newly ticked, it is inserted; if unticked after
                ' being ticked, it is deleted; if never ticked, nothing happens. The tax rows and
                ' payment adjustments below are saved in every case, with the tick passed as a
                ' Boolean.
                If ._IsWithholdingTax = DBConnector.YesNoType.Yes Then
                    If ._WasWithholdingTax = DBConnector.YesNoType.Yes Then
                        sSQL &= clsWithholdingTaxForm.GetSQL_Update_FMS_WithholdingTaxForm(.WithholdingTaxForm, typConnection)
                    Else
                        sSQL &= clsWithholdingTaxForm.GetSQL_Insert_FMS_WithholdingTaxForm(.WithholdingTaxForm, typConnection, "")
                    End If
                Else
                    If ._WasWithholdingTax = DBConnector.YesNoType.Yes Then
                        sSQL &= clsWithholdingTaxForm.GetSQL_DeleteWithholdingTaxForm(.ID, eWTReferenceType.Debtor_CashReceipt, typConnection)
                    End If
                End If

                sSQL &= clsWithholdingTax.GetSQL_SaveWithholdingTax(._IsWithholdingTax = DBConnector.YesNoType.Yes, .ID, eWTReferenceType.Debtor_CashReceipt, .WithholdingTax, typConnection, "")
                sSQL &= clsPaymentAdjustments.GetSQL_SaveAdjustments(.ID, ePaymentAdjustmentRefType.Debtor_CashReceipt, .Adjustments, typConnection, "")
            End With

            'Unallocated amount of cash receipt ------------------------------------------------------------------------

            If bIsCommit Then

                ' Unallocated cash, discount and adjustment are each posted only when non-zero, on
                ' a commit. Each one uses the receipt's own ID as both the document and the
                ' payment reference.
                If Not typCashReceipt.UnAllocatedCash = 0 Then
                    typDebtorTxn = GetUnallocatedCashDebtorTransaction(typCashReceipt, lGLPeriodID, typConnection)
                    sSQL &= GetSQL_UnAllocated_DebtorTransaction(typDebtorTxn, typConnection)
                End If

                If Not typCashReceipt.UnAllocatedDiscount = 0 Then
                    typDebtorTxn = GetUnallocatedDiscountDebtorTransaction(typCashReceipt, lGLPeriodID, typConnection)
                    sSQL &= GetSQL_UnAllocated_DebtorTransaction(typDebtorTxn, typConnection)
                End If

                If Not typCashReceipt.UnAllocatedAdjustment = 0 Then
                    typDebtorTxn = GetUnallocatedAdjustmentDebtorTransaction(typCashReceipt, lGLPeriodID, typConnection)
                    sSQL &= GetSQL_UnAllocated_DebtorTransaction(typDebtorTxn, typConnection)
                End If

                'save to [FMS_ThaiTax_Detail]

                If typCashReceipt._IsWithholdingTax = 1 Then 'Save if only Withholding Tax (Tick)

                    Dim strSQL As String = ""

                    ' Thai tax detail rows are built only when _IsWithholdingTax equals 1. The
                    ' builder receives the debtor-receipt document type, and each row's insert is
                    ' appended on its own line.
                    typThaiTaxDetail = clsThaiTax_Detail.GetWTaxDetailFromCashReceipt(_lDocTypeID_DebtorReceipt, typCashReceipt, lGLPeriodID, typConnection)
                    For iLoop = 0 To typThaiTaxDetail.Length - 1
                        strSQL &= clsThaiTax_Detail.GetSQL_Insert_ThaiTax_Detail(typThaiTaxDetail(iLoop), typConnection, "") & vbNewLine
                    Next
                    sSQL &= strSQL

                End If

                'insert VoucherTxn (from Used Voucher)

                If typCashReceipt.VoucherID > 0 Then

                    ' A voucher on the receipt adds a voucher transaction plus an update of that
                    ' voucher's remaining value and status, both on commit only.
                    Dim strSQL As String = ""

                    typVoucherTxnTmp = clsVoucherTxn.GetVoucherTxnFromCashReceipt(typCashReceipt, typConnection, "")
                    strSQL &= clsVoucherTxn.GetSQL_Insert_VoucherTxn(typVoucherTxnTmp, typConnection, "")

                    strSQL &= clsVouchers.GetSQL_Update_RemainingValue(typVoucherTxnTmp, typConnection)  'Update Voucher Remaining Value and Status.

                    sSQL &= strSQL

                End If

            End If
            ' Sub-lines are saved last, for draft saves and commits alike.
            sSQL &= clsCashReceiptSubLine.GetSQL_SaveCashReceiptSubLines(typCashReceipt, bIsCommit, typConnection, "")

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' The partial batch is discarded, so on an exception the caller receives an empty
            ' string.
            sSQL = ""
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Reports whether another receipt already holds a line for the same document. Only headers
    ''' with a non-empty FolioNo count, and lExceptID excludes the receipt being edited. A query
    ''' error is reported and answered True, so the document is treated as taken. An exception
    ''' leaves the function without a Return, which yields False.
    ''' </summary>
    Public Shared Function IsExistPreReceiptLine(ByVal lDocRefTypeID As Long, _
                                                 ByVal lDocRefID As Long, ByVal lExceptID As Long, _
                                                 ByVal typConnection As clsConnectionVars) As Boolean
        Dim dtsTemp As DataSet
        Dim sSQL As String = ""

        Try
            sSQL = ""
            sSQL = " SELECT [FMS_CashReceiptsLines].[ID] FROM [FMS_CashReceiptsLines] "
            sSQL &= " INNER JOIN [FMS_CashReceiptsHeader] ON [FMS_CashReceiptsHeader].[ID] = "
            sSQL &= " [FMS_CashReceiptsLines].[CashReceiptsHeaderID] "
            sSQL &= " WHERE "
            sSQL &= " (DocRefTypeID = " & lDocRefTypeID
            sSQL &= " AND DocRefID = " & lDocRefID & " ) "
            sSQL &= " AND [FMS_CashReceiptsHeader].[ID] <> " & lExceptID
            sSQL &= " AND [FMS_CashReceiptsHeader].[FolioNo] <> '' "

            dtsTemp = typConnection.dbcConnector.GetDataSet(sSQL)

            ' DatasetIsEmpty returning True means no rows were found, which here means no other
            ' receipt uses the document.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTemp)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return True
                Case DBConnector.TrueFalseErrorType.True
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    Return True
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
    ''' <summary>
    ''' Returns True when any transaction row of the document has a fully-paid period set, that is,
    ''' GLPeriodID_FullyPaid_Allocated above 0. As in IsExistPreReceiptLine, a query error answers
    ''' True and an exception falls through to False.
    ''' </summary>
    Public Shared Function IsTransactionFullyPaid(ByVal lDocumentRefID As Long, _
                                                 ByVal lDocRefTypeID As Long, _
                                                 ByVal typConnection As clsConnectionVars) As Boolean
        Dim dtsTemp As DataSet
        Dim sSQL As String = ""

        Try
            sSQL = ""
            sSQL = " SELECT ID FROM FMS_DebtorTransaction "
            sSQL &= " WHERE "
            sSQL &= " DocumentReferenceID = " & lDocumentRefID
            sSQL &= " AND DocumentTypeID = " & lDocRefTypeID
            sSQL &= " AND GLPeriodID_FullyPaid_Allocated > 0 "

            dtsTemp = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTemp)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return True
                Case DBConnector.TrueFalseErrorType.True
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    Return True
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    Public Shared Function GetSQL_InsertCashReceipt(typCashReceipt As cls_FMS_CashReceiptsHeader, bIsCommit As Boolean, _
                                                       lGLPeriodID As Long, typConnection As clsConnectionVars, Optional bDoNotGenerateNumber As Boolean = False) As String
        Dim sSQL As String = ""

        Try
            Dim iLoop As Integer
            Dim typDebtorTxn As cls_DebtorTransaction
            Dim typCashReceiptLines As cls_FMS_CashReceiptsLines
            Dim typThaiTaxDetail() As cls_ThaiTax_Detail
            Dim typVoucherTxnTmp As cls_VoucherTxn

            Dim bIsDebtorTotallyReSummarized As Boolean = True
            Dim sSQL_DebtorCurrentBalance As String = ""
            Dim sSQL_NewRecordID As String = ""


            If _lDebtorTxnTypeID = 0 Then
                SetParamIDs(typConnection)
            End If

            If bIsCommit = True Then
                typCashReceipt.GLPeriodID = lGLPeriodID
            End If

            ' The variable name carries two trailing newlines, which travel with it wherever it is
            ' spliced into SQL. RollbackCommittedCashReceipt refers to @CashReceiptHeaderID by
            ' name after calling this method, so renaming the variable breaks the reversal.
            sSQL_NewRecordID = " @CashReceiptHeaderID " & vbNewLine & vbNewLine

            sSQL = " DECLARE " & sSQL_NewRecordID & " AS BIGINT "

            ' bDoNotGenerateNumber is forwarded to the header insert. The reversal path passes
            ' True and sets ReceiptNo itself.
            sSQL &= clsCashReceiptsHeader.GetSQL_Insert_FMS_CashReceiptsHeader(typCashReceipt, Not bIsCommit, typConnection, bDoNotGenerateNumber) & vbNewLine & vbNewLine
            sSQL &= " SET " & sSQL_NewRecordID & " = @@IDENTITY " & vbNewLine & vbNewLine

            For iLoop = 0 To typCashReceipt.Details.Length - 1
                'insert FMS_CashReceiptLines
                sSQL &= clsCashReceiptsLines.GetSQL_Insert_FMS_CashReceiptsLines(typCashReceipt.Details(iLoop), typConnection, sSQL_NewRecordID) & vbNewLine & vbNewLine

                If bIsCommit Then

                    'get DebtorTransaction
                    typDebtorTxn = GetCashReceiptDebtorTransaction(typCashReceipt, iLoop, lGLPeriodID, typConnection)

                    'Insert DebtorTransaction and Updation current balance
                    sSQL_DebtorCurrentBalance = GetSQL_CashReceiptDebtorTxn_DebtorCurrentBalance(typDebtorTxn, typCashReceipt, bIsDebtorTotallyReSummarized, typConnection, sSQL_NewRecordID)
                    If sSQL_DebtorCurrentBalance = "" Then Return ""   'there has error of update forward record 
                    sSQL &= sSQL_DebtorCurrentBalance
                    bIsDebtorTotallyReSummarized = False

                    'update cashreceipt settle discount transactions
                    If Not typCashReceipt.Details(iLoop).DiscountAllowed = 0 Then

                        typCashReceiptLines = typCashReceipt.Details(iLoop)
                        typCashReceiptLines._OpeningBalance = typDebtorTxn.ClosingBalanceAmount
                        typCashReceiptLines._ClosingBalance = typDebtorTxn.ClosingBalanceAmount - typCashReceiptLines.DiscountAllowed
                        typCashReceiptLines = Nothing

                        typDebtorTxn = GetSettlementDiscountDebtorTransaction(typCashReceipt, iLoop, lGLPeriodID, typConnection)
                        sSQL_DebtorCurrentBalance = GetSQL_CashReceiptDebtorTxn_DebtorCurrentBalance(typDebtorTxn, typCashReceipt, bIsDebtorTotallyReSummarized, typConnection, sSQL_NewRecordID)
                        If sSQL_DebtorCurrentBalance = "" Then Return ""   'there has error of update forward record 
                        sSQL &= sSQL_DebtorCurrentBalance
                    End If

                    'update cashreceipt adjustment transaction
                    If Not typCashReceipt.Details(iLoop).Adjustments = 0 Then

                        typCashReceiptLines = typCashReceipt.Details(iLoop)
                        typCashReceiptLines._OpeningBalance = typDebtorTxn.ClosingBalanceAmount
                        typCashReceiptLines._ClosingBalance = typDebtorTxn.ClosingBalanceAmount - typCashReceiptLines.Adjustments
                        typCashReceiptLines = Nothing

                        typDebtorTxn = GetAdjustmentsTransaction(typCashReceipt, iLoop, lGLPeriodID, typConnection)
                        sSQL_DebtorCurrentBalance = GetSQL_CashReceiptDebtorTxn_DebtorCurrentBalance(typDebtorTxn, typCashReceipt, bIsDebtorTotallyReSummarized, typConnection, sSQL_NewRecordID)
                        If sSQL_DebtorCurrentBalance = "" Then Return ""   'there has error of update forward record 
                        sSQL &= sSQL_DebtorCurrentBalance
                    End If

                    'update withholding tax transaction
                    If Not typCashReceipt.Details(iLoop).WithholdingTaxAmount = 0 Then

                        typCashReceiptLines = typCashReceipt.Details(iLoop)
                        typCashReceiptLines._OpeningBalance = typDebtorTxn.ClosingBalanceAmount
                        typCashReceiptLines._ClosingBalance = typDebtorTxn.ClosingBalanceAmount - typCashReceiptLines.WithholdingTaxAmount
                        typCashReceiptLines = Nothing

                        typDebtorTxn = GetWithholdingTaxTransaction(typCashReceipt, iLoop, lGLPeriodID, typConnection)
                        sSQL_DebtorCurrentBalance = GetSQL_CashReceiptDebtorTxn_DebtorCurrentBalance(typDebtorTxn, typCashReceipt, _
                                                                                                   bIsDebtorTotallyReSummarized, _
                                                                                                   typConnection, sSQL_NewRecordID)
                        If sSQL_DebtorCurrentBalance = "" Then Return ""   'there has error of update forward record 
                        sSQL &= sSQL_DebtorCurrentBalance
                    End If

                    'update consignment status to paid in ics where the invoice is pre-paid and the invoice is fully paid
                    With typCashReceipt.Details(iLoop)
                        If ._PrePaid = 1 And ._ClosingBalance = 0 Then
                            sSQL_DebtorCurrentBalance = GetSQL_UpdateConsignmentStatus(typCashReceipt.Details(iLoop).DocRefID, typConnection)
                            If sSQL_DebtorCurrentBalance = "-1" Then Return ""   'there has error of update forward record 
                            sSQL &= sSQL_DebtorCurrentBalance
                        End If
                    End With

                End If
            Next

            'insert table [FMS_WithholdingTaxHeader] -----------------------------------------------------------------------------

            With typCashReceipt
                ' There is no previous form for a new receipt, so the form is only inserted when
                ' withholding tax is ticked. Unlike the update path, there is no update or delete
                ' branch.
                If ._IsWithholdingTax = DBConnector.YesNoType.Yes Then
                    sSQL &= clsWithholdingTaxForm.GetSQL_Insert_FMS_WithholdingTaxForm(.WithholdingTaxForm, typConnection, sSQL_NewRecordID)
                End If
                sSQL &= clsWithholdingTax.GetSQL_SaveWithholdingTax(._IsWithholdingTax = DBConnector.YesNoType.Yes, .ID, eWTReferenceType.Debtor_CashReceipt, .WithholdingTax, typConnection, sSQL_NewRecordID)
                sSQL &= clsPaymentAdjustments.GetSQL_SaveAdjustments(.ID, ePaymentAdjustmentRefType.Debtor_CashReceipt, .Adjustments, typConnection, sSQL_NewRecordID)
            End With

            'Unallocated amount of cash receipt ------------------------------------------------------------------------
            If bIsCommit Then

                If Not typCashReceipt.UnAllocatedCash = 0 Then
                    typDebtorTxn = GetUnallocatedCashDebtorTransaction(typCashReceipt, lGLPeriodID, typConnection)
                    ' For each unallocated row, the header variable is passed as both the payment
                    ' and the document reference.
                    sSQL &= GetSQL_UnAllocated_DebtorTransaction(typDebtorTxn, typConnection, sSQL_NewRecordID, sSQL_NewRecordID)
                End If

                If Not typCashReceipt.UnAllocatedDiscount = 0 Then
                    typDebtorTxn = GetUnallocatedDiscountDebtorTransaction(typCashReceipt, lGLPeriodID, typConnection)
                    sSQL &= GetSQL_UnAllocated_DebtorTransaction(typDebtorTxn, typConnection, sSQL_NewRecordID, sSQL_NewRecordID)
                End If

                If Not typCashReceipt.UnAllocatedAdjustment = 0 Then
                    typDebtorTxn = GetUnallocatedAdjustmentDebtorTransaction(typCashReceipt, lGLPeriodID, typConnection)
                    sSQL &= GetSQL_UnAllocated_DebtorTransaction(typDebtorTxn, typConnection, sSQL_NewRecordID, sSQL_NewRecordID)
                End If

                'save to [FMS_ThaiTax_Detail]

                If typCashReceipt._IsWithholdingTax = 1 Then 'Save if only Withholding Tax (Tick)

                    Dim strSQL As String = ""

                    typThaiTaxDetail = clsThaiTax_Detail.GetWTaxDetailFromCashReceipt(_lDocTypeID_DebtorReceipt, typCashReceipt, lGLPeriodID, typConnection)
                    For iLoop = 0 To typThaiTaxDetail.Length - 1
                        strSQL &= clsThaiTax_Detail.GetSQL_Insert_ThaiTax_Detail(typThaiTaxDetail(iLoop), typConnection, sSQL_NewRecordID) & vbNewLine
                    Next
                    sSQL &= strSQL

                End If

                'insert VoucherTxn (from Used Voucher)

                If typCashReceipt.VoucherID > 0 Then

                    Dim strSQL As String = ""

                    ' The voucher transaction object is built with an empty reference argument;
                    ' only its insert receives the header variable.
                    typVoucherTxnTmp = clsVoucherTxn.GetVoucherTxnFromCashReceipt(typCashReceipt, typConnection, "")
                    strSQL &= clsVoucherTxn.GetSQL_Insert_VoucherTxn(typVoucherTxnTmp, typConnection, sSQL_NewRecordID)

                    strSQL &= clsVouchers.GetSQL_Update_RemainingValue(typVoucherTxnTmp, typConnection)  'Update Voucher Remaining Value and Status.

                    sSQL &= strSQL

                End If

            End If

            sSQL &= clsCashReceiptSubLine.GetSQL_SaveCashReceiptSubLines(typCashReceipt, bIsCommit, typConnection, sSQL_NewRecordID)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            sSQL = ""
        End Try

        Return sSQL

    End Function


    ''' <summary>
    ''' Returns an UPDATE that sets the receipt's StatusID to the parameter ID for eStatus. The
    ''' status cache is loaded first, and a non-numeric lookup becomes 0 through Val. The statement
    ''' has no trailing newline, so callers add their own separators.
    ''' </summary>
    Public Shared Function GetSQL_Update_CashReceiptsHeaderStatus(lCashReceiptsHeaderID As Long, _
                                                                 eStatus As e_CashReceiptStatus, typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            Call clsCashReceiptStatusVar.LoadData(typConnection)
            Dim lStatusID As Long = CLng(Val(clsCashReceiptStatusVar.GetValue(eStatus, typConnection, ManageParameters.ReturnTypes.ID)))
            strSQL = "  UPDATE [FMS_CashReceiptsHeader] SET [StatusID] = " & lStatusID

            strSQL &= " WHERE [ID] = " & lCashReceiptsHeaderID
            Return strSQL
        Catch ex As Exception
            ' On an exception the returned text is an EXEC LogCriticalError call naming this
            ' method. The batch it is appended to still runs and logs the failure instead of
            ' dropping the statement silently.
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

#End Region

#Region " Rollback Processing "


    ''' <summary>
    ''' Deletes a receipt's header, lines, sub-lines, withholding tax form, withholding tax rows and
    ''' payment adjustments in one call to CompleteTransaction. Nothing is deleted when the header
    ''' is missing or the query fails. An exception is reported and returns False.
    ''' </summary>
    Public Shared Function RollbackPreCashReceipt(ByVal lCashReceiptHeaderID As Long, _
                                                  typConnection As clsConnectionVars) As Boolean
        Dim sSQL As String = ""
        Dim bolOk As Boolean = False
        Try

            sSQL = "SELECT FolioNo FROM FMS_CashReceiptsHeader WHERE ID = " & _
                        lCashReceiptHeaderID
            Dim dsCashReceiptsHeader As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsCashReceiptsHeader)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, _
                                    typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.True
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    ' A receipt with an empty FolioNo is refused with message clsCashReceipt_1 and
                    ' nothing is deleted, so only headers that carry a FolioNo reach the delete
                    ' statements.
                    If dsCashReceiptsHeader.Tables(0).Rows(0).Item("FolioNo").ToString = "" Then
                        typConnection.chlHandler.MLMsg_Handler("clsCashReceipt_1", MsgBoxStyle.Exclamation)
                        Return False
                    End If
            End Select


            sSQL = clsCashReceiptsHeader.GetSQL_Delete_FMS_CashReceiptsHeader(lCashReceiptHeaderID, typConnection)
            sSQL &= clsCashReceiptsLines.GetSQL_Delete_FMS_CashReceiptsLines(lCashReceiptHeaderID, typConnection)
            sSQL &= clsCashReceiptSubLine.GetSQL_Delete_FMS_CashReceiptSubLine(lCashReceiptHeaderID, typConnection)
            sSQL &= clsWithholdingTaxForm.GetSQL_DeleteWithholdingTaxForm(lCashReceiptHeaderID, eWTReferenceType.Debtor_CashReceipt, typConnection)
            sSQL &= clsWithholdingTax.GetSQL_Delete_FMS_WithholdingTax(lCashReceiptHeaderID, eWTReferenceType.Debtor_CashReceipt, typConnection, "")
            sSQL &= clsPaymentAdjustments.GetSQL_Delete_PaymentAdjustments(lCashReceiptHeaderID, ePaymentAdjustmentRefType.Debtor_CashReceipt, typConnection, "")

            bolOk = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)

            Return bolOk
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


    ''' <summary>
    ''' Reverses a committed receipt by inserting a mirror receipt with every amount negated, rather
    ''' than deleting the original. It reloads the original with its lines, adjustments and
    ''' withholding tax, and checks that the receipt date falls in a usable GL period. The mirror
    ''' gets status Correcting and the original number with R appended. One transaction then marks
    ''' the original Corrected, cancels its form, inserts and commits the mirror, reverses sub-lines
    ''' and updates monthly and yearly debtor movements. Any failed check returns False before
    ''' anything is written.
    ''' </summary>
    Public Shared Function RollbackCommittedCashReceipt(ByVal lCashReceiptHeaderID As Long, _
                                                        typConnection As clsConnectionVars) As Boolean
        Try

            Dim sSQL As String = ""
            Dim typCRH_Original As New cls_FMS_CashReceiptsHeader
            Dim typCRH_New As New cls_FMS_CashReceiptsHeader
            Dim typDebtorTxn As New cls_DebtorTransaction
            Dim typDebtor As New cls_Debtor
            Dim typGL_Calendar As New cls_FMS_GL_Calendar
            Dim iLoop As Integer
            Dim bolOk As Boolean

            typCRH_Original = clsCashReceiptsHeader.GetFMS_CashReceiptsHeader(lCashReceiptHeaderID, typConnection)
            typCRH_Original.Details = clsCashReceiptsLines.GetCashReceiptLines(typCRH_Original.ID, typConnection, False)

            typCRH_Original.Adjustments = clsPaymentAdjustments.GetPaymentAdjustments(typCRH_Original.ID, ePaymentAdjustmentRefType.Debtor_CashReceipt, typConnection)
            typCRH_Original.WithholdingTax = clsWithholdingTax.GetWithholdingTax(typCRH_Original.ID, eWTReferenceType.Debtor_CashReceipt, typConnection)

            Call clsCashReceiptStatusVar.LoadData(typConnection)

            ' The time part is dropped so that the GL period lookup, the closed-period test and
            ' the mirror's receipt date all use the calendar day.
            typCRH_Original.ReceiptDate = CType(typCRH_Original.ReceiptDate, DateTime).Date

            typDebtor = clsDebtor.GetDebtor(typCRH_Original.CustomerID, typConnection, True, False)

            'Check for GL period ID
            If Not clsGL_CalendarFunction.GetGLPeriodID(typCRH_Original.ReceiptDate, typGL_Calendar, True, _
                                                        typConnection, _
                                                        eGLPeriodStatusField.DebtorsReceiptsStatus) Then
                Return False
            End If

            ' GetGLPeriodID has filled typGL_Calendar for the receipt date. Its ID becomes the
            ' period for the mirror's postings and for the movement updates.
            Dim lGLPeriodID As Long = typGL_Calendar.ID

            'Check for allow transaction to closed period
            Dim objDefaults As New clsDefaultValueVar(typConnection, "DEBTOR")

            ' When the DEBTOR default that disallows postings to closed periods equals the Yes
            ' parameter ID, and the receipt date's period is closed for debtor receipts, the
            ' reversal stops with False.
            If Val(objDefaults.GetValue("DEBTOR_DISALLOW_TRANSACTION_TO_CLOSED_PERIODS", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ManageParameters.ReturnTypes.ID) _
                 AndAlso clsGL_ValidatePeriod.IsClosePeriod(typCRH_Original.ReceiptDate, _
                                                                eGLPeriodStatusField.DebtorsReceiptsStatus, _
                                                                "cash receipt", typConnection, _
                                                                True) Then
                Return False
            End If

            With typCRH_New
                ' The mirror copies the original's payment, bank, cheque, card and currency
                ' details. It gets a new number, an empty FolioNo and negated totals.
                ' IsDistributed is Yes only when the original total is zero.
                .ReceiptNo = typCRH_Original.ReceiptNo & "R"
                .BankAccountID = typCRH_Original.BankAccountID
                .StatusID = CLng(Val(clsCashReceiptStatusVar.GetValue(e_CashReceiptStatus.Correcting, typConnection, ManageParameters.ReturnTypes.ID)))
                .ParentFlag = typCRH_Original.ParentFlag
                .CustomerID = typCRH_Original.CustomerID
                .ID = 0
                .IsDistributed = IIf(typCRH_Original.TotalAmount = 0, DBConnector.YesNoType.Yes, DBConnector.YesNoType.No)
                .ReconciliatedFlag = DBConnector.YesNoType.No
                .PaymentReference = typCRH_Original.PaymentReference
                .PaymentMethodID = typCRH_Original.PaymentMethodID
                .ReceiptDate = typCRH_Original.ReceiptDate
                .FolioNo = ""
                .TotalAmount = typCRH_Original.TotalAmount * -1
                .SettlementDiscount = typCRH_Original.SettlementDiscount * -1
                .UnAllocatedCash = typCRH_Original.UnAllocatedCash * -1
                .UnAllocatedDiscount = typCRH_Original.UnAllocatedDiscount * -1
                .UnAllocatedAdjustment = typCRH_Original.UnAllocatedAdjustment * -1
                .BatchReferenceNo = typCRH_Original.BatchReferenceNo
                .DDChequeReferenceNo = typCRH_Original.DDChequeReferenceNo
                .DDChequeBank = typCRH_Original.DDChequeBank
                .DDChequeBSB_Branch = typCRH_Original.DDChequeBSB_Branch
                .CreditCardTypeID = typCRH_Original.CreditCardTypeID
                .CreditCardNameOnCard = typCRH_Original.CreditCardNameOnCard
                .CreditCardExpiryDate = typCRH_Original.CreditCardExpiryDate
                ._CustomerCode = typDebtor.DebtorNo
                ._CustomerName = typDebtor.DebtorName
                .CurrencyID = typCRH_Original.CurrencyID
                .ExchangeRate = typCRH_Original.ExchangeRate
                .Details = New cls_FMS_CashReceiptsLines() {}

                ' Each pass grows Details by one slot: ReDim Preserve to an upper bound equal to
                ' the old length adds exactly one element, which is then filled. Balances come
                ' from the document's debtor transaction as of the receipt date, not from the
                ' stored line.
                For iLoop = 0 To typCRH_Original.Details.Length - 1
                    ReDim Preserve .Details(.Details.Length)
                    .Details(.Details.Length - 1) = New cls_FMS_CashReceiptsLines
                    With .Details(.Details.Length - 1)
                        typDebtorTxn = clsDebtorTransaction.GetDebtorTransaction(typCRH_Original.Details(iLoop).DocRefTypeID, typCRH_Original.Details(iLoop).DocRefID, typCRH_Original.ReceiptDate, typConnection)
                        .AmountPaid = typCRH_Original.Details(iLoop).AmountPaid * -1
                        .DiscountAllowed = typCRH_Original.Details(iLoop).DiscountAllowed * -1
                        .WithholdingTaxAmount = typCRH_Original.Details(iLoop).WithholdingTaxAmount * -1
                        .Adjustments = typCRH_Original.Details(iLoop).Adjustments * -1
                        .DocRefTypeID = typCRH_Original.Details(iLoop).DocRefTypeID
                        .DocRefID = typCRH_Original.Details(iLoop).DocRefID
                        ._OriginalAmount = typDebtorTxn.OriginalAmount
                        ._OriginalDate = typDebtorTxn.OriginalDate
                        ._OpeningBalance = typDebtorTxn.ClosingBalanceAmount
                        ' The closing balance adds back only the original line's paid and discount
                        ' amounts. For example, a current closing of 165 with 300 paid and 20
                        ' discount gives 485. Withholding tax and adjustments are negated on the
                        ' line but are not added here.
                        ._ClosingBalance = typDebtorTxn.ClosingBalanceAmount + typCRH_Original.Details(iLoop).AmountPaid + typCRH_Original.Details(iLoop).DiscountAllowed

                        ._DueDate = typDebtorTxn.DueDate
                        ._DebtorID = typDebtorTxn.DebtorID

                        ' Per-debtor totals of the negated amounts are collected here, keyed by
                        ' the line's debtor, and the movement updates after the batch use them.
                        typCRH_New._DebtorReceiptAmount.Item(._DebtorID) += .AmountPaid
                        typCRH_New._DebtorDiscountAmount.Item(._DebtorID) += .DiscountAllowed
                        typCRH_New._TotalWithholdingTax.Item(._DebtorID) += .WithholdingTaxAmount
                        typCRH_New._TotalAdjustments.Item(._DebtorID) += .Adjustments
                    End With
                Next

                .Adjustments = typCRH_Original.Adjustments

                ' The adjustments taken from the original are assigned to the mirror, and each
                ' entry's ReferenceID is set to 0 and its Amount negated before the insert
                ' generator saves them.
                For Each typPaymentAdjustments As cls_PaymentAdjustments In .Adjustments
                    With typPaymentAdjustments
                        .ReferenceID = 0
                        .Amount *= -1
                    End With
                Next

                .WithholdingTax = typCRH_Original.WithholdingTax

                ' Any withholding-tax state other than No counts as ticked. The form is flagged
                ' Reversal, and each tax row has its RefID reset to 0 and its tax and payment
                ' amounts negated.
                If Not typCRH_Original._IsWithholdingTax = DBConnector.YesNoType.No Then

                    ._IsWithholdingTax = DBConnector.YesNoType.Yes
                    .WithholdingTaxForm = typCRH_Original.WithholdingTaxForm
                    .WithholdingTaxForm.Reversal = DBConnector.YesNoType.Yes 'This determine if the WHT Form need to be reversed.

                    For Each typFMS_WithholdingTax As cls_FMS_WithholdingTax In .WithholdingTax
                        With typFMS_WithholdingTax
                            .RefID = 0
                            .WTAmount *= -1
                            .PaymentAmount *= -1
                        End With
                    Next

                End If

                ' Unallocated amounts belong to the header customer, so they are added to that
                ' customer's totals and the movement loop covers them too.
                ._DebtorReceiptAmount.Item(.CustomerID) += .UnAllocatedCash
                ._DebtorDiscountAmount.Item(.CustomerID) += .UnAllocatedDiscount
                ._TotalAdjustments.Item(.CustomerID) += .UnAllocatedAdjustment

                'calculate New vale of Daily Sale
                If System.Text.RegularExpressions.Regex.Match(.BatchReferenceNo, "Received By :.*@.*:\d\d").Success Then
                    sSQL &= GetDailySalesSQL(.PaymentMethodID, .ReceiptDate, .TotalAmount, typConnection) & vbNewLine
                End If

            End With

            ' Batch order matters here. The original is marked Corrected and its form cancelled
            ' first. The insert batch then declares @CashReceiptHeaderID, and the sub-line
            ' reversal that follows it refers to that variable by name.
            sSQL &= GetSQL_Update_CashReceiptsHeaderStatus(lCashReceiptHeaderID, _
                                                        e_CashReceiptStatus.Corrected, typConnection) & Environment.NewLine & Environment.NewLine
            sSQL &= clsWithholdingTaxForm.GetSQL_CancelWithholdingTaxForm(lCashReceiptHeaderID, eWTReferenceType.Debtor_CashReceipt, typConnection)

            ' The mirror is inserted as a commit in the original's GL period, with number
            ' generation suppressed so its R-suffixed number is kept.
            sSQL &= clsCashReceipt.GetSQL_InsertCashReceipt(typCRH_New, True, lGLPeriodID, typConnection, True)

            sSQL &= clsCashReceiptSubLine.GetSQL_CreateReverseEntries("@CashReceiptHeaderID", lCashReceiptHeaderID, typConnection) & vbNewLine

            With typCRH_New
                Dim bIsFirstUpdateOnMonthlyMovement As Boolean = True
                Dim iCountCursor As Integer = 0
                ' Movements are updated per debtor key of the receipt-amount totals, so debtors
                ' present only in the other totals are not visited. Each non-zero total is negated
                ' again before saving: an original payment of 300, held as -300 on the mirror, is
                ' passed as 300.
                For Each lDebtorID As Long In ._DebtorReceiptAmount.Keys
                    Dim typMonthlyMovement As cls_DebtorMonthlyMovement
                    Dim typYearlyMovement As cls_YearlyMovement

                    'Debtor receipt reserval
                    If Val(._DebtorReceiptAmount.Item(lDebtorID)) <> 0 Then
                        typMonthlyMovement = clsDebtorMonthlyMovement.GetUpdateMonthlyMovementAmount(lDebtorID, typGL_Calendar.ID, Val(._DebtorReceiptAmount.Item(lDebtorID)) * -1, eDebtorUpdateMovementTypes.Receipts, typConnection, typCRH_Original.CurrencyID)
                        typYearlyMovement = clsDebtorYearlyMovement.GetUpdateYearlyMovementAmount(lDebtorID, typGL_Calendar.ID, Val(._DebtorReceiptAmount.Item(lDebtorID)) * -1, eDebtorUpdateMovementTypes.Receipts, typConnection, typCRH_Original.CurrencyID)

                        'Update or Insert DebtorMonthlyMovement
                        sSQL &= clsDebtorMonthlyMovement.GetSQL_Save_MonthlyMovement(typMonthlyMovement, typConnection) & vbNewLine & vbNewLine
                        ' The yearly save receives True only for the first movement written in
                        ' this loop, and False for every later one.
                        sSQL &= clsDebtorYearlyMovement.GetSQL_Save_YearlyMovement(typYearlyMovement, bIsFirstUpdateOnMonthlyMovement, typConnection) & vbNewLine & vbNewLine
                        bIsFirstUpdateOnMonthlyMovement = False
                    End If

                    'Discount receipt reserval
                    If Val(._DebtorDiscountAmount.Item(lDebtorID)) <> 0 Then
                        typMonthlyMovement = clsDebtorMonthlyMovement.GetUpdateMonthlyMovementAmount(lDebtorID, typGL_Calendar.ID, Val(._DebtorDiscountAmount.Item(lDebtorID)) * -1, eDebtorUpdateMovementTypes.SettlementDiscounts, typConnection, typCRH_Original.CurrencyID)
                        typYearlyMovement = clsDebtorYearlyMovement.GetUpdateYearlyMovementAmount(lDebtorID, typGL_Calendar.ID, Val(._DebtorDiscountAmount.Item(lDebtorID)) * -1, eDebtorUpdateMovementTypes.SettlementDiscounts, typConnection, typCRH_Original.CurrencyID)

                        'Update or Insert DebtorMonthlyMovement
                        sSQL &= clsDebtorMonthlyMovement.GetSQL_Save_MonthlyMovement(typMonthlyMovement, typConnection) & vbNewLine & vbNewLine
                        sSQL &= clsDebtorYearlyMovement.GetSQL_Save_YearlyMovement(typYearlyMovement, bIsFirstUpdateOnMonthlyMovement, typConnection) & vbNewLine & vbNewLine
                        bIsFirstUpdateOnMonthlyMovement = False
                    End If

                    'Adjustments receipt reserval
                    If Val(._TotalAdjustments.Item(lDebtorID)) <> 0 Then
                        typMonthlyMovement = clsDebtorMonthlyMovement.GetUpdateMonthlyMovementAmount(lDebtorID, typGL_Calendar.ID, Val(._TotalAdjustments.Item(lDebtorID)) * -1, eDebtorUpdateMovementTypes.Adjustments, typConnection, typCRH_Original.CurrencyID)
                        typYearlyMovement = clsDebtorYearlyMovement.GetUpdateYearlyMovementAmount(lDebtorID, typGL_Calendar.ID, Val(._TotalAdjustments.Item(lDebtorID)) * -1, eDebtorUpdateMovementTypes.Adjustments, typConnection, typCRH_Original.CurrencyID)

                        'Update or Insert DebtorMonthlyMovement
                        sSQL &= clsDebtorMonthlyMovement.GetSQL_Save_MonthlyMovement(typMonthlyMovement, typConnection) & vbNewLine & vbNewLine
                        sSQL &= clsDebtorYearlyMovement.GetSQL_Save_YearlyMovement(typYearlyMovement, bIsFirstUpdateOnMonthlyMovement, typConnection) & vbNewLine & vbNewLine
                        bIsFirstUpdateOnMonthlyMovement = False
                    End If

                    'WithholdingTaxreceipt reserval
                    If Val(._TotalWithholdingTax.Item(lDebtorID)) <> 0 Then
                        typMonthlyMovement = clsDebtorMonthlyMovement.GetUpdateMonthlyMovementAmount(lDebtorID, typGL_Calendar.ID, Val(._TotalWithholdingTax.Item(lDebtorID)) * -1, eDebtorUpdateMovementTypes.WithholdingTax, typConnection, typCRH_Original.CurrencyID)
                        typYearlyMovement = clsDebtorYearlyMovement.GetUpdateYearlyMovementAmount(lDebtorID, typGL_Calendar.ID, Val(._TotalWithholdingTax.Item(lDebtorID)) * -1, eDebtorUpdateMovementTypes.WithholdingTax, typConnection, typCRH_Original.CurrencyID)

                        'Update or Insert DebtorMonthlyMovement
                        sSQL &= clsDebtorMonthlyMovement.GetSQL_Save_MonthlyMovement(typMonthlyMovement, typConnection) & vbNewLine & vbNewLine
                        sSQL &= clsDebtorYearlyMovement.GetSQL_Save_YearlyMovement(typYearlyMovement, bIsFirstUpdateOnMonthlyMovement, typConnection) & vbNewLine & vbNewLine
                        bIsFirstUpdateOnMonthlyMovement = False
                    End If
                    iCountCursor += 1
                Next

            End With

            ' The whole batch runs as one transaction, and its result is the method's result. An
            ' exception is reported and returns False.
            bolOk = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)

            Return bolOk
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds a daily sales record for a receipt amount. Select Case compares lPaymentMethodID
    ''' against the payment type IDs in order, and the first match sets the cash, manual cheque,
    ''' credit card or EFT (manual or automatic) amount. Any other method leaves all four amounts at
    ''' their defaults. AccountPayments and SalesDate are set whatever the method. An exception
    ''' yields an EXEC LogCriticalError statement instead.
    ''' </summary>
    Private Shared Function GetDailySalesSQL(ByVal lPaymentMethodID As Long, _
                                             ByVal dteReceiptDate As Date, _
                                             ByVal decAmount As Decimal, _
                                             ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            Dim typDailySalesVar As New cls_DailySales
            Dim typPaymentMethodID As New clsPaymentTypeVar(typConnection)
            Select Case lPaymentMethodID
                Case typPaymentMethodID.lPaymentTypeID_Cash
                    typDailySalesVar.CashAmount = decAmount  'ASM-6905
                Case typPaymentMethodID.lPaymentTypeID_Cheque_Manual
                    typDailySalesVar.ChequeAmount = decAmount  'ASM-6905
                Case typPaymentMethodID.lPaymentTypeID_CreditCard
                    typDailySalesVar.CreditAmount = decAmount  'ASM-6905
                Case typPaymentMethodID.lPaymentTypeID_EFT_Manual, typPaymentMethodID.lPaymentTypeID_EFT_Auto
                    typDailySalesVar.EftposAmount = decAmount
            End Select

            typDailySalesVar.AccountPayments = decAmount  'ASM-6905
            typDailySalesVar.SalesDate = dteReceiptDate

            Return clsDailySales.GetSQL_SaveDailySales(typDailySalesVar, typConnection)

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Returns SQL that moves the consignment of invoice lInvoiceID from Pending to Entered and
    ''' writes a tracking record. It returns an empty string when the invoice's NumField10 is not
    ''' the consignment run type. It returns "-1" after showing message clsCashReceipt_2, with the
    ''' consignment number and the lock holder's name, when the consignment is locked.
    ''' </summary>
    Private Shared Function GetSQL_UpdateConsignmentStatus(ByVal lInvoiceID As Long, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            Dim strSQL As String = ""
            Dim dtsTemp As DataSet
            Dim ConsignmentID As Long
            Dim strLockUserName As String = ""
            Dim ConsignmentNo As String = ""

            ' TOP 1 has no ORDER BY, so for an invoice with several lines the database decides
            ' which line supplies the consignment ID and number.
            strSQL = " SELECT TOP 1 FMS_InvoiceHeader.NumField10, FMS_InvoiceLines.NumField1 AS ConsignmentID, FMS_InvoiceLines.TextField8 AS ConsignmentNo "
            strSQL &= " FROM FMS_InvoiceHeader "
            strSQL &= " INNER JOIN FMS_InvoiceLines ON FMS_InvoiceLines.InvoiceHeaderID = FMS_InvoiceHeader.ID "
            strSQL &= " WHERE FMS_InvoiceHeader.ID = " & lInvoiceID

            dtsTemp = typConnection.dbcConnector.GetDataSet(strSQL)

            ' When the query fails or finds no line, ConsignmentID stays 0, and the method
            ' continues to the lock check and the SQL with that value.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTemp)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.True
                Case DBConnector.TrueFalseErrorType.False

                    If (dtsTemp.Tables(0).Rows(0).Item("NumField10")) = clsInvoiceRunTypeVar.GetValue(eInvoiceRunType.Consignment, typConnection) Then
                        With dtsTemp.Tables(0).Rows(0)
                            ConsignmentID = CType(.Item("ConsignmentID"), Long)
                            ConsignmentNo = .Item("ConsignmentNo").ToString
                        End With
                    Else
                        Return ""
                    End If

            End Select
            'check if consignment is locked
            If clsRecordLock.CheckLock(CType(typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", _
                                   ManageParameters.SearchParam_Types.NumField1, eRecordLockType.Consignment, _
                                   ManageParameters.SearchParam_SortByTypes.ID), Long), _
                                   ConsignmentID, False, typConnection, strLockUserName, "", 0) Then
                typConnection.chlHandler.MLMsg_Handler("clsCashReceipt_2", MsgBoxStyle.Exclamation, New String() {ConsignmentNo, strLockUserName})
                Return "-1" 'record is locked
            End If

            'Update consignment status to Entered
            Call clsConsignmentStatusVar.Initialise(typConnection)

            ' The status update and the tracking record sit inside one IF EXISTS ... BEGIN ... END
            ' block, so both happen only while the consignment is Pending. Running the batch a
            ' second time changes nothing, because the consignment is then Entered.
            sSQL = "IF EXISTS(SELECT ID FROM TMS_Consignment WHERE ID = " & ConsignmentID
            sSQL &= " AND PhysicalStatusID = " & clsConsignmentStatusVar.StatusID_Pending & ")" & vbNewLine
            sSQL &= " BEGIN " & vbNewLine
            sSQL &= "UPDATE TMS_Consignment SET PhysicalStatusID = " & clsConsignmentStatusVar.StatusID_Entered
            sSQL &= " WHERE ID = " & ConsignmentID & vbCrLf

            sSQL &= clsConsignmentLine.GetSQL_CreateTrackingRecord(ConsignmentID, typConnection)

            sSQL &= " END "
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

#End Region

#Region " Backdated Processing "

    ''' <summary>
    ''' Returns SQL that records GST for a receipt against an invoice or credit note under cash
    ''' reporting, where the tax reported follows what is paid. Other document types, or a document
    ''' whose TaxReported already equals TotalTax, give an empty string. The invoice header is
    ''' altered in memory so that TotalTax and TotalAmount describe only this receipt before it
    ''' reaches the BAS detail builder.
    ''' </summary>
    Public Shared Function GetSQL_BASRecording_CashSystem(typVar As clsDebtorBAS_Variables, lDocRefTypeID As Long, _
                                            lDocRefID As Long, decCashReceiptAmount As Decimal, _
                                            decOutstanding As Decimal, ePaymentType As eGSTPaymentMethod, _
                                            typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            Dim typInvoiceHeader As New cls_FMS_InvoiceHeader
            Dim typBASDetail() As cls_FMS_BAS_Detail
            Dim sSQL_InvoiceTax As String

            Select Case lDocRefTypeID
                Case clsDebtorBAS_Variables.DocRefTypeInfo.lDebtorInvoice, _
                     clsDebtorBAS_Variables.DocRefTypeInfo.lDebtorCreditNote

                    'Step 2A - Get Invoice Header and adjust Tax Amount to remove already Tax Reported value

                    typInvoiceHeader = clsInvoiceHeader.GetFMS_InvoiceHeader(lDocRefID, typConnection)

                Case Else
                    Return sSQL
            End Select

            'If TotalTax equal Tax Reported amount, the form is already recorded.

            If typInvoiceHeader.TotalTax = typInvoiceHeader.TaxReported Then
                Return sSQL
            End If

            ReDim typBASDetail(-1)  'Reset BAS Detail

            With typInvoiceHeader
                ' Credit notes use the opposite comparison from invoices to decide full
                ' settlement. On full settlement the tax is what remains unreported; otherwise it
                ' is the paid share of the total tax. For example, with an invoice of 1100 and tax
                ' of 100, receiving 550 of 1100 outstanding gives 50. With 50 already reported and
                ' 1100 received, it also gives 50. A zero TotalAmount in a partial branch raises a
                ' division error, which ends in the LogCriticalError statement.
                If .NumField10 = clsDebtorBAS_Variables.lCreditNotesTypeID_Manual Then

                    'Credit Note
                    If decCashReceiptAmount <= decOutstanding Then
                        'Full paid off
                        .TotalTax = .TotalTax - .TaxReported
                    Else
                        'Partial paid.
                        .TotalTax = (decCashReceiptAmount / .TotalAmount) * .TotalTax
                    End If

                Else

                    'Non Credit Note
                    If decCashReceiptAmount >= decOutstanding Then
                        .TotalTax = .TotalTax - .TaxReported
                    Else
                        .TotalTax = (decCashReceiptAmount / .TotalAmount) * .TotalTax
                    End If

                End If
                ' TotalAmount is replaced by the received amount only after the tax is computed,
                ' because the partial formula still needs the original total.
                .TotalAmount = decCashReceiptAmount
            End With

            'Step 2B - Get GST Code (BAS Grouping Detail)
            'Consignment transaction start with Payment.

            Select Case typInvoiceHeader.NumField10

                ' Consignment and manual invoices, and manual credit notes, get BAS detail. For
                ' any other type the array stays the empty one from the ReDim, the loop below runs
                ' zero times, and an empty string is returned.
                Case clsDebtorBAS_Variables.lInvoiceTypeID_Consignment, _
                     clsDebtorBAS_Variables.lInvoiceTypeID_Manual

                    typBASDetail = clsBAS.GetBASDetailFromInvoice(typVar, clsDebtorBAS_Variables.lBASDocTypeID_Invoice, typInvoiceHeader, False, True, typConnection, False)

                Case clsDebtorBAS_Variables.lCreditNotesTypeID_Manual

                    typBASDetail = clsBAS.GetBASDetailFromInvoice(typVar, clsDebtorBAS_Variables.lBASDocTypeID_CreditNote, typInvoiceHeader, True, True, typConnection, False)
            End Select

            If typBASDetail Is Nothing Then Return sSQL

            'Step 2C - Save to [FMS_BAS_Detail]
            'Update Tax Reported of Invoice Line to FMS_InvoiceHeader

            sSQL_InvoiceTax = ""

            ' For each BAS detail row, its GSTAmount is added to the invoice's tax-reported amount
            ' and the row is inserted. A later call therefore finds the reported tax and handles
            ' only the rest.
            For iLoop As Integer = 0 To typBASDetail.Length - 1
                sSQL_InvoiceTax &= clsInvoice.GetSQL_AddTaxReportedAmount(lDocRefID, typBASDetail(iLoop).GSTAmount, typConnection) & vbNewLine & vbNewLine
                sSQL_InvoiceTax &= clsBASDetail.GetSQL_Insert_FMS_BAS_Detail(typBASDetail(iLoop), typConnection, "") & vbNewLine & vbNewLine
            Next

            Return sSQL_InvoiceTax
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Records, under accrual reporting, all tax not yet reported on an invoice or credit note in
    ''' one go, whatever has been paid. A default tax rate of 0 means nothing is recorded, and that
    ''' check also keeps the division below from seeing zero. There is no early exit when nothing is
    ''' left to report, so a fully reported document passes zero tax and a zero amount to the BAS
    ''' builder.
    ''' </summary>
    Public Shared Function GetSQL_BASRecording_AccrualSystem(typVar As clsDebtorBAS_Variables, lDocRefTypeID As Long, _
                                            lDocRefID As Long, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            'If default value (BAS_DEFAULT_TAXRATE) is zero by default, means this system don't required to record tax.

            If clsDebtorBAS_Variables.decDefaultTaxRate = 0 Then Return sSQL

            Dim typInvoiceHeader As New cls_FMS_InvoiceHeader
            Dim typBASDetail() As cls_FMS_BAS_Detail

            Dim decTotalTaxToReport As Decimal
            Dim sSQL_InvoiceTax As String

            'Step 1 - Get Invoice Header and adjust Tax Amount to remove already Tax Reported value

            Select Case lDocRefTypeID
                Case clsDebtorBAS_Variables.DocRefTypeInfo.lDebtorInvoice, _
                     clsDebtorBAS_Variables.DocRefTypeInfo.lDebtorCreditNote

                    typInvoiceHeader = clsInvoiceHeader.GetFMS_InvoiceHeader(lDocRefID, typConnection)

                Case Else
                    Return sSQL
            End Select

            decTotalTaxToReport = typInvoiceHeader.TotalTax - typInvoiceHeader.TaxReported
            ReDim typBASDetail(-1)  'Reset BAS Detail

            With typInvoiceHeader
                ' The remaining tax is rounded, and the amount is rebuilt from it at the default
                ' rate as tax plus tax times 100 over the rate. With a rate of 10 and tax of 10,
                ' the amount is 10 + 100 = 110.
                .TotalTax = Mod_GlobalVariables.gcmlFunction.RoundNumber(decTotalTaxToReport, -1)
                .TotalAmount = Mod_GlobalVariables.gcmlFunction.RoundNumber(.TotalTax + (.TotalTax * 100 / clsDebtorBAS_Variables.decDefaultTaxRate), -1)
            End With

            'Step 2B - Get GST Code (BAS Grouping Detail)

            Select Case typInvoiceHeader.NumField10
                Case clsDebtorBAS_Variables.lInvoiceTypeID_Consignment, _
                     clsDebtorBAS_Variables.lInvoiceTypeID_Manual

                    typBASDetail = clsBAS.GetBASDetailFromInvoice(typVar, clsDebtorBAS_Variables.lBASDocTypeID_Invoice, typInvoiceHeader, False, False, typConnection, False)

                Case clsDebtorBAS_Variables.lCreditNotesTypeID_Manual

                    typBASDetail = clsBAS.GetBASDetailFromInvoice(typVar, clsDebtorBAS_Variables.lBASDocTypeID_CreditNote, typInvoiceHeader, True, False, typConnection, False)

            End Select

            If typBASDetail Is Nothing Then Return sSQL

            'Step 2C - Save to [FMS_BAS_Detail]
            'Update Tax Reported of Invoice Line to FMS_InvoiceHeader

            sSQL_InvoiceTax = ""

            For iLoop As Integer = 0 To typBASDetail.Length - 1
                sSQL_InvoiceTax &= clsInvoice.GetSQL_AddTaxReportedAmount(lDocRefID, typBASDetail(iLoop).GSTAmount, typConnection) & vbNewLine & vbNewLine
                sSQL_InvoiceTax &= clsBASDetail.GetSQL_Insert_FMS_BAS_Detail(typBASDetail(iLoop), typConnection, "") & vbNewLine & vbNewLine
            Next

            Return sSQL_InvoiceTax

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

#End Region

#Region " Cash Receipt View - SQD3744"

    ''' <summary>
    ''' Loads a receipt for viewing: the header, then line details, sub-lines, withholding tax and
    ''' adjustments, all by the same ID. The empty Details array set up front survives only if the
    ''' header load throws. An exception in a later step returns the header with whatever parts were
    ''' already loaded.
    ''' </summary>
    Public Shared Function GetCashReceiptDetail(ByVal lCashReceiptID As Long, typConnection As clsConnectionVars) As cls_FMS_CashReceiptsHeader
        Dim typResult As New cls_FMS_CashReceiptsHeader
        ReDim typResult.Details(-1)

        Try
            typResult = clsCashReceiptsHeader.GetFMS_CashReceiptsHeader(lCashReceiptID, typConnection)
            typResult.Details = clsCashReceiptsLines.GetCashReceiptLinesDetails(lCashReceiptID, typConnection)
            typResult.SubLines = clsCashReceiptSubLine.PopulateCashReceiptSubLines(lCashReceiptID, typConnection, 0)
            typResult.WithholdingTax = clsWithholdingTax.GetWithholdingTax(lCashReceiptID, eWTReferenceType.Debtor_CashReceipt, typConnection)
            typResult.Adjustments = clsPaymentAdjustments.GetPaymentAdjustments(lCashReceiptID, ePaymentAdjustmentRefType.Debtor_CashReceipt, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typResult

    End Function


#End Region

#Region " Pro Forma Invoice "

    Public Shared Function GetLastProFormaDepositDate(lProFormaInvoiceID As Long, typConnection As clsConnectionVars) As Date
        Dim sSQL As String = ""

        Try
            Dim dtsTemp As DataSet
            Dim dTmp As Date

            ' Only receipts with the status ID returned by this parameter lookup are considered.
            sSQL = "SELECT TOP 1 ReceiptDate FROM FMS_CashReceiptsHeader WHERE ProFormaInvoiceID = " & lProFormaInvoiceID
            sSQL &= " AND StatusID = " & clsParamVar.GetID(typConnection, "CASH_RECEIPT_STATUS", 0, CType(4, ManageParameters.ReturnTypes), False)
            ' The order is descending, so TOP 1 returns the latest matching receipt date. With no
            ' match, the default Date value is returned.
            sSQL &= " ORDER BY ReceiptDate DESC "

            dtsTemp = typConnection.dbcConnector.GetDataSet(sSQL)

            ' A query error is reported and also leaves the default Date value, and an exception
            ' ends the function with that same default.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTemp)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.True
                Case DBConnector.TrueFalseErrorType.False

                    dTmp = CType(dtsTemp.Tables(0).Rows(0).Item("ReceiptDate"), Date)

            End Select

            Return dTmp
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function GetTotalDepositForProFormaInvoice(lProFormaInvoiceID As Long, typConnection As clsConnectionVars) As Decimal
        Dim sSQL As String = ""

        Try
            Dim dtsTemp As DataSet
            Dim decTmp As Decimal

            ' SUM returns one row even when no receipt matches, and that row holds NULL; the
            ' DBNull test turns it into 0. The status filter matches GetLastProFormaDepositDate. A
            ' query error or an exception also gives 0.
            sSQL = "SELECT SUM(TotalAmount) AS TotalAmount FROM FMS_CashReceiptsHeader WHERE ProFormaInvoiceID = " & lProFormaInvoiceID
            sSQL &= " AND StatusID = " & clsParamVar.GetID(typConnection, "CASH_RECEIPT_STATUS", 0, CType(4, ManageParameters.ReturnTypes), False)

            dtsTemp = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTemp)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.True
                Case DBConnector.TrueFalseErrorType.False

                    If Not IsDBNull(dtsTemp.Tables(0).Rows(0).Item("TotalAmount")) Then
                        decTmp = CType(dtsTemp.Tables(0).Rows(0).Item("TotalAmount"), Decimal)
                    End If

            End Select

            Return decTmp
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#Region " Disposal Pattern "

    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Both branches are empty, so disposing only sets the flag; there is nothing to release.
        If Not Me.disposedValue Then
            If disposing Then

            End If

        End If

        Me.disposedValue = True
    End Sub
#Region " IDisposable Support "


    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region


#End Region


End Class
