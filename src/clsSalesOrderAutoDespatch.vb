' Despatches or pick-fills sales orders automatically by allocating stock to each order line and
' then saving the order through clsSalesOrder.UpdateSalesOrder. DespatchSalesOrder and
' GenerateSalesOrderPick send each line through AutoGeneratePick and PopulateLine. These ask
' clsSalesOrderPickBin.GetPickBins for candidate bins, and GetLineBatchDetails splits the line's
' stock quantity across them, either greedily or, when packages are required, through
' clsSalesOrderAutoFillShippedQty. DespatchSalesOrder_FromPurchaseOrder instead copies the
' received batch details of a linked purchase order onto the sales lines. The shared WMS default
' cache is filled lazily by the public entry points and read for the ALLOW_NEGATIVE setting;
' AutoGeneratePick_FromPurchaseOrder reads it without filling it, so it depends on its caller
' loading it first. Errors are reported through the connection's handler and turned into a False
' or empty result rather than rethrown.
Imports LANTAVIA_Enums
Imports DBConnector
Imports CommonLibrary

Public Class clsSalesOrderAutoDespatch

    ''' <summary>
    ''' Loaded once from WMS_GEN_DEFAULTS with the connection of whichever call first finds it
    ''' Nothing; nothing in this class resets it, so later calls, even on a different connection,
    ''' read the same cached defaults.
    ''' </summary>
    Private Shared _typClientPref_WMSDefault As clsDefaultValueVar

    ''' <summary>
    ''' Returns True when the order already has the despatched physical status or when the pick and
    ''' the save both succeed. Returns False when the order is locked, no pick could be made, the
    ''' save fails or an exception is caught. bWasAbletoPick is only ever set to True here, so the
    ''' caller's initial value survives any failure.
    ''' </summary>
    Public Shared Function DespatchSalesOrder(ByVal lSalesOrderID As Long, ByVal bRemoveRecordlocks As Boolean, ByVal typConnection As clsConnectionVars, ByRef bWasAbletoPick As Boolean) As Boolean

        Try
            Dim strStatus As String = ""
            Dim strSQL As String = ""
            Dim bAllowNegatives As Boolean = False

            Dim typSalesOrder As cls_SalesOrder = clsSalesOrder.GetSalesOrderDetail(lSalesOrderID, typConnection)

            ' The status ID compared here is the same one written after a successful pick below,
            ' so a second call on an already despatched order returns True without touching locks,
            ' stock or the database.
            If typSalesOrder.OperationalStatusID = clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", 6, ManageParameters.ReturnTypes.NumField1, False) Then
                Return True
            End If

            If _typClientPref_WMSDefault Is Nothing Then _typClientPref_WMSDefault = New clsDefaultValueVar(typConnection, "WMS_GEN_DEFAULTS")
            ' The ALLOW_NEGATIVE default is compared with the Yes value; the result is handed to
            ' UpdateSalesOrder, while AutoGeneratePick reads the same setting again for its own
            ' bin allocation.
            bAllowNegatives = _typClientPref_WMSDefault.GetValue_DefaultValue("ALLOW_NEGATIVE") = clsYesNoVar.Yes(typConnection)

            If bRemoveRecordlocks Then

                ' With bRemoveRecordlocks set, every RecordLock row of this record-lock type for
                ' the order is deleted before picking, and no lock check is made.
                strSQL = "DELETE FROM RecordLock WHERE RefTypeID = " & clsParamVar.GetID(typConnection, "RECORD_LOCK_TYPE", 91, ManageParameters.ReturnTypes.NumField1, False)
                strSQL &= " AND ReferenceID = " & lSalesOrderID
                typConnection.dbcConnector.ExecSQL(strSQL)

            Else
                ' Without lock removal, a lock reported by CheckLock stops the despatch. The
                ' message shows the order and back-order numbers joined by a dash, for example
                ' 1001-2, together with the status text CheckLock wrote into strStatus, and the
                ' order is left untouched.
                If clsRecordLock.CheckLock(eRecordLockType.SalesOrder, lSalesOrderID, False, typConnection, strStatus, "", 0) Then
                    typConnection.chlHandler.MLMsg_Handler("clsSalesOrderAutoDespatch_1", MsgBoxStyle.Exclamation, typSalesOrder.OrderNo & "-" & typSalesOrder.BackOrderNo, strStatus)
                    Return False
                End If
            End If


            ''We do not need a PickHeader for all Orders...
            If AutoGeneratePick(typSalesOrder, False, typConnection) Then

                ' AutoGeneratePick has already filled the lines' shipped quantities and batch
                ' details and set the status to PickJobGenerated on the in-memory order. That
                ' status is replaced here by the despatched one, and the despatch date is stamped
                ' before the single save. Nothing is written if the pick fails, and control falls
                ' through to Return False.
                bWasAbletoPick = True
                typSalesOrder.OperationalStatusID = clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", 6, ManageParameters.ReturnTypes.NumField1, False)
                typSalesOrder.DespatchDate = Now()
                Return clsSalesOrder.UpdateSalesOrder(typSalesOrder, True, False, False, bAllowNegatives, typConnection, False, False, Nothing, Nothing, False, 0)

            End If

        Catch ex As Exception
            ' Any exception, including one raised during the save, is shown through Err_Handler
            ' with this method's name, and the method then returns False.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False

    End Function


    ''' <summary>
    ''' Same sequence as DespatchSalesOrder, but the order is found through the purchase order's
    ''' SalesOrderID, and the line quantities and batches come from that purchase order's receipts
    ''' rather than from a bin search.
    ''' </summary>
    Public Shared Function DespatchSalesOrder_FromPurchaseOrder(ByVal typPurchaseOrder As cls_PurchaseOrder, ByVal bRemoveRecordlocks As Boolean, ByVal typConnection As clsConnectionVars, ByRef bWasAbletoPick As Boolean) As Boolean

        Try
            Dim strStatus As String = ""
            Dim strSQL As String = ""
            Dim bAllowNegatives As Boolean = False

            ' A purchase order with no linked sales order (ID 0) counts as nothing to do and
            ' returns True, leaving bWasAbletoPick unchanged.
            If typPurchaseOrder.SalesOrderID = 0 Then Return True

            Dim typSalesOrder As cls_SalesOrder = clsSalesOrder.GetSalesOrderDetail(typPurchaseOrder.SalesOrderID, typConnection)

            If typSalesOrder.OperationalStatusID = clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", 6, ManageParameters.ReturnTypes.NumField1, False) Then
                Return True
            End If

            ' This load has to come before AutoGeneratePick_FromPurchaseOrder, which reads the
            ' cache without checking whether it exists.
            If _typClientPref_WMSDefault Is Nothing Then _typClientPref_WMSDefault = New clsDefaultValueVar(typConnection, "WMS_GEN_DEFAULTS")
            bAllowNegatives = _typClientPref_WMSDefault.GetValue_DefaultValue("ALLOW_NEGATIVE") = clsYesNoVar.Yes(typConnection)

            If bRemoveRecordlocks Then

                strSQL = "DELETE FROM RecordLock WHERE RefTypeID = " & clsParamVar.GetID(typConnection, "RECORD_LOCK_TYPE", 91, ManageParameters.ReturnTypes.NumField1, False)
                strSQL &= " AND ReferenceID = " & typPurchaseOrder.SalesOrderID
                typConnection.dbcConnector.ExecSQL(strSQL)

            Else
                If clsRecordLock.CheckLock(eRecordLockType.SalesOrder, typPurchaseOrder.SalesOrderID, False, typConnection, strStatus, "", 0) Then
                    typConnection.chlHandler.MLMsg_Handler("clsSalesOrderAutoDespatch_1", MsgBoxStyle.Exclamation, typSalesOrder.OrderNo & "-" & typSalesOrder.BackOrderNo, strStatus)
                    Return False
                End If
            End If


            ''We do not need a PickHeader for all Orders...
            If AutoGeneratePick_FromPurchaseOrder(typSalesOrder, typPurchaseOrder, False, typConnection) Then
                ' Unlike DespatchSalesOrder, the eighth argument to UpdateSalesOrder is True on
                ' this path; otherwise the status change, despatch date and save are the same.
                bWasAbletoPick = True
                typSalesOrder.OperationalStatusID = clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", 6, ManageParameters.ReturnTypes.NumField1, False)
                typSalesOrder.DespatchDate = Now()
                Return clsSalesOrder.UpdateSalesOrder(typSalesOrder, True, False, False, bAllowNegatives, typConnection, False, True, Nothing, Nothing, False, 0)

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False

    End Function


    ''' <summary>
    ''' Picks and saves the order by ID without despatching it: the status stays at PickJobGenerated
    ''' as set by AutoGeneratePick, and no despatch date is written. Record locks are neither
    ''' checked nor removed here. Returns False when the pick fails, before the defaults are even
    ''' read.
    ''' </summary>
    Public Shared Function GenerateSalesOrderPick(ByVal lSalesOrderID As Long, ByVal bRequirePackage As Boolean, ByVal typConnection As clsConnectionVars) As Boolean

        GenerateSalesOrderPick = False

        Try

            Dim typSalesOrder As cls_SalesOrder = clsSalesOrder.GetSalesOrderDetail(lSalesOrderID, typConnection)

            If Not AutoGeneratePick(typSalesOrder, bRequirePackage, typConnection) Then Exit Function

            If _typClientPref_WMSDefault Is Nothing Then
                _typClientPref_WMSDefault = New clsDefaultValueVar(typConnection, "WMS_GEN_DEFAULTS")
            End If

            Dim bAllowNegatives As Boolean
            ' Here ALLOW_NEGATIVE is read through GetValue and turned into a number with Val and
            ' CLng, so text that does not start with digits gives 0; it is then compared with the
            ' numeric ID of Yes, whereas the other methods compare with clsYesNoVar.Yes directly.
            If CLng(Val(_typClientPref_WMSDefault.GetValue("ALLOW_NEGATIVE", clsDefaultValueVar.EnumReturnValue.DefaultValue))) = clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ManageParameters.ReturnTypes.ID) Then
                bAllowNegatives = True
            Else
                bAllowNegatives = False
            End If

            ''Update the Status
            GenerateSalesOrderPick = clsSalesOrder.UpdateSalesOrder(typSalesOrder, False, False, False, bAllowNegatives, typConnection, False, False, Nothing, Nothing, False, 0)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' Fills the supplied order object with pick data in memory and saves nothing, so the caller
    ''' must persist it. Returns False when any inventory line cannot be fully allocated or an
    ''' exception is caught.
    ''' </summary>
    Public Shared Function GenerateSalesOrderPick(ByVal typSalesOrder As cls_SalesOrder, ByVal bRequirePackage As Boolean, ByVal typConnection As clsConnectionVars) As Boolean

        GenerateSalesOrderPick = False

        Try

            If Not AutoGeneratePick(typSalesOrder, bRequirePackage, typConnection) Then Exit Function

            GenerateSalesOrderPick = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Marks the order as PickJobGenerated, sets each line to ship its full ordered quantity, and
    ''' lets PopulateLine allocate bins line by line in array order. The first line that cannot be
    ''' fully allocated ends the method with False. In that case typSalesOrder keeps the changes
    ''' already made to it, including earlier lines' new batch details, but its PackageLines are not
    ''' replaced.
    ''' </summary>
    Private Shared Function AutoGeneratePick(ByRef typSalesOrder As cls_SalesOrder, ByVal bRequirePackage As Boolean, ByVal typConnection As clsConnectionVars) As Boolean

        AutoGeneratePick = False

        Try

            '' Does the order qty = stock at the chosen location
            '' Has the user has modified the QtyOrdered?
            '' Does the order qty = qty specified in the Batch Detail created by the user
            Dim bAllowNegatives As Boolean = False

            If _typClientPref_WMSDefault Is Nothing Then _typClientPref_WMSDefault = New clsDefaultValueVar(typConnection, "WMS_GEN_DEFAULTS")
            ' Read again here so the bin allocation can push a shortfall into the last bin when
            ' negative stock is allowed.
            bAllowNegatives = _typClientPref_WMSDefault.GetValue_DefaultValue("ALLOW_NEGATIVE") = clsYesNoVar.Yes(typConnection)

            With typSalesOrder
                ''Update the Status
                .OperationalStatusID = clsSalesOrderPhysicalStatusVariables.GetStatusID(eSalesOrdPhysicalStatus.PickJobGenerated, typConnection)
                .LastUserID = typConnection.chlHandler.UserID
                .LastUpdated = Now()

                ' Collects the packages picked for every line; because it is passed on to each
                ' PopulateLine call, a later line's bin search receives the package IDs already
                ' taken by earlier lines.
                Dim lstNewSalesOrderPackages As New List(Of cls_SalesOrderPackage)
                lstNewSalesOrderPackages.AddRange(lstNewSalesOrderPackages)

                For iLoop As Integer = 0 To .SalesOrderLines.Length - 1
                    With .SalesOrderLines(iLoop)
                        ''Not changing Pick on Stock
                        .QtyShipped = .QtyOrdered
                        ' Shipped quantities start equal to ordered ones in both units: QtyShipped
                        ' in the line's unit and SOHQtyShipped in stock units. PopulateLine
                        ' allocates SOHQtyShipped across bins and later checks the batch totals
                        ' against QtyShipped.
                        .SOHQtyShipped = .SOHQtyOrdered
                        ''Clear down QtyShipped
                        .BackOrderQty = 0

                        ' Leaving here returns False, the value set at the start of the method.
                        If Not PopulateLine(lstNewSalesOrderPackages, iLoop, typSalesOrder, bRequirePackage, typConnection, bAllowNegatives) Then Exit Function

                    End With
                Next

                ' The order's package lines are swapped for the collected list only after every
                ' line has been allocated.
                .PackageLines.Clear()
                .PackageLines.AddRange(lstNewSalesOrderPackages)

            End With

            AutoGeneratePick = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Rebuilds each sales line's shipped quantities and batch details from the linked purchase
    ''' order's received batches instead of searching bins. Returns False when the purchase order's
    ''' batch-detail view or its table is Nothing, or when an exception is caught.
    ''' </summary>
    Private Shared Function AutoGeneratePick_FromPurchaseOrder(ByRef typSalesOrder As cls_SalesOrder, ByRef typPurchaseOrder As cls_PurchaseOrder, ByVal bRequirePackage As Boolean, ByVal typConnection As clsConnectionVars) As Boolean

        AutoGeneratePick_FromPurchaseOrder = False

        Try

            '' Does the order qty = stock at the chosen location
            '' Has the user has modified the QtyOrdered?
            '' Does the order qty = qty specified in the Batch Detail created by the user
            Dim bAllowNegatives As Boolean = False

            bAllowNegatives = _typClientPref_WMSDefault.GetValue_DefaultValue("ALLOW_NEGATIVE") = clsYesNoVar.Yes(typConnection)

            Dim typPurchaseOrderLine As cls_PurchaseOrderLine
            Dim typSalesOrderBatchDetail As New cls_SalesOrderBatchDetail

            ' All batch-detail rows of the purchase order are loaded once; the RowFilter set
            ' inside the loop narrows the same view to one purchase-order line at a time.
            Dim padBatchDetails As DataView = clsPurchaseOrderBatchDetail.GetPurchaseOrderBatchDetails(typPurchaseOrder.ID, typConnection, "grdPurchaseOrderBatches")

            If padBatchDetails Is Nothing OrElse padBatchDetails.Table Is Nothing Then Return False

            With typSalesOrder
                ''Update the Status
                .OperationalStatusID = clsSalesOrderPhysicalStatusVariables.GetStatusID(eSalesOrdPhysicalStatus.PickJobGenerated, typConnection)
                .LastUserID = typConnection.chlHandler.UserID
                .LastUpdated = Now()

                ' Build Package Lines
                .PackageLines.Clear()


                For iLoop As Integer = 0 To .SalesOrderLines.Length - 1
                    With .SalesOrderLines(iLoop)
                        ''Not changing Pick on Stock
                        ''Clear down QtyShipped
                        .QtyShipped = .QtyOrdered
                        .SOHQtyShipped = .SOHQtyOrdered
                        .BackOrderQty = 0
                        ' Existing batch details are discarded so that each line's batches come
                        ' only from the purchase-order receipt.
                        .BatchDetailLines.Clear()

                        ' A line with no purchase-order line ships nothing in the order unit,
                        ' while its SOHQtyShipped keeps the ordered stock quantity set just above.
                        If .PurchaseOrderLineID = 0 Then
                            .QtyShipped = 0
                        Else

                            ' Non-inventory lines keep shipped equal to ordered and get no batch
                            ' details.
                            If .NonInventory = YesNoType.Yes Or ._NonInventory = YesNoType.Yes Then

                                Continue For

                            End If

                            typPurchaseOrderLine = clsPurchaseOrderLine.GetPurchaseOrderLine(.PurchaseOrderLineID, False, typConnection)

                            ' The filter text embeds the line's numeric PurchaseOrderLineID; the
                            ' rows left visible are copied by index into the freshly cleared
                            ' BatchDetailLines of the purchase-order line object.
                            padBatchDetails.RowFilter = "PurchaseOrderLineID = " & .PurchaseOrderLineID

                            Dim iINDEX As Integer = 0

                            typPurchaseOrderLine.BatchDetailLines.Clear()

                            For iINDEX = 0 To padBatchDetails.Count - 1
                                typPurchaseOrderLine.BatchDetailLines.Add(clsPurchaseOrderBatchDetail.Populate_PurchaseOrderBatchDetail(padBatchDetails, typConnection, iINDEX))
                            Next

                            ''Not changing Pick on Stock
                            .QtyShipped = typPurchaseOrderLine.QtyReceived

                            ' The shipped quantity becomes what was received: 10 ordered and 6
                            ' received ships 6. With nothing received the line is skipped and
                            ' keeps no batch details, and its SOHQtyShipped stays at the ordered
                            ' value.
                            If .QtyShipped = 0 Then
                                Continue For
                            End If
                            .SOHQtyShipped = typPurchaseOrderLine.SOHQtyReceived

                            ' Each received batch becomes one new sales batch detail: ordered
                            ' quantities copy across as ordered, and received quantities as
                            ' shipped, in both units.
                            For Each typPurchaseOrderBatchDetail In typPurchaseOrderLine.BatchDetailLines

                                typSalesOrderBatchDetail = New cls_SalesOrderBatchDetail

                                With typSalesOrderBatchDetail
                                    .ID = 0
                                    .SalesOrderID = typSalesOrder.SalesOrderLines(iLoop).SalesOrderID
                                    .ProductID = typSalesOrder.SalesOrderLines(iLoop).ProductID
                                    .SerialBatch = typPurchaseOrderBatchDetail.SerialBatch
                                    .SerialBatchID = 0
                                    .GradeID = typPurchaseOrderBatchDetail.GradeID
                                    .MfgDate = typPurchaseOrderBatchDetail.MfgDate
                                    .UseByDate = typPurchaseOrderBatchDetail.UseByDate
                                    ' ProductID was already set from the sales line above; this
                                    ' second assignment from the purchase-order line is the one
                                    ' kept, and it is the product used for the bin lookup that
                                    ' follows.
                                    .ProductID = typPurchaseOrderLine.ProductID
                                    .ProdWHBatchBinID = 0
                                    .QtyOrdered = typPurchaseOrderBatchDetail.QtyOrdered
                                    .QtyShipped = typPurchaseOrderBatchDetail.QtyReceived
                                    .SOHQtyOrdered = typPurchaseOrderBatchDetail.SOHQtyOrdered
                                    .SOHQtyShipped = typPurchaseOrderBatchDetail.SOHQtyReceived
                                    ' The bin location, together with the product, the order's
                                    ' warehouse, grade, batch and dates, is used to look up the
                                    ' warehouse batch bin whose ID replaces the 0 set earlier.
                                    ._BinLocationID = typPurchaseOrderBatchDetail.BinLocationID

                                    ''Get ProdWHBatchBinID, hidden on the TagData in the POBatchCapturingForm
                                    .ProdWHBatchBinID = clsProductWarehouseBatchBin.GetProdWHBatchBin(.ProductID, typSalesOrder.WarehouseID, ._BinLocationID, .GradeID, .SerialBatch, .MfgDate, .UseByDate, typConnection).ID

                                End With

                                typSalesOrder.SalesOrderLines(iLoop).BatchDetailLines.Add(typSalesOrderBatchDetail)

                            Next typPurchaseOrderBatchDetail

                        End If

                    End With
                Next

            End With

            ' This path leaves PackageLines empty after the Clear above and does not compare the
            ' totals against bin stock.
            AutoGeneratePick_FromPurchaseOrder = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' Lists the PackageID of every package collected so far, in order and with duplicates kept,
    ''' for passing to GetPickBins. On an exception the empty list created first is returned.
    ''' </summary>
    Private Shared Function GetExistingPackageID(ByRef lstSalesOrderPackages As List(Of cls_SalesOrderPackage), ByVal typConnection As clsConnectionVars) As List(Of Long)

        GetExistingPackageID = New List(Of Long)

        Try

            Dim lstPackageID As New List(Of Long)

            For Each typSalesOrderPackage In lstSalesOrderPackages
                lstPackageID.Add(typSalesOrderPackage.PackageID)
            Next

            Return lstPackageID

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds a reservations view from every batch detail currently on the order, across all lines,
    ''' holding both the current and the original bin, package and stock quantity of each. The empty
    ''' view created first is replaced by the one from InitialiseReservationsView, so a failure
    ''' before that returns an empty DataView.
    ''' </summary>
    Private Shared Function PopulateReservations(ByVal typSalesOrder As cls_SalesOrder, ByVal typConnection As clsConnectionVars) As DataView

        PopulateReservations = New DataView

        Try

            PopulateReservations = clsSalesOrderPickBin.InitialiseReservationsView(typConnection)
            Dim padPickBinDR As DataRow

            For Each typSalesOrderLine In typSalesOrder.SalesOrderLines
                For Each typSalesOrderBatchDetail In typSalesOrderLine.BatchDetailLines
                    padPickBinDR = PopulateReservations.Table.NewRow()
                    padPickBinDR("ProdWHBatchBinID") = typSalesOrderBatchDetail.ProdWHBatchBinID
                    padPickBinDR("PackageID") = typSalesOrderBatchDetail.PackageID
                    padPickBinDR("SOHQtyShipped") = typSalesOrderBatchDetail.SOHQtyShipped
                    padPickBinDR("OrigProdWHBatchBinID") = typSalesOrderBatchDetail._OrigProdWHBatchBinID
                    padPickBinDR("OrigPackageID") = typSalesOrderBatchDetail._OrigPackageID
                    padPickBinDR("OrigSOHQtyShipped") = typSalesOrderBatchDetail._OrigSOHQtyShipped
                    PopulateReservations.Table.Rows.Add(padPickBinDR)
                Next
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Allocates one line's stock quantity to pick bins in up to two passes. First, for each
    ''' existing batch detail, bins are requested for that detail's SerialBatchID. Then, if the
    ''' allocated QtyShipped total still differs from the line's QtyShipped, bins with SerialBatchID
    ''' 0 are requested. Each request asks for the whole SOHQtyShipped, not the remaining amount.
    ''' The line's BatchDetailLines are replaced only when the final total matches, e.g. QtyShipped
    ''' 10 against details of 4 and 6; otherwise the result is False and the old details stay.
    ''' </summary>
    Private Shared Function PopulateLine(ByRef lstSalesOrderPackages As List(Of cls_SalesOrderPackage), ByVal iSalesOrderLineIndex As Integer, ByRef typSalesOrder As cls_SalesOrder, ByVal bRequirePackage As Boolean, ByVal typConnection As clsConnectionVars, Optional ByVal bPickNegative As Boolean = False) As Boolean

        PopulateLine = False

        Try

            Dim lstExistingPackageID As New List(Of Long)
            Dim oLine As cls_SalesOrderLine = typSalesOrder.SalesOrderLines(iSalesOrderLineIndex)
            ' Non-inventory lines need no stock, so they succeed with no bin search and keep their
            ' batch details.
            If oLine.NonInventory = YesNoType.Yes Or oLine._NonInventory = YesNoType.Yes Then Return True

            Dim decOrderQty As Decimal = oLine.SOHQtyShipped

            Dim lstNewSalesOrderLineBatchDetails As New List(Of cls_SalesOrderBatchDetail)

            'Pick the Bins which has a SerialBatchID
            For iCount As Integer = 0 To oLine.BatchDetailLines.Count - 1

                ''Get Reservations
                Dim padReservations As DataView

                ' Rebuilt before each search from the order as it stands: earlier lines show their
                ' new allocations, while this line still shows its old batch details because the
                ' new list is only assigned at the end.
                padReservations = PopulateReservations(typSalesOrder, typConnection)

                ''Get a list of existing packageid's.
                lstExistingPackageID = GetExistingPackageID(lstSalesOrderPackages, typConnection)

                ''Get Pick Bins
                Dim dtsPickBins As DataSet
                dtsPickBins = clsSalesOrderPickBin.GetPickBins(typSalesOrder.OrderDate, lstExistingPackageID, oLine.ProductID, CDec(oLine.SOHQtyShipped), oLine.WarehouseID, padReservations, typConnection, oLine.BatchDetailLines(iCount).SerialBatchID, bRequirePackage, bPickNegative, -1, -1, False, False, 0, False, False)

                ' No candidate bins means the line cannot be allocated, and the caller treats
                ' False as failure of the whole pick.
                If typConnection.dbcConnector.DatasetIsEmpty(dtsPickBins) = TriState.True Then
                    Return False
                End If

                Dim lstNewBatchDetails As List(Of cls_SalesOrderBatchDetail) = GetLineBatchDetails(New DataView(dtsPickBins.Tables(0)), CType(oLine.SOHQtyShipped, Decimal), bRequirePackage, oLine._UOMConvQty, oLine.ID, typConnection, oLine.BatchDetailLines(iCount), bPickNegative)
                ' Packages of the newly chosen bins are added to the shared list straight away so
                ' the next search receives their IDs.
                lstSalesOrderPackages.AddRange(GetSalesOrderPackageFromBatchDetail(typSalesOrder.ID, lstNewBatchDetails, typConnection))
                lstNewSalesOrderLineBatchDetails.AddRange(lstNewBatchDetails)

            Next

            ''If the total shipped qty is NOT equal to the sum of the lstNewSalesOrderLineBatchDetails QtyShipped
            ''Pick the Bins which does NOT have a SerialBatchID
            If Not TotalLineShippedEqualToTotalBatchShipped(lstNewSalesOrderLineBatchDetails, CType(oLine.QtyShipped, Decimal), typConnection) Then

                ''Get Reservations
                Dim padReservations As DataView

                ' This second search is for SerialBatchID 0. It is reached only when the first
                ' pass did not match QtyShipped, which includes a line with no batch details,
                ' where the first pass adds nothing and the total is 0.
                padReservations = PopulateReservations(typSalesOrder, typConnection)

                ''Get a list of existing packageid's.
                lstExistingPackageID = GetExistingPackageID(lstSalesOrderPackages, typConnection)

                ''Get Pick Bins
                Dim dtsPickBins As DataSet
                dtsPickBins = clsSalesOrderPickBin.GetPickBins(typSalesOrder.OrderDate, lstExistingPackageID, oLine.ProductID, CDec(oLine.SOHQtyShipped), oLine.WarehouseID, padReservations, typConnection, 0, bRequirePackage, bPickNegative, -1, -1, False, False, 0, False, False)

                If typConnection.dbcConnector.DatasetIsEmpty(dtsPickBins) = TriState.True Then
                    Return False
                End If

                ' No existing detail is passed, so on the package path GetBatchDetail creates a
                ' new detail object for every chosen bin.
                Dim lstNewBatchDetails As List(Of cls_SalesOrderBatchDetail) = GetLineBatchDetails(New DataView(dtsPickBins.Tables(0)), CType(oLine.SOHQtyShipped, Decimal), bRequirePackage, oLine._UOMConvQty, oLine.ID, typConnection, Nothing, bPickNegative)
                lstSalesOrderPackages.AddRange(GetSalesOrderPackageFromBatchDetail(typSalesOrder.ID, lstNewBatchDetails, typConnection))
                lstNewSalesOrderLineBatchDetails.AddRange(lstNewBatchDetails)

            End If

            ''Check that the SUM of lstNewSalesOrderLineBatchDetails is the original order qty
            If TotalLineShippedEqualToTotalBatchShipped(lstNewSalesOrderLineBatchDetails, CType(oLine.QtyShipped, Decimal), typConnection) Then
                ' The new list replaces the line's batch details, so any detail reused from the
                ' old list by GetBatchDetail lives on in it.
                oLine.BatchDetailLines = lstNewSalesOrderLineBatchDetails
                PopulateLine = True
            Else
                Exit Function
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Creates one order-package entry per batch detail with a PackageID above 0: details with
    ''' packages 5, 0 and 5 give two entries, both for package 5. On an exception the empty list
    ''' created first is returned.
    ''' </summary>
    Private Shared Function GetSalesOrderPackageFromBatchDetail(ByVal lSalesOrderID As Long, ByVal lstSalesOrderBatchDetail As List(Of cls_SalesOrderBatchDetail), ByVal typConnection As clsConnectionVars) As List(Of cls_SalesOrderPackage)

        GetSalesOrderPackageFromBatchDetail = New List(Of cls_SalesOrderPackage)
        Try

            Dim lstNewSalesOrderPackages As New List(Of cls_SalesOrderPackage)

            For Each cbd In lstSalesOrderBatchDetail
                If cbd.PackageID > 0 Then
                    lstNewSalesOrderPackages.Add(GetSalesOrderPackage(lSalesOrderID, cbd.PackageID, typConnection))
                End If
            Next

            Return lstNewSalesOrderPackages

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' Adds up QtyShipped, the order-unit quantity, over the given details and compares it with the
    ''' line's QtyShipped after rounding both with gcmlFunction.RoundNumber using the same argument.
    ''' An empty list totals 0, so it matches only a line shipping 0. On an exception the result is
    ''' False.
    ''' </summary>
    Private Shared Function TotalLineShippedEqualToTotalBatchShipped(ByVal lstNewSalesOrderLineBatchDetails As List(Of cls_SalesOrderBatchDetail), ByVal decSalesOrderLine_QtyShipped As Decimal, ByVal typConnection As clsConnectionVars) As Boolean

        TotalLineShippedEqualToTotalBatchShipped = False

        Try

            Dim decTotalBatchShipped As Decimal = 0D

            For Each typSalesOrderBatchDetail In lstNewSalesOrderLineBatchDetails
                decTotalBatchShipped += typSalesOrderBatchDetail.QtyShipped
            Next

            decSalesOrderLine_QtyShipped = gcmlFunction.RoundNumber(decSalesOrderLine_QtyShipped, -1)
            decTotalBatchShipped = gcmlFunction.RoundNumber(decTotalBatchShipped, -1)

            Return decSalesOrderLine_QtyShipped = decTotalBatchShipped

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Turns a DataView of candidate bins into batch details for one line. Each bin's free stock is
    ''' SOHQty minus ReservedQty, both read with Val. Without a package requirement, bins are taken
    ''' in view order until decSOHQtyShipped is covered: needing 10 from bins with 4 and 8 free
    ''' gives details of 4 and 6. With a package requirement, only the free quantities go to
    ''' clsSalesOrderAutoFillShippedQty, and its first result decides the bins.
    ''' </summary>
    Private Shared Function GetLineBatchDetails(ByVal dtvPickBins As DataView, ByVal decSOHQtyShipped As Decimal, ByVal bRequirePackage As Boolean, ByVal decConversionQty As Decimal, ByVal lSalesOrderLineID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal typExistingSalesOrderBatchDetail As cls_SalesOrderBatchDetail = Nothing, Optional ByVal bCanPickNegative As Boolean = False) As List(Of cls_SalesOrderBatchDetail)

        GetLineBatchDetails = New List(Of cls_SalesOrderBatchDetail)

        Try

            With dtvPickBins

                Dim decPickedQty As Decimal
                Dim lstPickBinDetail As New List(Of clsSalesOrderAutoFillShippedQty.cls_PickBinDetail)

                Dim typPickBinDetail As clsSalesOrderAutoFillShippedQty.cls_PickBinDetail
                Dim typSalesOrderAutoFill As New clsSalesOrderAutoFillShippedQty
                Dim lstResult As List(Of List(Of clsSalesOrderAutoFillShippedQty.cls_PickBinDetail))

                ''Check how many bins can be picked
                Dim decOrderQty As Decimal
                decOrderQty = decSOHQtyShipped

                For i = 0 To .Count - 1
                    decPickedQty = Val(.Item(i)("SOHQty").ToString)

                    decPickedQty = decPickedQty - Val(.Item(i)("ReservedQty").ToString)

                    typPickBinDetail = New clsSalesOrderAutoFillShippedQty.cls_PickBinDetail
                    typPickBinDetail.Index = i
                    typPickBinDetail.AvailableQty = decPickedQty
                    lstPickBinDetail.Add(typPickBinDetail)

                    ' On the package path this loop only records free quantities, and every bin is
                    ' recorded because the Exit For below is not reached.
                    If Not bRequirePackage Then
                        Dim typSalesOrderBatchDetail As New cls_SalesOrderBatchDetail

                        PopulateBatchRowData(typSalesOrderBatchDetail, dtvPickBins(i), lSalesOrderLineID, typConnection)

                        ' A bin with nothing free still yields a detail, with its SOHQtyShipped
                        ' left as the new object had it.
                        If decPickedQty >= decOrderQty Then
                            typSalesOrderBatchDetail.SOHQtyShipped = decOrderQty
                            decOrderQty = 0D



                        ElseIf decPickedQty > 0 Then
                            typSalesOrderBatchDetail.SOHQtyShipped = decPickedQty
                            decOrderQty = decOrderQty - decPickedQty
                        End If

                        ' With negatives allowed, whatever is still short when the last bin in the
                        ' view is reached is added to that bin: needing 10 from bins with 4 and 3
                        ' free gives 4 and 6.
                        If bCanPickNegative And i = .Count - 1 Then 'add negatives to last bin used
                            If decOrderQty > 0D Then
                                typSalesOrderBatchDetail.SOHQtyShipped += decOrderQty
                                decOrderQty = 0D
                            End If
                        End If

                        ' The order-unit quantity is the stock quantity divided by the line's
                        ' conversion quantity, rounded to 6 places: 12 stock units at 6 per unit
                        ' gives 2. A conversion quantity of 0 throws here, and the exception
                        ' handler then returns the details added before it.
                        typSalesOrderBatchDetail.QtyShipped = gcmlFunction.RoundNumber(typSalesOrderBatchDetail.SOHQtyShipped / decConversionQty, 6)

                        GetLineBatchDetails.Add(typSalesOrderBatchDetail)

                        If decOrderQty = 0D Then Exit For

                    End If

                Next

                ' A shortfall without permission for negatives shows message
                ' clsSalesOrderAutoDespatch_2 with the product's code and description taken from
                ' the first bin row. The shorter list is still returned, and the total check in
                ' PopulateLine then rejects it.
                If Not bRequirePackage AndAlso decOrderQty > 0D Then
                    If Not bCanPickNegative Then
                        Dim strResult As String = ""
                        clsCommonFunctions.GetDetail(.Item(0)("ProductID"), strResult, "", AdvancedTextBox.eSearchField.ID, "Product", "Code", "LongDescription", False, "", typConnection.chlHandler, "")
                        typConnection.chlHandler.MLMsg_Handler("clsSalesOrderAutoDespatch_2", MsgBoxStyle.Exclamation, strResult)
                    End If
                End If

                ' Only the first combination found is asked for and used; an empty result leaves
                ' the empty list, which then fails PopulateLine's total check unless the line
                ' ships 0.
                If bRequirePackage Then
                    typSalesOrderAutoFill.GetFirstResultOnly = True
                    lstResult = typSalesOrderAutoFill.GetAutoFillDetail(decSOHQtyShipped, lstPickBinDetail, typConnection)

                    If lstResult.Count > 0 Then
                        If lstResult(0).Count > 0 Then
                            GetLineBatchDetails = GetBatchDetail(lstResult(0), typExistingSalesOrderBatchDetail, dtvPickBins, bRequirePackage, decConversionQty, lSalesOrderLineID, typConnection)
                        End If
                    End If
                End If

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function


    ''Return BatchDetail if only One Result is returned from clsSalesOrderAutoFillShippedQty
    ''This is so that if there is only one Result, we do not need to ask the user where they are picking from
    ''User does not care which bin they are picking from.
    Private Shared Function GetBatchDetail(ByVal lstSelectedPickBins As List(Of clsSalesOrderAutoFillShippedQty.cls_PickBinDetail), ByVal typSalesOrderBatchDetail As cls_SalesOrderBatchDetail, ByVal dtvPickBins As DataView, ByVal bRequirePackage As Boolean, ByVal decConversionQty As Decimal, ByVal lSalesOrderLineID As Long, ByVal typConnection As clsConnectionVars) As List(Of cls_SalesOrderBatchDetail)

        ' Makes one batch detail per selected bin, taking PackageID from the bin row. When
        ' packages are required, bins with PackageID below 1 are skipped. The passed-in detail,
        ' when present, is overwritten in place with the first accepted bin's data and reused as
        ' the first item; every later item is a new object. QtyShipped is the selected bin's
        ' AvailableQty divided by the conversion quantity and rounded to 2 places, e.g. 24 at 12
        ' per unit gives 2; SOHQtyShipped is not set here.
        GetBatchDetail = New List(Of cls_SalesOrderBatchDetail)
        Try

            Dim lstSalesOrderBatchDetail As New List(Of cls_SalesOrderBatchDetail)

            Dim lPackageID As Long

            Dim typNewSalesOrderBatchDetail As New cls_SalesOrderBatchDetail

            If typSalesOrderBatchDetail IsNot Nothing Then typNewSalesOrderBatchDetail = typSalesOrderBatchDetail

            For Each typSelectedPickBin In lstSelectedPickBins
                With dtvPickBins
                    ''Get packageid
                    lPackageID = Val(.Item(typSelectedPickBin.Index)("PackageID").ToString)

                    ''Populate SalesOrderBatchDetail
                    ''Prevent Null packages being auto filled, unless it was populated prior to login, as this means that it was expected to be set later.
                    If Not bRequirePackage OrElse lPackageID >= 1 Then

                        If typNewSalesOrderBatchDetail Is Nothing Then typNewSalesOrderBatchDetail = New cls_SalesOrderBatchDetail

                        PopulateBatchRowData(typNewSalesOrderBatchDetail, dtvPickBins(typSelectedPickBin.Index), lSalesOrderLineID, typConnection)

                        ''To get the Qty to be shipped, divide the decPickedQty by the cls_SalesOrderLine.UOMConvQty
                        ''This is value will be stored in the SalesOrderlineBatchDetail
                        ''When the form loads, typBatchDetail.QtyShipped * cls_SalesOrderLine.UOMConvQty is used for the SalesOrderBatchDetail.SOHQty
                        ''This is so that the correct quantities are carried over from step to step.
                        typNewSalesOrderBatchDetail.QtyShipped = gcmlFunction.RoundNumber(System.Decimal.Divide(typSelectedPickBin.AvailableQty, decConversionQty), 2)

                        lstSalesOrderBatchDetail.Add(typNewSalesOrderBatchDetail)

                        ' Clearing the variable forces a fresh object for the next accepted bin,
                        ' so the reused detail is filled at most once.
                        typNewSalesOrderBatchDetail = Nothing

                    End If
                End With

            Next

            Return lstSalesOrderBatchDetail

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    Private Shared Function GetSalesOrderPackage(ByVal lSalesOrderID As Long, ByVal lPackageID As Long, ByVal typConnection As clsConnectionVars) As cls_SalesOrderPackage

        ' Builds an in-memory package entry for the order, flagged as not created after despatch;
        ' nothing is saved here, and the entry is returned even if an exception was reported.
        Dim typNewSalesOrderPackage As New cls_SalesOrderPackage

        Try
            typNewSalesOrderPackage.CreatedAfterDespatch = YesNoType.No
            typNewSalesOrderPackage.SalesOrderID = lSalesOrderID
            typNewSalesOrderPackage.PackageID = lPackageID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typNewSalesOrderPackage

    End Function

    ''Populate the BatchDetailLine for ONE Pick Bin
    Private Shared Function PopulateBatchRowData(ByRef typBatchDetail As cls_SalesOrderBatchDetail, ByVal dtrPickBin As DataRowView, ByVal lSalesOrderLineID As Long, ByVal typConnection As clsConnectionVars) As Boolean

        ' Copies one pick-bin row onto a batch detail: the row's ID becomes ProdWHBatchBinID and
        ' its ProdWHBatchID becomes SerialBatchID. Dates that are DBNull leave the detail's
        ' existing dates as they were, which matters when GetBatchDetail reuses an existing
        ' detail. Quantities are not touched. A value that cannot be converted throws, is
        ' reported, and returns False, with the fields set before it already changed.
        PopulateBatchRowData = False

        Try

            With dtrPickBin

                ' we will not update mfg & use by date
                ' ensure that we post the original value in case it has changed !

                typBatchDetail.SalesOrderLineID = lSalesOrderLineID

                typBatchDetail.ProductID = CLng(.Item("ProductID"))
                typBatchDetail.SerialBatch = .Item("Serial_Batch").ToString
                typBatchDetail.SerialBatchID = .Item("ProdWHBatchID")

                typBatchDetail.GradeID = .Item("GradeID")
                ' Only a grade above 0 gets its code looked up from the PRODUCT_GRADE parameters;
                ' otherwise _GradeCode keeps its earlier value.
                If .Item("GradeID") > 0 Then
                    ''Populate Grade Description
                    typBatchDetail._GradeCode = typConnection.prmParameters.GetParamID("PRODUCT_GRADE", ManageParameters.SearchParam_Types.Code, .Item("GradeID"), ManageParameters.SearchParam_SortByTypes.None)
                End If

                If Not IsDBNull(.Item("UseByDate")) Then typBatchDetail.UseByDate = CDate(.Item("UseByDate"))
                If Not IsDBNull(.Item("MfgDate")) Then typBatchDetail.MfgDate = CDate(.Item("MfgDate"))

                typBatchDetail._BinLocationID = .Item("BinLocationID")
                typBatchDetail.ProdWHBatchBinID = .Item("ID") ''Dont forget SOHQtySYS will be updated at LineLeave

                ''If PackageRequired is on, the PName will be readonly and display the PackageName
                typBatchDetail.PackageID = .Item("PackageID")

            End With

            PopulateBatchRowData = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#Region "Pick Over the Order Qty"

    ''Ensure that we are not picking more than the order amount. 
    Private Shared Function GetTotalUsedQtyOnCurrentOrder(ByVal typSalesOrder As cls_SalesOrder, ByVal lProdWHBatchBinID As Long, ByVal lPackageID As Long, ByVal typConnection As clsConnectionVars) As Decimal

        ' Sums, over every line of the order, the shipped quantities of batch details that use
        ' both the given bin and the given package. Each quantity is converted from the line's
        ' unit to stock units with that line's _UOMConvQty: 2 units at 12 plus 1 unit at 1 gives
        ' 25. Details with a QtyShipped of 0 or less add nothing. On an exception the result is 0.
        Try

            Dim decUOMConvQty As Decimal
            Dim decPickedQty As Decimal
            Dim decTotalPickedQty As Decimal = 0

            With typSalesOrder

                For iSLLoop As Integer = 0 To .SalesOrderLines.Count - 1
                    With .SalesOrderLines(iSLLoop)

                        For iBDLoop As Integer = 0 To .BatchDetailLines.Count - 1
                            If .BatchDetailLines(iBDLoop).ProdWHBatchBinID = lProdWHBatchBinID _
                               AndAlso .BatchDetailLines(iBDLoop).PackageID = lPackageID Then
                                ''Get the Total quantity used in the current order.
                                decPickedQty = CDec(.BatchDetailLines(iBDLoop).QtyShipped)

                                If decPickedQty > 0 Then
                                    ''Get the conversion value as stock is normally stored in the database to the lowest level.
                                    ''Order qty is in the original UOM, therefore convert the shipped qty to the original UOM
                                    decUOMConvQty = ._UOMConvQty

                                    ''Total StockQty used in Current Order for ProdWHBatchBinID and PackageID.
                                    ''We will use this figure in conjunction witht the ProdWHBayBinQty and ProdWHBayBinQtyAvailable to 
                                    ''Get the actual Available Qty of the clsStock.
                                    decTotalPickedQty = decTotalPickedQty + (decPickedQty * decUOMConvQty)
                                End If
                            End If
                        Next iBDLoop

                    End With

                Next iSLLoop

            End With

            Return decTotalPickedQty

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

End Class
