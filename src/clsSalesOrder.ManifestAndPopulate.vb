' Links a sales order's consignment to a delivery manifest and loads sales orders and their
' related customer, warehouse and fleet details from database rows. AutoManifestConsignment first
' looks for an open manifest that matches the order's delivery run, date and depots. If none is
' found, it can ask CreateManifestFromTemplate to build one, and it then attaches the
' consignment's planning record, found by GetConsignmentPlanningID, to that manifest.
' Populate_SalesOrders calls Populate_SalesOrder once per row and loads each order's lines. The
' Populate* subs fill extra objects on an order that already holds its IDs. Every method reports
' exceptions through typConnection.chlHandler instead of throwing them.
Imports System.Data.SqlClient
Imports System.IO

Imports CentralHandlerLibrary.Handler
Imports CommonLibrary.clsCommonFunctions
Imports CommonLibrary.clsMathsFunc
Imports CommonLibrary.clsStringFunc
Imports DBConnector.DBConnector
Imports DBConnector.clsDBConnections
Imports DBStructure.clsTMS_Manifest
Imports ICS_Enums.clsCommonEnums
Imports Pricing.cls_Price

Imports DBConnector

Partial Public Class clsSalesOrder
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' Returns False only after an error has been reported. It returns True both when the
    ''' consignment was linked and when there was nothing to link to, such as no matching manifest
    ''' with auto-create off, no template, or no planning record. A nonzero lPreferManifestID skips
    ''' the search and is used directly as the target manifest. bWithinTxn is passed on unchanged to
    ''' manifest creation and to linking, so both run inside or outside the caller's transaction
    ''' together.
    ''' </summary>
    Private Shared Function AutoManifestConsignment(ByVal typSalesOrder As cls_SalesOrder, ByVal typConsignment As cls_TMS_Consignment, _
                                                    ByVal bWithinTxn As Boolean, ByVal typConnection As clsConnectionVars, _
                                                    ByVal bAutoCreateManifest As Boolean, _
                                                    Optional ByVal lPreferManifestID As Int64 = 0) As Boolean
        Try

            Dim strSQL As String
            Dim dtsDM As DataSet
            Dim dteSchedDate As Date
            ' This starts at 0 and stays 0 unless a manifest is found or created. The later zero
            ' check depends on that.
            Dim lManifestID As Int64

            ' The search runs only when the caller did not name a manifest.
            If lPreferManifestID = 0 Then
                dteSchedDate = typSalesOrder.DeliveryDate

                strSQL = "SELECT TOP 1 TMS_Manifest.ID " & _
                         "FROM TMS_Manifest "
                ' The LEFT JOIN lets a manifest match either through its own DeliveryRunID or
                ' through any run linked in TMS_ManifestDeliveryRun. A manifest with several
                ' linked runs can give several rows, and TOP 1 keeps one of them.
                strSQL &= " LEFT JOIN TMS_ManifestDeliveryRun ON TMS_ManifestDeliveryRun.ManifestID = TMS_Manifest.ID "
                ' Find manifest that is for the same delivery run as the sales order. It will also need to be within the scheduled date
                strSQL &= " WHERE (TMS_Manifest.DeliveryRunID = " & typSalesOrder.DeliveryRunID
                strSQL &= " OR TMS_ManifestDeliveryRun.DeliveryRunID = " & typSalesOrder.DeliveryRunID & ")"
                ' Only manifests whose status equals the code returned by the MANIFEST_STATUS
                ' parameter lookup can receive the consignment.
                strSQL &= " AND StatusID = " & clsParamVar.GetID(typConnection, "MANIFEST_STATUS", 0, ManageParameters.ReturnTypes.Code)
                ' The window runs from the DeliveryDate value as stored up to DateEndofDay of that
                ' date. If DeliveryDate carries a time of day, manifests starting earlier that day
                ' fall outside the window.
                strSQL &= " AND EstStartDateTime >= " & typConnection.dbcConnector.Date2SQL(dteSchedDate)
                strSQL &= " AND EstStartDateTime <= " & typConnection.dbcConnector.Date2SQL(clsCommonFunctions.DateEndofDay(dteSchedDate, typConnection))
                strSQL &= " AND FromDepotID = " & typConsignment.PickupDepotID

                ' For example, pickup depot 5 and delivery depot 5 add the FromDepotID = ToDepotID
                ' clause. Pickup depot 5 and delivery depot 7 add FromDepotID <> ToDepotID
                ' instead.
                If typConsignment.PickupDepotID = typConsignment.DeliveryDepotID Then
                    ' The consignment is within the same depot so must be delivery to a local customer
                    strSQL &= " AND FromDepotID = ToDepotID "
                Else
                    ' The consignment is between depots so will need to be linked to an inter-depot manifest.
                    strSQL &= " AND FromDepotID <> ToDepotID "
                End If

                ' If several manifests match, TOP 1 has no ORDER BY, so the database decides which
                ' ID comes back.
                dtsDM = typConnection.dbcConnector.GetDataSet(strSQL)

                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDM)
                    Case DBConnector.TrueFalseErrorType.Error
                        ' This reports the connector's stored exception instead of a caught one,
                        ' because GetDataSet signals failure through DatasetIsEmpty rather than by
                        ' throwing.
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        Return False
                    Case DBConnector.TrueFalseErrorType.False
                        lManifestID = dtsDM.Tables(0).Rows(0)("ID")
                    Case DBConnector.TrueFalseErrorType.True
                        If bAutoCreateManifest Then
                            ' Now create the manifest record
                            If Not CreateManifestFromTemplate(typSalesOrder, typConsignment, dteSchedDate, lManifestID, bWithinTxn, typConnection) Then
                                Return False
                            End If
                            ' A zero here means no template matched and no manifest was built. The
                            ' consignment is left unlinked, but the call still counts as
                            ' successful.
                            If lManifestID = 0 Then
                                Return True
                            End If
                            lPreferManifestID = lManifestID
                        Else
                            Return True
                        End If
                End Select
            Else
                lManifestID = lPreferManifestID
            End If

            ' A planning ID of 0 comes back both when no planning row exists and when the lookup
            ' failed. Either way the link step is skipped.
            Dim lPlanningID As Int64 = GetConsignmentPlanningID(typConsignment.ID, typConnection)

            If lPlanningID > 0 Then
                ' The consignment is attached as a Delivery-type entry through its planning
                ' record, not its consignment ID. The result of that call becomes this function's
                ' result.
                Return clsTMS_Manifest.SetConsignmentToManifest(0, lPlanningID, lManifestID, 0, _
                                                                e_ManifestType.Delivery, New clsTrackingParams(typConnection), _
                                                                typConnection, bWithinTxn)
            End If

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a new manifest for dteScheduledDate from the first template that matches the order's
    ''' delivery run and the consignment's depots. On success, the new manifest's ID is written to
    ''' the ByRef lManifestID. When no template matches, it returns True and leaves lManifestID as
    ''' it was, so callers must start it at 0 to tell the two outcomes apart.
    ''' </summary>
    Private Shared Function CreateManifestFromTemplate(ByVal typSalesOrder As cls_SalesOrder, ByVal typConsignment As cls_TMS_Consignment, _
                                                       ByVal dteScheduledDate As Date, ByRef lManifestID As Int64, _
                                                       ByVal bWithinTxn As Boolean, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim lManifestTemplateID As Int64
            Dim strSQL As String
            Dim dtsTmpl As DataSet

            strSQL = "SELECT TOP 1 TMS_ManifestTemplate.ID " & _
                     "FROM TMS_ManifestTemplate "
            ' Unlike the manifest search, the template search applies no status or date filter.
            ' Templates are matched on delivery run and depots only.
            strSQL &= " LEFT JOIN TMS_ManifestDeliveryRunTemplate ON TMS_ManifestDeliveryRunTemplate.ManifestID = TMS_ManifestTemplate.ID "
            ' Find manifest that is for the same delivery run as the sales order.
            strSQL &= " WHERE (TMS_ManifestTemplate.DeliveryRunID = " & typSalesOrder.DeliveryRunID
            strSQL &= " OR TMS_ManifestDeliveryRunTemplate.DeliveryRunID = " & typSalesOrder.DeliveryRunID & ")"
            ' The depot test below mirrors the one in AutoManifestConsignment, so a local
            ' consignment only picks a local template and an inter-depot one only picks an
            ' inter-depot template.
            strSQL &= " AND FromDepotID = " & typConsignment.PickupDepotID

            If typConsignment.PickupDepotID = typConsignment.DeliveryDepotID Then
                ' The consignment is within the same depot so must be delivery to a local customer
                strSQL &= " AND FromDepotID = ToDepotID "
            Else
                ' The consignment is between depots so will need to be linked to an inter-depot manifest.
                strSQL &= " AND FromDepotID <> ToDepotID "
            End If

            dtsTmpl = typConnection.dbcConnector.GetDataSet(strSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTmpl)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    ' As with the manifest search, TOP 1 without ORDER BY leaves the choice among
                    ' several matching templates to the database.
                    lManifestTemplateID = dtsTmpl.Tables(0).Rows(0)("ID")
                Case DBConnector.TrueFalseErrorType.True
                    ' No manifest template on file for this consignment so just exit.
                    Return True
            End Select

            ' A manifest template record has been found, now create manifest record.
            Dim bReturn As Boolean
            Dim lNewQdocID As Int64

            ' lNewQdocID receives the new manifest's ID from CreateManifest and is copied to the
            ' caller only when CreateManifest reports success.
            bReturn = clsTMS_ManifestTemplate.CreateManifest(lManifestTemplateID, dteScheduledDate, typConnection, lNewQdocID, bWithinTxn)
            If bReturn Then
                lManifestID = lNewQdocID

                Return True
            Else
                Return False
            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the ID of the consignment planning row for lConsignmentID whose
    ''' LocationReferenceTypeID matches the code from the TRACKING_LOCATION parameter lookup. If an
    ''' exception occurs, it is reported and the function ends without a Return, so the Int64 result
    ''' is 0.
    ''' </summary>
    Private Shared Function GetConsignmentPlanningID(ByVal lConsignmentID As Int64, _
                                                     ByVal typConnection As clsConnectionVars) As Int64
        Try
            Dim lOrderOpenIDTyp As Int64 = clsParamVar.GetID(typConnection, "TRACKING_LOCATION", 3, _
                                                             ManageParameters.ReturnTypes.Code)

            ' The value is read straight from .ID of whatever GetTMS_ConsignmentPlanning returns.
            ' A result object without a matching row yields whatever ID that object holds.
            Return clsConsignmentPlanning.GetTMS_ConsignmentPlanning( _
                    "WHERE ConsignmentID = " & lConsignmentID & " AND LocationReferenceTypeID = " & lOrderOpenIDTyp, _
                    typConnection).ID

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Replaces typSalesOrder.Customer with a debtor loaded by the order's CustomerID, then fills
    ''' in that debtor's postal address. CustomerID must already be set, normally by
    ''' Populate_SalesOrder. Errors are reported and leave Customer as far as it got.
    ''' </summary>
    Public Shared Sub PopulateCustomer(ByVal typSalesOrder As cls_SalesOrder, ByVal typConnection As clsConnectionVars)
        Try
            Dim lCustomerID As Int64
            Dim strSQL As String
            Dim dtsCustomer As DataSet

            lCustomerID = typSalesOrder.CustomerID
            strSQL = clsDebtor.GetSQL_Debtor(" WHERE ID = " & lCustomerID, typConnection)
            dtsCustomer = typConnection.dbcConnector.GetDataSet(strSQL)
            typSalesOrder.Customer = clsDebtor.Populate_Debtor(dtsCustomer, typConnection)

            ' The address lookup needs PostalAddressID from the debtor just loaded, so it must run
            ' after Populate_Debtor.
            With typSalesOrder.Customer
                ' Get the Postal Address.
                Call clsAddress.GetAddress(typConnection, .PostalAddressID, .PostalAddress)
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Copies warehouse settings for typSalesOrder.WarehouseID onto the order's private warehouse
    ''' fields.
    ''' </summary>
    Public Shared Sub PopulateWarehouse(ByVal typSalesOrder As cls_SalesOrder, ByVal typConnection As clsConnectionVars)
        Try
            ' These three are cleared first so that a failed lookup or a missing warehouse leaves
            ' known defaults, not values from an earlier load.
            typSalesOrder._WarehouseInStocktake = False
            typSalesOrder._WarehouseSingleBin = False
            typSalesOrder._WarehouseDespatchLocationID = 0
            Dim strSql As String = "SELECT SingleBinProduct,InStocktake, DespatchLocationID, RFBarcodeFlag " & _
                                            "FROM WMS_Warehouse " & _
                                            "WHERE ID = " & typSalesOrder.WarehouseID
            Dim dtsWarehouse As DataSet = typConnection.dbcConnector.GetDataSet(strSql)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsWarehouse)
                ' The numeric cases follow the DatasetIsEmpty results named in the other methods
                ' here. On error, the fields keep the defaults set above.
                Case -1 'Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                         typConnection.dbcConnector.GetErrorException, _
                                                         MsgBoxStyle.Critical)
                Case 0 'Records Found
                    Dim drwWarehouse As DataRow = dtsWarehouse.Tables(0).Rows(0)
                    ' A column counts as set only when it equals YesNoType.Yes. Any other stored
                    ' value leaves the flag False.
                    If drwWarehouse("SingleBinProduct") = DBConnector.YesNoType.Yes Then
                        typSalesOrder._WarehouseSingleBin = True
                    End If
                    If drwWarehouse("InStocktake") = DBConnector.YesNoType.Yes Then
                        typSalesOrder._WarehouseInStocktake = True
                    End If
                    typSalesOrder._WarehouseDespatchLocationID = drwWarehouse("DespatchLocationID")
                    ' _WarehouseRFFlag is not cleared at the top, so when no warehouse row is
                    ' found it keeps whatever value it already held.
                    typSalesOrder._WarehouseRFFlag = drwWarehouse("RFBarcodeFlag")
                Case 1 'No Records
                    'Do Nothing
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Loads a fleet record into typSalesOrder.Fleet, but only when the SALES_ORDER default
    ''' SO_VEHICLE equals the Yes value from clsYesNoVar. Otherwise it returns without touching
    ''' Fleet.
    ''' </summary>
    Public Shared Sub PopulateFleet(ByVal typSalesOrder As cls_SalesOrder, ByVal typConnection As clsConnectionVars)
        Try
            'Ensure Customisation is enabled for this value.
            If _typDefault Is Nothing Then _typDefault = New clsDefaultValueVar(typConnection, "SALES_ORDER")
            ' Val turns the stored default into a number, so a missing or non-numeric setting
            ' becomes 0. That only enables the vehicle lookup if the Yes value is also 0.
            If Not Val(_typDefault.GetValue("SO_VEHICLE", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes) Then Exit Sub

            Dim lFleetID As Int64
            Dim strSQL As String
            Dim dtsFleet As DataSet

            ' The fleet ID is taken from NumField1 on the order. If that field holds 0, the query
            ' asks for fleet ID 0.
            lFleetID = typSalesOrder.NumField1
            strSQL = clsFleet.GetSQL_Fleet(" WHERE ID = " & lFleetID, typConnection)
            dtsFleet = typConnection.dbcConnector.GetDataSet(strSQL)
            typSalesOrder.Fleet = clsFleet.Populate_Fleet(dtsFleet, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one order per row of the first table in the dataset and loads each order's lines with
    ''' a separate query per order. An exception is reported and stops the loop, and the orders
    ''' built up to then are still returned. An empty table gives an empty list.
    ''' </summary>
    Public Shared Function Populate_SalesOrders(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars) As List(Of cls_SalesOrder)
        Dim lstTyp As New List(Of cls_SalesOrder)
        Dim intCount As Int64
        Dim typSalesOrder As cls_SalesOrder
        Try
            For intCount = 0 To dtsDataset.Tables(0).Rows.Count - 1
                ' intCount selects the row, so each order reads its own row rather than the
                ' default row 0.
                typSalesOrder = Populate_SalesOrder(dtsDataset, typConnection, intCount)
                ' If Populate_SalesOrder returned Nothing after a dataset error, reading its ID
                ' throws. The catch below then ends the loop.
                typSalesOrder.SalesOrderLines = clsSalesOrderLine.GetSalesOrderLines(typSalesOrder.ID, typConnection)
                lstTyp.Add(typSalesOrder)
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstTyp
    End Function


    ''' <summary>
    ''' Copies one row, chosen by lRow and defaulting to row 0, into a new cls_SalesOrder. On a
    ''' dataset error it returns Nothing. When the table has no rows it returns a blank new order.
    ''' If an exception occurs, the order comes back filled only up to the failing column.
    ''' </summary>
    Public Shared Function Populate_SalesOrder(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Int64 = 0) As cls_SalesOrder
        Dim typSalesOrder As New cls_SalesOrder
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case -1
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Function
                Case 0
                    ' lRow must be a valid row index. An index past the end throws, and that
                    ' exception is reported by the catch.
                    With dtsDataset.Tables(0).Rows(lRow)
                        typSalesOrder.ID = .Item("ID")
                        ' ToString turns a null text column into a string instead of throwing,
                        ' whereas direct assignments such as CustomerID throw on DBNull.
                        typSalesOrder.OrderNo = .Item("OrderNo").ToString
                        typSalesOrder.BackOrderNo = .Item("BackOrderNo").ToString
                        ' Only the date columns are checked for DBNull. A null date keeps the
                        ' property's existing value.
                        If Not IsDBNull(.Item("OrderDate")) Then typSalesOrder.OrderDate = .Item("OrderDate")
                        typSalesOrder.CustomerID = .Item("CustomerID")
                        ' ProspectID is read only when the query supplied that column, so queries
                        ' without it still load. In that case ProspectID keeps its existing value.
                        If dtsDataset.Tables(0).Columns.Contains("ProspectID") Then
                            typSalesOrder.ProspectID = .Item("ProspectID")
                        End If
                        typSalesOrder.EmployeeID = .Item("EmployeeID")
                        typSalesOrder.CustomerReference = .Item("CustomerReference").ToString
                        typSalesOrder.Reference = .Item("Reference").ToString
                        typSalesOrder.CustomerPickupFlag = .Item("CustomerPickupFlag")
                        typSalesOrder.DestinationID = .Item("DestinationID")
                        typSalesOrder.DestinationManAddress = .Item("DestinationManAddress")
                        typSalesOrder.DestinationName = .Item("DestinationName").ToString
                        typSalesOrder.DestinationAddressID = .Item("DestinationAddressID")
                        typSalesOrder.DestinationContactName = .Item("DestinationContactName").ToString
                        typSalesOrder.DestinationTelephoneNo = .Item("DestinationTelephoneNo").ToString
                        typSalesOrder.DestinationAreaID = .Item("DestinationAreaID")
                        typSalesOrder.DeliveryFlag = .Item("DeliveryFlag")
                        If Not IsDBNull(.Item("DeliveryDate")) Then typSalesOrder.DeliveryDate = .Item("DeliveryDate")
                        If Not IsDBNull(.Item("DeliveryTimeFrom")) Then typSalesOrder.DeliveryTimeFrom = .Item("DeliveryTimeFrom")
                        If Not IsDBNull(.Item("DeliveryTimeTo")) Then typSalesOrder.DeliveryTimeTo = .Item("DeliveryTimeTo")
                        typSalesOrder.WarehouseID = .Item("WarehouseID")
                        typSalesOrder.DispatchBinID = .Item("DispatchBinID")
                        typSalesOrder.OperationalStatusID = .Item("OperationalStatusID")
                        typSalesOrder.FinancialStatusID = .Item("FinancialStatusID")
                        typSalesOrder.Instructions = .Item("Instructions").ToString
                        typSalesOrder.OrderPrinted = .Item("OrderPrinted")
                        typSalesOrder.DespatchDockedPrinted = .Item("DespatchDockedPrinted")
                        typSalesOrder.AllowPartialBackorders = .Item("AllowPartialBackorders")
                        typSalesOrder.Operator = .Item("Operator").ToString
                        typSalesOrder.SubTotal = .Item("SubTotal")
                        typSalesOrder.LocalSubTotal = .Item("LocalSubTotal")
                        typSalesOrder.TotalExtraCharges = .Item("TotalExtraCharges")
                        typSalesOrder.LocalTotalExtraCharges = .Item("LocalTotalExtraCharges")
                        typSalesOrder.Tax = .Item("Tax")
                        typSalesOrder.LocalTax = .Item("LocalTax")
                        typSalesOrder.TotalAmount = .Item("TotalAmount")
                        typSalesOrder.LocalTotalAmount = .Item("LocalTotalAmount")
                        typSalesOrder.ExciseDutyAmount = .Item("ExciseDutyAmount")
                        typSalesOrder.IsExciseExempt = .Item("IsExciseExempt")
                        typSalesOrder.Notes = .Item("Notes").ToString
                        If Not IsDBNull(.Item("LastUpdated")) Then typSalesOrder.LastUpdated = .Item("LastUpdated")
                        typSalesOrder.LastUserID = .Item("LastUserID")
                        typSalesOrder.ChargeZoneID = .Item("ChargeZoneID")
                        typSalesOrder.DeliveryRunID = .Item("DeliveryRunID")
                        typSalesOrder.ConsignmentReference = .Item("ConsignmentReference").ToString
                        If Not IsDBNull(.Item("DateEntered")) Then typSalesOrder.DateEntered = .Item("DateEntered")
                        typSalesOrder.EnteredByID = .Item("EnteredByID")
                        typSalesOrder.SalesmanID = .Item("SalesmanID")
                        typSalesOrder.SalesAreaID = .Item("SalesAreaID")
                        typSalesOrder.TaxExemptFlag = .Item("TaxExemptFlag")
                        typSalesOrder.TaxExempt = .Item("TaxExempt").ToString
                        typSalesOrder.InvoiceID = .Item("InvoiceID")
                        typSalesOrder.CarrierID = .Item("CarrierID")
                        typSalesOrder.IsDirectInvoice = .Item("IsDirectInvoice")
                        typSalesOrder.IsCreditNote = .Item("IsCreditNote")
                        typSalesOrder.QuoteID = .Item("QuoteID")
                        typSalesOrder.CreditStock = .Item("CreditStock")
                        typSalesOrder.CreditInvoiceID = .Item("CreditInvoiceID")
                        typSalesOrder.CreditReasonID = .Item("CreditReasonID")
                        If Not IsDBNull(.Item("DespatchDate")) Then typSalesOrder.DespatchDate = .Item("DespatchDate")
                        If Not IsDBNull(.Item("InvoiceDate")) Then typSalesOrder.InvoiceDate = .Item("InvoiceDate")
                        typSalesOrder.TaxTypeID = .Item("TaxTypeID")
                        typSalesOrder.DeliveryRequired = .Item("DeliveryRequired")
                        typSalesOrder.AssignedToID = .Item("AssignedToID")
                        typSalesOrder.DespatchedByID = .Item("DespatchedByID")
                        typSalesOrder.NumField1 = .Item("NumField1")
                        typSalesOrder.NumField2 = .Item("NumField2")
                        ' TextField1 to TextField3 are assigned without ToString, unlike the other
                        ' text columns, so a null in them throws here.
                        typSalesOrder.TextField1 = .Item("TextField1")
                        typSalesOrder.TextField2 = .Item("TextField2")
                        typSalesOrder.TextField3 = .Item("TextField3")
                        typSalesOrder.FlagField1 = .Item("FlagField1")
                        typSalesOrder.FlagField2 = .Item("FlagField2")
                        typSalesOrder.BulkPickSlipID = .Item("BulkPickSlipID")
                        typSalesOrder.SubcontractorID = .Item("SubcontractorID")
                        typSalesOrder.TransportModeID = .Item("TransportModeID")
                        typSalesOrder.TotalCartons = .Item("TotalCartons")
                        ' A second copy of the status as read is kept in _OrigOperationalStatusID.
                        ' That copy stays unchanged if OperationalStatusID is later set on the
                        ' object.
                        typSalesOrder._OrigOperationalStatusID = .Item("OperationalStatusID")
                        typSalesOrder.IsImported = .Item("IsImported")
                        typSalesOrder.OrderTypeID = .Item("OrderTypeID")
                        typSalesOrder.MFGWarehouseID = .Item("MFGWarehouseID")
                        typSalesOrder.ProFormaInvoiceID = .Item("ProFormaInvoiceID")
                        If Not IsDBNull(.Item("ExportedDate")) Then typSalesOrder.ExportedDate = .Item("ExportedDate")
                        If Not IsDBNull(.Item("OrderChangedDate")) Then typSalesOrder.OrderChangedDate = .Item("OrderChangedDate")
                        typSalesOrder.MaxNumberUsed = .Item("MaxNumberUsed")
                        typSalesOrder.OrderSourceID = .Item("OrderSourceID")
                        typSalesOrder.IncotermID = .Item("IncotermID")
                        typSalesOrder.ReceiverPort = .Item("ReceiverPort")
                        typSalesOrder.WeighbridgeDocket = .Item("WeighbridgeDocket")
                        typSalesOrder.IndentPurchaseOrderID = .Item("IndentPurchaseOrderID")
                        typSalesOrder.CurrencyID = .Item("CurrencyID")
                        typSalesOrder.ExchangeRate = .Item("ExchangeRate")
                        typSalesOrder.AllowReceiptByCarton = .Item("AllowReceiptByCarton")
                        If Not IsDBNull(.Item("ActualDespatchDate")) Then typSalesOrder.ActualDespatchDate = .Item("ActualDespatchDate")
                        typSalesOrder.StockReOrderID = .Item("StockReOrderID")
                    End With
                ' Any other DatasetIsEmpty result, including an empty table, leaves the order at
                ' its constructor defaults.
                Case Else
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typSalesOrder
    End Function

End Class
