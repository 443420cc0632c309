''' <summary>
''' The code lists of finance, orders, services and the shared classes that src/ reads by an enum value ship with
''' db/schema.sql: on a fresh database each member of each list's enum is found, through the list's own lookup class
''' where it has one, and no test inserts them.
''' </summary>
Public Class CodeListsFinanceOrdersServicesTests

    ''' <summary>Marks a module installed, as a site does on the shipped ICS_SYSTEM_MODULE row (FlagField1 1).</summary>
    Friend Shared Sub InstallModule(ByVal typConnection As clsConnectionVars, ByVal eModule As ICS_Enums.enumICSModules)
        ' The WHERE clause picks the ICS_SYSTEM_MODULE row whose NumField1 holds the module's enum
        ' value. Assert.True fails the calling test if ExecSQL reports failure.
        Assert.True(typConnection.dbcConnector.ExecSQL("UPDATE [Param] SET [FlagField1] = 1 WHERE [Param] = 'ICS_SYSTEM_MODULE' AND [NumField1] = @Module",
                                                       New Hashtable From {{"@Module", CInt(eModule)}}))
    End Sub

    ''' <summary>
    ''' Packs one MemberData case in the order of the theory's parameters. When fnLookup is Nothing,
    ''' the list is checked only through clsParamVar by NumField1.
    ''' </summary>
    Private Shared Function Row(ByVal sParam As String, ByVal tEnum As Type, Optional ByVal fnLookup As Func(Of Integer, clsConnectionVars, String) = Nothing) As Object()
        Return {sParam, tEnum, fnLookup}
    End Function

    ''' <summary>Each list, its enum and, where src/ has one, the lookup class that gives a member's row ID.</summary>
    Public Shared Iterator Function Lists() As IEnumerable(Of Object())
        ' Each Yield becomes its own theory case under MemberData, so each list passes or fails
        ' separately.
        Yield Row("BANK_RECONCILIATION_STATUS", GetType(eBankReconciliationStatus))
        Yield Row("RECONCILIATION_EXTRA_STATUS", GetType(eReconciliationExtraStatus))
        Yield Row("RECONCILIATION_EXTRA_TYPE", GetType(eReconciliationExtraType))
        Yield Row("BAS_PERIOD_STATUS", GetType(eBAS_PeriodStatus))
        ' Each lookup adapts its class's own signature to (enum value, connection) and returns the
        ' row ID as text. Argument order and the ReturnTypes argument differ from class to class.
        Yield Row("CHEQUE_STATUS", GetType(eChequeStatus), Function(i, t) clsChequeStatusVar.GetValue(CType(i, eChequeStatus), t))
        Yield Row("CREDITOR_TXN_RECORD_TYPE", GetType(eCreditorTransactionRecordType))
        Yield Row("DEBTOR_TXN_RECORD_TYPE", GetType(eDebtorTransactionRecordType))
        Yield Row("DIRECTDEBITREGISTER_STATUS", GetType(eDirectDebitRegisterStatus))
        Yield Row("GL_PERIOD_STATUS", GetType(eGL_Period_Status))
        Yield Row("GL_ACCOUNT_TYPE", GetType(eGLAccountType))
        Yield Row("GST_PAYMENT_METHOD", GetType(eGSTPaymentMethod))
        Yield Row("JOURNAL_REVIEW_PROCESS_STATUS", GetType(eJournalReviewProcessStatus))
        Yield Row("JOURNAL_TYPE", GetType(eJournalType))
        Yield Row("PAYMENT_TYPE", GetType(ePaymentType), Function(i, t) clsPaymentTypeVar.GetPaymentType(CType(i, ePaymentType), ManageParameters.ReturnTypes.ID, t))
        Yield Row("PAYMENT_STATUS", GetType(clsPaymentStatusVar.ePaymentStatus), Function(i, t) New clsPaymentStatusVar(t).GetValue(CType(i, clsPaymentStatusVar.ePaymentStatus), ManageParameters.ReturnTypes.ID))
        Yield Row("PROMPT_PAYMENT_STATUS", GetType(ePromptPaymentStatus), Function(i, t) clsPromptPaymentStatusVar.GetValue(CType(i, ePromptPaymentStatus), t))
        Yield Row("STOCK_TRANSACTION_TYPE", GetType(StockTransType))
        Yield Row("WTAX_PAYERTYPE", GetType(eWTPayerType))
        Yield Row("WTAX_TYPE", GetType(eWTTaxType))
        Yield Row("DEBTOR_ACCOUNT_STATUS", GetType(EnumDebtorAccountStatus), Function(i, t) New clsDebtorAccountStatusVar(t).GetValue(CType(i, EnumDebtorAccountStatus), ManageParameters.ReturnTypes.ID, t))
        Yield Row("INVOICE_METHOD", GetType(eInvoiceMethod), Function(i, t) clsInvoiceMethodVar.GetValue(CType(i, eInvoiceMethod), t, ManageParameters.ReturnTypes.ID))
        ' GetStatusID returns a number, so CStr makes it comparable with the text form of the ID
        ' that clsParamVar finds.
        Yield Row("SALES_ORDER_FINANCIAL_STATUS", GetType(eSalesOrdFinancialStatus), Function(i, t) CStr(clsSalesOrderFinancialStatusVariables.GetStatusID(CType(i, eSalesOrdFinancialStatus), t)))
        Yield Row("POS_ATTRIBUTE_REFERENCE", GetType(ePOSAttributeReference))
        Yield Row("PRINT_REQUEST_DOCUMENT_TYPE", GetType(EnumPrintRequestDocumentType))
        Yield Row("SALES_PRICE_FIELD", GetType(eSalesPriceField), Function(i, t) clsSalesPriceFieldVar.GetValue(CType(i, eSalesPriceField), t, ManageParameters.ReturnTypes.ID))
        Yield Row("EMAILLOG_STATUS", GetType(EnumEmailLogStatus), Function(i, t) clsEmailLogHeaderStatusVar.GetValue(CType(i, EnumEmailLogStatus), t, ManageParameters.ReturnTypes.ID))
        Yield Row("EMAILLOGDETAIL_STATUS", GetType(EnumEmailLogDetailStatus), Function(i, t) clsEmailLogLineStatusVar.GetValue(CType(i, EnumEmailLogDetailStatus), t))
        Yield Row("EMAILLOG_RUN_TYPE", GetType(EnumEmailLogRunType), Function(i, t) clsEmailLogRunTypeVar.GetValue(CType(i, EnumEmailLogRunType), t, ManageParameters.ReturnTypes.ID))
        Yield Row("EMAILLOGDETAIL_RUN_TYPE", GetType(EnumEmailLogDetailRunType), Function(i, t) clsEmailLogDetailRunTypeVar.GetValue(CType(i, EnumEmailLogDetailRunType), t, ManageParameters.ReturnTypes.ID))
        Yield Row("EMAILING_TYPE", GetType(eEmailingType))
        Yield Row("CRM_STATUS", GetType(eCRM_Status))
        Yield Row("CRM_NOTES_TYPE", GetType(CRM_NotesType))
        Yield Row("DOC_STORAGE_REF_TYPE", GetType(e_DocumentStorage_RefType))
        Yield Row("DOC_STORAGE_DOC_TYPE", GetType(e_DocumentStorage_DocType))
        Yield Row("FIELD_VALIDATION_TYPE", GetType(eFieldValidationType))
        Yield Row("FORM_MODIFIER_CONTEXT", GetType(eFormModifierContext))
        Yield Row("ICS_FORMS_REPORT_DESTINATION", GetType(enumICSFormsOutputDestination))
        Yield Row("ICS_FORMS_REPORT_FORMAT", GetType(enumICSFormsReportFormat))
        Yield Row("ICS_FORMS_REPORT_ITEM", GetType(enumICSFormsReportItem))
        Yield Row("IMAGE_DOCUMENT_TYPE", GetType(eImageDocType))
        Yield Row("IMAGE_FORMAT", GetType(eImageFormat))
        Yield Row("MANIFEST_SMS_STATUS", GetType(EnumManifestSmsStatus))
        Yield Row("TEMPLATE_GROUP", GetType(EnumTemplateGroup))
        Yield Row("TELEPHONE_TYPE", GetType(TelephoneType), Function(i, t) clsTelephoneVar.GetValue(CType(i, TelephoneType), t))
        Yield Row("TYREREPAIR_STATUS", GetType(eTyreRepairStatus), Function(i, t) clsTyreRepairStatusVar.GetValue(CType(i, eTyreRepairStatus), ManageParameters.ReturnTypes.ID, t))
        Yield Row("TASKPREVFOLLMONTH", GetType(eTaskPrevFollMonth))
        Yield Row("COST_DISPLAY_METHOD", GetType(EnumCostDiplayMethod), Function(i, t) clsCostDisplayMethodVar.GetValue(CType(i, EnumCostDiplayMethod), t))
        Yield Row("ICS_SYSTEM_MODULE", GetType(ICS_Enums.enumICSModules))
        Yield Row("SHORT_MONTH_DAY_ACTION", GetType(eShortMonthDayAction))
        Yield Row("PRICING_TABLE_TYPE_ENUM", GetType(Pricing.enumPricingTableType))
        Yield Row("SUPPORT_STATUS", GetType(ICS_Enums.eSupportStatus), Function(i, t) clsSupport_StatusVariables.GetStatus(CType(i, ICS_Enums.eSupportStatus), ManageParameters.ReturnTypes.ID, t))
        Yield Row("SUPPORT_FIN_STATUS", GetType(ICS_Enums.eSupportFinancialStatus), Function(i, t) clsSupport_FinStatusVariables.GetStatus(CType(i, ICS_Enums.eSupportFinancialStatus), ManageParameters.ReturnTypes.ID, t))
    End Function

    ''' <summary>
    ''' The theory runs once for each row from Lists.
    ''' </summary>
    <Theory>
    <MemberData(NameOf(Lists))>
    Public Sub EachMemberOfTheEnumHasItsOwnShippedRow(ByVal sParam As String, ByVal tEnum As Type, ByVal fnLookup As Func(Of Integer, clsConnectionVars, String))
        ' Each case gets its own connection from TestDatabase.Connect.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' These three classes are initialised or loaded from this connection before any lookup
        ' runs. This is done in every case, whatever list the case is checking.
        clsTyreRepairStatusVar.Initialise(typConnection)
        clsSupport_StatusVariables.LoadData(typConnection)
        clsSupport_FinStatusVariables.LoadData(typConnection)
        ' A mask of other members (the destinations' RealOutputs) is no row of its own.
        Dim iValues() As Integer = [Enum].GetValues(tEnum).Cast(Of Object).Select(Function(o) Convert.ToInt32(o)).Distinct().
            Where(Function(i) Not (tEnum Is GetType(enumICSFormsOutputDestination) AndAlso i = enumICSFormsOutputDestination.RealOutputs)).ToArray()
        ' Collects the row ID of each distinct value so that shared rows can be counted at the
        ' end.
        Dim lIDs As New List(Of Long)

        For Each iValue As Integer In iValues
            ' Finds the row of this list whose NumField1 holds the member's integer value.
            Dim lID As Long = clsParamVar.GetID(typConnection, sParam, iValue, ManageParameters.ReturnTypes.NumField1)
            ' A positive ID counts as found. The failure message names the member that has no row.
            Assert.True(lID > 0, sParam & " has no row for " & [Enum].GetName(tEnum, iValue))
            ' Compares as text because lookups return strings, so the list's own reader must land
            ' on the same row as clsParamVar.
            If fnLookup IsNot Nothing Then Assert.Equal(lID.ToString, fnLookup(iValue, typConnection))
            lIDs.Add(lID)
        Next

        ' Checks that no two values share a row. For example, an enum with three distinct values
        ' must give three different IDs, so two members mapped to one row leave only two.
        Assert.Equal(iValues.Length, lIDs.Distinct().Count())
        ' The list must hold exactly as many rows as the enum has distinct values. One extra
        ' shipped row makes the count one too high.
        Assert.Equal(iValues.Length, clsParamVar.GetParamDataView(typConnection, sParam, False, False).Count)
        ' An empty history means no reader reported an error during the lookups.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' Both numbers are marked as default, so only the telephone type can decide which number is
    ''' returned.
    ''' </summary>
    <Fact>
    Public Sub ThePartysDefaultFaxIsTheDefaultNumberOfTheShippedFaxType()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The type IDs come from the shipped TELEPHONE_TYPE rows through clsTelephoneVar. CLng
        ' converts its text result for TelephoneTypeID.
        Dim typNumbers() As cls_Telephone = {
            New cls_Telephone With {.TelephoneTypeID = CLng(clsTelephoneVar.GetValue(TelephoneType.Telephone, typConnection)), .TelephoneNo = "02 9999 0000", .IsDefault = 1},
            New cls_Telephone With {.TelephoneTypeID = CLng(clsTelephoneVar.GetValue(TelephoneType.Fax, typConnection)), .TelephoneNo = "02 9999 0001", .IsDefault = 1}}

        ' Asking for the fax must return the fax number even though the telephone number comes
        ' first and is also marked as default.
        Assert.Equal("02 9999 0001", clsTelephone.GetDefaultPhoneFax(typNumbers, TelephoneType.Fax, typConnection))
        Assert.Equal("02 9999 0000", clsTelephone.GetDefaultPhoneFax(typNumbers, TelephoneType.Telephone, typConnection))
        ' Both lookups of the shipped types must finish without recording an error.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>
    ''' The fax is listed first this time, so taking the first default number without checking its
    ''' type would return the wrong one.
    ''' </summary>
    <Fact>
    Public Sub ThePartysDefaultTelephoneIsNotTheDefaultFaxListedBeforeIt()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim typNumbers() As cls_Telephone = {
            New cls_Telephone With {.TelephoneTypeID = CLng(clsTelephoneVar.GetValue(TelephoneType.Fax, typConnection)), .TelephoneNo = "02 9999 0001", .IsDefault = 1},
            New cls_Telephone With {.TelephoneTypeID = CLng(clsTelephoneVar.GetValue(TelephoneType.Telephone, typConnection)), .TelephoneNo = "02 9999 0000", .IsDefault = 1}}

        ' Only the entry whose type is Telephone may answer, so the fax number listed before it is
        ' skipped.
        Assert.Equal("02 9999 0000", clsTelephone.GetDefaultPhoneFax(typNumbers, TelephoneType.Telephone, typConnection))
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
