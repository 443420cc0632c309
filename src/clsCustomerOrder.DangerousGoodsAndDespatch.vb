' Extends the customer order class with shared helpers for dangerous goods and despatch work, and
' none of them keeps instance state. GetDGDetails builds one SQL query over an order's lines,
' joined to product and multilingual parameter tables, and returns it either per product and line
' unit or regrouped by dangerous-goods classification. SetStatusToMerged checks the record lock,
' rolls back commitments, then sets the merged status, caching the lock type ID in the shared
' _lLockTypeID. The remaining methods write a freight charge from a consignment, load shipment
' details, print despatch documents and email the despatch docket. Every method catches its own
' exceptions, passes them to the connection's error handler and falls back to an empty view, False
' or no action.
Imports DBConnector.DBCommon
Imports DBConnector.DBCommon.DatabaseEnums
Imports CentralHandlerLibrary

Partial Public Class clsCustomerOrder
    Implements AdvancedTextBox.iGetDetails

#Region "Public Events"

    ''' <summary>
    ''' Signature for a per-order notification that carries only the sender and plain event
    ''' arguments.
    ''' </summary>
    Public Delegate Sub OrderProcessedEventHandler(ByVal sender As Object, ByVal e As System.EventArgs)
    ''' <summary>
    ''' Signature for a batch-completion notification that passes the handled order IDs, the skipped
    ''' order IDs, a Long-to-Long dictionary and the names of the pick slip printer and label
    ''' printer.
    ''' </summary>
    Public Delegate Sub AllOrdersProcessedEventHandler(ByVal sender As Object, ByVal lstCustomerOrders As List(Of Long), ByVal lstOrdersSkipped As List(Of Long), ByVal dicCustOrderConsignments As Dictionary(Of Long, Long), ByVal sPickSlipPrinterName As String, ByVal sLabelPrinterName As String)

#End Region

#Region "Private Members"

#End Region

#Region "Public DG Methods"

    ''' <summary>
    ''' Returns the dangerous-goods lines of one order as a DataView. With bSummary False there is
    ''' one row per product and line unit. With bSummary True the same rows are regrouped by
    ''' shipping description, class, subclass, UN number, pack group, pack type, EPG number and
    ''' Hazchem, and the quantities, weights and volume are summed.
    ''' </summary>
    Public Shared Function GetDGDetails(ByVal typConnection As clsConnectionVars, ByVal lCustomerOrderID As Long,
                                        ByVal bSummary As Boolean) As DataView

        ' Created before the Try so that a failed query still hands the caller an empty, non-null
        ' view.
        Dim dvwDG As New DataView
        Try
            Dim sSQL As String = ""

            If Not bSummary Then
                sSQL = " SELECT  "
                sSQL &= "  DGClassID "
                ' GetSQL_MLField takes the field name, the base table alias, its _ML alias and the
                ' output column alias. The matching _ML joins below are limited to
                ' sysInfo.CurrentLanguageID, so the text comes back in the current language.
                sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_DGClass",
                                                                 "P_DGClass_ML", "DGClassCode")
                sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_DGClass",
                                                                 "P_DGClass_ML", "DGClassDesc")
                sSQL &= ", DGSubClassID "
                sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_DGSubClass",
                                                                 "P_DGSubClass_ML", "DGSubClassCode")
                sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_DGSubClass",
                                                                 "P_DGSubClass_ML", "DGSubClassDesc")
                sSQL &= ", DGPackGroupID "
                sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_DGPackGroup",
                                                                 "P_DGPackGroup_ML", "DGPackGroupCode")
                sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_DGPackGroup",
                                                                 "P_DGPackGroup_ML", "DGPackGroupDesc")
                sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "DGShippingDesc", "Product",
                                                                 "Product_ML", "DGShippingDesc")
                sSQL &= ", DGUNIDNumber "
                sSQL &= ", DGEPGNumber "
                sSQL &= ", Hazchem "
                ' This is the ID of the product's ProdAltUOM row for its DG pack type unit, not
                ' the parameter ID. It is NULL when the product has no such alternate unit row.
                sSQL &= ", DGUOM.ID AS DGPackTypeUOMID "
                sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_DGPackTypeUOM",
                                                                 "P_DGPackTypeUOM_ML", "DGPackTypeUOMCode")
                sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_DGPackTypeUOM",
                                                                 "P_DGPackTypeUOM_ML", "DGPackTypeUOMDesc")
                sSQL &= ", Product.ID as ProductID "
                sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "Product",
                                                                 "Product_ML", "ProductCode")
                sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "ShortDescription", "Product",
                                                                 "Product_ML", "ProductDesc")
                ' Weight of one stock-on-hand unit, taken from the ProdAltUOM row joined on
                ' Product.SOH_UOMID.
                sSQL &= ", ProdAltUOM.Weight AS NetWeight "
                sSQL &= ", CustomerOrderProducts.QTYShipped "
                ' The quantity is recomputed here as shipped quantity in the line's unit times
                ' that unit's ConversionQty, so the subquery's summed SOHQuantity is not what gets
                ' output. For example, 3 cartons shipped with a ConversionQty of 12 gives an
                ' SOHQuantity of 36.
                sSQL &= ", LineUOM.ConversionQty * CustomerOrderProducts.QTYShipped AS SOHQuantity "
                sSQL &= ", CustomerOrderProducts.ProductUOMID "
                ' Stock units times the weight per stock unit. Continuing the example, 36 units at
                ' 0.5 each gives a TotalWeight of 18. TotalVolume below is worked out the same way
                ' from Volume.
                sSQL &= ", LineUOM.ConversionQty * CustomerOrderProducts.QTYShipped * "
                sSQL &= "  ProdAltUOM.Weight as TotalWeight "
                sSQL &= ", LineUOM.ConversionQty * CustomerOrderProducts.QTYShipped * "
                sSQL &= "  ProdAltUOM.Volume as TotalVolume "
                sSQL &= "  FROM  "
                ' Collapses the order's lines by product and line unit. Two lines of one product
                ' in the same unit become one row, while lines in different units stay as separate
                ' rows.
                sSQL &= "  ( SELECT SUM(SOHQuantity) AS SOHQuantity, ProductID "
                sSQL &= "  , SUM(QTYShipped) AS QTYShipped , CustomerOrderLine.ProductUOMID"
                sSQL &= "  FROM CustomerOrderLine WHERE CustomerOrderID = " & lCustomerOrderID
                sSQL &= "    GROUP BY ProductID, CustomerOrderLine.ProductUOMID) AS CustomerOrderProducts "
                ' The inner join drops any order line whose product row is not found.
                sSQL &= "  INNER JOIN Product ON Product.ID = CustomerOrderProducts.ProductID "
                sSQL &= "  LEFT JOIN Product_ML ON Product_ML.ProductID = Product.ID AND Product_ML.LanguageID = " & sysInfo.CurrentLanguageID
                sSQL &= "  LEFT JOIN Param AS P_DGClass ON P_DGClass.ID = Product.DGClassID "
                sSQL &= "  LEFT JOIN Param_ML AS P_DGClass_ML ON P_DGClass_ML.ParamID = "
                sSQL &= "  P_DGClass.ID AND P_DGClass_ML.LanguageID = " & sysInfo.CurrentLanguageID
                sSQL &= "  LEFT JOIN Param AS P_DGSubClass ON P_DGSubClass.ID = Product.DGSubClassID "
                sSQL &= "  LEFT JOIN Param_ML AS P_DGSubClass_ML ON P_DGSubClass_ML.ParamID = "
                sSQL &= "  P_DGSubClass.ID AND P_DGSubClass_ML.LanguageID = " & sysInfo.CurrentLanguageID
                sSQL &= "  LEFT JOIN Param AS P_DGPackGroup ON P_DGPackGroup.ID = Product.DGPackGroupID "
                sSQL &= "  LEFT JOIN Param_ML AS P_DGPackGroup_ML ON P_DGPackGroup_ML.ParamID = "
                sSQL &= "  P_DGPackGroup.ID AND P_DGPackGroup_ML.LanguageID = " & sysInfo.CurrentLanguageID
                sSQL &= "  LEFT JOIN Param AS P_DGPackTypeUOM ON P_DGPackTypeUOM.ID = Product.DGPackTypeUOMID "
                sSQL &= "  LEFT JOIN Param_ML AS P_DGPackTypeUOM_ML ON P_DGPackTypeUOM_ML.ParamID = "
                sSQL &= "  P_DGPackTypeUOM.ID AND P_DGPackTypeUOM_ML.LanguageID = " & sysInfo.CurrentLanguageID
                ' Gives the per-stock-unit weight and volume. If the product has no alternate unit
                ' row for its SOH unit, NetWeight, TotalWeight and TotalVolume are NULL.
                sSQL &= "  LEFT JOIN ProdAltUOM ON ProdAltUOM.ProductID = Product.ID "
                sSQL &= "  AND ProdAltUOM.UOMID = Product.SOH_UOMID "
                sSQL &= "  LEFT JOIN ProdAltUOM AS DGUOM ON DGUOM.ProductID = Product.ID "
                sSQL &= "  AND DGUOM.UOMID = Product.DGPackTypeUOMID "
                ' Joins on ProdAltUOM.ID, so the line's ProductUOMID holds an alternate unit row
                ' ID. If no row matches, the line's SOHQuantity and both totals are NULL.
                sSQL &= "  LEFT JOIN ProdAltUOM AS LineUOM ON LineUOM.ID = CustomerOrderProducts.ProductUOMID "
                ' Only products with a class ID above zero count as dangerous goods. Products with
                ' a zero or NULL class are left out.
                sSQL &= "  WHERE Product.DGClassID > 0 "
            Else
                ' The outer query regroups the detailed query below, which is used as the derived
                ' table GroupByTable.
                sSQL = " SELECT  "
                sSQL &= " DGShippingDesc "
                sSQL &= ", DGClassDesc "
                sSQL &= ", DGClassCode "
                sSQL &= ", DGSubClassDesc "
                sSQL &= ", DGSubClassCode "
                sSQL &= ", DGUNIDNUmber "
                sSQL &= ", DGPackTYpeUOMDesc "
                sSQL &= ", DGPackTYpeUOMCode "
                sSQL &= ", DGPackGroupCode "
                ' Summed across the product rows that share one classification. NetWeight is a
                ' per-unit weight, so its sum adds each product's unit weight rather than scaling
                ' it by quantity.
                sSQL &= ", sum(QTYShipped) as QTYShipped "
                sSQL &= ", sum(SOHQuantity) as SOHQuantity "
                sSQL &= ", sum(NetWeight) as NetWeight "
                sSQL &= ", sum(TotalWeight) as TotalWeight "
                sSQL &= ", sum(TotalVolume) as TotalVolume "
                sSQL &= ", DGEPGNumber "
                sSQL &= ", Hazchem "
                sSQL &= " FROM ( "

                ' Repeats the detailed query text exactly. A change in one branch needs the same
                ' change in the other, or the summary and detail views will no longer agree.
                sSQL &= "  SELECT "
                sSQL &= "  DGClassID "
                sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_DGClass",
                                                                 "P_DGClass_ML", "DGClassCode")
                sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_DGClass",
                                                                 "P_DGClass_ML", "DGClassDesc")
                sSQL &= ", DGSubClassID "
                sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_DGSubClass",
                                                                 "P_DGSubClass_ML", "DGSubClassCode")
                sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_DGSubClass",
                                                                 "P_DGSubClass_ML", "DGSubClassDesc")
                sSQL &= ", DGPackGroupID "
                sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_DGPackGroup",
                                                                 "P_DGPackGroup_ML", "DGPackGroupCode")
                sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_DGPackGroup",
                                                                 "P_DGPackGroup_ML", "DGPackGroupDesc")
                sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "DGShippingDesc", "Product",
                                                                 "Product_ML", "DGShippingDesc")
                sSQL &= ", DGUNIDNumber "
                sSQL &= ", DGEPGNumber "
                sSQL &= ", Hazchem "
                sSQL &= ", DGUOM.ID AS DGPackTypeUOMID "
                sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_DGPackTypeUOM",
                                                                 "P_DGPackTypeUOM_ML", "DGPackTypeUOMCode")
                sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_DGPackTypeUOM",
                                                                 "P_DGPackTypeUOM_ML", "DGPackTypeUOMDesc")
                sSQL &= ", Product.ID as ProductID "
                sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "Product",
                                                                 "Product_ML", "ProductCode")
                sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "ShortDescription", "Product",
                                                                 "Product_ML", "ProductDesc")
                sSQL &= ", ProdAltUOM.Weight AS NetWeight "
                sSQL &= ", CustomerOrderProducts.QTYShipped "
                sSQL &= ", LineUOM.ConversionQty * CustomerOrderProducts.QTYShipped AS SOHQuantity "
                sSQL &= ", CustomerOrderProducts.ProductUOMID "
                sSQL &= ", LineUOM.ConversionQty * CustomerOrderProducts.QTYShipped * "
                sSQL &= "  ProdAltUOM.Weight as TotalWeight "
                sSQL &= ", LineUOM.ConversionQty * CustomerOrderProducts.QTYShipped * "
                sSQL &= "  ProdAltUOM.Volume as TotalVolume "
                sSQL &= "  FROM  "
                sSQL &= "  ( SELECT SUM(SOHQuantity) AS SOHQuantity, ProductID "
                sSQL &= "  , SUM(QTYShipped) AS QTYShipped , CustomerOrderLine.ProductUOMID"
                sSQL &= "  FROM CustomerOrderLine WHERE CustomerOrderID = " & lCustomerOrderID
                sSQL &= "    GROUP BY ProductID, CustomerOrderLine.ProductUOMID) AS CustomerOrderProducts "
                sSQL &= "  INNER JOIN Product ON Product.ID = CustomerOrderProducts.ProductID "
                sSQL &= "  LEFT JOIN Product_ML ON Product_ML.ProductID = Product.ID AND Product_ML.LanguageID = " & sysInfo.CurrentLanguageID
                sSQL &= "  LEFT JOIN Param AS P_DGClass ON P_DGClass.ID = Product.DGClassID "
                sSQL &= "  LEFT JOIN Param_ML AS P_DGClass_ML ON P_DGClass_ML.ParamID = "
                sSQL &= "  P_DGClass.ID AND P_DGClass_ML.LanguageID = " & sysInfo.CurrentLanguageID
                sSQL &= "  LEFT JOIN Param AS P_DGSubClass ON P_DGSubClass.ID = Product.DGSubClassID "
                sSQL &= "  LEFT JOIN Param_ML AS P_DGSubClass_ML ON P_DGSubClass_ML.ParamID = "
                sSQL &= "  P_DGSubClass.ID AND P_DGSubClass_ML.LanguageID = " & sysInfo.CurrentLanguageID
                sSQL &= "  LEFT JOIN Param AS P_DGPackGroup ON P_DGPackGroup.ID = Product.DGPackGroupID "
                sSQL &= "  LEFT JOIN Param_ML AS P_DGPackGroup_ML ON P_DGPackGroup_ML.ParamID = "
                sSQL &= "  P_DGPackGroup.ID AND P_DGPackGroup_ML.LanguageID = " & sysInfo.CurrentLanguageID
                sSQL &= "  LEFT JOIN Param AS P_DGPackTypeUOM ON P_DGPackTypeUOM.ID = Product.DGPackTypeUOMID "
                sSQL &= "  LEFT JOIN Param_ML AS P_DGPackTypeUOM_ML ON P_DGPackTypeUOM_ML.ParamID = "
                sSQL &= "  P_DGPackTypeUOM.ID AND P_DGPackTypeUOM_ML.LanguageID = " & sysInfo.CurrentLanguageID
                sSQL &= "  LEFT JOIN ProdAltUOM ON ProdAltUOM.ProductID = Product.ID "
                sSQL &= "  AND ProdAltUOM.UOMID = Product.SOH_UOMID "
                sSQL &= "  LEFT JOIN ProdAltUOM AS DGUOM ON DGUOM.ProductID = Product.ID "
                sSQL &= "  AND DGUOM.UOMID = Product.DGPackTypeUOMID "
                sSQL &= "  LEFT JOIN ProdAltUOM AS LineUOM ON LineUOM.ID = CustomerOrderProducts.ProductUOMID "
                sSQL &= "  WHERE Product.DGClassID > 0 "

                sSQL &= "  ) AS GroupByTable "
                ' Must list every non-aggregated column of the outer SELECT, or the database
                ' rejects the query. For example, two products sharing all of these values, with
                ' TotalWeight 18 and 7, come back as a single row with 25.
                sSQL &= " Group By "
                sSQL &= " DGShippingDesc "
                sSQL &= "  ,DGClassDesc "
                sSQL &= "  ,DGClassCode "
                sSQL &= "  ,DGSubClassCode "
                sSQL &= "  ,DGSubClassDesc "
                sSQL &= "  ,DGUNIDNUmber "
                sSQL &= "  ,DGPackGroupCode "
                sSQL &= "  ,DGPackTYpeUOMDesc "
                sSQL &= "  ,DGPackTYpeUOMCode "
                sSQL &= "  ,DGEPGNumber "
                sSQL &= "  ,Hazchem "

            End If


            ' The whole SQL string runs in one call. When the order has no dangerous-goods
            ' products, the view has no rows.
            dvwDG = typConnection.dbcConnector.GetDataView(sSQL)

        Catch ex As Exception
            ' Reports the failure under this method's name; the method then returns the empty view
            ' created at the start.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex,
                                                 MsgBoxStyle.Critical)
        End Try

        Return dvwDG

    End Function

#End Region

    ''' <summary>
    ''' Marks an order as merged and returns True only if both database steps succeed. A locked
    ''' order gets a message and False without touching the database. The commitment rollback and
    ''' the status update run as two separate ExecTransaction calls, so if the update fails the
    ''' rollback has already been applied and the status is unchanged.
    ''' </summary>
    Public Shared Function SetStatusToMerged(ByVal typCustomerOrder As cls_CustomerOrder,
                                             ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnCommitResult As Boolean
        Try
            Dim sSQL As String = ""
            Dim sStatusName As String = ""

            ' Zero means the lock type has not yet been looked up. The ID found, the
            ' RECORD_LOCK_TYPE parameter whose NumField1 equals the CustomerOrder lock type, is
            ' kept in the shared field for later calls.
            If _lLockTypeID = 0 Then
                _lLockTypeID = typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", ManageParameters.SearchParam_Types.NumField1,
                                                                    eRecordLockType.CustomerOrder,
                                                                    ManageParameters.SearchParam_SortByTypes.ID)
            End If


            ' sStatusName is passed into CheckLock and then shown in the message, so it carries
            ' the lock's status text back out.
            If clsRecordLock.CheckLock(_lLockTypeID, typCustomerOrder.ID, False, typConnection, sStatusName) Then
                ' The order is shown as order number and back order number joined by a dash, for
                ' example 1001-2.
                typConnection.chlHandler.MLMsg_Handler("clsCustomerOrder_15", MsgBoxStyle.Exclamation, New String() {typCustomerOrder.OrderNo & "-" & typCustomerOrder.BackOrderNo, sStatusName})
                Return False
            End If

            ' Builds the rollback SQL for this order's commitments using the fixed flags shown; it
            ' runs before the status change.
            sSQL = clsCustomerOrderLine.GetSQL_RollbackCommitments(typCustomerOrder.ID, False, 0, typConnection, True, False, False)
            blnCommitResult = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' The merged status ID is looked up from the CUSTOMER_ORDER_PHYSICAL_STATUS
            ' parameters, and LastUpdated takes the database server's time.
            sSQL = "UPDATE CustomerOrder SET OperationalStatusID = " & clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.Merged)
            sSQL &= ", LastUpdated = Getdate() "
            sSQL &= " WHERE ID = " & typCustomerOrder.ID
            ' The status is changed only after the rollback succeeded; otherwise the False result
            ' from the rollback is returned.
            If blnCommitResult Then
                blnCommitResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' Any exception in either step makes the method return False.
            blnCommitResult = False
        End Try
        Return blnCommitResult
    End Function

    ''' <summary>
    ''' Replaces the order's extra charges with a single freight line taken from the consignment
    ''' total, then saves through SaveCustomerOrderExtraCharges. Errors are reported, not raised, so
    ''' callers cannot tell from this method whether the save worked.
    ''' </summary>
    Private Shared Sub PopulateCustomerOrderExtraChargeFromConsignmentTotal(typConsignment As cls_TMS_Consignment, typCustomerOrder As cls_CustomerOrder, typConnection As clsConnectionVars)
        Try

            typCustomerOrder.CustomerOrderExtraCharges.Initialize()
            ' Shrinks the array to exactly one slot, so any other charge entries held on the order
            ' object are dropped before the save.
            ReDim Preserve typCustomerOrder.CustomerOrderExtraCharges(0)

            Dim typNewChargeLine As cls_CustomerOrderExtraCharges = New cls_CustomerOrderExtraCharges()
            typNewChargeLine.CustomerOrderID = typCustomerOrder.ID
            ' A quantity of 1 keeps rate and total equal. For example, a consignment total of
            ' 150.00 gives a rate of 150.00 and a total of 150.00.
            typNewChargeLine.ChargeQuantity = 1
            typNewChargeLine.ChargeRate = typConsignment.Total
            typNewChargeLine.ChargeTotal = typConsignment.Total
            typNewChargeLine.Description = "Consignment Freight"
            ' Flagged as manually overridden because the amount comes from the consignment rather
            ' than from a charge calculation.
            typNewChargeLine.ManualOverride = DBConnector.YesNoType.Yes

            typCustomerOrder.CustomerOrderExtraCharges(0) = typNewChargeLine
            clsCustomerOrderExtraCharges.SaveCustomerOrderExtraCharges(typCustomerOrder, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the order's shipment detail records into a DataSet and then copies them onto the order
    ''' object. Returns True only when PopulateOrderShipmentDetails reports success.
    ''' </summary>
    Public Shared Function GetOrderShipmentDetails(typCustomerOrder As cls_CustomerOrder, typConnection As clsConnectionVars) As Boolean
        ' Assigned up front because the Catch path has no Return, so an exception makes the
        ' function return False.
        GetOrderShipmentDetails = False
        Dim blnSuccess As Boolean = False
        Try
            'Get despatch detail records
            Dim dsOrderShipmentDetails As DataSet = clsCustomerOrderShipmentDetail.GetCustomerOrderShipmentDetails(typCustomerOrder, typConnection)
            If clsCustomerOrderShipmentDetail.PopulateOrderShipmentDetails(typCustomerOrder, dsOrderShipmentDetails, typConnection) Then
                blnSuccess = True
            End If
            Return blnSuccess
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Prints the despatch docket for a saved order and, when the client preference allows it, the
    ''' pallet despatch document.
    ''' </summary>
    Public Shared Sub PrintDespatch(typCustomerOrder As cls_CustomerOrder, typConnection As clsConnectionVars)
        Try
            With typCustomerOrder
                ' Orders with an ID of zero or less have not been saved, so nothing is printed and
                ' no error is raised.
                If .ID > 0 Then
                    ' Sends one copy to the Unknown output destination, keyed on CustomerOrderID,
                    ' using the despatch docket format set on the order's principal.
                    clsCommonFunctions.GenericPrintICSForm(typConnection, enumICSFormsReportItem.WMS_DespatchDocket, "CustomerOrderID", .ID, Nothing, enumICSFormsOutputDestination.Unknown, 1, .Principal.DespatchDocketFormatID)

                    ' The pallet despatch document prints only when the client preference equals
                    ' the Yes ID and the order has at least one package.
                    If clsClientPreferences.GetClientPrefDefaultID("PRINT_PALLET_DESPATCH_DOC", typConnection) = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ManageParameters.ReturnTypes.ID) Then
                        ' The package list is fetched only to test whether any packages exist.
                        Dim lstPackages As List(Of cls_CustomerOrderPackage) = clsCustomerOrderPackage.GetCustomerOrderPackage(.ID, typConnection)
                        If lstPackages.Count > 0 Then
                            ' Unlike the docket above, no format ID is passed for the pallet
                            ' document.
                            clsCommonFunctions.GenericPrintICSForm(typConnection, enumICSFormsReportItem.WMS_PalletDespatchDocument, "CustomerOrderID", .ID, Nothing, enumICSFormsOutputDestination.Unknown, 1)
                        End If
                    End If
                End If

            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when the principal does not auto-email despatch dockets. It returns False only
    ''' when the email call reports failure or throws, and bWithinTxn is passed straight through to
    ''' the email call.
    ''' </summary>
    Private Shared Function EmailDespatchDocket(typCustomerOrder As cls_CustomerOrder, typConnection As clsConnectionVars, bWithinTxn As Boolean) As Boolean

        EmailDespatchDocket = True
        Try

            ' The principal's setting is converted with CBool, so any value CBool treats as True
            ' turns the email on.
            If CBool(typCustomerOrder.Principal.AutoEmailDespatchDocket) Then
                Dim typEmail As New DBStructure.clsEmailLog.CustomerOrder(typConnection)
                ' The order ID and its reference are passed to EmailCustomerOrder, and its Boolean
                ' result becomes the method's result.
                EmailDespatchDocket = typEmail.EmailCustomerOrder(typCustomerOrder.ID, typCustomerOrder.Reference, bWithinTxn)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            EmailDespatchDocket = False
        End Try

    End Function

End Class

Public Class clsCustomerOrderBatch

End Class

Public Class clsCustomerOrderBatchBin

End Class
