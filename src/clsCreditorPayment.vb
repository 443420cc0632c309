' Builds and runs the database work for creditor payments. It loads a creditor's open transactions
' into a payment grid and turns each payment line into creditor ledger transactions. It also joins
' header, line, withholding tax, adjustment and cheque statements into scripts that are executed
' as one transaction. SetParamIDs looks up the document and transaction type IDs once and stores
' them in shared fields that the transaction builders read. When an SQL builder fails it returns
' an empty string, and callers pass that empty string on instead of running a partial script.
' Other routines roll back a pending payment, create a card invoice, set print flags and check a
' BSB entry.
Imports CentralHandlerLibrary
Imports DBConnector
Imports System.IO
Imports DevExpress.XtraReports.UI
Imports ICS_Enums
Imports CommonLibrary
Imports ICS_Security
Imports ManageParameters

''' <summary>
''' Every member is Shared. The cached parameter IDs and default-value objects therefore live for
''' the whole process. They are filled from whichever connection first triggers the lookup, and
''' later connections reuse those values.
''' </summary>
Public Class clsCreditorPayment
    ''' <summary>
    ''' Cached ID of the used cheque status. GetSQL_UseAutoCheque fills it on its first call while
    ''' it is still 0. Because it is Public, code outside this class can read it or preset it.
    ''' </summary>
    Public Shared _lUsedChequeStatusID As Long

    ''' <summary>
    ''' Document reference type IDs, one for each kind of source document a creditor transaction can
    ''' point to. The grid query joins each source table only when a transaction's DocumentTypeID
    ''' equals the matching field.
    ''' </summary>
    Private Shared _lCreditorDocTypeID_Invoice As Long
    Private Shared _lCreditorDocTypeID_CreditorPayment As Long
    Private Shared _lCreditorDocTypeID_UnAllocatedPayment As Long
    Private Shared _lCreditorDocTypeID_UnAllocatedAdjustment As Long
    Private Shared _lCreditorDocTypeID_CreditorJournal As Long

    ''' <summary>
    ''' ID of the initial-load document type. It decides when the grid query takes Reference from
    ''' FMS_CreditorInitialLoad.
    ''' </summary>
    Private Shared _lCreditorDocTypeID_InitialLoad As Long

    ''' <summary>
    ''' Transaction record type IDs stamped on the generated ledger rows. Payment rows, and both
    ''' kinds of unallocated row, use _lCreditorTxnTypeID_Payment. Adjustment rows and withholding
    ''' tax rows each get their own type.
    ''' </summary>
    Private Shared _lCreditorTxnTypeID_Payment As Long
    Private Shared _lCreditorTxnTypeID_WithholdingTa As Long
    Private Shared _lCreditorTxnTypeID_Adjustments As Long

    ''' <summary>
    ''' Default-value readers for creditor settings and for creditor invoice settings. Both are
    ''' created on the first CreateCreditCardInvoice call and reused afterwards.
    ''' </summary>
    Private Shared _typDefaultCreditor As clsDefaultValueVar
    Private Shared _typDefaultCreditorInvoice As clsDefaultValueVar

    ''' <summary>
    ''' Sets parameter ids
    ''' </summary>
    ''' <param name="typConnection"></param>
    ''' <remarks></remarks>
    Private Shared Sub SetParamIDs(ByVal typConnection As clsConnectionVars)
        ' Each ID is the Param row in the named group whose NumField1 equals the enum value, so
        ' the enum values must match the configured NumField1 values. Callers test a single field
        ' for 0 (_lCreditorDocTypeID_Invoice or _lCreditorTxnTypeID_Payment) to decide whether to
        ' run this, so all nine IDs are expected to be filled together. If a lookup throws part
        ' way through, the later fields keep their previous values and the error is reported
        ' through Err_Handler.
        Try
            _lCreditorTxnTypeID_Payment = typConnection.prmParameters.GetParamID("CREDITOR_TXN_RECORD_TYPE", SearchParam_Types.NumField1, eCreditorTransactionRecordType.Payment)
            _lCreditorTxnTypeID_WithholdingTa = typConnection.prmParameters.GetParamID("CREDITOR_TXN_RECORD_TYPE", SearchParam_Types.NumField1, eCreditorTransactionRecordType.WithholdingTax)
            _lCreditorTxnTypeID_Adjustments = typConnection.prmParameters.GetParamID("CREDITOR_TXN_RECORD_TYPE", SearchParam_Types.NumField1, eCreditorTransactionRecordType.Adjustments)

            ' Document type IDs. Creditor_Payment is also used as PaymentTypeID on every generated
            ' ledger row. It is also the document type handed to the withholding tax detail
            ' builder.
            _lCreditorDocTypeID_Invoice = typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE", SearchParam_Types.NumField1, eDocumentReferenceType.Creditor_Invoice)
            _lCreditorDocTypeID_CreditorPayment = typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE", SearchParam_Types.NumField1, eDocumentReferenceType.Creditor_Payment)
            _lCreditorDocTypeID_UnAllocatedPayment = typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE", SearchParam_Types.NumField1, eDocumentReferenceType.UnAllocated_Payment)
            _lCreditorDocTypeID_UnAllocatedAdjustment = typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE", SearchParam_Types.NumField1, eDocumentReferenceType.CreditorUnallocatedAdjustment)
            _lCreditorDocTypeID_CreditorJournal = typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE", SearchParam_Types.NumField1, eDocumentReferenceType.Creditor_Journal)
            _lCreditorDocTypeID_InitialLoad = typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE", SearchParam_Types.NumField1, eDocumentReferenceType.Creditor_InitialLoading)

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Gets the next creditor payment number
    ''' </summary>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetCreditorPaymentNo(ByVal typConnection As clsConnectionVars) As String
        ' The result starts as an empty string. If GenerateNumber throws, the error is reported
        ' and the caller receives "" rather than Nothing, so an empty result can be tested.
        GetCreditorPaymentNo = ""
        Try
            ' The number comes from the shared numbering routine keyed by CREDITOR_PAYMENT.
            ' GetPreCreditorPaymentNo uses the separate PRE_CREDITOR_PAYMENT key.
            GetCreditorPaymentNo = clsCommonFunctions.GenerateNumber("CREDITOR_PAYMENT", typConnection)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Same pattern as GetCreditorPaymentNo, but with the PRE_CREDITOR_PAYMENT key. It returns ""
    ''' when the numbering call throws.
    ''' </summary>
    Public Shared Function GetPreCreditorPaymentNo(ByVal typConnection As clsConnectionVars) As String
        GetPreCreditorPaymentNo = ""
        Try
            GetPreCreditorPaymentNo = clsCommonFunctions.GenerateNumber("PRE_CREDITOR_PAYMENT", typConnection)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Gets initialised dataview
    ''' </summary>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetInitialisedDataview(ByVal typConnection As clsConnectionVars) As DataView
        ' Builds an empty table whose column names and types mirror the aliases produced by
        ' GetSQL_LoadCreditorTxnToGrid. A grid bound to it before a creditor is chosen therefore
        ' has the same fields to display and edit as a loaded grid.
        Dim dstData As New DataSet
        Try

            ' A new DataSet has no tables, so this always adds "Table". The Columns block below
            ' assumes that table exists.
            If dstData.Tables("Table") Is Nothing Then
                Call dstData.Tables.Add("Table")
            End If

            With dstData.Tables("Table").Columns
                Call .Add("ID", GetType(Int64))
                Call .Add("LineNo", GetType(String))
                Call .Add("Creditor", GetType(String))
                Call .Add("DocType", GetType(String))
                Call .Add("TransactionDate", GetType(Date))
                Call .Add("RecordDate", GetType(Date))
                Call .Add("Reference", GetType(String))
                Call .Add("PaymentReference", GetType(String))
                Call .Add("OriginalAmount", GetType(Decimal))
                Call .Add("BalanceOutstanding", GetType(Decimal))
                Call .Add("TotalBalanceOutstanding", GetType(Decimal))
                Call .Add("AmountPaid_Allocated", GetType(Decimal))
                Call .Add("Adjustments", GetType(Decimal))
                Call .Add("WithholdingTaxAmount", GetType(Decimal))
                Call .Add("NewBalance", GetType(Decimal))
                ' Select is an Integer flag holding 0 or 1, matching the 0/1 CASE in the grid
                ' query, not a Boolean.
                Call .Add("Select", GetType(Integer))
                Call .Add("CreditorID", GetType(Int64))
                Call .Add("DocRefTypeID", GetType(Int64))
                Call .Add("DocRefID", GetType(Int64))
                Call .Add("OriginalDate", GetType(Date))
                Call .Add("DueDate", GetType(Date))
                Call .Add("ServiceInv", GetType(Integer))
                Call .Add("PaymentApprovedDesc", GetType(String))
                Call .Add("PaymentApprovedBy", GetType(String))
                Call .Add("PaymentWhenApproved", GetType(Date))

            End With

            Call gcmlFunction.SetDefault(dstData, "Table")
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

        ' The view wraps the first table, which is the one created above. If SetDefault throws,
        ' the error is only reported, and the view of the already built table is still returned.
        Return New DataView(dstData.Tables(0))

    End Function

    ''' <summary>
    ''' Composes the SELECT used by LoadCreditorTxnToGrid. It returns one row per unpaid creditor
    ''' document, showing the document's latest balance and any amounts already entered for it on
    ''' payment lCreditorPaymentID. lCurrencyID defaults to 0 and the filter compares it literally,
    ''' so a caller that omits it only sees transactions stored with CurrencyID 0.
    ''' </summary>
    Private Shared Function GetSQL_LoadCreditorTxnToGrid(ByVal lCreditorID As Long, _
                                                         ByVal lCreditorPaymentID As Long, _
                                                         ByVal dteUpToDate As Date, _
                                                         ByVal typConnection As clsConnectionVars, Optional ByVal lCurrencyID As Long = 0) As String
        GetSQL_LoadCreditorTxnToGrid = ""
        Try
            Dim sWhere As String = ""

            ' The join conditions below embed the shared document type IDs, so those IDs must be
            ' resolved first. A 0 invoice type ID is taken to mean SetParamIDs has not run yet.
            If _lCreditorDocTypeID_Invoice = 0 Then
                Call clsCreditorPayment.SetParamIDs(typConnection)
            End If

            sWhere &= " WHERE " & vbNewLine
            ' IsTransactionFullyPaid treats a GLPeriodID_FullyPaid_Allocated above 0 as fully
            ' paid. This filter keeps the opposite set: transactions still open for payment or
            ' allocation.
            sWhere &= " [GLPeriodID_FullyPaid_Allocated] < 1 " & vbNewLine
            sWhere &= " AND " & vbNewLine
            sWhere &= " CRD_TXN.[CreditorID] = " & lCreditorID & vbNewLine
            sWhere &= " AND CRD_TXN.CurrencyID = " & lCurrencyID & vbNewLine

            ' A valid cut-off date is stretched to 23:59:59 of the same day so that records made
            ' at any time on that day pass the <= test. Without this, a date carrying midnight
            ' would drop that day's later records.
            If gcmlFunction.ValidDate(dteUpToDate) Then
                dteUpToDate = New Date(dteUpToDate.Year, dteUpToDate.Month, dteUpToDate.Day, 23, 59, 59)
                sWhere &= " AND " & vbNewLine
                sWhere &= " CRD_TXN.[RecordDate] <= " & typConnection.dbcConnector.Date2SQL(dteUpToDate) & vbNewLine
            End If

            ' One document can have several creditor transactions. This correlated subquery keeps
            ' only one row per DocumentReferenceID and DocumentTypeID: the latest RecordDate, and
            ' among equal dates the highest ID, within the cut-off and still unpaid. Example:
            ' three rows for one invoice with closing balances 1000, 600 and 250, recorded in that
            ' order, yield only the 250 row. BalanceOutstanding is therefore the most recent
            ' closing balance.
            sWhere &= " AND CRD_TXN.ID = ("
            sWhere &= "       SELECT TOP 1 CurTrans.ID "
            sWhere &= "       FROM " & vbNewLine
            sWhere &= "         FMS_CreditorTransaction AS CurTrans" & vbNewLine
            sWhere &= " WHERE "
            sWhere &= "         CurTrans.[CreditorID] = " & lCreditorID & vbNewLine
            sWhere &= "         AND RecordDate <= " & typConnection.dbcConnector.Date2SQL(dteUpToDate)
            sWhere &= "         AND GLPeriodID_FullyPaid_Allocated < 1"
            sWhere &= "         AND CurTrans.DocumentReferenceID = CRD_TXN.DocumentReferenceID "
            sWhere &= "         AND Curtrans.DocumentTypeID = CRD_TXN.DocumentTypeID "
            sWhere &= "       ORDER BY CurTrans.RecordDate DESC,CurTrans.ID DESC"
            sWhere &= ")"


            GetSQL_LoadCreditorTxnToGrid = " SELECT	" & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "     CRD_TXN.[ID] AS [ID] " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "   , CRD_TXN.[CreditorID] AS [CreditorID] " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "   , CRD.[Name] AS [Creditor] " & vbNewLine
            ' LineNo is always an empty string here; none of the joined tables supplies it.
            GetSQL_LoadCreditorTxnToGrid &= "   , '' AS [LineNo]" & vbNewLine

            ' Reference comes from whichever source document matched, checked in this order:
            ' invoice number, payment number (for unallocated payment or adjustment rows), journal
            ' number, initial load reference, otherwise an empty string. Each of those joins also
            ' tests the transaction's DocumentTypeID. A DocumentReferenceID that happens to equal
            ' an ID in another table therefore does not pick up that table's number.
            GetSQL_LoadCreditorTxnToGrid &= " 	, CASE WHEN [INV].ID > 0 THEN " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "       [INV].InvoiceNo " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= " 	  WHEN [CRE_PAY].ID > 0 THEN " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "       [CRE_PAY].PaymentNo " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "     WHEN [Journal].[ID] > 0 THEN " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "       [Journal].[JournalNo] " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "     WHEN [InitialLoad].[ID] > 0 THEN " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "       [InitialLoad].[Reference] " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "     ELSE " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "       '' " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "     END AS [Reference] " & vbNewLine
            ' PRE_CreditorPayment is the line already saved on the payment being edited for this
            ' same document. When no such line exists, for example for a payment ID that has no
            ' lines, the columns that read it fall back to an empty reference, zero amounts and
            ' the unchanged balance.
            GetSQL_LoadCreditorTxnToGrid &= " 	, CASE WHEN [PRE_CreditorPayment].PaymentReference IS NULL THEN " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "       '' " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "     ELSE " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "       [PRE_CreditorPayment].PaymentReference " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "     END AS [PaymentReference] " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "   , CRD_TXN.TransactionDate AS [TransactionDate]" & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "   , CRD_TXN.OriginalDate AS [OriginalDate]" & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "   , CRD_TXN.DueDate AS [DueDate] " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "   , CRD_TXN.RecordDate " & vbNewLine
            ' Uses the description translated for sysInfo.CurrentLanguageID. It falls back to the
            ' base Param description when no translation row exists.
            GetSQL_LoadCreditorTxnToGrid &= " 	, CASE WHEN [DOC_TYP_ML].ID IS NULL THEN " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "       [DOC_TYP].Description " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "     ELSE " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "       [DOC_TYP_ML].Description " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "     END AS [DocType]" & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= " 	, [OriginalAmount]" & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= " 	, CRD_TXN.[ClosingBalanceAmount] AS [BalanceOutstanding]" & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= " 	, CRD_TXN.[OriginalDate] AS [OriginalDate]" & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= " 	, CASE WHEN [PRE_CreditorPayment].ID IS NULL THEN " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "       0.00 " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "     ELSE " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "       [PRE_CreditorPayment].AmountPaid " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "     END AS [AmountPaid_Allocated]" & vbNewLine
            ' NewBalance is the balance left after the amounts this payment already applies.
            ' Example: BalanceOutstanding 1000 with a saved line of AmountPaid 900,
            ' WithholdingTaxAmount 30 and Adjustments 20 gives 1000 - 900 - 30 - 20 = 50. With no
            ' saved line it equals BalanceOutstanding.
            GetSQL_LoadCreditorTxnToGrid &= " 	, CASE WHEN [PRE_CreditorPayment].ID IS NULL THEN " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "       CRD_TXN.[ClosingBalanceAmount] " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "     ELSE " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "       CRD_TXN.[ClosingBalanceAmount] " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "          - [PRE_CreditorPayment].AmountPaid " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "          - [PRE_CreditorPayment].WithholdingTaxAmount " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "          - [PRE_CreditorPayment].Adjustments " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "     END AS [NewBalance]" & vbNewLine
            ' Select is 1 exactly when the payment already has a line for this document, so rows
            ' chosen earlier come back ticked. The 0 and 1 are concatenated into the SQL text as
            ' numbers.
            GetSQL_LoadCreditorTxnToGrid &= " 	, CASE WHEN [PRE_CreditorPayment].ID IS NULL THEN " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "       " & 0 & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "     ELSE " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "       " & 1 & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "     END AS [Select]" & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= " 	, CRD_TXN.DocumentTypeID AS [DocRefTypeID]" & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= " 	, CRD_TXN.DocumentReferenceID AS [DocRefID]" & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= " 	, CASE WHEN [PRE_CreditorPayment].Adjustments IS NULL THEN " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "       0.000 " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "     ELSE " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "       [PRE_CreditorPayment].Adjustments " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "     END AS [Adjustments]" & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= " 	, CASE WHEN [PRE_CreditorPayment].WithholdingTaxAmount IS NULL THEN " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "       0.000 " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "     ELSE " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "       [PRE_CreditorPayment].WithholdingTaxAmount " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "     END AS [WithholdingTaxAmount]" & vbNewLine
            ' ServiceInv is 1 only for invoices whose AdjustNoteFlag equals the AdjustmentNote
            ' record type. Every other invoice, and every non-invoice row, gets 0.
            GetSQL_LoadCreditorTxnToGrid &= "   , CASE WHEN (INV.AdjustNoteFlag	IS NULL) THEN 0 ELSE CASE WHEN INV.AdjustNoteFlag = " & eCreditorInvoiceRecType.AdjustmentNote & " THEN 1 ELSE 0 END END AS ServiceInv " & vbNewLine
            ' Approval text is blank for non-invoice rows. For invoices it is the YESNO parameter
            ' description matching PaymentApprovedFlag, translated when a translation exists.
            ' PaymentApprovedBy and PaymentWhenApproved come straight from the invoice and its
            ' approving user, so they are NULL for other document types.
            GetSQL_LoadCreditorTxnToGrid &= "   , CASE WHEN INV.ID IS NULL THEN " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "         '' " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "   ELSE " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "       ISNULL(P_Approved_ML.Description, P_Approved.Description) " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "   END AS PaymentApprovedDesc " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "   , ApprovedByUser.UserName AS PaymentApprovedBy " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "   , INV.WhenApproved AS PaymentWhenApproved " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= " FROM " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= " 	[FMS_CreditorTransaction] AS [CRD_TXN]" & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= " 	LEFT JOIN [Param]                       AS [DOC_TYP]                ON [CRD_TXN].DocumentTypeID = DOC_TYP.ID" & vbNewLine
            ' Every join is a LEFT JOIN, so a transaction still appears when its type row, source
            ' document or creditor row is missing. The type-specific joins carry the resolved
            ' shared IDs inline as numbers.
            GetSQL_LoadCreditorTxnToGrid &= " 	LEFT JOIN [Param_ML]                    AS [DOC_TYP_ML]             ON ([DOC_TYP].ID = DOC_TYP_ML.ParamID AND [DOC_TYP_ML].LanguageID = " & sysInfo.CurrentLanguageID & " ) " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= " 	LEFT JOIN [FMS_CreditorInvoice]         AS [INV]                    ON ([CRD_TXN].DocumentReferenceID = INV.ID AND CRD_TXN.DocumentTypeID = " & _lCreditorDocTypeID_Invoice & " )" & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= " 	LEFT JOIN [FMS_CreditorPaymentsHeader]  AS [CRH]                    ON ([CRD_TXN].DocumentReferenceID = [CRH].ID  AND CRD_TXN.DocumentTypeID = " & _lCreditorDocTypeID_CreditorPayment & " )" & vbNewLine
            ' The header ID test sits in the join condition, not the WHERE clause. Transactions
            ' with no line on this payment are therefore kept, with NULL line columns, instead of
            ' being dropped.
            GetSQL_LoadCreditorTxnToGrid &= " 	LEFT JOIN [FMS_CreditorPaymentsLines]   AS [PRE_CreditorPayment]    ON ([CRD_TXN].DocumentTypeID = PRE_CreditorPayment.DocRefTypeID AND [CRD_TXN].DocumentReferenceID = [PRE_CreditorPayment].DocRefID AND [PRE_CreditorPayment].CreditorPaymentsHeaderID = " & lCreditorPaymentID & " ) " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= " 	LEFT JOIN [FMS_CreditorPaymentsHeader]  AS [CRE_PAY]                ON ([CRD_TXN].DocumentReferenceID = [CRE_PAY].ID AND (     CRD_TXN.DocumentTypeID = " & _lCreditorDocTypeID_UnAllocatedPayment & " OR CRD_TXN.DocumentTypeID = " & _lCreditorDocTypeID_UnAllocatedAdjustment & ") )" & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= " 	LEFT JOIN [FMS_CreditorJournal]         AS [Journal]                ON ([CRD_TXN].DocumentReferenceID = [Journal].ID AND  CRD_TXN.DocumentTypeID = " & _lCreditorDocTypeID_CreditorJournal & ") " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "   LEFT JOIN [FMS_CreditorInitialLoad]     AS [InitialLoad]            ON ([CRD_TXN].DocumentReferenceID = [InitialLoad].[ID] AND CRD_TXN.DocumentTypeID = " & _lCreditorDocTypeID_InitialLoad & " ) " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= " 	LEFT JOIN [Creditor]                    AS [CRD]                    ON CRD_TXN.CreditorID = CRD.ID " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "   LEFT JOIN Param AS P_Approved ON P_Approved.Param = 'YESNO' AND P_Approved.NumField1 = INV.PaymentApprovedFlag " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "   LEFT JOIN Param_ML AS P_Approved_ML ON P_Approved_ML.ParamID = P_Approved.ID AND P_Approved_ML.LanguageID = " & sysInfo.CurrentLanguageID & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= "   LEFT JOIN [User] AS ApprovedByUser ON ApprovedByUser.ID = INV.ApprovedByID " & vbNewLine
            GetSQL_LoadCreditorTxnToGrid &= sWhere

        Catch excError As Exception
            ' On an exception the method returns a call to the LogCriticalError procedure naming
            ' this method. A caller that executes the result then runs that call instead of a
            ' half-built query.
            GetSQL_LoadCreditorTxnToGrid = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Ticket #27449 - Initial design.
    ''' Loads data to grid.
    ''' </summary>
    ''' <param name="grdGrid"></param>
    ''' <param name="lCreditorID"></param>
    ''' <param name="lCreditorPaymentID"></param>
    ''' <param name="dteUpToDate"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function LoadCreditorTxnToGrid(ByRef grdGrid As ICSGrid.StdGrid, _
                                                 ByVal lCreditorID As Long, _
                                                 ByVal lCreditorPaymentID As Long, _
                                                 ByVal dteUpToDate As Date, _
                                                 ByVal typConnection As clsConnectionVars, Optional ByVal lCurrencyID As Long = 0) As Boolean
        LoadCreditorTxnToGrid = False
        Try
            Dim sSQL As String = ""
            ' A creditor ID below 1 skips the query and binds the empty layout from
            ' GetInitialisedDataview, so the grid keeps its columns but has no rows. The function
            ' returns False only when an exception is caught.
            If lCreditorID < 1 Then
                grdGrid.DataSource = GetInitialisedDataview(typConnection)
            Else
                sSQL = GetSQL_LoadCreditorTxnToGrid(lCreditorID, lCreditorPaymentID, dteUpToDate, typConnection, lCurrencyID)
                grdGrid.DataSource = typConnection.dbcConnector.GetDataView(sSQL)
            End If

            LoadCreditorTxnToGrid = True

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Maps payment line iLineIndex to the ledger row that records the cash paid against that
    ''' line's document. The amount is AmountPaid negated, so paying 900 writes -900. Opening and
    ''' closing balances are copied as given from the line's _OpeningBalance and _ClosingBalance, so
    ''' the caller must have set them consistently. A new object is returned even when an exception
    ''' occurs, in which case it may be only partly filled.
    ''' </summary>
    Public Shared Function GetCreditorPaymentCreditorTransaction(ByVal typCreditorPayment As cls_FMS_CreditorPaymentsHeader, _
                                                                 ByVal iLineIndex As Integer, _
                                                                 ByVal lGLPeriodID As Long, _
                                                                 ByVal typConnection As clsConnectionVars) As cls_CreditorTransaction
        GetCreditorPaymentCreditorTransaction = New cls_CreditorTransaction

        Try
            ' The payment type ID being 0 is taken to mean SetParamIDs has not run. The document
            ' type ID used for PaymentTypeID is filled by the same call.
            If _lCreditorTxnTypeID_Payment = 0 Then
                Call clsCreditorPayment.SetParamIDs(typConnection)
            End If

            With GetCreditorPaymentCreditorTransaction
                .AutoAllocation = DBConnector.YesNoType.Yes
                .ClosingBalanceAmount = typCreditorPayment.Details(iLineIndex)._ClosingBalance
                .CreditorID = typCreditorPayment.CreditorID
                .DocumentReferenceID = typCreditorPayment.Details(iLineIndex).DocRefID
                .DocumentTypeID = typCreditorPayment.Details(iLineIndex).DocRefTypeID

                .DueDate = typCreditorPayment.Details(iLineIndex)._DueDate
                .GLPeriodID = lGLPeriodID
                .CurrencyID = typCreditorPayment.CurrencyID
                .ID = 0
                .Notes = ""
                .OpeningBalanceAmount = typCreditorPayment.Details(iLineIndex)._OpeningBalance
                .OriginalAmount = typCreditorPayment.Details(iLineIndex)._OriginalAmount
                .OriginalDate = typCreditorPayment.Details(iLineIndex)._OriginalDate
                ' PaymentTypeID is the Creditor_Payment document type for every payment-generated
                ' row, whether the row records cash, an adjustment or withholding tax. The
                ' document being paid is carried separately in DocumentTypeID and
                ' DocumentReferenceID.
                .PaymentTypeID = _lCreditorDocTypeID_CreditorPayment
                .RecordDate = typCreditorPayment.PaymentDate
                .TransactionAmount = typCreditorPayment.Details(iLineIndex).AmountPaid * -1
                .TransactionTypeID = _lCreditorTxnTypeID_Payment
                .CurrencyID = typCreditorPayment.CurrencyID
            End With
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds the ledger row for the line's Adjustments. Before calling, the poster sets the line's
    ''' _ClosingBalance to the previous row's closing balance minus the adjustment.
    ''' OpeningBalanceAmount = _ClosingBalance + Adjustments therefore rebuilds the balance before
    ''' it. Example: after a payment row closing at 100 with Adjustments 20, _ClosingBalance becomes
    ''' 80, and this row opens at 100, closes at 80 and carries -20.
    ''' </summary>
    Public Shared Function GetAdjustmentCreditorTransaction(ByVal typCreditorPayment As cls_FMS_CreditorPaymentsHeader, _
                                                                 ByVal iLineIndex As Integer, _
                                                                 ByVal lGLPeriodID As Long, _
                                                                 ByVal typConnection As clsConnectionVars) As cls_CreditorTransaction
        GetAdjustmentCreditorTransaction = New cls_CreditorTransaction

        Try
            If _lCreditorTxnTypeID_Payment = 0 Then
                Call clsCreditorPayment.SetParamIDs(typConnection)
            End If

            With GetAdjustmentCreditorTransaction
                .AutoAllocation = DBConnector.YesNoType.Yes
                .ClosingBalanceAmount = typCreditorPayment.Details(iLineIndex)._ClosingBalance
                .CreditorID = typCreditorPayment.CreditorID
                .DocumentReferenceID = typCreditorPayment.Details(iLineIndex).DocRefID
                .DocumentTypeID = typCreditorPayment.Details(iLineIndex).DocRefTypeID

                .DueDate = typCreditorPayment.Details(iLineIndex)._DueDate
                .GLPeriodID = lGLPeriodID
                .CurrencyID = typCreditorPayment.CurrencyID
                .ID = 0
                .Notes = ""
                .OpeningBalanceAmount = typCreditorPayment.Details(iLineIndex)._ClosingBalance + typCreditorPayment.Details(iLineIndex).Adjustments
                .OriginalAmount = typCreditorPayment.Details(iLineIndex)._OriginalAmount
                .OriginalDate = typCreditorPayment.Details(iLineIndex)._OriginalDate
                .PaymentTypeID = _lCreditorDocTypeID_CreditorPayment
                .RecordDate = typCreditorPayment.PaymentDate
                .TransactionAmount = typCreditorPayment.Details(iLineIndex).Adjustments * -1
                .TransactionTypeID = _lCreditorTxnTypeID_Adjustments
                .CurrencyID = typCreditorPayment.CurrencyID
            End With
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds the ledger row for the line's withholding tax. It is chained after the adjustment row
    ''' when one exists, otherwise after the payment row. Continuing the example: the adjustment row
    ''' closed at 80 and WithholdingTaxAmount is 30, so _ClosingBalance is set to 50, and this row
    ''' opens at 80, closes at 50 and carries -30.
    ''' </summary>
    Public Shared Function GetWithholdingTaxCreditorTransaction(ByVal typCreditorPayment As cls_FMS_CreditorPaymentsHeader, _
                                                                 ByVal iLineIndex As Integer, _
                                                                 ByVal lGLPeriodID As Long, _
                                                                 ByVal typConnection As clsConnectionVars) As cls_CreditorTransaction
        GetWithholdingTaxCreditorTransaction = New cls_CreditorTransaction

        Try
            If _lCreditorTxnTypeID_Payment = 0 Then
                Call clsCreditorPayment.SetParamIDs(typConnection)
            End If

            With GetWithholdingTaxCreditorTransaction
                .AutoAllocation = DBConnector.YesNoType.Yes
                .ClosingBalanceAmount = typCreditorPayment.Details(iLineIndex)._ClosingBalance
                .CreditorID = typCreditorPayment.CreditorID
                .DocumentReferenceID = typCreditorPayment.Details(iLineIndex).DocRefID
                .DocumentTypeID = typCreditorPayment.Details(iLineIndex).DocRefTypeID

                .DueDate = typCreditorPayment.Details(iLineIndex)._DueDate
                .GLPeriodID = lGLPeriodID
                .CurrencyID = typCreditorPayment.CurrencyID
                .ID = 0
                .Notes = ""
                .OpeningBalanceAmount = typCreditorPayment.Details(iLineIndex)._ClosingBalance + typCreditorPayment.Details(iLineIndex).WithholdingTaxAmount
                .OriginalAmount = typCreditorPayment.Details(iLineIndex)._OriginalAmount
                .OriginalDate = typCreditorPayment.Details(iLineIndex)._OriginalDate
                .PaymentTypeID = _lCreditorDocTypeID_CreditorPayment
                .RecordDate = typCreditorPayment.PaymentDate
                .TransactionAmount = typCreditorPayment.Details(iLineIndex).WithholdingTaxAmount * -1
                .TransactionTypeID = _lCreditorTxnTypeID_WithholdingTa
                .CurrencyID = typCreditorPayment.CurrencyID
            End With
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' Builds the ledger row for cash on the payment that is not matched to any document. Unlike
    ''' the line-based builders, it points the transaction at the payment header itself, under the
    ''' unallocated payment document type. It has a zero opening balance, and UnAllocatedCash is
    ''' used, not negated, as the original, transaction and closing amount. It does not call
    ''' SetParamIDs; GetSQL_UpdateCreditorPayment, InsertCreditorPayment and
    ''' GetSQL_InsertCreditorPayment resolve the IDs before reaching it.
    ''' </summary>
    Public Shared Function GetUnallocatedPaymentCreditorTransaction(ByVal typCreditorPayment As cls_FMS_CreditorPaymentsHeader, _
                                                                    ByVal lGLPeriodID As Long, _
                                                                    ByVal typConnection As clsConnectionVars) As cls_CreditorTransaction
        GetUnallocatedPaymentCreditorTransaction = New cls_CreditorTransaction

        Try

            With GetUnallocatedPaymentCreditorTransaction
                .AutoAllocation = DBConnector.YesNoType.Yes
                .CreditorID = typCreditorPayment.CreditorID
                .DocumentReferenceID = typCreditorPayment.ID
                .DocumentTypeID = _lCreditorDocTypeID_UnAllocatedPayment

                .DueDate = typCreditorPayment.PaymentDate
                .GLPeriodID = lGLPeriodID
                .CurrencyID = typCreditorPayment.CurrencyID
                .ID = 0
                .Notes = ""
                .OpeningBalanceAmount = 0
                .OriginalAmount = typCreditorPayment.UnAllocatedCash
                .TransactionAmount = typCreditorPayment.UnAllocatedCash
                .OriginalDate = typCreditorPayment.PaymentDate
                .ClosingBalanceAmount = typCreditorPayment.UnAllocatedCash
                .PaymentReferenceID = typCreditorPayment.ID
                .PaymentTypeID = _lCreditorDocTypeID_CreditorPayment
                .RecordDate = typCreditorPayment.PaymentDate
                .TransactionTypeID = _lCreditorTxnTypeID_Payment
                .CurrencyID = typCreditorPayment.CurrencyID
            End With
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' Same shape as the unallocated payment row, but for UnAllocatedAdjustment and under the
    ''' unallocated adjustment document type. Its TransactionTypeID is still the payment type, not
    ''' the adjustment type.
    ''' </summary>
    Public Shared Function GetUnallocatedAdjustmentCreditorTransaction(ByVal typCreditorPayment As cls_FMS_CreditorPaymentsHeader, _
                                                                    ByVal lGLPeriodID As Long, _
                                                                    ByVal typConnection As clsConnectionVars) As cls_CreditorTransaction
        GetUnallocatedAdjustmentCreditorTransaction = New cls_CreditorTransaction

        Try

            With GetUnallocatedAdjustmentCreditorTransaction
                .AutoAllocation = DBConnector.YesNoType.Yes
                .CreditorID = typCreditorPayment.CreditorID
                .DocumentReferenceID = typCreditorPayment.ID
                .DocumentTypeID = _lCreditorDocTypeID_UnAllocatedAdjustment

                .DueDate = typCreditorPayment.PaymentDate
                .GLPeriodID = lGLPeriodID
                .CurrencyID = typCreditorPayment.CurrencyID
                .ID = 0
                .Notes = ""
                .OpeningBalanceAmount = 0
                .OriginalAmount = typCreditorPayment.UnAllocatedAdjustment
                .TransactionAmount = typCreditorPayment.UnAllocatedAdjustment
                .OriginalDate = typCreditorPayment.PaymentDate
                .ClosingBalanceAmount = typCreditorPayment.UnAllocatedAdjustment
                .PaymentReferenceID = typCreditorPayment.ID
                .PaymentTypeID = _lCreditorDocTypeID_CreditorPayment
                .RecordDate = typCreditorPayment.PaymentDate
                .TransactionTypeID = _lCreditorTxnTypeID_Payment
                .CurrencyID = typCreditorPayment.CurrencyID
            End With
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Emits the SQL that posts one line-based ledger row, in this order: insert the row, apply the
    ''' forward-transaction update, refresh the document's fully-paid period, then add the row's
    ''' TransactionAmount to the creditor's current balance. An empty result means failure and makes
    ''' every calling loop abandon its whole script.
    ''' </summary>
    Private Shared Function GetSQL_CreditorPaymentCreditorTxn_CreditorCurrentBalance(ByRef typCreditorTxn As cls_CreditorTransaction, _
                                                                                     ByVal typCreditorPayment As cls_FMS_CreditorPaymentsHeader, _
                                                                                     ByVal lGLPeriod_FullyPaid_Allocated As Long, _
                                                                                     ByVal bDeclareVariables As Boolean, _
                                                                                     ByVal typConnection As clsConnectionVars, Optional ByVal sSQL_CreditorPaymentID As String = "") As String
        GetSQL_CreditorPaymentCreditorTxn_CreditorCurrentBalance = ""

        Try
            Dim sSQL As String = ""

            ' Stamps the payment header ID on the row before the insert SQL is generated.
            ' typCreditorTxn is ByRef, so the caller sees this change.
            typCreditorTxn.PaymentReferenceID = typCreditorPayment.ID

            ' When an SQL expression for the header ID is supplied, as in the insert scripts where
            ' the header has no numeric ID yet, the insert uses that expression instead of the ID
            ' just stamped.
            If sSQL_CreditorPaymentID <> "" Then
                GetSQL_CreditorPaymentCreditorTxn_CreditorCurrentBalance &= clsCreditorTransaction.GetSQL_Insert_CreditorTransaction(typCreditorTxn, typConnection, sSQL_CreditorPaymentID)
            Else
                GetSQL_CreditorPaymentCreditorTxn_CreditorCurrentBalance &= clsCreditorTransaction.GetSQL_Insert_CreditorTransaction(typCreditorTxn, typConnection)
            End If

            sSQL = clsCreditorTransaction.GetSQL_UpdateForwardTransactions(typCreditorTxn, typConnection)

            ' The forward-transaction builder signals failure with the text -1. That signal is
            ' turned into the empty-string failure marker, and the insert SQL already built is
            ' discarded.
            If sSQL = "-1" Then
                GetSQL_CreditorPaymentCreditorTxn_CreditorCurrentBalance = ""
                Exit Function
            Else
                GetSQL_CreditorPaymentCreditorTxn_CreditorCurrentBalance &= sSQL

            End If

            ' bDeclareVariables is forwarded only to this call. The posting loops pass True for
            ' the first block of a script and False for every later block.
            GetSQL_CreditorPaymentCreditorTxn_CreditorCurrentBalance &= clsCreditorTransaction.GetSQL_UpdateCreditorTxn_GLPeriodID_FullyPaid(typCreditorTxn.DocumentTypeID, typCreditorTxn.DocumentReferenceID, bDeclareVariables, typConnection)
            GetSQL_CreditorPaymentCreditorTxn_CreditorCurrentBalance &= clsCreditor.GetSQL_Update_CreditorCurrentBalance(typCreditorTxn.CreditorID, typCreditorTxn.TransactionAmount, typConnection)

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Creates creditor transactions for the unallocated amount.
    ''' </summary>
    ''' <param name="typCreditorTxn">Creditor transaction to create</param>
    ''' <param name="typConnection">Database connection</param>
    ''' <param name="sSQL_PaymentRefID">SQL that points to the payment ID.</param>
    ''' <param name="sSQL_DocRefID">SQL that points to the Document reference ID.</param>
    Private Shared Function GetSQL_UnAllocatedTransaction(ByVal typCreditorTxn As cls_CreditorTransaction, _
                                                          ByVal typConnection As clsConnectionVars, Optional ByVal sSQL_PaymentRefID As String = "", Optional ByVal sSQL_DocRefID As String = "") As String
        GetSQL_UnAllocatedTransaction = ""

        Try

            GetSQL_UnAllocatedTransaction &= clsCreditorTransaction.GetSQL_Insert_CreditorTransaction(typCreditorTxn, typConnection, sSQL_PaymentRefID, sSQL_DocRefID)
            ' Only two steps are emitted here: the insert and the creditor balance update. There
            ' is no forward-transaction or fully-paid step as in
            ' GetSQL_CreditorPaymentCreditorTxn_CreditorCurrentBalance. The optional expressions
            ' let the insert scripts point both the payment reference and the document reference
            ' at a header ID that is not known yet.
            GetSQL_UnAllocatedTransaction &= clsCreditor.GetSQL_Update_CreditorCurrentBalance(typCreditorTxn.CreditorID, typCreditorTxn.TransactionAmount, typConnection)

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Produces the full script for saving an existing payment. It updates the header, deletes all
    ''' its lines and re-inserts them from Details. When bIsCommit is True it also posts ledger
    ''' rows, unallocated amounts and withholding tax details. The withholding tax form, withholding
    ''' tax and adjustment records are saved whether or not the payment is committed. Details must
    ''' be an array, because the loop reads its Length. A failed ledger posting empties the whole
    ''' result.
    ''' </summary>
    Public Shared Function GetSQL_UpdateCreditorPayment(ByVal typCreditorPayment As cls_FMS_CreditorPaymentsHeader, _
                                                        ByVal bIsCommit As Boolean, _
                                                        ByVal lGLPeriodID As Long, _
                                                        ByVal typConnection As clsConnectionVars) As String
        GetSQL_UpdateCreditorPayment = ""

        Try
            Dim typCreditorTxn As cls_CreditorTransaction
            Dim iIndex As Integer
            Dim sSQL As String = ""
            Dim typWTaxDetail() As cls_ThaiTax_Detail
            Dim iIndex2 As Integer
            Dim bDeclareVariables As Boolean = True

            If _lCreditorTxnTypeID_Payment = 0 Then
                Call clsCreditorPayment.SetParamIDs(typConnection)
            End If

            ' Committing stamps the GL period on the header object before its update SQL is built,
            ' so the period is written together with the header. The header builder receives Not
            ' bIsCommit as its flag.
            If bIsCommit = True Then
                typCreditorPayment.GLPeriodID = lGLPeriodID
            End If

            GetSQL_UpdateCreditorPayment &= clsCreditorPaymentsHeader.GetSQL_Update_FMS_CreditorPaymentsHeader(typCreditorPayment, Not bIsCommit, typConnection) & vbNewLine & vbNewLine
            ' Lines are replaced wholesale, not compared: every line of the header is deleted and
            ' each entry of Details is inserted again. A line missing from Details is therefore
            ' gone after the save.
            GetSQL_UpdateCreditorPayment &= clsCreditorPaymentsLines.GetSQL_Delete_FMS_CreditorPaymentsLines(typCreditorPayment.ID, typConnection) & vbNewLine & vbNewLine

            For iIndex = 0 To typCreditorPayment.Details.Length - 1
                ' Each line is pointed at this header before its insert SQL is built, whatever
                ' header ID the line held before.
                typCreditorPayment.Details(iIndex).CreditorPaymentsHeaderID = typCreditorPayment.ID

                GetSQL_UpdateCreditorPayment &= clsCreditorPaymentsLines.GetSQL_Insert_FMS_CreditorPaymentsLines(typCreditorPayment.Details(iIndex), typConnection) & vbNewLine & vbNewLine

                ' For each line the ledger rows are posted in a fixed order: payment, then
                ' adjustment, then withholding tax. Each later row's balances are derived from the
                ' row built just before it.
                If bIsCommit = True Then
                    typCreditorTxn = GetCreditorPaymentCreditorTransaction(typCreditorPayment, iIndex, lGLPeriodID, typConnection)

                    sSQL = GetSQL_CreditorPaymentCreditorTxn_CreditorCurrentBalance(typCreditorTxn, typCreditorPayment, lGLPeriodID, bDeclareVariables, typConnection)

                    If sSQL = "" Then
                        GetSQL_UpdateCreditorPayment = ""
                        Exit Function
                    Else
                        GetSQL_UpdateCreditorPayment &= sSQL
                        ' Once the first block has been appended, every later block in this script
                        ' gets False.
                        bDeclareVariables = False

                        'Update Adjustments if any
                        If typCreditorPayment.Details(iIndex).Adjustments <> 0 Then
                            ' Sets the line's balances from the payment row just built.
                            ' GetAdjustmentCreditorTransaction then opens at the payment row's
                            ' closing balance and closes that amount lower by the adjustment.
                            With typCreditorPayment.Details(iIndex)
                                ._OpeningBalance = typCreditorTxn.OpeningBalanceAmount
                                ._ClosingBalance = typCreditorTxn.ClosingBalanceAmount - .Adjustments
                            End With

                            typCreditorTxn = GetAdjustmentCreditorTransaction(typCreditorPayment, iIndex, lGLPeriodID, typConnection)

                            sSQL = GetSQL_CreditorPaymentCreditorTxn_CreditorCurrentBalance(typCreditorTxn, typCreditorPayment, lGLPeriodID, bDeclareVariables, typConnection)

                            If sSQL = "" Then
                                GetSQL_UpdateCreditorPayment = ""
                                Exit Function
                            Else
                                GetSQL_UpdateCreditorPayment &= sSQL
                                bDeclareVariables = False
                            End If

                        End If

                        'Update Withholding tax amount if any
                        If typCreditorPayment.Details(iIndex).WithholdingTaxAmount <> 0 Then
                            ' typCreditorTxn is the adjustment row when one was posted, otherwise
                            ' the payment row. Withholding tax therefore always chains from the
                            ' most recent row for this line.
                            With typCreditorPayment.Details(iIndex)
                                ._OpeningBalance = typCreditorTxn.OpeningBalanceAmount
                                ._ClosingBalance = typCreditorTxn.ClosingBalanceAmount - .WithholdingTaxAmount
                            End With

                            typCreditorTxn = GetWithholdingTaxCreditorTransaction(typCreditorPayment, iIndex, lGLPeriodID, typConnection)

                            sSQL = GetSQL_CreditorPaymentCreditorTxn_CreditorCurrentBalance(typCreditorTxn, typCreditorPayment, lGLPeriodID, bDeclareVariables, typConnection)

                            If sSQL = "" Then
                                GetSQL_UpdateCreditorPayment = ""
                                Exit Function
                            Else
                                GetSQL_UpdateCreditorPayment &= sSQL
                                bDeclareVariables = False
                            End If

                        End If

                    End If

                End If

            Next

            ' Unallocated rows and tax details are posted once per payment, after all the lines,
            ' and only on commit.
            If bIsCommit = True Then

                'Unallocated amount
                If typCreditorPayment.UnAllocatedCash <> 0 Then
                    typCreditorTxn = GetUnallocatedPaymentCreditorTransaction(typCreditorPayment, lGLPeriodID, typConnection)
                    GetSQL_UpdateCreditorPayment &= GetSQL_UnAllocatedTransaction(typCreditorTxn, typConnection)
                End If

                If typCreditorPayment.UnAllocatedAdjustment <> 0 Then
                    typCreditorTxn = GetUnallocatedAdjustmentCreditorTransaction(typCreditorPayment, lGLPeriodID, typConnection)
                    GetSQL_UpdateCreditorPayment &= GetSQL_UnAllocatedTransaction(typCreditorTxn, typConnection)
                End If


                '#19994 - Save Tax Detail
                If typCreditorPayment._IsWithholdingTax = DBConnector.YesNoType.Yes Then

                    sSQL = ""

                    typWTaxDetail = clsThaiTax_Detail.GetWTaxDetailFromCreditorPayment(_lCreditorDocTypeID_CreditorPayment, typCreditorPayment, lGLPeriodID, typConnection)
                    For iIndex2 = 0 To typWTaxDetail.Length - 1
                        sSQL &= clsThaiTax_Detail.GetSQL_Insert_ThaiTax_Detail(typWTaxDetail(iIndex2), typConnection) & vbNewLine
                    Next

                    GetSQL_UpdateCreditorPayment &= sSQL
                End If
            End If

            ' Withholding tax form handling compares the current flag with the previous one. It
            ' updates the form when the flag was set and still is, inserts one when the flag is
            ' newly set, deletes it when the flag is cleared, and does nothing when the flag was
            ' never set.
            With typCreditorPayment
                'Update Withholding Tax Form Number
                If ._IsWithholdingTax = DBConnector.YesNoType.Yes Then
                    If ._WasWithholdingTax = DBConnector.YesNoType.Yes Then
                        GetSQL_UpdateCreditorPayment &= clsWithholdingTaxForm.GetSQL_Update_FMS_WithholdingTaxForm(.WithholdingTaxForm, typConnection)
                    Else
                        GetSQL_UpdateCreditorPayment &= clsWithholdingTaxForm.GetSQL_Insert_FMS_WithholdingTaxForm(.WithholdingTaxForm, typConnection)
                    End If

                Else
                    If ._WasWithholdingTax = DBConnector.YesNoType.Yes Then
                        GetSQL_UpdateCreditorPayment &= clsWithholdingTaxForm.GetSQL_DeleteWithholdingTaxForm(.ID, eWTReferenceType.Creditor_Payment, typConnection)
                    End If

                End If

                'Withholding Tax
                GetSQL_UpdateCreditorPayment &= clsWithholdingTax.GetSQL_SaveWithholdingTax(._IsWithholdingTax = DBConnector.YesNoType.Yes, .ID, eWTReferenceType.Creditor_Payment, .WithholdingTax, typConnection)

                ' Withholding tax and adjustments are saved even for uncommitted payments. The
                ' withholding tax save receives the current flag as a Boolean together with the
                ' header ID.
                GetSQL_UpdateCreditorPayment &= clsPaymentAdjustments.GetSQL_SaveAdjustments(.ID, ePaymentAdjustmentRefType.Creditor_Payment, .Adjustments, typConnection)
            End With

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
            ' The catch clears the result, so a caller never receives a partial script from this
            ' method after an exception.
            GetSQL_UpdateCreditorPayment = ""
        End Try

    End Function

    Public Shared Function InsertCreditorPayment(ByVal typCreditorPayment As cls_FMS_CreditorPaymentsHeader, _
                                                 ByVal bIsCommit As Boolean, _
                                                 ByVal lGLPeriodID As Long, _
                                                 ByVal typConnection As clsConnectionVars, Optional ByVal bDoNotGenerateNumber As Boolean = False) As Long
        InsertCreditorPayment = -1

        Try
            Dim sSQL As String = ""
            Dim sVarName As String

            If _lCreditorTxnTypeID_Payment = 0 Then
                Call clsCreditorPayment.SetParamIDs(typConnection)
            End If

            If bIsCommit = True Then
                typCreditorPayment.GLPeriodID = lGLPeriodID
            End If

            sSQL &= clsCreditorPaymentsHeader.GetSQL_Insert_FMS_CreditorPaymentsHeader(typCreditorPayment, Not bIsCommit, bDoNotGenerateNumber, typConnection) & vbNewLine & vbNewLine

            ' Identity is read after the header insert. A value of 0 or less ends the method and
            ' is returned unchanged, so callers can see 0 as well as -1 on failure.
            If typConnection.dbcConnector.ExecTransaction(sSQL) = False Then
                Exit Function
            Else
                InsertCreditorPayment = typConnection.dbcConnector.Identity

                If InsertCreditorPayment <= 0 Then
                    Exit Function
                End If
            End If

            sVarName = " @CreditorPaymentHeaderID "

            ' The line script declares the same variable name as the single-script path but sets
            ' it to the known ID as a literal. GetSQL_InsertCreditorPaymentDetails therefore works
            ' unchanged for both paths.
            sSQL = " DECLARE " & sVarName & " AS BIGINT " & vbNewLine & vbNewLine
            sSQL &= " SET " & sVarName & " = " & InsertCreditorPayment & vbNewLine & vbNewLine

            Dim sDetailsSQL As String = GetSQL_InsertCreditorPaymentDetails(typCreditorPayment, bIsCommit, lGLPeriodID, sVarName, typConnection)

            ' An empty details script means a posting step failed. It is reported as -1 and the
            ' second transaction is not run.
            If sDetailsSQL = "" Then
                InsertCreditorPayment = -1
                Exit Function
            End If

            sSQL &= sDetailsSQL

            If typConnection.dbcConnector.ExecTransaction(sSQL) = False Then
                InsertCreditorPayment = -1
            End If

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
            InsertCreditorPayment = -1
        End Try

    End Function

    ''' <summary>
    ''' Gets the insert sql statement for creditor payment header and the lines
    ''' </summary>
    ''' <param name="typCreditorPayment"></param>
    ''' <param name="bIsCommit"></param>
    ''' <param name="lGLPeriodID"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_InsertCreditorPayment(ByVal typCreditorPayment As cls_FMS_CreditorPaymentsHeader, _
                                                        ByVal bIsCommit As Boolean, _
                                                        ByVal lGLPeriodID As Long, _
                                                        ByVal typConnection As clsConnectionVars, _
                                                        Optional ByVal bDoNotGenerateNumber As Boolean = False) As String
        ' Single-script alternative to InsertCreditorPayment. The header insert and all the detail
        ' SQL go into one string for the caller to run, and the new header ID is captured into
        ' @CreditorPaymentHeaderID right after the header insert. Nothing is executed here.
        GetSQL_InsertCreditorPayment = ""

        Try
            Dim sSQL As String = ""
            Dim sVarName As String

            If _lCreditorTxnTypeID_Payment = 0 Then
                Call clsCreditorPayment.SetParamIDs(typConnection)
            End If

            If bIsCommit = True Then
                typCreditorPayment.GLPeriodID = lGLPeriodID
            End If

            '---Declare variables
            sVarName = " @CreditorPaymentHeaderID "

            GetSQL_InsertCreditorPayment = " DECLARE " & sVarName & " AS BIGINT " & vbNewLine & vbNewLine

            '---Insert into FMS_CreditorPaymentHeaders table
            GetSQL_InsertCreditorPayment &= clsCreditorPaymentsHeader.GetSQL_Insert_FMS_CreditorPaymentsHeader(typCreditorPayment, Not bIsCommit, bDoNotGenerateNumber, typConnection) & vbNewLine & vbNewLine
            ' @@IDENTITY is read immediately after the header insert, before any line insert
            ' produces an identity of its own, so the variable holds the header ID.
            GetSQL_InsertCreditorPayment &= " SET " & sVarName & " = @@IDENTITY " & vbNewLine & vbNewLine

            GetSQL_InsertCreditorPayment &= GetSQL_InsertCreditorPaymentDetails(typCreditorPayment, bIsCommit, lGLPeriodID, sVarName, typConnection)

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
            GetSQL_InsertCreditorPayment = ""
        End Try
    End Function

    ''' <summary>
    ''' Gets the insert sql statement for creditor payment lines
    ''' </summary>
    ''' <param name="typCreditorPayment">Creditor Payment object</param>
    ''' <param name="bIsCommit">True if commiting, false if only inserting header</param>
    ''' <param name="lGLPeriodID">GL Period ID</param>
    ''' <param name="sSQL_CreditorPaymentID">SQL that will return the creditor payment id.</param>
    ''' <param name="typConnection">Database connection</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_InsertCreditorPaymentDetails(ByVal typCreditorPayment As cls_FMS_CreditorPaymentsHeader, _
                                                               ByVal bIsCommit As Boolean, _
                                                               ByVal lGLPeriodID As Long, _
                                                               ByVal sSQL_CreditorPaymentID As String, _
                                                               ByVal typConnection As clsConnectionVars) As String
        ' Emits the line inserts and, on commit, the ledger postings for each line. Wherever the
        ' header ID is needed it uses sSQL_CreditorPaymentID, an SQL expression such as
        ' @CreditorPaymentHeaderID, because the header may not have a numeric ID yet. Postings
        ' follow the same payment, adjustment and withholding tax chain as
        ' GetSQL_UpdateCreditorPayment, and an empty result signals failure.
        GetSQL_InsertCreditorPaymentDetails = ""

        Try
            Dim typCreditorTxn As cls_CreditorTransaction
            Dim iIndex As Integer
            Dim sSQL As String = ""
            Dim typWTaxDetail() As cls_ThaiTax_Detail
            Dim iIndex2 As Integer

            '#19957 Change Logic Insert Creditor payment
            Dim bDeclareVariables As Boolean

            '---Referring to the variable created in the header insert statement above 
            GetSQL_InsertCreditorPaymentDetails = ""
            bDeclareVariables = True

            ' Details must be an array; an empty array produces no lines and no line-based
            ' postings, leaving only the unallocated, tax and adjustment parts.
            For iIndex = 0 To typCreditorPayment.Details.Length - 1
                GetSQL_InsertCreditorPaymentDetails &= clsCreditorPaymentsLines.GetSQL_Insert_FMS_CreditorPaymentsLines(typCreditorPayment.Details(iIndex), typConnection, sSQL_CreditorPaymentID) & vbNewLine & vbNewLine

                If bIsCommit = True Then
                    typCreditorTxn = GetCreditorPaymentCreditorTransaction(typCreditorPayment, iIndex, lGLPeriodID, typConnection)

                    sSQL = GetSQL_CreditorPaymentCreditorTxn_CreditorCurrentBalance(typCreditorTxn, typCreditorPayment, lGLPeriodID, bDeclareVariables, typConnection, sSQL_CreditorPaymentID)

                    If sSQL = "" Then
                        GetSQL_InsertCreditorPaymentDetails = ""
                        Exit Function
                    Else
                        GetSQL_InsertCreditorPaymentDetails &= sSQL
                    End If
                    bDeclareVariables = False
                    'Update Adjustments if any
                    If typCreditorPayment.Details(iIndex).Adjustments <> 0 Then
                        With typCreditorPayment.Details(iIndex)
                            ._OpeningBalance = typCreditorTxn.OpeningBalanceAmount
                            ._ClosingBalance = typCreditorTxn.ClosingBalanceAmount - .Adjustments
                        End With

                        typCreditorTxn = GetAdjustmentCreditorTransaction(typCreditorPayment, iIndex, lGLPeriodID, typConnection)

                        sSQL = GetSQL_CreditorPaymentCreditorTxn_CreditorCurrentBalance(typCreditorTxn, typCreditorPayment, lGLPeriodID, bDeclareVariables, typConnection, sSQL_CreditorPaymentID)

                        If sSQL = "" Then
                            GetSQL_InsertCreditorPaymentDetails = ""
                            Exit Function
                        Else
                            GetSQL_InsertCreditorPaymentDetails &= sSQL
                        End If
                        bDeclareVariables = False
                    End If

                    'Update Withholding tax amount if any
                    If typCreditorPayment.Details(iIndex).WithholdingTaxAmount <> 0 Then
                        With typCreditorPayment.Details(iIndex)
                            ._OpeningBalance = typCreditorTxn.OpeningBalanceAmount
                            ._ClosingBalance = typCreditorTxn.ClosingBalanceAmount - .WithholdingTaxAmount
                        End With

                        typCreditorTxn = GetWithholdingTaxCreditorTransaction(typCreditorPayment, iIndex, lGLPeriodID, typConnection)

                        sSQL = GetSQL_CreditorPaymentCreditorTxn_CreditorCurrentBalance(typCreditorTxn, typCreditorPayment, lGLPeriodID, bDeclareVariables, typConnection, sSQL_CreditorPaymentID)

                        If sSQL = "" Then
                            GetSQL_InsertCreditorPaymentDetails = ""
                            Exit Function
                        Else
                            GetSQL_InsertCreditorPaymentDetails &= sSQL
                        End If
                        bDeclareVariables = False
                    End If
                End If

            Next

            If bIsCommit = True Then

                'Unallocated amount
                If typCreditorPayment.UnAllocatedCash <> 0 Then
                    typCreditorTxn = GetUnallocatedPaymentCreditorTransaction(typCreditorPayment, lGLPeriodID, typConnection)
                    ' Both the payment reference and the document reference of the unallocated row
                    ' take the header ID expression, because the row's document is the payment
                    ' header itself.
                    GetSQL_InsertCreditorPaymentDetails &= GetSQL_UnAllocatedTransaction(typCreditorTxn, typConnection, sSQL_CreditorPaymentID, sSQL_CreditorPaymentID)
                End If

                If typCreditorPayment.UnAllocatedAdjustment <> 0 Then
                    typCreditorTxn = GetUnallocatedAdjustmentCreditorTransaction(typCreditorPayment, lGLPeriodID, typConnection)
                    GetSQL_InsertCreditorPaymentDetails &= GetSQL_UnAllocatedTransaction(typCreditorTxn, typConnection, sSQL_CreditorPaymentID, sSQL_CreditorPaymentID)
                End If

                '#19994 - Save Tax Detail
                If typCreditorPayment._IsWithholdingTax = DBConnector.YesNoType.Yes Then

                    sSQL = ""

                    typWTaxDetail = clsThaiTax_Detail.GetWTaxDetailFromCreditorPayment(_lCreditorDocTypeID_CreditorPayment, typCreditorPayment, lGLPeriodID, typConnection)
                    For iIndex2 = 0 To typWTaxDetail.Length - 1
                        sSQL &= clsThaiTax_Detail.GetSQL_Insert_ThaiTax_Detail(typWTaxDetail(iIndex2), typConnection, sSQL_CreditorPaymentID) & vbNewLine
                    Next

                    GetSQL_InsertCreditorPaymentDetails &= sSQL
                End If
            End If

            ' A new payment has no earlier withholding tax form, so only an insert is needed when
            ' the flag is set. The header ID expression is passed alongside the numeric .ID to the
            ' form, withholding tax and adjustment builders.
            With typCreditorPayment
                'Update Withholding Tax Form Number
                If ._IsWithholdingTax = DBConnector.YesNoType.Yes Then
                    GetSQL_InsertCreditorPaymentDetails &= clsWithholdingTaxForm.GetSQL_Insert_FMS_WithholdingTaxForm(.WithholdingTaxForm, typConnection, sSQL_CreditorPaymentID)
                End If

                'Withholding Tax
                GetSQL_InsertCreditorPaymentDetails &= clsWithholdingTax.GetSQL_SaveWithholdingTax(._IsWithholdingTax = DBConnector.YesNoType.Yes, .ID, eWTReferenceType.Creditor_Payment, typCreditorPayment.WithholdingTax, typConnection, sSQL_CreditorPaymentID)

                GetSQL_InsertCreditorPaymentDetails &= clsPaymentAdjustments.GetSQL_SaveAdjustments(.ID, ePaymentAdjustmentRefType.Creditor_Payment, .Adjustments, typConnection, sSQL_CreditorPaymentID)
            End With

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
            GetSQL_InsertCreditorPaymentDetails = ""
        End Try
    End Function

    ''' <summary>
    ''' Gets the insert sql for the create creditor payment header only
    ''' </summary>
    ''' <param name="typCreditorPayment"></param>
    ''' <param name="bIsCommit"></param>
    ''' <param name="lGLPeriodID"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_InsertCreditorPaymentHeader(ByVal typCreditorPayment As cls_FMS_CreditorPaymentsHeader, _
                                                              ByVal bIsCommit As Boolean, _
                                                              ByVal lGLPeriodID As Long, _
                                                              ByVal typConnection As clsConnectionVars, _
                                                              Optional ByVal bDoNotGenerateNumber As Boolean = False) As String
        ' Returns only the header part of the insert script: declare @CreditorPaymentHeaderID,
        ' insert the header, then set the variable from @@IDENTITY. Statements the caller appends
        ' in the same batch can refer to the variable.
        GetSQL_InsertCreditorPaymentHeader = ""
        Try
            Dim sSQL As String = ""
            Dim sVarName As String

            If _lCreditorTxnTypeID_Payment = 0 Then
                Call clsCreditorPayment.SetParamIDs(typConnection)
            End If

            If bIsCommit = True Then
                typCreditorPayment.GLPeriodID = lGLPeriodID
            End If

            '---Declare variables
            sVarName = " @CreditorPaymentHeaderID "

            GetSQL_InsertCreditorPaymentHeader = " DECLARE " & sVarName & " AS BIGINT " & vbNewLine & vbNewLine

            '---Insert into FMS_CreditorPaymentHeaders table
            GetSQL_InsertCreditorPaymentHeader &= clsCreditorPaymentsHeader.GetSQL_Insert_FMS_CreditorPaymentsHeader(typCreditorPayment, Not bIsCommit, bDoNotGenerateNumber, typConnection) & vbNewLine & vbNewLine
            GetSQL_InsertCreditorPaymentHeader &= " SET " & sVarName & " = @@IDENTITY " & vbNewLine & vbNewLine


        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
            GetSQL_InsertCreditorPaymentHeader = ""
        End Try
    End Function

    Public Shared Function GetSQL_InsertCreditorPaymentLine(ByVal typCreditorPayment As cls_FMS_CreditorPaymentsHeader, _
                                                            ByVal bIsCommit As Boolean, _
                                                            ByVal lGLPeriodID As Long, _
                                                            ByVal typConnection As clsConnectionVars, _
                                                            Optional ByVal bDoNotGenerateNumber As Boolean = False) As String
        GetSQL_InsertCreditorPaymentLine = ""

        Try
            Dim typCreditorTxn As cls_CreditorTransaction
            Dim iIndex As Integer
            Dim sSQL As String = ""
            Dim typWTaxDetail() As cls_ThaiTax_Detail
            Dim iIndex2 As Integer

            '#19957 Change Logic Insert Creditor payment
            Dim bDeclareVariables As Boolean

            '---Referring to the variable created in the header insert statement above 
            GetSQL_InsertCreditorPaymentLine = ""
            bDeclareVariables = True

            Dim sSQL_CreditorPaymentID As String = " @CreditorPaymentHeaderID "

            ' This script declares the variable itself, so it cannot share a batch with the output
            ' of GetSQL_InsertCreditorPaymentHeader, which declares the same name. T-SQL rejects a
            ' second DECLARE of one variable within a batch.
            GetSQL_InsertCreditorPaymentLine = " DECLARE " & sSQL_CreditorPaymentID & " AS BIGINT " & vbNewLine & vbNewLine
            GetSQL_InsertCreditorPaymentLine &= " SET " & sSQL_CreditorPaymentID & " = " & typCreditorPayment.ID & vbNewLine & vbNewLine

            For iIndex = 0 To typCreditorPayment.Details.Length - 1
                GetSQL_InsertCreditorPaymentLine &= clsCreditorPaymentsLines.GetSQL_Insert_FMS_CreditorPaymentsLines(typCreditorPayment.Details(iIndex), typConnection, sSQL_CreditorPaymentID) & vbNewLine & vbNewLine

                If bIsCommit = True Then
                    typCreditorTxn = GetCreditorPaymentCreditorTransaction(typCreditorPayment, iIndex, lGLPeriodID, typConnection)

                    sSQL = GetSQL_CreditorPaymentCreditorTxn_CreditorCurrentBalance(typCreditorTxn, typCreditorPayment, lGLPeriodID, bDeclareVariables, typConnection, sSQL_CreditorPaymentID)

                    If sSQL = "" Then
                        GetSQL_InsertCreditorPaymentLine = ""
                        Exit Function
                    Else
                        GetSQL_InsertCreditorPaymentLine &= sSQL
                    End If
                    bDeclareVariables = False
                    'Update Adjustments if any
                    If typCreditorPayment.Details(iIndex).Adjustments <> 0 Then
                        With typCreditorPayment.Details(iIndex)
                            ' Here the line's _OpeningBalance is set to the previous row's closing
                            ' balance. GetAdjustmentCreditorTransaction derives its opening
                            ' balance from _ClosingBalance + Adjustments instead, so the posted
                            ' row matches what the other builders produce.
                            ._OpeningBalance = typCreditorTxn.ClosingBalanceAmount
                            ._ClosingBalance = typCreditorTxn.ClosingBalanceAmount - .Adjustments
                        End With

                        typCreditorTxn = GetAdjustmentCreditorTransaction(typCreditorPayment, iIndex, lGLPeriodID, typConnection)

                        sSQL = GetSQL_CreditorPaymentCreditorTxn_CreditorCurrentBalance(typCreditorTxn, typCreditorPayment, lGLPeriodID, bDeclareVariables, typConnection, sSQL_CreditorPaymentID)

                        If sSQL = "" Then
                            GetSQL_InsertCreditorPaymentLine = ""
                            Exit Function
                        Else
                            GetSQL_InsertCreditorPaymentLine &= sSQL
                        End If
                        bDeclareVariables = False
                    End If

                    'Update Withholding tax amount if any
                    If typCreditorPayment.Details(iIndex).WithholdingTaxAmount <> 0 Then
                        With typCreditorPayment.Details(iIndex)
                            ._OpeningBalance = typCreditorTxn.ClosingBalanceAmount
                            ._ClosingBalance = typCreditorTxn.ClosingBalanceAmount - .WithholdingTaxAmount
                        End With

                        typCreditorTxn = GetWithholdingTaxCreditorTransaction(typCreditorPayment, iIndex, lGLPeriodID, typConnection)

                        sSQL = GetSQL_CreditorPaymentCreditorTxn_CreditorCurrentBalance(typCreditorTxn, typCreditorPayment, lGLPeriodID, bDeclareVariables, typConnection, sSQL_CreditorPaymentID)

                        If sSQL = "" Then
                            GetSQL_InsertCreditorPaymentLine = ""
                            Exit Function
                        Else
                            GetSQL_InsertCreditorPaymentLine &= sSQL
                        End If
                        bDeclareVariables = False
                    End If
                End If

            Next

            If bIsCommit = True Then

                'Unallocated amount
                If typCreditorPayment.UnAllocatedCash <> 0 Then
                    typCreditorTxn = GetUnallocatedPaymentCreditorTransaction(typCreditorPayment, lGLPeriodID, typConnection)
                    GetSQL_InsertCreditorPaymentLine &= GetSQL_UnAllocatedTransaction(typCreditorTxn, typConnection, sSQL_CreditorPaymentID, sSQL_CreditorPaymentID)
                End If

                If typCreditorPayment.UnAllocatedAdjustment <> 0 Then
                    typCreditorTxn = GetUnallocatedAdjustmentCreditorTransaction(typCreditorPayment, lGLPeriodID, typConnection)
                    GetSQL_InsertCreditorPaymentLine &= GetSQL_UnAllocatedTransaction(typCreditorTxn, typConnection, sSQL_CreditorPaymentID, sSQL_CreditorPaymentID)
                End If

                '#19994 - Save Tax Detail
                If typCreditorPayment._IsWithholdingTax = DBConnector.YesNoType.Yes Then

                    sSQL = ""

                    typWTaxDetail = clsThaiTax_Detail.GetWTaxDetailFromCreditorPayment(_lCreditorDocTypeID_CreditorPayment, typCreditorPayment, lGLPeriodID, typConnection)
                    For iIndex2 = 0 To typWTaxDetail.Length - 1
                        sSQL &= clsThaiTax_Detail.GetSQL_Insert_ThaiTax_Detail(typWTaxDetail(iIndex2), typConnection) & vbNewLine
                    Next

                    GetSQL_InsertCreditorPaymentLine &= sSQL
                End If
            End If

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
            GetSQL_InsertCreditorPaymentLine = ""
        End Try
    End Function

    ''' <summary>
    ''' Checks if there is already a pre payment on that DocRefTypeID and DocRefID
    ''' </summary>
    ''' <param name="lDocRefTypeID"></param>
    ''' <param name="lDocRefID"></param>
    ''' <param name="lExceptID"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function IsExistPrePaymentLine(ByVal lDocRefTypeID As Long, _
                                      ByVal lDocRefID As Long, _
                                      ByVal lExceptID As Long, _
                                      ByVal typConnection As clsConnectionVars) As Boolean
        ' Looks for another payment header, other than lExceptID, with a non-empty FolioNo that
        ' already has a line for the same document type and document ID. A query error is reported
        ' and answered True, the same answer as a conflict. An exception while building the query
        ' returns False, the Boolean default.
        Try
            Dim sSQL As String = ""
            Dim dstData As DataSet

            sSQL = " SELECT [FMS_CreditorPaymentsLines].[ID] FROM [FMS_CreditorPaymentsLines] "
            sSQL &= " INNER JOIN [FMS_CreditorPaymentsHeader] ON [FMS_CreditorPaymentsHeader].[ID] = "
            sSQL &= " [FMS_CreditorPaymentsLines].[CreditorPaymentsHeaderID] "
            sSQL &= " WHERE "
            sSQL &= " (DocRefTypeID = " & lDocRefTypeID
            sSQL &= " AND DocRefID = " & lDocRefID & " ) "
            sSQL &= " AND [FMS_CreditorPaymentsHeader].[ID] <> " & lExceptID
            ' An empty FolioNo takes a header out of this check. RollbackPrePayment likewise
            ' refuses headers whose FolioNo is empty.
            sSQL &= " AND [FMS_CreditorPaymentsHeader].[FolioNo] <> '' "

            dstData = typConnection.dbcConnector.GetDataSet(sSQL)

            ' DatasetIsEmpty answers True when there are no rows, so the result is inverted: rows
            ' found returns True, none found returns False.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstData)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return True

                Case DBConnector.TrueFalseErrorType.False
                    Return True

                Case DBConnector.TrueFalseErrorType.True
                    Return False
            End Select
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Checks if the transaction is fully paid
    ''' </summary>
    ''' <param name="lDocumentRefID"></param>
    ''' <param name="lDocRefTypeID"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function IsTransactionFullyPaid(ByVal lDocumentRefID As Long, _
                                                  ByVal lDocRefTypeID As Long, _
                                                  ByVal typConnection As clsConnectionVars) As Boolean
        ' Returns True when any ledger row for the document has GLPeriodID_FullyPaid_Allocated
        ' above 0, the opposite of the grid's filter. A query error is reported and also answers
        ' True; an exception returns False. The argument order is document ID first, then type,
        ' which is the reverse of IsExistPrePaymentLine.
        Try
            Dim sSQL As String = ""
            Dim dstData As DataSet

            sSQL = " SELECT ID FROM FMS_CreditorTransaction "
            sSQL &= " WHERE "
            sSQL &= " DocumentReferenceID = " & lDocumentRefID
            sSQL &= " AND DocumentTypeID = " & lDocRefTypeID
            sSQL &= " AND GLPeriodID_FullyPaid_Allocated > 0 "

            dstData = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstData)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return True

                Case DBConnector.TrueFalseErrorType.False
                    Return True

                Case DBConnector.TrueFalseErrorType.True
                    Return False
            End Select
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try


    End Function

    ''' <summary>
    ''' Once the cheque is printed the payment is no longer pending and editable 
    ''' </summary>
    ''' <returns>sucess or fail</returns>
    ''' <remarks></remarks>
    Public Shared Function RollbackPrePayment(ByVal lPaymentHeaderID As Long, _
                                              ByVal typConnection As clsConnectionVars) As Boolean
        ' Removes a pending payment and frees its cheque in one transaction. The header must exist
        ' and have a non-empty FolioNo. A missing header or a query error returns False. An empty
        ' FolioNo shows message clsCreditorPayment_1 and returns False. An exception also returns
        ' False.
        RollbackPrePayment = False
        Try

            Dim dstData As DataSet
            Dim sSQL As String = ""
            Dim typChequeStatus As clsChequeStatus.cls_ChequeStatusInfo

            ' Only FolioNo is read. It is the sole condition checked before the deletes are built.
            sSQL = "SELECT FolioNo FROM FMS_CreditorPaymentsHeader WHERE ID = " & lPaymentHeaderID

            dstData = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstData)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False

                Case DBConnector.TrueFalseErrorType.True
                    Return False

                Case DBConnector.TrueFalseErrorType.False

                    Dim sFolioNo As String = dstData.Tables(0).Rows(0).Item("FolioNo").ToString

                    If sFolioNo = "" Then
                        typConnection.chlHandler.MLMsg_Handler("clsCreditorPayment_1", MsgBoxStyle.Exclamation)
                        Return False
                    End If
            End Select


            ' The cheque returns to the Available status, whose ID is looked up through
            ' clsChequeStatus. The cheque reset is built first because it finds the cheque by
            ' joining FMS_CreditorPaymentsHeader on ChequeID, and that join would match nothing
            ' once the header delete has run. The cheque's other fields come from a freshly
            ' constructed cls_ChequeRegister.
            typChequeStatus = New clsChequeStatus.cls_ChequeStatusInfo(eChequeStatus.Available, typConnection)

            '---Cheque---
            sSQL = GetSQL_RollbackCheque(lPaymentHeaderID, New cls_ChequeRegister, typChequeStatus.ID, typConnection)

            '---Delete From FMS_CreditorPaymentHeader---
            sSQL &= clsCreditorPaymentsHeader.GetSQL_Delete_FMS_CreditorPaymentsHeader(lPaymentHeaderID, typConnection)

            '---Delete From FMS_CreditorPaymentLines---
            sSQL &= clsCreditorPaymentsLines.GetSQL_Delete_FMS_CreditorPaymentsLines(lPaymentHeaderID, typConnection)

            '---Cancel Withholding Tax Form
            sSQL &= clsWithholdingTaxForm.GetSQL_CancelWithholdingTaxForm(lPaymentHeaderID, eWTReferenceType.Creditor_Payment, typConnection)

            '---Delete Withholding Tax
            sSQL &= clsWithholdingTax.GetSQL_Delete_FMS_WithholdingTax(lPaymentHeaderID, eWTReferenceType.Creditor_Payment, typConnection)

            '---Delete Payment Adjustments
            sSQL &= clsPaymentAdjustments.GetSQL_Delete_PaymentAdjustments(lPaymentHeaderID, ePaymentAdjustmentRefType.Creditor_Payment, typConnection)

            ' The cheque reset, header and line deletes, withholding tax form cancellation, and
            ' withholding tax and adjustment deletes all run together through CompleteTransaction,
            ' whose result is returned.
            Return clsCommonFunctions.CompleteTransaction(typConnection, sSQL)

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Resets the cheque linked to one payment header to the values held in typCheque, with status
    ''' lStatusID. The UPDATE ... FROM join finds the cheque through the header's ChequeID, so it
    ''' must run while the header row still exists. On an exception it returns the LogCriticalError
    ''' call instead.
    ''' </summary>
    Public Shared Function GetSQL_RollbackCheque(ByVal lPaymentID As Long, _
                                                 ByVal typCheque As cls_ChequeRegister, _
                                                 ByVal lStatusID As Long, _
                                                 ByVal typConnection As clsConnectionVars) As String
        GetSQL_RollbackCheque = ""
        Try

            GetSQL_RollbackCheque = " UPDATE FMS_ChequeRegister "
            GetSQL_RollbackCheque &= " SET CreditorID = " & typCheque.CreditorID
            GetSQL_RollbackCheque &= " , ChequeDate = " & typConnection.dbcConnector.Date2SQL(typCheque.ChequeDate)
            GetSQL_RollbackCheque &= " , StatusID = " & lStatusID
            GetSQL_RollbackCheque &= " , Amount = " & typCheque.Amount
            GetSQL_RollbackCheque &= " , WrittenTxnDate = " & typConnection.dbcConnector.Date2SQL(typCheque.WrittenTxnDate)
            GetSQL_RollbackCheque &= " FROM FMS_ChequeRegister "
            GetSQL_RollbackCheque &= " INNER JOIN FMS_CreditorPaymentsHeader ON "
            GetSQL_RollbackCheque &= " FMS_CreditorPaymentsHeader.ChequeID = FMS_ChequeRegister.ID "
            GetSQL_RollbackCheque &= " WHERE FMS_CreditorPaymentsHeader.ID = " & lPaymentID

        Catch excError As Exception
            GetSQL_RollbackCheque = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Frees every cheque linked to any header with the given BulkPaymentID. Creditor and amount
    ''' are set to 0, both dates are set to NULL, and the status becomes lAvailableID, which the
    ''' caller supplies because it is not looked up here.
    ''' </summary>
    Public Shared Function GetSQL_RollbackCheque_WithBulkPaymentID(ByVal lBulkPaymentID As Long, _
                                                                   ByVal lAvailableID As Long, _
                                                                   ByVal typConnection As clsConnectionVars) As String
        GetSQL_RollbackCheque_WithBulkPaymentID = ""
        Try

            GetSQL_RollbackCheque_WithBulkPaymentID = " UPDATE FMS_ChequeRegister "
            GetSQL_RollbackCheque_WithBulkPaymentID &= " SET CreditorID = 0 "
            GetSQL_RollbackCheque_WithBulkPaymentID &= " , ChequeDate = NULL "
            GetSQL_RollbackCheque_WithBulkPaymentID &= " , StatusID = " & lAvailableID
            GetSQL_RollbackCheque_WithBulkPaymentID &= " , Amount = 0 "
            GetSQL_RollbackCheque_WithBulkPaymentID &= " , WrittenTxnDate = NULL "
            GetSQL_RollbackCheque_WithBulkPaymentID &= " FROM FMS_ChequeRegister "
            GetSQL_RollbackCheque_WithBulkPaymentID &= " INNER JOIN FMS_CreditorPaymentsHeader ON "
            GetSQL_RollbackCheque_WithBulkPaymentID &= " FMS_CreditorPaymentsHeader.ChequeID = FMS_ChequeRegister.ID "
            GetSQL_RollbackCheque_WithBulkPaymentID &= " WHERE FMS_CreditorPaymentsHeader.BulkPaymentID = " & lBulkPaymentID

        Catch excError As Exception
            GetSQL_RollbackCheque_WithBulkPaymentID = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    'The following method handles the creation of creditor invoices for the credit card payment
    Public Shared Function CreateCreditCardInvoice(ByVal typCreditorPayment As cls_FMS_CreditorPaymentsHeader, _
                                                ByVal bIsReverse As Boolean, _
                                                ByVal typConnection As clsConnectionVars) As Boolean

        ' Creates a creditor invoice that moves a card payment's total onto the creditor tied to
        ' the paying bank account, then runs the invoice update step for it. The trade creditors,
        ' creditor tax and creditor discount GL accounts must all be set; a missing one stops the
        ' method with its own message and False. It also returns False on an exception or when the
        ' insert or the update fails.
        Try
            Dim CreditorInvoice As New cls_FMS_CreditorInvoice

            Dim typBankAccount As cls_FMS_BankAccount
            Dim typCreditor As cls_Creditor
            Dim sSQL As String = ""

            Dim typPayTerms As ManageParameters.cls_Param

            Dim typCreditorInvoiceType As New clsCreditorInvoiceTypeVar(typConnection)

            Dim WasSuccessful As Boolean = False

            Dim lTradeCreditorsAccountID As Long
            Dim lTradeCreditorsLocationID As Long
            Dim lCreditorTaxAccountID As Long
            Dim lCreditorTaxLocationID As Long
            Dim lCreditorDiscAccountID As Long
            Dim lCreditorDiscLocationID As Long
            Dim lCreditor_CreditorGroup_AccountID As Long
            Dim lCreditor_CreditorGroup_LocationID As Long

            Dim bUseAutoInvoiceNo As Boolean = False

            Dim dtrow As DataRow
            Dim dtNewInvoice As DataTable

            typBankAccount = clsBankAccount.GetFMS_BankAccount(typCreditorPayment.BankAccountID, typConnection)

            sSQL = clsCreditor.GetSQL_Creditor(" WHERE ID = " & typCreditorPayment.CreditorID, typConnection)

            typCreditor = clsCreditor.Populate_Creditor(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

            ' Payment terms come from the creditor's TRADING_TERMS parameter. Its NumField1 is
            ' used as a day count for the due date below.
            typPayTerms = typConnection.prmParameters.GetParamClass("TRADING_TERMS", typCreditor.TermsID)

            ' Only _typDefaultCreditor is tested, so both default readers are created together on
            ' first use.
            If _typDefaultCreditor Is Nothing Then
                _typDefaultCreditor = New clsDefaultValueVar(typConnection, "CREDITOR")
                _typDefaultCreditorInvoice = New clsDefaultValueVar(typConnection, "CREDITOR_INVOICE")
            End If

            '---------------------------------------
            'Get Trade Creditors GL Account
            '---------------------------------------
            If gcsiClient.GeneralLedger.SetTradeCreditor_GLDetails(lTradeCreditorsAccountID, lTradeCreditorsLocationID) = False Then
                Return False
            End If

            '---------------------------------------
            'Get Creditor Tax GL Account
            '---------------------------------------
            If gcsiClient.GeneralLedger.SetCreditorTax_GLDetails(lCreditorTaxAccountID, lCreditorTaxLocationID) = False Then
                Return False
            End If

            '---------------------------------------
            'Get Creditor Discount GL Account
            '---------------------------------------
            If gcsiClient.GeneralLedger.SetCreditorDisc_GLDetails(lCreditorDiscAccountID, lCreditorDiscLocationID) = False Then
                Return False
            End If

            'Notice that we are setting the GLAccounts set in GLTxnFrom...
            If lTradeCreditorsLocationID < 1 Then
                typConnection.chlHandler.MLMsg_Handler("TradeCreditorAccount_1", MsgBoxStyle.Exclamation)
                Return False
            ElseIf lTradeCreditorsAccountID < 1 Then
                typConnection.chlHandler.MLMsg_Handler("TradeCreditorAccount_2", MsgBoxStyle.Exclamation)
                Return False
            ElseIf lCreditorTaxLocationID < 1 Then
                typConnection.chlHandler.MLMsg_Handler("CreditorTaxAccount_1", MsgBoxStyle.Exclamation)
                Return False
            ElseIf lCreditorTaxAccountID < 1 Then
                typConnection.chlHandler.MLMsg_Handler("CreditorTaxAccount_2", MsgBoxStyle.Exclamation)
                Return False
            ElseIf lCreditorDiscLocationID < 1 Then
                typConnection.chlHandler.MLMsg_Handler("CreditorDiscAccount_1", MsgBoxStyle.Exclamation)
                Return False
            ElseIf lCreditorDiscAccountID < 1 Then
                typConnection.chlHandler.MLMsg_Handler("CreditorDiscAccount_2", MsgBoxStyle.Exclamation)
                Return False
            End If


            '---------------------------------------
            'Get Trade CreditorGL Account by creditor group set in GLTxnFrom...
            '---------------------------------------

            If Val(_typDefaultCreditor.GetValue("TRADECREDITOR_BY_CREDGROUP", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ManageParameters.ReturnTypes.ID) Then

                Call gcsiClient.GeneralLedger.SetTradeCreditors_ByCreditorGroup(typCreditor.CreditorGroupID, lCreditor_CreditorGroup_AccountID, lCreditor_CreditorGroup_LocationID)

            End If

            'Ticket #22503 - Now delegated to another area
            bUseAutoInvoiceNo = CInt(Val(_typDefaultCreditorInvoice.GetValue("AUTO_CREDITORINVOICENO", clsDefaultValueVar.EnumReturnValue.DefaultValue))) = clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ManageParameters.ReturnTypes.ID)

            ' With automatic invoice numbering, the payment number goes into InvoiceRef and
            ' InvoiceNo is left unset here. Otherwise the payment number becomes the invoice
            ' number itself.
            With CreditorInvoice
                ._AutoInvoiceNo = bUseAutoInvoiceNo

                If bUseAutoInvoiceNo Then
                    .InvoiceRef = typCreditorPayment.PaymentNo
                Else
                    .InvoiceNo = typCreditorPayment.PaymentNo
                End If

                ' A reversal is recorded as an adjustment note. The grid query's ServiceInv column
                ' flags such invoices with 1.
                If bIsReverse Then
                    .AdjustNoteFlag = eCreditorInvoiceRecType.AdjustmentNote
                End If

                ' The invoice belongs to the creditor configured on the bank account. Reference
                ' carries the paying creditor's code, and Notes carries the payment reference.
                .CreditorID = typBankAccount.CreditorID
                .BasCategoryID = 0
                .DocReferenceID = 0
                .DocReferenceTypeID = clsCreditorInvoiceTypeVar.GetValue(e_Creditor_Invoice_Type.CreditCardInvoice, ManageParameters.ReturnTypes.ID, typConnection)
                .GrossAmount = typCreditorPayment.TotalAmount
                .TaxAmount = 0
                .Discount = 0
                .NettAmount = typCreditorPayment.TotalAmount
                .BasGSTFreeAmount = 0
                .Reference = typCreditor.Code
                .Notes = typCreditorPayment.PaymentReference

                .InvoiceDate = typCreditorPayment.PaymentDate
                ' The due date is the payment date plus the terms' day count; for example, 30 days
                ' of terms gives a due date 30 days after the payment. Terms of 0 or less make the
                ' invoice due on the payment date.
                If typPayTerms.NumField1 > 0 Then
                    .DueDate = .InvoiceDate.AddDays(typPayTerms.NumField1)
                Else
                    .DueDate = .InvoiceDate
                End If


                'Tax
                ReDim .InvoiceDistributions(3)

                'Distribution are pointing to the accounts assigned to the bank account and creditor group.
                .InvoiceDistributions(0) = New cls_FMS_CreditorInvoiceDist

                ' The ReDim to upper bound 3 gives four distributions. The tax and discount lines
                ' carry 0, leaving the bank account line and the trade creditors line to balance
                ' each other.
                With .InvoiceDistributions(0)
                    .Amount = 0 '--- this is the VAT amount
                    .GL_AccountID = lCreditorTaxAccountID
                    .GL_LocationID = lCreditorTaxLocationID
                End With

                .InvoiceDistributions(1) = New cls_FMS_CreditorInvoiceDist
                With .InvoiceDistributions(1)
                    .Amount = 0 '--- this is the discount amount
                    .GL_AccountID = lCreditorDiscAccountID
                    .GL_LocationID = lCreditorDiscLocationID
                End With

                'Invoices and creditor payment created through this area should not have blinking tax
                .InvoiceDistributions(2) = New cls_FMS_CreditorInvoiceDist
                With .InvoiceDistributions(2)
                    ' Example: a TotalAmount of 500 puts +500 on the bank account's GL account and
                    ' -500 on trade creditors below. The four distributions sum to 0, while the
                    ' header shows GrossAmount and NettAmount of 500 with no tax or discount.
                    .Amount = typCreditorPayment.TotalAmount
                    .GL_AccountID = typBankAccount.GL_AccountID
                    .GL_LocationID = typBankAccount.GL_LocationID
                End With

                'Trade creditors
                .InvoiceDistributions(3) = New cls_FMS_CreditorInvoiceDist
                With .InvoiceDistributions(3)
                    .Amount = typCreditorPayment.TotalAmount * -1
                    If (lCreditor_CreditorGroup_AccountID > 0 And lCreditor_CreditorGroup_LocationID > 0) Then
                        .GL_AccountID = lCreditor_CreditorGroup_AccountID
                        .GL_LocationID = lCreditor_CreditorGroup_LocationID
                    Else
                        .GL_AccountID = lTradeCreditorsAccountID
                        .GL_LocationID = lTradeCreditorsLocationID
                    End If
                End With

            End With

            ' The insert fills CreditorInvoice.ID, which the follow-up update step needs. The
            ' update receives a one-row, one-column DataTable holding that ID, and is skipped when
            ' the insert fails.
            WasSuccessful = clsCreditorInvoice.InsertFMS_CreditorInvoice(CreditorInvoice, typConnection)

            If WasSuccessful = True Then

                dtNewInvoice = New DataTable("Table")
                dtNewInvoice.Columns.Add("ID", GetType(Int64))

                dtrow = dtNewInvoice.NewRow

                dtrow("ID") = CreditorInvoice.ID 'Return by the insert Sub
                dtNewInvoice.Rows.Add(dtrow)

                WasSuccessful = clsCreditorInvoiceUpdate.GenerateInvoiceUpdate(dtNewInvoice, typConnection)
            End If
            Return WasSuccessful
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' Invoice status
    ''' </summary>
    ''' <param name="lPaymentHeaderID"></param>
    ''' <param name="eStatus"></param>
    ''' <param name="lChequeID"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_Update_CreditorPaymentsHeaderStatus(ByVal lPaymentHeaderID As Long, _
                                                               ByVal eStatus As clsPaymentStatusVar.ePaymentStatus, _
                                                               ByVal lChequeID As Long, _
                                                               ByVal typConnection As clsConnectionVars) As String
        ' Maps eStatus to its payment status parameter ID and writes it together with the cheque
        ' ID, always setting ReconciliatedFlag to 1. On an exception it returns an empty string,
        ' unlike the cheque builders, which return the LogCriticalError call.
        GetSQL_Update_CreditorPaymentsHeaderStatus = ""
        Try
            Dim typPaymentStatusVar As New clsPaymentStatusVar(typConnection)
            Dim lStatusID As Long = Val(typPaymentStatusVar.GetValue(eStatus, ManageParameters.ReturnTypes.ID))
            GetSQL_Update_CreditorPaymentsHeaderStatus = " UPDATE [FMS_CreditorPaymentsHeader] "
            GetSQL_Update_CreditorPaymentsHeaderStatus &= " SET [StatusID] = " & lStatusID
            GetSQL_Update_CreditorPaymentsHeaderStatus &= ", [ChequeID] = " & lChequeID
            GetSQL_Update_CreditorPaymentsHeaderStatus &= ", [ReconciliatedFlag] = " & 1
            GetSQL_Update_CreditorPaymentsHeaderStatus &= " WHERE [ID] = " & lPaymentHeaderID
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Removed the created by and when created when raised against #18045
    ''' </summary>
    ''' <param name="lChequeID"></param>
    ''' <param name="dteDate"></param>
    ''' <param name="typPayment"></param>
    ''' <param name="lChequeRunID"></param>
    ''' <param name="iRemittanceNotPrint"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns> 
    ''' <remarks></remarks>
    Public Shared Function GetSQL_UseAutoCheque(ByVal lChequeID As Long, ByVal dteDate As Date, ByVal typPayment As cls_FMS_CreditorPaymentsHeader, ByVal lChequeRunID As Long, ByVal iRemittanceNotPrint As Integer, ByVal typConnection As clsConnectionVars) As String
        GetSQL_UseAutoCheque = ""
        Try

            ' The used status ID is looked up once and kept in the shared field; 0 means it has
            ' not been resolved yet.
            If _lUsedChequeStatusID = 0 Then
                _lUsedChequeStatusID = typConnection.prmParameters.GetParamID("CHEQUE_STATUS", SearchParam_Types.NumField1, eChequeStatus.Used)
            End If

            ' Emits two statements. The first marks the cheque as used for this creditor and
            ' total, recording the current user and the database's current time. The second points
            ' the payment header at the cheque. That ChequeID on the header is what
            ' GetSQL_RollbackCheque later joins on to free the cheque.
            GetSQL_UseAutoCheque = "UPDATE FMS_ChequeRegister "
            GetSQL_UseAutoCheque &= " SET CreditorID = " & typPayment.CreditorID
            GetSQL_UseAutoCheque &= ", ChequeDate = " & typConnection.dbcConnector.Date2SQL(dteDate)
            GetSQL_UseAutoCheque &= ", StatusID = " & _lUsedChequeStatusID
            GetSQL_UseAutoCheque &= ", Amount = " & typPayment.TotalAmount
            GetSQL_UseAutoCheque &= ", StatusChangedBy = " & typConnection.chlHandler.UserID
            GetSQL_UseAutoCheque &= ", WrittenBy = " & typConnection.chlHandler.UserID
            GetSQL_UseAutoCheque &= ", WrittenTxnDate = getdate() "
            GetSQL_UseAutoCheque &= ", ChequeRunID = " & lChequeRunID
            GetSQL_UseAutoCheque &= ", RemittanceNotPrint = " & iRemittanceNotPrint
            GetSQL_UseAutoCheque &= " FROM "
            GetSQL_UseAutoCheque &= "   FMS_ChequeRegister "
            GetSQL_UseAutoCheque &= " WHERE FMS_ChequeRegister.ID = " & lChequeID

            GetSQL_UseAutoCheque &= "UPDATE FMS_CreditorPaymentsHeader "
            GetSQL_UseAutoCheque &= " SET ChequeID = " & lChequeID
            GetSQL_UseAutoCheque &= " WHERE ID = " & typPayment.ID

        Catch excError As Exception
            GetSQL_UseAutoCheque = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Prints the remittance to pdf file.
    ''' Ticket #26457 - Added early payment remittance report printing.
    ''' </summary>
    ''' <param name="lPaymentID"></param>
    ''' <param name="sFilePathAndFilename"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function PrintRemittanceToPDF(ByVal lPaymentID As Long, _
                                                ByVal sFilePathAndFilename As String, _
                                                ByVal typConnection As clsConnectionVars) As Boolean
        ' Passes the payment ID under the %PaymentID% key to the REMITTANCE_ADVICE_PRINT print
        ' definition and returns PrintToPDF's result. It returns False when that call throws.
        PrintRemittanceToPDF = False
        Try
            Dim typPrinterSetting As New System.Drawing.Printing.PrinterSettings

            Dim dctParam As Hashtable

            dctParam = New Hashtable
            dctParam("%PaymentID%") = lPaymentID

            PrintRemittanceToPDF = clsPrinting.PrintToPDF(sFilePathAndFilename, "REMITTANCE_ADVICE_PRINT", typConnection, dctParam)

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Sets RemittancePrinted to 1 immediately in its own ExecSQL call, outside the scripts built
    ''' by this class. Because it is a Sub, a failure is only reported, never returned.
    ''' </summary>
    Public Shared Sub UpdateRemittanceFlag(ByVal lPaymentID As Long, _
                                            ByVal typConnection As clsConnectionVars)
        Try
            Dim sSQL As String
            sSQL = ""
            sSQL &= " UPDATE FMS_CreditorPaymentsHeader "
            sSQL &= "     SET RemittancePrinted  = " & "1"
            sSQL &= " WHERE ID = " & lPaymentID

            If typConnection.dbcConnector.ExecSQL(sSQL) = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Same as UpdateRemittanceFlag, but sets VoucherPrinted.
    ''' </summary>
    Public Shared Sub UpdateVoucherFlag(ByVal lPaymentID As Long, _
                                            ByVal typConnection As clsConnectionVars)
        Try
            Dim sSQL As String
            sSQL = ""
            sSQL &= " UPDATE FMS_CreditorPaymentsHeader "
            sSQL &= "     SET VoucherPrinted  = " & "1"
            sSQL &= " WHERE ID = " & lPaymentID

            If typConnection.dbcConnector.ExecSQL(sSQL) = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Verify BSB #31228
    ''' </summary>
    ''' <param name="txtBSB"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function IsValidBSB(ByVal txtBSB As System.Windows.Forms.TextBox, ByVal typConnection As clsConnectionVars) As Boolean
        ' Picks a pattern from the CREDITOR_PAYMENT default DASH_REQUIRED_IN_BSB. With the dash
        ' required, the text must be three digits, a dash and three digits, such as 123-456;
        ' otherwise it must be exactly six digits, such as 123456. The ^ and $ anchors reject any
        ' extra characters, including spaces. On a mismatch the matching message is shown and
        ' focus returns to the text box. An exception also returns False.
        IsValidBSB = False
        Try
            Dim typDefaultPayment As New clsDefaultValueVar(typConnection, "CREDITOR_PAYMENT")
            Dim bDashRequired As Boolean = clsCommonFunctions.DetermineYesNoBoolean(typDefaultPayment.GetValue("DASH_REQUIRED_IN_BSB", clsDefaultValueVar.EnumReturnValue.DefaultValue), typConnection)
            Dim sBSBRule As String = ""
            Dim sErrMsg As String = ""
            If bDashRequired Then
                sBSBRule = "^\d{3}-\d{3}$"
                sErrMsg = "frmPromptPayment_12"
            Else
                sBSBRule = "^\d{6}$"
                sErrMsg = "frmPromptPayment_9"
            End If

            Dim regEx As New System.Text.RegularExpressions.Regex(sBSBRule)

            If regEx.IsMatch(txtBSB.Text) = False Then
                typConnection.chlHandler.MLMsg_Handler(sErrMsg, MsgBoxStyle.Exclamation)
                txtBSB.Focus()
            Else
                IsValidBSB = True
            End If

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function
End Class
