' Reads, saves, despatches, reverses, cancels and flags pallet loads held in WMS_PalletLoad, and
' reshapes pallet line grids into a product/pallet parent-child layout. Reads go from
' GetWMS_PalletLoad by ID, to the search-clause overload, to GetSQL_WMS_PalletLoad, and then
' Populate_WMS_PalletLoad turns the first returned row into a cls_WMS_PalletLoad. Writes build SQL
' text with the GetSQL_Insert and GetSQL_Update helpers. They run it inside one transaction on the
' shared typConnection.dbcConnector, together with clsPalletLoadLine.SaveLines, and then commit or
' roll back. When a load is saved for despatch, its pallets are grouped by sales order and turned
' into shipped batch details, and every affected order is repriced and saved within that same
' transaction. Failures are reported through typConnection.chlHandler and reach callers as False
' or a default object, not as exceptions.
Imports System.Windows.Forms
Imports DBConnector
Imports DBConnector.clsDBConnector
Imports CentralHandlerLibrary.clsCentralHandler
Imports ICS_Security.clsLoginInterface
Imports LogSystem.clsLogSystem
Imports Multilingual.clsMultilingualProcessor
Imports SystemPublicInterface.clsSystemCore
Imports ClientSpecificInterface.clsClientSpecificProcessor
Imports ManageParameters.clsManageParameters

''' <summary>
''' Holds only Shared methods and no fields. Every method receives the caller's clsConnectionVars,
''' whose connector carries the open transaction that the save, despatch and reverse steps share.
''' </summary>
Public Class clsPalletLoad

    'NAME: Populate_WMS_PalletLoad
    'COPY: Populate_Object
    'DATE: 10-AUG-2017
    'DESC: Creates a cls_WMS_PalletLoad class and populates it with data.
    Public Shared Function Populate_WMS_PalletLoad(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_WMS_PalletLoad
        ' Created before the Try so that a caller gets an object back even when the dataset is
        ' empty or reading fails. On those paths ID stays at its default, and CancelPalletLoad
        ' relies on that by treating ID 0 as not found.
        Dim typWMS_PalletLoad As New cls_WMS_PalletLoad
        Try
            Dim dtrDatarow As DataRow
            ' DatasetIsEmpty has three outcomes. Error is reported, False (rows present) fills the
            ' object, and True (no rows) falls through with every property left at its default.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    ' lRow picks the row to read. GetWMS_PalletLoad passes 0, so when a query
                    ' matches several loads the later rows are ignored.
                    dtrDatarow = dtsDataset.Tables(0).Rows(lRow)
                    ' Of all the columns read here, only the two date columns are guarded against
                    ' DBNull. The others are assigned as read, so a conversion failure jumps to
                    ' the Catch with the later properties still unset.
                    typWMS_PalletLoad.ID = dtrDatarow("ID")
                    typWMS_PalletLoad.LoadNo = dtrDatarow("LoadNo").ToString
                    ' A NULL EnteredDate or LastUpdated is skipped, so the property keeps whatever
                    ' default the class gives it instead of receiving DBNull.
                    If IsDBNull(dtrDatarow("EnteredDate")) = False Then
                        typWMS_PalletLoad.EnteredDate = dtrDatarow("EnteredDate")
                    End If
                    typWMS_PalletLoad.EnteredByID = dtrDatarow("EnteredByID")
                    If IsDBNull(dtrDatarow("LastUpdated")) = False Then
                        typWMS_PalletLoad.LastUpdated = dtrDatarow("LastUpdated")
                    End If
                    typWMS_PalletLoad.LastUserID = dtrDatarow("LastUserID")
                    typWMS_PalletLoad.CustomerID = dtrDatarow("CustomerID")
                    typWMS_PalletLoad.StatusID = dtrDatarow("StatusID")
                    typWMS_PalletLoad.NumPallets = dtrDatarow("NumPallets")
                    typWMS_PalletLoad.WarehouseID = dtrDatarow("WarehouseID")
                    typWMS_PalletLoad.isToExport = dtrDatarow("isToExport")
                    typWMS_PalletLoad.isExported = dtrDatarow("isExported")
                    dtrDatarow = Nothing

            End Select
        Catch ex As Exception
            ' The partly or wholly default object is still returned after an exception, so callers
            ' must check ID rather than expect Nothing.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typWMS_PalletLoad
    End Function

    'NAME: UpdateWMS_PalletLoad
    'COPY: UpdateObjectWithoutDetails
    'DATE: 10-AUG-2017
    'DESC: Updates the passed cls_WMS_PalletLoad in the database.
    Public Shared Function UpdateWMS_PalletLoad(ByVal typWMS_PalletLoad As DBStructure.cls_WMS_PalletLoad, ByVal prgProgress As ProgressBar, ByVal lblProgress As Label, _
                                                ByVal typConnection As clsConnectionVars) As Boolean
        ' bResult chains the steps: each step runs only while every earlier one succeeded, and the
        ' first False skips the rest and leads to the rollback below.
        Dim bResult As Boolean = False
        Try
            Dim strSQL As String = ""
            ' The SQL is built before the transaction opens. If the builder fails it returns an
            ' EXEC LogCriticalError statement, and that statement is what ExecTransaction then
            ' runs.
            strSQL = GetSQL_Update_WMS_PalletLoad(typWMS_PalletLoad, typConnection)
            bResult = typConnection.dbcConnector.BeginTransaction()
            If bResult Then bResult = typConnection.dbcConnector.ExecTransaction(strSQL)
            ' Lines are saved in the same transaction as the header, so the header and its lines
            ' are committed or rolled back together.
            If bResult Then bResult = clsPalletLoadLine.SaveLines(typWMS_PalletLoad, typConnection)

            If bResult Then
                ' Recounts NumPallets from the stored lines, replacing the value the header update
                ' just wrote; it must run after SaveLines to see this save's lines. The LEFT JOIN
                ' plus ISNULL gives 0 when no lines remain. For example, three saved lines give
                ' NumPallets 3, and removing them all gives 0.
                strSQL = "UPDATE WMS_PalletLoad SET NumPallets = ISNULL(Lines.NumPallets, 0)" & _
                        " FROM WMS_PalletLoad " & _
                      " LEFT JOIN ( " & _
                      "   SELECT COUNT(*) AS NumPallets, PalletLoadID FROM WMS_PalletLoadLine WHERE PalletLoadID = " & typWMS_PalletLoad.ID & _
                      "   GROUP BY PalletLoadID " & _
                      " ) AS Lines ON Lines.PalletLoadID = WMS_PalletLoad.ID " & _
                      " WHERE ID = " & typWMS_PalletLoad.ID
                bResult = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If

            ' Despatch runs inside the open transaction, so a failure on any sales order also
            ' undoes the header and line changes made above.
            If bResult And typWMS_PalletLoad._IsDespatch Then
                bResult = DespatchOrders(typWMS_PalletLoad, prgProgress, lblProgress, typConnection)
            End If

            ' The commit is attempted only when every step succeeded. A failed commit also leaves
            ' bResult False and leads into the rollback.
            If bResult Then bResult = typConnection.dbcConnector.CommitTransaction()
            If Not bResult Then
                typConnection.dbcConnector.RollbackTransaction()
                ' The error is reported only when the connector holds one, because steps such as a
                ' refused despatch may already have shown their own message. Clearing it stops a
                ' later call from reporting it again.
                If Not typConnection.dbcConnector.GetErrorException Is Nothing Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    typConnection.dbcConnector.ClearErrorException()
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

    'NAME: InsertWMS_PalletLoad
    'COPY: InsertObjectWithoutDetails
    'DATE: 10-AUG-2017
    'DESC: Inserts the passed cls_WMS_PalletLoad in the database.
    Public Shared Function InsertWMS_PalletLoad(ByVal typWMS_PalletLoad As DBStructure.cls_WMS_PalletLoad, ByVal typConnection As clsConnectionVars) As Boolean
        ' Same chained-bResult pattern as UpdateWMS_PalletLoad, except that the new row's ID is
        ' fetched before the lines are saved.
        Dim bResult As Boolean = False
        Try
            Dim strSQL As String = ""
            ' The load number is produced in SQL, in the same batch as the insert: GenerateNumber
            ' supplies an expression for the PALLET_LOAD sequence, and the INSERT built by
            ' GetSQL_Insert_WMS_PalletLoad reads @LoadNo. The LoadNo property of the passed object
            ' is therefore not what gets stored.
            strSQL = "DECLARE @LoadNo AS NVarchar(20) "
            strSQL &= " SET @LoadNo = (" & clsCommonFunctions.GenerateNumber(typConnection, "PALLET_LOAD", "", "", False, "", 0, False) & ")"
            strSQL &= GetSQL_Insert_WMS_PalletLoad(typWMS_PalletLoad, typConnection)
            bResult = typConnection.dbcConnector.BeginTransaction()
            ' The DECLARE, SET and INSERT are sent as one statement text, because @LoadNo exists
            ' only within that batch.
            If bResult Then bResult = typConnection.dbcConnector.ExecTransaction(strSQL)
            If bResult Then
                ' The identity is read straight after the insert and written back into the
                ' caller's object. SaveLines needs the new header ID to link the lines, and the
                ' caller sees the assigned ID afterwards.
                typWMS_PalletLoad.ID = typConnection.dbcConnector.Identity()
                bResult = clsPalletLoadLine.SaveLines(typWMS_PalletLoad, typConnection)
            End If
            If bResult Then bResult = typConnection.dbcConnector.CommitTransaction()
            If Not bResult Then
                typConnection.dbcConnector.RollbackTransaction()
                ' Unlike the update path, the error is reported here whether or not the connector
                ' recorded an exception.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            ' An exception also rolls back, so a half-run insert does not stay pending on the
            ' shared connector.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Builds each sales order's shipment from the load's pallets. An order is marked despatched
    ''' under this load's LoadNo, and each pallet becomes a package entry whose package lines become
    ''' batch details on the matching order line. Backorders are then set, over-shipment is checked,
    ''' and the order is repriced and saved. Any False return makes the caller roll back the whole
    ''' transaction.
    ''' </summary>
    Private Shared Function DespatchOrders(ByVal typPalletLoad As cls_WMS_PalletLoad, ByVal prgProgress As ProgressBar, ByVal lblProgress As Label, _
                                           ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim dctPallets As Dictionary(Of Long, List(Of cls_WMS_PalletLoadLine)) = New Dictionary(Of Long, List(Of cls_WMS_PalletLoadLine))
            Dim typPallet As cls_WMS_PalletLoadLine, typSalesOrder As cls_SalesOrder, typSalesOrderLine As cls_SalesOrderLine
            Dim typSOBatchDetail As cls_SalesOrderBatchDetail, typPackage As cls_WMS_Package, typPackageLine As cls_WMS_PackageLine
            Dim typProdAltUOM As cls_ProdAltUOM
            Dim lPrevSalesOrderLineID As Long, lSOLineIndex As Integer
            Dim bAllowNegativeStock As Boolean, bHavePrompted As Boolean
            Dim typDefaultValue = New clsDefaultValueVar(typConnection, "WMS_GEN_DEFAULTS")
            Dim typSalesDefaultValue = New clsDefaultValueVar(typConnection, "SALES_ORDER_PRICING")
            Dim typPDADefaultValue = New clsDefaultValueVar(typConnection, "PDA_WAREHOUSING")
            Dim bCalcGSTBeforeQty As Boolean

            ' Each setting counts as on when its numeric value equals the ID that clsYesNoVar
            ' returns for 1. Val turns a missing or non-numeric setting into 0.
            bAllowNegativeStock = (Val(typDefaultValue.GetValue("ALLOW_NEGATIVE", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = clsYesNoVar.GetValue(typConnection, 1, ManageParameters.ReturnTypes.ID))
            bCalcGSTBeforeQty = (Val(typSalesDefaultValue.GetValue("CALC_GST_BEFORE_APPLY_QTY", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = clsYesNoVar.GetValue(typConnection, 1, ManageParameters.ReturnTypes.ID))
            dctPallets = GetPalletLoadOrders(typPalletLoad, typConnection)
            ' GetPalletLoadOrders returns Nothing only when grouping the lines threw.
            If dctPallets Is Nothing Then Return False

            For lSalesOrderIndex As Integer = 0 To dctPallets.Keys.Count - 1
                typSalesOrder = clsSalesOrder.GetSalesOrderDetail(dctPallets.Keys(lSalesOrderIndex), typConnection)
                ' The order's operational status is set to the SALES_ORDER_PHYSICAL_STATUS
                ' parameter whose NumField1 is 6. The despatch date is today, the despatcher is
                ' the current user, and the consignment reference is the load number.
                typSalesOrder.OperationalStatusID = clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", 6, ManageParameters.ReturnTypes.NumField1, False)
                typSalesOrder.DespatchDate = Today
                typSalesOrder.DespatchedByID = typConnection.chlHandler.UserID
                typSalesOrder.ConsignmentReference = typPalletLoad.LoadNo

                For lPalletsIndex As Integer = 0 To dctPallets(dctPallets.Keys(lSalesOrderIndex)).Count - 1
                    typPallet = dctPallets(dctPallets.Keys(lSalesOrderIndex))(lPalletsIndex)
                    ' The package supplies the lines that become batch details. Its ID and
                    ' BinLocationID are also copied onto the order.
                    typPackage = clsPackage.GetWMS_Package(typConnection, typPallet.PackageID, False, True)

                    ' The order line is searched for whenever this pallet's SalesOrderLineID
                    ' differs from lPrevSalesOrderLineID. Otherwise lSOLineIndex keeps the value
                    ' left by the previous pallet.
                    If lPrevSalesOrderLineID <> dctPallets(dctPallets.Keys(lSalesOrderIndex))(lPalletsIndex).SalesOrderLineID Then
                        For lSOLineIndex = 0 To typSalesOrder.SalesOrderLines.Length - 1
                            ' When no line matches, the For loop ends with lSOLineIndex equal to
                            ' the array length. For example, with 4 lines and no match the index
                            ' is 4, which the check below catches.
                            If typSalesOrder.SalesOrderLines(lSOLineIndex).ID = typPallet.SalesOrderLineID Then Exit For
                        Next
                    End If
                    ' typPallet is cleared here, so the message below reads the pallet number
                    ' through the dictionary again.
                    typPallet = Nothing
                    If lSOLineIndex >= typSalesOrder.SalesOrderLines.Length Then
                        ' Shows the pallet number whose order line is missing from the order, then
                        ' abandons the despatch so the caller rolls back.
                        typConnection.chlHandler.MLMsg_Handler("clsPalletLoad_1", MsgBoxStyle.Exclamation, dctPallets(dctPallets.Keys(lSalesOrderIndex))(lPalletsIndex)._PalletNo)
                        Return False
                    End If
                    ' Adds one package entry per pallet, even when several pallets fill the same
                    ' order line.
                    typSalesOrder.PackageLines.Add(New cls_SalesOrderPackage)
                    typSalesOrder.PackageLines(typSalesOrder.PackageLines.Count - 1).PackageID = typPackage.ID
                    ' The conversion factor comes from the order line's product UOM and applies to
                    ' every line in this package.
                    typProdAltUOM = clsProdAltUOM.GetProdAltUOM(typSalesOrder.SalesOrderLines(lSOLineIndex).ProductUOMID, typConnection)
                    For lPackageIndex As Integer = 0 To typPackage.PackageLines.Count - 1
                        typPackageLine = typPackage.PackageLines(lPackageIndex)
                        typSOBatchDetail = New cls_SalesOrderBatchDetail
                        typSOBatchDetail.ProductID = typPackageLine.ProductID
                        typSOBatchDetail.SerialBatch = typPackageLine.SerialBatch
                        typSOBatchDetail.UseByDate = typPackageLine.UseByDate
                        typSOBatchDetail.MfgDate = typPackageLine.MfgDate
                        typSOBatchDetail.GradeID = typPackageLine.GradeID
                        'Need to convert to the base UOM
                        typSOBatchDetail.QtyShipped = CDbl(gcmlFunction.RoundNumber(typPackageLine.Quantity / typProdAltUOM.ConversionQty, 6))
                        typSOBatchDetail.SOHQtyShipped = typPackageLine.Quantity
                        typSOBatchDetail.SalesOrderLineID = typSalesOrder.SalesOrderLines(lSOLineIndex).ID
                        typSOBatchDetail.PackageID = typPackage.ID
                        ' Finds the stock bin record matching this package line's product, batch,
                        ' dates and grade in the package's warehouse and bin. The result is 0 if
                        ' that lookup throws.
                        typSOBatchDetail.ProdWHBatchBinID = GetProdWHBatchBinID(typPackage, lPackageIndex, typConnection)
                        typSOBatchDetail._BinLocationID = typPackage.BinLocationID
                        typSalesOrder.SalesOrderLines(lSOLineIndex).BatchDetailLines.Add(typSOBatchDetail)
                        ' Adds to whatever QtyShipped the loaded order line already held, so
                        ' several pallets for one line accumulate. For example, pallets of 2 and 3
                        ' on a line that started at 0 give 5.
                        typSalesOrder.SalesOrderLines(lSOLineIndex).QtyShipped += typSOBatchDetail.QtyShipped
                        typSalesOrder.SalesOrderLines(lSOLineIndex).SOHQtyShipped += typSOBatchDetail.SOHQtyShipped
                        typPackageLine = Nothing
                    Next
                Next

                'Calculates the backorder value if required
                For lSOLineIndex = 0 To typSalesOrder.SalesOrderLines.Length - 1
                    ' For example, ordered 10 and shipped 7 give BackOrderQty 3, with
                    ' _CreateBackOrder set only if the order allows partial backorders. Shipped 12
                    ' gives 0 and triggers the over-shipment check. Equal quantities give 0 with
                    ' no check.
                    typSalesOrderLine = typSalesOrder.SalesOrderLines(lSOLineIndex)
                    If typSalesOrderLine.QtyOrdered > typSalesOrderLine.QtyShipped Then
                        typSalesOrderLine.BackOrderQty = typSalesOrderLine.QtyOrdered - typSalesOrderLine.QtyShipped
                        If typSalesOrder.AllowPartialBackorders = YesNoType.Yes Then
                            typSalesOrder._CreateBackOrder = True
                        End If
                    Else
                        typSalesOrderLine.BackOrderQty = 0
                        If typSalesOrderLine.QtyShipped > typSalesOrderLine.QtyOrdered Then
                            ' bHavePrompted is shared across every line of every order in this
                            ' load. After the user accepts one over-shipment, later ones pass
                            ' without asking. A refusal stops the whole despatch.
                            If Not CheckOverAllowed(typSalesOrder, lSOLineIndex, bHavePrompted, typConnection) Then Return False
                        End If
                    End If
                    typSalesOrderLine = Nothing
                Next
                ' Prices are recalculated from the new shipped quantities before the order is
                ' saved, because the totals depend on QtyShipped.
                PopulateSalesOrderPriceDetails(typSalesOrder, bCalcGSTBeforeQty, typConnection)

                ' Saves the order inside the caller's open transaction. bAllowNegativeStock comes
                ' from the WMS_GEN_DEFAULTS setting above, and a failed save stops processing of
                ' the remaining orders.
                If Not clsSalesOrder.UpdateSalesOrder(typSalesOrder, True, False, False, bAllowNegativeStock, typConnection, False, True, Nothing, Nothing, False, 0) Then Return False
            Next

            ' Dockets print only when the PDA_WAREHOUSING PRINT_DESPATCH_DOCKET setting is on.
            ' Printing happens before the caller commits, and it covers every sales order in the
            ' load.
            If Val(typPDADefaultValue.GetValue("PRINT_DESPATCH_DOCKET", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = clsYesNoVar.GetValue(typConnection, 1, ManageParameters.ReturnTypes.ID) Then
                Dim typReport = New clsICSForms(typConnection, enumICSFormsReportItem.SalesOrderDespatchDocket, enumICSFormsOutputDestination.DirectToPrinter)
                typReport.Criteria("SalesOrderID") = dctPallets.Keys.ToList
                typReport.SetLegacyArguments(dctPallets.Keys.ToArray, prgProgress, lblProgress)
                typReport.Print()
                ' The report is given the progress controls through SetLegacyArguments, and they
                ' are hidden again once printing returns.
                prgProgress.Visible = False
                lblProgress.Visible = False
            End If

            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' Returning False from an exception makes UpdateWMS_PalletLoad roll back everything
            ' done for this load.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the ID of the stock bin row that holds package line iRow, matched on product,
    ''' warehouse, bin, serial/batch, both dates and grade. It returns 0 when an exception occurs.
    ''' </summary>
    Private Shared Function GetProdWHBatchBinID(ByVal typPackage As cls_WMS_Package, ByVal iRow As Integer, ByVal typConnection As clsConnectionVars) As Long
        Dim lProdWHBatchBinID As Long
        Try
            Dim strCriteria As String = ""
            Dim typPackageLine = typPackage.PackageLines(iRow)
            strCriteria = " WHERE ProductID = " & typPackageLine.ProductID & _
                            " AND WarehouseID = " & typPackage.WarehouseID & _
                            " AND BinLocationID = " & typPackage.BinLocationID & _
                            " AND Serial_Batch = " & typConnection.dbcConnector.Str2SQL(typPackageLine.SerialBatch)
            ' A date whose Year is 1 is the default, unset Date value, so it is matched as NULL
            ' rather than as a literal date. The same holds for MfgDate below.
            If typPackageLine.UseByDate.Year > 1 Then strCriteria &= " AND UseByDate = " & typConnection.dbcConnector.Date2SQL(typPackageLine.UseByDate) Else strCriteria &= " AND UseByDate IS NULL "
            If typPackageLine.MfgDate.Year > 1 Then strCriteria &= " AND MfgDate = " & typConnection.dbcConnector.Date2SQL(typPackageLine.MfgDate) Else strCriteria &= " AND MfgDate IS NULL "
            strCriteria &= " AND GradeID = " & typPackageLine.GradeID
            typPackageLine = Nothing
            ' Takes the ID of whatever GetWMS_ProdWHBatchBin returns for the criteria. When
            ' several bins match, the choice is left to that method.
            lProdWHBatchBinID = clsProductWarehouseBatchBin.GetWMS_ProdWHBatchBin(strCriteria, typConnection).ID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lProdWHBatchBinID
    End Function

    ''' <summary>
    ''' Decides whether shipping more than ordered on line iRow may proceed. For a backorder line
    ''' the limit is measured against the original line's order and the quantity already shipped
    ''' across its chain. Within the customer's percentage it passes silently; beyond it the user is
    ''' asked, and No returns False.
    ''' </summary>
    Private Shared Function CheckOverAllowed(ByVal typSalesOrder As cls_SalesOrder, ByVal iRow As Integer, ByRef bHavePrompted As Boolean, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            ' Once the user has accepted an over-shipment during this despatch, no further
            ' checking or prompting happens.
            If bHavePrompted Then Return True
            Dim decQtyOrd = CDec(typSalesOrder.SalesOrderLines(iRow).QtyOrdered)
            Dim decQtyShipped = CDec(typSalesOrder.SalesOrderLines(iRow).QtyShipped)

            Dim ds As DataSet, strSQL As String
            ' OrigSalesOrderLineID above 0 marks a backorder line, so the ordered quantity and the
            ' shipped history of the original line apply instead of this line's own.
            If typSalesOrder.SalesOrderLines(iRow).OrigSalesOrderLineID > 0 Then

                'Check the original order qty ordered
                strSQL = "SELECT QtyOrdered FROM SalesOrderLine WHERE ID = " & typSalesOrder.SalesOrderLines(iRow).OrigSalesOrderLineID
                ' If the original row is missing, the True case leaves decQtyOrd at this line's
                ' own QtyOrdered. A query error returns False.
                ds = typConnection.dbcConnector.GetDataSet(strSQL)

                Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                    Case TrueFalseErrorType.False
                        decQtyOrd = CDec(ds.Tables(0).Rows(0)("QtyOrdered"))
                    Case TrueFalseErrorType.Error
                        Return False
                End Select

                'Checks the backorders
                strSQL = "SELECT SUM(QtyShipped) AS QtyShipped FROM SalesOrderLine WHERE ID = " & typSalesOrder.SalesOrderLines(iRow).OrigSalesOrderLineID & _
                                " OR OrigSalesOrderLineID = " & typSalesOrder.SalesOrderLines(iRow).OrigSalesOrderLineID
                ' Sums the stored QtyShipped of the original line and of every line pointing to
                ' it. That includes this line's saved database row, and the total is added to the
                ' in-memory quantity already held in decQtyShipped.
                ds = typConnection.dbcConnector.GetDataSet(strSQL)

                Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                    Case TrueFalseErrorType.False
                        decQtyShipped += gcmlFunction.GetValue(ds.Tables(0).Rows(0)("QtyShipped").ToString, 6)
                    Case TrueFalseErrorType.Error
                        Return False

                End Select
            End If
            ' Shipped not above ordered needs no check. For example, ordered 10 and shipped 10
            ' pass here.
            If decQtyShipped <= decQtyOrd Then Return True

            ' For example, ordered 100 with PercOverAllowed 10 sets the limit at 110: shipped 105
            ' passes, while 110 or more prompts. A zero percentage or zero ordered quantity passes
            ' without any prompt.
            If typSalesOrder.Customer.PercOverAllowed > 0 And decQtyOrd > 0 Then
                If decQtyShipped < decQtyOrd + decQtyOrd * (typSalesOrder.Customer.PercOverAllowed / 100) Then
                    Return True
                ElseIf typConnection.chlHandler.MLMsg_Handler("clsPalletLoad_4", vbQuestion + vbYesNo, _
                                                            typSalesOrder.OrderNo & typSalesOrder.BackOrderNo, typSalesOrder.SalesOrderLines(iRow).LineNumber, _
                                                            typConnection.mlpProcessor.FormatNumber(decQtyOrd, "Decimal"), typConnection.mlpProcessor.FormatNumber(decQtyShipped, "Decimal")) _
                        = MsgBoxResult.No Then
                    Return False
                Else
                    ' Yes records the confirmation through the ByRef flag, so DespatchOrders skips
                    ' prompts for the rest of the load.
                    bHavePrompted = True
                End If
            Else
                Return True
            End If
            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached only after an exception, and it blocks the despatch.
        Return False
    End Function

    ''' <summary>
    ''' Recomputes every line's extension, tax and total from QtyShipped and then the order totals.
    ''' An exception is reported and leaves the order partly updated, and the caller still saves it.
    ''' </summary>
    Private Shared Sub PopulateSalesOrderPriceDetails(ByVal typSalesOrder As cls_SalesOrder, ByVal bCalcGSTBeforeQty As Boolean, ByVal typConnection As clsConnectionVars)
        Try
            Dim decTotal As Decimal, decTax As Decimal, decTotalAmount As Decimal
            Dim typLine As cls_SalesOrderLine

            For lIndex = 0 To typSalesOrder.SalesOrderLines.Length - 1
                typLine = typSalesOrder.SalesOrderLines(lIndex)
                ' Tax-inclusive mode backs the tax out of the inclusive price using the line's own
                ' TaxRate. For example, UnitPriceInclTax 11, quantity 2 and TaxRate 10 give
                ' LineTotal 22, LineExtension 20 and Tax 2.
                If bCalcGSTBeforeQty Then
                    typLine.LineTotal = typLine.UnitPriceInclTax * CDec(typLine.QtyShipped)
                    typLine.LineExtension = typLine.UnitPriceInclTax * CDec(typLine.QtyShipped) / (1 + (typLine.TaxRate / 100))
                    typLine.Tax = (typLine.UnitPriceInclTax * CDec(typLine.QtyShipped)) - (typLine.UnitPriceInclTax * CDec(typLine.QtyShipped) / (1 + (typLine.TaxRate / 100)))
                Else
                    ' Exclusive mode looks up the rate from the TAX parameter matching the line's
                    ' TaxID, not from the line's TaxRate. For example, UnitPrice 10, quantity 3
                    ' and rate 10 give extension 30, tax 3 and total 33 before rounding.
                    Dim decTaxRate As Decimal = clsParamVar.GetValue(typConnection, "TAX", ManageParameters.ReturnTypes.Value, typLine.TaxID, ManageParameters.ReturnTypes.ID, False, False)
                    typLine.LineExtension = typLine.UnitPrice * CDec(typLine.QtyShipped)
                    typLine.Tax = gcmlFunction.RoundNumber((decTaxRate / 100) * typLine.UnitPrice * CDec(typLine.QtyShipped), -1)
                    typLine.LineTotal = gcmlFunction.RoundNumber(typLine.LineExtension + typLine.Tax, -1)
                End If
                decTotal += typLine.LineExtension
                decTax += typLine.Tax
                decTotalAmount += typLine.LineTotal
                typLine = Nothing
            Next

            ' Extra charges add only their tax here. Their amounts enter through TotalExtraCharges
            ' below, so SubTotal covers goods lines only.
            For Each typSalesOrderCharge In typSalesOrder.SalesOrderExtraCharges
                decTax += typSalesOrderCharge.Tax
            Next

            typSalesOrder.SubTotal = decTotal
            typSalesOrder.Tax = decTax
            ' TotalAmount is built from the summed extensions, all tax and the extra charges, not
            ' from the summed LineTotal values.
            typSalesOrder.TotalAmount = decTotal + decTax + CDec(typSalesOrder.TotalExtraCharges)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Groups the load's pallet lines by _SalesOrderID, keeping the line order within each group.
    ''' For example, lines for orders 5, 7 and 5 give {5: [first, third], 7: [second]}. It returns
    ''' Nothing after an exception.
    ''' </summary>
    Private Shared Function GetPalletLoadOrders(ByVal typPalletLoad As cls_WMS_PalletLoad, ByVal typConnection As clsConnectionVars) As Dictionary(Of Long, List(Of cls_WMS_PalletLoadLine))
        Try
            Dim dctPallets As New Dictionary(Of Long, List(Of cls_WMS_PalletLoadLine))

            For lPalletsIndex As Integer = 0 To typPalletLoad.PalletLines.Count - 1
                If dctPallets.ContainsKey(typPalletLoad.PalletLines(lPalletsIndex)._SalesOrderID) = False Then _
                    dctPallets.Add(typPalletLoad.PalletLines(lPalletsIndex)._SalesOrderID, New List(Of cls_WMS_PalletLoadLine))
                dctPallets(typPalletLoad.PalletLines(lPalletsIndex)._SalesOrderID).Add(typPalletLoad.PalletLines(lPalletsIndex))
            Next
            Return dctPallets
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Reverses a despatched load. The load's status must equal the PALLET_LOAD_STATUS parameter
    ''' with NumField1 2, and its warehouse must not be in a stocktake. Each distinct sales order on
    ''' the load is reversed and the load is returned to the NumField1 1 status, all in one
    ''' transaction. The pallet lines themselves are left in place.
    ''' </summary>
    Public Shared Function ReverseDespatch(ByVal lPalletLoadID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim strSQL As String = "", lFinancialStatusID As Long, bResult As Boolean
            Dim dtsFinancialStatuses As DataSet, typPalletLoad As cls_WMS_PalletLoad
            Dim dtvOrders As DataView

            Dim avOrdersToReverse As New List(Of Long)

            typPalletLoad = GetWMS_PalletLoad(lPalletLoadID, typConnection)
            If typPalletLoad.StatusID <> clsParamVar.GetID(typConnection, "PALLET_LOAD_STATUS", 2, ManageParameters.ReturnTypes.NumField1, False) Then
                typConnection.chlHandler.MLMsg_Handler("clsPalletLoad_2", MsgBoxStyle.Exclamation)
                Return False
            End If

            If clsWarehouse.InStockTake(typPalletLoad.WarehouseID, typConnection) Then
                typConnection.chlHandler.MLMsg_Handler("clsPalletLoad_3", MsgBoxStyle.Exclamation)
                Return False
            End If

            'Gets lines to loop though
            strSQL = clsPalletLoadLine.GetSQL_WMS_PalletLoadLine(typConnection, "WHERE WMS_PalletLoadLine.PalletLoadID = " & lPalletLoadID)
            dtvOrders = typConnection.dbcConnector.GetDataView(strSQL)
            If dtvOrders IsNot Nothing AndAlso dtvOrders.Table IsNot Nothing Then
                For lIndex = 0 To dtvOrders.Count - 1
                    ' Several pallets can belong to one order, so each SalesOrderID is kept only
                    ' once and each order is reversed only once.
                    If avOrdersToReverse.Contains(dtvOrders(lIndex)("SalesOrderID")) = False Then avOrdersToReverse.Add(dtvOrders(lIndex)("SalesOrderID"))
                Next
            End If

            bResult = typConnection.dbcConnector.BeginTransaction()
            ' Once bResult is False, the loop skips or exits the remaining orders and the rollback
            ' below undoes those already reversed.
            For lIndex = 0 To avOrdersToReverse.Count - 1
                If bResult Then

                    'Sets the orders financial status to the original
                    strSQL = "SELECT FinancialStatusID FROM SalesOrder WHERE ID = " & avOrdersToReverse(lIndex)
                    dtsFinancialStatuses = typConnection.dbcConnector.GetDataSet(strSQL)
                    ' When the order row is missing, lFinancialStatusID keeps the value from the
                    ' previous order, or 0 on the first.
                    Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsFinancialStatuses)
                        Case TrueFalseErrorType.False
                            lFinancialStatusID = dtsFinancialStatuses.Tables(0).Rows(0)("FinancialStatusID")
                        Case TrueFalseErrorType.Error
                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                            bResult = False
                            Exit For
                    End Select

                    ' The order is reversed within this transaction, using the financial status it
                    ' currently holds.
                    bResult = clsSalesOrder.ReverseSalesOrder(avOrdersToReverse(lIndex), lFinancialStatusID, False, 0, True, typConnection, True, True, Nothing)
                    If Not bResult Then Exit For
                End If
            Next

            'Resets the Pallet Load status
            If bResult Then
                ' The load goes back to the NumField1 1 status, the same status PalletExistsInLoad
                ' queries, so its pallets count as loaded again.
                strSQL = "UPDATE WMS_PalletLoad SET StatusID = " & clsParamVar.GetID(typConnection, "PALLET_LOAD_STATUS", 1, ManageParameters.ReturnTypes.NumField1, False)
                strSQL &= ", LastUserID = " & typConnection.chlHandler.UserID
                strSQL &= ", LastUpdated = GetDate() "
                strSQL &= " WHERE ID = " & lPalletLoadID
                bResult = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If

            If bResult Then bResult = typConnection.dbcConnector.CommitTransaction()
            If Not bResult Then
                typConnection.dbcConnector.RollbackTransaction()
                ' As in UpdateWMS_PalletLoad, an error is reported only when the connector
                ' recorded one, and then cleared.
                If Not typConnection.dbcConnector.GetErrorException Is Nothing Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    typConnection.dbcConnector.ClearErrorException()
                End If
            End If
            Return bResult
        Catch ex As Exception
            ' An exception rolls back any orders already reversed in this transaction.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' True when the package appears on a line of any load, other than lExceptLoadID, whose status
    ''' is the NumField1 1 status. The default of 0 excludes nothing real. A query error or
    ''' exception also returns True, so a failed check reads as already loaded.
    ''' </summary>
    Public Shared Function PalletExistsInLoad(ByVal lPackageID As Long, ByVal typConnection As clsConnectionVars, Optional lExceptLoadID As Long = 0) As Boolean
        Try
            Dim strSQL As String = ""
            strSQL = "SELECT WMS_PalletLoadLine.ID FROM WMS_PalletLoadLine "
            strSQL &= "INNER JOIN WMS_PalletLoad ON WMS_PalletLoad.ID = WMS_PalletLoadLine.PalletLoadID "
            strSQL &= " WHERE PackageID = " & lPackageID
            strSQL &= " AND PalletLoadID <> " & lExceptLoadID
            strSQL &= " AND WMS_PalletLoad.StatusID = " & clsParamVar.GetID(typConnection, "PALLET_LOAD_STATUS", 1, ManageParameters.ReturnTypes.NumField1, False)

            Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    typConnection.dbcConnector.ClearErrorException()
                    Return True
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False

            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return True
    End Function

    'NAME: GetSQL_Insert_WMS_PalletLoad
    'COPY: GetSQL_Insert_XX
    'DATE: 10-AUG-2017
    'DESC: Creates SQL for inserting a WMS_PalletLoad.
    Public Shared Function GetSQL_Insert_WMS_PalletLoad(ByVal typWMS_PalletLoad As cls_WMS_PalletLoad, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typWMS_PalletLoad
                strSQL = " INSERT INTO [WMS_PalletLoad] "
                strSQL &= " ( "
                strSQL &= "  [LoadNo] "
                strSQL &= ", [EnteredDate] "
                strSQL &= ", [EnteredByID] "
                strSQL &= ", [LastUpdated] "
                strSQL &= ", [LastUserID] "
                strSQL &= ", [CustomerID] "
                strSQL &= ", [StatusID] "
                strSQL &= ", [NumPallets] "
                strSQL &= ", [WarehouseID] "
                strSQL &= ", [isToExport] "
                strSQL &= ", [isExported] "
                strSQL &= " ) "
                strSQL &= " VALUES "
                strSQL &= " ( "
                strSQL &= "  @LoadNo "
                strSQL &= ", " & typConnection.dbcConnector.Date2SQL(.EnteredDate)
                strSQL &= ", " & .EnteredByID
                strSQL &= ", getdate() "
                strSQL &= ", " & .LastUserID
                strSQL &= ", " & .CustomerID
                strSQL &= ", " & .StatusID
                strSQL &= ", " & .NumPallets
                strSQL &= ", " & .WarehouseID
                strSQL &= ", " & CInt(.isToExport)
                strSQL &= ", " & CInt(.isExported)
                strSQL &= " ) "
            End With

        Catch ex As Exception
            ' On failure the returned text is an EXEC LogCriticalError call naming this method, so
            ' a caller that executes the result runs that procedure instead. The other SQL
            ' builders below behave the same way.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    'NAME: GetSQL_Update_WMS_PalletLoad
    'COPY: GetSQL_Update_XX
    'DATE: 10-AUG-2017
    'DESC: Creates SQL for updating a WMS_PalletLoad.
    Public Shared Function GetSQL_Update_WMS_PalletLoad(ByVal typWMS_PalletLoad As cls_WMS_PalletLoad, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typWMS_PalletLoad
                strSQL = " UPDATE [WMS_PalletLoad] "
                strSQL &= " SET "
                strSQL &= "  [LoadNo] = " & typConnection.dbcConnector.Str2SQL(.LoadNo)
                strSQL &= ", [LastUpdated] = getdate() "
                strSQL &= ", [LastUserID] = " & .LastUserID
                strSQL &= ", [CustomerID] = " & .CustomerID
                strSQL &= ", [StatusID] = " & .StatusID
                strSQL &= ", [NumPallets] = " & .NumPallets
                strSQL &= ", [WarehouseID] = " & .WarehouseID
                strSQL &= ", [isToExport] = " & CInt(.isToExport)
                strSQL &= ", [isExported] = " & CInt(.isExported)
                strSQL &= " WHERE "
                strSQL &= " [ID] "
                strSQL &= " = "
                strSQL &= .ID
            End With

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    'NAME: GetSQL_Delete_WMS_PalletLoad
    'COPY: GetSQL_Delete_XX
    'DATE: 10-AUG-2017
    'DESC: Creates SQL for deleting a WMS_PalletLoad.
    Public Shared Function GetSQL_Delete_WMS_PalletLoad(ByVal typWMS_PalletLoad As cls_WMS_PalletLoad, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            strSQL = " DELETE [WMS_PalletLoad] "
            strSQL &= " WHERE "
            strSQL &= " [ID] = " & typWMS_PalletLoad.ID
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    'NAME: GetSQL_WMS_PalletLoad
    'COPY: GetSQL_XX
    'DATE: 10-AUG-2017
    'DESC: Creates SQL for returning a WMS_PalletLoad.
    Public Shared Function GetSQL_WMS_PalletLoad(ByVal typConnection As clsConnectionVars, _
                                                 Optional ByVal sCondition As String = "") As String
        Dim strSQL As String = ""
        Try
            strSQL = " SELECT "
            strSQL &= "  [ID] "
            strSQL &= ", [LoadNo] "
            strSQL &= ", [EnteredDate] "
            strSQL &= ", [EnteredByID] "
            strSQL &= ", [LastUpdated] "
            strSQL &= ", [LastUserID] "
            strSQL &= ", [CustomerID] "
            strSQL &= ", [StatusID] "
            strSQL &= ", [NumPallets] "
            strSQL &= ", [WarehouseID] "
            strSQL &= ", [isToExport] "
            strSQL &= ", [isExported] "
            strSQL &= " FROM [WMS_PalletLoad] "
            strSQL &= sCondition
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    'NAME: GetWMS_PalletLoad
    'COPY: GetXX
    'DATE: 10-AUG-2017
    'DESC: Gets a WMS_PalletLoad and populates into a cls_WMS_PalletLoad class.
    Public Shared Function GetWMS_PalletLoad(ByVal lWMS_PalletLoadID As Long, ByVal typConnection As clsConnectionVars) As cls_WMS_PalletLoad
        Dim typWMS_PalletLoad As New cls_WMS_PalletLoad
        Try
            ' Delegates to the search-clause overload with an ID filter, so a missing ID returns a
            ' default object with ID 0.
            typWMS_PalletLoad = GetWMS_PalletLoad(" WHERE [ID] = " & lWMS_PalletLoadID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typWMS_PalletLoad
    End Function
    ''' <summary>
    ''' Only the first row returned by sSearchClause is loaded into the result.
    ''' </summary>
    Public Shared Function GetWMS_PalletLoad(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_WMS_PalletLoad
        Dim typWMS_PalletLoad As New cls_WMS_PalletLoad
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_WMS_PalletLoad(typConnection, sSearchClause)
            typWMS_PalletLoad = Populate_WMS_PalletLoad(typConnection.dbcConnector.GetDataSet(strSQL), typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typWMS_PalletLoad
    End Function


    ''' <summary>
    ''' Turns a flat list of pallet rows into one summary row per ProductID, with a child table of
    ''' its pallets. The child is a schema clone named grdPalletLoadPallets at table index 1, linked
    ''' by the ProductPallets relation. dtvLines.Table must belong to a DataSet. On a repeat call,
    ''' the previous child table and the first relation are removed first.
    ''' </summary>
    Public Shared Sub ProcessPalletLines(ByVal dtvLines As DataView, ByVal typConnection As clsConnectionVars)
        Try
            ' Cloned before the Deleted column is added, so the child table has no Deleted column
            ' and AddPalletToTable's copy skips it.
            Dim dtbGrid As DataTable = dtvLines.Table.Clone
            dtbGrid.TableName = "grdPalletLoadPallets"
            If dtvLines.Table.DataSet.Tables.Count > 1 Then
                ' The relation is removed before the table, because a DataSet refuses to remove a
                ' table that still takes part in a relation.
                If dtvLines.Table.DataSet.Relations.Count > 0 Then dtvLines.Table.DataSet.Relations.RemoveAt(0)
                dtvLines.Table.DataSet.Tables.RemoveAt(1)
            End If
            dtvLines.Table.DataSet.Tables.Add(dtbGrid)
            dtvLines.Table.Columns.Add(New DataColumn("Deleted", GetType(System.Int32)))

            For lIndex = 0 To dtvLines.Count - 1
                ' The new Deleted column starts as DBNull, which Val reads as 0. AddPalletToTable
                ' marks every row of the same product as Deleted except the current one, so each
                ' product is summarised once, on its first row in view order.
                If Val(dtvLines(lIndex)("Deleted").ToString) = 0 Then
                    AddPalletToTable(dtvLines, lIndex, typConnection)
                End If
            Next

            dtvLines.Table.AcceptChanges()
            ' Leaves only the rows marked Deleted in view. Each Delete followed by AcceptChanges
            ' removes one row from the table, shrinking the filtered view until it is empty.
            dtvLines.RowFilter = "Deleted = " & YesNoType.Yes
            'Deletes all the Header lines marked as deleted
            While dtvLines.Count > 0
                dtvLines.Delete(0)
                dtvLines.Table.AcceptChanges()
            End While
            dtvLines.RowFilter = ""

            ' Creating the relation adds a unique constraint on the parent's ProductID. It
            ' succeeds because the loop above left one row per product, and every child row's
            ' ProductID exists in the parent.
            dtvLines.Table.DataSet.Relations.Add(New DataRelation("ProductPallets", dtvLines.Table.Columns("ProductID"), dtbGrid.Columns("ProductID")))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Summarises every row sharing row iRow's ProductID, in PalletNo order. Each row is copied
    ''' into the child table (columns both tables share) and marked Deleted. It counts pallets, sums
    ''' Quantity, joins distinct order numbers with ", " and keeps DateWanted only when all order
    ''' rows agree. The totals are then written back onto row iRow, which is unmarked.
    ''' </summary>
    Private Shared Sub AddPalletToTable(ByVal dtvLines As DataView, ByVal iRow As Integer, ByVal typConnection As clsConnectionVars)
        Try
            Dim drnNewRow As DataRow, dtvClone As DataView
            dtvClone = New DataView(dtvLines.Table)
            Dim strOrderNo As String = "", dtLatestDateWanted As Date, avOrders As New List(Of Long), bDateInconsistent As Boolean
            Dim iNumPallets As Integer, decQuantity As Decimal

            ' Builds the filter by concatenating ProductID directly, which assumes a numeric
            ' value.
            dtvClone.RowFilter = "ProductID = " & dtvLines(iRow)("ProductID")
            dtvClone.Sort = "PalletNo "
            For lIndex = 0 To dtvClone.Count - 1
                drnNewRow = dtvClone.Table.DataSet.Tables(1).NewRow
                For lColIndex = 0 To dtvClone.Table.Columns.Count - 1
                    If dtvClone.Table.DataSet.Tables(1).Columns.Contains(dtvClone.Table.Columns(lColIndex).ColumnName) Then _
                        drnNewRow(dtvClone.Table.Columns(lColIndex).ColumnName) = dtvClone(lIndex)(lColIndex)
                Next
                dtvClone.Table.DataSet.Tables(1).Rows.Add(drnNewRow)
                ' dtvClone views the same table as dtvLines, so this mark is seen by
                ' ProcessPalletLines. It also marks row iRow itself, which is undone after the
                ' loop.
                dtvClone(lIndex)("Deleted") = YesNoType.Yes
                iNumPallets += 1
                If IsDBNull(dtvClone(lIndex)("Quantity")) = False Then decQuantity += dtvClone(lIndex)("Quantity")
                With dtvClone(lIndex)
                    ' Rows without a positive SalesOrderID add to the pallet count and quantity
                    ' but contribute no order number or date.
                    If Val(.Item("SalesOrderID").ToString) > 0 Then
                        If avOrders.Contains(.Item("SalesOrderID")) = False Then
                            If strOrderNo <> "" Then strOrderNo &= ", "
                            strOrderNo &= .Item("OrderNo")
                            avOrders.Add(.Item("SalesOrderID"))
                        End If
                        If bDateInconsistent = False Then
                            'Get the later date wanted
                            If dtLatestDateWanted.Year > 1 Then
                                ' dtLatestDateWanted holds the first non-null DateWanted found. A
                                ' later NULL or different date marks the set as inconsistent. For
                                ' example, 1 Mar and 1 Mar keep 1 Mar, while 1 Mar followed by 2
                                ' Mar or a NULL leaves the summary row's DateWanted as it was.
                                If Microsoft.VisualBasic.IsDBNull(.Item("DateWanted")) OrElse .Item("DateWanted") <> dtLatestDateWanted Then bDateInconsistent = True
                            ElseIf Microsoft.VisualBasic.IsDBNull(.Item("DateWanted")) = False Then
                                dtLatestDateWanted = .Item("DateWanted")
                            End If
                        End If
                    End If
                End With
            Next

            ' Unmarks the summary row so it survives the deletion pass in ProcessPalletLines.
            dtvLines(iRow)("Deleted") = YesNoType.No
            If bDateInconsistent = False And dtLatestDateWanted.Year > 1 Then dtvLines(iRow)("DateWanted") = dtLatestDateWanted
            dtvLines(iRow)("OrderNo") = strOrderNo
            dtvLines(iRow)("NumPallets") = iNumPallets
            dtvLines(iRow)("Quantity") = decQuantity

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the load's lines from the database into a new object whose header fields stay empty,
    ''' groups them by sales order, and prints a despatch docket for every order directly to the
    ''' printer. If there are no lines, the report receives empty criteria.
    ''' </summary>
    Public Shared Sub PrintDespatchDockets(ByVal lPalletLoadID As Long, ByVal prgProgress As ProgressBar, ByVal lblProgress As Label, ByVal typConnection As clsConnectionVars)
        Try
            Dim typPalletLoad As New cls_WMS_PalletLoad
            Dim strSQL As String = ""
            strSQL = clsPalletLoadLine.GetSQL_WMS_PalletLoadLine(typConnection, "WHERE PalletLoadID = " & lPalletLoadID)
            Dim dtvLines As DataView = typConnection.dbcConnector.GetDataView(strSQL)
            If dtvLines IsNot Nothing AndAlso dtvLines.Table IsNot Nothing Then
                For lIndex = 0 To dtvLines.Count - 1
                    typPalletLoad.PalletLines.Add(clsPalletLoadLine.Populate_WMS_PalletLoadLine(dtvLines, typConnection, lIndex))
                Next
            End If
            Dim dctPallets As Dictionary(Of Long, List(Of cls_WMS_PalletLoadLine)) = GetPalletLoadOrders(typPalletLoad, typConnection)

            Dim typReport = New clsICSForms(typConnection, enumICSFormsReportItem.SalesOrderDespatchDocket, enumICSFormsOutputDestination.DirectToPrinter)
            typReport.Criteria("SalesOrderID") = dctPallets.Keys.ToList
            typReport.SetLegacyArguments(dctPallets.Keys.ToArray, prgProgress, lblProgress)
            typReport.Print()
            prgProgress.Visible = False
            lblProgress.Visible = False

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes a load and its lines, but only when the load exists, is not in the NumField1 2
    ''' status, and is not locked. CheckLock uses the RECORD_LOCK_TYPE parameter with NumField1 185,
    ''' and any result other than False, including Error, blocks the cancel.
    ''' </summary>
    Public Shared Function CancelPalletLoad(ByVal lPalletLoadID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim typPalletLoad As cls_WMS_PalletLoad
            Dim strSQL As String = "", strCriteria As String = ""
            typPalletLoad = GetWMS_PalletLoad(lPalletLoadID, typConnection)
            If typPalletLoad.ID = 0 Then
                typConnection.chlHandler.MLMsg_Handler("clsPalletLoad_5", MsgBoxStyle.Exclamation)
                Return False
            End If
            If typPalletLoad.StatusID = clsParamVar.GetID(typConnection, "PALLET_LOAD_STATUS", 2, ManageParameters.ReturnTypes.NumField1, False) Then
                typConnection.chlHandler.MLMsg_Handler("clsPalletLoad_6", MsgBoxStyle.Exclamation)
                Return False
            End If

            If clsRecordLock.CheckLock(CLng(Val(typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", ManageParameters.SearchParam_Types.NumField1, 185, ManageParameters.SearchParam_SortByTypes.Value))), lPalletLoadID, False, typConnection, strCriteria, "", 0) <> TrueFalseErrorType.False Then
                typConnection.chlHandler.MLMsg_Handler("clsPalletLoad_7", MsgBoxStyle.Exclamation)
                Return False
            End If

            ' The lines are deleted before the header within the same batch, so
            ' CompleteTransaction removes both or neither.
            strSQL = "DELETE FROM WMS_PalletLoadLine WHERE PalletLoadID = " & lPalletLoadID
            strSQL &= " DELETE FROM WMS_PalletLoad WHERE ID = " & lPalletLoadID
            Return clsCommonFunctions.CompleteTransaction(typConnection, strSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Sets isToExport to 1 or 0 for one load, and returns the CompleteTransaction result. After an
    ''' exception it reports the error and then returns True.
    ''' </summary>
    Public Shared Function flagExportPalletLoad(ByVal lPalletLoadID As Long, ByVal bFlag As Boolean, typConnection As clsConnectionVars) As Boolean
        Try
            Dim strSQL As String = ""
            Dim typPalletLoad As cls_WMS_PalletLoad
            typPalletLoad = GetWMS_PalletLoad(lPalletLoadID, typConnection)

            strSQL = " UPDATE WMS_PalletLoad Set "
            If bFlag = True Then
                strSQL &= " isToExport = 1 "
            Else
                strSQL &= " isToExport = 0 "
            End If
            strSQL &= " WHERE ID = " & lPalletLoadID

            Return clsCommonFunctions.CompleteTransaction(typConnection, strSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Sets isExported to 1 or 0 in the same way, and also returns True after a reported exception.
    ''' </summary>
    Public Shared Function flagExportedPalletLoad(ByVal lPalletLoadID As Long, ByVal bFlag As Boolean, typConnection As clsConnectionVars) As Boolean
        Try
            Dim strSQL As String = ""
            Dim typPalletLoad As cls_WMS_PalletLoad
            typPalletLoad = GetWMS_PalletLoad(lPalletLoadID, typConnection)

            strSQL = " UPDATE WMS_PalletLoad Set "
            If bFlag = True Then
                strSQL &= " isExported = 1 "
            Else
                strSQL &= " isExported = 0 "
            End If
            strSQL &= " WHERE ID = " & lPalletLoadID

            Return clsCommonFunctions.CompleteTransaction(typConnection, strSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return True
    End Function

End Class
