' Builds the text of SQL statements for the CustomerOrder table. From a cls_CustomerOrder object
' it makes a full INSERT and a full UPDATE; it also makes a SELECT of a fixed column list with a
' tail the caller supplies, and a guarded change of financial status. Each shared function only
' returns a string, and the caller runs it on the same clsConnectionVars. That object's
' dbcConnector formats strings and dates, and its chlHandler supplies the current user ID and
' reports errors. Values are spliced in by concatenation, so column and value lists must stay in
' step, and on any exception a function returns a call to LogCriticalError instead of the intended
' statement.
Imports System.Data.SqlClient

Partial Public Class clsCustomerOrder : Implements AdvancedTextBox.iGetDetails

    ''*******************************************************
    ''*******************************************************
    ''Inserts / Updates / Selects - Start
    ''*******************************************************
    ''*******************************************************

    ''-------------------------------------------------
    '''' <summary>
    '''' Creates SQL to Insert CustomerOrder
    '''' </summary>
    '''' <returns>String to do insert</returns>
    '''' <remarks></remarks>
    Public Overloads Shared Function GetSQL_Insert_CustomerOrder(ByVal typCustomerOrder As cls_CustomerOrder, ByVal typConnection As clsConnectionVars) As String
        ' The statement grows by appending fragments to strSQL, and each fragment brings its own
        ' leading space or comma so that pieces never run together: " ( " then "  [OrderNo] " then
        ' ", [BackOrderNo] " reads as ( [OrderNo], [BackOrderNo].
        Dim strSQL As String = ""

        ' The whole build sits inside one Try, so if reading any member of typCustomerOrder or
        ' typConnection throws, the Catch discards the partly built text rather than returning it.
        Try

            With typCustomerOrder
                ' The 78 column names listed here are paired with the 78 values in the VALUES list
                ' by position alone. Adding, removing or reordering a column means making the same
                ' change at the same place below, or values land in the wrong columns or the
                ' server rejects the count.
                strSQL = " INSERT INTO [CustomerOrder] "
                strSQL = strSQL & " ( "
                strSQL = strSQL & "  [OrderNo] "
                strSQL = strSQL & ", [BackOrderNo] "
                strSQL = strSQL & ", [OrderDate] "
                strSQL = strSQL & ", [PrincipalID] "
                strSQL = strSQL & ", [CustomerID] "
                strSQL = strSQL & ", [CustomerReference] "
                strSQL = strSQL & ", [Reference] "
                strSQL = strSQL & ", [CustomerPickupFlag] "
                strSQL = strSQL & ", [DestinationID] "
                strSQL = strSQL & ", [DestinationManAddress] "

                strSQL = strSQL & ", [DestinationName] "
                strSQL = strSQL & ", [DestinationAddressID] "
                strSQL = strSQL & ", [DestinationContactName] "
                strSQL = strSQL & ", [DestinationTelephoneNo] "
                strSQL = strSQL & ", [DestinationAreaID] "
                strSQL = strSQL & ", [DeliveryFlag] "
                strSQL = strSQL & ", [DeliveryDate] "
                strSQL = strSQL & ", [WarehouseID] "
                strSQL = strSQL & ", [DispatchBinID] "
                strSQL = strSQL & ", [OperationalStatusID] "
                strSQL = strSQL & ", [FinancialStatusID] "
                strSQL = strSQL & ", [Instructions] "
                strSQL = strSQL & ", [OrderPrinted] "
                strSQL = strSQL & ", [DespatchDockedPrinted] "
                strSQL = strSQL & ", [AllowPartialBackorders] "
                strSQL = strSQL & ", [Operator] "

                ' The four money columns SubTotal, TotalExtraCharges, Tax and TotalAmount take
                ' values formatted with the invariant culture in the VALUES list.
                strSQL = strSQL & ", [SubTotal] "
                strSQL = strSQL & ", [TotalExtraCharges] "
                strSQL = strSQL & ", [Tax] "
                strSQL = strSQL & ", [TotalAmount] "

                strSQL = strSQL & ", [Notes] "
                strSQL = strSQL & ", [UserDefined1] "
                strSQL = strSQL & ", [UserDefined2] "
                strSQL = strSQL & ", [UserDefined3] "
                strSQL = strSQL & ", [UserDefined4] "
                strSQL = strSQL & ", [LastUpdated] "
                strSQL = strSQL & ", [ChargeZoneID] "
                strSQL = strSQL & ", [DeliveryRunID] "
                strSQL = strSQL & ", [ConsignmentReference] "

                ' EnteredByID is taken from the order object, while LastUserID further on is
                ' filled from the connection handler, so the two can differ.
                strSQL = strSQL & ", [EnteredByID] "
                strSQL = strSQL & ", [SalesmanID] "
                strSQL = strSQL & ", [SalesAreaID] "
                strSQL = strSQL & ", [AssignedToID] "
                strSQL = strSQL & ", [DespatchDate] "
                strSQL = strSQL & ", [LastUserID] "
                strSQL = strSQL & ", [DateEntered] "
                strSQL = strSQL & ", [OrderImported] "
                strSQL = strSQL & ", [DeliveryRequired] "
                strSQL = strSQL & ", [IsImported] "
                strSQL = strSQL & ", [BulkPickSlipID] "
                strSQL = strSQL & ", [ExternalOrderType] "
                strSQL = strSQL & ", [ExternalInvoiceStatus] "
                strSQL = strSQL & ", [JobReference] "
                strSQL = strSQL & ", [ChargeTypeID] "
                strSQL = strSQL & ", [PickedByUserID] "
                strSQL = strSQL & ", [ConsignmentID] "
                strSQL = strSQL & ", [CustomerDocRef] "
                strSQL = strSQL & ", [ConfirmationFileTypeID] "
                strSQL = strSQL & ", [AllItemsScanned] "
                strSQL = strSQL & ", [ImportFileName] "
                strSQL = strSQL & ", [GradedStockOnly] "
                strSQL = strSQL & ", [GradeID] "
                strSQL = strSQL & ", [EDIPODResponseRequired] "

                strSQL = strSQL & ", [SpecialRequirements] "

                strSQL = strSQL & ", [ReleaseForPicking] "
                strSQL = strSQL & ", [WasPicked] "
                strSQL = strSQL & ", [OriginalDeliveryDate] "
                strSQL = strSQL & ", [SubcontractorID] "
                strSQL = strSQL & ", [SubcontractorChargeAccountID] "
                strSQL = strSQL & ", [SubcontractorCalcAccountID] "

                strSQL = strSQL & ", [ConsignmentDebtorID] "

                strSQL = strSQL & ", [OrderExportedFlag] "

                strSQL = strSQL & ", [NeedsReAllocationFlag] "

                strSQL = strSQL & ", [EDIResponsePrincipalWH] "
                strSQL = strSQL & ", [PickDateWanted] "

                strSQL = strSQL & ", [DriverID] "      ' Add drivers to deliveries

                strSQL = strSQL & ", [CarrierID] "
                strSQL = strSQL & ", [TrackingNumber] "
                strSQL = strSQL & " ) "
                strSQL = strSQL & " VALUES "
                strSQL = strSQL & " ( "
                ' OrderNo is written as an empty string literal rather than from .OrderNo, so
                ' whatever number the object holds is ignored on insert.
                strSQL = strSQL & "  '' "         'OrderNo - Trigger field
                ' Text and date members pass through the connector's Str2SQL and Date2SQL helpers,
                ' and their output is placed straight into the statement. ID members such as
                ' PrincipalID are concatenated with VB's default conversion and no quoting.
                strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.BackOrderNo)
                strSQL = strSQL & ", " & typConnection.dbcConnector.Date2SQL(.OrderDate)
                strSQL = strSQL & ", " & .PrincipalID
                strSQL = strSQL & ", " & .CustomerID
                strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.CustomerReference)
                strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.Reference)
                strSQL = strSQL & ", " & .CustomerPickupFlag
                strSQL = strSQL & ", " & .DestinationID
                strSQL = strSQL & ", " & .DestinationManAddress

                strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.DestinationName)
                strSQL = strSQL & ", " & .DestinationAddressID
                strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.DestinationContactName)
                strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.DestinationTelephoneNo)
                strSQL = strSQL & ", " & .DestinationAreaID

                ' CInt turns the member into a number before concatenation; for a Boolean member
                ' VB gives -1 for True and 0 for False, so the literal in the text is -1 or 0.
                strSQL = strSQL & ", " & CInt(.DeliveryFlag)
                strSQL = strSQL & ", " & typConnection.dbcConnector.Date2SQL(.DeliveryDate)
                strSQL = strSQL & ", " & .WarehouseID
                strSQL = strSQL & ", " & .DispatchBinID
                strSQL = strSQL & ", " & .OperationalStatusID
                strSQL = strSQL & ", " & .FinancialStatusID
                strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.Instructions)
                strSQL = strSQL & ", " & .OrderPrinted
                strSQL = strSQL & ", " & .DespatchDockedPrinted
                strSQL = strSQL & ", " & .AllowPartialBackorders
                strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.Operator)
                ' Money values use the invariant culture so the decimal separator is always a
                ' period. A SubTotal of 12.5 becomes 12.5, whereas a culture with a comma
                ' separator would give 12,5, which the VALUES list would read as two values and
                ' push every later column one place along.
                strSQL = strSQL & ", " & Convert.ToString(.SubTotal, System.Globalization.CultureInfo.InvariantCulture)
                strSQL = strSQL & ", " & Convert.ToString(.TotalExtraCharges, System.Globalization.CultureInfo.InvariantCulture)
                strSQL = strSQL & ", " & Convert.ToString(.Tax, System.Globalization.CultureInfo.InvariantCulture)
                strSQL = strSQL & ", " & Convert.ToString(.TotalAmount, System.Globalization.CultureInfo.InvariantCulture)
                strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.UserDefined1)
                strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.UserDefined2)
                strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.UserDefined3)
                strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.UserDefined4)
                ' LastUpdated is set by the database server's getdate() rather than the client
                ' clock; DateEntered further down also uses the server's GetDate(), so both
                ' creation stamps come from the server.
                strSQL = strSQL & ", " & "getdate() "

                strSQL = strSQL & ", " & .ChargeZoneID
                strSQL = strSQL & ", " & .DeliveryRunID
                strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.ConsignmentReference)
                strSQL = strSQL & ", " & .EnteredByID
                strSQL = strSQL & ", " & .SalesmanID
                strSQL = strSQL & ", " & .SalesAreaID
                strSQL = strSQL & ", " & .AssignedToID
                strSQL = strSQL & ", " & typConnection.dbcConnector.Date2SQL(.DespatchDate)
                ' LastUserID comes from the connection handler's current user, not from the order
                ' object, so the row records whoever runs the insert.
                strSQL = strSQL & ", " & typConnection.chlHandler.UserID
                strSQL = strSQL & ", " & "GetDate() "
                strSQL = strSQL & ", " & .OrderImported
                strSQL = strSQL & ", " & CInt(.DeliveryRequired)
                strSQL = strSQL & ", " & CInt(.IsImported)
                strSQL = strSQL & ", " & .BulkPickSlipID
                strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.ExternalOrderType)
                strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.ExternalInvoiceStatus)
                strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.JobReference)
                strSQL = strSQL & ", " & .ChargeTypeID
                strSQL = strSQL & ", " & .PickedByUserID
                strSQL = strSQL & ", " & .ConsignmentID
                strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.CustomerDocRef)
                strSQL = strSQL & ", " & .ConfirmationFileTypeID
                strSQL = strSQL & ", " & CInt(.AllItemsScanned)
                strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.ImportFileName)
                strSQL = strSQL & ", " & CInt(.GradedStockOnly)
                strSQL = strSQL & ", " & .GradeID
                strSQL = strSQL & ", " & CInt(.EDIPODResponseRequired)
                ' Flags from SpecialRequirements through WasPicked are converted with CInt like
                ' the earlier flags, while OrderImported above is concatenated as it stands
                ' without conversion.
                strSQL = strSQL & ", " & CInt(.SpecialRequirements)
                strSQL = strSQL & ", " & CInt(.ReleaseForPicking)
                strSQL = strSQL & ", " & CInt(.WasPicked)
                strSQL = strSQL & ", " & typConnection.dbcConnector.Date2SQL(.OriginalDeliveryDate)
                strSQL = strSQL & ", " & .SubcontractorID
                strSQL = strSQL & ", " & .SubcontractorChargeAccountID
                strSQL = strSQL & ", " & .SubcontractorCalcAccountID
                strSQL = strSQL & ", " & .ConsignmentDebtorID
                strSQL = strSQL & ", " & CInt(.OrderExportedFlag)
                strSQL = strSQL & ", " & CInt(.NeedsReAllocationFlag)
                ' The EDIResponsePrincipalWH column is filled from the PrincipalWHCode member; the
                ' names differ, so search for both when tracing this value.
                strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.PrincipalWHCode)
                strSQL = strSQL & ", " & typConnection.dbcConnector.Date2SQL(.PickDateWanted)
                strSQL = strSQL & ", " & .DriverID         ' Add drivers to deliveries

                strSQL = strSQL & ", " & .CarrierID
                strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.TrackingNumber)

                strSQL = strSQL & " ) "
            End With


        Catch Ex As Exception
            ' On failure the returned text becomes a call to LogCriticalError with this function's
            ' name, taken by reflection at run time, for example EXEC LogCriticalError
            ' 'GetSQL_Insert_CustomerOrder'. A caller that executes the result therefore logs the
            ' failure instead of sending a half-built INSERT.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"

            ' The handler is told about the exception with critical style, and the function then
            ' carries on to the Return. Callers get a string back either way rather than an
            ' exception.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)

        End Try
        Return strSQL

    End Function  'GetSQL_Insert_CustomerOrder

    ''-------------------------------------------------
    '''' <summary>
    '''' Creates SQL to update CustomerOrder
    '''' </summary>
    '''' <returns>String to update</returns>
    '''' <remarks></remarks>
    Public Overloads Shared Function GetSQL_Update_CustomerOrder(ByVal typCustomerOrder As cls_CustomerOrder, ByVal typConnection As clsConnectionVars) As String
        ' Builds a full-row UPDATE that sets every listed column from typCustomerOrder. Any column
        ' in the list is overwritten with whatever the object currently holds, so the object must
        ' be fully loaded before this is used.
        Dim strSQL As String = ""

        Try

            With typCustomerOrder
                ' Several columns the insert writes are absent from this SET list: OrderPrinted,
                ' DateEntered, ExternalOrderType, ExternalInvoiceStatus, EDIPODResponseRequired,
                ' ReleaseForPicking and OrderExportedFlag. An update made with this text leaves
                ' their stored values unchanged.
                strSQL = " UPDATE [CustomerOrder] "
                strSQL = strSQL & " SET "
                ' Unlike the insert, OrderNo is written from the object here, so the object's
                ' OrderNo replaces the stored one; load the row's current number into the object
                ' first to keep it.
                strSQL = strSQL & "  [OrderNo] = " & typConnection.dbcConnector.Str2SQL(.OrderNo)
                strSQL = strSQL & ", [BackOrderNo] = " & typConnection.dbcConnector.Str2SQL(.BackOrderNo)
                strSQL = strSQL & ", [OrderDate] = " & typConnection.dbcConnector.Date2SQL(.OrderDate)
                strSQL = strSQL & ", [PrincipalID] = " & .PrincipalID
                strSQL = strSQL & ", [CustomerID] = " & .CustomerID
                strSQL = strSQL & ", [CustomerReference] = " & typConnection.dbcConnector.Str2SQL(.CustomerReference)
                strSQL = strSQL & ", [Reference] = " & typConnection.dbcConnector.Str2SQL(.Reference)
                strSQL = strSQL & ", [CustomerPickupFlag] = " & .CustomerPickupFlag
                strSQL = strSQL & ", [DestinationID] = " & .DestinationID
                strSQL = strSQL & ", [DestinationManAddress] = " & .DestinationManAddress

                strSQL = strSQL & ", [DestinationName] = " & typConnection.dbcConnector.Str2SQL(.DestinationName)
                strSQL = strSQL & ", [DestinationAddressID] = " & .DestinationAddressID
                strSQL = strSQL & ", [DestinationContactName] = " & typConnection.dbcConnector.Str2SQL(.DestinationContactName)
                strSQL = strSQL & ", [DestinationTelephoneNo] = " & typConnection.dbcConnector.Str2SQL(.DestinationTelephoneNo)
                strSQL = strSQL & ", [DestinationAreaID] = " & .DestinationAreaID
                ' Same CInt conversion as in the insert, so a Boolean DeliveryFlag is written as
                ' -1 or 0.
                strSQL = strSQL & ", [DeliveryFlag] = " & CInt(.DeliveryFlag)
                strSQL = strSQL & ", [DeliveryDate] = " & typConnection.dbcConnector.Date2SQL(.DeliveryDate)
                strSQL = strSQL & ", [WarehouseID] = " & .WarehouseID
                strSQL = strSQL & ", [DispatchBinID] = " & .DispatchBinID
                strSQL = strSQL & ", [OperationalStatusID] = " & .OperationalStatusID
                strSQL = strSQL & ", [FinancialStatusID] = " & .FinancialStatusID
                strSQL = strSQL & ", [Instructions] = " & typConnection.dbcConnector.Str2SQL(.Instructions)
                strSQL = strSQL & ", [DespatchDockedPrinted] = " & .DespatchDockedPrinted
                strSQL = strSQL & ", [AllowPartialBackorders] = " & .AllowPartialBackorders
                strSQL = strSQL & ", [Operator] = " & typConnection.dbcConnector.Str2SQL(.Operator)
                ' Same invariant-culture formatting as in the insert, which keeps a period as the
                ' decimal separator; a comma would be read as the start of the next assignment in
                ' the SET list.
                strSQL = strSQL & ", [SubTotal] = " & Convert.ToString(.SubTotal, System.Globalization.CultureInfo.InvariantCulture)
                strSQL = strSQL & ", [TotalExtraCharges] = " & Convert.ToString(.TotalExtraCharges, System.Globalization.CultureInfo.InvariantCulture)
                strSQL = strSQL & ", [Tax] = " & Convert.ToString(.Tax, System.Globalization.CultureInfo.InvariantCulture)
                strSQL = strSQL & ", [TotalAmount] = " & Convert.ToString(.TotalAmount, System.Globalization.CultureInfo.InvariantCulture)
                strSQL = strSQL & ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                strSQL = strSQL & ", [UserDefined1] = " & typConnection.dbcConnector.Str2SQL(.UserDefined1)
                strSQL = strSQL & ", [UserDefined2] = " & typConnection.dbcConnector.Str2SQL(.UserDefined2)
                strSQL = strSQL & ", [UserDefined3] = " & typConnection.dbcConnector.Str2SQL(.UserDefined3)
                strSQL = strSQL & ", [UserDefined4] = " & typConnection.dbcConnector.Str2SQL(.UserDefined4)
                ' Each update stamps LastUpdated with server time, and LastUserID below comes from
                ' the handler's current user, whatever the object holds for those fields.
                strSQL = strSQL & ", [LastUpdated] = " & "getdate() "
                strSQL = strSQL & ", [ChargeZoneID] = " & .ChargeZoneID
                strSQL = strSQL & ", [DeliveryRunID] = " & .DeliveryRunID
                strSQL = strSQL & ", [ConsignmentReference] = " & typConnection.dbcConnector.Str2SQL(.ConsignmentReference)
                strSQL = strSQL & ", [EnteredByID] = " & .EnteredByID
                strSQL = strSQL & ", [SalesmanID] = " & .SalesmanID
                strSQL = strSQL & ", [SalesAreaID] = " & .SalesAreaID
                strSQL = strSQL & ", [AssignedToID] = " & .AssignedToID
                strSQL = strSQL & ", [DespatchDate] = " & typConnection.dbcConnector.Date2SQL(.DespatchDate)
                strSQL = strSQL & ", [LastUserID] = " & typConnection.chlHandler.UserID
                strSQL = strSQL & ", [OrderImported] = " & .OrderImported
                strSQL = strSQL & ", [DeliveryRequired] = " & CInt(.DeliveryRequired)
                strSQL = strSQL & ", [IsImported] = " & CInt(.IsImported)
                strSQL = strSQL & ", [BulkPickSlipID] = " & .BulkPickSlipID
                ' ExternalOrderType and ExternalInvoiceStatus are skipped between BulkPickSlipID
                ' and JobReference, so these two keep the values set at insert or by other
                ' statements.
                strSQL = strSQL & ", [JobReference] = " & typConnection.dbcConnector.Str2SQL(.JobReference)
                strSQL = strSQL & ", [ChargeTypeID] = " & .ChargeTypeID
                strSQL = strSQL & ", [PickedByUserID] = " & .PickedByUserID
                strSQL = strSQL & ", [ConsignmentID] = " & .ConsignmentID
                strSQL = strSQL & ", [CustomerDocRef] = " & typConnection.dbcConnector.Str2SQL(.CustomerDocRef)
                strSQL = strSQL & ", [ConfirmationFileTypeID] = " & .ConfirmationFileTypeID

                strSQL = strSQL & ", [AllItemsScanned] = " & CInt(.AllItemsScanned)
                strSQL = strSQL & ", [ImportFileName] = " & typConnection.dbcConnector.Str2SQL(.ImportFileName)
                strSQL = strSQL & ", [GradedStockOnly] = " & CInt(.GradedStockOnly)
                strSQL = strSQL & ", [GradeID] = " & .GradeID

                strSQL = strSQL & ", [SpecialRequirements] = " & CInt(.SpecialRequirements)
                strSQL = strSQL & ", [WasPicked] = " & CInt(.WasPicked)
                strSQL = strSQL & ", [OriginalDeliveryDate] = " & typConnection.dbcConnector.Date2SQL(.OriginalDeliveryDate)
                strSQL = strSQL & ", [SubcontractorID] = " & .SubcontractorID
                strSQL = strSQL & ", [SubcontractorChargeAccountID] = " & .SubcontractorChargeAccountID
                strSQL = strSQL & ", [SubcontractorCalcAccountID] = " & .SubcontractorCalcAccountID
                strSQL = strSQL & ", [ConsignmentDebtorID] = " & .ConsignmentDebtorID
                strSQL = strSQL & ", [NeedsReAllocationFlag] = " & CInt(.NeedsReAllocationFlag)
                ' As in the insert, this column takes the PrincipalWHCode member rather than a
                ' member of the same name.
                strSQL = strSQL & ", [EDIResponsePrincipalWH] = " & typConnection.dbcConnector.Str2SQL(.PrincipalWHCode)
                strSQL = strSQL & ", [PickDateWanted] = " & typConnection.dbcConnector.Date2SQL(.PickDateWanted)
                strSQL = strSQL & ", [DriverID] = " & .DriverID         ' Add drivers to deliveries

                strSQL = strSQL & ", [CarrierID] = " & .CarrierID
                strSQL = strSQL & ", [TrackingNumber] = " & typConnection.dbcConnector.Str2SQL(.TrackingNumber)
                ' The WHERE clause matches on ID alone; an order with ID 17 yields ... WHERE  [ID]
                ' = 17. If no row has that ID, the statement changes nothing and the server raises
                ' no error.
                strSQL = strSQL & " WHERE "
                strSQL = strSQL & " [ID] "
                strSQL = strSQL & " = "
                ' CStr gives the plain integer text of the ID, which needs no quoting in the
                ' comparison.
                strSQL = strSQL & CStr(.ID)

            End With

        Catch Ex As Exception
            ' Same fallback as the insert: the caller receives EXEC LogCriticalError
            ' 'GetSQL_Update_CustomerOrder' instead of an UPDATE.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)

        End Try

        Return strSQL

    End Function  'GetSQL_Update_CustomerOrder

    ''-------------------------------------------------
    '''' <summary>
    '''' Creates SQL to get CustomerOrder
    '''' </summary>
    '''' <returns>String to do select</returns>
    '''' <remarks></remarks>
    Public Overloads Shared Function GetSQL_CustomerOrder(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        ' The SELECT reads every column the insert writes and four more that neither the insert
        ' nor the update here sets: ID, PickSlipPrintCount, DespatchPrintCount and
        ' EDIPODResponseSent.
        Dim strSQL As String = ""

        Try

            ' ID is listed first and the rest follow in the same order as the insert's column
            ' list, with the four extra columns placed among them.
            strSQL = " SELECT "
            strSQL = strSQL & "  [ID] "
            strSQL = strSQL & ", [OrderNo] "
            strSQL = strSQL & ", [BackOrderNo] "
            strSQL = strSQL & ", [OrderDate] "
            strSQL = strSQL & ", [PrincipalID] "
            strSQL = strSQL & ", [CustomerID] "
            strSQL = strSQL & ", [CustomerReference] "
            strSQL = strSQL & ", [Reference] "
            strSQL = strSQL & ", [CustomerPickupFlag] "
            strSQL = strSQL & ", [DestinationID] "
            strSQL = strSQL & ", [DestinationManAddress] "
            strSQL = strSQL & ", [DestinationName] "
            strSQL = strSQL & ", [DestinationAddressID] "
            strSQL = strSQL & ", [DestinationContactName] "
            strSQL = strSQL & ", [DestinationTelephoneNo] "
            strSQL = strSQL & ", [DestinationAreaID] "
            strSQL = strSQL & ", [DeliveryFlag] "
            strSQL = strSQL & ", [DeliveryDate] "
            strSQL = strSQL & ", [WarehouseID] "
            strSQL = strSQL & ", [DispatchBinID] "
            strSQL = strSQL & ", [OperationalStatusID] "
            strSQL = strSQL & ", [FinancialStatusID] "
            strSQL = strSQL & ", [Instructions] "
            strSQL = strSQL & ", [OrderPrinted] "
            strSQL = strSQL & ", [DespatchDockedPrinted] "
            strSQL = strSQL & ", [AllowPartialBackorders] "
            strSQL = strSQL & ", [Operator] "
            strSQL = strSQL & ", [SubTotal] "
            strSQL = strSQL & ", [TotalExtraCharges] "
            strSQL = strSQL & ", [Tax] "
            strSQL = strSQL & ", [TotalAmount] "
            strSQL = strSQL & ", [Notes] "
            strSQL = strSQL & ", [UserDefined1] "
            strSQL = strSQL & ", [UserDefined2] "
            strSQL = strSQL & ", [UserDefined3] "
            strSQL = strSQL & ", [UserDefined4] "
            strSQL = strSQL & ", [LastUpdated] "
            strSQL = strSQL & ", [ChargeZoneID] "
            strSQL = strSQL & ", [DeliveryRunID] "
            strSQL = strSQL & ", [ConsignmentReference] "
            strSQL = strSQL & ", [EnteredByID] "
            strSQL = strSQL & ", [SalesmanID] "
            strSQL = strSQL & ", [SalesAreaID] "
            strSQL = strSQL & ", [AssignedToID] "
            strSQL = strSQL & ", [DespatchDate] "
            strSQL = strSQL & ", [LastUserID] "
            strSQL = strSQL & ", [DateEntered] "
            strSQL = strSQL & ", [OrderImported] "
            strSQL = strSQL & ", [DeliveryRequired] "
            strSQL = strSQL & ", [IsImported] "
            strSQL = strSQL & ", [BulkPickSlipID] "
            strSQL = strSQL & ", [ExternalOrderType] "
            strSQL = strSQL & ", [ExternalInvoiceStatus] "
            strSQL = strSQL & ", [JobReference] "
            strSQL = strSQL & ", [ChargeTypeID] "
            strSQL = strSQL & ", [PickedByUserID] "
            strSQL = strSQL & ", [ConsignmentID] "
            strSQL = strSQL & ", [CustomerDocRef] "
            strSQL = strSQL & ", [ConfirmationFileTypeID] "
            strSQL = strSQL & ", [AllItemsScanned] "
            strSQL = strSQL & ", [ImportFileName] "
            strSQL = strSQL & ", [GradedStockOnly] "
            strSQL = strSQL & ", [GradeID] "
            ' PickSlipPrintCount and DespatchPrintCount are only read here; the insert and update
            ' in this class never set them.
            strSQL = strSQL & ", [PickSlipPrintCount] "
            strSQL = strSQL & ", [DespatchPrintCount] "

            strSQL = strSQL & ", [EDIPODResponseRequired] "
            ' EDIPODResponseSent is read alongside EDIPODResponseRequired, but only the latter is
            ' written, and only by the insert.
            strSQL = strSQL & ", [EDIPODResponseSent] "

            strSQL = strSQL & ", [SpecialRequirements] "

            strSQL = strSQL & ", [ReleaseForPicking] "
            strSQL = strSQL & ", [WasPicked] "
            strSQL = strSQL & ", [OriginalDeliveryDate] "
            strSQL = strSQL & ", [SubcontractorID] "
            strSQL = strSQL & ", [SubcontractorChargeAccountID] "
            strSQL = strSQL & ", [SubcontractorCalcAccountID] "

            strSQL = strSQL & ", [ConsignmentDebtorID] "

            strSQL = strSQL & ", [OrderExportedFlag] "

            strSQL = strSQL & ", [NeedsReAllocationFlag] "

            strSQL = strSQL & ", [EDIResponsePrincipalWH] "
            strSQL = strSQL & ", [PickDateWanted] "

            strSQL = strSQL & ", [DriverID] "      ' Add drivers to deliveries

            strSQL = strSQL & ", [CarrierID] "
            strSQL = strSQL & ", [TrackingNumber] "
            ' The FROM fragment ends in a space, so a condition can be joined directly without a
            ' separator of its own.
            strSQL = strSQL & " FROM [CustomerOrder] "
            ' sCondition is appended word for word with nothing added, so it must carry its own
            ' keyword. For example "WHERE [ID] = 42" gives ... FROM [CustomerOrder] WHERE [ID] =
            ' 42, and the default empty string selects every row of the table. Text that is not
            ' valid SQL only fails when the caller executes the statement, not here.
            strSQL = strSQL & sCondition

        Catch Ex As Exception
            ' Same fallback as the other builders, naming GetSQL_CustomerOrder in the
            ' LogCriticalError call.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)

        End Try

        Return strSQL

    End Function  'GetSQL_CustomerOrder



    ''-------------------------------------------------
    '''' <summary>
    '''' Update CustomerOrderStatus in CustomerOrder
    '''' </summary>
    '''' <returns>String to update details</returns>
    '''' <remarks></remarks>
    Public Overloads Shared Function GetSQL_Update_CustomerOrderFinStatus(ByVal lCustomerOrderID As Long, ByVal lStatusID As Long, ByVal lExistStatusID As Long, ByVal typConnection As clsConnectionVars) As String
        ' Builds a conditional status change: the row is updated only if its FinancialStatusID
        ' still equals lExistStatusID. Moving order 42 from status 2 to 3 gives UPDATE
        ' CustomerOrder SET FinancialStatusID = 3 WHERE ID = 42 AND FinancialStatusID = 2. If the
        ' stored status is already 5, the statement affects zero rows, which the caller can use to
        ' detect that the order moved on.
        Dim strSQL As String = ""

        Try

            ' The three Long values are concatenated as plain integers, and no order object is
            ' involved. Unlike the full update, this statement touches neither LastUpdated nor
            ' LastUserID.
            strSQL = " UPDATE CustomerOrder SET FinancialStatusID = " & lStatusID
            strSQL = strSQL & " WHERE ID = " & lCustomerOrderID
            ' Without this condition the status would be set even if another process had already
            ' changed it, losing that change silently.
            strSQL = strSQL & " AND FinancialStatusID = " & lExistStatusID

        Catch Ex As Exception
            ' Same fallback, naming GetSQL_Update_CustomerOrderFinStatus in the LogCriticalError
            ' call.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)

        End Try

        Return strSQL

    End Function  'GetSQL_Update_CustomerOrderFinStatus


End Class  'clsCustomerOrder
