Namespace Global.ClientSpecificInterface

    ''' <summary>
    ''' A client's own rules, handed to DBStructure by the calling program (Mod_GlobalVariables.
    ''' Initialise). GeneralLedger is the client's general-ledger object, which picks the GL account
    ''' and location of each distribution line; each client supplies its own. A program that
    ''' supplies none leaves it Nothing, and a distribution that needs it reports the failure
    ''' through the handler.
    ''' </summary>
    Public Class Library
        Public Property GeneralLedger As iGeneralLedger
    End Class

    ''' <summary>
    ''' The client's general-ledger rules, implemented by the calling program. Each Set... call fills
    ''' the GL account and location IDs of one kind of posting (ByRef) and returns False when the
    ''' client has none set up; each GetDistributionDetail_... call returns the distribution lines of
    ''' one document for the given document type, preview journal header and GL period.
    ''' </summary>
    Public Interface iGeneralLedger

        Function SetTradeCreditor_GLDetails(ByRef lGLAccountID As Long, ByRef lGLLocationID As Long) As Boolean
        Function SetTradeCreditors_ByCreditorGroup(ByVal lCreditorGroupID As Long, ByRef lGLAccountID As Long, ByRef lGLLocationID As Long) As Boolean
        Function SetForeignTradeCreditor_GLAccountID_GLLocationID(ByVal lCurrencyID As Long, ByRef lGLAccountID As Long, ByRef lGLLocationID As Long) As Boolean
        Function SetCreditorTax_GLDetails(ByRef lGLAccountID As Long, ByRef lGLLocationID As Long) As Boolean
        Function SetCreditorDisc_GLDetails(ByRef lGLAccountID As Long, ByRef lGLLocationID As Long) As Boolean
        Function SetCreditorService_GLDetails(ByRef lGLAccountID As Long, ByRef lGLLocationID As Long) As Boolean
        Function SetCredPayment_WTax_GLAccountID_GLLocationID(ByRef lGLAccountID As Long, ByRef lGLLocationID As Long) As Boolean
        Function SetCredPayment_AdjParam_GLAccountID_GLLocationID(ByVal lAdjustmentTypeID As Long, ByRef lGLAccountID As Long, ByRef lGLLocationID As Long) As Boolean
        Function SetForeignCurrencyRounding_GLAccountID_GLLocationID(ByRef lGLAccountID As Long, ByRef lGLLocationID As Long) As Boolean
        Function SetTradeDebtors_GLAccountID_GLLocationID(ByRef lGLAccountID As Long, ByRef lGLLocationID As Long) As Boolean
        Function SetTradeDebtors_ByCustGroup(ByVal lCustomerGroupID As Long, ByRef lGLAccountID As Long, ByRef lGLLocationID As Long) As Boolean
        Function SetForeignTradeDebtors_GLAccountID_GLLocationID(ByVal lCurrencyID As Long, ByRef lGLAccountID As Long, ByRef lGLLocationID As Long) As Boolean
        Function SetTax_GLAccountID_GLLocationID(ByRef lGLAccountID As Long, ByRef lGLLocationID As Long) As Boolean

        Function GetWarehouseLocationID(ByVal lWarehouseID As Long) As Long
        Function GetSalesLocationID(ByVal lOperatingDepotID As Long) As Long
        Function GetGLMatrixAccount(ByVal lGLMatrixAccountID As Long) As Long

        Function GetDistributionDetail_CashReceipt(ByVal lDocTypeID As Long, ByVal lJournalHeaderID As Long, ByVal lGLPeriodID As Long, ByVal typCashReceipt As DBStructure.cls_FMS_CashReceiptsHeader) As DBStructure.cls_FMS_DistributionDetail()
        Function GetDistributionDetail_CreditorPayments(ByVal lDocTypeID As Long, ByVal lJournalHeaderID As Long, ByVal lGLPeriodID As Long, ByVal typPayment As DBStructure.cls_FMS_CreditorPaymentsHeader) As DBStructure.cls_FMS_DistributionDetail()
        Function GetDistributionDetail_ConsInvoice(ByVal lDocTypeID As Long, ByVal lJournalHeaderID As Long, ByVal lGLPeriodID As Long, ByVal typInvoice As DBStructure.cls_FMS_InvoiceHeader) As DBStructure.cls_FMS_DistributionDetail()
        Function GetDistributionDetail_WMSInvoice(ByVal lDocTypeID As Long, ByVal lJournalHeaderID As Long, ByVal lGLPeriodID As Long, ByVal typInvoice As DBStructure.cls_FMS_InvoiceHeader) As DBStructure.cls_FMS_DistributionDetail()
        Function GetDistributionDetail_SalesOrderInvoice(ByVal lDocTypeID As Long, ByVal lJournalHeaderID As Long, ByVal lGLPeriodID As Long, ByVal typInvoice As DBStructure.cls_FMS_InvoiceHeader) As DBStructure.cls_FMS_DistributionDetail()
        Function GetDistributionDetail_Depreciation(ByVal lDocTypeID As Long, ByVal lJournalHeaderID As Long, ByVal lGLPeriodID As Long, ByVal dtMaxDate As Date, ByVal typAMSDistribution As DBStructure.cls_AMSDistribution) As List(Of DBStructure.cls_FMS_DistributionDetail)

    End Interface

End Namespace
