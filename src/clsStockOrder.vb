' Loads, creates, updates, cancels and reverts stock orders and their stock returns, building SQL
' text and running it through the connection's dbcConnector. Reads go from GetSQL_StockOrder
' through GetDataSet into Populate_StockOrderList, which can also pull in the customer, warehouse
' flags, addresses and lines for each order. Writes go through InsertStockOrder or
' UpdateStockOrder. These save the addresses first, then the header, lines and extra charges, and
' can chain a back order and a pickup consignment inside the same transaction. A caller passes
' bWithinTxn to run the work inside its own transaction; otherwise the public writers begin,
' commit and roll back themselves. Status IDs, the record lock type ID and the STOCK_ORDER default
' values are cached in shared fields on first use and reused by every later call in the process.
Imports Pricing

''' <summary>
''' Apart from the shared caches below, the class holds no state, and every member except GetDetails
''' is Shared. GetDetails implements the AdvancedTextBox lookup interface, so an instance is needed
''' only when the class acts as a search provider for a text box.
''' </summary>
Public Class clsStockOrder
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' Parameter ID of the Cancelled operational status, loaded by CancelStockOrder on its first
    ''' call. Zero means not yet loaded. Only this field is tested for zero, and that single test
    ''' decides whether all three status fields are loaded together.
    ''' </summary>
    Private Shared _lCancelledOpStatusID As Int64
    ''' <summary>
    ''' Parameter ID of the Receipted operational status. CancelStockOrder compares the loaded
    ''' order's status with it to choose between reversing received stock and rolling the lines
    ''' back.
    ''' </summary>
    Private Shared _lReceiptedOpStatusID As Int64
    ''' <summary>
    ''' Parameter ID of the Cancelled financial status, written together with the cancelled
    ''' operational status in the single header UPDATE of CancelStockOrder.
    ''' </summary>
    Private Shared _lCancelledFinStatusID As Int64

    ''' <summary>
    ''' Record lock type ID for stock orders, resolved from RECORD_LOCK_TYPE the first time
    ''' RevertStockOrder or RevertToPartReceived runs and then kept for the process.
    ''' UnlockStockOrder resolves the same parameter again on each call instead of reading this
    ''' field.
    ''' </summary>
    Private Shared _lLockTypeID As Int64

    ''' <summary>
    ''' Default values for the STOCK_ORDER area. They are created lazily on the first receipt save
    ''' that needs the email setting, and that same object is reused by all later inserts and
    ''' updates instead of being rebuilt.
    ''' </summary>
    Private Shared _typStockOrderDefaults As clsDefaultValueVar

    ''' <summary>Field names of the default values (std) and client preferences (CP) read here.</summary>
    Private Const stdSTOCKORD_SEND_EMAIL As String = "STOCKORD_SEND_EMAIL"
    ''' <summary>
    ''' When the default is Yes, consignment lines are converted into the product's shipping unit of
    ''' measure. The hidden flag of the same default turns on rounding up for item-type units, and
    ''' the mandatory flag also makes that rounded count the pallet value.
    ''' </summary>
    Private Const stdSTOCK_USE_SHIPPING_UOM As String = "STOCK_USE_SHIPPING_UOM"
    ''' <summary>
    ''' When Yes in the STOCK_DIRECT_RECEIPT defaults, the consignment pickup date is copied from
    ''' the order's PickupDate, replacing any today's date set just before it.
    ''' </summary>
    Private Const stdUSE_PICKUP_DATE As String = "USE_PICKUP_DATE"
    ''' <summary>
    ''' Read from the STOCK_DIRECT_RECEIPT defaults in CreateConsignment. The client preference with
    ''' the same text below is a separate setting, read in InsertStockOrder.
    ''' </summary>
    Private Const stdSTOCKORD_USE_COMMON_NUMBER As String = "STOCKORD_USE_COMMON_NUMBER"
    ''' <summary>
    ''' When Yes, each consignment line gets pallet spaces computed from the product's pallet-space
    ''' unit of measure.
    ''' </summary>
    Private Const stdSO_POPULATE_PALLET_SPACES As String = "SO_POPULATE_PALLET_SPACES"
    ''' <summary>
    ''' When this consignment default is not Yes, a newly created consignment gets today's date as
    ''' its pickup date.
    ''' </summary>
    Private Const stdPICKUP_DATE_OPTIONAL As String = "PICKUP_DATE_OPTIONAL"
    ''' <summary>
    ''' Consulted only after the STOCK_DIRECT_RECEIPT common-number default is Yes. Both must be Yes
    ''' before the consignment takes the order number as its own number.
    ''' </summary>
    Private Const stdCONS_USE_COMMON_NUMBER As String = "CONS_USE_COMMON_NUMBER"
    ''' <summary>
    ''' When this preference is Yes, RevertStockOrder refuses to revert if received stock is already
    ''' committed to undespatched packages.
    ''' </summary>
    Private Const CP_STOCK_USE_PACKAGES As String = "STOCK_USE_PACKAGES"
    ''' <summary>
    ''' Client preference that makes new stock returns take a number from clsCommonNumber instead of
    ''' the STOCK_RETURN series.
    ''' </summary>
    Private Const CP_STOCKRET_USE_COMMON_NUMBER As String = "STOCKRET_USE_COMMON_NUMBER"
    ''' <summary>
    ''' Client preference that makes new stock orders take a number from clsCommonNumber instead of
    ''' the STOCK_ORDER series.
    ''' </summary>
    Private Const CP_STOCKORD_USE_COMMON_NUMBER As String = "STOCKORD_USE_COMMON_NUMBER"
    ''' <summary>
    ''' When Yes, cancelling or reverting a receipt also deletes each received product's cost row
    ''' for the receipt day, provided no other receipted order used it.
    ''' </summary>
    Private Const CP_SHOW_COST_PRICE As String = "SHOW_COST_PRICE"
    ''' <summary>
    ''' Its default ID becomes the ServiceID of every line built by CreateFromCustomerOrder, with
    ''' the same value read again for each line.
    ''' </summary>
    Private Const CP_DEFAULT_SERVICE As String = "DEFAULT_SERVICE"

#Region "Get Details"

    ''' <summary>
    ''' Maps every row of the first table into a cls_StockOrder. An empty dataset gives an empty
    ''' list. A dataset error is reported and also gives an empty list. If mapping throws part way
    ''' through, the error is reported and the orders built so far are still returned, so a caller
    ''' can receive fewer orders than rows. With bHeaderOnly False, each order also loads its
    ''' customer, warehouse flags, both addresses and all lines, which costs several extra queries
    ''' per row.
    ''' </summary>
    Public Shared Function Populate_StockOrderList(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal bHeaderOnly As Boolean = False) As List(Of cls_StockOrder)

        Dim lstStockOrder As New List(Of cls_StockOrder)

        Try

            ' DatasetIsEmpty answers in three ways: Error, True when there are no rows, and False
            ' (reaching Case Else here) when rows exist.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error

                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.True

                Case Else
                    For Each row As DataRow In dtsDataset.Tables(0).Rows

                        Dim typ As New cls_StockOrder

                        ' Numeric and flag columns are converted directly, so a NULL in any of
                        ' them throws and stops the loop at that row. Text columns go through
                        ' ToString, which turns DBNull into an empty string, and only the date
                        ' columns and two others are guarded with IsDBNull.
                        typ.ID = CLng(row.Item("ID"))
                        typ.OrderNo = row.Item("OrderNo").ToString
                        ' A NULL back order number becomes an empty string here. Val later reads
                        ' that as zero in PopulateBackOrder and in the later-back-order checks of
                        ' the revert methods.
                        typ.BackOrderNo = CStr(row.Item("BackOrderNo").ToString)
                        typ.PrincipalID = CLng(row.Item("PrincipalID"))
                        ' Flag columns are cast straight to DBConnector.YesNoType, so the stored
                        ' number must be one of that enum's values for comparisons with Yes and No
                        ' to behave.
                        typ.PrincipalManFlag = CType(row.Item("PrincipalManFlag"), DBConnector.YesNoType)
                        typ.PrincipalSenderID = CLng(row.Item("PrincipalSenderID"))
                        typ.PrincipalName = row.Item("PrincipalName").ToString
                        typ.PrincipalAddressID = CLng(row.Item("PrincipalAddressID"))
                        typ.PrincipalContact = row.Item("PrincipalContact").ToString
                        typ.PrincipalTelephone = row.Item("PrincipalTelephone").ToString
                        typ.PrincipalFax = row.Item("PrincipalFax").ToString
                        typ.SupplierID = CLng(row.Item("SupplierID"))
                        typ.SupplierManFlag = CType(row.Item("SupplierManFlag"), DBConnector.YesNoType)
                        typ.SupplierName = row.Item("SupplierName").ToString
                        typ.SupplierAddressID = CLng(row.Item("SupplierAddressID"))
                        typ.SupplierContact = row.Item("SupplierContact").ToString
                        typ.SupplierTelephone = row.Item("SupplierTelephone").ToString
                        typ.SupplierFax = row.Item("SupplierFax").ToString
                        typ.WarehouseID = CLng(row.Item("WarehouseID"))
                        typ.ReceiverManFlag = CType(row.Item("ReceiverManFlag"), DBConnector.YesNoType)
                        typ.ReceiverName = row.Item("ReceiverName").ToString
                        typ.ReceiverAddressID = CLng(row.Item("ReceiverAddressID"))
                        typ.ReceiverContact = row.Item("ReceiverContact").ToString
                        typ.ReceiverTelephone = row.Item("ReceiverTelephone").ToString
                        ' When a date column is NULL, the property is simply not assigned and
                        ' keeps whatever value a new cls_StockOrder starts with.
                        If IsDBNull(row.Item("OrderDate")) = False Then typ.OrderDate = CDate(row.Item("OrderDate"))
                        If IsDBNull(row.Item("DateWanted")) = False Then typ.DateWanted = CDate(row.Item("DateWanted"))
                        typ.AllowEarlyFlag = CType(row.Item("AllowEarlyFlag"), DBConnector.YesNoType)
                        typ.AllowPartialFlag = CType(row.Item("AllowPartialFlag"), DBConnector.YesNoType)
                        typ.ShipVia = row.Item("ShipVia").ToString
                        typ.CustomerOrderID = CLng(row.Item("CustomerOrderID"))
                        typ.Reference = row.Item("Reference").ToString
                        typ.OrderTypeID = CLng(row.Item("OrderTypeID"))
                        typ.EnteredByID = CLng(row.Item("EnteredByID"))
                        typ.PrintedFlag = CType(row.Item("PrintedFlag"), DBConnector.YesNoType)
                        typ.CurrencyID = CLng(row.Item("CurrencyID"))
                        typ.BuyExchangeRate = CDbl(row.Item("BuyExchangeRate"))
                        typ.SellExchangeRate = CDbl(row.Item("SellExchangeRate"))
                        typ.StatusID = CLng(row.Item("StatusID"))
                        typ.FinancialStatusID = CLng(row.Item("FinancialStatusID"))
                        If IsDBNull(row.Item("ETADate")) = False Then typ.ETADate = CDate(row.Item("ETADate"))
                        typ.Instructions = row.Item("Instructions").ToString
                        typ.OrderNotes = row.Item("OrderNotes").ToString
                        typ.DeliveryDocketNo = row.Item("DeliveryDocketNo").ToString
                        If IsDBNull(row.Item("ReceiptDate")) = False Then typ.ReceiptDate = CDate(row.Item("ReceiptDate"))
                        typ.ReceiptedByID = CLng(row.Item("ReceiptedByID"))
                        typ.ReceiptNotes = row.Item("ReceiptNotes").ToString
                        typ.SubTotal = CDbl(row.Item("SubTotal"))
                        typ.TotalExtraCharges = CDbl(row.Item("TotalExtraCharges"))
                        typ.Tax = CDbl(row.Item("Tax"))
                        typ.TotalAmount = CDbl(row.Item("TotalAmount"))
                        If IsDBNull(row.Item("LastUpdated")) = False Then typ.LastUpdated = CDate(row.Item("LastUpdated"))
                        ' LastUserID goes through Val, so a NULL or non-numeric value becomes 0
                        ' instead of throwing like the other numeric columns.
                        typ.LastUserID = CLng(Val(row.Item("LastUserID").ToString))
                        If IsDBNull(row.Item("DateEntered")) = False Then typ.DateEntered = CDate(row.Item("DateEntered"))
                        typ.ChargeZoneID = CLng(row.Item("ChargeZoneID"))
                        typ.OverseasOrder = CType(row.Item("OverseasOrder"), DBConnector.YesNoType)
                        typ.AssignedToID = CLng(row.Item("AssignedToID"))
                        typ.ImportedFlag = CType(row.Item("ImportedFlag"), DBConnector.YesNoType)
                        typ.SupplierInvoiceNo = row.Item("SupplierInvoiceNo").ToString
                        typ.JobReference = row.Item("JobReference").ToString
                        typ.RequiresPickup = CType(row.Item("RequiresPickup"), DBConnector.YesNoType)
                        typ.ConsignmentID = CLng(row.Item("ConsignmentID"))
                        typ.CustomerReference = row.Item("CustomerReference").ToString
                        typ.ChargeTypeID = CLng(row.Item("ChargeTypeID"))
                        typ.AllItemsScanned = CType(row.Item("AllItemsScanned"), DBConnector.YesNoType)
                        typ.CustomerDocRef = row.Item("CustomerDocRef").ToString
                        typ.IsStockReturn = CType(row.Item("IsStockReturn"), DBConnector.YesNoType)
                        typ.ReleaseForReceipt = CType(row.Item("ReleaseForReceipt"), DBConnector.YesNoType)
                        typ.PickupNotificationSent = CType(row.Item("PickupNotificationSent"), DBConnector.YesNoType)
                        typ.ExternalOrderType = row.Item("ExternalOrderType").ToString
                        ' The EDIResponsePrincipalWH column is exposed as PrincipalWHCode. The
                        ' insert and update SQL write it back under that same column name.
                        If Not IsDBNull(row.Item("EDIResponsePrincipalWH")) Then typ.PrincipalWHCode = row.Item("EDIResponsePrincipalWH").ToString
                        If Not IsDBNull(row.Item("PickupDate")) Then typ.PickupDate = CDate(row.Item("PickupDate"))
                        typ.ExternalInvoiceStatus = row.Item("ExternalInvoiceStatus").ToString
                        ' Keeps the status as loaded in a separate field, so it survives later
                        ' in-memory changes to StatusID such as the reset done by
                        ' PopulateBackOrder.
                        typ._OrigStatusID = typ.StatusID

                        ' PopulateCustomer fills _DebtorID and Customer. CreateConsignment later
                        ' relies on _DebtorID to find the sender area, so header-only loads leave
                        ' that lookup without a debtor.
                        If bHeaderOnly = False Then
                            PopulateCustomer(typ, typConnection)
                            PopulateWarehouse(typ, typConnection)
                            clsAddress.GetAddress(typConnection, typ.PrincipalAddressID, typ.PrincipalAddress)
                            clsAddress.GetAddress(typConnection, typ.ReceiverAddressID, typ.ReceiverAddress)
                            clsStockOrderLine.PopulateLines(typ, typConnection, True)
                        End If

                        ' The order is added only after all its optional loads. An exception in
                        ' any of them skips this add and ends the whole loop through the Catch.
                        lstStockOrder.Add(typ)

                    Next row

            End Select


        Catch ex As Exception
            ' Reported here, and the partly filled list below is still returned to the caller.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return lstStockOrder

    End Function

    ''' <summary>
    ''' Builds a WHERE on ID and delegates to the search-clause overload. When no row matches, the
    ''' caller gets a fresh cls_StockOrder that was never populated rather than Nothing, so callers
    ''' must inspect its fields to detect a missing order.
    ''' </summary>
    Public Shared Function GetStockOrder(ByVal lStockOrderID As Int64, ByVal typConnection As clsConnectionVars, Optional ByVal bHeaderOnly As Boolean = False) As cls_StockOrder

        Dim typStockOrder As New cls_StockOrder

        Try

            typStockOrder = GetStockOrder(" WHERE [ID] = " & lStockOrderID, typConnection, bHeaderOnly)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return typStockOrder

    End Function

    ''' <summary>
    ''' Returns the first order that matches the clause, or an unpopulated cls_StockOrder when
    ''' nothing matches or an error occurs. sSearchClause is appended verbatim after FROM
    ''' [StockOrder], so it must begin with a space and WHERE (or another valid clause) and must
    ''' already hold SQL-formatted values. If several rows match, all of them are populated,
    ''' including lines unless bHeaderOnly is True, but only the first is kept.
    ''' </summary>
    Public Shared Function GetStockOrder(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars, Optional ByVal bHeaderOnly As Boolean = False) As cls_StockOrder

        Dim typStockOrder As New cls_StockOrder
        Dim sSQLstring As String = ""

        Try

            sSQLstring = GetSQL_StockOrder(typConnection, sSearchClause)
            Dim dsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQLstring)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.True

                Case Else
                    ' If Populate_StockOrderList fails on the first row, it returns an empty list
                    ' and indexing with (0) throws. The Catch below reports that, and the empty
                    ' order created at the top is returned.
                    typStockOrder = Populate_StockOrderList(dsDataset, typConnection, bHeaderOnly)(0)
            End Select


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return typStockOrder

    End Function

    ''' <summary>
    ''' Like GetStockOrder, but keeps every matching order. No matches or a query error give an
    ''' empty list, with any dataset error already reported inside Populate_StockOrderList.
    ''' </summary>
    Public Shared Function GetStockOrderList(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars, Optional ByVal bHeaderOnly As Boolean = False) As List(Of cls_StockOrder)

        Dim lstStockOrder As New List(Of cls_StockOrder)
        Dim sSQLstring As String = ""

        Try

            sSQLstring = GetSQL_StockOrder(typConnection, sSearchClause)
            Dim dsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQLstring)

            lstStockOrder = Populate_StockOrderList(dsDataset, typConnection, bHeaderOnly)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return lstStockOrder

    End Function

    ''' <summary>
    ''' Sets _WarehouseInStocktake and _ParentWarehouseID from WMS_Warehouse. The flag starts False
    ''' and becomes True when the warehouse row has InStocktake Yes. If it is still False after
    ''' that, a stocktake on this warehouse for the order's principal decides it. An unknown
    ''' warehouse leaves the parent ID as it was and still falls through to the principal check.
    ''' </summary>
    Public Shared Sub PopulateWarehouse(ByRef typStockOrder As cls_StockOrder, ByVal typConnection As clsConnectionVars)
        Try

            Dim sSQLstring As String = ""

            ' Reset first so that an order object loaded more than once cannot keep a True from an
            ' earlier call.
            typStockOrder._WarehouseInStocktake = False
            sSQLstring = "SELECT InStocktake, ParentWarehouseID FROM WMS_Warehouse WHERE ID = " & CStr(typStockOrder.WarehouseID)
            Dim dsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQLstring)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.True

                Case Else
                    ' Only the YesNoType Yes value counts as in stocktake. Any other stored value
                    ' leaves the flag False for the principal check below.
                    If dsDataset.Tables(0).Rows(0).Item("InStocktake") = DBConnector.YesNoType.Yes Then _
                        typStockOrder._WarehouseInStocktake = True

                    ' Only the first returned row is read, and CLng throws on a NULL parent
                    ' warehouse, which sends control to the Catch.
                    typStockOrder._ParentWarehouseID = CLng(dsDataset.Tables(0).Rows(0).Item("ParentWarehouseID"))
            End Select

            ' Runs even after a dataset error or a missing warehouse, so a stocktake on the
            ' warehouse and principal pair can still mark the order.
            If typStockOrder._WarehouseInStocktake = False Then _
                typStockOrder._WarehouseInStocktake = clsStocktake.WarehousePrincipal_InStockTake(typStockOrder.WarehouseID, typStockOrder.PrincipalID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the order's principal with the third argument False. Its customer ID goes into
    ''' _DebtorID, the result of Clone on its customer goes into Customer, and the principal object
    ''' itself is stored in Principal. Any exception, for example from a missing customer object, is
    ''' reported and leaves the fields already set as they are.
    ''' </summary>
    Public Shared Sub PopulateCustomer(ByRef typStockOrder As cls_StockOrder, ByVal typConnection As clsConnectionVars)
        Try

            Dim typPrincipal As cls_WMS_Principal = Nothing

            typPrincipal = clsPrincipal.GetPrincipal(typConnection, typStockOrder.PrincipalID, False)

            typStockOrder._DebtorID = typPrincipal.CustomerID
            typStockOrder.Customer = typPrincipal.Customer.Clone(typConnection)
            typStockOrder.Principal = typPrincipal

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Sub

#End Region

#Region "Update"

    ''' <summary>
    ''' Saves an edited order and everything attached to it, and returns True only when every step
    ''' succeeded and, when it owns the transaction, the commit succeeded too. Each step runs only
    ''' if the previous one passed: both addresses (skipped when bFinancialOnly), the header UPDATE,
    ''' lines, extra charges, an optional back order, an optional pickup consignment, clearing
    ''' import exceptions, and refreshing reservations on a linked customer order for receipts. With
    ''' bWithinTxn True, the caller owns begin, commit and rollback.
    ''' </summary>
    Public Shared Function UpdateStockOrder(ByVal typStockOrder As cls_StockOrder, ByVal bFinancialOnly As Boolean, ByVal typConnection As clsConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean

        Dim bResult As Boolean = False

        Try

            Dim sSQLstring As String = ""
            Dim bDoEmail As Boolean = False
            Dim bHideEmailOption As Boolean = False

            ' The transaction begins before the address saves, so every ExecTransaction below
            ' lands in one unit of work that the failure path can roll back.
            If bWithinTxn = False Then typConnection.dbcConnector.BeginTransaction()

            ' A financial-only save leaves the stored addresses and their IDs untouched.
            If bFinancialOnly = False Then
                typStockOrder.PrincipalAddressID = clsAddress.SaveAddress(typStockOrder.PrincipalAddress, typConnection)
                ' SaveAddress returns the saved address ID, and -1 means failure. Zero therefore
                ' passes this check.
                If typStockOrder.PrincipalAddressID > -1 Then bResult = True

                If bResult = True Then
                    typStockOrder.ReceiverAddressID = clsAddress.SaveAddress(typStockOrder.ReceiverAddress, typConnection)
                    bResult = (typStockOrder.ReceiverAddressID > -1)
                End If

            End If

            ' In financial-only mode bResult is still False at this point, so the Or is what lets
            ' that mode reach the header update.
            If bResult Or bFinancialOnly Then
                sSQLstring = GetSQL_Update_StockOrder(typStockOrder, typConnection)
                bResult = typConnection.dbcConnector.ExecTransaction(sSQLstring)
            End If

            ' bFinancialOnly is passed on to the line save as well. Lines are saved only after the
            ' header update succeeded.
            If bResult = True Then bResult = clsStockOrderLine.SaveStockOrderLines(typStockOrder, bFinancialOnly, typConnection)

            If bResult = True Then bResult = clsStockOrderExtraCharges.SaveStockOrderExtraCharges(typStockOrder, typConnection)

            ' The Clone is taken before CreateBackOrder. PopulateBackOrder rewrites this same
            ' object into the back order, changing its BackOrderNo, lines, status and _IsReceipt,
            ' and the insert gives it a new ID. The email logic at the end needs the receipt as it
            ' was saved, so it reads this snapshot.
            Dim typOldValues As cls_StockOrder = typStockOrder.Clone(typConnection)

            ' After this call typStockOrder describes the newly inserted back order, with its new
            ' ID and incremented BackOrderNo. The consignment and exception steps below therefore
            ' act on that object.
            If bResult = True And typStockOrder._CreateBackOrder = True Then
                bResult = CreateBackOrder(typStockOrder, typConnection)
            End If

            ' A pickup consignment is created or refreshed only when the order needs pickup and
            ' its status is neither PendingPickup nor PickupCancelled. clsParamVar.GetID maps each
            ' enum value to the stored status ID. CreateConsignment repeats the same status test
            ' and returns True for those two statuses.
            If bResult = True And typStockOrder.RequiresPickup = DBConnector.YesNoType.Yes _
                AndAlso (typStockOrder.StatusID <> clsParamVar.GetID(typConnection, "STOCK_ORDER_STATUS", StockOrderStatus.PendingPickup) _
                    And typStockOrder.StatusID <> clsParamVar.GetID(typConnection, "STOCK_ORDER_STATUS", StockOrderStatus.PickupCancelled)) Then
                bResult = CreateConsignment(typStockOrder, typConnection)
            End If

            ' Orders still in PendingPickup keep their import exceptions. For any other status,
            ' every exception stored for this order ID is cleared.
            If bResult = True And typStockOrder.StatusID <> clsParamVar.GetID(typConnection, "STOCK_ORDER_STATUS", StockOrderStatus.PendingPickup) Then
                sSQLstring = clsStockOrderImportException.GetSQL_ClearAllExceptions(typStockOrder.ID, typConnection)

                bResult = typConnection.dbcConnector.ExecTransaction(sSQLstring)
            End If

            ' Only receipts linked to a customer order (CustomerOrderID above 0) refresh that
            ' customer order's reservations, and this runs inside the same transaction.
            If bResult And typStockOrder._IsReceipt And typStockOrder.CustomerOrderID > 0 Then _
                bResult = UpdateCustomerOrderReservations(typStockOrder, typConnection)

            ' Commit happens only when every step passed. A failed commit makes bResult False,
            ' which sends control into the rollback branch just below.
            If bWithinTxn = False Then

                If bResult = True Then
                    bResult = typConnection.dbcConnector.CommitTransaction
                End If

                If bResult = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    ' An error message appears only when the connector recorded an exception. A
                    ' step that simply returned False rolls back without a message.
                    If typConnection.dbcConnector.GetErrorException IsNot Nothing Then _
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If

            ' Runs after the commit, using the pre-back-order snapshot, so it is considered only
            ' for a receipt whose save succeeded.
            If bResult And typOldValues._IsReceipt Then
                If _typStockOrderDefaults Is Nothing Then _
                    _typStockOrderDefaults = New clsDefaultValueVar(typConnection, "STOCK_ORDER")

                ' Email is wanted when the STOCKORD_SEND_EMAIL default value equals the
                ' connection's Yes value.
                bDoEmail = (_typStockOrderDefaults.GetValue_DefaultValue(stdSTOCKORD_SEND_EMAIL) = clsYesNoVar.Yes(typConnection))
                bHideEmailOption = _typStockOrderDefaults.GetValue_HideValue(stdSTOCKORD_SEND_EMAIL)
                ' For stock returns the email is dropped while the option is visible. For example,
                ' a return with default Yes and hidden False sends nothing, while hidden True
                ' keeps the email.
                If typOldValues.IsStockReturn = DBConnector.YesNoType.Yes And bHideEmailOption = False Then bDoEmail = False
                If bDoEmail Then
                    clsStockOrderEmail.StockOrderEmail(typOldValues, typConnection, bWithinTxn)
                End If
            End If

        Catch ex As Exception
            ' Rolls back only a transaction that this method began. With bWithinTxn True the
            ' caller must roll back after an exception.
            If bWithinTxn = False Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Inserts a new order with its addresses, lines and extra charges, assigns its order number,
    ''' and returns that number, or an empty string on failure. The row is inserted with an empty
    ''' OrderNo, its identity becomes typStockOrder.ID, and only then is the number generated and
    ''' written against that ID. With bFromBackOrder True (the call made by CreateBackOrder),
    ''' BackOrderNo and OrderNo are kept as given, and this call neither begins nor commits a
    ''' transaction.
    ''' </summary>
    Public Shared Function InsertStockOrder(ByVal typStockOrder As cls_StockOrder, ByVal typConnection As clsConnectionVars, Optional ByVal bFromBackOrder As Boolean = False, Optional ByVal bWithinTxn As Boolean = False) As String

        Dim sStockOrderNo As String = ""

        Try
            Dim sSQLstring As String = ""
            Dim bResult As Boolean = False
            Dim bCommonNumber As Boolean

            ' IsStockReturn is tested as a Boolean here, so any non-zero flag value counts as a
            ' return.
            If typStockOrder.IsStockReturn Then
                ' Stock returns and stock orders each have their own client preference for common
                ' numbering, each compared against the Yes value.
                bCommonNumber = clsClientPreferences.GetClientPrefDefaultID(CP_STOCKRET_USE_COMMON_NUMBER, typConnection) = clsYesNoVar.Yes(typConnection)
            Else
                bCommonNumber = clsClientPreferences.GetClientPrefDefaultID(CP_STOCKORD_USE_COMMON_NUMBER, typConnection) = clsYesNoVar.Yes(typConnection)
            End If

            ' A fresh order always starts at back order 00. Back orders arrive with the number
            ' that PopulateBackOrder already incremented.
            If Not bFromBackOrder Then
                typStockOrder.BackOrderNo = "00"
                ' bWithinTxn is honoured only for fresh orders. A back order always runs inside
                ' the transaction its parent opened.
                If bWithinTxn = False Then typConnection.dbcConnector.BeginTransaction()
            End If

            ' Addresses are saved again for back orders too, and the IDs returned replace the ones
            ' on the object. A result of -1 stops the insert.
            typStockOrder.PrincipalAddressID = clsAddress.SaveAddress(typStockOrder.PrincipalAddress, typConnection)
            If typStockOrder.PrincipalAddressID > -1 Then bResult = True

            If bResult = True Then
                typStockOrder.ReceiverAddressID = clsAddress.SaveAddress(typStockOrder.ReceiverAddress, typConnection)
                bResult = (typStockOrder.ReceiverAddressID > -1)
            End If

            If bResult = True Then
                ' The INSERT writes an empty OrderNo and GETDATE() for LastUpdated and
                ' DateEntered. The number is filled in by the batch further down.
                sSQLstring &= GetSQL_Insert_StockOrder(typStockOrder, typConnection)
                bResult = typConnection.dbcConnector.ExecTransaction(sSQLstring)
            End If

            If bResult = True Then
                ' Identity is read straight after the INSERT so that it refers to this row. The
                ' lines, extra charges and number update below all read the new ID from the
                ' object.
                typStockOrder.ID = typConnection.dbcConnector.Identity
                bResult = clsStockOrderLine.SaveStockOrderLines(typStockOrder, False, typConnection)
            End If

            If bResult = True Then _
                bResult = clsStockOrderExtraCharges.SaveStockOrderExtraCharges(typStockOrder, typConnection)

            ' Builds a small batch that declares @OrderNo, sets it from one of three sources, and
            ' writes it to the new row.
            If bResult = True Then
                sSQLstring = "DECLARE @OrderNo as nvarchar(20)" & vbNewLine

                ' A back order reuses its parent's OrderNo, so parent and back orders share one
                ' number and differ only by BackOrderNo. For example, an order and its first back
                ' order become 00 and 01 under the same number.
                If bFromBackOrder Then
                    sSQLstring &= "SET @OrderNo = " & typConnection.dbcConnector.Str2SQL(typStockOrder.OrderNo) & vbNewLine
                ElseIf bCommonNumber Then
                    ' With common numbering, the number is generated in code and sent as a quoted
                    ' literal.
                    sSQLstring &= " SET @OrderNo = (" & typConnection.dbcConnector.Str2SQL(clsCommonNumber.GenerateCommonNumber(typConnection)) & ")" & vbNewLine
                Else

                    If typStockOrder.IsStockReturn Then
                        ' GenerateNumber's result is placed unquoted between parentheses, so it
                        ' must be valid SQL for the server to evaluate in this batch. Stock
                        ' returns and stock orders use separate series names.
                        sSQLstring &= "SET @OrderNo = (" & clsCommonFunctions.GenerateNumber("STOCK_RETURN", typConnection) & ")" & vbNewLine
                    Else
                        sSQLstring &= "SET @OrderNo = (" & clsCommonFunctions.GenerateNumber("STOCK_ORDER", typConnection) & ")" & vbNewLine
                    End If

                End If

                ' The batch updates the row by the identity read above, so the number lands on
                ' this order and no other row.
                sSQLstring &= " UPDATE StockOrder SET OrderNo = @OrderNo" &
                              " WHERE ID = " & typStockOrder.ID

                bResult = typConnection.dbcConnector.ExecTransaction(sSQLstring)

                ' Fresh orders read the number back because it may have been produced on the
                ' server. Back orders already hold it from their parent.
                If Not bFromBackOrder Then
                    sSQLstring = "SELECT OrderNo FROM StockOrder WHERE ID = " & typStockOrder.ID
                    Dim dsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQLstring)
                    ' OrderNo is updated only when the read returns rows. On an error or no row
                    ' the object keeps the value it had before.
                    If typConnection.dbcConnector.DatasetIsEmpty(dsDataset) = DBConnector.TrueFalseErrorType.False Then
                        typStockOrder.OrderNo = dsDataset.Tables(0).Rows(0).Item("OrderNo").ToString
                    End If
                End If

            End If

            ' PopulateBackOrder clears _CreateBackOrder on the object it prepares, so the
            ' recursive insert of a back order stops after one level.
            If bResult = True And typStockOrder._CreateBackOrder = True Then
                bResult = CreateBackOrder(typStockOrder, typConnection)
            End If

            ' Same pickup-consignment rule as in UpdateStockOrder: the order must need pickup and
            ' must not already be PendingPickup or PickupCancelled.
            If bResult = True And typStockOrder.RequiresPickup = DBConnector.YesNoType.Yes _
                    AndAlso (typStockOrder.StatusID <> clsParamVar.GetID(typConnection, "STOCK_ORDER_STATUS", StockOrderStatus.PendingPickup) _
                    And typStockOrder.StatusID <> clsParamVar.GetID(typConnection, "STOCK_ORDER_STATUS", StockOrderStatus.PickupCancelled)) Then

                bResult = CreateConsignment(typStockOrder, typConnection)
            End If

            ' Import exceptions are saved on insert only when some have been collected on the
            ' object.
            If bResult = True And typStockOrder.StockOrderImportExceptions.Count > 0 Then _
                bResult = clsStockOrderImportException.SaveStockOrderExceptions(typStockOrder, typConnection)

            ' Back orders and calls inside an outer transaction leave commit and rollback to the
            ' caller.
            If bFromBackOrder = False And bWithinTxn = False Then

                If bResult = True Then
                    bResult = typConnection.dbcConnector.CommitTransaction
                End If

                If bResult = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    If typConnection.dbcConnector.GetErrorException IsNot Nothing Then _
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If

            ' On success the returned value is the order's OrderNo. Callers test for an empty
            ' string to detect failure, as CreateBackOrder does.
            If bResult Then
                sStockOrderNo = typStockOrder.OrderNo

                ' Receipts may send an email after the save, governed by the STOCKORD_SEND_EMAIL
                ' default, which is loaded into the shared cache on first use.
                If typStockOrder._IsReceipt Then

                    If _typStockOrderDefaults Is Nothing Then _
                    _typStockOrderDefaults = New clsDefaultValueVar(typConnection, "STOCK_ORDER")

                    Dim bDoEmail As Boolean = _typStockOrderDefaults.GetValue_DefaultValue(stdSTOCKORD_SEND_EMAIL) = clsYesNoVar.Yes(typConnection)
                    Dim bHideEmailOption As Boolean = _typStockOrderDefaults.GetValue_HideValue(stdSTOCKORD_SEND_EMAIL)

                    ' Here a non-return with a visible option drops the email. For example,
                    ' default Yes, hidden False and IsStockReturn No give no email, while the same
                    ' settings on a return do send it.
                    If typStockOrder.IsStockReturn = DBConnector.YesNoType.No And bHideEmailOption = False Then
                        bDoEmail = False
                    End If
                    If bDoEmail Then
                        clsStockOrderEmail.StockOrderEmail(typStockOrder, typConnection)
                    End If

                End If

            Else
                sStockOrderNo = ""
            End If

        Catch ex As Exception
            ' Rolls back unless the caller owns the transaction, then reports the exception. The
            ' method then returns the empty number.
            If bWithinTxn = False Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return sStockOrderNo

    End Function

    ''' <summary>
    ''' Refreshes allocations on the customer order linked to a receipt. It returns True without
    ''' changes unless that order is in the Allocated physical status. Otherwise it loads the lines
    ''' and batch details, sets PartAllocated, lets PopulateAllocationsAndStatus recompute, and
    ''' saves the order. A False from PopulateAllocationsAndStatus still returns True and leaves the
    ''' customer order unsaved, while a False from PopulateOrderLines fails the caller's save.
    ''' </summary>
    Private Shared Function UpdateCustomerOrderReservations(ByVal typStockOrder As cls_StockOrder, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim typCustomerOrder As cls_CustomerOrder = clsCustomerOrder.GetCustomerOrder(typStockOrder.CustomerOrderID, typConnection, False)

            ' GetID turns the Allocated enum value into its stored status ID for the comparison.
            ' Any other status needs no refresh.
            If typCustomerOrder.OperationalStatusID <> clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.Allocated) Then Return True

            Dim dsLines As DataSet = clsCustomerOrderLine.GetCustomerLines(typCustomerOrder, typConnection, False)
            Dim dsBatchDetails As DataSet = clsCustomerOrderBatchDetail.GetCustomerOrderBatchDetails(typCustomerOrder, typConnection)

            ' Lines and batch details must be loaded onto the customer order before allocations
            ' can be recomputed from them.
            If clsCustomerOrderLine.PopulateOrderLines(typCustomerOrder, dsLines, dsBatchDetails, typConnection) = False Then Return False

            ' PartAllocated is the status saved below unless PopulateAllocationsAndStatus changes
            ' it.
            typCustomerOrder.OperationalStatusID = clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.PartAllocated)

            If clsCustomerOrder.PopulateAllocationsAndStatus(typCustomerOrder, typConnection) = False Then Return True

            ' The customer order is saved with the fixed flags shown, and its result becomes this
            ' method's result.
            Return clsCustomerOrder.UpdateCustomerOrder(typCustomerOrder, False, False, typConnection, True, False)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        ' Reached only after an exception, which has already been reported.
        Return False
    End Function

    ''' <summary>
    ''' Turns typStockOrder itself into the back order through PopulateBackOrder, then inserts it as
    ''' a new row with bFromBackOrder True so it joins the caller's open transaction. Success means
    ''' the insert returned a non-empty order number. The caller's object is changed in place and
    ''' afterwards holds the back order's ID, number and lines.
    ''' </summary>
    Private Shared Function CreateBackOrder(ByVal typStockOrder As cls_StockOrder, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            PopulateBackOrder(typStockOrder, typConnection)

            Return Not String.Empty = InsertStockOrder(typStockOrder, typConnection, True)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Rewrites the order in memory as its next back order. Status and financial status go back to
    ''' the entered values, BackOrderNo is incremented, and the assignment, printed flag, receipt
    ''' flag and extra charges are cleared. Only lines with an outstanding back-order quantity are
    ''' kept, each reset to an unreceived line for that quantity with fresh totals. Exceptions are
    ''' reported and leave the object part way through these changes.
    ''' </summary>
    Private Shared Sub PopulateBackOrder(ByVal typStockOrder As cls_StockOrder, ByVal typConnection As clsConnectionVars)
        Try
            Dim dblBackOrderNo As Double
            Dim lLineCount As Int32
            Dim sBackOrderNo As String = ""

            ' The status is found by its NumField1 value with results sorted by ID, not through
            ' clsParamVar as elsewhere in this class.
            typStockOrder.StatusID = typConnection.prmParameters.GetParamID("STOCK_ORDER_STATUS",
                                                                             ManageParameters.SearchParam_Types.NumField1,
                                                                             1,
                                                                             ManageParameters.SearchParam_SortByTypes.ID) '1 = Entered

            typStockOrder.FinancialStatusID = typConnection.prmParameters.GetParamID("STOCK_ORDER_FIN_STATUS",
                                                                                      ManageParameters.SearchParam_Types.NumField1,
                                                                                      1,
                                                                                      ManageParameters.SearchParam_SortByTypes.ID)
            '1 = Financial Status Entered

            dblBackOrderNo = Val(typStockOrder.BackOrderNo) + 1
            ' Format "00" keeps two digits. "00" becomes 1 and then "01", "09" becomes "10", and a
            ' blank or non-numeric value reads as 0 and becomes "01".
            sBackOrderNo = dblBackOrderNo.ToString("00")
            typStockOrder.BackOrderNo = sBackOrderNo
            ' Clearing AssignedToID lets the back order be assigned afresh.
            typStockOrder.AssignedToID = 0
            ' Cleared so that the InsertStockOrder call for this back order does not create a
            ' further back order.
            typStockOrder._CreateBackOrder = False
            ' Cleared so that inserting the back order does not run the receipt email branch in
            ' InsertStockOrder.
            typStockOrder._IsReceipt = False
            typStockOrder.PrintedFlag = DBConnector.YesNoType.No

            typStockOrder.LastUpdated = Now
            ' LastUserID is written by the insert SQL, while the insert uses GETDATE() in place of
            ' the LastUpdated value set above.
            typStockOrder.LastUserID = typConnection.chlHandler.UserID

            ' Starts as an empty array (upper bound -1) and grows by one slot for each kept line.
            Dim typStockOrderLine(-1) As cls_StockOrderLine
            ' Extra charges are not carried into the back order.
            ReDim typStockOrder.StockOrderExtraCharges(-1)
            For lLineCount = 0 To typStockOrder.StockOrderLines.Length - 1
                ' Lines with nothing outstanding (_QtyBackOrder zero or negative) are dropped from
                ' the back order.
                If typStockOrder.StockOrderLines(lLineCount)._QtyBackOrder <= 0 Then Continue For
                ' ReDim Preserve to the current length adds exactly one slot, because the new
                ' upper bound is the old length.
                ReDim Preserve typStockOrderLine(typStockOrderLine.Length)
                typStockOrderLine(typStockOrderLine.Length - 1) = typStockOrder.StockOrderLines(lLineCount)

                With typStockOrderLine(typStockOrderLine.Length - 1)
                    ' The ID is reset and the received quantities are cleared just below, so the
                    ' kept line starts as a new unreceived line on the back order.
                    .ID = 0
                    ' The confirmed quantity keeps only what was confirmed but not yet received,
                    ' floored at zero. For example, confirmed 10 and received 6 gives 4, while
                    ' received 12 gives 0.
                    .QtyConfirmed = .QtyConfirmed - .QtyReceived
                    If .QtyConfirmed < 0 Then .QtyConfirmed = 0
                    .QtyReceived = 0
                    .SOHQtyReceived = 0
                    ' The stock-on-hand quantity is recomputed from the back-order quantity in the
                    ' line's own product unit of measure.
                    .SOHQtyOrdered = clsUnitOfMeasure.GetStockOnHandUOMQty(.ProductUOMID, CDec(._QtyBackOrder), typConnection)
                    .QtyOrdered = ._QtyBackOrder
                    .OriginalDate = typStockOrder.DateWanted
                    ' Totals are rebuilt for the new quantity. For example, 4 units at 2.50 cost
                    ' 10.00, and a 10 percent tax gives 1.00 before RoundNumber with -1 is
                    ' applied, so the line total is 11.00.
                    .LineExtendedCost = .QtyOrdered * .UnitCost
                    .Tax = gcmlFunction.RoundNumber(.LineExtendedCost * (._TaxPercentage / 100), -1)
                    .LineTotal = .LineExtendedCost + .Tax

                    ' Batch details describe what was received on the original order, so the back
                    ' order line starts without any.
                    .BatchDetailLines.Clear()
                End With
            Next lLineCount

            ' Replaces the order's lines with only the kept ones. An order with nothing
            ' outstanding ends up with an empty line array.
            typStockOrder.StockOrderLines = typStockOrderLine

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds an unsaved stock order from a customer order. Members are copied across first. Then
    ''' dates, statuses, the principal side (from the customer order's destination) and the receiver
    ''' side (from its warehouse) are set, and each customer line and extra charge is mapped into a
    ''' new stock order line or charge. The result always requires pickup and is flagged as created
    ''' from a customer order. Any exception is reported and Nothing is returned.
    ''' </summary>
    Public Shared Function CreateFromCustomerOrder(ByVal typCustomerOrder As cls_CustomerOrder, ByVal typConnection As clsConnectionVars) As cls_StockOrder

        Dim typStockOrder As cls_StockOrder

        Try
            typStockOrder = New cls_StockOrder
            Dim objProduct As New clsProduct

            ' CopyObjectMembers copies members across first. The explicit assignments below then
            ' take precedence over anything it copied.
            typStockOrder = DirectCast(clsCommonFunctions.CopyObjectMembers(typCustomerOrder, typStockOrder), cls_StockOrder)

            With typStockOrder
                .BackOrderNo = "00"
                .CreatedFromCustomerOrder = DBConnector.YesNoType.Yes
                .DateEntered = Now
                ' DateWanted, ETADate and DateEntered all start as the current moment. DateWanted
                ' later becomes the consignment's delivery date.
                .DateWanted = Now
                .ETADate = Now
                .FinancialStatusID = clsParamVar.GetID(typConnection, "STOCK_ORDER_FIN_STATUS", eStockOrderFinStatus.Entered)

                .ImportedFlag = typCustomerOrder.IsImported
                ' The customer order's destination fills the principal side, with PrincipalManFlag
                ' set to Yes.
                .PrincipalAddress = typCustomerOrder.DestinationAddress
                .PrincipalAddressID = typCustomerOrder.DestinationAddressID
                .PrincipalContact = typCustomerOrder.DestinationContactName
                .PrincipalManFlag = DBConnector.YesNoType.Yes
                .PrincipalName = typCustomerOrder.DestinationName
                .PrincipalTelephone = typCustomerOrder.DestinationTelephoneNo

                .ReceiptNotes = typCustomerOrder.Notes

                ' Receiver details come from the customer order's warehouse and that warehouse's
                ' address. Only the first telephone number is used, and none is set when the
                ' warehouse has none.
                Dim typWarehouse As cls_WMS_Warehouse = clsWarehouse.GetWarehouse(typConnection, typCustomerOrder.WarehouseID, True)
                Dim typWarehouseAddress As New cls_Address
                clsAddress.GetAddress(typConnection, typWarehouse.AddressID, typWarehouseAddress)
                .ReceiverAddress = typWarehouseAddress
                .ReceiverAddressID = typWarehouseAddress.ID
                .ReceiverContact = typWarehouse.ContactPerson
                .ReceiverManFlag = DBConnector.YesNoType.No
                .ReceiverName = typWarehouse.Description
                If typWarehouse.TelephoneNos.Count > 0 Then .ReceiverTelephone = typWarehouse.TelephoneNos(0).TelephoneNo

                .RequiresPickup = DBConnector.YesNoType.Yes
                ' Status is Entered while RequiresPickup is Yes, so saving this order through
                ' InsertStockOrder goes on to create a pickup consignment.
                .StatusID = clsParamVar.GetID(typConnection, "STOCK_ORDER_STATUS", StockOrderStatus.Entered)

            End With

            ' The line array is rebuilt from scratch, so no lines copied by CopyObjectMembers
            ' remain.
            typStockOrder.StockOrderLines = New cls_StockOrderLine() {}

            For Each typCustomerOrderLine As cls_CustomerOrderLine In typCustomerOrder.CustomerOrderLines

                Dim typStockOrderLine As New cls_StockOrderLine

                typStockOrderLine.CustomerLineRef = typCustomerOrderLine.CustomerLineRef
                typStockOrderLine.LineNumber = typCustomerOrderLine.LineNumber
                typStockOrderLine.Notes = typCustomerOrderLine.Comment
                typStockOrderLine.ProductDesc = typCustomerOrderLine._ProductDesc
                typStockOrderLine.ProductID = typCustomerOrderLine.ProductID
                typStockOrderLine.ProductUOMID = typCustomerOrderLine.ProductUOMID
                typStockOrderLine.QtyOrdered = typCustomerOrderLine.QtyOrdered
                typStockOrderLine.CustomerOrderedQty = typCustomerOrderLine.CustomerOrderedQty
                typStockOrderLine._ProductCode = typCustomerOrderLine._ProductCode
                ' The same client-preference service is read again for every line, so all lines
                ' share one service ID.
                typStockOrderLine.ServiceID = clsClientPreferences.GetClientPrefDefaultID(CP_DEFAULT_SERVICE, typConnection)

                ' A line without a product code has its code and description filled by GetDetails
                ' looking up the product ID.
                If typStockOrderLine._ProductCode = "" Then _
                objProduct.GetDetails(typStockOrderLine.ProductID, typStockOrderLine._ProductCode, typStockOrderLine.ProductDesc, "", "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)

                ' Grows the array by one each pass. Count on an array equals its Length here.
                ReDim Preserve typStockOrder.StockOrderLines(typStockOrder.StockOrderLines.Count)
                typStockOrder.StockOrderLines(typStockOrder.StockOrderLines.Count - 1) = typStockOrderLine
            Next

            typStockOrder.StockOrderExtraCharges = New cls_StockOrderExtraCharges() {}

            ' A missing extra-charge array on the customer order is replaced with an empty one so
            ' the loop can run. This changes the customer order that was passed in.
            If typCustomerOrder.CustomerOrderExtraCharges Is Nothing Then typCustomerOrder.CustomerOrderExtraCharges = New cls_CustomerOrderExtraCharges() {}

            For Each typCustomerOrderExtraCharge As cls_CustomerOrderExtraCharges In typCustomerOrder.CustomerOrderExtraCharges

                Dim typStockOrderExtraCharge As New cls_StockOrderExtraCharges()

                typStockOrderExtraCharge.AutoPopulated = typCustomerOrderExtraCharge.AutoPopulated
                typStockOrderExtraCharge.AutoPopulatedByContext = typCustomerOrderExtraCharge.AutoPopulatedByContext
                typStockOrderExtraCharge.AutoPopulatedLinkID = typCustomerOrderExtraCharge.AutoPopulatedLinkID
                typStockOrderExtraCharge.ChargeID = typCustomerOrderExtraCharge.ChargeID
                typStockOrderExtraCharge.ChargePriority = typCustomerOrderExtraCharge.ChargePriority
                typStockOrderExtraCharge.ChargeQuantity = typCustomerOrderExtraCharge.ChargeQuantity
                typStockOrderExtraCharge.ChargeRate = typCustomerOrderExtraCharge.ChargeRate
                typStockOrderExtraCharge.ChargeTaxID = typCustomerOrderExtraCharge.ChargeTaxID
                typStockOrderExtraCharge.ChargeTotal = typCustomerOrderExtraCharge.ChargeTotal
                typStockOrderExtraCharge.ChargeUOMID = typCustomerOrderExtraCharge.ChargeUOMID
                typStockOrderExtraCharge.Comment = typCustomerOrderExtraCharge.Comment
                typStockOrderExtraCharge.ManualOverride = typCustomerOrderExtraCharge.ManualOverride
                typStockOrderExtraCharge.ProductGroupID = typCustomerOrderExtraCharge.ProductGroupID
                ' StockOrderID is taken from the new order, which has not been saved yet.
                typStockOrderExtraCharge.StockOrderID = typStockOrder.ID

                ReDim Preserve typStockOrder.StockOrderExtraCharges(typStockOrder.StockOrderExtraCharges.Count)
                typStockOrder.StockOrderExtraCharges(typStockOrder.StockOrderExtraCharges.Count - 1) = typStockOrderExtraCharge
            Next

            Return typStockOrder
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Creates or refreshes the pickup consignment for an order and links it back by rewriting the
    ''' order header with the new ConsignmentID. It returns True without work for PendingPickup or
    ''' PickupCancelled orders and for linked consignments already statemented, invoiced or
    ''' cancelled. It returns False with a message when the principal address has no pickup area or
    ''' the warehouse depot has no depot area. The header, areas, charge zone, transport mode,
    ''' depots, charge type, lines and transport charge are filled in that order before the save.
    ''' </summary>
    Private Shared Function CreateConsignment(ByVal typStockOrder As cls_StockOrder, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bResults As Boolean


        Try
            Dim typConsignment As New cls_TMS_Consignment
            Dim typWarehouse As cls_WMS_Warehouse
            Dim typPickupDeliveryArea As cls_PickupDeliveryArea
            Dim lSenderAreaID As Int64
            Dim typPrincipal As cls_WMS_Principal
            Dim typPostCodeToDeliveryArea As cls_PostCodeToDeliveryArea
            Dim typDefaultValues_Consignment As clsDefaultValueVar = Nothing
            Dim typDefaultValues_StockDirectReceipt As clsDefaultValueVar = Nothing

            Dim sSQLstring As String = ""
            Dim lFreightTypeID As Int64
            Dim lTransportModeID As Int64

            ' This status guard repeats the one at both call sites, so the method can also be
            ' called on its own.
            If typStockOrder.StatusID = clsParamVar.GetID(typConnection, "STOCK_ORDER_STATUS", StockOrderStatus.PendingPickup) _
                Or typStockOrder.StatusID = clsParamVar.GetID(typConnection, "STOCK_ORDER_STATUS", StockOrderStatus.PickupCancelled) Then Return True

            If typDefaultValues_Consignment Is Nothing Then _
                typDefaultValues_Consignment = New clsDefaultValueVar(typConnection, "CONSIGNMENT")

            If typDefaultValues_StockDirectReceipt Is Nothing Then _
                typDefaultValues_StockDirectReceipt = New clsDefaultValueVar(typConnection, "STOCK_DIRECT_RECEIPT")

            ' Common numbering needs both the STOCK_DIRECT_RECEIPT default and the CONSIGNMENT
            ' default to be Yes.
            Dim bCommonNumber As Boolean = CBool(typDefaultValues_StockDirectReceipt.GetValue_DefaultValue(stdSTOCKORD_USE_COMMON_NUMBER) = clsYesNoVar.Yes(typConnection))

            If bCommonNumber Then _
                bCommonNumber = CBool(typDefaultValues_Consignment.GetValue_DefaultValue(stdCONS_USE_COMMON_NUMBER) = clsYesNoVar.Yes(typConnection))

            typWarehouse = clsWarehouse.GetWarehouse(typConnection, typStockOrder.WarehouseID, True)
            clsAddress.GetAddress(typConnection, typWarehouse.AddressID, typWarehouse.Address)
            ' The receiver area is the depot area of the warehouse's depot, marked by DepotFlag
            ' Yes.
            typPickupDeliveryArea = clsPickupDeliveryArea.GetPickupDeliveryArea("WHERE DepotID = " & typWarehouse.DepotID &
                                                                                " AND DepotFlag = " & DBConnector.YesNoType.Yes,
                                                                                typConnection)

            typPrincipal = clsPrincipal.GetPrincipal(typConnection, typStockOrder.PrincipalID, False)
            ' The sender area comes from the principal address's suburb and postcode for the
            ' order's debtor, so _DebtorID must already be set, which PopulateCustomer does.
            typPostCodeToDeliveryArea = clsPostcodeToDeliveryArea.GetPostCodeToDeliveryArea_Customer(typStockOrder.PrincipalAddress.Suburb, typStockOrder.PrincipalAddress.Postcode, typStockOrder._DebtorID, typConnection)

            lSenderAreaID = typPostCodeToDeliveryArea.PickupDeliveryAreaID
            ' Area ID 0 means no match. The message shows the suburb and postcode so the user can
            ' set up the area.
            If lSenderAreaID = 0 Then
                typConnection.chlHandler.MLMsg_Handler("clsStockOrder_1", MsgBoxStyle.Exclamation, {typStockOrder.PrincipalAddress.Suburb, typStockOrder.PrincipalAddress.Postcode})
                Return False
            End If

            ' A warehouse depot without a depot area cannot receive the consignment, and the
            ' message names the warehouse code.
            If typPickupDeliveryArea.ID = 0 Then
                typConnection.chlHandler.MLMsg_Handler("clsStockOrder_2", MsgBoxStyle.Exclamation, {typWarehouse.Code})
                Return False
            End If

            ' Only a saved order with a linked consignment reloads it, together with its extra
            ' charges. Otherwise the empty consignment created above is filled.
            If (typStockOrder.ID > 0) And (typStockOrder.ConsignmentID > 0) Then
                typConsignment = clsConsignment.GetConsignment(typStockOrder.ConsignmentID, typConnection, False)
                clsConsignmentExtraCharge.GetConsignmentExtraCharges(typConsignment, typConnection)

                ' GetEnum maps the stored financial status ID back to its enum value for the
                ' check.
                Select Case clsParamVar.GetEnum(typConnection, "CONSIGN_FIN_STATUS", typConsignment.FinancialStatusID)
                    Case eConsignFinStatus.Statemented, eConsignFinStatus.Invoiced, eConsignFinStatus.Cancelled
                        'Don't update a consignment that has been statemented, invoiced or cancelled.
                        Return True
                End Select
            End If

            With typConsignment
                ' With common numbering, a new consignment takes OrderNo-BackOrderNo as its number
                ' (order 12345, back order 01 gives 12345-01), and the order's Reference becomes
                ' the consignment reference. Otherwise that composite goes into the reference.
                If bCommonNumber Then
                    ' The number is set only for new consignments, so an existing consignment
                    ' keeps its number on refresh.
                    If .ID = 0 Then .Consignment_Number = typStockOrder.OrderNo & "-" & typStockOrder.BackOrderNo
                    .Consignment_Reference = typStockOrder.Reference
                    ._UseSuppliedConsignmentNo = True
                Else
                    .Consignment_Reference = typStockOrder.OrderNo & "-" & typStockOrder.BackOrderNo
                End If

                ' Only a new consignment gets today's consignment date. A refresh keeps the
                ' original date.
                If .ID = 0 Then .Consignment_Date = Today
                .Customer = typPrincipal.Customer
                .DebtorID = typPrincipal.CustomerID
                .CustomerReference = typStockOrder.CustomerReference
                .Job_Reference = typStockOrder.JobReference
                .ChargeTypeID = typStockOrder.ChargeTypeID

                .SenderID = typStockOrder.PrincipalSenderID
                .SenderAddressID = typStockOrder.PrincipalAddressID
                .SenderAddress = typStockOrder.PrincipalAddress
                ' With a sender ID the order's PrincipalManFlag is used. Without one the flag is
                ' set to 1.
                If typStockOrder.PrincipalSenderID > 0 Then
                    .SenderManAddress = typStockOrder.PrincipalManFlag
                Else
                    .SenderManAddress = 1
                End If

                .SenderName = typStockOrder.PrincipalName
                .SenderContactName = typStockOrder.PrincipalContact
                .SenderTelephoneNo = typStockOrder.PrincipalTelephone
                .SenderAreaID = lSenderAreaID

                ' Pickup date is chosen in order. A new consignment gets today unless the pickup
                ' date is optional, and then the order's PickupDate replaces it whenever
                ' USE_PICKUP_DATE is Yes, on new and existing consignments alike.
                If typDefaultValues_Consignment.GetValue_DefaultValue(stdPICKUP_DATE_OPTIONAL) <> clsYesNoVar.Yes(typConnection) AndAlso .ID = 0 Then _
                    .PickupDate = Today

                If typDefaultValues_StockDirectReceipt.GetValue_DefaultValue(stdUSE_PICKUP_DATE) = clsYesNoVar.Yes(typConnection) Then _
                    .PickupDate = typStockOrder.PickupDate

                ' The receiver is described only by its address and contact details, with
                ' ReceiverID fixed at 0.
                .ReceiverID = 0
                .ReceiverAddressID = typStockOrder.ReceiverAddressID
                .ReceiverManAddress = typStockOrder.ReceiverManFlag
                .ReceiverAddress = typStockOrder.ReceiverAddress

                .ReceiverName = typStockOrder.ReceiverName
                .ReceiverContactName = typStockOrder.ReceiverContact
                .ReceiverTelephoneNo = typStockOrder.ReceiverTelephone
                .ReceiverAreaID = typPickupDeliveryArea.ID

                .DeliveryDate = typStockOrder.DateWanted

                ' Entry statuses are set only on creation, so a refresh keeps the consignment's
                ' current statuses.
                If .ID = 0 Then
                    .PhysicalStatusID = Val(clsConsignmentStatusVar.GetValue(eConsignOperStatus.Entered, ManageParameters.ReturnTypes.ID, typConnection))
                    .FinancialStatusID = Val(clsConsignmentFinancialStatusVar.GetValue(eConsignFinStatus.Entered, ManageParameters.ReturnTypes.ID, typConnection))
                End If

                .Instructions = typStockOrder.Instructions
                .ChargeZoneID = typStockOrder.ChargeZoneID

                ' Entry details are set only on creation, while LastUpdated, LastUserID and User
                ' are refreshed on every call.
                If .ID = 0 Then .EnteredByID = typConnection.chlHandler.UserID
                If .ID = 0 Then .DateEntered = Now
                .LastUpdated = Now
                .LastUserID = typConnection.chlHandler.UserID
                .User = typConnection.chlHandler.UserName
                If .ID = 0 Then
                    .AutoPickup = 0
                    .AutoDelivery = 1
                End If

                .StockOrderID = typStockOrder.ID

                If .ID = 0 Then ._PhysicalStatusValue = eConsignOperStatus.Entered

                ' The freight type default is parsed with Val, so a blank or non-numeric setting
                ' becomes 0. The lines copy this value later.
                lFreightTypeID = CLng(Val(typDefaultValues_Consignment.GetValue("FREIGHT_TYPE", clsDefaultValueVar.EnumReturnValue.DefaultValue)))
                .FreightTypeID = lFreightTypeID
            End With

            ' These helpers run after the header fields above are set. SetTransportMode receives
            ' the transport mode default, parsed the same way as the freight type.
            clsConsignment.PopulateSenderArea(typConsignment, typConnection)
            clsConsignment.PopulateReceiverArea(typConsignment, typConnection)
            clsConsignment.SetChargeZone(typConsignment, typConnection)

            lTransportModeID = CLng(Val(typDefaultValues_Consignment.GetValue("TRANSPORT_MODE", clsDefaultValueVar.EnumReturnValue.DefaultValue)))
            clsConsignment.SetTransportMode(typConsignment, lTransportModeID, typConnection)

            clsConsignment.PopulateAreaDepots(typConsignment, typConnection)
            clsConsignment.PopulateChargeType(typConsignment, typConnection)

            ' Builds the consignment lines and item lines from the order lines, reusing existing
            ' rows by position and marking extra ones as deleted.
            PopulateConsignmentLines(typConsignment, typStockOrder, typConnection, typDefaultValues_StockDirectReceipt)

            clsConsignment.AddTransportExtraCharge(typConsignment, typConnection)

            ' An ID above zero means the consignment was loaded above, so it is updated. Otherwise
            ' it is inserted and receives its ID.
            If typConsignment.ID > 0 Then
                bResults = clsConsignment.UpdateConsignment(typConsignment, typConnection)
            Else
                bResults = clsConsignment.InsertConsignment(typConsignment, typConnection)
            End If

            If bResults Then

                sSQLstring = ""
                ' The consignment ID is stored by rewriting the whole order header with
                ' GetSQL_Update_StockOrder, inside the same transaction.
                typStockOrder.ConsignmentID = typConsignment.ID
                sSQLstring = GetSQL_Update_StockOrder(typStockOrder, typConnection)
                bResults = typConnection.dbcConnector.ExecTransaction(sSQLstring)

                ' The saved consignment is kept on the order object for whoever called the save.
                typStockOrder._NewConsignment = typConsignment

            End If

            Return bResults

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Maps each non-deleted order line onto a consignment line. Existing lines are reused by
    ''' position, new ones are appended, and leftover lines and their items are marked as deleted.
    ''' Quantities may be converted to the shipping unit of measure and rounded, weight and cubic
    ''' scale with the item count, and dangerous-goods fields come from the product. When the
    ''' consignment already had item rows, one item line is built per item, with weight, cubic and
    ''' pallet spaces split evenly and the remainder put on the last item.
    ''' </summary>
    Private Shared Function PopulateConsignmentLines(ByVal typConsignment As cls_TMS_Consignment, ByVal typStockOrder As cls_StockOrder, ByVal typConnection As clsConnectionVars, ByVal typStockOrderDefs As clsDefaultValueVar) As Boolean
        Try
            Dim lStockOrderLineCount As Integer
            Dim lConsignmentLineIndex As Integer
            Dim typConsignmentLine As cls_TMS_ConsignmentLine
            Dim typCNItemLine As cls_TMS_CNItemLine
            Dim typProdAltUOM As cls_ProdAltUOM
            Dim typProdAltUOMPallet As cls_ProdAltUOM = Nothing
            Dim dvCN As DataView
            Dim lItemCounter As Int32
            Dim lConsignmentLineCount As Int32
            Dim bPopulatePalletSpaces As Boolean
            Dim lPalletUOMTypeID As Int64
            Dim lPalletUOMID As Int64
            Dim dNewItemQty As Decimal
            Dim lItemCounter2 As Int32
            Dim lStockOrderItemCount As Int32 = 0
            Dim dblTotalWeight As Decimal
            Dim dblTotalCubic As Decimal
            Dim typProduct As cls_Product
            Dim dNewPalletQty As Decimal
            Dim bUseShippingUOM As Boolean = False
            Dim bRoundItems As Boolean = False
            Dim bMandatoryRounding As Boolean = False
            Dim lUOMTypeID As Int64
            Dim lDGFreightTypeID As Int64

            ' The shipping unit is used when the default is Yes. If that value is also hidden,
            ' item-type quantities are rounded up, and if it is also mandatory, the rounded count
            ' also becomes the pallet value.
            If typStockOrderDefs.GetValue_DefaultValue(stdSTOCK_USE_SHIPPING_UOM) = clsYesNoVar.Yes(typConnection) Then
                bUseShippingUOM = True

                If typStockOrderDefs.GetValue_HideValue(stdSTOCK_USE_SHIPPING_UOM) Then
                    bRoundItems = True
                    lUOMTypeID = clsParamVar.GetID(typConnection, "UOM_TYPE", 1)  'UOM_Type 1 (Item UOM Type)

                    If typStockOrderDefs.GetValue_MandatoryValue(stdSTOCK_USE_SHIPPING_UOM) Then _
                        bMandatoryRounding = True
                End If
            End If

            ' The consignment's existing lines are loaded by its ID and reused in order.
            typConsignment.ConsignmentLines = clsConsignmentLine.GetConsignmentLines(typConsignment.ID, typConnection)

            dvCN = clsCNItemLine.GetConsignmentItems(typConsignment.ID, typConnection)
            ' True only when the consignment already has item rows. When it is False, no item
            ' lines are built or deleted below.
            Dim blnInserting As Boolean = (dvCN.Count > 0)

            If typStockOrderDefs.GetValue_DefaultValue(stdSO_POPULATE_PALLET_SPACES) = clsYesNoVar.Yes(typConnection) Then
                bPopulatePalletSpaces = True
                lPalletUOMTypeID = clsParamVar.GetID(typConnection, "UOM_TYPE", 10)  'UOM_Type 10 (Pallet Space UOM Type)
                lPalletUOMID = clsParamVar.GetID(typConnection, "UNIT_OF_MEASURE", lPalletUOMTypeID)
            End If

            For lStockOrderLineCount = 0 To typStockOrder.StockOrderLines.Length - 1
                ' Deleted order lines are skipped without using a consignment line slot, so the
                ' lines after them move up one position.
                If typStockOrder.StockOrderLines(lStockOrderLineCount)._IsDeleted Then Continue For

                ' Once every existing line is in use, one new line is appended for this order
                ' line.
                If typConsignment.ConsignmentLines.Length = lConsignmentLineCount Then
                    ReDim Preserve typConsignment.ConsignmentLines(typConsignment.ConsignmentLines.Length)
                    typConsignment.ConsignmentLines(lConsignmentLineCount) = New cls_TMS_ConsignmentLine
                End If

                typConsignmentLine = typConsignment.ConsignmentLines(lConsignmentLineCount)

                With typStockOrder.StockOrderLines(lStockOrderLineCount)
                    ' Starts from the ordered quantity in the line's own unit.
                    dNewItemQty = .QtyOrdered
                    If bUseShippingUOM Then
                        typProdAltUOM = clsProdAltUOM.GetProdAltUOM_Shipping(typStockOrder.PrincipalID, .ProductID, typConnection)
                        ' Falls back to the line's own unit when the principal has no shipping
                        ' unit for the product.
                        If (typProdAltUOM Is Nothing) OrElse (typProdAltUOM.ID = 0) Then typProdAltUOM = clsProdAltUOM.GetProdAltUOM(.ProductUOMID, typConnection)

                        ' Expresses the ordered quantity in shipping units. If the conversion
                        ' gives 2.5, the next step decides between rounding and falling back.
                        Dim dblNewQtyAsFractionOfShippingUOM As Decimal = clsUnitOfMeasure.GetUnitOfMeasureQty(.ProductUOMID, typProdAltUOM.ID, dNewItemQty, typConnection)
                        Dim vtyUOM As ManageParameters.cls_Param = clsParamVar.GetClass(typConnection, "UNIT_OF_MEASURE", typProdAltUOM.UOMID)

                        ' Rounding applies only to item-type units, so 2.5 becomes 3. Otherwise a
                        ' whole result such as 2 is used, and a fraction such as 2.5 keeps the
                        ' original quantity and switches back to the line's own unit.
                        If bRoundItems And vtyUOM.NumField1 = lUOMTypeID Then
                            dNewItemQty = Math.Ceiling(dblNewQtyAsFractionOfShippingUOM)
                            ' This pallet value is replaced just below when pallet spaces are
                            ' being populated.
                            If bMandatoryRounding Then dNewPalletQty = dNewItemQty
                        Else
                            If (dblNewQtyAsFractionOfShippingUOM Mod 1) = 0 Then
                                dNewItemQty = dblNewQtyAsFractionOfShippingUOM
                            Else
                                'Cant split fractional quantities so we will just use the original stock on hand qty and use its UOM.
                                typProdAltUOM = clsProdAltUOM.GetProdAltUOM(.ProductUOMID, typConnection)
                            End If
                        End If
                    Else
                        typProdAltUOM = clsProdAltUOM.GetProdAltUOM(.ProductUOMID, typConnection)
                    End If

                    ' Pallet spaces are the stock-on-hand quantity divided by the pallet
                    ' conversion, rounded to 2 places. For example, 150 units at 100 per pallet
                    ' gives 1.5, and a zero conversion gives 0.
                    If bPopulatePalletSpaces And lPalletUOMID > 0 Then
                        typProdAltUOMPallet = clsProdAltUOM.GetProdAltUOM(typConnection, typStockOrder.PrincipalID, .ProductID, lPalletUOMID)
                        If typProdAltUOMPallet.ConversionQty > 0 Then
                            dNewPalletQty = gcmlFunction.RoundNumber(.SOHQtyOrdered / typProdAltUOMPallet.ConversionQty, 2)
                        Else
                            dNewPalletQty = 0
                        End If
                    End If

                    ' The product supplies the code, the long description and the dangerous-goods
                    ' fields used below.
                    typProduct = clsProduct.GetProduct(typConnection, .ProductID)
                End With

                With typStockOrder.StockOrderLines(lStockOrderLineCount)
                    ' Line numbers are 1-based positions among the kept lines, not the order's own
                    ' line numbers.
                    typConsignmentLine.LineNumber = lConsignmentLineCount + 1
                    typConsignmentLine.ProductID = .ProductID
                    typConsignmentLine.Reference = typProduct.Code
                    typConsignmentLine.Description = typProduct.LongDescription
                    typConsignmentLine.ProdAltUOMID = typProdAltUOM.ID
                    typConsignmentLine.Items = dNewItemQty
                    typConsignmentLine.PalletSpaces = dNewPalletQty
                    typConsignmentLine.CommodityID = typProdAltUOM.CommodityID
                    ' Weight and cubic scale with the final item count, rounded to 6 places. For
                    ' example, 3 units at 4.2 each weigh 12.6. Dimensions are the unit's values
                    ' multiplied by 100.
                    typConsignmentLine.Weight = gcmlFunction.RoundNumber(typProdAltUOM.Weight * dNewItemQty, 6)
                    typConsignmentLine.Length = CDec(typProdAltUOM.Length * 100)
                    typConsignmentLine.Width = CDec(typProdAltUOM.Width * 100)
                    typConsignmentLine.Height = CDec(typProdAltUOM.Height * 100)
                    typConsignmentLine.Cubic = gcmlFunction.RoundNumber(typProdAltUOM.Volume * dNewItemQty, 6)
                    typConsignmentLine.FreightTypeID = typConsignment.FreightTypeID
                    ' UnitQty keeps the stock-on-hand quantity, whatever unit the items are
                    ' counted in.
                    typConsignmentLine.UnitQty = CDec(.SOHQtyOrdered)
                    typConsignmentLine.StockOrderLineID = .ID

                    ' Products with a DG class get a DG unit, quantity, pack count and freight
                    ' flag, and their freight type comes from lDGFreightTypeID instead of the
                    ' consignment's.
                    If typProduct.DGClassID > 0 Then
                        typConsignmentLine.DG_UOMID = typProdAltUOM.UOMID
                        typConsignmentLine.DGQty = dNewItemQty
                        ' CInt rounds the item quantity to a whole pack count, using banker's
                        ' rounding on .5.
                        typConsignmentLine.DGNumberOfPacks = CInt(dNewItemQty)
                        typConsignmentLine.DGFreightFlag = DBConnector.YesNoType.Yes
                        typConsignmentLine.FreightTypeID = lDGFreightTypeID
                    Else
                        typConsignmentLine.DG_UOMID = 0
                        typConsignmentLine.DGQty = 0
                        typConsignmentLine.DGNumberOfPacks = 0
                        typConsignmentLine.DGFreightFlag = DBConnector.YesNoType.No
                    End If

                    typConsignmentLine.DGClassID = typProduct.DGClassID
                    typConsignmentLine.DGSubClassID = typProduct.DGSubClassID
                    typConsignmentLine.DGUNIDNumber = typProduct.DGUNIDNumber
                    typConsignmentLine.DGShippingDesc = typProduct.DGShippingDesc
                    typConsignmentLine.DGPackGroupID = typProduct.DGPackGroupID

                    ' Filters the consignment's item rows down to those belonging to this line.
                    dvCN.RowFilter = "ConsignmentLineID = " & typConsignmentLine.ID

                    ' Running totals are reset for each line. dNewPalletQty is reused as the
                    ' running pallet total, after the line's pallet value was stored on the line
                    ' above.
                    dblTotalWeight = 0
                    dblTotalCubic = 0
                    dNewPalletQty = 0

                    If blnInserting Then
                        ' One item line is built per item. The Decimal bound is converted to the
                        ' Integer counter's type, so a fractional quantity is rounded.
                        For lItemCounter = 0 To dNewItemQty - 1
                            ' Item numbers run across the whole consignment rather than restarting
                            ' for each line.
                            lStockOrderItemCount = lStockOrderItemCount + 1

                            ' Existing item rows are reused by position, and new ones are created
                            ' beyond them.
                            If dvCN.Count <= lItemCounter Then
                                typCNItemLine = New cls_TMS_CNItemLine
                            Else
                                typCNItemLine = clsCNItemLine.Populate_TMS_CNItemLine(dvCN, typConnection, lItemCounter)
                            End If

                            typCNItemLine.ItemNo = lStockOrderItemCount
                            typCNItemLine.Items = 1

                            typCNItemLine.StockOrderLineID = .ID

                            ' Every item except the last gets an even share, rounded to 6 places
                            ' (pallets to 2), and the last takes the remainder so the totals match
                            ' exactly. For example, weight 10 over 3 items gives 3.333333,
                            ' 3.333333 and 3.333334.
                            If lItemCounter < dNewItemQty - 1 Then
                                typCNItemLine.Weight = gcmlFunction.RoundNumber(typConsignmentLine.Weight / dNewItemQty, 6)
                                typCNItemLine.DGWeightValue = 0
                                typCNItemLine.Cubic = gcmlFunction.RoundNumber(typConsignmentLine.Cubic / dNewItemQty, 6)
                                typCNItemLine.PalletSpaces = CDbl(gcmlFunction.RoundNumber(typConsignmentLine.PalletSpaces / dNewItemQty, 2))

                                dblTotalWeight += typCNItemLine.Weight
                                dblTotalCubic += typCNItemLine.Cubic
                                dNewPalletQty += typCNItemLine.PalletSpaces
                            Else
                                typCNItemLine.Weight = typConsignmentLine.Weight - dblTotalWeight
                                typCNItemLine.Cubic = typConsignmentLine.Cubic - dblTotalCubic
                                typCNItemLine.PalletSpaces = typConsignmentLine.PalletSpaces - dNewPalletQty
                                'DG: item weight is not used for DG receipts
                                typCNItemLine.DGWeightValue = 0
                            End If
                            ' The barcode is regenerated from the consignment and the running item
                            ' number every time the lines are rebuilt.
                            typCNItemLine.Barcode = clsConsignmentLabel.GetItemBarcodeUsingMergeFormat(typConsignment, lStockOrderItemCount, typCNItemLine.CustomerOrderLineID, typConnection)

                            ' A new item line takes its tracking location from the line's first
                            ' item if there is one. Otherwise it takes the delivery depot when the
                            ' order's status matches the ID for value 2, and the pickup depot in
                            ' every other case.
                            If typCNItemLine.ID = 0 Then
                                If typConsignmentLine.CNItemLines.Count > 0 Then
                                    typCNItemLine._TrackingLocationID = typConsignmentLine.CNItemLines(0)._TrackingLocationID
                                    typCNItemLine._TrackingLocationTypeID = typConsignmentLine.CNItemLines(0)._TrackingLocationTypeID
                                ElseIf typStockOrder.StatusID = clsParamVar.GetID(typConnection, "STOCK_ORDER_STATUS", 2) Then
                                    typCNItemLine._TrackingLocationID = typConsignment.DeliveryDepotID
                                    typCNItemLine._TrackingLocationTypeID = clsParamVar.GetID(typConnection, "TRACKING_LOCATION", e_LocationReferenceType.Destination)
                                Else
                                    typCNItemLine._TrackingLocationID = typConsignment.PickupDepotID
                                    typCNItemLine._TrackingLocationTypeID = clsParamVar.GetID(typConnection, "TRACKING_LOCATION", e_LocationReferenceType.Warehouse_Depot)
                                End If
                            End If

                            typConsignmentLine.CNItemLines.Add(typCNItemLine)

                        Next

                        ' Item rows beyond the new count are queued for deletion and are still
                        ' added to CNItemLines. With 5 existing rows and 3 items, lItemCounter
                        ' ends at 3, so rows 3 and 4 are queued.
                        If dvCN.Count >= lItemCounter Then
                            For lItemCounter2 = lItemCounter To dvCN.Count - 1
                                typCNItemLine = clsCNItemLine.Populate_TMS_CNItemLine(dvCN, typConnection, lItemCounter2)
                                typConsignment.DeletedItemLines.Add(typCNItemLine.ID)
                                typConsignmentLine.CNItemLines.Add(typCNItemLine)
                            Next
                        End If
                    End If

                    ' The count advances only for lines actually written, and it later marks where
                    ' the leftover lines begin.
                    lConsignmentLineCount += 1
                End With
            Next

            ' Existing consignment lines beyond those used are deleted together with all their
            ' item rows. For example, 4 existing lines and 3 kept order lines mark only the fourth
            ' line.
            If typConsignment.ConsignmentLines.Length >= lConsignmentLineCount Then
                For lConsignmentLineIndex = lConsignmentLineCount To typConsignment.ConsignmentLines.Length - 1
                    ReDim Preserve typConsignment.DeletedLines(typConsignment.DeletedLines.Length)
                    typConsignment.DeletedLines(typConsignment.DeletedLines.Length - 1) = typConsignment.ConsignmentLines(lConsignmentLineIndex).ID

                    dvCN.RowFilter = "ConsignmentLineID = " & typConsignment.ConsignmentLines(lConsignmentLineIndex).ID

                    For lItemCounter = 0 To dvCN.Count - 1
                        typConsignment.DeletedItemLines.Add(CLng(dvCN.Item(lItemCounter)("ID")))
                    Next
                Next
            End If

            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
            Return False
        End Try
    End Function


#End Region

#Region "SQL"

    ''' <summary>
    ''' Builds the INSERT for the order header. OrderNo goes in as an empty string because
    ''' InsertStockOrder sets it once the row exists, and LastUpdated and DateEntered come from the
    ''' server's GETDATE(). Text goes through Str2SQL and dates through Date2SQL, while numbers and
    ''' YesNoType flags are concatenated directly, so enums appear as their numeric values. On an
    ''' exception the returned text is a LogCriticalError call instead of the insert.
    ''' </summary>
    Public Shared Function GetSQL_Insert_StockOrder(ByVal typStockOrder As cls_StockOrder, ByVal typConnection As clsConnectionVars) As String

        Dim sSQLstring As String = ""

        Try
            With typStockOrder
                sSQLstring = " INSERT INTO [StockOrder] "
                sSQLstring &= " ( "
                sSQLstring &= "  [OrderNo] "
                sSQLstring &= ", [BackOrderNo] "
                sSQLstring &= ", [PrincipalID] "
                sSQLstring &= ", [PrincipalManFlag] "
                sSQLstring &= ", [PrincipalSenderID] "
                sSQLstring &= ", [PrincipalName] "
                sSQLstring &= ", [PrincipalAddressID] "
                sSQLstring &= ", [PrincipalContact] "
                sSQLstring &= ", [PrincipalTelephone] "
                sSQLstring &= ", [PrincipalFax] "
                sSQLstring &= ", [SupplierID] "
                sSQLstring &= ", [SupplierManFlag] "
                sSQLstring &= ", [SupplierName] "
                sSQLstring &= ", [SupplierAddressID] "
                sSQLstring &= ", [SupplierContact] "
                sSQLstring &= ", [SupplierTelephone] "
                sSQLstring &= ", [SupplierFax] "
                sSQLstring &= ", [WarehouseID] "
                sSQLstring &= ", [ReceiverManFlag] "
                sSQLstring &= ", [ReceiverName] "
                sSQLstring &= ", [ReceiverAddressID] "
                sSQLstring &= ", [ReceiverContact] "
                sSQLstring &= ", [ReceiverTelephone] "
                sSQLstring &= ", [OrderDate] "
                sSQLstring &= ", [DateWanted] "
                sSQLstring &= ", [AllowEarlyFlag] "
                sSQLstring &= ", [AllowPartialFlag] "
                sSQLstring &= ", [ShipVia] "
                sSQLstring &= ", [CustomerOrderID] "
                sSQLstring &= ", [Reference] "
                sSQLstring &= ", [OrderTypeID] "
                sSQLstring &= ", [EnteredByID] "
                sSQLstring &= ", [PrintedFlag] "
                sSQLstring &= ", [CurrencyID] "
                sSQLstring &= ", [BuyExchangeRate] "
                sSQLstring &= ", [SellExchangeRate] "
                sSQLstring &= ", [StatusID] "
                sSQLstring &= ", [FinancialStatusID] "
                sSQLstring &= ", [ETADate] "
                sSQLstring &= ", [Instructions] "
                sSQLstring &= ", [OrderNotes] "
                sSQLstring &= ", [DeliveryDocketNo] "
                sSQLstring &= ", [ReceiptDate] "
                sSQLstring &= ", [ReceiptedByID] "
                sSQLstring &= ", [ReceiptNotes] "
                sSQLstring &= ", [SubTotal] "
                sSQLstring &= ", [TotalExtraCharges] "
                sSQLstring &= ", [Tax] "
                sSQLstring &= ", [TotalAmount] "
                sSQLstring &= ", [LastUpdated] "
                sSQLstring &= ", [LastUserID] "
                sSQLstring &= ", [DateEntered] "
                sSQLstring &= ", [ChargeZoneID] "
                sSQLstring &= ", [OverseasOrder] "
                sSQLstring &= ", [AssignedToID] "
                sSQLstring &= ", [ImportedFlag] "
                sSQLstring &= ", [SupplierInvoiceNo] "
                sSQLstring &= ", [JobReference] "
                sSQLstring &= ", [RequiresPickup] "
                sSQLstring &= ", [ConsignmentID] "
                sSQLstring &= ", [CustomerReference] "
                sSQLstring &= ", [ChargeTypeID] "
                sSQLstring &= ", [AllItemsScanned] "
                sSQLstring &= ", [CustomerDocRef] "
                sSQLstring &= ", [IsStockReturn] "
                sSQLstring &= ", [ReleaseForReceipt] "
                sSQLstring &= ", [CreatedFromCustomerOrder] "
                sSQLstring &= ", [ExternalOrderType] "
                sSQLstring &= ", [EDIResponsePrincipalWH] "
                sSQLstring &= ", [PickupDate] "
                sSQLstring &= ", [ExternalInvoiceStatus] "
                sSQLstring &= " ) "
                sSQLstring &= " VALUES "
                sSQLstring &= " ( "
                ' A placeholder order number, replaced by the @OrderNo update in InsertStockOrder.
                sSQLstring &= " '' "
                sSQLstring &= ", " & typConnection.dbcConnector.Str2SQL(.BackOrderNo)
                sSQLstring &= ", " & .PrincipalID
                sSQLstring &= ", " & .PrincipalManFlag
                sSQLstring &= ", " & .PrincipalSenderID
                sSQLstring &= ", " & typConnection.dbcConnector.Str2SQL(.PrincipalName)
                sSQLstring &= ", " & .PrincipalAddressID
                sSQLstring &= ", " & typConnection.dbcConnector.Str2SQL(.PrincipalContact)
                sSQLstring &= ", " & typConnection.dbcConnector.Str2SQL(.PrincipalTelephone)
                sSQLstring &= ", " & typConnection.dbcConnector.Str2SQL(.PrincipalFax)
                sSQLstring &= ", " & .SupplierID
                sSQLstring &= ", " & .SupplierManFlag
                sSQLstring &= ", " & typConnection.dbcConnector.Str2SQL(.SupplierName)
                sSQLstring &= ", " & .SupplierAddressID
                sSQLstring &= ", " & typConnection.dbcConnector.Str2SQL(.SupplierContact)
                sSQLstring &= ", " & typConnection.dbcConnector.Str2SQL(.SupplierTelephone)
                sSQLstring &= ", " & typConnection.dbcConnector.Str2SQL(.SupplierFax)
                sSQLstring &= ", " & .WarehouseID
                sSQLstring &= ", " & .ReceiverManFlag
                sSQLstring &= ", " & typConnection.dbcConnector.Str2SQL(.ReceiverName)
                sSQLstring &= ", " & .ReceiverAddressID
                sSQLstring &= ", " & typConnection.dbcConnector.Str2SQL(.ReceiverContact)
                sSQLstring &= ", " & typConnection.dbcConnector.Str2SQL(.ReceiverTelephone)
                sSQLstring &= ", " & typConnection.dbcConnector.Date2SQL(.OrderDate)
                sSQLstring &= ", " & typConnection.dbcConnector.Date2SQL(.DateWanted)
                sSQLstring &= ", " & .AllowEarlyFlag
                sSQLstring &= ", " & .AllowPartialFlag
                sSQLstring &= ", " & typConnection.dbcConnector.Str2SQL(.ShipVia)
                sSQLstring &= ", " & .CustomerOrderID
                sSQLstring &= ", " & typConnection.dbcConnector.Str2SQL(.Reference)
                sSQLstring &= ", " & .OrderTypeID
                sSQLstring &= ", " & .EnteredByID
                sSQLstring &= ", " & .PrintedFlag
                sSQLstring &= ", " & .CurrencyID
                sSQLstring &= ", " & .BuyExchangeRate
                sSQLstring &= ", " & .SellExchangeRate
                sSQLstring &= ", " & .StatusID
                sSQLstring &= ", " & .FinancialStatusID
                sSQLstring &= ", " & typConnection.dbcConnector.Date2SQL(.ETADate)
                sSQLstring &= ", " & typConnection.dbcConnector.Str2SQL(.Instructions)
                sSQLstring &= ", " & typConnection.dbcConnector.Str2SQL(.OrderNotes)
                sSQLstring &= ", " & typConnection.dbcConnector.Str2SQL(.DeliveryDocketNo)
                sSQLstring &= ", " & typConnection.dbcConnector.Date2SQL(.ReceiptDate)
                sSQLstring &= ", " & .ReceiptedByID
                sSQLstring &= ", " & typConnection.dbcConnector.Str2SQL(.ReceiptNotes)
                sSQLstring &= ", " & .SubTotal
                sSQLstring &= ", " & .TotalExtraCharges
                sSQLstring &= ", " & .Tax
                sSQLstring &= ", " & .TotalAmount
                ' The server clock supplies LastUpdated and DateEntered, so the object's own
                ' values for those fields are not written.
                sSQLstring &= ", " & "GETDATE() "
                sSQLstring &= ", " & .LastUserID
                sSQLstring &= ", " & "GETDATE() "
                sSQLstring &= ", " & .ChargeZoneID
                sSQLstring &= ", " & .OverseasOrder
                sSQLstring &= ", " & .AssignedToID
                sSQLstring &= ", " & .ImportedFlag
                sSQLstring &= ", " & typConnection.dbcConnector.Str2SQL(.SupplierInvoiceNo)
                sSQLstring &= ", " & typConnection.dbcConnector.Str2SQL(.JobReference)
                sSQLstring &= ", " & .RequiresPickup
                sSQLstring &= ", " & .ConsignmentID
                sSQLstring &= ", " & typConnection.dbcConnector.Str2SQL(.CustomerReference)
                sSQLstring &= ", " & .ChargeTypeID
                sSQLstring &= ", " & .AllItemsScanned
                sSQLstring &= ", " & typConnection.dbcConnector.Str2SQL(.CustomerDocRef)
                sSQLstring &= ", " & .IsStockReturn
                sSQLstring &= ", " & .ReleaseForReceipt
                sSQLstring &= ", " & .CreatedFromCustomerOrder
                sSQLstring &= ", " & typConnection.dbcConnector.Str2SQL(.ExternalOrderType)
                sSQLstring &= ", " & typConnection.dbcConnector.Str2SQL(.PrincipalWHCode)
                sSQLstring &= ", " & typConnection.dbcConnector.Date2SQL(.PickupDate)
                sSQLstring &= ", " & typConnection.dbcConnector.Str2SQL(.ExternalInvoiceStatus)
                sSQLstring &= " ) "
            End With

        Catch ex As Exception
            ' Callers run whatever text comes back, so after an error they execute this logging
            ' call instead of an insert.
            sSQLstring = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return sSQLstring

    End Function

    ''' <summary>
    ''' Builds an UPDATE of the editable header columns for the row with this ID. EnteredByID,
    ''' DateEntered, CreatedFromCustomerOrder, ExternalOrderType, PickupDate, PickupNotificationSent
    ''' and ExternalInvoiceStatus are not written and keep their stored values. LastUpdated comes
    ''' from GETDATE(). CreateConsignment also uses this statement to store the consignment link.
    ''' </summary>
    Public Shared Function GetSQL_Update_StockOrder(ByVal typStockOrder As cls_StockOrder, ByVal typConnection As clsConnectionVars) As String

        Dim sSQLstring As String = ""

        Try
            With typStockOrder
                sSQLstring = " UPDATE [StockOrder] "
                sSQLstring &= " SET "
                ' OrderNo is written back as held on the object, so an object whose number was
                ' never read back would overwrite the stored number.
                sSQLstring &= " [OrderNo] = " & typConnection.dbcConnector.Str2SQL(.OrderNo)
                sSQLstring &= ", [BackOrderNo] = " & typConnection.dbcConnector.Str2SQL(.BackOrderNo)
                sSQLstring &= ", [PrincipalID] = " & .PrincipalID
                sSQLstring &= ", [PrincipalManFlag] = " & .PrincipalManFlag
                sSQLstring &= ", [PrincipalSenderID] = " & .PrincipalSenderID
                sSQLstring &= ", [PrincipalName] = " & typConnection.dbcConnector.Str2SQL(.PrincipalName)
                sSQLstring &= ", [PrincipalAddressID] = " & .PrincipalAddressID
                sSQLstring &= ", [PrincipalContact] = " & typConnection.dbcConnector.Str2SQL(.PrincipalContact)
                sSQLstring &= ", [PrincipalTelephone] = " & typConnection.dbcConnector.Str2SQL(.PrincipalTelephone)
                sSQLstring &= ", [PrincipalFax] = " & typConnection.dbcConnector.Str2SQL(.PrincipalFax)
                sSQLstring &= ", [SupplierID] = " & .SupplierID
                sSQLstring &= ", [SupplierManFlag] = " & .SupplierManFlag
                sSQLstring &= ", [SupplierName] = " & typConnection.dbcConnector.Str2SQL(.SupplierName)
                sSQLstring &= ", [SupplierAddressID] = " & .SupplierAddressID
                sSQLstring &= ", [SupplierContact] = " & typConnection.dbcConnector.Str2SQL(.SupplierContact)
                sSQLstring &= ", [SupplierTelephone] = " & typConnection.dbcConnector.Str2SQL(.SupplierTelephone)
                sSQLstring &= ", [SupplierFax] = " & typConnection.dbcConnector.Str2SQL(.SupplierFax)
                sSQLstring &= ", [WarehouseID] = " & .WarehouseID
                sSQLstring &= ", [ReceiverManFlag] = " & .ReceiverManFlag
                sSQLstring &= ", [ReceiverName] = " & typConnection.dbcConnector.Str2SQL(.ReceiverName)
                sSQLstring &= ", [ReceiverAddressID] = " & .ReceiverAddressID
                sSQLstring &= ", [ReceiverContact] = " & typConnection.dbcConnector.Str2SQL(.ReceiverContact)
                sSQLstring &= ", [ReceiverTelephone] = " & typConnection.dbcConnector.Str2SQL(.ReceiverTelephone)
                sSQLstring &= ", [OrderDate] = " & typConnection.dbcConnector.Date2SQL(.OrderDate)
                sSQLstring &= ", [DateWanted] = " & typConnection.dbcConnector.Date2SQL(.DateWanted)
                sSQLstring &= ", [AllowEarlyFlag] = " & .AllowEarlyFlag
                sSQLstring &= ", [AllowPartialFlag] = " & .AllowPartialFlag
                sSQLstring &= ", [ShipVia] = " & typConnection.dbcConnector.Str2SQL(.ShipVia)
                sSQLstring &= ", [CustomerOrderID] = " & .CustomerOrderID
                sSQLstring &= ", [Reference] = " & typConnection.dbcConnector.Str2SQL(.Reference)
                sSQLstring &= ", [OrderTypeID] = " & .OrderTypeID
                sSQLstring &= ", [PrintedFlag] = " & .PrintedFlag
                sSQLstring &= ", [CurrencyID] = " & .CurrencyID
                sSQLstring &= ", [BuyExchangeRate] = " & .BuyExchangeRate
                sSQLstring &= ", [SellExchangeRate] = " & .SellExchangeRate
                sSQLstring &= ", [StatusID] = " & .StatusID
                sSQLstring &= ", [FinancialStatusID] = " & .FinancialStatusID
                sSQLstring &= ", [ETADate] = " & typConnection.dbcConnector.Date2SQL(.ETADate)
                sSQLstring &= ", [Instructions] = " & typConnection.dbcConnector.Str2SQL(.Instructions)
                sSQLstring &= ", [OrderNotes] = " & typConnection.dbcConnector.Str2SQL(.OrderNotes)
                sSQLstring &= ", [DeliveryDocketNo] = " & typConnection.dbcConnector.Str2SQL(.DeliveryDocketNo)
                sSQLstring &= ", [ReceiptDate] = " & typConnection.dbcConnector.Date2SQL(.ReceiptDate)
                sSQLstring &= ", [ReceiptedByID] = " & .ReceiptedByID
                sSQLstring &= ", [ReceiptNotes] = " & typConnection.dbcConnector.Str2SQL(.ReceiptNotes)
                sSQLstring &= ", [SubTotal] = " & .SubTotal
                sSQLstring &= ", [TotalExtraCharges] = " & .TotalExtraCharges
                sSQLstring &= ", [Tax] = " & .Tax
                sSQLstring &= ", [TotalAmount] = " & .TotalAmount
                sSQLstring &= ", [LastUpdated] = GETDATE() "
                sSQLstring &= ", [LastUserID] = " & .LastUserID
                sSQLstring &= ", [ChargeZoneID] = " & .ChargeZoneID
                sSQLstring &= ", [OverseasOrder] = " & .OverseasOrder
                sSQLstring &= ", [AssignedToID] = " & .AssignedToID
                sSQLstring &= ", [ImportedFlag] = " & .ImportedFlag
                sSQLstring &= ", [SupplierInvoiceNo] = " & typConnection.dbcConnector.Str2SQL(.SupplierInvoiceNo)
                sSQLstring &= ", [JobReference] = " & typConnection.dbcConnector.Str2SQL(.JobReference)
                sSQLstring &= ", [RequiresPickup] = " & .RequiresPickup
                sSQLstring &= ", [ConsignmentID] = " & .ConsignmentID
                sSQLstring &= ", [CustomerReference] = " & typConnection.dbcConnector.Str2SQL(.CustomerReference)
                sSQLstring &= ", [ChargeTypeID] = " & .ChargeTypeID
                sSQLstring &= ", [AllItemsScanned] = " & .AllItemsScanned
                sSQLstring &= ", [CustomerDocRef] = " & typConnection.dbcConnector.Str2SQL(.CustomerDocRef)
                sSQLstring &= ", [IsStockReturn] = " & .IsStockReturn
                sSQLstring &= ", [ReleaseForReceipt] = " & .ReleaseForReceipt
                sSQLstring &= ", [EDIResponsePrincipalWH] = " & typConnection.dbcConnector.Str2SQL(.PrincipalWHCode)
                sSQLstring &= " WHERE "
                sSQLstring &= " [ID] "
                sSQLstring &= " = "
                sSQLstring &= .ID
            End With

        Catch ex As Exception
            sSQLstring = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return sSQLstring

    End Function

    ''' <summary>
    ''' Returns the SELECT whose columns Populate_StockOrderList reads by name, so both must change
    ''' together. sCondition is appended after FROM [StockOrder] exactly as given, so it needs a
    ''' leading space and already formatted values.
    ''' </summary>
    Public Shared Function GetSQL_StockOrder(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim sSQLstring As String = ""

        Try

            sSQLstring = " SELECT "
            sSQLstring &= "  [ID] "
            sSQLstring &= ", [OrderNo] "
            sSQLstring &= ", [BackOrderNo] "
            sSQLstring &= ", [PrincipalID] "
            sSQLstring &= ", [PrincipalManFlag] "
            sSQLstring &= ", [PrincipalSenderID] "
            sSQLstring &= ", [PrincipalName] "
            sSQLstring &= ", [PrincipalAddressID] "
            sSQLstring &= ", [PrincipalContact] "
            sSQLstring &= ", [PrincipalTelephone] "
            sSQLstring &= ", [PrincipalFax] "
            sSQLstring &= ", [SupplierID] "
            sSQLstring &= ", [SupplierManFlag] "
            sSQLstring &= ", [SupplierName] "
            sSQLstring &= ", [SupplierAddressID] "
            sSQLstring &= ", [SupplierContact] "
            sSQLstring &= ", [SupplierTelephone] "
            sSQLstring &= ", [SupplierFax] "
            sSQLstring &= ", [WarehouseID] "
            sSQLstring &= ", [ReceiverManFlag] "
            sSQLstring &= ", [ReceiverName] "
            sSQLstring &= ", [ReceiverAddressID] "
            sSQLstring &= ", [ReceiverContact] "
            sSQLstring &= ", [ReceiverTelephone] "
            sSQLstring &= ", [OrderDate] "
            sSQLstring &= ", [DateWanted] "
            sSQLstring &= ", [AllowEarlyFlag] "
            sSQLstring &= ", [AllowPartialFlag] "
            sSQLstring &= ", [ShipVia] "
            sSQLstring &= ", [CustomerOrderID] "
            sSQLstring &= ", [Reference] "
            sSQLstring &= ", [OrderTypeID] "
            sSQLstring &= ", [EnteredByID] "
            sSQLstring &= ", [PrintedFlag] "
            sSQLstring &= ", [CurrencyID] "
            sSQLstring &= ", [BuyExchangeRate] "
            sSQLstring &= ", [SellExchangeRate] "
            sSQLstring &= ", [StatusID] "
            sSQLstring &= ", [FinancialStatusID] "
            sSQLstring &= ", [ETADate] "
            sSQLstring &= ", [Instructions] "
            sSQLstring &= ", [OrderNotes] "
            sSQLstring &= ", [DeliveryDocketNo] "
            sSQLstring &= ", [ReceiptDate] "
            sSQLstring &= ", [ReceiptedByID] "
            sSQLstring &= ", [ReceiptNotes] "
            sSQLstring &= ", [SubTotal] "
            sSQLstring &= ", [TotalExtraCharges] "
            sSQLstring &= ", [Tax] "
            sSQLstring &= ", [TotalAmount] "
            sSQLstring &= ", [LastUpdated] "
            sSQLstring &= ", [LastUserID] "
            sSQLstring &= ", [DateEntered] "
            sSQLstring &= ", [ChargeZoneID] "
            sSQLstring &= ", [OverseasOrder] "
            sSQLstring &= ", [AssignedToID] "
            sSQLstring &= ", [ImportedFlag] "
            sSQLstring &= ", [SupplierInvoiceNo] "
            sSQLstring &= ", [JobReference] "
            sSQLstring &= ", [RequiresPickup] "
            sSQLstring &= ", [ConsignmentID] "
            sSQLstring &= ", [CustomerReference] "
            sSQLstring &= ", [ChargeTypeID] "
            sSQLstring &= ", [AllItemsScanned] "
            sSQLstring &= ", [CustomerDocRef] "
            sSQLstring &= ", [IsStockReturn] "
            sSQLstring &= ", [ReleaseForReceipt] "
            sSQLstring &= ", [PickupNotificationSent] "
            sSQLstring &= ", [ExternalOrderType] "
            sSQLstring &= ", [EDIResponsePrincipalWH] "
            sSQLstring &= ", [PickupDate] "
            sSQLstring &= ", [ExternalInvoiceStatus] "
            sSQLstring &= " FROM [StockOrder] "
            ' An empty condition selects every order in the table.
            sSQLstring &= sCondition

        Catch ex As Exception
            sSQLstring = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return sSQLstring

    End Function

    ''' <summary>
    ''' Changes the financial status only while it still equals lExistStatusID. A row whose status
    ''' has already moved on is left alone, and the statement then touches no row.
    ''' </summary>
    Public Shared Function GetSQL_Update_StockOrderFinStatus(ByVal lStockOrderID As Int64, ByVal lStatusID As Int64, ByVal lExistStatusID As Int64, ByVal typConnection As clsConnectionVars) As String

        Dim sSQLstring As String = ""

        Try

            sSQLstring = "UPDATE StockOrder SET FinancialStatusID = " & lStatusID
            sSQLstring &= " WHERE ID = " & lStockOrderID
            sSQLstring &= " AND FinancialStatusID = " & lExistStatusID

        Catch ex As Exception
            sSQLstring = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return sSQLstring

    End Function

    ''' <summary>
    ''' Enum overload of the method above. Both statuses are turned into parameter IDs before the
    ''' same guarded UPDATE is built.
    ''' </summary>
    Public Shared Function GetSQL_Update_StockOrderFinStatus(ByVal lStockOrderID As Int64, ByVal eStatus As eStockOrderFinStatus, ByVal eExistStatus As eStockOrderFinStatus, ByVal typConnection As clsConnectionVars) As String

        Dim sSQLstring As String = ""

        Try

            sSQLstring = "UPDATE StockOrder SET FinancialStatusID = " & clsParamVar.GetID(typConnection, "STOCK_ORDER_FIN_STATUS", eStatus)
            sSQLstring &= " WHERE ID = " & lStockOrderID
            sSQLstring &= " AND FinancialStatusID = " & clsParamVar.GetID(typConnection, "STOCK_ORDER_FIN_STATUS", eExistStatus)

        Catch ex As Exception
            sSQLstring = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return sSQLstring

    End Function

#End Region

#Region "Advanced Search"

    ''' <summary>
    ''' Resolves a stock order for the search text box. A search by ID looks up that order directly.
    ''' Any other search wraps the query and takes at most two rows filtered on the combined number,
    ''' the principal and the return flag, so a second match counts as not found. On success sCode
    ''' becomes OrderNo-BackOrderNo, sDescription is cleared and lID is set. False means no match,
    ''' an ambiguous match or an error.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Try

            Dim sSQLstring As String = ""

            If eSearch <> AdvancedTextBox.eSearchField.ID Then
                ' TOP 2 is enough to tell a unique match from an ambiguous one without reading
                ' every match.
                sSQLstring &= " SELECT TOP 2 * FROM ("
            End If

            sSQLstring &= " SELECT "
            sSQLstring &= "  [ID] "
            ' The alias hides the raw OrderNo, so code searches must include the back order
            ' suffix, for example 12345-00.
            sSQLstring &= ", [OrderNo] + '-' + [BackOrderNo] AS [OrderNo] "
            sSQLstring &= ", [PrincipalID] "
            sSQLstring &= ", [IsStockReturn] "
            sSQLstring &= " FROM "
            sSQLstring &= "   [StockOrder] "

            If eSearch = AdvancedTextBox.eSearchField.ID Then
                sSQLstring &= " WHERE [StockOrder].[ID] = " & lID
            Else
                sSQLstring &= " ) As [StockOrder] "
                sSQLstring &= " WHERE "

                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code
                        sSQLstring &= " [OrderNo] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                End Select

                ' sSearch2 carries the principal ID. Zero, blank or non-numeric text skips this
                ' filter.
                If Val(sSearch2) > 0 Then sSQLstring &= " AND [PrincipalID] = " & CLng(Val(sSearch2))

                ' sSearch1 carries the stock-return flag value and is always applied, with blank
                ' text counting as 0.
                sSQLstring &= " AND [IsStockReturn] = " & Val(sSearch1)

            End If

            Dim dtsDataset As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQLstring)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error

                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)

                    Return False

                Case DBConnector.TrueFalseErrorType.True

                    Return False

                Case Else

                    ' Two rows mean the code is ambiguous, so nothing is returned to the text box.
                    If dtsDataset.Tables(0).Rows.Count > 1 Then Return False

                    sCode = CStr(dtsDataset.Tables(0).Rows(0)("OrderNo"))
                    sDescription = ""
                    lID = CLng(dtsDataset.Tables(0).Rows(0)("ID"))

                    Return True

            End Select

        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return False

    End Function

#End Region

#Region "Cancel Order"

    ''' <summary>
    ''' Cancels an order unless it is already cancelled or its financial status is neither the
    ''' receipt Entered nor the Priced status. If a linked consignment is already on a manifest, the
    ''' user must confirm. The header gets the cancelled statuses. Then receipted orders have their
    ''' stock reversed, other non-return orders have their lines rolled back, and the linked
    ''' consignment is cancelled or, if invoiced, moved to AccountingOnly. bDoNotCancelCons skips
    ''' both the manifest prompt and the consignment step.
    ''' </summary>
    Public Shared Function CancelStockOrder(ByVal lStockOrderID As Int64, ByVal typConnection As clsConnectionVars, Optional ByVal bWithinTxn As Boolean = False, Optional ByVal bDoNotCancelCons As Boolean = False) As Boolean

        Dim bResult As Boolean

        Try

            Dim sSQLstring As String = ""
            Dim dsDataset As DataSet
            Dim bIsPartReceipt As Boolean
            Dim typStockOrder As cls_StockOrder

            ' All three IDs are loaded together, keyed only on the first still being zero.
            If _lCancelledOpStatusID = 0 Then
                _lCancelledOpStatusID = clsParamVar.GetID(typConnection, "STOCK_ORDER_STATUS", StockOrderStatus.Cancelled)
                _lCancelledFinStatusID = clsParamVar.GetID(typConnection, "STOCK_ORDER_FIN_STATUS", eStockOrderFinStatus.Cancelled)
                _lReceiptedOpStatusID = clsParamVar.GetID(typConnection, "STOCK_ORDER_STATUS", StockOrderStatus.Receipted)


            End If


            ' Called before the clsWMS_Variables receipt financial status IDs are compared below.
            clsWMS_Variables.Initialise(typConnection)

            ' Loaded with its lines, because bHeaderOnly defaults to False.
            typStockOrder = GetStockOrder(lStockOrderID, typConnection)

            If typStockOrder.StatusID = _lCancelledOpStatusID Then
                typConnection.chlHandler.MLMsg_Handler("CancelStockOrder_1", MsgBoxStyle.Exclamation)
                Return False
            End If

            ' The status matching the ID for value 5 marks a part receipt, and that flag is passed
            ' to the line rollback.
            If typStockOrder.StatusID = clsParamVar.GetID(typConnection, "STOCK_ORDER_STATUS", 5) Then _
                bIsPartReceipt = True

            If (typStockOrder.FinancialStatusID <> clsWMS_Variables._lReceiptFinStatusID_Entered) And
               (typStockOrder.FinancialStatusID <> clsWMS_Variables._lReceiptFinStatusID_Priced) Then
                typConnection.chlHandler.MLMsg_Handler("CancelStockOrder_2", MsgBoxStyle.Exclamation)
                Return False
            End If

            ' A consignment already on a manifest line needs a Yes from the user. No aborts before
            ' anything is changed.
            If (typStockOrder.ConsignmentID > 0) And Not bDoNotCancelCons Then

                sSQLstring = "SELECT TOP 1 ID FROM TMS_ManifestLine WHERE ConsignmentID = " & typStockOrder.ConsignmentID
                dsDataset = typConnection.dbcConnector.GetDataSet(sSQLstring)
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dsDataset)
                    Case DBConnector.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        Return False
                    Case DBConnector.TrueFalseErrorType.True
                    Case Else
                        If typConnection.chlHandler.MLMsg_Handler("CancelStockOrder_7", MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.No Then Return False
                End Select

            End If

            If bWithinTxn = False Then
                ' If the transaction cannot begin, nothing has been written and False is returned.
                If typConnection.dbcConnector.BeginTransaction = False Then _
                Return False
            End If

            sSQLstring = " UPDATE StockOrder "
            sSQLstring &= " SET StatusID = " & _lCancelledOpStatusID
            sSQLstring &= ", FinancialStatusID = " & _lCancelledFinStatusID
            sSQLstring &= ", LastUpdated = GetDate() "
            sSQLstring &= ", LastUserID = " & typConnection.chlHandler.UserID
            sSQLstring &= " WHERE ID = " & lStockOrderID

            bResult = typConnection.dbcConnector.ExecTransaction(sSQLstring)

            ' The status tested is the one loaded before the update. A receipted order reverses
            ' its received stock, other non-return orders roll back their lines, and an unreceived
            ' return needs neither.
            If typStockOrder.StatusID = _lReceiptedOpStatusID Then
                If bResult = True Then bResult = CreateCancellingTransactions(typStockOrder, typConnection)
            ElseIf typStockOrder.IsStockReturn = DBConnector.YesNoType.No Then
                sSQLstring = clsStockOrderLine.GetSQL_RollbackStockOrderLines(typStockOrder.ID, typConnection, True, bIsPartReceipt)
                If bResult = True Then bResult = typConnection.dbcConnector.ExecTransaction(sSQLstring)
            End If

            ' The consignment is changed inside the same transaction, so a failure here also
            ' undoes the order's cancellation.
            If bResult = True Then
                If bDoNotCancelCons = False Then
                    If typStockOrder.ConsignmentID > 0 Then

                        Dim typConsignment As cls_TMS_Consignment = clsConsignment.GetConsignment(typStockOrder.ConsignmentID, typConnection, True)

                        If typConsignment.FinancialStatusID = clsConsignmentFinancialStatusVar.GetValue(eConsignFinStatus.Invoiced, ManageParameters.ReturnTypes.ID, typConnection) Then
                            'Because this consignment has already been invoiced we need to put the cancelling status changes into the history table. 
                            bResult = clsConsignment.UpdateConsigmmentStatus(typConsignment.ID, eConsignOperStatus.AccountingOnly, typConnection, CType(99, eConsignFinStatus), True, False)
                        Else
                            'This Consignment has nothing else preventing its cancellation.
                            bResult = clsConsignment.UpdateConsigmmentStatus(typConsignment.ID, eConsignOperStatus.Cancelled, typConnection, eConsignFinStatus.Cancelled, True, False)
                        End If

                    End If
                End If
            End If

            ' Commit only when every step passed, otherwise roll back and show any recorded
            ' connector error.
            If bWithinTxn = False Then
                If bResult = True Then
                    bResult = typConnection.dbcConnector.CommitTransaction
                End If

                If bResult = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    If typConnection.dbcConnector.GetErrorException IsNot Nothing Then _
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
            bResult = False
            ' Rolls back only when this method owns the transaction.
            If bWithinTxn = False Then typConnection.dbcConnector.RollbackTransaction()
        End Try

        Return bResult

    End Function


    ''' <summary>
    ''' Reverses the stock a receipt put away. It reloads the order's lines and batch details from
    ''' the database, writes one negative stock transaction for each batch detail with
    ''' SOHQtyReceived above zero, and updates stock levels with them. When the cost-price
    ''' preference is Yes, each received product's cost row for the receipt day is deleted unless
    ''' another receipted order received that product on the same day. It returns False if either
    ''' view cannot be loaded or any step fails.
    ''' </summary>
    Private Shared Function CreateCancellingTransactions(ByVal typStockOrder As cls_StockOrder, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bResult As Boolean

        Try
            Dim sSQLstring As String = ""
            Dim lLine As Int32
            Dim dvStockOrderLine As DataView
            Dim dvStockOrderLineBatch As DataView
            Dim typWMSStockTransaction As New cls_WMS_StockTransaction
            Dim lItem As Int32
            Dim dsDataset As DataSet
            Dim typProductCost As Pricing.cls_ProductCost
            Dim bManageProductCost As Boolean = clsClientPreferences.GetClientPrefDefaultID(CP_SHOW_COST_PRICE, typConnection) = clsYesNoVar.Yes(typConnection)

            dvStockOrderLine = clsStockOrderLine.GetStockOrderLines(typStockOrder.ID, typConnection, "grdStockOrderProduct")

            ' Nothing back from the line loader is treated as a failure, not as an order with no
            ' lines.
            If dvStockOrderLine Is Nothing Then
                Return False
            End If

            dvStockOrderLineBatch = clsStockOrderBatchDetail.GetStockorderBatchDetails(typStockOrder.ID, typConnection, "grdStockOrderBatches")

            If dvStockOrderLineBatch Is Nothing Then
                Return False
            End If

            ' Replaces the in-memory lines with the stored ones, so the cost check here and
            ' ReApplyCommittments afterwards both work from saved data. Zero rows give an empty
            ' array.
            ReDim typStockOrder.StockOrderLines(dvStockOrderLine.Count - 1)
            For lLine = 0 To dvStockOrderLine.Count - 1
                typStockOrder.StockOrderLines(lLine) = clsStockOrderLine.Populate_StockOrderLine(dvStockOrderLine, typConnection, lLine)
                With typStockOrder.StockOrderLines(lLine)
                    ' Batch details are attached to their line by filtering the batch view on the
                    ' line ID.
                    dvStockOrderLineBatch.RowFilter = "StockOrderLineID = " & .ID
                    For lItem = 0 To dvStockOrderLineBatch.Count - 1
                        .BatchDetailLines.Add(clsStockOrderBatchDetail.Populate_StockOrderBatchDetail(dvStockOrderLineBatch, typConnection, lItem))
                    Next
                End With
            Next

            ' Only batch details that added stock on hand are reversed.
            dvStockOrderLineBatch.RowFilter = "SOHQtyReceived > 0 "
            Dim typTransaction() As cls_WMS_StockTransaction
            ReDim typTransaction(dvStockOrderLineBatch.Count - 1)
            For lLine = 0 To dvStockOrderLineBatch.Count - 1
                typWMSStockTransaction = New cls_WMS_StockTransaction
                With dvStockOrderLineBatch(lLine)
                    ' The line filter supplies the product and unit for this batch detail, and the
                    ' first matching line is used.
                    dvStockOrderLine.RowFilter = "ID = " & .Item("StockOrderLineID")
                    typWMSStockTransaction.PrincipalID = typStockOrder.PrincipalID
                    typWMSStockTransaction.ProductID = dvStockOrderLine(0).Item("ProductID")
                    typWMSStockTransaction.WarehouseID = typStockOrder.WarehouseID
                    typWMSStockTransaction.BinLocationID = .Item("BinLocationID")
                    typWMSStockTransaction.Serial_Batch = .Item("SerialBatch")
                    typWMSStockTransaction.GradeID = .Item("GradeID")
                    If IsDBNull(.Item("UseByDate")) = False Then typWMSStockTransaction.UseByDate = CDate(.Item("UseByDate"))
                    If IsDBNull(.Item("MfgDate")) = False Then typWMSStockTransaction.MfgDate = CDate(.Item("MfgDate"))
                    ' Both quantities are negated. A batch detail with SOHQtyReceived 24 and
                    ' QtyReceived 2 gives Qty -24 and TransactionQty -2.
                    typWMSStockTransaction.Qty = .Item("SOHQtyReceived") * -1
                    typWMSStockTransaction.TransactionDate = Now
                    ' The document date stays the original receipt date, while the transaction
                    ' date is the current moment.
                    typWMSStockTransaction.DocumentDate = typStockOrder.ReceiptDate

                    ' Returns and ordinary receipts are reversed under their own transaction
                    ' types.
                    If typStockOrder.IsStockReturn Then
                        typWMSStockTransaction.TransactionType = StockTransType.STOCKRETURN
                    Else
                        typWMSStockTransaction.TransactionType = StockTransType.STOCKRECEIPT
                    End If

                    typWMSStockTransaction.ReferenceID = typStockOrder.ID
                    typWMSStockTransaction.UserID = typConnection.chlHandler.UserID
                    typWMSStockTransaction.UOMID = dvStockOrderLine(0).Item("ProductUOMID")
                    typWMSStockTransaction.TransactionQty = .Item("QtyReceived") * -1
                End With

                typTransaction(lLine) = typWMSStockTransaction
            Next

            ' Stock levels change only if the reversing transactions were stored first.
            bResult = clsStockTransaction.InsertStockTransactions(typTransaction.ToList, typConnection)

            If bResult = True Then
                bResult = clsProductWarehouseBatchBin.UpdateStockLevels(typTransaction, typConnection, False, False)
            End If

            If bResult = True And bManageProductCost = True Then
                For Each sol As cls_StockOrderLine In typStockOrder.StockOrderLines
                    ' Only lines that received something can have produced a cost row for the
                    ' receipt day.
                    If sol.QtyReceived <> 0 Then
                        typProductCost = clsProductCost.GetProductCost(typStockOrder.ReceiptDate, sol.ProductID, typConnection.chlHandler, typConnection.prmParameters)
                        If typProductCost.ID <> 0 Then
                            'We have to check whether other orders have used this data and if not safely delete it.
                            sSQLstring = "SELECT TOP 1 StockOrder.ID FROM Stockorder "
                            sSQLstring &= " INNER JOIN StockOrderLine ON StockOrderLine.StockOrderID = StockOrder.ID "
                            sSQLstring &= " WHERE StockOrder.StatusID = " & clsParamVar.GetID(typConnection, "STOCK_ORDER_STATUS", StockOrderStatus.Receipted)
                            sSQLstring &= " AND StockOrderLine.ProductID = " & sol.ProductID
                            ' Matches on the calendar day of the receipt date and leaves this
                            ' order out of the search.
                            sSQLstring &= " AND CAST(StockOrder.ReceiptDate AS Date) = " & typConnection.dbcConnector.Date2SQL(typStockOrder.ReceiptDate.Date)
                            sSQLstring &= " AND StockOrder.ID <> " & typStockOrder.ID
                            dsDataset = typConnection.dbcConnector.GetDataSet(sSQLstring)
                            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsDataset)
                                Case DBConnector.TrueFalseErrorType.Error
                                    ' A query error aborts with False and no message.
                                    Return False
                                Case DBConnector.TrueFalseErrorType.True
                                    ' No other receipt used this cost row, so it is deleted inside
                                    ' the transaction.
                                    sSQLstring = Pricing.clsProductCost.GetSQL_DeleteProductCost(typProductCost, typConnection.chlHandler, typConnection.prmParameters)
                                    bResult = typConnection.dbcConnector.ExecTransaction(sSQLstring)
                                    If bResult = False Then Return False
                                Case Else
                            End Select
                        End If
                    End If
                Next
            End If
        Catch ex As Exception

            'Log Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)

        End Try

        ' An exception before the stock transactions are inserted leaves bResult False.
        Return bResult

    End Function

#End Region

#Region "Revert Stock Order"

    ''' <summary>
    ''' Takes a receipted order back to Entered so it can be received again. It refuses when the
    ''' record is locked, the order is already Entered, the financial status is past Entered or
    ''' Priced, a later non-cancelled back order exists, or, with packages in use, received stock
    ''' sits in packages. It then locks the record and, in one transaction, resets the header,
    ''' reverses stock, clears the received data and re-applies on-order quantities for non-returns,
    ''' unlocking at the end.
    ''' </summary>
    Public Shared Function RevertStockOrder(ByVal lStockOrderID As Int64, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bResult As Boolean
        Dim typRecordLock As New cls_RecordLock

        Try
            Dim sSQLstring As String = ""
            Dim dsDataset As DataSet
            Dim typStockOrder As cls_StockOrder
            Dim sLockedBy As String = ""

            ' The lock type is resolved once and cached in the shared field for later reverts.
            If _lLockTypeID = 0 Then _
                _lLockTypeID = Val(typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE",
                                                                         ManageParameters.SearchParam_Types.NumField1,
                                                                         59,
                                                                         ManageParameters.SearchParam_SortByTypes.ID))

            ' The lock object is built before the check so that the same object can later be
            ' locked and unlocked.
            typRecordLock = clsRecordLock.Populate(_lLockTypeID, lStockOrderID, typConnection)

            ' A True answer means someone else holds the lock, and sLockedBy names them in the
            ' message.
            Select Case clsRecordLock.CheckLock(typRecordLock, False, typConnection, sLockedBy)
                Case DBConnector.TrueFalseErrorType.Error
                    Return False
                Case DBConnector.TrueFalseErrorType.True
                    typConnection.chlHandler.MLMsg_Handler("stdRecordLocked", MsgBoxStyle.Exclamation, {sLockedBy})
                    Return False
            End Select

            sSQLstring = GetSQL_StockOrder(typConnection, " WHERE ID = " & lStockOrderID)
            dsDataset = typConnection.dbcConnector.GetDataSet(sSQLstring)
            ' An unknown ID gives an empty list, and indexing with (0) throws into the Catch
            ' below, which reports it and returns False.
            typStockOrder = Populate_StockOrderList(dsDataset, typConnection)(0)

            If typStockOrder.StatusID = clsStockOrderStatusVar.GetValue(StockOrderStatus.Entered, typConnection, ManageParameters.ReturnTypes.ID) Then
                'Must be a receipt already
                typConnection.chlHandler.MLMsg_Handler("CancelStockOrder_4", MsgBoxStyle.Exclamation)
                Return False
            End If

            ' GetEnum turns the stored financial status ID back into its enum value, so only
            ' Priced and Entered orders may be reverted.
            Select Case clsParamVar.GetEnum(typConnection, "STOCK_ORDER_FIN_STATUS", typStockOrder.FinancialStatusID)
                Case eStockOrderFinStatus.Priced, eStockOrderFinStatus.Entered
                    'Doesn't matter what these statuses are as long as they are not Invoiced Etc
                Case Else
                    'Can't revert an invoiced receipt
                    typConnection.chlHandler.MLMsg_Handler("CancelStockOrder_5", MsgBoxStyle.Exclamation)
                    Return False
            End Select

            ' A later back order under the same number, such as 01 when reverting 00, blocks the
            ' revert unless it is cancelled. BackOrderNo is cast to Int on the server for the
            ' comparison.
            sSQLstring = "SELECT TOP 1 ID FROM StockOrder WHERE OrderNo = " & typConnection.dbcConnector.Str2SQL(typStockOrder.OrderNo)
            sSQLstring &= " AND CAST(BackOrderNo AS Int) > " & Val(typStockOrder.BackOrderNo)
            sSQLstring &= " AND StatusID <> " & clsStockOrderStatusVar.GetValue(StockOrderStatus.Cancelled, typConnection, ManageParameters.ReturnTypes.ID)
            dsDataset = typConnection.dbcConnector.GetDataSet(sSQLstring)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    'If this is the case then there is a problem.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    'Don't want to do this if there is a later back order
                    typConnection.chlHandler.MLMsg_Handler("CancelStockOrder_6", MsgBoxStyle.Exclamation)
                    Return False
                Case Else
                    'Continue
            End Select

            If clsClientPreferences.GetClientPrefDefaultID(CP_STOCK_USE_PACKAGES, typConnection) = clsYesNoVar.Yes(typConnection) Then
                If CheckIfStockIsInPackages(typStockOrder, typConnection) Then _
                    Return False
            End If

            ' ReferenceCode is set only here, and the Catch uses a non-empty ReferenceCode to
            ' decide whether there is a lock to release.
            typRecordLock.ReferenceCode = typStockOrder.OrderNo
            If clsRecordLock.LockRecord(typRecordLock, typConnection) = False Then Return False

            ' If the transaction cannot begin, the lock taken just above is released first.
            If typConnection.dbcConnector.BeginTransaction = False Then
                clsRecordLock.UnLockRecord(typRecordLock, typConnection)
                Return False
            End If

            sSQLstring = " UPDATE StockOrder "
            sSQLstring &= " SET StatusID = " & clsStockOrderStatusVar.GetValue(StockOrderStatus.Entered, typConnection, ManageParameters.ReturnTypes.ID)
            ' ReceiptDate is cleared in the table, but the in-memory order keeps it, so the cost
            ' check in CreateCancellingTransactions still uses the original receipt day.
            sSQLstring &= ", ReceiptDate = NULL "
            sSQLstring &= ", LastUpdated = GetDate() "
            sSQLstring &= ", LastUserID = " & typConnection.chlHandler.UserID
            sSQLstring &= ", AssignedToID = 0 "
            sSQLstring &= " WHERE ID = " & lStockOrderID
            bResult = typConnection.dbcConnector.ExecTransaction(sSQLstring)

            If bResult = True Then
                ' Runs in the same transaction, after the header update, using the order loaded
                ' before that update.
                bResult = CreateCancellingTransactions(typStockOrder, typConnection)
            End If

            If bResult = True Then
                ' Batch details with QtyOrdered 0 are deleted, and the remaining ones have their
                ' received quantities and bin cleared, as do all the lines. All three statements
                ' run as one batch.
                sSQLstring = "DELETE FROM StockOrderBatchDetail WHERE StockOrderID = "
                sSQLstring &= typStockOrder.ID & " AND QtyOrdered = 0 " & vbNewLine

                sSQLstring &= " UPDATE StockOrderLine SET QtyReceived =0, SOHQtyReceived = 0 "
                sSQLstring &= " WHERE StockOrderID = " & typStockOrder.ID & vbNewLine

                sSQLstring &= " UPDATE StockOrderBatchDetail SET QtyReceived = 0, SOHQtyReceived = 0, BinLocationID = 0"
                sSQLstring &= " FROM StockOrderBatchDetail " & vbNewLine
                sSQLstring &= " INNER JOIN StockOrderLine ON StockOrderLine.ID = StockOrderBatchDetail.StockOrderLineID "
                sSQLstring &= " WHERE StockOrderLine.StockOrderID = " & typStockOrder.ID & vbNewLine

                bResult = typConnection.dbcConnector.ExecTransaction(sSQLstring)
            End If

            ' Non-returns put their ordered quantities back on order, using the lines
            ' CreateCancellingTransactions reloaded from the database.
            If bResult = True And typStockOrder.IsStockReturn = DBConnector.YesNoType.No Then
                bResult = ReApplyCommittments(typStockOrder, False, typConnection)
            End If

            If bResult = True Then
                bResult = typConnection.dbcConnector.CommitTransaction
            End If

            If bResult = False Then
                typConnection.dbcConnector.RollbackTransaction()
                If typConnection.dbcConnector.GetErrorException IsNot Nothing Then _
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

            ' The unlock runs whether the transaction committed or rolled back.
            clsRecordLock.UnLockRecord(typRecordLock, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
            typConnection.dbcConnector.RollbackTransaction()
            If typRecordLock.ReferenceCode <> "" Then clsRecordLock.UnLockRecord(typRecordLock, typConnection)
        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Returns True, which blocks the revert, when a bin holding this order's received stock would
    ''' hold less than is already packed once the received quantity is removed, that is when SOHQty
    ''' - OrderQuantity &lt; PackageQty. Received batch details are grouped by product, bin, grade,
    ''' serial batch and dates, then joined to stock-on-hand rows, and the undespatched package
    ''' lines with the same keys are summed. For example, SOH 50, received 30 and packed 25 gives 20
    ''' &lt; 25, so that product and bin are reported. Errors also return True.
    ''' </summary>
    Private Shared Function CheckIfStockIsInPackages(ByVal typStockOrder As cls_StockOrder, ByVal typConnection As clsConnectionVars) As Boolean

        Try
            Dim sSQLstring As String

            sSQLstring = ""
            sSQLstring &= "SELECT TOP 1 * FROM ( " & vbNewLine
            sSQLstring &= "SELECT WMS_ProdWHBatchBin.SOHQty, SUM(WMS_PackageLine.Quantity) AS PackageQty, StockBatches.OrderQuantity , WMS_ProdWHBatchBin.ID " & vbNewLine
            sSQLstring &= "  , Product.Code AS ProductCode, WMS_BinLocation.Code AS BinLocationCode "
            sSQLstring &= "FROM  " & vbNewLine
            sSQLstring &= "	WMS_ProdWHBatchBin  " & vbNewLine
            sSQLstring &= "INNER JOIN (  " & vbNewLine
            sSQLstring &= "    SELECT  " & vbNewLine
            sSQLstring &= "		  SUM(StockOrderBatchDetail.SOHQtyReceived) AS OrderQuantity  " & vbNewLine
            sSQLstring &= "		, StockOrderLine.ProductID  " & vbNewLine
            sSQLstring &= "		,  " & typStockOrder.WarehouseID & " AS WarehouseID  " & vbNewLine
            sSQLstring &= "		,  " & typStockOrder.PrincipalID & " AS PrincipalID  " & vbNewLine
            sSQLstring &= "		, StockOrderBatchDetail.BinLocationID  " & vbNewLine
            sSQLstring &= "		, StockOrderBatchDetail.GradeID  " & vbNewLine
            ' NULL serial batches become empty strings so they can be compared with Serial_Batch.
            sSQLstring &= "		, ISNULL(StockOrderBatchDetail.SerialBatch,'') AS SerialBatch  " & vbNewLine
            sSQLstring &= "		, StockOrderBatchDetail.UseByDate  " & vbNewLine
            sSQLstring &= "		, StockOrderBatchDetail.MfgDate  " & vbNewLine
            sSQLstring &= "		FROM StockOrderBatchDetail  " & vbNewLine
            sSQLstring &= "		INNER JOIN StockOrderLine ON StockOrderLine.ID = StockOrderBatchDetail.StockOrderLineID  " & vbNewLine
            sSQLstring &= "		WHERE StockOrderBatchDetail.StockOrderID = " & typStockOrder.ID & vbNewLine
            sSQLstring &= "		AND StockOrderBatchDetail.SOHQtyReceived > 0  " & vbNewLine
            sSQLstring &= "		GROUP BY StockOrderBatchDetail.BinLocationID " & vbNewLine
            sSQLstring &= "		, StockOrderBatchDetail.GradeID  " & vbNewLine
            sSQLstring &= "		, StockOrderBatchDetail.SerialBatch " & vbNewLine
            sSQLstring &= "		, StockOrderBatchDetail.UseByDate  " & vbNewLine
            sSQLstring &= "		, StockOrderBatchDetail.MfgDate  " & vbNewLine
            sSQLstring &= "		, StockOrderLine.ProductID " & vbNewLine
            sSQLstring &= ") AS StockBatches ON StockBatches.ProductID = WMS_ProdWHBatchBin.ProductID  " & vbNewLine
            sSQLstring &= "	AND StockBatches.PrincipalID = WMS_ProdWHBatchBin.PrincipalID  " & vbNewLine
            sSQLstring &= "	AND StockBatches.WarehouseID = WMS_ProdWHBatchBin.WarehouseID  " & vbNewLine
            sSQLstring &= "	AND StockBatches.BinLocationID = WMS_ProdWHBatchBin.BinLocationID  " & vbNewLine
            sSQLstring &= "	AND StockBatches.SerialBatch = WMS_ProdWHBatchBin.Serial_Batch  " & vbNewLine
            ' ISNULL to the same constant makes two NULL dates count as equal in the join.
            sSQLstring &= "	AND (ISNULL(StockBatches.UseByDate, '1900-01-01') = ISNULL(WMS_ProdWHBatchBin.UseByDate, '1900-01-01') )  " & vbNewLine
            sSQLstring &= "	AND (ISNULL(StockBatches.MfgDate, '1900-01-01') = ISNULL(WMS_ProdWHBatchBin.MfgDate , '1900-01-01'))  " & vbNewLine
            ' The LEFT JOIN keeps bins with no packages. Their PackageQty is NULL, so the final
            ' comparison is not true and those bins never block.
            sSQLstring &= "LEFT JOIN ( " & vbNewLine
            sSQLstring &= "	WMS_Package  " & vbNewLine
            sSQLstring &= "	INNER JOIN WMS_PackageLine ON WMS_PackageLine.PackageID = WMS_Package.ID " & vbNewLine
            sSQLstring &= "	) " & vbNewLine
            ' Only undespatched packages in the same bin and for the same principal count.
            sSQLstring &= "	ON WMS_Package.IsDespatched = 0 AND WMS_Package.BinLocationID = WMS_ProdWHBatchBin.BinLocationID  " & vbNewLine
            sSQLstring &= "	AND WMS_Package.PrincipalID = WMS_ProdWHBatchBin.PrincipalID " & vbNewLine
            sSQLstring &= "	AND WMS_PackageLine.PackageID = WMS_Package.ID  " & vbNewLine
            sSQLstring &= "	AND WMS_PackageLine.ProductID = WMS_ProdWHBatchBin.ProductID  " & vbNewLine
            sSQLstring &= "	AND (WMS_PackageLine.SerialBatch = WMS_ProdWHBatchBin.Serial_Batch) " & vbNewLine
            sSQLstring &= "	AND WMS_PackageLine.GradeID = WMS_ProdWHBatchBin.GradeID " & vbNewLine
            sSQLstring &= "	AND ISNULL(WMS_PackageLine.UseByDate,'1900-01-01') = ISNULL(WMS_ProdWHBatchBin.UseByDate, '1900-01-01') " & vbNewLine
            sSQLstring &= "	AND ISNULL(WMS_PackageLine.MfgDate, '1900-01-01') = ISNULL(WMS_ProdWHBatchBin.MfgDate , '1900-01-01') " & vbNewLine
            sSQLstring &= " LEFT JOIN Product ON Product.ID = WMS_ProdWHBatchBin.ProductID " & vbNewLine
            sSQLstring &= " LEFT JOIN WMS_BinLocation ON WMS_BinLocation.ID = WMS_ProdWHBatchBin.BinLocationID " & vbNewLine
            sSQLstring &= "GROUP BY WMS_ProdWHBatchBin.ID, WMS_PRODWHBATCHBIN.SOHQty, StockBatches.OrderQuantity, Product.Code, WMS_BinLocation.Code " & vbNewLine
            sSQLstring &= ") AS Lines  " & vbNewLine
            ' A row comes back only where removing the received quantity would leave less stock
            ' than is packed.
            sSQLstring &= "WHERE SOHQty - OrderQuantity < PackageQty " & vbNewLine

            Dim dsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQLstring)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsDataset)

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' A query error is treated as stock being in packages, so the revert stops.
                    Return True

                Case DBConnector.TrueFalseErrorType.True
                    'Nothing to do.
                    Return False

                Case DBConnector.TrueFalseErrorType.False
                    Dim typRow As DataRow = dsDataset.Tables(0).Rows(0)
                    typConnection.chlHandler.MLMsg_Handler("clsStockorder_3", MsgBoxStyle.Exclamation, {typRow.Item("ProductCode").ToString, typRow.Item("BinLocationCode").ToString})
                    Return True

                Case Else
                    Return True

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Adds each line's ordered stock-on-hand quantity back to the on-order figures: per product in
    ''' the warehouse, per a placeholder batch for non-traceable products, and per batch detail for
    ''' every batch line. Each update runs in the caller's transaction, and the first failure
    ''' returns False. An order with no lines returns the initial False, which makes both revert
    ''' methods roll back.
    ''' </summary>
    Private Shared Function ReApplyCommittments(ByVal typStockOrder As cls_StockOrder, ByVal bIsForecast As Boolean, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bResult As Boolean

        Try
            Dim sSQLstring As String = ""
            Dim lLine As Int32
            Dim lItemLine As Int32
            Dim lPrincipalID As Int64
            Dim lProductID As Int64

            lPrincipalID = typStockOrder.PrincipalID

            For lLine = 0 To typStockOrder.StockOrderLines.Length - 1
                With typStockOrder.StockOrderLines(lLine)
                    sSQLstring = clsProductWarehouse.GetSQL_Update_OnOrderField(lPrincipalID, typStockOrder.WarehouseID, .ProductID, .SOHQtyOrdered, bIsForecast, typConnection) & vbNewLine
                    bResult = typConnection.dbcConnector.ExecTransaction(sSQLstring)
                    If bResult = False Then Return False

                    If clsProductTraceability.GetProductTraceabilityRule(._TraceabilityID, typConnection).IsTraceable = False Then
                        ' Non-traceable products are recorded against an empty serial batch, grade
                        ' 0 and no dates.
                        sSQLstring = clsProductWarehouseBatch.GetSQL_Update_OnOrderField(typStockOrder.PrincipalID, typStockOrder.WarehouseID, .ProductID, "", 0, Nothing, Nothing, .SOHQtyOrdered, typConnection) & vbNewLine
                        bResult = typConnection.dbcConnector.ExecTransaction(sSQLstring)
                        If bResult = False Then Return False
                        'This is really pretending that the untraceable product is a batch.
                    End If

                    For lItemLine = 0 To .BatchDetailLines.Count - 1
                        ' The product ID is captured before the inner With, whose target is the
                        ' batch line rather than the order line.
                        lProductID = .ProductID
                        With typStockOrder.StockOrderLines(lLine).BatchDetailLines(lItemLine)
                            sSQLstring = clsProductWarehouseBatch.GetSQL_Update_OnOrderField(typStockOrder.PrincipalID, typStockOrder.WarehouseID, lProductID, .SerialBatch, .GradeID, .UseByDate, .MfgDate, .SOHQtyOrdered, typConnection) & vbNewLine
                            bResult = typConnection.dbcConnector.ExecTransaction(sSQLstring)

                            If bResult = False Then Return False
                        End With
                    Next

                End With
            Next

            Return bResult

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Works like RevertStockOrder but sets the order back to PartReceived, keeps the received
    ''' quantities on lines and batch details, and copies each batch detail's QtyReceived into
    ''' PDAQtyReceived. Stock is reversed and on-order quantities are re-applied in the same way.
    ''' The guards are the same except that there is no package check, and locking goes by type ID
    ''' and order ID instead of through a lock object.
    ''' </summary>
    Public Shared Function RevertToPartReceived(ByVal lStockOrderID As Int64, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bResult As Boolean

        Try
            Dim sSQLstring As String = ""
            Dim dsDataset As DataSet
            Dim typStockOrder As cls_StockOrder
            Dim sLockedBy As String = ""

            If _lLockTypeID = 0 Then
                _lLockTypeID = Val(typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE",
                                                                          ManageParameters.SearchParam_Types.NumField1,
                                                                          59,
                                                                          ManageParameters.SearchParam_SortByTypes.ID))
            End If

            ' Checks the lock by type and order ID. An Error aborts without a message, and True
            ' shows who holds the lock.
            Select Case clsRecordLock.CheckLock(_lLockTypeID, lStockOrderID, False, typConnection, sLockedBy)
                Case DBConnector.TrueFalseErrorType.Error
                    Return False
                Case DBConnector.TrueFalseErrorType.True
                    typConnection.chlHandler.MLMsg_Handler("stdRecordLocked", MsgBoxStyle.Exclamation, {sLockedBy})
                    Return False
            End Select

            sSQLstring = GetSQL_StockOrder(typConnection, " WHERE ID = " & lStockOrderID)
            dsDataset = typConnection.dbcConnector.GetDataSet(sSQLstring)
            ' An unknown ID gives an empty list, and indexing with (0) throws into the Catch
            ' below.
            typStockOrder = Populate_StockOrderList(dsDataset, typConnection)(0)

            If typStockOrder.StatusID = clsStockOrderStatusVar.GetValue(StockOrderStatus.Entered, typConnection, ManageParameters.ReturnTypes.ID) Then
                'Must be a receipt already
                typConnection.chlHandler.MLMsg_Handler("CancelStockOrder_4", MsgBoxStyle.Exclamation)
                Return False
            End If

            Select Case clsParamVar.GetEnum(typConnection, "STOCK_ORDER_FIN_STATUS", typStockOrder.FinancialStatusID)
                Case eStockOrderFinStatus.Priced, eStockOrderFinStatus.Entered
                    'Doesn't matter what these statuses are as long as they are not Invoiced Etc
                Case Else
                    'Can't revert an invoiced receipt
                    typConnection.chlHandler.MLMsg_Handler("CancelStockOrder_5", MsgBoxStyle.Exclamation)
                    Return False
            End Select

            sSQLstring = "SELECT TOP 1 ID FROM StockOrder WHERE OrderNo = " & typConnection.dbcConnector.Str2SQL(typStockOrder.OrderNo)
            sSQLstring &= " AND CAST(BackOrderNo AS Int) > " & Val(typStockOrder.BackOrderNo)
            sSQLstring &= " AND StatusID <> " & clsStockOrderStatusVar.GetValue(StockOrderStatus.Cancelled, typConnection, ManageParameters.ReturnTypes.ID)
            dsDataset = typConnection.dbcConnector.GetDataSet(sSQLstring)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    'If this is the case then there is a problem.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    'Don't want to do this if there is a later back order
                    typConnection.chlHandler.MLMsg_Handler("CancelStockOrder_6", MsgBoxStyle.Exclamation)
                    Return False
                Case Else
                    'Continue
            End Select

            ' The OrderNo is stored as the lock's reference.
            If clsRecordLock.LockRecord(_lLockTypeID, lStockOrderID, typConnection, typStockOrder.OrderNo) = False Then Return False

            If typConnection.dbcConnector.BeginTransaction = False Then
                clsRecordLock.UnLockRecord(_lLockTypeID, lStockOrderID, typConnection)
                Return False
            End If

            sSQLstring = " UPDATE StockOrder "
            sSQLstring &= " SET StatusID = " & clsStockOrderStatusVar.GetValue(StockOrderStatus.PartReceived, typConnection, ManageParameters.ReturnTypes.ID)
            sSQLstring &= ", ReceiptDate = NULL "
            sSQLstring &= ", LastUpdated = GetDate() "
            sSQLstring &= ", AssignedToID = 0 "
            sSQLstring &= " WHERE ID = " & lStockOrderID & vbNewLine
            ' Batch details keep QtyReceived, which is copied into PDAQtyReceived in the same
            ' batch as the header update.
            sSQLstring &= " UPDATE StockOrderBatchDetail SET PDAQtyReceived = QtyReceived WHERE StockOrderID = " & lStockOrderID
            bResult = typConnection.dbcConnector.ExecTransaction(sSQLstring)

            If bResult = True Then
                bResult = CreateCancellingTransactions(typStockOrder, typConnection)
            End If

            If bResult = True And typStockOrder.IsStockReturn = DBConnector.YesNoType.No Then
                bResult = ReApplyCommittments(typStockOrder, False, typConnection)
            End If

            If bResult = True Then
                bResult = typConnection.dbcConnector.CommitTransaction
            End If

            If bResult = False Then
                typConnection.dbcConnector.RollbackTransaction()
                If typConnection.dbcConnector.GetErrorException IsNot Nothing Then _
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

            ' The unlock runs whether the transaction committed or rolled back.
            clsRecordLock.UnLockRecord(_lLockTypeID, lStockOrderID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
            typConnection.dbcConnector.RollbackTransaction()
            clsRecordLock.UnLockRecord(_lLockTypeID, lStockOrderID, typConnection)
        End Try

        Return bResult

    End Function

#End Region

#Region "Assign Stock Order"

    ''' <summary>
    ''' Sets AssignedToID on each listed order with one UPDATE per ID through ExecSQL, stopping at
    ''' the first failure. An empty list returns False, because bResult starts False.
    ''' </summary>
    Public Shared Function AssignOrder(ByVal lstStockOrderIDs As List(Of Int64), ByVal lUserID As Int64, ByVal typConnection As clsConnectionVars) As Boolean

        Try

            Dim sSQLstring As String = ""
            Dim bResult As Boolean

            For Each sod As Int64 In lstStockOrderIDs
                sSQLstring = " UPDATE StockOrder SET AssignedToID = " & lUserID & ", LastUpdated = GetDate() WHERE ID = " & sod
                bResult = typConnection.dbcConnector.ExecSQL(sSQLstring)
                If bResult = False Then Exit For
            Next

            Return bResult

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Clears the assignment on one order and returns the ExecSQL result, or False after an
    ''' exception.
    ''' </summary>
    Public Shared Function UnAssignOrder(ByVal lStockOrderID As Int64, ByVal typConnection As clsConnectionVars) As Boolean

        Try

            Dim sSQLstring As String = ""

            sSQLstring = " UPDATE StockOrder SET AssignedToID = 0, LastUpdated = GetDate() WHERE ID = " & lStockOrderID

            Return typConnection.dbcConnector.ExecSQL(sSQLstring)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return False

    End Function

#End Region


#Region "Misc functions"

    ''' <summary>
    ''' Returns the single bin used by the order's batch details, or -1 when none has a bin, several
    ''' different bins are used, or an error occurs. For example, bins 7 and 7 give 7 because of
    ''' DISTINCT, while bins 7 and 9 give -1.
    ''' </summary>
    Public Shared Function GetOrderBinLocationID(ByVal lStockOrderID As Int64, ByVal typConnection As clsConnectionVars) As Int64

        Try
            Dim sSQLstring As String = ""
            Dim dsdataset As DataSet

            sSQLstring = "SELECT DISTINCT BinLocationID FROM StockOrderBatchDetail WHERE StockOrderID = " & lStockOrderID
            sSQLstring &= " AND BinLocationID > 0 "
            dsdataset = typConnection.dbcConnector.GetDataSet(sSQLstring)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsdataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return -1

                Case DBConnector.TrueFalseErrorType.True

                Case DBConnector.TrueFalseErrorType.False
                    ' More than one distinct bin means there is no single bin for the order.
                    If dsdataset.Tables(0).Rows.Count > 1 Then Return -1
                    Return CLng(dsdataset.Tables(0).Rows(0).Item("BinLocationID"))

                Case Else

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return -1

    End Function

    ''' <summary>
    ''' Links each package to the order with one INSERT per package through ExecTransaction,
    ''' stopping at the first failure. An empty list returns False.
    ''' </summary>
    Public Shared Function SaveStockOrderPackages(ByVal lStockOrderID As Int64, _
                                        ByVal lstPackages As List(Of cls_WMS_Package), _
                                        ByVal typConnection As clsConnectionVars) As Boolean

        Try

            Dim sSQLstring As String = ""
            Dim bResult As Boolean

            For i As Integer = 0 To lstPackages.Count - 1

                sSQLstring = "INSERT INTO StockOrderPackage(StockOrderID, PackageID)"
                sSQLstring &= " VALUES(" & lStockOrderID & ", " & lstPackages(i).ID & ")"

                bResult = typConnection.dbcConnector.ExecTransaction(sSQLstring)

                If bResult = False Then Exit For
            Next i

            Return bResult
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Releases the stock order record lock, resolving the lock type from parameters on every call
    ''' rather than using the cached _lLockTypeID.
    ''' </summary>
    Public Shared Sub UnlockStockOrder(ByVal lStockOrderID As Int64, ByVal typConnection As clsConnectionVars)
        Try
            Dim lClientRef As Int64

            lClientRef = typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE",
                                                                 ManageParameters.SearchParam_Types.NumField1,
                                                                 59,
                                                                 ManageParameters.SearchParam_SortByTypes.ID)

            clsRecordLock.UnLockRecord(lClientRef, lStockOrderID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Returns an INNER JOIN fragment to append to a query over WMS_ProdWHBatchBin. It restricts
    ''' that query to bin rows that match this order's received batches and still hold unpackaged
    ''' quantity (Quantity &lt;&gt; 0). NULL use-by and manufacture dates match only each other.
    ''' </summary>
    Public Shared Function GetSQL_PackageExtraJoins(lStockOrderID As Int64, lPrincipalID As Int64, lWarehouseID As Int64, typConnection As clsConnectionVars) As String

        Dim sSQLString As String = ""

        Try

            sSQLString = "INNER JOIN ( " & vbNewLine
            sSQLString &= GetSQL_UnpackagedStock(lStockOrderID, lPrincipalID, lWarehouseID, typConnection)
            sSQLString &= " ) AS JoinTable ON JoinTable.ProductID = WMS_ProdWHBatchBin.ProductID " & vbNewLine
            sSQLString &= " AND JoinTable.PrincipalID = WMS_ProdWHBatchBin.PrincipalID " & vbNewLine
            sSQLString &= " AND JoinTable.WarehouseID = WMS_ProdWHBatchBin.WarehouseID " & vbNewLine
            sSQLString &= " AND JoinTable.BinLocationID = WMS_ProdWHBatchBin.BinLocationID " & vbNewLine
            sSQLString &= " AND JoinTable.SerialBatch = WMS_ProdWHBatchBin.Serial_Batch " & vbNewLine
            sSQLString &= " AND (JoinTable.UseByDate = WMS_ProdWHBatchBin.UseByDate OR (JoinTable.UseByDate IS NULL AND WMS_ProdWHBatchBin.UseByDate IS NULL)) "
            sSQLString &= " AND (JoinTable.MfgDate = WMS_ProdWHBatchBin.MfgDate OR (JoinTable.MfgDate IS NULL AND WMS_ProdWHBatchBin.MfgDate IS NULL)) "
            sSQLString &= " AND JoinTable.Quantity <> 0 " & vbNewLine


        Catch ex As Exception
            sSQLString = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return sSQLString
    End Function

    ''' <summary>
    ''' For each received batch detail of the order, gives the received stock quantity minus what
    ''' sits in the order's undespatched packages with the same product, batch, grade, dates and
    ''' bin. A package bin of 0 matches any bin. For example, received 40 and packaged 15 gives 25,
    ''' and nothing packaged gives 40 through ISNULL.
    ''' </summary>
    Public Shared Function GetSQL_UnpackagedStock(lStockOrderID As Int64, lPrincipalID As Int64, lWarehouseID As Int64, typConnection As clsConnectionVars) As String

        Dim sSQLString As String = ""

        Try
            sSQLString = " SELECT "
            sSQLString &= "  StockOrderBatchDetail.SOHQtyReceived - ISNULL(PackLines.Quantity,0) AS Quantity " & vbNewLine
            sSQLString &= ", StockOrderLine.ProductID " & vbNewLine
            sSQLString &= ", " & lWarehouseID & " AS WarehouseID " & vbNewLine
            sSQLString &= ", " & lPrincipalID & " AS PrincipalID " & vbNewLine
            sSQLString &= ", StockOrderBatchDetail.BinLocationID " & vbNewLine
            sSQLString &= ", StockOrderBatchDetail.GradeID " & vbNewLine
            sSQLString &= ", ISNULL(StockOrderBatchDetail.SerialBatch,'') AS SerialBatch " & vbNewLine
            sSQLString &= ", StockOrderBatchDetail.UseByDate " & vbNewLine
            sSQLString &= ", StockOrderBatchDetail.MfgDate " & vbNewLine
            sSQLString &= " FROM StockOrderBatchDetail " & vbNewLine
            sSQLString &= " INNER JOIN StockOrderLine ON StockOrderLine.ID = StockOrderBatchDetail.StockOrderLineID " & vbNewLine
            sSQLString &= " LEFT JOIN ( " & vbNewLine
            sSQLString &= "     SELECT SUM(WMS_PackageLine.Quantity) AS Quantity " & vbNewLine
            sSQLString &= "      , WMS_PackageLine.ProductID " & vbNewLine
            sSQLString &= "      , WMS_PackageLine.SerialBatch " & vbNewLine
            sSQLString &= "      , WMS_PackageLine.GradeID " & vbNewLine
            sSQLString &= "      , WMS_Package.BinLocationID " & vbNewLine
            sSQLString &= "      , WMS_PackageLine.UseByDate " & vbNewLine
            sSQLString &= "      , WMS_PackageLine.MfgDate " & vbNewLine
            sSQLString &= "    FROM StockOrderPackage " & vbNewLine
            sSQLString &= "    INNER JOIN WMS_Package ON (WMS_Package.ID = StockOrderPackage.PackageID AND WMS_Package.IsDespatched = 0) " & vbNewLine
            sSQLString &= "    LEFT JOIN WMS_PackageLine ON WMS_PackageLine.PackageID = WMS_Package.ID " & vbNewLine
            sSQLString &= "    WHERE StockOrderID = " & lStockOrderID & vbNewLine
            sSQLString &= "    GROUP BY WMS_Package.BinLocationID, WMS_PackageLine.ProductID, WMS_PackageLine.SerialBatch "
            sSQLString &= "    , WMS_PackageLine.GradeID, WMS_PackageLine.UseByDate, WMS_PackageLine.MfgDate " & vbNewLine
            sSQLString &= " ) AS PackLines ON PackLines.ProductID = StockOrderLine.ProductID " & vbNewLine
            ' An empty serial batch or grade 0 on the package side matches a NULL in the batch
            ' detail.
            sSQLString &= " AND (PackLines.SerialBatch = StockOrderBatchDetail.SerialBatch  OR (PackLines.SerialBatch = '' AND StockOrderBatchDetail.SerialBatch IS NULL)) " & vbNewLine
            sSQLString &= " AND (PackLines.GradeID = StockOrderBatchDetail.GradeID OR (PackLines.GradeID = 0 AND StockOrderBatchDetail.GradeID IS NULL)) " & vbNewLine
            sSQLString &= " AND (PackLines.UseByDate = StockOrderBatchDetail.UseByDate OR (PackLines.UseByDate IS NULL AND StockOrderBatchDetail.UseByDate IS NULL)) " & vbNewLine
            sSQLString &= " AND (PackLines.MfgDate = StockOrderBatchDetail.MfgDate OR (PackLines.MfgDate IS NULL AND StockOrderBatchDetail.MfgDate IS NULL)) " & vbNewLine
            sSQLString &= " AND (PackLines.BinLocationID = StockOrderBatchDetail.BinLocationID OR PackLines.BinLocationID = 0) " & vbNewLine
            sSQLString &= " WHERE StockOrderBatchDetail.StockOrderID = " & lStockOrderID & vbNewLine
            sSQLString &= " AND StockOrderBatchDetail.SOHQtyReceived > 0 " & vbNewLine


        Catch ex As Exception
            sSQLString = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return sSQLString

    End Function

    ''' <summary>
    ''' Builds an UPDATE that sets or clears ReleaseForReceipt for the listed orders and clears
    ''' their assignment, and when releasing also sets the receipt date. Only orders whose status
    ''' equals the ID for value 1 are changed.
    ''' </summary>
    Public Shared Function GetSQL_AlterReleaseForReceiptFlag(lstStockOrderID As List(Of Int64), _
                                                           bReleaseForReceipt As Boolean, _
                                                           typConnection As clsConnectionVars, _
                                                           ByVal dteReceiptDate As Date) As String
        Dim sSQLString As String = ""
        Try

            sSQLString &= " UPDATE StockOrder "
            sSQLString &= "   SET ReleaseForReceipt = " & clsCommonFunctions.BooleanToYesNo(bReleaseForReceipt, typConnection)
            sSQLString &= "     , AssignedToID = 0 "
            If bReleaseForReceipt Then sSQLString &= ", ReceiptDate = " & typConnection.dbcConnector.Date2SQL(dteReceiptDate)
            sSQLString &= "     , LastUpdated = GetDate() "
            ' IDs are joined into a comma list, so IDs 4 and 9 give IN(4,9).
            sSQLString &= " WHERE ID IN(" & String.Join(",", lstStockOrderID) & ")"
            sSQLString &= " AND   StatusID = " & clsParamVar.GetID(typConnection, "STOCK_ORDER_STATUS", 1)

        Catch ex As Exception
            sSQLString = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return sSQLString
    End Function

    ''' <summary>
    ''' Changes the release flag after one guard: un-releasing is refused with a message if any
    ''' listed order is assigned, and releasing skips the guard. A query error in the guard is
    ''' reported, but the update still goes ahead.
    ''' </summary>
    Public Shared Function AlterReleaseForReceiptFlag(lstStockorderID As List(Of Int64), _
                                                      bReleaseForReceipt As Boolean, _
                                                      typConnection As clsConnectionVars, _
                                                      ByVal dteReceiptDate As Date) As Boolean
        Try
            Dim SQLString As String = ""
            ' We can only change the flag if the order hasn't been assigned
            If bReleaseForReceipt = False Then
                SQLString &= " SELECT TOP 1 ID "
                SQLString &= " FROM StockOrder "
                SQLString &= " WHERE ID IN (" & String.Join(",", lstStockorderID) & ")"
                SQLString &= " AND   AssignedToID > 0 "

                Dim dsData As DataSet = typConnection.dbcConnector.GetDataSet(SQLString)
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)

                    Case DBConnector.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                    Case DBConnector.TrueFalseErrorType.True
                        'Nothing to do.

                    Case DBConnector.TrueFalseErrorType.False
                        typConnection.chlHandler.MLMsg_Handler("UpdateReleaseForReceiptFlag_1", MsgBoxStyle.Exclamation)
                        Return False

                End Select
            End If


            SQLString = GetSQL_AlterReleaseForReceiptFlag(lstStockorderID, bReleaseForReceipt, typConnection, dteReceiptDate)

            Dim bResult As Boolean = typConnection.dbcConnector.ExecSQL(SQLString)

            ' A failed update reports the connector's recorded error and returns False.
            If bResult = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

            Return bResult
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Writes only the instructions, charge type and pickup date of one order through
    ''' ExecTransaction. It returns that result, or False after an exception.
    ''' </summary>
    Public Shared Function UpdateSharedConsignmentFields(lStockOrderID As Int64, _
                                                         sInstructions As String, _
                                                         lChargeTypeID As Int64, _
                                                         typConnection As clsConnectionVars, _
                                                         dtePickupDate As Date) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim sSQLString As String = ""

            sSQLString &= " UPDATE StockOrder " & vbNewLine

            sSQLString &= "   SET Instructions = " & typConnection.dbcConnector.Str2SQL(sInstructions) & vbNewLine
            sSQLString &= ", ChargeTypeID = " & lChargeTypeID
            sSQLString &= ", PickupDate = " & typConnection.dbcConnector.Date2SQL(dtePickupDate) & vbNewLine

            sSQLString &= " WHERE ID = " & lStockOrderID

            bResult = typConnection.dbcConnector.ExecTransaction(sSQLString)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Sets _ChargeTypePricingCodeID from the CHARGE_TYPE_FEATURES parameter for the order's charge
    ''' type. The result is 0 when no charge type is set or the value is not numeric, because Val
    ''' yields 0 for text.
    ''' </summary>
    Public Shared Sub PopulateChargeType(typStockOrder As cls_StockOrder, typConnection As clsConnectionVars)
        Try
            Dim lPricingCode As Int64
            Dim sPricingCode As String

            ' Reset first so that an order without a charge type never keeps a code from an
            ' earlier call.
            typStockOrder._ChargeTypePricingCodeID = 0
            If typStockOrder.ChargeTypeID <= 0 Then Exit Sub

            sPricingCode = clsParamVar.GetValue(typConnection, "CHARGE_TYPE_FEATURES", ManageParameters.ReturnTypes.ID, typStockOrder.ChargeTypeID).ToString
            lPricingCode = CLng(Val(sPricingCode))
            typStockOrder._ChargeTypePricingCodeID = lPricingCode
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Sub

#End Region

End Class
