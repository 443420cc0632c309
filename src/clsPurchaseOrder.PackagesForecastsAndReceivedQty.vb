' Builds and runs the SQL behind purchase order packaging, forecast confirmation, print-to-PDF and
' received-quantity lookups, all as shared methods that take a clsConnectionVars for the database
' connector, parameter store and error handler. Errors go to chlHandler.Err_Handler and are not
' rethrown, so each method signals failure through its return value: False, zero or Nothing.
' ConfirmForecast loads the order and its lines, then checks status, record lock and spend
' authorisation before it opens a transaction that updates the status, rolls back line commitments
' and reapplies them. ConfirmForecasts repeats that for each order and stops at the first failure.
' The lock type ID and description are cached in shared fields on first use.
Option Strict Off
Option Explicit On

Imports System.Runtime.Serialization.Formatters.Binary
Imports ICS_Security
Imports System.Web.UI.WebControls
Imports AdvancedSearch
Imports CentralHandlerLibrary
Imports icsSync
Imports DBStructure.clsStockLevel

Partial Public Class clsPurchaseOrder
    Implements AdvancedTextBox.iGetDetails

#Region "GET PackLine SQL"

    ''' <summary>
    ''' Returns SQL without running it: one row per batch detail of the order with a positive
    ''' received quantity, giving how much of that stock is not yet in an undespatched package
    ''' linked to the order. The warehouse ID is written into the SQL as a literal column and
    ''' PrincipalID is always -1, so callers get rows shaped for stock-level handling without
    ''' further lookups.
    ''' </summary>
    Public Shared Function GetSQL_UnpackagedStock(lPurchaseOrderID As Long, lWarehouseID As Long, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            ' Worked example: a batch detail with SOHQtyReceived 10, whose product, batch, grade
            ' and dates match package lines summing to 4, yields 6. A detail row with no matching
            ' package lines gets NULL from the join, and ISNULL turns that into 0, so the full 10
            ' is returned.
            sSQL &= "  PurchaseOrderBatchDetail.SOHQtyReceived - ISNULL(PackLines.Quantity,0) AS Quantity " & vbNewLine
            sSQL &= ", PurchaseOrderLine.ProductID " & vbNewLine
            sSQL &= ", " & lWarehouseID & " AS WarehouseID " & vbNewLine
            sSQL &= ", " & -1 & " AS PrincipalID " & vbNewLine
            sSQL &= ", PurchaseOrderBatchDetail.BinLocationID " & vbNewLine
            sSQL &= ", PurchaseOrderBatchDetail.GradeID " & vbNewLine
            sSQL &= ", ISNULL(PurchaseOrderBatchDetail.SerialBatch,'') AS SerialBatch " & vbNewLine
            sSQL &= ", PurchaseOrderBatchDetail.UseByDate " & vbNewLine
            sSQL &= ", PurchaseOrderBatchDetail.MfgDate " & vbNewLine
            sSQL &= " FROM PurchaseOrderBatchDetail " & vbNewLine
            sSQL &= " LEFT JOIN PurchaseOrderLine ON PurchaseOrderLine.ID = PurchaseOrderBatchDetail.PurchaseOrderLineID " & vbNewLine
            sSQL &= " LEFT JOIN ( " & vbNewLine
            sSQL &= "     SELECT SUM(WMS_PackageLine.Quantity) AS Quantity " & vbNewLine
            sSQL &= "      , WMS_PackageLine.ProductID " & vbNewLine
            sSQL &= "      , WMS_PackageLine.SerialBatch " & vbNewLine
            sSQL &= "      , WMS_PackageLine.GradeID " & vbNewLine
            sSQL &= "      , WMS_Package.BinLocationID " & vbNewLine
            sSQL &= "      , WMS_PackageLine.UseByDate " & vbNewLine
            sSQL &= "      , WMS_PackageLine.MfgDate " & vbNewLine
            sSQL &= "    FROM PurchaseOrderPackage " & vbNewLine
            ' Only packages with IsDespatched = 0 are counted, so quantities in despatched
            ' packages are not subtracted from the received figure.
            sSQL &= "    INNER JOIN WMS_Package ON (WMS_Package.ID = PurchaseOrderPackage.PackageID AND WMS_Package.IsDespatched=0) " & vbNewLine
            sSQL &= "    LEFT JOIN WMS_PackageLine ON WMS_PackageLine.PackageID = WMS_Package.ID " & vbNewLine
            sSQL &= "    WHERE PurchaseOrderID = " & lPurchaseOrderID & vbNewLine
            ' Quantities are summed per bin, product, batch, grade and both dates so each group
            ' can be matched against batch detail rows on those same keys.
            sSQL &= "    GROUP BY WMS_Package.BinLocationID, WMS_PackageLine.ProductID, WMS_PackageLine.SerialBatch "
            sSQL &= "    , WMS_PackageLine.GradeID, WMS_PackageLine.UseByDate, WMS_PackageLine.MfgDate " & vbNewLine
            sSQL &= " ) AS PackLines ON PackLines.ProductID = PurchaseOrderLine.ProductID " & vbNewLine
            sSQL &= " AND PackLines.SerialBatch = PurchaseOrderBatchDetail.SerialBatch " & vbNewLine
            sSQL &= " AND PackLines.GradeID = PurchaseOrderBatchDetail.GradeID " & vbNewLine
            ' In SQL a plain equality is never true for two NULLs, so the IS NULL branch is what
            ' lets undated batch details match undated package lines; the same applies to MfgDate
            ' below.
            sSQL &= " AND (PackLines.UseByDate = PurchaseOrderBatchDetail.UseByDate OR " &
                    "(PackLines.UseByDate IS NULL AND PurchaseOrderBatchDetail.UseByDate IS NULL)) " & vbNewLine
            sSQL &= " AND (PackLines.MfgDate = PurchaseOrderBatchDetail.MfgDate OR " &
                    "(PackLines.MfgDate IS NULL AND PurchaseOrderBatchDetail.MfgDate IS NULL)) " & vbNewLine
            ' Package lines from a package whose BinLocationID is 0 match batch details in any
            ' bin, while other packages must match the detail's bin exactly.
            sSQL &= " AND (PackLines.BinLocationID = PurchaseOrderBatchDetail.BinLocationID OR PackLines.BinLocationID = 0) " & vbNewLine
            sSQL &= " WHERE PurchaseOrderBatchDetail.PurchaseOrderID = " & lPurchaseOrderID & vbNewLine
            sSQL &= " AND PurchaseOrderBatchDetail.SOHQtyReceived > 0 " & vbNewLine

        Catch ex As Exception
            ' If building the string throws, the caller gets a statement that runs
            ' LogCriticalError with this method's name instead of a half-built query.
            sSQL = "EXEC LogCriticalError '" & Reflection.
                   MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

#End Region

#Region "Save Purchase Order Packages"

    ''' <summary>
    ''' Inserts one PurchaseOrderPackage link row per package through ExecTransaction and returns
    ''' the result of the last insert attempted. An empty list leaves bCarryOn at its default False,
    ''' so the method returns False. No transaction is begun or committed here, unlike
    ''' ConfirmForecast.
    ''' </summary>
    Public Shared Function SavePurchaseOrderPackages(ByVal lPurchaseOrderID As Long,
                                                    ByVal lstPackages As List(Of cls_WMS_Package),
                                                    ByVal typConnection As clsConnectionVars) As Boolean
        Dim bCarryOn As Boolean

        Try
            Dim sSQL As String = ""

            For i As Integer = 0 To lstPackages.Count - 1

                sSQL = "INSERT INTO PurchaseOrderPackage(PurchaseOrderID, PackageID)"
                sSQL &= " VALUES(" & lPurchaseOrderID & ", " & lstPackages(i).ID & ")"

                bCarryOn = typConnection.dbcConnector.ExecTransaction(sSQL)

                ' Stops at the first failed insert; links already inserted in earlier passes are
                ' not removed by this method.
                If bCarryOn = False Then Exit For

            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bCarryOn
    End Function

#End Region

#Region "Unlock Record"
    ''' <summary>
    ''' Looks up the lock type through the same RECORD_LOCK_TYPE parameter search (NumField1 = 87)
    ''' that ConfirmForecast caches in _lLockTypeID, then releases the lock held on this order ID.
    ''' </summary>
    Public Shared Sub UnlockPurchaseOrder(ByVal lPurchaseOrderID As Long, ByVal typConnection As clsConnectionVars)
        Try
            clsRecordLock.UnLockRecord(typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", ManageParameters.SearchParam_Types.NumField1, CStr(87), ManageParameters.SearchParam_SortByTypes.ID), lPurchaseOrderID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region "Confirm Forecast"
    ''' <summary>
    ''' Moves a Forecast order to Entered, or to Authorised when authorisation is required and the
    ''' user's spend limit covers the total. It also resets the order date to today and re-runs line
    ''' commitments, all in one transaction. Returns False, after showing a message, when the order
    ''' is not a forecast or is locked.
    ''' </summary>
    Public Shared Function ConfirmForecast(ByVal lPurchaseOrderID As Long, ByVal typConnection As clsConnectionVars) As Boolean

        Try
            Dim sSQL As String = ""
            Dim bOK As Boolean
            Dim sLockedBy As String = "", bAuthorise As Boolean = False
            Dim typPurchaseOrder As cls_PurchaseOrder
            Dim lInitialStatus As Long

            typPurchaseOrder = GetPurchaseOrder(lPurchaseOrderID, typConnection, True)
            clsPurchaseOrderLine.PopulatePurchaseOrderLines(typPurchaseOrder, typConnection, False)

            ' Only orders whose current status is Forecast may be confirmed; anything else is
            ' rejected before any lock or database change.
            If typPurchaseOrder.StatusID <> clsPurchaseOrderStatusVar.GetValue(ePurchaseOrderStatus.Forecast,
                                                                               typConnection, ManageParameters.ReturnTypes.ID) Then
                typConnection.chlHandler.MLMsg_Handler("clsPurchaseOrder_1", MsgBoxStyle.Exclamation)
                Return False
            End If

            ' The lock type ID and its description are resolved once and kept in shared fields, so
            ' later calls skip both parameter lookups; the description is only used in the
            ' locked-record message.
            If _lLockTypeID = 0 Then
                _lLockTypeID = Val(typConnection.prmParameters.GetParamID(
                    "RECORD_LOCK_TYPE",
                    ManageParameters.SearchParam_Types.NumField1, CStr(87),
                    ManageParameters.SearchParam_SortByTypes.ID))
                _sLockTypeDesc = typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE",
                    ManageParameters.SearchParam_Types.ID, CStr(_lLockTypeID),
                    ManageParameters.SearchParam_SortByTypes.ID)
            End If

            ' A non-zero result from CheckLock is treated as locked, and sLockedBy is used in the
            ' message that names who holds the order.
            If clsRecordLock.CheckLock(_lLockTypeID, lPurchaseOrderID,
                                       False, typConnection,
                                       sLockedBy, "", 0) <> 0 Then
                typConnection.chlHandler.MLMsg_Handler("stdRecordLocked_2",
                                                       MsgBoxStyle.Exclamation,
                                                       _sLockTypeDesc, typPurchaseOrder.OrderNo &
                                                       "-" & typPurchaseOrder.BackOrderNo, sLockedBy)
                Return False

            End If

            ' Authorisation limits are applied only when the PURCH_REQUIRE_AUTH client preference
            ' is Yes; otherwise the order always goes to Entered.
            If clsClientPreferences.GetClientPrefDefaultID("PURCH_REQUIRE_AUTH", typConnection) =
                clsYesNoVar.Yes(typConnection) Then
                bAuthorise = True
            End If

            lInitialStatus = Val(clsPurchaseOrderStatusVar.
                                GetValue(ePurchaseOrderStatus.Entered, typConnection, ManageParameters.ReturnTypes.ID))

            If bAuthorise Then
                Dim typUser As ICS_Security.cls_User = ICS_Security.clsUser.GetUser(typConnection.chlHandler.UserID)
                Dim typParam As ManageParameters.cls_Param =
                        typConnection.prmParameters.GetParamClass(
                        sParamType:="PURCHASE_ORDER_AUTH_LEVEL",
                        typSortBy:=ManageParameters.SearchParam_SortByTypes.ID,
                        sValue:=typUser.AuthorisationLevelID)

                ' Worked example with NumField1 = 500: a total of 320 becomes Authorised, 600
                ' stays Entered, and 0 becomes Authorised only when FlagField1 = 1. A negative
                ' total matches neither branch and stays Entered.
                Dim decSpendLimit As Decimal = typParam.NumField1
                Dim bSpendAtZero As Boolean = typParam.FlagField1 = 1

                If (typPurchaseOrder.TotalAmount > 0 And typPurchaseOrder.TotalAmount <= decSpendLimit) Or
                    (typPurchaseOrder.TotalAmount = 0 And bSpendAtZero) Then
                    lInitialStatus = Val(clsPurchaseOrderStatusVar.
                                    GetValue(ePurchaseOrderStatus.Authorised, typConnection, ManageParameters.ReturnTypes.ID))
                End If
            End If

            ' Each step below runs only if every earlier step succeeded, so the first failure
            ' skips the rest and falls through to the rollback.
            bOK = typConnection.dbcConnector.BeginTransaction

            sSQL = "UPDATE PurchaseOrder SET StatusID = " & lInitialStatus
            sSQL &= ", OrderDate = " & typConnection.dbcConnector.Date2SQL(Today())
            sSQL &= " WHERE ID = " & lPurchaseOrderID

            If bOK Then
                bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            If bOK Then
                ' typPurchaseOrder was loaded before the UPDATE and is not reloaded, so StatusID
                ' here is still the Forecast status the lines were committed under.
                sSQL = clsPurchaseOrderLine.GetSQL_RollbackPurchaseOrderLines(lPurchaseOrderID,
                                                                              typPurchaseOrder.StatusID,
                                                                              typPurchaseOrder.OrderTypeID, typConnection, True)
                bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            If bOK Then
                ' Reapplies commitments from the in-memory order and its lines loaded at the
                ' start, inside the same transaction as the status change.
                bOK = ReApplyCommittments(typPurchaseOrder, False, typConnection)
            End If

            If bOK Then
                bOK = typConnection.dbcConnector.CommitTransaction()
            End If

            ' Any failed step rolls back the whole confirmation and reports the connector's stored
            ' exception. That exception is then cleared so a later call does not report it again.
            If bOK = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                      typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If

            Return bOK

        Catch ex As Exception
            ' An exception after BeginTransaction also rolls back, so a partially applied status
            ' change is not left behind.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
#End Region

#Region "Confirm Multiple Forecasts"
    ''' <summary>
    ''' Confirms each order in turn, each in its own transaction, and stops at the first failure.
    ''' Orders confirmed before the failure stay confirmed. An empty list returns False because bOK
    ''' is never set.
    ''' </summary>
    Public Shared Function ConfirmForecasts(ByVal lstOrders As List(Of Long), typConnection As clsConnectionVars) As Boolean
        Try
            Dim bOK As Boolean

            For i As Integer = 0 To lstOrders.Count - 1

                bOK = ConfirmForecast(lstOrders(i), typConnection)

                If bOK = False Then Exit For

            Next

            Return bOK

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Loads the full order details only when the caller did not pass an order, then delegates the
    ''' PDF output to clsPrintPurchaseOrder. Returns False if that throws.
    ''' </summary>
    Public Shared Function PrintPurchaseOrderToPDF(ByVal lPurchaseOrderID As Long,
                                                   ByVal sPdfOutputFolder As String, sFilename As String,
                                                   ByVal typConnection As clsConnectionVars,
                                                   Optional ByVal typPurchaseOrder As cls_PurchaseOrder = Nothing) As Boolean
        Dim bReturn As Boolean = False
        Try
            If typPurchaseOrder Is Nothing Then
                typPurchaseOrder = GetPurchaseOrderDetails(lPurchaseOrderID, typConnection, False)
            End If

            Dim typPrint As clsPrintPurchaseOrder = New clsPrintPurchaseOrder(typPurchaseOrder, typConnection)
            bReturn = typPrint.PrintPurchaseOrderToPDF(lPurchaseOrderID, sPdfOutputFolder, sFilename, typConnection, typPurchaseOrder)
            GC.Collect()
            GC.Collect()

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

#Region "Check for '> Costs Not Updated' in Previous Orders"
    ''' <summary>
    ''' Returns True when no other order received before this one, flagged CostsNotUpdated = 1,
    ''' shares an ID from the IN list. Otherwise it shows a message naming the product code and
    ''' earliest receipt date and returns False. Any error also returns False.
    ''' </summary>
    Public Shared Function CheckForCostsNotUpdatedInPreviousOrder(ByVal typPurchaseOrder As cls_PurchaseOrder, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            Dim dtsTables As DataSet
            Dim bFirst As Boolean = True

            sSQL = "SELECT MIN(PurchaseOrder.ReceiptDate) AS ReceiptDate, PurchaseOrderLine.ProductID, Product.Code AS ProductCode "
            sSQL &= " FROM PurchaseOrderLine "
            sSQL &= " INNER JOIN PurchaseOrder ON PurchaseOrder.ID = PurchaseOrderLine.PurchaseOrderID "
            sSQL &= " INNER JOIN Product ON Product.ID = PurchaseOrderLine.ProductID "
            sSQL &= " WHERE PurchaseOrder.CostsNotUpdated = " & 1
            sSQL &= " AND PurchaseOrderLine.ProductID IN ("

            ' Comma-joins the ID of each line in PurchaseOrderLines; bFirst keeps a comma from
            ' coming before the first value.
            For Each typLine As cls_PurchaseOrderLine In typPurchaseOrder.PurchaseOrderLines
                If Not bFirst Then
                    sSQL &= ","
                End If
                sSQL &= typLine.ID
                bFirst = False
            Next

            sSQL &= ") "
            sSQL &= " AND PurchaseOrder.ID <> " & typPurchaseOrder.ID
            ' Compares against the date part only, so orders received earlier on the same day are
            ' not counted as previous.
            sSQL &= " AND PurchaseOrder.ReceiptDate < " & typConnection.dbcConnector.Date2SQL(typPurchaseOrder.ReceiptDate.Date)
            sSQL &= " GROUP BY PurchaseOrderLine.ProductID, Product.Code "

            dtsTables = typConnection.dbcConnector.GetDataSet(sSQL)

            ' An empty result falls through to Return True, a query error returns False, and rows
            ' stop at the first one with a non-null ReceiptDate.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTables)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                         typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    For Each dtrRow As DataRow In dtsTables.Tables(0).Rows
                        If IsDBNull(dtrRow("ReceiptDate")) = False Then
                            typConnection.chlHandler.MLMsg_Handler("clsPurchaseOrder_4", MsgBoxStyle.Exclamation,
                                                                   dtrRow("ProductCode").ToString,
                                                                   typConnection.mlpProcessor.FormatDate(CDate(dtrRow("ReceiptDate")), "DATE_Short"))
                            Return False
                        End If
                    Next
            End Select

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False
    End Function
#End Region

#Region "Get PO Quantity Received"
    ''' <summary>
    ''' Sums QtyReceived for the given line and for lines whose OrigPurchaseOrderLineID points to
    ''' it, on orders whose status parameter has NumField1 = 2, excluding order lExceptID. Returns 0
    ''' for line ID 0, for no rows and on any error.
    ''' </summary>
    Public Shared Function GetPurchaseOrderQuantityReceived(ByVal lOrigPurchaseOrderLineID As Long, ByVal lExceptID As Long, ByVal typConnection As clsConnectionVars) As Decimal
        Dim decReturn As Decimal = 0

        Try
            Dim sSQL As String = ""

            If lOrigPurchaseOrderLineID = 0 Then Return 0

            sSQL = "SELECT SUM(QtyReceived) AS QtyReceived FROM PurchaseOrderLine "
            sSQL &= "INNER JOIN PurchaseOrder ON PurchaseOrder.ID = PurchaseOrderLine.PurchaseOrderID "
            sSQL &= "WHERE PurchaseOrderLine.ID = " & lOrigPurchaseOrderLineID &
                    " OR PurchaseOrderLine.OrigPurchaseOrderLineID = " & lOrigPurchaseOrderLineID
            sSQL &= " AND PurchaseOrder.StatusID = " & clsParamVar.GetID(typConnection, "PURCHASE_ORDER_STATUS",
                                                                         2, ManageParameters.ReturnTypes.NumField1, False)
            sSQL &= " AND PurchaseOrder.ID <> " & lExceptID

            Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case DBConnector.TrueFalseErrorType.True
                Case DBConnector.TrueFalseErrorType.False
                    ' SUM returns NULL when no rows match, so the DBNull check keeps the result at
                    ' 0 instead of failing the CDec conversion.
                    If IsDBNull(ds.Tables(0).Rows(0).Item("QtyReceived")) = False Then
                        decReturn = CDec(ds.Tables(0).Rows(0).Item("QtyReceived"))
                    End If
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                         typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return decReturn
    End Function
#End Region

#Region "Get Orig PO Ordered Quantity"
    ''' <summary>
    ''' Returns QtyOrdered of the given line, or 0 when the ID is 0, when no row is found or on
    ''' error.
    ''' </summary>
    Public Shared Function GetOrigProductOrderedQty(ByVal lOrigPurchaseOrderLineID As Long, ByVal typConnection As clsConnectionVars) As Decimal
        Dim decReturn As Decimal = 0

        Try
            Dim sSQL As String = ""

            If lOrigPurchaseOrderLineID = 0 Then Return 0

            sSQL = "SELECT QtyOrdered FROM PurchaseOrderLine WHERE ID = " & lOrigPurchaseOrderLineID

            Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case DBConnector.TrueFalseErrorType.True
                Case DBConnector.TrueFalseErrorType.False
                    decReturn = CDec(ds.Tables(0).Rows(0).Item("QtyOrdered"))
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                         typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return decReturn
    End Function
#End Region

#Region "Get Qty's Received on all OTHER same OrderNo Purchase Orders"
    ''' <summary>
    ''' Totals received quantities on earlier orders that share this OrderNo, grouped so that each
    ''' distinct product, UOM, unit cost, tax and promotion price gets its own row. Only orders with
    ''' a lower ID than the current one and a status parameter with NumField1 = 2 are included. The
    ''' ID column is always 0 in every row.
    ''' </summary>
    Public Shared Function GetOrigQtysReceived(ByVal sOrderNo As String, ByVal lCurrrentOrderID As Long,
                                                     ByVal typConnection As clsConnectionVars) As DataView
        Dim dtlView As DataView = Nothing

        Try
            Dim sSQL As String = "", dtsTables As DataSet

            'Get Products and Quantities received
            sSQL = "SELECT SUM(PurchaseOrderLine.QtyReceived) AS QtyReceived "
            sSQL &= ", ProdAltUOM.UOMID  AS UOMID "
            sSQL &= ", PurchaseOrderLine.UnitCost "
            sSQL &= ", PurchaseOrderLine.TaxID "
            sSQL &= ", PurchaseOrderLine.ProductID "
            sSQL &= ", PurchaseOrderLine.PromotionPriceID "
            sSQL &= ", Product.ProductGroupID "
            sSQL &= ", 0 AS ID "
            sSQL &= " FROM PurchaseOrder "
            sSQL &= " INNER JOIN PurchaseOrderLine ON PurchaseOrderLine.PurchaseOrderID = PurchaseOrder.ID "
            sSQL &= " INNER JOIN Product ON Product.ID = PurchaseOrderLine.ProductID "
            sSQL &= " INNER JOIN ProdAltUOM ON ProdAltUOM.ID = PurchaseOrderLine.ProductUOMID "
            sSQL &= " WHERE PurchaseOrder.OrderNo = " & typConnection.dbcConnector.Str2SQL(sOrderNo)
            sSQL &= " AND PurchaseOrder.StatusID = " & clsParamVar.GetID(typConnection, "PURCHASE_ORDER_STATUS",
                                                                         2, ManageParameters.ReturnTypes.NumField1, False)
            ' Orders with an ID lower than the current one are the only ones counted, so an
            ' order's own receipts and those of later orders with the same number are left out.
            sSQL &= " AND PurchaseOrder.ID < " & lCurrrentOrderID
            sSQL &= " AND QtyReceived <> 0 "
            ' Grouping also by ProductUOMID keeps product UOM rows that share the same UOMID as
            ' separate totals.
            sSQL &= " GROUP BY PurchaseOrderLine.ProductUOMID, ProdAltUOM.UOMID, PurchaseOrderLine.UnitCost"
            sSQL &= ", PurchaseOrderLine.TaxID, PurchaseOrderLine.ProductID, PurchaseOrderLine.PromotionPriceID, Product.ProductGroupID"

            dtsTables = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTables)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                         typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' An empty result also lands here, so callers get a DataView with no rows; Nothing
                ' is returned only after an error.
                Case Else
                    dtlView = New DataView(dtsTables.Tables(0))
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dtlView
    End Function
#End Region

End Class

Public Class clsPurchaseOrderBatch
End Class

Public Class clsPurchaseOrderBatchBin
End Class
