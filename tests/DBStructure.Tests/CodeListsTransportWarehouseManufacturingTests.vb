''' <summary>
''' The code lists that transport, warehouse and manufacturing read by an enum member's value ship with the schema: on a
''' fresh database each member has one row of its own, and the list's reader (its Var class where src/ has one, else
''' clsParamVar by NumField1, by Value or by Code, as the readers look it up) answers with that row.
''' </summary>
Public Class CodeListsTransportWarehouseManufacturingTests

    ''' <summary>The Var class that reads a list, by list: the ID of the row of an enum member's value, as text.</summary>
    Private Shared ReadOnly VarReaders As New Dictionary(Of String, Func(Of Integer, clsConnectionVars, String)) From {
        {"CONSIGNMENT_CREDIT_STATUS", Function(i, c) clsConsignCreditStatusVar.GetData(CType(i, e_ConsignCreditStatus), c, ManageParameters.ReturnTypes.ID)},
        {"CONSIGN_FIN_STATUS", Function(i, c) clsConsignmentFinancialStatusVar.GetValue(CType(i, eConsignFinStatus), ManageParameters.ReturnTypes.ID, c)},
        {"CONSIGN_OPER_STATUS", Function(i, c) clsConsignmentStatusVar.GetValue(CType(i, eConsignOperStatus), ManageParameters.ReturnTypes.ID, c)},
        {"COST_UPDATE_METHOD", Function(i, c) clsCostUpdateMethodVar.GetValue(CType(i, eCostUpdateMethod), c, ManageParameters.ReturnTypes.ID)},
        {"CUSTOMER_ORDER_PHYSICAL_STATUS", Function(i, c) CStr(clsCustomerOrderPhysicalStatusVariables.GetStatusID(CType(i, eCustOrdPhysicalStatus), c))},
        {"EXPORT_MAILING_TYPE", Function(i, c) clsEmailAndExportTypeVar.GetValue(CType(i, EnumEmailAndExportType), c)},
        {"FATIGUE_REASON", Function(i, c) clsFatigueReasonVar.GetValue(CType(i, eFatigueReason), c, ManageParameters.ReturnTypes.ID)},
        {"INTERVAL", Function(i, c) clsIntervalVar.GetValue(CType(i, EnumIntervalType), c)},
        {"ROUTE_CODE_LINE_TYPE", Function(i, c) clsRouteTypeVar.GetValue(CType(i, RouteTypeEnum), c)},
        {"ROUTING_OPERATION_TYPE", Function(i, c) clsRoutingOperationTypeVar.GetValue(CType(i, eRoutingOperationType), c, ManageParameters.ReturnTypes.ID)},
        {"SALES_ORDER_PHYSICAL_STATUS", Function(i, c) CStr(clsSalesOrderPhysicalStatusVariables.GetStatusID(CType(i, eSalesOrdPhysicalStatus), c))},
        {"SUBCONTRACTOR_PAYMENT_STATUS", Function(i, c) clsSubcontractorPaymentStatusVar.GetValue(CType(i, eSubcontractorPaymentStatus), ManageParameters.ReturnTypes.ID, c)},
        {"SUBCONTRACTOR_WORKING_TYPE", Function(i, c) CStr(If(i = eSubcontractorWorkingType.Pickup, New clsSubcontractorVar(c).lWorkingTypeID_Pickup, New clsSubcontractorVar(c).lWorkingTypeID_Delivery))},
        {"TRIP_PLAN_BREAK_TYPE", Function(i, c) clsTripPlanBreakTypeVar.GetValue(CType(i, eTripPlanBreakType), c, ManageParameters.ReturnTypes.ID)},
        {"TRIP_PLAN_STATUS", Function(i, c) clsTripPlanStatusVar.GetValue(CType(i, eTripPlanStatus), c, ManageParameters.ReturnTypes.ID)},
        {"VEHICLE_STATUS", Function(i, c) clsVehicleStatusVar.GetValue(CType(i, eFleetStatus), c)},
        {"WELNEVIK_REGISTER_STATUS", Function(i, c) New clsWELNEVIKRegisterStatusVar(c).GetValue(CType(i, eWELNEVIKRegisterStatus), ManageParameters.ReturnTypes.ID, c)},
        {"WMS_BIN_LOCATION_TYPE", Function(i, c) CStr(clsBinLocationTypeVar.GetID(CType(i, BinLocationType), c))},
        {"WORK_DIARY_STATUS", Function(i, c) clsWorkDiaryStatusVar.GetValue(CType(i, eWorkDiaryStatus), c, ManageParameters.ReturnTypes.ID)}}

    ''' <summary>The one shipped row of a list whose NumField1 holds the value; asserts there is exactly one.</summary>
    Private Shared Function ShippedRow(typConnection As clsConnectionVars, sList As String, iValue As Integer) As Long
        ' Both the list name and the value are passed as parameters, matching rows on Param and
        ' NumField1.
        Dim tblRows As DataTable = typConnection.dbcConnector.GetDataTable("SELECT [ID] FROM [Param] WHERE [Param] = @List AND [NumField1] = @Value", New Hashtable From {{"@List", sList}, {"@Value", iValue}})
        ' Assert.Single fails when there are no matching rows or more than one, so a missing or
        ' duplicated value fails here. The first column of the single row is the ID.
        Return CLng(Assert.Single(tblRows.Rows.Cast(Of DataRow))(0))
    End Function

    ''' <summary>Asserts that the list's readers find the row of the value: its Var class or clsParamVar by NumField1, and by Value and Code where src/ reads those.</summary>
    Private Shared Sub AssertReadersFind(typConnection As clsConnectionVars, sList As String, iValue As Integer, lRowID As Long, bByValue As Boolean, bCodeIsNumber As Boolean)
        ' The list and value, such as "INTERVAL 3", label every assertion below so that a failure
        ' shows which pair failed.
        Dim sContext As String = sList & " " & iValue
        Dim fnReader As Func(Of Integer, clsConnectionVars, String) = Nothing
        ' When the list has a Var class in VarReaders, that reader is checked instead of
        ' clsParamVar by NumField1. It returns text, so the ID is compared as a string.
        If VarReaders.TryGetValue(sList, fnReader) Then
            Assert.True(lRowID.ToString = fnReader(iValue, typConnection), sContext)
        Else
            Assert.True(lRowID = clsParamVar.GetID(typConnection, sList, iValue, ManageParameters.ReturnTypes.NumField1), sContext)
        End If
        ' When bByValue is set, the call without a ReturnTypes argument, labelled "by Value", must
        ' also reach the same row.
        If bByValue Then Assert.True(lRowID = clsParamVar.GetID(typConnection, sList, iValue), sContext & " by Value")
        ' When bCodeIsNumber is set, the value is searched as Code text, so value 5 is looked up
        ' as "5", sorted by ID. The result must be the same row.
        If bCodeIsNumber Then Assert.True(lRowID = CLng(typConnection.prmParameters.GetParamID(sList, ManageParameters.SearchParam_Types.Code, CStr(iValue), ManageParameters.SearchParam_SortByTypes.ID)), sContext & " by Code")
    End Sub

    ''' <summary>
    ''' The arguments are the list, its enum, the by-Value flag, the Code flag, and a
    ''' comma-separated list of member names to skip. For example, CONSIGN_FIN_STATUS skips
    ''' NoChange.
    ''' </summary>
    <Theory>
    <InlineData("ASSET_TRANSACTION_TYPE", GetType(eAssetTransactionType), False, True, "")>
    <InlineData("BARCODE_SCAN_ACTION", GetType(eBarcodeScanAction), True, False, "")>
    <InlineData("BATCH_PICK_JOB_STATUS", GetType(eBatchPickJobStatus), True, False, "")>
    <InlineData("CHASSIS_STATUS", GetType(eChassisStatus), True, False, "")>
    <InlineData("CONSIGNMENT_CREDIT_STATUS", GetType(e_ConsignCreditStatus), False, False, "")>
    <InlineData("CONSIGNMENT_NUMBER_STATUS", GetType(eConsignmentNumberStatus), False, False, "")>
    <InlineData("CONSIGN_FIN_STATUS", GetType(eConsignFinStatus), True, False, "NoChange")>
    <InlineData("CONSIGN_OPER_STATUS", GetType(eConsignOperStatus), True, False, "")>
    <InlineData("COST_UPDATE_METHOD", GetType(eCostUpdateMethod), False, False, "")>
    <InlineData("CUSTOMER_ORDER_FINANCIAL_STATUS", GetType(eCustOrdFinancialStatus), False, False, "")>
    <InlineData("CUSTOMER_ORDER_PHYSICAL_STATUS", GetType(eCustOrdPhysicalStatus), True, False, "")>
    <InlineData("DATA_TYPE", GetType(enumDataType), True, False, "NotAssigned")>
    <InlineData("DEF_DISPLAY_IN_TREE", GetType(clsParamVar.Products), False, False, "")>
    <InlineData("DOCUMENT_REF_TYPE", GetType(eDocumentReferenceType), False, True, "")>
    <InlineData("DWZ_INPUT_DATASOURCE_TYPE", GetType(enumDWZInputDataSourceType), False, False, "Unknown")>
    <InlineData("EXPORT_MAILING_TYPE", GetType(EnumEmailAndExportType), False, False, "Unknown")>
    <InlineData("FATIGUE_REASON", GetType(eFatigueReason), False, False, "Unknown")>
    <InlineData("FATIGUE_SCHEME", GetType(eFatigueScheme), False, False, "")>
    <InlineData("FUEL_TRANSACTION_STATUS", GetType(eFuelTransactionStatus), False, False, "")>
    <InlineData("ICS_FIELD", GetType(eICSField), True, False, "")>
    <InlineData("ICS_FORMS_TYPE", GetType(enumICSFormsType), True, False, "Unknown")>
    <InlineData("IMPORT_TEMPLATE_COLUMN_TYPE", GetType(clsImport.enumImportTemplateColumnType), False, False, "")>
    <InlineData("INTERVAL", GetType(EnumIntervalType), False, False, "")>
    <InlineData("INVOICE_RECORD_TYPE", GetType(eInvoiceRecordType), False, False, "All")>
    <InlineData("MANIFEST_STATUS", GetType(e_ManifestStatus), True, True, "")>
    <InlineData("MFG_JOB_STATUS", GetType(ICS_Enums.MFG_JOB_STATUS), True, False, "")>
    <InlineData("ODOMETER_READ_TYPE", GetType(eOdomReadingType), False, False, "")>
    <InlineData("OFFSITE_TYPE", GetType(eOffsiteType), True, False, "")>
    <InlineData("PALLET_TRACK_REFERENCE_TYPE", GetType(ePalletTrackingReferenceType), False, False, "")>
    <InlineData("PREDELIVERY_CONFIRM_RESULT", GetType(clsPreDeliveryConfirmation.enumResult), False, False, "")>
    <InlineData("RECORD_LOCK_TYPE", GetType(eRecordLockType), False, True, "")>
    <InlineData("ROUTE_CODE_LINE_TYPE", GetType(RouteTypeEnum), False, False, "")>
    <InlineData("ROUTING_OPERATION_TYPE", GetType(eRoutingOperationType), False, False, "")>
    <InlineData("SALES_ORDER_PHYSICAL_STATUS", GetType(eSalesOrdPhysicalStatus), True, True, "")>
    <InlineData("SERVICE_CHARGE_STATUS", GetType(e_ServiceChargeStatus), False, False, "")>
    <InlineData("SERVICE_CREDIT_STATUS", GetType(e_ServiceCreditStatus), False, False, "")>
    <InlineData("STOCKTAKE_STATUS", GetType(eStocktakeStatus), True, False, "")>
    <InlineData("STOCK_DISTRIBUTION_DOC_TYPE", GetType(eStockDistributionType), False, False, "")>
    <InlineData("STOCK_ORDER_STATUS", GetType(StockOrderStatus), True, False, "")>
    <InlineData("STORAGE_CALC_TYPE", GetType(eStorageCalcType), False, False, "")>
    <InlineData("SUBCONTRACTOR_PAYMENT_STATUS", GetType(eSubcontractorPaymentStatus), False, False, "")>
    <InlineData("SUBCONTRACTOR_WORKING_TYPE", GetType(eSubcontractorWorkingType), False, False, "")>
    <InlineData("TRACEABLE_WHEN", GetType(eTraceableWhen), False, False, "")>
    <InlineData("TRACKING_LOCATION", GetType(e_LocationReferenceType), True, True, "")>
    <InlineData("TRACKING_STATUS", GetType(e_TrackingStatus), True, False, "Default_Status")>
    <InlineData("TRIP_PLAN_BREAK_TYPE", GetType(eTripPlanBreakType), False, False, "")>
    <InlineData("TRIP_PLAN_STATUS", GetType(eTripPlanStatus), False, False, "")>
    <InlineData("UOM_TYPE", GetType(eUOMType), True, False, "Unknown")>
    <InlineData("VEHICLE_STATUS", GetType(eFleetStatus), True, False, "")>
    <InlineData("WELNEVIK_REGISTER_STATUS", GetType(eWELNEVIKRegisterStatus), False, False, "")>
    <InlineData("WMS_BIN_LOCATION_TYPE", GetType(BinLocationType), False, False, "")>
    <InlineData("WORK_DIARY_STATUS", GetType(eWorkDiaryStatus), False, False, "")>
    Public Sub EachMemberOfTheListsEnumIsAnsweredByItsShippedRow(sList As String, tEnum As Type, bByValue As Boolean, bCodeIsNumber As Boolean, sUnshipped As String)
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Unlike the finance lists, every member is checked here without removing aliases. A value
        ' shared by two members is therefore checked once for each of them.
        For Each oMember As Object In [Enum].GetValues(tEnum)
            ' Members named in sUnshipped are skipped, so no shipped row is required for them.
            If sUnshipped.Split(","c).Contains([Enum].GetName(tEnum, oMember)) Then Continue For
            Dim iValue As Integer = CInt(oMember)
            ' ShippedRow both finds the row and asserts that it is unique. The readers are then
            ' checked against that ID.
            AssertReadersFind(typConnection, sList, iValue, ShippedRow(typConnection, sList, iValue), bByValue, bCodeIsNumber)
        Next
        ' None of the readers may have reported an error for any member.
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>The values src/ reads by number where its enum has no member (or there is no enum).</summary>
    <Theory>
    <InlineData("ODOMETER_READ_TYPE", False, New Integer() {4})>
    <InlineData("PALLET_LOAD_STATUS", False, New Integer() {1, 2})>
    <InlineData("RECORD_LOCK_TYPE", True, New Integer() {31, 38, 39, 41, 59, 71, 109, 142, 153, 161, 164, 169, 174, 185, 202, 215})>
    <InlineData("REPAIRS_ITEM_STATUS", False, New Integer() {0, 1})>
    Public Sub EachNumberTheReadersNameIsAnsweredByItsShippedRow(sList As String, bCodeIsNumber As Boolean, iValues As Integer())
        ' These numbers have no enum member, so bByValue is always False here. Only
        ' RECORD_LOCK_TYPE adds the Code check.
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        For Each iValue As Integer In iValues
            ' The same checks as for the enum members: exactly one row for the number, found by
            ' its readers.
            AssertReadersFind(typConnection, sList, iValue, ShippedRow(typConnection, sList, iValue), False, bCodeIsNumber)
        Next
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    ''' <summary>The cancel finds the master batch's lock under its shipped lock type (RECORD_LOCK_TYPE NumField1 155), the one the planning screens lock it by.</summary>
    <Fact>
    Public Sub AMasterBatchOpenElsewhereIsNotCancelled()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim lResin As Long
        ' Builds a master batch and its resin through the helper from MasterBatchTests.
        Dim typMaster As cls_FML_MasterBatch = MasterBatchTests.NewMasterBatch(typConnection, lResin)
        ' The batch is inserted as the top-most master batch so that it can be locked and
        ' cancelled by its own ID.
        Assert.True(clsMasterBatch.InsertFML_MasterBatch(typMaster, Nothing, typConnection, bThisIsTheTopMostMB:=True))
        ' Locks the batch under the FML_MasterBatch lock type, which stands in for a screen that
        ' has it open.
        Assert.True(clsRecordLock.LockRecord(eRecordLockType.FML_MasterBatch, typMaster.ID, typConnection, "MB1"))

        ' The cancel must find the lock and refuse, returning False.
        Assert.False(clsMasterBatch.CancelMasterBatch(typMaster.ID, 0, typConnection, False))

        ' The status must still be the ID of the Entered row of MASTER_BATCH_STATUS, so the
        ' refused cancel changed nothing.
        Assert.Equal(clsParamVar.GetID(typConnection, "MASTER_BATCH_STATUS", eMasterBatchStatus.Entered, ManageParameters.ReturnTypes.NumField1), clsMasterBatch.GetFML_MasterBatch(typMaster.ID, typConnection, False).StatusID)
        ' The refusal is recorded in the history under the message code clsMasterBatch_3.
        Assert.Contains("clsMasterBatch_3", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
