' Loads the lookup values that bank reconciliation code compares against into shared fields, so
' callers work with database IDs and parameter objects instead of fixed numbers. Initialise is the
' only entry point. It reads four parameter groups through the connection's parameter manager and
' assigns a field for each row whose NumField1 matches an enum member. It then fetches three
' single IDs, two by Code and one by NumField1. Every field is shared state that stays at its
' default until Initialise has run, and the Initialised flag turns each later call into an
' immediate return.
Imports System.Data.SqlClient
Imports CentralHandlerLibrary
Imports CommonLibrary
Imports DBConnector
Imports ManageParameters

Public Class clsBankRecVariables
    ''' <summary>
    ''' Guards Initialise; it is set to True before any lookup runs, so every later call returns at
    ''' once whatever the first load produced, including a partial one.
    ''' </summary>
    Public Shared Initialised As Boolean

    'Reference Types
    Public Shared BankRecReferenceType_CashReceipt As cls_Param
    Public Shared BankRecReferenceType_Creditorpayment As cls_Param
    Public Shared BankRecReferenceType_ReconciliationExtra As cls_Param
    Public Shared BankRecReferenceType_CreditorInvoice As cls_Param
    Public Shared BankRecReferenceType_Journal As cls_Param
    Public Shared BankRecReferenceType_PromptPay As cls_Param
    Public Shared BankRecReferenceType_Creditorpayment_AutoEFT As cls_Param
    Public Shared BankRecReferenceType_CreditorAdjustmentNote As cls_Param
    Public Shared BankRecReferenceType_BankDeposit As cls_Param

    'Bank Rec Statii
    Public Shared BankRecStatusID_Entered As Long
    Public Shared BankRecStatusID_Closed As Long
    Public Shared BankRecStatusID_Balanced As Long
    Public Shared BankRecStatusID_UnBalanced As Long
    Public Shared BankRecStatusID_Cancelled As Long

    'Reconciliaiton Extra status's
    Public Shared ReconciliationExtraStatusID_Entered As Long
    Public Shared ReconciliationExtraStatusID_Distributed As Long
    Public Shared ReconciliationExtraStatusID_Cancelled As Long

    ''' <summary>
    ''' Filled with full parameter objects from RECONCILIATION_EXTRA_TYPE rows, and left as Nothing
    ''' when no row carries the matching NumField1.
    ''' </summary>
    Public Shared ReconciliationExtraType_Income As cls_Param
    Public Shared ReconciliationExtraType_Expense As cls_Param

    ''' <summary>
    ''' Tax matrix IDs are found in the GL_MATRIX_NAME group by Code near the end of Initialise.
    ''' </summary>
    Public Shared ExtraIncomeTaxMatrixID As Long
    Public Shared ExtraExpenseTaxMatrixID As Long

    ''' <summary>
    ''' Unlike the matrix IDs, this is found by NumField1 rather than by Code.
    ''' </summary>
    Public Shared ExtraItemBASDocumentTypeID As Long

    ''' <summary>
    ''' Uses three parts of typConnection: the parameter manager for reads, the connector for
    ''' emptiness checks and its last error, and the handler for reporting. Groups load one after
    ''' another, and an empty group is reported and then skipped, so the groups after it still load.
    ''' </summary>
    Public Shared Sub Initialise(ByVal typConnection As clsConnectionVars)
        Try
            If Initialised = True Then Exit Sub
            Initialised = True

            Dim DS As DataSet

            DS = typConnection.prmParameters.GetParamDataset("DOCUMENT_REF_TYPE", True)
            ' When the group is empty, the connector's last error is passed to the handler as
            ' critical and no reference-type field is assigned; execution then continues with the
            ' status group.
            If typConnection.dbcConnector.DatasetIsEmpty(DS) = True Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                Dim I As Integer
                For I = 0 To DS.Tables(0).Rows.Count - 1
                    ' Rows are matched on NumField1. A row with an unlisted value is ignored, and
                    ' if two rows share a value the later row wins because it is assigned last.
                    Select Case DS.Tables(0).Rows(I).Item("NumField1")
                        Case eDocumentReferenceType.Debtor_Receipt
                            BankRecReferenceType_CashReceipt = typConnection.prmParameters.PopulateParam(DS, I)
                        Case eDocumentReferenceType.Creditor_Payment
                            BankRecReferenceType_Creditorpayment = typConnection.prmParameters.PopulateParam(DS, I)
                        Case eDocumentReferenceType.ReconciliationExtra
                            BankRecReferenceType_ReconciliationExtra = typConnection.prmParameters.PopulateParam(DS, I)
                        Case eDocumentReferenceType.Creditor_Invoice
                            BankRecReferenceType_CreditorInvoice = typConnection.prmParameters.PopulateParam(DS, I)
                        Case eDocumentReferenceType.Journal
                            BankRecReferenceType_Journal = typConnection.prmParameters.PopulateParam(DS, I)
                        Case eDocumentReferenceType.PromptPayment
                            BankRecReferenceType_PromptPay = typConnection.prmParameters.PopulateParam(DS, I)
                        Case eDocumentReferenceType.Creditor_Payment_AutoEFT
                            BankRecReferenceType_Creditorpayment_AutoEFT = typConnection.prmParameters.PopulateParam(DS, I)
                        Case eDocumentReferenceType.Creditor_AdjustmentNote
                            BankRecReferenceType_CreditorAdjustmentNote = typConnection.prmParameters.PopulateParam(DS, I)
                        Case eDocumentReferenceType.BankDeposit
                            BankRecReferenceType_BankDeposit = typConnection.prmParameters.PopulateParam(DS, I)
                    End Select
                Next I
            End If
            DS = typConnection.prmParameters.GetParamDataset("BANK_RECONCILIATION_STATUS", True)
            If typConnection.dbcConnector.DatasetIsEmpty(DS) = True Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                Dim I As Integer
                For I = 0 To DS.Tables(0).Rows.Count - 1
                    Select Case DS.Tables(0).Rows(I).Item("NumField1")
                        Case eBankReconciliationStatus.Entered
                            ' Status fields store the row's ID column, not its NumField1. A row
                            ' with NumField1 equal to eBankReconciliationStatus.Entered and ID 7
                            ' sets BankRecStatusID_Entered to 7, while a status with no matching
                            ' row keeps 0.
                            BankRecStatusID_Entered = DS.Tables(0).Rows(I).Item("ID")
                        Case eBankReconciliationStatus.Closed
                            BankRecStatusID_Closed = DS.Tables(0).Rows(I).Item("ID")
                        Case eBankReconciliationStatus.Cancelled
                            BankRecStatusID_Cancelled = DS.Tables(0).Rows(I).Item("ID")
                        Case eBankReconciliationStatus.Balanced
                            BankRecStatusID_Balanced = DS.Tables(0).Rows(I).Item("ID")
                        Case eBankReconciliationStatus.Unbalanced
                            BankRecStatusID_UnBalanced = DS.Tables(0).Rows(I).Item("ID")
                    End Select
                Next I
            End If
            ' Extra-item statuses use the same NumField1-to-ID mapping as the bank reconciliation
            ' statuses, with the same empty-group reporting.
            DS = typConnection.prmParameters.GetParamDataset("RECONCILIATION_EXTRA_STATUS", True)
            If typConnection.dbcConnector.DatasetIsEmpty(DS) = True Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                Dim I As Integer
                For I = 0 To DS.Tables(0).Rows.Count - 1
                    Select Case DS.Tables(0).Rows(I).Item("NumField1")
                        Case eReconciliationExtraStatus.Entered
                            ReconciliationExtraStatusID_Entered = DS.Tables(0).Rows(I).Item("ID")
                        Case eReconciliationExtraStatus.Distributed
                            ReconciliationExtraStatusID_Distributed = DS.Tables(0).Rows(I).Item("ID")
                        Case eReconciliationExtraStatus.Cancelled
                            ReconciliationExtraStatusID_Cancelled = DS.Tables(0).Rows(I).Item("ID")
                    End Select
                Next I
            End If

            ' Extra types are stored as parameter objects, like the reference types, rather than
            ' as bare IDs.
            DS = typConnection.prmParameters.GetParamDataset("RECONCILIATION_EXTRA_TYPE", True)
            If typConnection.dbcConnector.DatasetIsEmpty(DS) = True Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                Dim I As Integer
                For I = 0 To DS.Tables(0).Rows.Count - 1
                    Select Case DS.Tables(0).Rows(I).Item("NumField1")
                        Case eReconciliationExtraType.Income
                            ReconciliationExtraType_Income = typConnection.prmParameters.PopulateParam(DS, I)
                        Case eReconciliationExtraType.Expense
                            ReconciliationExtraType_Expense = typConnection.prmParameters.PopulateParam(DS, I)
                    End Select
                Next I
            End If

            ' Both matrix IDs are searched in the same group by their Code values, with ID passed
            ' as the sort type for the lookup.
            ExtraIncomeTaxMatrixID = typConnection.prmParameters.GetParamID("GL_MATRIX_NAME", SearchParam_Types.Code, "BANK_REC_TAX_INCOME", SearchParam_SortByTypes.ID)
            ExtraExpenseTaxMatrixID = typConnection.prmParameters.GetParamID("GL_MATRIX_NAME", SearchParam_Types.Code, "BANK_REC_TAX_EXPENSE", SearchParam_SortByTypes.ID)

            ' Extra items always use the BAS document type whose NumField1 is
            ' eBASDocumentType.BankReconciliationExtraItem.
            ExtraItemBASDocumentTypeID = typConnection.prmParameters.GetParamID("BAS_DOCUMENT_TYPE", SearchParam_Types.NumField1, eBASDocumentType.BankReconciliationExtraItem, SearchParam_SortByTypes.ID)


        Catch ex As Exception
            ' Any exception ends loading at the step that threw. Fields set before it keep their
            ' values, fields after it keep their defaults, and Initialised stays True, so a later
            ' call will not retry.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
End Class
