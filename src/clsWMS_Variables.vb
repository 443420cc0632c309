' Caches database IDs from parameter tables in shared fields, so other code can compare status and
' invoice-type IDs without looking them up again. Initialise fills the fields through the
' connection's parameter manager. It first reads the extra-charge translation, then the invoice
' run and record type IDs. It then loads four status families, each by scanning a parameter view
' and matching rows on their NumField1 code. Every ID field reads 0 until Initialise has set it,
' and the customer-order PreInvoice ID doubles as the flag that skips a repeat load.
Imports DBConnector.clsDBConnector


''' <summary>
''' Holds only shared fields and one shared method, so every caller in the process sees the same
''' cached IDs.
''' </summary>
Public Class clsWMS_Variables

    'global variables to speed access to various ID's
    Public Shared _sExtraCharge As String

    ''' <summary>
    ''' Filled from CUSTOMER_ORDER_FINANCIAL_STATUS rows whose NumField1 is 1, 2, 3, 4, 5 or 8, in
    ''' the order declared here, except that PreInvoice is code 4 and ReadyForInvoice is code 3.
    ''' </summary>
    Public Shared _lCustOrdFinStatusID_Entered As Long
    Public Shared _lCustOrdFinStatusID_Priced As Long
    Public Shared _lCustOrdFinStatusID_ReadyForInvoice As Long
    Public Shared _lCustOrdFinStatusID_PreInvoice As Long
    Public Shared _lCustOrdFinStatusID_Invoiced As Long
    Public Shared _lCustOrdFinStatusID_NonInvoiceable As Long

    ''' <summary>
    ''' Filled from STOCK_ORDER_FIN_STATUS with the same codes as the customer order statuses.
    ''' </summary>
    Public Shared _lReceiptFinStatusID_Entered As Long
    Public Shared _lReceiptFinStatusID_Priced As Long
    Public Shared _lReceiptFinStatusID_ReadyForInvoice As Long
    Public Shared _lReceiptFinStatusID_PreInvoice As Long
    Public Shared _lReceiptFinStatusID_Invoiced As Long
    Public Shared _lReceiptFinStatusID_NonInvoiceable As Long
    ''' <summary>
    ''' Comes from a different table, STOCK_ORDER_STATUS, the row with NumField1 2.
    ''' </summary>
    Public Shared _lReceiptPhysStatusID_Receipted As Long

    ''' <summary>
    ''' Has no Entered status; filled from SERVICE_CHARGE_STATUS codes 2 to 6 and 8, with 6 meaning
    ''' Cancelled.
    ''' </summary>
    Public Shared _lServChargeFinStatusID_Priced As Long
    Public Shared _lServChargeFinStatusID_ReadyForInvoice As Long
    Public Shared _lServChargeFinStatusID_PreInvoice As Long
    Public Shared _lServChargeFinStatusID_Invoiced As Long
    Public Shared _lServChargeFinStatusID_Cancelled As Long
    Public Shared _lServChargeFinStatusID_NonInvoiceable As Long

    ''' <summary>
    ''' Mirrors the service charge fields, but is read from SERVICE_CREDIT_STATUS.
    ''' </summary>
    Public Shared _lServCreditFinStatusID_Priced As Long
    Public Shared _lServCreditFinStatusID_ReadyForInvoice As Long
    Public Shared _lServCreditFinStatusID_PreInvoice As Long
    Public Shared _lServCreditFinStatusID_Invoiced As Long
    Public Shared _lServCreditFinStatusID_Cancelled As Long
    Public Shared _lServCreditFinStatusID_NonInvoiceable As Long

    'type of invoice ID's
    Public Shared _lInvRunTypeID As Long, _lIMSInvRunTypeID As Long
    ''' <summary>
    ''' Invoice and Credit are the INVOICE_RECORD_TYPE rows with NumField1 1 and 2.
    ''' </summary>
    Public Shared _lRecordTypeID_Invoice As Long, _lRecordTypeID_Credit As Long
    ''' <summary>
    ''' The INVOICE_TYPE row whose NumField1 is 2.
    ''' </summary>
    Public Shared _lConsolidatedID As Long

    ''' <summary>
    ''' Safe to call repeatedly. _sExtraCharge is re-read on every call, while the ID fields load
    ''' only while _lCustOrdFinStatusID_PreInvoice is still 0.
    ''' </summary>
    Public Shared Sub Initialise(typConnection As clsConnectionVars)
        ' The extra-charge lookup runs before the early-exit check, so it is refreshed even when
        ' the IDs are already cached.
        Try
            '---------------------------------------------------------------------------
            'set up miscellaneous variables
            '---------------------------------------------------------------------------
            _sExtraCharge = typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.Code, "Extra Charge", ManageParameters.SearchParam_SortByTypes.Description)

            'set up ID's for various parameters
            If _lCustOrdFinStatusID_PreInvoice > 0 Then Exit Sub

            'Invoice Run and Invoice record types IDs
            _lInvRunTypeID = typConnection.prmParameters.GetParamID("INVOICE_RUN_TYPE", ManageParameters.SearchParam_Types.NumField1, "5", ManageParameters.SearchParam_SortByTypes.ID)
            ' Both run types are looked up by NumField1: code 5 for _lInvRunTypeID and code 6 for
            ' the IMS run type.
            _lIMSInvRunTypeID = typConnection.prmParameters.GetParamID("INVOICE_RUN_TYPE", ManageParameters.SearchParam_Types.NumField1, "6", ManageParameters.SearchParam_SortByTypes.ID)
            _lRecordTypeID_Invoice = typConnection.prmParameters.GetParamID("INVOICE_RECORD_TYPE", ManageParameters.SearchParam_Types.NumField1, "1", ManageParameters.SearchParam_SortByTypes.ID)
            _lRecordTypeID_Credit = typConnection.prmParameters.GetParamID("INVOICE_RECORD_TYPE", ManageParameters.SearchParam_Types.NumField1, "2", ManageParameters.SearchParam_SortByTypes.ID)

            _lConsolidatedID = typConnection.prmParameters.GetParamID("INVOICE_TYPE", ManageParameters.SearchParam_Types.NumField1, "2", ManageParameters.SearchParam_SortByTypes.ID)

            'Customer Order status Id's
            Dim dvParam As DataView
            Dim i As Integer
            ' Double because Val returns Double. A field holding "4.0" still compares equal to 4.
            Dim dCode As Double

            ' Once this view is scanned, the load flag is set only if some row carries code 4.
            dvParam = typConnection.prmParameters.GetParamDataView("CUSTOMER_ORDER_FINANCIAL_STATUS", True, False)
            For i = 0 To dvParam.Count - 1
                ' Val reads the leading number, so an empty or non-numeric NumField1 gives 0 and
                ' the row matches no branch. When two rows share a code, the later row overwrites
                ' the earlier.
                dCode = Val(dvParam(i)("NumField1").ToString)
                If dCode = 1 Then
                    _lCustOrdFinStatusID_Entered = CType(dvParam(i)("ID"), Long)
                ElseIf dCode = 2 Then
                    _lCustOrdFinStatusID_Priced = CType(dvParam(i)("ID"), Long)
                ElseIf dCode = 4 Then
                    ' This assignment is what marks the cache as loaded. If the table has no
                    ' code-4 row, the field stays 0 and every later call reloads all the IDs.
                    _lCustOrdFinStatusID_PreInvoice = CType(dvParam(i)("ID"), Long)
                ElseIf dCode = 3 Then
                    _lCustOrdFinStatusID_ReadyForInvoice = CType(dvParam(i)("ID"), Long)
                ElseIf dCode = 5 Then
                    _lCustOrdFinStatusID_Invoiced = CType(dvParam(i)("ID"), Long)
                ElseIf dCode = 8 Then
                    _lCustOrdFinStatusID_NonInvoiceable = CType(dvParam(i)("ID"), Long)
                End If
            Next i

            'Receipt Status ID's
            dvParam = typConnection.prmParameters.GetParamDataView("STOCK_ORDER_FIN_STATUS", True, False)
            ' Codes here run in numeric order, unlike the customer order loop, but each code maps
            ' to the same-named status.
            For i = 0 To dvParam.Count - 1
                dCode = Val(dvParam(i)("NumField1").ToString)
                If dCode = 1 Then
                    _lReceiptFinStatusID_Entered = CType(dvParam(i)("ID"), Long)
                ElseIf dCode = 2 Then
                    _lReceiptFinStatusID_Priced = CType(dvParam(i)("ID"), Long)
                ElseIf dCode = 3 Then
                    _lReceiptFinStatusID_ReadyForInvoice = CType(dvParam(i)("ID"), Long)
                ElseIf dCode = 4 Then
                    _lReceiptFinStatusID_PreInvoice = CType(dvParam(i)("ID"), Long)
                ElseIf dCode = 5 Then
                    _lReceiptFinStatusID_Invoiced = CType(dvParam(i)("ID"), Long)
                ElseIf dCode = 8 Then
                    _lReceiptFinStatusID_NonInvoiceable = CType(dvParam(i)("ID"), Long)
                End If
            Next i
            ' Looked up directly rather than by scanning, since only one physical status is
            ' cached.
            _lReceiptPhysStatusID_Receipted = typConnection.prmParameters.GetParamID("STOCK_ORDER_STATUS", ManageParameters.SearchParam_Types.NumField1, "2", ManageParameters.SearchParam_SortByTypes.ID)

            'Service Charge Status ID's
            dvParam = typConnection.prmParameters.GetParamDataView("SERVICE_CHARGE_STATUS", True, False)
            For i = 0 To dvParam.Count - 1
                ' Rows with codes 1 or 7 fall through every branch and are ignored.
                dCode = Val(dvParam(i)("NumField1").ToString)
                If dCode = 2 Then
                    _lServChargeFinStatusID_Priced = CType(dvParam(i)("ID"), Long)
                ElseIf dCode = 3 Then
                    _lServChargeFinStatusID_ReadyForInvoice = CType(dvParam(i)("ID"), Long)
                ElseIf dCode = 4 Then
                    _lServChargeFinStatusID_PreInvoice = CType(dvParam(i)("ID"), Long)
                ElseIf dCode = 5 Then
                    _lServChargeFinStatusID_Invoiced = CType(dvParam(i)("ID"), Long)
                ElseIf dCode = 6 Then
                    _lServChargeFinStatusID_Cancelled = CType(dvParam(i)("ID"), Long)
                ElseIf dCode = 8 Then
                    _lServChargeFinStatusID_NonInvoiceable = CType(dvParam(i)("ID"), Long)
                End If
            Next i

            'Service Credit Status ID's
            dvParam = typConnection.prmParameters.GetParamDataView("SERVICE_CREDIT_STATUS", True, False)
            For i = 0 To dvParam.Count - 1
                ' Same code-to-field mapping as the service charge loop above.
                dCode = Val(dvParam(i)("NumField1").ToString)
                If dCode = 2 Then
                    _lServCreditFinStatusID_Priced = CType(dvParam(i)("ID"), Long)
                ElseIf dCode = 3 Then
                    _lServCreditFinStatusID_ReadyForInvoice = CType(dvParam(i)("ID"), Long)
                ElseIf dCode = 4 Then
                    _lServCreditFinStatusID_PreInvoice = CType(dvParam(i)("ID"), Long)
                ElseIf dCode = 5 Then
                    _lServCreditFinStatusID_Invoiced = CType(dvParam(i)("ID"), Long)
                ElseIf dCode = 6 Then
                    _lServCreditFinStatusID_Cancelled = CType(dvParam(i)("ID"), Long)
                ElseIf dCode = 8 Then
                    _lServCreditFinStatusID_NonInvoiceable = CType(dvParam(i)("ID"), Long)
                End If
            Next i
        Catch ex As Exception
            ' The exception is reported and not rethrown. The caller carries on, and the fields
            ' set before the failure keep their values, for example a DBNull ID that fails the
            ' Long conversion, except the load flag, which is cleared so the next call reloads.
            ' Fields not yet reached stay 0.
            _lCustOrdFinStatusID_PreInvoice = 0
            ' Passes the method name and a critical message style to the connection's error
            ' handler.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
End Class
