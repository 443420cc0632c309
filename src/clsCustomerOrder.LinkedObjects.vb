' Loads the objects and flags a customer order links to, and saves backorder links against
' consignment items. Each Populate routine takes an already loaded order and a connection, queries
' the database or parameter tables, and writes results into the order's properties or
' underscore-prefixed fields. Populate_CustomerOrderList builds orders from a dataset without
' loading any linked objects, so callers run the Populate routines afterwards when they need them.
' PopulateWarehouse and PopulateSubcontractor read WarehouseID, PrincipalID and SubcontractorID,
' so those must be set first. Every routine reports exceptions through the connection's
' Err_Handler instead of rethrowing, so a failure can leave an order partly populated.
Imports System.Data.SqlClient
Imports ICS_Enums
Imports ClientSpecificInterface

Partial Public Class clsCustomerOrder
    Implements AdvancedTextBox.iGetDetails

#Region "Populate Linked Objects"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Auto-populates the Customer object for this instance of cls_CustomerOrder
    ''' </summary>
    '''
    ''' <param name="typCustomerOrder">The cls_CustomerOrder instance</param>
    ''' <param name="typConnection">The Connection Variables instance</param>
    ''' <param name="lPrincipalID">Optional lPrincipalID to overwrite the one from cls_CustomerOrder</param>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Shared Sub PopulateCustomer(typCustomerOrder As cls_CustomerOrder, typConnection As clsConnectionVars, Optional lPrincipalID As Long = 0)
        ' Any exception in the lookups is passed to Err_Handler and not rethrown, so Principal may
        ' be set while Customer or its postal address is not.
        Try
            Dim typPrincipal As cls_WMS_Principal

            ' A positive lPrincipalID replaces the order's own PrincipalID for this lookup; zero
            ' (the default) or any negative value falls back to typCustomerOrder.PrincipalID.
            If lPrincipalID > 0 Then
                ' Get Principal object
                typPrincipal = clsPrincipal.GetPrincipal(typConnection, lPrincipalID, True)
            Else
                ' The order's stored PrincipalID is not updated by this method, even when an
                ' override ID was used above.
                typPrincipal = clsPrincipal.GetPrincipal(typConnection, typCustomerOrder.PrincipalID, True)
            End If
            ' Populate the Principal object
            typCustomerOrder.Principal = typPrincipal

            ' Get the Customer object this instance
            Dim lCustomerID As Long = typPrincipal.CustomerID
            ' Populate the Customer object
            typCustomerOrder.Customer = clsDebtor.GetDebtor(lCustomerID, typConnection, True, False)

            ' The Customer comes from the principal's CustomerID, not from the order's own
            ' CustomerID field, so the two can differ. The postal address is fetched by the
            ' customer's PostalAddressID and handed to GetAddress together with the customer's
            ' PostalAddress.
            With typCustomerOrder.Customer
                ' Populate the Customer object's Postal Address object
                clsAddress.GetAddress(typConnection, .PostalAddressID, .PostalAddress)
            End With

        Catch excError As Exception
            ' Errors are reported by method name with Critical style and then swallowed; the
            ' caller gets no return value to detect the failure.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Auto-populates the Subcontractor object for this instance of cls_CustomerOrder
    ''' </summary>
    '''
    ''' <param name="typCustomerOrder">The cls_CustomerOrder instance</param>
    ''' <param name="typConnection">The Connection Variables instance</param>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Shared Sub PopulateSubcontractor(typCustomerOrder As cls_CustomerOrder, typConnection As clsConnectionVars)
        ' Unlike PopulateCustomer, this routine writes the private _Subcontractor field directly
        ' instead of going through a property.
        Try
            ' Starting with a new, empty subcontractor object means an order with no subcontractor
            ' still gets an object instead of Nothing.
            Dim typSubcontractor As New cls_TMS_Subcontractor

            ' A SubcontractorID of zero or below skips the database lookup and keeps the empty
            ' object created above.
            If typCustomerOrder.SubcontractorID > 0 Then
                ' Get Subcontractor 
                typSubcontractor = clsSubcontractor.GetSubcontractor(typCustomerOrder.SubcontractorID, typConnection)
            End If

            ' Populate Subcontractor 
            typCustomerOrder._Subcontractor = typSubcontractor

        Catch excError As Exception
            ' On an exception _Subcontractor keeps whatever value it had before this call, since
            ' the assignment above is skipped.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Auto-populates the WarehouseInStocktake Flag cls_CustomerOrder
    ''' </summary>
    '''
    ''' <param name="typCustomerOrder">The cls_CustomerOrder instance</param>
    ''' <param name="typConnection">The Connection Variables instance</param>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Shared Sub PopulateWarehouse(ByVal typCustomerOrder As cls_CustomerOrder, ByVal typConnection As clsConnectionVars)
        ' Sets three warehouse fields on the order: the stocktake flag, the despatch bin ID and
        ' the parent warehouse ID. The stocktake flag is true when the warehouse itself is in
        ' stocktake, or otherwise when the warehouse and principal pair is.
        Try
            Dim strSQL As String = ""

            ' Default InStockTalke to false
            typCustomerOrder._WarehouseInStocktake = False

            ' WarehouseID is a numeric ID joined straight into the WHERE clause, so the query
            ' returns at most the row with that key.
            strSQL = "SELECT InStocktake, DespatchLocationID,ParentWarehouseID FROM WMS_Warehouse " & _
                                  "WHERE ID = " & typCustomerOrder.WarehouseID
            Dim dtsOrder As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

            ' DatasetIsEmpty gives a three-way answer: True when there are no rows, False when
            ' there is data, Error when the query failed. With no row the flag stays false and the
            ' bin and parent IDs keep their previous values.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsOrder)
                Case DBConnector.TrueFalseErrorType.False

                    ' The InStocktake column is compared with the DBConnector Yes value, so any
                    ' other stored value leaves the flag false.
                    If dtsOrder.Tables(0).Rows(0).Item("InStocktake") = DBConnector.YesNoType.Yes Then typCustomerOrder._WarehouseInStocktake = True
                    ' These two assignments run only when a warehouse row exists, and a DBNull in
                    ' either column would throw and be caught below.
                    typCustomerOrder._WarehouseDespatchBinID = dtsOrder.Tables(0).Rows(0).Item("DespatchLocationID")
                    typCustomerOrder._ParentWarehouseID = dtsOrder.Tables(0).Rows(0).Item("ParentWarehouseID")
                Case DBConnector.TrueFalseErrorType.Error
                    ' A query error is reported here, but execution continues on to the principal
                    ' stocktake check.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
            ' If the Warehouse is not in stocktake, check if the Principal is in stocktake
            If Not typCustomerOrder._WarehouseInStocktake Then
                ' Called only when the warehouse-level flag is false, so a warehouse in stocktake
                ' never needs the second lookup. For example, warehouse 5 not in stocktake but
                ' principal 12 in stocktake at warehouse 5 still sets the flag true.
                typCustomerOrder._WarehouseInStocktake = clsStocktake.WarehousePrincipal_InStockTake(typCustomerOrder.WarehouseID, typCustomerOrder.PrincipalID, typConnection)
            End If
        Catch excError As Exception
            ' If the principal check throws, the flag keeps the warehouse-level result set above.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Populate the cls_CustomerOrder object using a database dataset 
    ''' </summary>
    ''' <param name="dtsDataset">Dataset containing data</param>
    ''' <param name="typConnection"></param>
    ''' <param name="iRow">Desired row in dataset, default = 0</param>
    ''' <returns>List(Of cls_CustomerOrder)</returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Shared Function Populate_CustomerOrderList(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional iRow As Integer = 0) As List(Of cls_CustomerOrder)
        ' The list is created before the Try, so the caller always gets a list. It is empty when
        ' the dataset has no rows or an error occurs before any row is added.
        Dim CustOrderList As New List(Of cls_CustomerOrder)
        Dim typError As DBConnector.TrueFalseErrorType

        Try
            ' Check the passed dataset is not empty
            typError = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            ' Only the False case, meaning data is present, builds orders; an empty dataset
            ' quietly returns an empty list.
            Select Case typError
                Case DBConnector.TrueFalseErrorType.True

                    ' Nothing returned so the list is empty

                Case DBConnector.TrueFalseErrorType.False

                    ' Populate list with all the records
                    For Each dtrRow As System.Data.DataRow In dtsDataset.Tables(0).Rows

                        ' Every row in Tables(0) becomes a new order, so the result has as many
                        ' entries as the table has rows. Rows are added in dataset order.
                        Dim typCustOrder As New cls_CustomerOrder

                        ' Columns read with .ToString turn DBNull into an empty string. Columns
                        ' assigned directly need a non-null value of a convertible type, or the
                        ' cast throws and the outer Catch ends the loop. The list then holds only
                        ' the rows converted before that point.
                        With typCustOrder

                            ' Populate integer data fields from the dataset

                            .ID = dtrRow.Item("ID")

                            ' Populate string data fields from the dataset
                            .OrderNo = dtrRow.Item("OrderNo").ToString

                            .BackOrderNo = dtrRow.Item("BackOrderNo").ToString
                            ' Date columns are guarded with IsDBNull, so a null date leaves the
                            ' property at its default value instead of failing.
                            If Not IsDBNull(dtrRow.Item("OrderDate")) Then .OrderDate = CDate(dtrRow.Item("OrderDate"))
                            .PrincipalID = dtrRow.Item("PrincipalID")
                            .CustomerID = dtrRow.Item("CustomerID")
                            .CustomerReference = dtrRow.Item("CustomerReference").ToString
                            .Reference = dtrRow.Item("Reference").ToString
                            .CustomerPickupFlag = dtrRow.Item("CustomerPickupFlag")
                            .DestinationID = dtrRow.Item("DestinationID")
                            ' DestinationManAddress is assigned raw, so a null in this column
                            ' throws rather than defaulting.
                            .DestinationManAddress = dtrRow.Item("DestinationManAddress")
                            .DestinationName = dtrRow.Item("DestinationName").ToString
                            .DestinationAddressID = dtrRow.Item("DestinationAddressID")
                            .DestinationContactName = dtrRow.Item("DestinationContactName").ToString
                            .DestinationTelephoneNo = dtrRow.Item("DestinationTelephoneNo").ToString

                            .DestinationAreaID = dtrRow.Item("DestinationAreaID")
                            .DeliveryFlag = dtrRow.Item("DeliveryFlag")
                            If Not IsDBNull(dtrRow.Item("DeliveryDate")) Then .DeliveryDate = CDate(dtrRow.Item("DeliveryDate"))
                            .WarehouseID = dtrRow.Item("WarehouseID")
                            .DispatchBinID = dtrRow.Item("DispatchBinID")
                            .OperationalStatusID = dtrRow.Item("OperationalStatusID")
                            .FinancialStatusID = dtrRow.Item("FinancialStatusID")
                            .Instructions = dtrRow.Item("Instructions").ToString
                            .OrderPrinted = dtrRow.Item("OrderPrinted")
                            .DespatchDockedPrinted = dtrRow.Item("DespatchDockedPrinted")
                            .AllowPartialBackorders = dtrRow.Item("AllowPartialBackorders")
                            .Operator = dtrRow.Item("Operator").ToString
                            .SubTotal = dtrRow.Item("SubTotal")
                            .TotalExtraCharges = dtrRow.Item("TotalExtraCharges")
                            .Tax = dtrRow.Item("Tax")
                            .TotalAmount = dtrRow.Item("TotalAmount")
                            .Notes = dtrRow.Item("Notes").ToString
                            .UserDefined1 = dtrRow.Item("UserDefined1").ToString
                            .UserDefined2 = dtrRow.Item("UserDefined2").ToString
                            .UserDefined3 = dtrRow.Item("UserDefined3").ToString
                            .UserDefined4 = dtrRow.Item("UserDefined4").ToString
                            If Not IsDBNull(dtrRow.Item("LastUpdated")) Then .LastUpdated = CDate(dtrRow.Item("LastUpdated"))
                            .ChargeZoneID = dtrRow.Item("ChargeZoneID")
                            .DeliveryRunID = dtrRow.Item("DeliveryRunID")
                            .ConsignmentReference = dtrRow.Item("ConsignmentReference").ToString
                            .EnteredByID = dtrRow.Item("EnteredByID")
                            .SalesmanID = dtrRow.Item("SalesmanID")
                            .SalesAreaID = dtrRow.Item("SalesAreaID")
                            .AssignedToID = dtrRow.Item("AssignedToID")
                            If Not IsDBNull(dtrRow.Item("DespatchDate")) Then .DespatchDate = CDate(dtrRow.Item("DespatchDate"))
                            If Not IsDBNull(dtrRow.Item("DateEntered")) Then .DateEntered = CDate(dtrRow.Item("DateEntered"))
                            .OrderImported = dtrRow.Item("OrderImported")
                            .DeliveryRequired = dtrRow.Item("DeliveryRequired")
                            .IsImported = dtrRow.Item("IsImported")
                            .BulkPickSlipID = dtrRow.Item("BulkPickSlipID")
                            .LastUserID = dtrRow.Item("LastUserID")
                            .ExternalOrderType = dtrRow.Item("ExternalOrderType").ToString
                            .ExternalInvoiceStatus = dtrRow.Item("ExternalInvoiceStatus").ToString
                            .JobReference = dtrRow.Item("JobReference").ToString
                            .ChargeTypeID = dtrRow.Item("ChargeTypeID")
                            .PickedByUserID = dtrRow.Item("PickedByUserID")
                            .CustomerDocRef = dtrRow.Item("CustomerDocRef").ToString
                            .ConsignmentID = dtrRow.Item("ConsignmentID")
                            .AllItemsScanned = dtrRow.Item("AllItemsScanned")
                            .ImportFileName = dtrRow.Item("ImportFileName").ToString

                            .ConfirmationFileTypeID = dtrRow.Item("ConfirmationFileTypeID")
                            .GradedStockOnly = dtrRow.Item("GradedStockOnly")
                            .GradeID = dtrRow.Item("GradeID")
                            .PickSlipPrintCount = dtrRow.Item("PickSlipPrintCount")
                            .DespatchPrintCount = dtrRow.Item("DespatchPrintCount")
                            .EDIPODResponseRequired = dtrRow.Item("EDIPODResponseRequired")
                            .EDIPODResponseSent = dtrRow.Item("EDIPODResponseSent")
                            ' SpecialRequirements is assigned without ToString, unlike the other
                            ' text-like columns, so DBNull here raises a cast error.
                            .SpecialRequirements = dtrRow.Item("SpecialRequirements")
                            .ReleaseForPicking = dtrRow.Item("ReleaseForPicking")
                            .WasPicked = dtrRow.Item("WasPicked")
                            If Not IsDBNull(dtrRow.Item("OriginalDeliveryDate")) Then .OriginalDeliveryDate = CDate(dtrRow.Item("OriginalDeliveryDate"))

                            .SubcontractorID = dtrRow.Item("SubcontractorID")
                            .SubcontractorChargeAccountID = dtrRow.Item("SubcontractorChargeAccountID")
                            .SubcontractorCalcAccountID = dtrRow.Item("SubcontractorCalcAccountID")
                            .ConsignmentDebtorID = dtrRow.Item("ConsignmentDebtorID")

                            .OrderExportedFlag = dtrRow.Item("OrderExportedFlag")
                            .NeedsReAllocationFlag = dtrRow.Item("NeedsReAllocationFlag")
                            ' The PrincipalWHCode property is filled from the column named
                            ' EDIResponsePrincipalWH, not from a column matching the property
                            ' name.
                            .PrincipalWHCode = dtrRow.Item("EDIResponsePrincipalWH").ToString
                            If Not IsDBNull(dtrRow.Item("PickDateWanted")) Then .PickDateWanted = CDate(dtrRow.Item("PickDateWanted"))
                            .DriverID = dtrRow.Item("DriverID")
                            .CarrierID = dtrRow.Item("CarrierID")
                            .TrackingNumber = dtrRow.Item("TrackingNumber").ToString

                            ' Snapshots of the loaded operational status and destination area,
                            ' kept separately from the editable properties so later code can
                            ' compare current values against what was read from the database.
                            ._OrigOperationalStatusID = .OperationalStatusID
                            ._OrigDestinationAreaID = .DestinationAreaID

                            ' Add the new item to the list
                            CustOrderList.Add(typCustOrder)

                        End With
                    Next dtrRow

                Case DBConnector.TrueFalseErrorType.Error
                    ' A dataset that reports an error state is passed to Err_Handler using the
                    ' connector's last stored exception; the list stays empty.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Returned after the Try block in every case, including after a caught exception.
        Return CustOrderList

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''   Auto-populates the ChargeType object for this instance of cls_CustomerOrder
    '''   Pull the cls_PricingCode.ID for the Order from the parameter table if the object doe
    '''   not already exist, thus creating the Pricing Code object from scratch
    ''' </summary>
    '''
    ''' <param name="typCustomerOrder">The cls_CustomerOrder instance</param>
    ''' <param name="typConnection">The Connection Variables instance</param>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Shared Sub PopulateChargeType(typCustomerOrder As cls_CustomerOrder, typConnection As clsConnectionVars)
        ' Looks up the pricing code linked to the order's charge type in the CHARGE_TYPE_FEATURES
        ' parameter and stores it in _ChargeTypePricingCodeID. The ChargeType object itself is not
        ' loaded here.
        Try
            ' Initialise Pricing Code ID
            typCustomerOrder._ChargeTypePricingCodeID = 0
            ' The pricing code ID is reset to 0 first, so an order with no charge type, or a
            ' non-positive ID, ends with 0 and skips the parameter lookup.
            If typCustomerOrder.ChargeTypeID <= 0 Then Return

            ' Get the Charge Type features for the Charge Type ID
            Dim strFeatures As String = clsParamVar.GetValue(typConnection,
                                                "CHARGE_TYPE_FEATURES",
                                                ManageParameters.ReturnTypes.ID,
                                                typCustomerOrder.ChargeTypeID,
                                                ManageParameters.ReturnTypes.Value,
                                                False,
                                                False).ToString
            ' Val reads only the leading numeric part of the parameter text. For example "15;A"
            ' gives 15, while a value that does not start with a number gives 0. CLng then
            ' converts the result to a whole number.
            typCustomerOrder._ChargeTypePricingCodeID = CLng(Val(strFeatures))

        Catch excError As Exception
            ' If the lookup throws, _ChargeTypePricingCodeID stays at the 0 set above.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Sub


#End Region

#Region "Save Auto-Populated Linked Tables"

    ''' <summary>
    ''' Check to see if there are Consigned Items for the Order lines
    ''' If there are, update the customerOrderLineID in TMS_CNItemLine 
    ''' so they are linked to this New Order Line record
    ''' </summary>
    ''' <param name="typCustomerOrder"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function SaveBackOrderAgainstConsignItems(ByVal typCustomerOrder As cls_CustomerOrder,
                                                             ByVal typConnection As clsConnectionVars) As Boolean
        ' Moves consignment item lines from the original order lines to this order's lines, and
        ' clears planning and manifest entries for the items moved. It returns True only when the
        ' batch for every line succeeds.
        Try
            Dim bUseShippingUOM As Boolean
            Dim strSQL As String = ""

            ' The client preference USE_SHIPPING_UOM, compared with the Yes value, decides whether
            ' backordered quantities are converted into shipping units.
            If clsClientPreferences.GetClientPrefDefaultID("USE_SHIPPING_UOM", typConnection) = clsYesNoVar.Yes(typConnection) Then
                bUseShippingUOM = True
            End If
            ' Each order line gets its own SQL batch and its own ExecTransaction call. A failure
            ' stops the loop and returns False, but batches for earlier lines have already run.
            For Each typLine As cls_CustomerOrderLine In typCustomerOrder.CustomerOrderLines
                ' @ConsignLineID is the consignment line on this order's ConsignmentID that
                ' belongs to the line's OrigCustomerOrderLineID. It stays NULL when there is no
                ' such line.
                strSQL = "DECLARE @ConsignLineID AS Bigint, @MaxValidItemNo AS Int" & vbNewLine
                strSQL &= "DECLARE @QtyBackOrdered AS Decimal(18,6) " & vbNewLine
                ' By default the backordered quantity is the line's QtyOrdered, in ordering units.
                strSQL &= "SET @QtyBackOrdered = " & typLine.QtyOrdered
                strSQL &= "SET @ConsignLineID = (SELECT TOP 1 ID FROM TMS_ConsignmentLine WHERE ConsignmentID = " & typCustomerOrder.ConsignmentID
                strSQL &= " AND CustomerOrderLineID = " & typLine.OrigCustomerOrderLineID & ")" & vbNewLine

                ' Don't cancel whole CN line in shipping Uom
                If bUseShippingUOM Then
                    ' Only when a consignment line exists and the product has a positive shipping
                    ' conversion quantity is the quantity replaced by SOHQuantity divided by that
                    ' conversion. For example, 24 units with a shipping conversion of 12 gives 2
                    ' shipping items.
                    strSQL &= "IF @ConsignLineID IS NOT NULL " & vbNewLine
                    strSQL &= "BEGIN " & vbNewLine
                    strSQL &= "   DECLARE @ShippingConvQty AS Decimal(18,6) " & vbNewLine
                    strSQL &= "   SET @ShippingConvQty = (SELECT ProdAltUOM.ConversionQty FROM Product " & vbNewLine
                    strSQL &= "                           INNER JOIN ProdAltUOM ON ProdAltUOM.ProductID = Product.ID AND ProdAltUOM.UOMID = Product.Shipping_UOMID " & vbNewLine
                    strSQL &= "                           WHERE ProductID = " & typLine.ProductID & ") " & vbNewLine
                    strSQL &= "   IF ISNULL(@ShippingConvQty, 0) > 0 " & vbNewLine
                    strSQL &= "   BEGIN " & vbNewLine
                    strSQL &= "       SET @QtyBackOrdered = " & typLine.SOHQuantity & " / @ShippingConvQty " & vbNewLine
                    strSQL &= "   END" & vbNewLine
                    strSQL &= "END " & vbNewLine
                End If

                ' Item numbers above @MaxValidItemNo are treated as the backordered items,
                ' counting from the highest ItemNo. For example, items 1 to 10 with 3 backordered
                ' gives 7, so items 8, 9 and 10 are moved. With no consignment line, MAX returns
                ' NULL, which ISNULL turns into 0.
                strSQL &= "SET @MaxValidItemNo = ISNULL((SELECT MAX(ItemNo) FROM TMS_CNItemLine AS InnerLine WHERE ConsignmentLineID = @ConsignLineID), 0) - @QtyBackOrdered" & vbNewLine
                ' When the quantity equals or exceeds the highest item number (for example 2 items
                ' with 5 backordered gives -3), the limit becomes 999. Then only items numbered
                ' above 999 are moved and the rest stay on the original line.
                strSQL &= "IF @MaxValidItemNo <= 0 " & vbNewLine
                strSQL &= "BEGIN " & vbNewLine
                strSQL &= "	SET @MaxValidItemNo = 999 " & vbNewLine
                strSQL &= "END " & vbNewLine

                ' The same condition, ConsignmentLineID = @ConsignLineID AND ItemNo >
                ' @MaxValidItemNo, is used in all three statements so they act on one item set.
                ' When @ConsignLineID is NULL the equality matches nothing and all three change no
                ' rows.
                strSQL &= " UPDATE TMS_CNItemLine SET CustomerOrderLineID = " & typLine.ID & " WHERE ConsignmentLineID = @ConsignLineID AND ItemNo > @MaxValidItemNo " & vbNewLine
                ' Planning rows for the moved items are cleared only where OutProposedFlag is
                ' currently 1.
                strSQL &= " UPDATE TMS_ConsignmentPlanning SET OutProposedFlag = 0 " & vbNewLine
                strSQL &= " FROM TMS_ConsignmentPlanning " & vbNewLine
                strSQL &= " WHERE ConsignmentID = " & typCustomerOrder.ConsignmentID
                strSQL &= " AND CNItemLineID in (SELECT ID FROM TMS_CNItemLine WHERE ConsignmentLineID = @ConsignLineID AND ItemNo > @MaxValidItemNo) " & vbNewLine
                strSQL &= " AND OutProposedFlag = 1 " & vbNewLine

                ' Manifest lines for the moved items are deleted, limited to this order's
                ' ConsignmentID.
                strSQL &= " DELETE FROM TMS_ManifestLine  " & vbNewLine
                strSQL &= " WHERE ConsignmentID = " & typCustomerOrder.ConsignmentID
                strSQL &= " AND CNItemLineID in (SELECT ID FROM TMS_CNItemLine WHERE ConsignmentLineID = @ConsignLineID AND ItemNo > @MaxValidItemNo)"

                If Not typConnection.dbcConnector.ExecTransaction(strSQL) Then Return False
            Next

            ' Also reached when the order has no lines, since the loop then runs zero times.
            Return True

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
            ' An exception is reported and turned into False, so callers handle both SQL failures
            ' and exceptions through the return value.
            Return False
        End Try
    End Function

#End Region

End Class
