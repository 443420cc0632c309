' Drains a table of queued server jobs and applies each one to the warehouse records it refers to.
' ProcessQueue reads every unsuspended row, oldest LogWhen first, and hands it to ProcessEntry.
' ProcessEntry flags the row as processing and picks a handler by reference type, then deletes the
' row on success or records the attempt, the error text and a possible suspension. Handlers read
' staging tables keyed by the row's ReferenceID and rebuild the target document through generated
' SQL and stored procedures, inside a transaction held by the connector in typConnection; most
' then clear their staging rows. Several handlers add entries to one list that ProcessQueue
' returns for repricing.
Imports CentralHandlerLibrary
Imports DBConnector
Imports ManageParameters
Imports CommonLibrary

''' <summary>
''' All members are Shared and nothing is kept between calls. Every database call goes through
''' typConnection, whose connector also holds the transaction that the handlers begin, commit and
''' roll back, so handlers sharing one connection share that transaction state.
''' </summary>
Public Class clsServerQueue
#Region "Enums"

    ''' <summary>
    ''' ActionEnum values for customer order rows. Pick and part pick both go through
    ''' ProcessCustomerOrderPick, which branches on them to decide which staged lines are written
    ''' and which final status the order gets. Despatch rows are the ones the pick handler queues
    ''' itself when auto despatch is on.
    ''' </summary>
    Private Enum eCustomerOrderStockAction
        PickCustOrder = 1
        PartPickCustOrder = 21
        Despatch = 3
    End Enum
    ''' <summary>
    ''' ActionEnum values for bulk pick slip rows. Only PartPickCustOrderBulk is tested for the
    ''' part-pick behaviour, so any other value takes the full-pick path in
    ''' ProcessCustomerOrderBulkPick. Only PickCustOrderBulk itself receives the final Picked status
    ''' there.
    ''' </summary>
    Private Enum eCustomerOrderBulkPickStockAction
        PickCustOrderBulk = 22
        PartPickCustOrderBulk = 23
    End Enum
    ''' <summary>
    ''' ActionEnum values for stock order rows. ProcessReceipt tests only for Receive: Receive posts
    ''' stock transactions, while PartReceive, or any other value, takes the branch that saves lines
    ''' and returns the order to Entered.
    ''' </summary>
    Private Enum eStockReceiptAction
        Receive = 1
        PartReceive = 2
    End Enum

#End Region


#Region "ServerQueue"

    ''' <summary>
    ''' Builds one queue object from row iRow of the first table of a query result. An empty or
    ''' failed result gives back a fresh, unfilled cls_ServerQueue rather than Nothing, and a failed
    ''' result is also reported through the handler. Callers detect the no-row case from the
    ''' unfilled fields, such as an ID still at its default.
    ''' </summary>
    Public Shared Function Populate_ServerQueue(ByVal dtsDataset As DataSet, typConnection As clsConnectionVars,
   Optional ByVal iRow As Integer = 0) As cls_ServerQueue
        Dim typServerQueue As New cls_ServerQueue

        Try
            ' DatasetIsEmpty answers in three states: True for no rows, False for at least one
            ' row, and Error when the query itself failed. On Error, the connector's stored
            ' exception is what gets reported.
            Dim eIsEmpty As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If eIsEmpty <> TrueFalseErrorType.Error Then
                If eIsEmpty = TrueFalseErrorType.False Then
                    typServerQueue = Populate_ServerQueue(dtsDataset.Tables(0).Rows(iRow), typConnection)
                End If

            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typServerQueue
    End Function

    ''' <summary>
    ''' Copies one ServerQueue row into a cls_ServerQueue, column by column, using the same columns
    ''' that GetSQL_ServerQueue selects. A conversion failure is reported and the partly filled
    ''' object is still returned, so fields after the failing column keep their defaults.
    ''' </summary>
    Public Shared Function Populate_ServerQueue(ByVal rowServerQueue As DataRow, typConnection As clsConnectionVars) As cls_ServerQueue
        Dim typServerQueue As New cls_ServerQueue
        Try
            With rowServerQueue
                typServerQueue.ID = CLng(.Item("ID"))
                typServerQueue.ReferenceTypeEnum = CType(.Item("ReferenceTypeEnum"), eServerQueueReferenceType)
                typServerQueue.ReferenceID = CLng(.Item("ReferenceID"))
                typServerQueue.UserID = CLng(.Item("UserID"))
                ' LogWhen is the only column checked for DBNull; when it is null it stays at the
                ' Date default. A null in any other column throws on its cast and ends the copy.
                If IsDBNull(.Item("LogWhen")) = False Then
                    typServerQueue.LogWhen = CDate(.Item("LogWhen"))
                End If
                typServerQueue.ActionEnum = CInt(.Item("ActionEnum"))
                typServerQueue.CurrentlyProcessing = CType(.Item("CurrentlyProcessing"), YesNoType)
                typServerQueue.NumberAttempts = CInt(.Item("NumberAttempts"))
                typServerQueue.SuspendedFlag = CType(.Item("SuspendedFlag"), YesNoType)
                typServerQueue.PrinterAreaID = CLng(.Item("PrinterAreaID"))
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typServerQueue
    End Function

    ''' <summary>
    ''' Returns the statement that removes one queue row by its ID, or an empty string if building
    ''' it fails. For an ID of 42 the text is ' DELETE [ServerQueue]  WHERE  [ID] = 42'.
    ''' </summary>
    Public Shared Function GetSQL_Delete_ServerQueue(ByVal typServerQueue As cls_ServerQueue, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [ServerQueue] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typServerQueue.ID

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            sSQL = ""
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Returns the SELECT for every ServerQueue column, with sCondition attached unchanged after
    ''' the FROM. The caller must supply the leading space and keyword, as GetServerQueue does with
    ''' ' WHERE [ID] = ...'. With the default empty condition the query reads the whole table.
    ''' </summary>
    Public Shared Function GetSQL_ServerQueue(typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""

        Try

            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [ReferenceTypeEnum] "
            sSQL += ", [ReferenceID] "
            sSQL += ", [UserID] "
            sSQL += ", [LogWhen] "
            sSQL += ", [ActionEnum] "
            sSQL += ", [CurrentlyProcessing] "
            sSQL += ", [NumberAttempts] "
            sSQL += ", [SuspendedFlag] "
            sSQL += ", [PrinterAreaID] "
            sSQL += " FROM [ServerQueue] "

            sSQL += sCondition

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            sSQL = ""
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Looks up one queue row by primary key by passing a WHERE clause to the string overload. An
    ''' unknown ID yields the unfilled object that Populate_ServerQueue returns for an empty result.
    ''' </summary>
    Public Shared Function GetServerQueue(ByVal lServerQueueID As Long, typConnection As clsConnectionVars) As cls_ServerQueue
        Dim typServerQueue As New cls_ServerQueue
        Try

            ' The ID is written straight into the clause, so an lServerQueueID of 42 becomes '
            ' WHERE [ID] = 42'.
            typServerQueue = GetServerQueue(" WHERE [ID] = " & lServerQueueID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typServerQueue
    End Function

    ''' <summary>
    ''' Runs the query built from sSearchClause and maps only the first returned row, so a clause
    ''' matching several rows drops the rest without notice.
    ''' </summary>
    Public Shared Function GetServerQueue(ByVal sSearchClause As String, typConnection As clsConnectionVars) As cls_ServerQueue
        Dim typServerQueue As New cls_ServerQueue
        Try
            Dim strSQL As String = ""
            strSQL = clsServerQueue.GetSQL_ServerQueue(typConnection, sSearchClause)
            typServerQueue = clsServerQueue.Populate_ServerQueue(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typServerQueue
    End Function

    ''' <summary>
    ''' Tells whether any queue row refers to the given document type and ID. Every path other than
    ''' an empty result returns True, including a failed query and an exception. A caller that
    ''' avoids queuing a document twice therefore also holds back when the check itself cannot be
    ''' made.
    ''' </summary>
    Public Shared Function IsDocumentInQueue(eDocumentType As eServerQueueReferenceType, lDocumentID As Long, typConnection As clsConnectionVars) As Boolean

        Try
            Dim strSQL As String = ""
            strSQL = "SELECT ID FROM ServerQueue" &
                 " WHERE ReferenceTypeEnum = " & CInt(eDocumentType) &
            " AND ReferenceID = " & lDocumentID
            Dim dtsCheck As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

            ' Case Else covers any other DatasetIsEmpty value and, like Error, answers True.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsCheck)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return True
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
                Case Else
                    Return True
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return True
        End Try
    End Function

#End Region


    ''' <summary>
    ''' Processes every unsuspended queue row once and returns the entries that handlers flagged for
    ''' repricing. The query does not filter on CurrentlyProcessing, and the rows are read once up
    ''' front. Rows inserted while the loop runs, such as despatch rows queued after a pick, are
    ''' left for the next call. A failed read is reported and an empty list is returned.
    ''' </summary>
    Public Shared Function ProcessQueue(typConnection As clsConnectionVars) As List(Of cls_ServerQueue)
        Dim lstRePriceList As New List(Of cls_ServerQueue)

        Try
            Dim sSQL As String = ""
            ' Ascending LogWhen makes the oldest queued job run first.
            sSQL = "SELECT * FROM ServerQueue" &
                     " WHERE SuspendedFlag = 0 " &
                     " ORDER BY LogWhen ASC "
            Dim dtsQueue As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsQueue)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case TrueFalseErrorType.False


                    For Each rowQueueEntry As DataRow In dtsQueue.Tables(0).Rows
                        Dim typServerQueue As cls_ServerQueue = Populate_ServerQueue(rowQueueEntry, typConnection)

                        ' ProcessEntry catches its own exceptions, so one bad row does not stop
                        ' the rest of the batch. lstRePriceList is the same list for every row and
                        ' grows across the whole run.
                        ProcessEntry(typServerQueue, typConnection, lstRePriceList)
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstRePriceList
    End Function

    ''' <summary>
    ''' Runs one queue row end to end: flags it as processing, sends it to the handler for its
    ''' ReferenceTypeEnum, then deletes the row on success or updates its retry fields on failure. A
    ''' reference type with no Case here leaves bSuccess False, so such rows are treated as failures
    ''' and are suspended after enough passes.
    ''' </summary>
    Private Shared Sub ProcessEntry(typServerQueue As cls_ServerQueue, typConnection As clsConnectionVars, ByVal lstRePriceList As List(Of cls_ServerQueue))
        Dim bSuccess As Boolean
        Dim sSQL As String
        Dim iMaxRetries As Integer
        Try
            sSQL = ""

            ' The processing flag is set before the handler runs. Every exit from this method
            ' either deletes the row or resets the flag to No.
            typConnection.dbcConnector.ExecSQL("UPDATE ServerQueue" &
                                      " SET CurrentlyProcessing = " & YesNoType.Yes &
                                      " WHERE ID  = " & typServerQueue.ID)
            Select Case typServerQueue.ReferenceTypeEnum
                Case eServerQueueReferenceType.CustomerOrder
                    bSuccess = ProcessCustomerOrder(typServerQueue, typConnection, lstRePriceList)

                Case eServerQueueReferenceType.StockOrder
                    bSuccess = ProcessReceipt(typServerQueue, typConnection, lstRePriceList)

                Case eServerQueueReferenceType.CustomerOrderBulkPick
                    bSuccess = ProcessCustomerOrderBulkPick(typServerQueue, typConnection, lstRePriceList)

                Case eServerQueueReferenceType.LabelVerification
                    bSuccess = ProcessLabelVerification(typServerQueue, typConnection)

                Case eServerQueueReferenceType.ReallocateReservations
                    bSuccess = ProcessReAllocateReservations(typServerQueue, typConnection, lstRePriceList)

                Case eServerQueueReferenceType.PurchaseOrder
                    bSuccess = ProcessPurchaseOrder(typServerQueue, typConnection)
            End Select

            ' Success removes only the queue row itself; staging tables are left to the handlers.
            If bSuccess = True Then
                typConnection.dbcConnector.ExecSQL("DELETE FROM ServerQueue" &
                                           " WHERE ID  = " & typServerQueue.ID)

            Else
                'incremement the tries counter
                typServerQueue.NumberAttempts += 1
                ' The retry limit is read from client preferences only from the second failure on.
                ' On the first failure iMaxRetries stays 0 and is then defaulted to 3. That
                ' default has no effect on the first failure, because suspension also needs
                ' NumberAttempts above 1.
                If typServerQueue.NumberAttempts > 1 Then
                    iMaxRetries = CInt(clsClientPreferences.GetClientPrefDefaultID("MAX_NUMBER_SERVER_RETRIES", typConnection))
                End If
                ' A preference of zero, a negative value, or a preference that could not be read
                ' falls back to a limit of 3.
                If iMaxRetries < 1 Then iMaxRetries = 3

                sSQL = "UPDATE ServerQueue" &
                       " SET CurrentlyProcessing = " & YesNoType.No &
                       ", NumberAttempts = " & typServerQueue.NumberAttempts
                ' Suspension comes when attempts minus one reaches the limit. With a limit of 3,
                ' the count goes 1, 2, 3 without suspension; the fourth failure gives 4 - 1 >= 3,
                ' so SuspendedFlag is set. ProcessQueue then never selects the row again until the
                ' flag is cleared.
                If typServerQueue.NumberAttempts - 1 >= iMaxRetries And typServerQueue.NumberAttempts > 1 Then
                    sSQL &= ", SuspendedFlag = " & YesNoType.Yes
                End If
                ' LastError receives the handler's accumulated message history, passed through
                ' Str2SQL to become a SQL string value.
                sSQL &= ", LastError = " & typConnection.dbcConnector.Str2SQL(typConnection.chlHandler.GetMessageHistory)
                sSQL &= "WHERE ID  = " & typServerQueue.ID
                typConnection.dbcConnector.ExecSQL(sSQL)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' If anything above throws, only the processing flag is reset. NumberAttempts is not
            ' increased and the row is not suspended, so it is simply retried on the next pass.
            typConnection.dbcConnector.ExecSQL("UPDATE ServerQueue" &
                                           " SET CurrentlyProcessing = " & YesNoType.No &
                                           " WHERE ID  = " & typServerQueue.ID)
        End Try
    End Sub


#Region "Customer Orders"


    ''' <summary>
    ''' Chooses the customer order work by ActionEnum. Pick and part pick share one handler, and the
    ''' row goes on the reprice list only when the pick succeeded and reported charges or shipments.
    ''' Despatch goes to DespatchCustOrder. Any other action value falls through to False, which
    ''' ProcessEntry counts as a failed attempt.
    ''' </summary>
    Private Shared Function ProcessCustomerOrder(typServerQueue As cls_ServerQueue, typConnection As clsConnectionVars, ByVal lstRePriceList As List(Of cls_ServerQueue)) As Boolean
        Try

            Select Case typServerQueue.ActionEnum
                Case eCustomerOrderStockAction.PickCustOrder, eCustomerOrderStockAction.PartPickCustOrder
                    Dim bRePriceOrder As Boolean
                    Dim bSuccess As Boolean = ProcessCustomerOrderPick(typServerQueue, typConnection, bRePriceOrder)

                    If bRePriceOrder = True And bSuccess = True Then
                        lstRePriceList.Add(typServerQueue)
                    End If

                    Return bSuccess
                Case eCustomerOrderStockAction.Despatch
                    Return DespatchCustOrder(typServerQueue, typConnection)
                Case Else

            End Select



            Return False
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function


#Region "Pick"

    ''' <summary>
    ''' Turns the staged result of a customer order pick into saved order data. It validates the
    ''' staged header, loads the staged batch lines against live stock, and collects trace-out
    ''' batches, charges and shipments. It then builds one SQL batch that undoes any earlier pick
    ''' and rewrites batch lines, charges, shipments and status. That batch, the commitment update
    ''' and the product batch replacement run in one transaction. After commit the staging rows are
    ''' deleted and, when configured, a despatch row is queued. bRePriceOrder is set True when
    ''' charges or shipments exist.
    ''' </summary>
    Private Shared Function ProcessCustomerOrderPick(typServerQueue As cls_ServerQueue, typConnection As clsConnectionVars, ByRef bRePriceOrder As Boolean) As Boolean


        Try
            Dim sSQL As New Text.StringBuilder

            Dim dtsQueue As DataSet

            Dim rowOrder As DataRow = Nothing
            Dim dtsLines As DataSet
            Dim dtsCharges As DataSet

            Dim lOrderID As Long
            Dim bLineHasBeenPicked As Boolean
            Dim lstProductBatches As New List(Of cls_WMS_ProductBatch)
            Dim typProdWHBatchBin As New cls_WMS_ProdWHBatchBin
            Dim dtsShipments As DataSet

            lOrderID = typServerQueue.ReferenceID
            sSQL.AppendLine("SELECT ServerCustomerOrderPick.*")
            sSQL.AppendLine(", CustomerOrder.PrincipalID, CustomerOrder.WarehouseID, CustomerOrder.OperationalStatusID, CustomerOrder.CustomerID, CustomerOrder.DestinationID")
            sSQL.AppendLine(" FROM ServerCustomerOrderPick ")
            sSQL.AppendLine("INNER JOIN CustomerOrder ON CustomerOrder.ID = ServerCustomerOrderPick.CustomerOrderID ")
            sSQL.AppendLine("WHERE ServerCustomerOrderPick.CustomerOrderID = " & lOrderID)

            dtsQueue = typConnection.dbcConnector.GetDataSet(sSQL.ToString)


            ' A query failure stops the pick. A full pick with no staged header also stops, with a
            ' logged error naming the order.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsQueue) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            ElseIf typConnection.dbcConnector.DatasetIsEmpty(dtsQueue) = TrueFalseErrorType.True And typServerQueue.ActionEnum = eCustomerOrderStockAction.PickCustOrder Then

                'end here as header doens't exist
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, New Exception("Unable to find header pick information for Order ID " & lOrderID), MsgBoxStyle.Critical)
                Return False
            Else
                ' rowOrder carries the staged header columns together with the order's principal,
                ' warehouse, status, customer and destination. Those values are read from it
                ' throughout the rest of the method.
                rowOrder = dtsQueue.Tables(0).Rows(0)
                'stop here if a full pick when already picked/despatched
                If typServerQueue.ActionEnum = eCustomerOrderStockAction.PickCustOrder Then
                    ' The order's status ID is mapped to its physical-status enum through the
                    ' parameter's NumField1. Only a full pick is checked, so a part pick may be
                    ' posted over an order in any status. Returning False counts as a failed
                    ' attempt, so a repeated pick of a finished order is eventually suspended
                    ' rather than deleted.
                    Select Case clsParamVar.GetEnum(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", CLng(rowOrder.Item("OperationalStatusID")), ReturnTypes.NumField1, False)
                        Case eCustOrdPhysicalStatus.Despatched, eCustOrdPhysicalStatus.Delivered, eCustOrdPhysicalStatus.Picked
                            'throw error
                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, New Exception("Unable pick Customer Order ID " & lOrderID & " as it has already been picked"), MsgBoxStyle.Critical)

                            Return False
                        Case eCustOrdPhysicalStatus.Cancelled

                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, New Exception("Unable pick Customer Order ID " & lOrderID & " as it has been cancelled"), MsgBoxStyle.Critical)
                            Return False
                    End Select
                End If


            End If
            sSQL.Clear()

            'get pick lines
            sSQL.AppendLine("SELECT ServerCustomerOrderPickBatches.*, CustomerOrderLine.ProductID, ISNULL(WMS_ProdWHBatchBin.SOHQty,0) AS SOHQty FROM ServerCustomerOrderPickBatches")

            'join on the full batch + product + warehouse + bin combination
            sSQL.AppendLine("INNER JOIN CustomerOrderLine ON CustomerOrderLine.ID = ServerCustomerOrderPickBatches.CustomerOrderLineID ")
            ' The stock join is a LEFT JOIN, so a line whose batch has no matching stock record is
            ' still returned, with SOHQty reported as 0 by the ISNULL above. That zero is what
            ' later lets the create-serial branch fire.
            sSQL.AppendLine("LEFT JOIN WMS_ProdWHBatchBin ON (WMS_ProdWHBatchBin.PrincipalID = " & rowOrder.Item("PrincipalID"))
            sSQL.AppendLine("AND WMS_ProdWHBatchBin.ProductID = CustomerOrderLine.ProductID")
            sSQL.AppendLine("AND WMS_ProdWHBatchBin.WarehouseID = " & rowOrder.Item("WarehouseID"))
            sSQL.AppendLine("AND WMS_ProdWHBatchBin.Serial_Batch = ServerCustomerOrderPickBatches.SerialBatch")

            ' Null dates on either side are replaced with the same fixed date before comparing,
            ' because in SQL NULL = NULL is not true. Without this, a batch with no dates would
            ' never match its stock record.
            sSQL.AppendLine("AND ISNULL(WMS_ProdWHBatchBin.UseByDate ,'1900-01-01') =  ISNULL(ServerCustomerOrderPickBatches.UseByDate, '1900-01-01')")
            sSQL.AppendLine("AND ISNULL(WMS_ProdWHBatchBin.MfgDate ,'1900-01-01') =  ISNULL(ServerCustomerOrderPickBatches.MfgDate, '1900-01-01') ")

            sSQL.AppendLine("AND WMS_ProdWHBatchBin.BinLocationID = ServerCustomerOrderPickBatches.BinLocationID")
            sSQL.AppendLine("AND WMS_ProdWHBatchBin.GradeID = ServerCustomerOrderPickBatches.GradeID)")

            ' Rows with CreateSerial 0 sort ahead of rows flagged 1, and ID keeps the staged order
            ' within each group.
            sSQL.AppendLine(" WHERE ServerCustomerOrderPickBatches.CustomerOrderID = " & lOrderID)
            'Allows us to sort any lines with stock removal due to swaps first, so we do the stock move before any later add
            '/back into the same bin locaion or clashing serials occur.
            sSQL.AppendLine(" ORDER BY ServerCustomerOrderPickBatches.CreateSerial, ServerCustomerOrderPickBatches.ID ")

            dtsLines = typConnection.dbcConnector.GetDataSet(sSQL.ToString)


            ' A staged pick with no lines returns False without a message, which ProcessEntry
            ' treats as a failed attempt.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsLines) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            ElseIf typConnection.dbcConnector.DatasetIsEmpty(dtsLines) = TrueFalseErrorType.True Then
                'end here as lines don't exist
                Return False
            End If

            'get an intial order view
            Dim dtvOrderLines As New DataView(dtsLines.Tables(0))

            'get outbound trace
            If GetCustomerOrderPickTraceOutBatches(typServerQueue, lstProductBatches, typConnection) = False Then
                Return False
            End If

            'get extra charges
            dtsCharges = typConnection.dbcConnector.GetDataSet("SELECT * FROM ServerCustomerOrderPickCharges WHERE CustomerOrderID = " & lOrderID)
            ' Charges and shipments may be empty; only a failed query stops the pick here. The
            ' trace-out batches gathered just before are held in lstProductBatches and are written
            ' only after the main batch succeeds.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsCharges) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            End If

            'Get shipment details 
            dtsShipments = typConnection.dbcConnector.GetDataSet("SELECT * FROM ServerCustomerOrderPickShipment WHERE CustomerOrderID = " & lOrderID)
            If typConnection.dbcConnector.DatasetIsEmpty(dtsShipments) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            End If

            'rollback any order
            sSQL.Clear()
            ' The batch starts by undoing any earlier pick of this order, so running the same
            ' staged pick again rewrites the order instead of adding to it. The rollback procedure
            ' runs first; then batch details carrying shipped or picked quantities are deleted,
            ' along with all of the order's packages.
            sSQL.AppendLine("EXEC dbo.RollbackCustOrder " & lOrderID)
            ' Batch details with both QtyShipped and QtyPicked at 0 survive this delete.
            sSQL.AppendLine(" DELETE FROM CustomerOrderBatchDetail WHERE CustomerOrderID = " & lOrderID & " AND (QtyShipped <> 0 OR QtyPicked <> 0)")
            sSQL.AppendLine("DELETE FROM CustomerOrderPackage WHERE CustomerOrderID = " & lOrderID)
            ' Only a full pick clears QtyShipped on every order line; a part pick leaves those
            ' values as they are.
            If typServerQueue.ActionEnum = eCustomerOrderStockAction.PickCustOrder Then sSQL.AppendLine("UPDATE CustomerOrderLine SET QtyShipped = 0 WHERE CustomerOrderID = " & lOrderID)

            For Each rowBatchLine As DataRow In dtsLines.Tables(0).Rows
                With rowBatchLine
                    ' A part pick writes back every staged line. A full pick writes only lines
                    ' with a non-zero QtyPicked, so staged lines left unpicked are not saved as
                    ' batch details.
                    If typServerQueue.ActionEnum = eCustomerOrderStockAction.PartPickCustOrder Then
                        bLineHasBeenPicked = True
                    Else
                        If .Item("QtyPicked") <> 0 Then
                            bLineHasBeenPicked = True
                        Else
                            bLineHasBeenPicked = False
                        End If
                    End If

                    If bLineHasBeenPicked = True Then

                        ' These edits change only the in-memory row, which feeds the SQL built
                        ' below. Any positive QtyPicked forces PickedFlag to 1. On a full pick a
                        ' picked line ships exactly what was picked, while a part pick keeps the
                        ' staged QtyShipped.
                        If gcmlFunction.GetValue(.Item("QtyPicked").ToString) > 0 Then .Item("PickedFlag") = "1"

                        If gcmlFunction.GetValue(.Item("PickedFlag").ToString) = 1 And typServerQueue.ActionEnum = eCustomerOrderStockAction.PickCustOrder Then
                            .Item("QtyShipped") = .Item("QtyPicked")
                        End If

                        ' A PickedFlag of -1 is written to the database as 0.
                        If gcmlFunction.GetValue(.Item("PickedFlag").ToString) = -1 Then
                            .Item("PickedFlag") = 0
                        End If

                        'special  type item a create serial being picked so need to create it here on the server before it gets updated on report completion
                        'we cant move stock as whatever bin its supposed to be moved from was not part of the original scan
                        If Val(rowBatchLine.Item("CreateSerial").ToString) = 1 Then
                            ' CreateNewSerial commits its own stock transactions before this
                            ' method opens its transaction, so those stock changes remain even if
                            ' the main batch later fails. It may also change StockBinLocationID in
                            ' this row, which decides whether a move-stock call is added below.
                            If CreateNewSerial(rowBatchLine, rowOrder, typServerQueue.UserID, typConnection, dtvOrderLines) = False Then
                                Return False
                            End If
                        ' Without the CreateSerial flag, a serial is still created when all of
                        ' these hold: the staged bin holds none of this batch (SOHQty 0 or less,
                        ' including no stock record at all), something was picked, a real bin is
                        ' given, the stock was scanned in that same bin, and ALLOW_CREATE_SERIAL
                        ' is Yes. If the stock bin differs, the move-stock call below handles the
                        ' line instead.
                        ElseIf .Item("SOHQty") <= 0 AndAlso .Item("CreateSerial") = 0 And .Item("QtyPicked") > 0 AndAlso Val(rowBatchLine.Item("BinLocationID").ToString) > 0 AndAlso rowBatchLine.Item("StockBinLocationID") = rowBatchLine.Item("BinLocationID") AndAlso clsClientPreferences.GetClientPrefDefaultID("ALLOW_CREATE_SERIAL", typConnection) = clsYesNoVar.Yes(typConnection) Then
                            If CreateNewSerial(rowBatchLine, rowOrder, typServerQueue.UserID, typConnection, dtvOrderLines) = False Then
                                Return False
                            End If
                        End If

                        'check if there is a need to create a batch bin entry for this at this moment (serial passed or is invalid or pick is blind and the input data is corrupt)
                        typProdWHBatchBin = New cls_WMS_ProdWHBatchBin
                        With typProdWHBatchBin
                            .ProductID = CLng(rowBatchLine.Item("ProductID"))
                            .WarehouseID = CLng(rowOrder.Item("WarehouseID"))
                            .BinLocationID = CLng(rowBatchLine.Item("BinLocationID"))
                            .PrincipalID = CLng(rowOrder.Item("PrincipalID"))
                            .BinLocationID = CLng(rowBatchLine.Item("BinLocationID"))
                            .Serial_Batch = CStr(rowBatchLine.Item("SerialBatch"))
                            .GradeID = CLng(rowBatchLine.Item("GradeID"))
                            If IsDBNull(rowBatchLine.Item("UseByDate")) = False Then .UseByDate = CDate(rowBatchLine.Item("UseByDate"))
                            If IsDBNull(rowBatchLine.Item("MFGDate")) = False Then .MfgDate = CDate(rowBatchLine.Item("MFGDate"))
                        End With

                        ' When the stock was scanned in a bin other than the line's bin and
                        ' something was picked, a move-stock procedure call is placed before the
                        ' line's save. Its arguments are: order line, stock bin, picked quantity,
                        ' serial, grade, use-by and manufacture dates (NULL when missing), the
                        ' line's bin and the user.
                        If Val(rowBatchLine.Item("StockBinLocationID").ToString) > 0 AndAlso rowBatchLine.Item("StockBinLocationID") <> rowBatchLine.Item("BinLocationID") AndAlso Val(rowBatchLine.Item("QtyPicked").ToString) > 0 Then
                            sSQL.Append("EXEC dbo.PickCustOrderkMoveStock " & .Item("CustomerOrderLineID") & ", " & .Item("StockBinLocationID") & ", " & .Item("QtyPicked"))
                            sSQL.Append(", " & typConnection.dbcConnector.Str2SQL(.Item("SerialBatch").ToString) & ", " & .Item("GradeID"))
                            If IsDBNull(.Item("UseByDate")) = True Then
                                sSQL.Append(", NULL ")
                            Else
                                sSQL.Append(", " & typConnection.dbcConnector.Date2SQL(CDate(.Item("UseByDate"))))
                            End If
                            If IsDBNull(.Item("MfgDate")) = True Then
                                sSQL.Append(", NULL ")
                            Else
                                sSQL.Append(", " & typConnection.dbcConnector.Date2SQL(CDate(.Item("MfgDate"))))
                            End If

                            sSQL.AppendLine("," & .Item("BinLocationID") & ", " & typServerQueue.UserID)

                        End If

                        ' Every written line becomes one SaveCustOrdBatchLine call. It takes the
                        ' order, order line, serial, ordered, shipped and picked quantities,
                        ' picked flag, bin, grade, both dates, package and scanned flag.
                        ' Statements are separated only by the line breaks the builder adds.
                        sSQL.Append(" EXEC dbo.SaveCustOrdBatchLine " & lOrderID & ", " & .Item("CustomerOrderLineID"))
                        sSQL.Append(", " & typConnection.dbcConnector.Str2SQL(.Item("SerialBatch").ToString) & ", " & .Item("QtyOrdered"))
                        sSQL.Append(", " & .Item("QtyShipped"))
                        sSQL.Append(", " & .Item("QtyPicked"))
                        sSQL.Append(", " & .Item("PickedFlag"))
                        sSQL.Append(", " & .Item("BinLocationID") & ", " & .Item("GradeID") & ", ")
                        If IsDBNull(.Item("UseByDate")) = True Then
                            sSQL.Append(" NULL ")
                        Else
                            sSQL.Append(typConnection.dbcConnector.Date2SQL(CDate(.Item("UseByDate"))))
                        End If

                        If IsDBNull(.Item("MfgDate")) = True Then
                            sSQL.Append(", NULL ")
                        Else
                            sSQL.Append(", " & typConnection.dbcConnector.Date2SQL(CDate(.Item("MfgDate"))))
                        End If

                        sSQL.Append(", " & .Item("PackageID"))
                        sSQL.Append(", " & .Item("ScannedFlag"))
                        sSQL.AppendLine()

                    End If
                End With

            Next rowBatchLine

            ' Any staged charge makes the order need repricing. Each charge becomes one INSERT:
            ' two charge rows, ChargeID 5 with quantity 2 and ChargeID 9 with quantity 1, add two
            ' CustomerOrderExtraCharges rows for this order.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsCharges) = TrueFalseErrorType.False Then
                bRePriceOrder = True
                For Each rowCharge As DataRow In dtsCharges.Tables(0).Rows
                    sSQL.AppendLine("INSERT INTO CustomerOrderExtraCharges(CustomerOrderID, ChargeID, ChargeQuantity, ChargeUOMID)")
                    sSQL.Append("VALUES(" & lOrderID & ", " & rowCharge.Item("ChargeID") & ", " & rowCharge.Item("ChargeQuantity"))
                    sSQL.AppendLine(", " & rowCharge.Item("ChargeUOMID") & ")")
                Next
            End If

            'Insert shipments/set subcontractors

            sSQL.AppendLine(
            GetSQL_SaveCustomerOrderShipmentLines(typConnection, dtsShipments, bRePriceOrder, CLng(rowOrder.Item("CustomerID")), CLng(rowOrder.Item("DestinationID")), lOrderID))

            ' A part pick marks the order PartPicked and unassigned, then adds back reservations
            ' for the stock now recorded against the order.
            If typServerQueue.ActionEnum = eCustomerOrderStockAction.PartPickCustOrder Then
                sSQL.AppendLine(" UPDATE CustomerOrder SET OperationalStatusID = " & clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.PartPicked, ReturnTypes.NumField1, False))
                sSQL.AppendLine(", AssignedToID = 0 ")
                sSQL.AppendLine(", LastUpdated = getdate() ")
                sSQL.AppendLine(" WHERE ID = " & lOrderID)

                ' Sums SOHQtyShipped of this order's batch details per stock record and adds the
                ' total to that record's ReservedQty, ignoring bin -99. For example, two details
                ' on stock record 7 with 3 and 2 units raise its ReservedQty by 5.
                sSQL.AppendLine(" UPDATE WMS_ProdWHBatchBin SET WMS_ProdWHBatchBin.ReservedQty = WMS_ProdWHBatchBin.ReservedQty + Lines.SOHQuantity")
                sSQL.AppendLine(" FROM")
                sSQL.AppendLine(vbTab & "WMS_ProdWHBatchBin")
                sSQL.AppendLine(" INNER JOIN (")
                sSQL.AppendLine(vbTab & "SELECT ")
                sSQL.AppendLine(vbTab & vbTab & "SUM(CustomerOrderBatchDetail.SOHQtyShipped) AS SOHQuantity")
                sSQL.AppendLine(vbTab & vbTab & ", CustomerOrderBatchDetail.ProdWHBatchBinID ")
                sSQL.AppendLine(vbTab & "FROM ")
                sSQL.AppendLine(vbTab & vbTab & "CustomerOrderBatchDetail")
                sSQL.AppendLine(vbTab & "INNER JOIN CustomerOrderLine ON CustomerOrderLine.ID = CustomerOrderBatchDetail.CustomerOrderLineID")
                sSQL.AppendLine(vbTab & "WHERE CustomerOrderBatchDetail.CustomerOrderID = " & lOrderID)
                sSQL.AppendLine(vbTab & "GROUP BY CustomerOrderBatchDetail.ProdWHBatchBinID ")
                sSQL.AppendLine(") AS Lines ON Lines.ProdWHBatchBinID = WMS_ProdWHBatchBin.ID ")
                sSQL.AppendLine(" WHERE WMS_ProdWHBatchBin.BinLocationID <> -99 ")

            Else

                ' A full pick instead copies the staged dispatch bin, and the staged notes when
                ' non-empty, onto the order. It then calls PickCustOrder with the order, the user
                ' and 0.
                sSQL.AppendLine(" UPDATE CustomerOrder SET DispatchBinID = " & rowOrder.Item("DispatchBinID"))
                sSQL.AppendLine(", LastUpdated = getdate() ")

                If rowOrder.Item("Notes").ToString <> "" Then
                    sSQL.AppendLine(", Notes = " & typConnection.dbcConnector.Str2SQL(CStr(rowOrder.Item("Notes"))))
                End If


                sSQL.AppendLine(" WHERE ID = " & lOrderID)

                sSQL.AppendLine(" EXEC dbo.PickCustOrder " & lOrderID & ", " & typServerQueue.UserID & ", 0 ")

            End If

            'do transaction
            Dim bSuccess As Boolean = typConnection.dbcConnector.BeginTransaction()


            'pick the order so the details are successfully populated
            If bSuccess Then bSuccess = typConnection.dbcConnector.ExecSQL(sSQL.ToString)
            ' Commitments are recalculated only after the pick batch has run, and the full pick's
            ' Picked status is written after that.
            If bSuccess Then
                sSQL.Clear()

                'update commitments 
                sSQL.AppendLine(" EXEC dbo.UpdateCustOrdCommitments " & lOrderID)
                If typServerQueue.ActionEnum = eCustomerOrderStockAction.PickCustOrder Then
                    sSQL.AppendLine(" UPDATE CustomerOrder SET OperationalStatusID = " & clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.Picked, ReturnTypes.NumField1, False))
                    sSQL.AppendLine(", LastUpdated = GETDATE() ")
                    sSQL.AppendLine(" WHERE ID = " & lOrderID)
                End If
                bSuccess = typConnection.dbcConnector.ExecSQL(sSQL.ToString)
            End If

            ' Within the same transaction, the order's previous product batches are deleted and
            ' the trace-out list is inserted in their place, so a re-run replaces them rather than
            ' duplicating them.
            If bSuccess Then bSuccess = typConnection.dbcConnector.ExecTransaction("DELETE FROM WMS_ProductBatch WHERE DocumentType = " & eProductBatchDocumentType.CustomerOrder & " AND DocumentID = " & lOrderID)
            If bSuccess Then bSuccess = clsProductBatch.InsertProductBatches(lstProductBatches, typConnection, True)
            If bSuccess Then bSuccess = typConnection.dbcConnector.CommitTransaction

            If bSuccess Then
                ' Staging rows are removed only after commit, through plain ExecSQL calls whose
                ' results are not checked.
                typConnection.dbcConnector.ExecSQL("DELETE FROM ServerCustomerOrderPick WHERE CustomerOrderID = " & lOrderID)
                typConnection.dbcConnector.ExecSQL("DELETE FROM ServerCustomerOrderPickBatches WHERE CustomerOrderID = " & lOrderID)
                typConnection.dbcConnector.ExecSQL("DELETE FROM ServerCustomerOrderPickTraceOut WHERE CustomerOrderID = " & lOrderID)
                typConnection.dbcConnector.ExecSQL("DELETE FROM ServerCustomerOrderPickCharges WHERE CustomerOrderID = " & lOrderID)
                typConnection.dbcConnector.ExecSQL("DELETE FROM ServerCustomerOrderPickShipment WHERE CustomerOrderID = " & lOrderID)
            End If

            'if it's a full pick lets undertake auto despatch
            If bSuccess Then
                ' With AUTO_DESPATCH_ON_PICKCOMPLETE set to Yes, a full pick queues a new
                ' CustomerOrder row with the Despatch action for the same order and user.
                ' ProcessQueue has already read its rows, so this despatch runs on a later pass.
                If clsClientPreferences.GetClientPrefDefaultID("AUTO_DESPATCH_ON_PICKCOMPLETE", typConnection) = clsYesNoVar.Yes(typConnection) Then
                    If typServerQueue.ActionEnum = eCustomerOrderStockAction.PickCustOrder Then
                        sSQL.Clear()
                        sSQL.AppendLine("INSERT INTO ServerQueue(ReferenceTypeEnum, ReferenceID, UserID, LogWhen, ActionEnum)")
                        sSQL.AppendLine("VALUES(" & eServerQueueReferenceType.CustomerOrder & ", " & lOrderID & ", " & typServerQueue.UserID & ", GetDate(), " & eCustomerOrderStockAction.Despatch & ")")
                        bSuccess = typConnection.dbcConnector.ExecSQL(sSQL.ToString)
                    End If

                End If
            End If


            ' Any failure rolls back whatever transaction is still open and reports the
            ' connector's last exception. The Boolean returned is what ProcessEntry uses to delete
            ' or retry the queue row.
            If bSuccess = False Then
                typConnection.dbcConnector.RollbackTransaction()

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

            Return bSuccess


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Asks CreateDefaultEntryIfMissing to make sure a stock record exists for the product,
    ''' warehouse, bin, principal, serial, grade and dates. A result of 0 means it already existed.
    ''' A positive result means one was created, which is logged as a warning and still returns
    ''' True. A negative result means none could be created, which is logged and returns False. An
    ''' exception is reported and falls through to True.
    ''' </summary>
    Private Shared Function ProdWHBatchBin_CreateIfMissing(typProdWHBatchBin As cls_WMS_ProdWHBatchBin, typConnection As clsConnectionVars) As Boolean
        Try
            Dim sMessage As String = ""
            Dim iResult As Long

            'create a valid prod batch bin record if the cleint prefer3ences allows
            iResult = clsProductWarehouseBatchBin.CreateDefaultEntryIfMissing(typProdWHBatchBin, typConnection)
            If iResult = 0 Then
                'all is well just exit
                Return True
            Else
                'something is missing and we cant add it with current client preferences and/or hardcoded rules (eg. no disallowed batch reserve bin must exist)
                'Build reusable text message
                sMessage = " ProdID:" & typProdWHBatchBin.ProductID
                sMessage = sMessage & " PrincipalID:" & typProdWHBatchBin.PrincipalID
                sMessage = sMessage & " BinID:" & typProdWHBatchBin.BinLocationID
                sMessage = sMessage & " WarehouseID:" & typProdWHBatchBin.WarehouseID
                sMessage = sMessage & " SerialBatch:" & typProdWHBatchBin.Serial_Batch
                sMessage = sMessage & " GradeID:" & typProdWHBatchBin.GradeID
                ' Dates in year 1 are the unset Date default and are left out of the message.
                If IsDBNull(typProdWHBatchBin.UseByDate) = False AndAlso typProdWHBatchBin.UseByDate.Year > 1 Then sMessage = sMessage & " UseByDate:" & typProdWHBatchBin.UseByDate
                If IsDBNull(typProdWHBatchBin.MfgDate) = False AndAlso typProdWHBatchBin.MfgDate.Year > 1 Then sMessage = sMessage & " MFGDate:" & typProdWHBatchBin.MfgDate
                If iResult > 0 Then
                    'an entry has been created just log and carry on
                    typConnection.chlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod.Name, "Warning Added BatchBin for Customer Order Picking:" & sMessage)
                ElseIf iResult < 0 Then
                    typConnection.chlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod.Name, "Error, Invalid BatchBin for Picking:" & sMessage)
                    Return False
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' For each staged shipment row, builds an INSERT into OrderShipmentDetail, then one UPDATE
    ''' that sets the order's subcontractor fields. When there are no shipment rows, nothing is
    ''' built and bRePriceOrder is left unchanged. A lookup failure or exception returns a single
    ''' LogCriticalError call in place of all other SQL.
    ''' </summary>
    Private Shared Function GetSQL_SaveCustomerOrderShipmentLines(typConnection As clsConnectionVars, dtsCustOrderShipLines As DataSet, ByRef bRePriceOrder As Boolean, lDebtorID As Long, lSenderReceiverID As Long, lCustomerOrderID As Long) As String
        Dim decPackageWeight As Decimal
        Try
            Dim sSQL As New Text.StringBuilder
            Dim typPkg As cls_Param
            Dim decTotalWeight As Decimal

            If typConnection.dbcConnector.DatasetIsEmpty(dtsCustOrderShipLines) = TrueFalseErrorType.False Then

                bRePriceOrder = True

                For Each ShipLine As DataRow In dtsCustOrderShipLines.Tables(0).Rows

                    ' Package dimensions come from the PACKAGE_TYPE parameter; NumField4,
                    ' NumField5 and NumField6 are written as Length, Width and Height.
                    typPkg = clsParamVar.GetClass(typConnection, "PACKAGE_TYPE", CLng(ShipLine("PackageTypeID")), False)

                    ' PackageWeight is the staged weight divided by the quantity, so a weight of
                    ' 10 over 4 packages gives 2.5. When Qty is 0 the division is skipped, and the
                    ' value from the previous shipment row is used (0 for the first row).
                    If Val(ShipLine("Qty").ToString) > 0 Then decPackageWeight = gcmlFunction.GetValue(CStr(ShipLine("Weight")), 6) / ShipLine("Qty")

                    ' Multiplies the three dimensions by the quantity and divides by 1,000,000;
                    ' for 40 x 30 x 20 and Qty 2 this gives 24,000 x 2 / 1,000,000 = 0.048. By its
                    ' position in the VALUES list, this figure goes into Volume, while the staged
                    ' Weight goes into TotalWeight.
                    decTotalWeight = (typPkg.NumField4 * typPkg.NumField5 * typPkg.NumField6) * ShipLine("Qty") / 1000000

                    sSQL.Append(" INSERT INTO [OrderShipmentDetail] ")
                    sSQL.Append(" ( ")
                    sSQL.Append("  [ReferenceTypeID] ")
                    'Need one shipment line per line
                    sSQL.Append(", [ReferenceID] ")
                    sSQL.Append(", [Qty] ")
                    sSQL.Append(", [PackageTypeID] ")
                    sSQL.Append(", [PackageWeight] ")
                    sSQL.Append(", [TotalWeight] ")
                    sSQL.Append(", [Length] ")
                    sSQL.Append(", [Width] ")
                    sSQL.Append(", [Height] ")
                    sSQL.Append(", [Volume] ")
                    sSQL.AppendLine(" ) ")
                    sSQL.Append("VALUES(")
                    sSQL.Append(eOrderShipmentReferenceID.CustomerOrder)
                    sSQL.Append(", " & ShipLine("CustomerOrderID"))
                    sSQL.Append(", " & ShipLine("Qty"))
                    sSQL.Append(", " & ShipLine("PackageTypeID"))
                    sSQL.Append(", " & decPackageWeight)

                    sSQL.Append(", " & ShipLine("Weight"))
                    sSQL.Append(", " & typPkg.NumField4)
                    sSQL.Append(", " & typPkg.NumField5)
                    sSQL.Append(", " & typPkg.NumField6)
                    sSQL.Append(", " & decTotalWeight)

                    sSQL.AppendLine(")")


                Next ShipLine

                'get subcontractor (if any)
                Dim strSQL As String = ""
                Dim dtsSubcon As DataSet

                ' The subcontractor query is narrowed by a WHERE appended to the returned SQL, so
                ' only default entries for this debtor and destination are considered.
                strSQL = clsCustomerOrderShipmentDetail.GetSQL_GetDefaultSubcontractor(lDebtorID, lSenderReceiverID, typConnection)
                strSQL = strSQL & " WHERE [Default] = 1"
                dtsSubcon = typConnection.dbcConnector.GetDataSet(strSQL)

                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsSubcon)
                    Case TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        Return "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
                    ' When default entries exist, the first row supplies the subcontractor and
                    ' both account IDs.
                    Case TrueFalseErrorType.False
                        sSQL.Append("UPDATE CustomerOrder SET ")
                        sSQL.Append(" SubcontractorID = " & dtsSubcon.Tables(0).Rows(0).Item("ID"))
                        sSQL.Append(", SubcontractorChargeAccountID = " & dtsSubcon.Tables(0).Rows(0).Item("ChargeAccountID"))
                        sSQL.Append(", SubcontractorCalcAccountID = " & dtsSubcon.Tables(0).Rows(0).Item("CalculateAccountID"))
                        sSQL.AppendLine("WHERE ID = " & lCustomerOrderID)


                    ' With no matching entry, DEFAULT_SUBCONTRACTOR supplies the subcontractor and
                    ' DEFAULT_CHARGE_ACCOUNT fills both the charge and the calculation account.
                    Case TrueFalseErrorType.True
                        'get default subcontractor from client preferences
                        sSQL.Append("UPDATE CustomerOrder SET ")
                        sSQL.Append(" SubcontractorID = " & clsClientPreferences.GetClientPrefDefaultID("DEFAULT_SUBCONTRACTOR", typConnection))
                        sSQL.Append(", SubcontractorChargeAccountID = " & clsClientPreferences.GetClientPrefDefaultID("DEFAULT_CHARGE_ACCOUNT", typConnection))
                        sSQL.Append(", SubcontractorCalcAccountID = " & clsClientPreferences.GetClientPrefDefaultID("DEFAULT_CHARGE_ACCOUNT", typConnection))
                        sSQL.AppendLine(" WHERE ID = " & lCustomerOrderID)

                End Select

            End If
            Return sSQL.ToString


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
        End Try

    End Function

    ''' <summary>
    ''' Makes stock available for a picked serial that the warehouse does not hold where expected.
    ''' If stock of the same product, serial and grade exists in the warehouse, the row's
    ''' StockBinLocationID is pointed at its bin and nothing is posted. Otherwise another stock
    ''' record is found to swap with. One-unit transactions then take that unit out and put the
    ''' picked serial into the line's bin, in their own transaction. On success, the row's
    ''' StockBinLocationID is set equal to its BinLocationID.
    ''' </summary>
    Private Shared Function CreateNewSerial(rowBatchDetail As DataRow, rowOrder As DataRow, lUserID As Long, typConnection As clsConnectionVars, dtvOrderLines As DataView) As Boolean
        Dim bLocationSwap As Boolean
        Dim lBinLocationID As Long
        Dim lSwapFromBinID As Long
        Try
            Dim sSQL As New System.Text.StringBuilder

            Dim dtsStock As DataSet
            Dim lstStockTrans As New List(Of cls_WMS_StockTransaction)
            Dim typStockTrans As cls_WMS_StockTransaction = Nothing
            Dim rowStock As DataRow
            Dim bSuccess As Boolean
            ' Every stock transaction posted here carries the CREATE_SERIAL_REASON preference as
            ' its reason and the product's stock-on-hand unit as its UOM.
            Dim lReason As Long = clsClientPreferences.GetClientPrefDefaultID("CREATE_SERIAL_REASON", typConnection)
            Dim lUOMID As Long = clsProdAltUOM.GetProductSOH_UOMID(typConnection, CLng(rowBatchDetail.Item("ProductID")))

            'the idea with this is to create a stock swap stock pick/receipt transaction if valid stock can be found

            'first as create serial is only set when the serial is used everywhere lets try to match a record with the same serial
            'if there is one just use that and match to the bin
            sSQL.AppendLine("SELECT TOP 2 * FROM WMS_ProdWHBatchBin")
            ' TOP 2 serves only as an existence test; just the first row's bin is read.
            sSQL.AppendLine("WHERE ProductID = " & rowBatchDetail.Item("ProductID"))
            sSQL.AppendLine("AND Serial_Batch = " & typConnection.dbcConnector.Str2SQL(rowBatchDetail.Item("SerialBatch").ToString))
            sSQL.AppendLine("AND GradeID = " & rowBatchDetail.Item("GradeID"))
            sSQL.AppendLine("AND SOHQty > 0")
            sSQL.AppendLine("AND WarehouseID = " & rowOrder.Item("WarehouseID"))

            dtsStock = typConnection.dbcConnector.GetDataSet(sSQL.ToString)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsStock)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False

                Case TrueFalseErrorType.False
                    ' Pointing StockBinLocationID at the bin holding the serial makes the caller
                    ' add its move-stock call, unless that bin already is the line's bin.
                    rowBatchDetail.Item("StockBinLocationID") = dtsStock.Tables(0).Rows(0).Item("BinLocationID")
                    Return True
                Case TrueFalseErrorType.True
                    sSQL.Clear()
                    'look for a bin to find some other stock 
                    'ideally we pick anything other than the product in question

                    sSQL = GetSQL_FindStockForSwap(rowBatchDetail, rowOrder, lUserID, typConnection, dtvOrderLines)
                    dtsStock = typConnection.dbcConnector.GetDataSet(sSQL.ToString)
                    Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsStock)
                        Case TrueFalseErrorType.Error
                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                            Return False

                        Case TrueFalseErrorType.False
                            ' The record found is the oldest-received stock of the same product
                            ' and grade that is free to take. Its unit is removed with a -1 pick.
                            rowStock = dtsStock.Tables(0).Rows(0)
                            'this line will be false for possible stock sways or for create serials
                            typStockTrans = New cls_WMS_StockTransaction


                            'we found a bin we can swap something else for
                            'first add an outbound swap for what we can find matching the same batch
                            'we detect if this has happened or not by comparing teh line batch bin with the stock bin
                            With typStockTrans
                                .PrincipalID = rowOrder.Item("PrincipalID")
                                .ProductID = rowStock.Item("ProductID")
                                .WarehouseID = rowOrder.Item("WarehouseID")
                                .BinLocationID = rowStock.Item("BinLocationID")
                                .Serial_Batch = rowStock.Item("Serial_Batch").ToString
                                .GradeID = rowStock.Item("GradeID")

                                .Qty = -1
                                .TransactionQty = -1
                                .TransactionType = StockTransType.STOCKPICK
                                .ReferenceID = rowOrder.Item("CustomerOrderID")
                                .UserID = lUserID
                                .ReasonID = lReason
                                .UOMID = lUOMID
                                .DocumentDate = Today
                            End With

                            lstStockTrans.Add(typStockTrans)

                            ' The found record is checked for reservations. The repick row is
                            ' written with ExecSQL before this method's transaction starts, so it
                            ' remains even if the stock posting fails.
                            If dtsStock.Tables(0).Rows(0).Item("ReservedQty") > 0 Then
                                'a need to create an requirement to do the move stock after pick has completed as we cant action this directly from within a transaction
                                typConnection.dbcConnector.ExecSQL("INSERT INTO PDA_RepickQueue(CustomerOrderID, WhenLogged) VALUES(" & rowOrder.Item("CustomerOrderID") & ", GetDate())")
                            End If

                            ' If the swap unit came from another bin, that bin has lost one unit
                            ' and the line's bin is about to gain one. The found bin and record ID
                            ' are kept so a second swap can move a unit back.
                            If typStockTrans.BinLocationID <> rowBatchDetail.Item("BinLocationID") Then
                                bLocationSwap = True
                                lBinLocationID = typStockTrans.BinLocationID
                                lSwapFromBinID = rowStock.Item("ID")
                            End If
                        ' With no stock to swap, the error names the product code and order number
                        ' through the 'clsServerQueue_1' message, and the pick fails.
                        Case TrueFalseErrorType.True
                            'we have truly failed to find stock
                            Dim sProductCode As String = ""
                            Dim sOrderNo As String = ""
                            Dim clsOrder As New clsCustomerOrder

                            clsCommonFunctions.GetDetail(rowBatchDetail.Item("ProductID"), sProductCode, "", AdvancedTextBox.eSearchField.ID, "Product", "Code", "LongDescription", True, "ProductID", typConnection.chlHandler, "")
                            clsOrder.GetDetails(rowOrder.Item("CustomerOrderID"), sOrderNo, "", "", "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)

                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, New Exception(typConnection.chlHandler.GetMLMessage("clsServerQueue_1", {sProductCode, sOrderNo})), MsgBoxStyle.Critical)
                            Return False
                    End Select
            End Select

            'then match the stock
            'add the pick to match it up

            typStockTrans = New cls_WMS_StockTransaction
            'now add the incoming stock to this bin
            With typStockTrans
                ' This +1 puts the picked serial into the line's bin. Together with the -1 above,
                ' it leaves the product's total on hand unchanged while one unit of another serial
                ' is replaced by the picked one.
                .PrincipalID = rowOrder.Item("PrincipalID")
                .ProductID = rowBatchDetail.Item("ProductID")
                .WarehouseID = rowOrder.Item("WarehouseID")
                .BinLocationID = rowBatchDetail.Item("BinLocationID")
                .Serial_Batch = rowBatchDetail.Item("SerialBatch").ToString
                .GradeID = rowBatchDetail.Item("GradeID")
                .Qty = 1
                .TransactionQty = 1
                .TransactionType = StockTransType.STOCKPICK
                .ReferenceID = rowOrder.Item("CustomerOrderID")
                .UserID = lUserID
                .ReasonID = lReason
                .UOMID = lUOMID
                .DocumentDate = Today
            End With
            lstStockTrans.Add(typStockTrans)

            If bLocationSwap = True Then
                ' The second search is limited to the line's bin and skips the record just taken.
                ' Example: serial S1 is taken from bin A and the new serial is added to bin B;
                ' then a unit of S2 in bin B is taken out, and the clone below adds S2 to bin A.
                ' Bins A and B each end with the count they started with. If nothing is found in
                ' bin B, only the first two transactions are posted.
                dtsStock = typConnection.dbcConnector.GetDataSet(GetSQL_FindStockForSwap(rowBatchDetail, rowOrder, lUserID, typConnection, dtvOrderLines, CLng(rowBatchDetail.Item("BinLocationID")), lSwapFromBinID).ToString)
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsStock)
                    Case TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        Return False

                    Case TrueFalseErrorType.False
                        rowStock = dtsStock.Tables(0).Rows(0)
                        'this line will be false for possible stock sways or for create serials
                        typStockTrans = New cls_WMS_StockTransaction


                        'we found a bin we can swap something else for
                        'first add an outbound swap for what we can find matching the same batch
                        'we detect if this has happened or not by comparing teh line batch bin with the stock bin
                        With typStockTrans
                            .PrincipalID = rowOrder.Item("PrincipalID")
                            .ProductID = rowStock.Item("ProductID")
                            .WarehouseID = rowOrder.Item("WarehouseID")
                            .BinLocationID = rowStock.Item("BinLocationID")
                            .Serial_Batch = rowStock.Item("Serial_Batch").ToString
                            .GradeID = rowStock.Item("GradeID")

                            .Qty = -1
                            .TransactionQty = -1
                            .TransactionType = StockTransType.STOCKPICK
                            .ReferenceID = rowOrder.Item("CustomerOrderID")
                            .UserID = lUserID
                            .ReasonID = lReason
                            .UOMID = lUOMID
                            .DocumentDate = Today
                        End With

                        lstStockTrans.Add(typStockTrans)


                        ' The clone keeps the -1 transaction's product, serial and grade and
                        ' changes only quantity and bin, so the same unit re-enters the first bin.
                        typStockTrans = typStockTrans.Clone(typConnection)

                        typStockTrans.Qty = 1
                        typStockTrans.TransactionQty = 1
                        typStockTrans.BinLocationID = lBinLocationID


                        lstStockTrans.Add(typStockTrans)
                End Select

            End If

            ' Stock transactions and stock levels are written together; if either fails, both are
            ' rolled back and the error is reported.
            bSuccess = typConnection.dbcConnector.BeginTransaction
            If bSuccess Then bSuccess = clsStockTransaction.InsertStockTransactions(lstStockTrans, typConnection)
            If bSuccess Then bSuccess = clsProductWarehouseBatchBin.UpdateStockLevels(lstStockTrans, typConnection, False, False)
            If bSuccess Then bSuccess = typConnection.dbcConnector.CommitTransaction

            If bSuccess = False Then
                typConnection.dbcConnector.RollbackTransaction()

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End If

            If bSuccess Then
                ' Making the stock bin equal to the line's bin tells the caller that no move-stock
                ' call is needed for this line.
                rowBatchDetail.Item("StockBinLocationID") = rowBatchDetail.Item("BinLocationID")
            End If

            Return bSuccess

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the search for one stock record of the line's product and grade in the order's
    ''' warehouse that can be swapped out. The record must have stock on hand, sit in a bin of the
    ''' original or normal type, not be picked on a PartPicked or Picked order, and not carry a
    ''' serial already staged as picked for the same product, warehouse and grade. The oldest
    ''' receipt wins. lBinLocationID limits the bin and lExceptID excludes one record; 0 skips
    ''' either filter. On exception it returns a LogCriticalError call instead.
    ''' </summary>
    Private Shared Function GetSQL_FindStockForSwap(rowBatchDetail As DataRow, rowOrder As DataRow, lUserID As Long, typConnection As clsConnectionVars, dtvOrderLines As DataView, Optional lBinLocationID As Long = 0, Optional lExceptID As Long = 0) As System.Text.StringBuilder
        Dim sSQL As New System.Text.StringBuilder
        Try
            Dim lPickActivityEnumCustOrd As Long = clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.PartPicked, ReturnTypes.NumField1, False)
            Dim lDespatchActivityEnumCustOrd As Long = clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.Picked, ReturnTypes.NumField1, False)

            Dim lOrigBinLocationType As Long = clsParamVar.GetID(typConnection, "WMS_BIN_LOCATION_TYPE", eBinLocationType.OriginalType, ReturnTypes.NumField1, False)
            Dim lNormalBinLocationType As Long = clsParamVar.GetID(typConnection, "WMS_BIN_LOCATION_TYPE", eBinLocationType.NormalType, ReturnTypes.NumField1, False)

            sSQL.AppendLine("SELECT TOP 1 WMS_ProdWHBatchBin.* FROM WMS_ProdWHBatchBin")
            sSQL.AppendLine("INNER JOIN WMS_BinLocation ON WMS_BinLocation.ID = WMS_ProdWHBatchBin.BinLocationID ")

            ' The inner join to receipts keeps only records with open receipt quantity and
            ' supplies the ReceiptDate used for ordering. A record with several open receipts
            ' appears once per receipt, and TOP 1 takes the earliest.
            sSQL.AppendLine("INNER JOIN WMS_ProdWHBatchBinReceipt ON WMS_ProdWHBatchBinReceipt.ProdWHBatchBinID = WMS_ProdWHBatchBin.ID AND WMS_ProdWHBatchBinReceipt.SOHQty <> 0")
            sSQL.AppendLine("LEFT JOIN CustomerOrderBatchDetail ON CustomerOrderBatchDetail.ProdWHBatchBinID = WMS_ProdWHBatchBin.ID AND CustomerOrderBatchDetail.QtyPicked <> 0")
            sSQL.AppendLine("LEFT JOIN CustomerOrder ON CustomerOrder.ID = CustomerOrderBatchDetail.CustomerOrderID")

            sSQL.AppendLine("WHERE WMS_ProdWHBatchBin.ProductID = " & rowBatchDetail.Item("ProductID"))
            sSQL.AppendLine("AND WMS_ProdWHBatchBin.GradeID = " & rowBatchDetail.Item("GradeID"))
            sSQL.AppendLine("AND WMS_ProdWHBatchBin.SOHQty > 0")
            sSQL.AppendLine("AND WMS_ProdWHBatchBin.WarehouseID = " & rowOrder.Item("WarehouseID"))
            sSQL.AppendLine("AND WMS_BinLocation.BinTypeID IN (" & lOrigBinLocationType & " , " & lNormalBinLocationType & " )")

            ' A record is allowed when it has no picked batch detail at all, or when the order
            ' holding it is in neither PartPicked nor Picked status.
            sSQL.AppendLine("AND (CustomerOrderBatchDetail.ID IS NULL OR CustomerOrder.OperationalStatusID NOT IN (" & lPickActivityEnumCustOrd & " , " & lDespatchActivityEnumCustOrd & " ))")

            'Allowing our existing automatic pick process to complete

            sSQL.AppendLine("AND WMS_ProdWHBatchBin.Serial_Batch NOT IN (SELECT ServerCustomerOrderPickBatches.SerialBatch")
            sSQL.AppendLine(vbTab & "FROM ServerCustomerOrderPickBatches")
            sSQL.AppendLine(vbTab & "INNER JOIN CustomerOrderLine ON CustomerOrderLine.ID = ServerCustomerOrderPickBatches.CustomerOrderLineID")
            sSQL.AppendLine(vbTab & "INNER JOIN Customerorder on CustomerOrder.ID = ServerCustomerOrderPickBatches.CustomerOrderID")
            sSQL.AppendLine(vbTab & "WHERE ServerCustomerOrderPickBatches.PickedFlag = 1 AND CustomerOrderLine.ProductID = " & rowBatchDetail.Item("ProductID"))
            sSQL.AppendLine(vbTab & "AND Customerorder.WarehouseID = " & rowOrder.Item("WarehouseID"))
            sSQL.AppendLine(vbTab & "AND ServerCustomerOrderPickBatches.GradeID = " & rowBatchDetail.Item("GradeID"))
            sSQL.AppendLine(")")

            If lBinLocationID > 0 Then sSQL.AppendLine(" AND WMS_ProdWHBatchBin.BinLocationID = " & lBinLocationID)
            If (lExceptID > 0) Then sSQL.AppendLine(" AND WMS_ProdWHBatchBin.ID <> " & lExceptID)

            sSQL.AppendLine("ORDER BY WMS_ProdWHBatchBinReceipt.ReceiptDate")

        Catch ex As Exception
            sSQL.Clear()
            sSQL.Append("EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'")
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Turns each staged trace-out row for the order into a product batch of quantity 1, keyed by
    ''' this order and its order line. An empty result is not an error: the list stays unchanged and
    ''' True is returned. Nothing is written here; ProcessCustomerOrderPick inserts the list after
    ''' deleting the order's old batches.
    ''' </summary>
    Private Shared Function GetCustomerOrderPickTraceOutBatches(typServerQueue As cls_ServerQueue, ByRef lstProductBatches As List(Of cls_WMS_ProductBatch), typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            Dim typProductBatch As cls_WMS_ProductBatch

            sSQL = "SELECT ServerCustomerOrderPickTraceOut.*, CustomerOrderLine.ProductID FROM ServerCustomerOrderPickTraceOut "
            sSQL &= " INNER JOIN CustomerOrderLine ON CustomerOrderLine.ID = ServerCustomerOrderPickTraceOut.CustomerOrderLineID "
            sSQL &= " WHERE ServerCustomerOrderPickTraceOut.CustomerOrderID = " & typServerQueue.ReferenceID

            Dim dtsOutBatches As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            If typConnection.dbcConnector.DatasetIsEmpty(dtsOutBatches) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            End If

            For intCounter As Integer = 0 To dtsOutBatches.Tables(0).Rows.Count - 1
                With dtsOutBatches.Tables(0).Rows(intCounter)
                    typProductBatch = New cls_WMS_ProductBatch

                    typProductBatch.DocumentType = eProductBatchDocumentType.CustomerOrder
                    typProductBatch.DocumentID = typServerQueue.ReferenceID

                    typProductBatch.ProductID = CLng(.Item("ProductID"))
                    typProductBatch.SerialBatch = .Item("SerialBatch").ToString
                    typProductBatch.DocumentLineID = CLng(.Item("CustomerOrderLineID"))
                    typProductBatch.Quantity = 1
                    typProductBatch.GradeID = CLng(.Item("GradeID"))
                    typProductBatch.BinLocationID = CLng(.Item("BinLocationID"))
                    typProductBatch.AuthorisedUserID = CLng(.Item("AuthorisedUserID"))

                    lstProductBatches.Add(typProductBatch)

                End With
            Next

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

#End Region

#Region "Dispatch"

    ''' <summary>
    ''' Despatches an order from its saved data. It loads the order and lines, attaches each batch
    ''' detail to its line, and loads extra charges, outbound batches and shipments. It then saves
    ''' the order as Delivered when delivery is required, or Despatched otherwise. The save happens
    ''' only when some line has QtyShipped above 0. Otherwise False is returned, so a despatch of an
    ''' unshipped order is retried until suspended.
    ''' </summary>
    Private Shared Function DespatchCustOrder(typServerQueue As cls_ServerQueue, typConnection As clsConnectionVars) As Boolean
        Dim bDoDespatch As Boolean

        Try
            Dim typOrder As cls_CustomerOrder

            typOrder = clsCustomerOrder.GetCustomerOrder(typServerQueue.ReferenceID, typConnection, False)

            If clsCustomerOrderLine.Populate_CustomerOrderLines(typOrder, typConnection) = False Then Return False

            Dim dtvBatchDets As DataView = clsCustomerOrderBatchDetail.GetCustomerOrderBatchDetails(typOrder.ID, typConnection)

            ' Each batch detail is attached to the first line with the same ID, and the inner loop
            ' then stops. A detail whose line is not found is dropped.
            For intCount As Integer = 0 To dtvBatchDets.Count - 1
                For Each typOrderLine As cls_CustomerOrderLine In typOrder.CustomerOrderLines
                    If typOrderLine.ID = dtvBatchDets.Item(intCount).Item("CustomerOrderLineID") Then
                        typOrderLine.BatchDetailLines.Add(clsCustomerOrderBatchDetail.Populate_CustomerOrderBatchDetail(dtvBatchDets, typConnection, intCount))
                        Exit For
                    End If
                Next
            Next intCount

            'Get extra charges.
            clsCustomerOrderExtraCharges.GetCustomerExtraChargesDataset(typOrder, typConnection)

            'Get outbound batches
            If clsProductBatch.PopulateCustomerOrderBatches(typOrder, typConnection) = False Then
                Return False
            End If

            'get shipments
            clsCustomerOrder.GetOrderShipmentDetails(typOrder, typConnection)

            If typOrder.DeliveryRequired = YesNoType.Yes Then
                typOrder.OperationalStatusID = clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.Delivered, ReturnTypes.NumField1, False)
            Else
                typOrder.OperationalStatusID = clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.Despatched, ReturnTypes.NumField1, False)
            End If

            For Each typCustomerOrderLine As cls_CustomerOrderLine In typOrder.CustomerOrderLines
                If typCustomerOrderLine.QtyShipped > 0 Then
                    bDoDespatch = True
                    Exit For
                End If
            Next

            typOrder.LastUserID = typServerQueue.UserID
            ' The handler's user is switched to the queuing user before the save and stays that
            ' way after this method returns.
            typConnection.chlHandler.UserID = CInt(typServerQueue.UserID)

            If bDoDespatch = False Then Return False
            Return clsCustomerOrder.UpdateCustomerOrder(typOrder, True, False, typConnection, False, False)


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False

    End Function

#End Region

#End Region

#Region "Stock Receipt"
    ''' <summary>
    ''' Posts a staged stock order receipt. It loads the staged header and batch lines. In one
    ''' transaction it either inserts a new stock order or undoes the existing order's batch
    ''' details, then saves every staged line and adds charges and the docket number. A Receive
    ''' action then books the stock with transactions and sets ReceiptedInternally. Any other action
    ''' sets the order back to Entered and, for non-returns, reapplies it as on order. Staging rows
    ''' are deleted after commit, and orders with charges are queued for repricing.
    ''' </summary>
    Private Shared Function ProcessReceipt(typServerQueue As cls_ServerQueue, typConnection As clsConnectionVars, ByVal lstRePriceList As List(Of cls_ServerQueue)) As Boolean
        Dim ReceiptDate As Date
        Dim bHasExtraCharges As Boolean
        Dim bIsReturn As Boolean
        Try
            Dim bSuccess As Boolean
            Dim bReceiptAll As Boolean
            Dim sSQL As New Text.StringBuilder
            Dim dtsHeader As DataSet
            Dim lOrderID As Long
            Dim dtsHeaderBatches As DataSet
            Dim dtsHeaderCharges As DataSet
            Dim rowOrder As DataRow
            Dim lstStockTrans As List(Of cls_WMS_StockTransaction)
            Dim bIsNewOrder As Boolean

            ' bReceiptAll is True for every action except Receive. In this method, True means the
            ' lines are saved without posting stock.
            If typServerQueue.ActionEnum = eStockReceiptAction.Receive Then
                bReceiptAll = False
            Else
                bReceiptAll = True
            End If

            lOrderID = typServerQueue.ReferenceID
            ' lOriginalOrderID keeps the staged ID because a new order gets a fresh identity
            ' below. The staging rows are still keyed by, and deleted by, the staged ID.
            Dim lOriginalOrderID As Long = lOrderID

            sSQL.AppendLine("SELECT ServerStockOrderReceipt.*, StockOrder.ReceiptDate, StockOrder.IsStockReturn FROM ServerStockOrderReceipt ")
            sSQL.AppendLine("LEFT JOIN StockOrder ON StockOrder.ID = ServerStockOrderReceipt.StockOrderID")
            sSQL.AppendLine("WHERE ServerStockOrderReceipt.StockOrderID = " & lOrderID)

            dtsHeader = typConnection.dbcConnector.GetDataSet(sSQL.ToString)
            sSQL.Clear()

            If typConnection.dbcConnector.DatasetIsEmpty(dtsHeader) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            ElseIf typConnection.dbcConnector.DatasetIsEmpty(dtsHeader) = TrueFalseErrorType.True Then
                'end here as header doens't exist
                typConnection.chlHandler.LogError("ProcessReceipt", "Unable to find header receipt information for Stock Order ID " & lOrderID)
                Return False
            Else

                rowOrder = dtsHeader.Tables(0).Rows(0)

                ' A null ReceiptDate leaves the Date default of year 1, which later makes the
                ' order and its transactions take today's date.
                If IsDBNull(rowOrder.Item("ReceiptDate")) = False Then
                    ReceiptDate = CDate(rowOrder.Item("ReceiptDate"))
                End If

                ' IsStockReturn of 1 makes the receipt post STOCKRETURN transactions and skips
                ' ReApplyStockOrderOnOrder.
                If Val(rowOrder.Item("IsStockReturn").ToString) = 1 Then bIsReturn = True
            End If

            'get batch receipts lines
            dtsHeaderBatches = typConnection.dbcConnector.GetDataSet("SELECT * FROM ServerStockOrderReceiptBatches WHERE StockOrderID = " & lOrderID)
            If typConnection.dbcConnector.DatasetIsEmpty(dtsHeader) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            ElseIf typConnection.dbcConnector.DatasetIsEmpty(dtsHeader) = TrueFalseErrorType.True Then
                typConnection.chlHandler.LogError("ProcessReceipt", "Unable to find batch receipt information for Stock Order ID " & lOrderID)
                Return False
            End If

            'get extra charge lines
            dtsHeaderCharges = typConnection.dbcConnector.GetDataSet("SELECT * FROM ServerStockOrderReceiptCharges WHERE StockOrderID = " & lOrderID)
            If typConnection.dbcConnector.DatasetIsEmpty(dtsHeader) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            End If

            ' IsNew from the staged header decides between inserting a new stock order and
            ' reworking the existing one.
            bIsNewOrder = CBool(rowOrder.Item("IsNew") = YesNoType.Yes)

            '******************************************
            'Some extra error checking for scenario when everything has already been saved, so there is no need for re-processing.
            If bReceiptAll = False Then
                ' For a Receive, an order already at ReceiptedInternally is treated as done and
                ' True is returned, so ProcessEntry deletes the queue row. The staging rows for
                ' that order are left in place.
                Dim dtsStockOrder As DataSet = typConnection.dbcConnector.GetDataSet("SELECT StatusID FROM StockOrder WHERE ID = " & lOrderID)
                If typConnection.dbcConnector.DatasetIsEmpty(dtsStockOrder) = TrueFalseErrorType.False Then
                    If dtsStockOrder.Tables(0).Rows(0)("StatusID") = clsParamVar.GetID(typConnection, "STOCK_ORDER_STATUS", StockOrderStatus.ReceiptedInternally, ReturnTypes.NumField1, False) Then

                        'Everything has already been saved, so we do not need to re-process this. 
                        Return True

                    End If
                End If
            End If
            '******************************************

            'do transaction
            bSuccess = typConnection.dbcConnector.BeginTransaction()
            If bSuccess = False Then Return False

            'Do the save function to create the restock.
            If bIsNewOrder Then
                ' InsertStockOrder creates the order from the staged principal, warehouse,
                ' reference and user. The connector's Identity then replaces lOrderID, so every
                ' later statement targets the new order.
                sSQL.Append("EXEC dbo.InsertStockOrder " & rowOrder.Item("PrincipalID") & ", " & rowOrder.Item("WarehouseID") & ", ")
                sSQL.AppendLine(typConnection.dbcConnector.Str2SQL(rowOrder.Item("Reference").ToString))
                sSQL.AppendLine(", " & typServerQueue.UserID)

                bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL.ToString)
                sSQL.Clear()

                If bSuccess Then lOrderID = typConnection.dbcConnector.Identity

            Else
                'need to roll back any allocation
                sSQL.AppendLine("EXEC dbo.RollbackStockOrder " & lOrderID)

                ' For an existing order, the rollback call, this delete and the header update are
                ' not run yet. They stay in the builder and run as the start of the line-save
                ' batch below.
                sSQL.AppendLine(" DELETE FROM StockOrderBatchDetail WHERE StockOrderID = " & lOrderID)

                'update the order header information
                sSQL.Append("UPDATE StockOrder SET DeliveryDocketNo = " & typConnection.dbcConnector.Str2SQL(rowOrder.Item("DeliveryDocketNo").ToString))

                ' STOCK_ORDER_USE_CUSTOMER_REFERENCE decides whether the staged reference is
                ' written to CustomerReference or to Reference.
                If clsClientPreferences.GetClientPrefYesNo("STOCK_ORDER_USE_CUSTOMER_REFERENCE", typConnection, YesNoType.No) = YesNoType.Yes Then
                    sSQL.AppendLine(", CustomerReference = " & typConnection.dbcConnector.Str2SQL(rowOrder.Item("Reference").ToString))
                Else
                    sSQL.AppendLine(", Reference = " & typConnection.dbcConnector.Str2SQL(rowOrder.Item("Reference").ToString))
                End If
                sSQL.AppendLine(" WHERE ID = " & lOrderID)

            End If
            If bSuccess = True Then

                For Each row As DataRow In dtsHeaderBatches.Tables(0).Rows
                    ' Lines with nothing received and nothing ordered are skipped.
                    If Val(row.Item("QtyReceived")) = 0 And Val(row.Item("QtyOrdered").ToString) = 0 Then Continue For

                    ' Each staged line becomes one SaveStockorderBinLine call. Its arguments are:
                    ' order, order line, product, serial, received quantity, UOM, grade, both
                    ' dates (NULL when missing), bin, scanned flag, bReceiptAll as yes/no, and
                    ' ordered quantity.
                    sSQL.Append(" EXEC dbo.SaveStockorderBinLine " & lOrderID & ", " & row.Item("StockOrderLineID"))
                    sSQL.Append(", " & row.Item("ProductID") & ", " & typConnection.dbcConnector.Str2SQL(row.Item("SerialBatch").ToString))
                    sSQL.Append(", " & row.Item("QtyReceived") & ", " & row.Item("UOMID") & ", " & row.Item("GradeID"))
                    If IsDBNull(row.Item("UseByDate")) = False Then
                        sSQL.Append(", " & typConnection.dbcConnector.Date2SQL(CDate(row.Item("UseByDate"))))
                    Else
                        sSQL.Append(", NULL")
                    End If

                    If IsDBNull(row.Item("MfgDate")) = False Then
                        sSQL.Append(", " & typConnection.dbcConnector.Date2SQL(CDate(row.Item("MfgDate"))))
                    Else
                        sSQL.Append(", NULL")
                    End If

                    sSQL.Append(", " & row.Item("BinLocationID"))
                    sSQL.Append(", " & row.Item("ScannedFlag"))
                    sSQL.Append(", " & clsCommonFunctions.BooleanToYesNo(bReceiptAll, typConnection))

                    sSQL.AppendLine(", " & row.Item("QtyOrdered"))


                Next
            End If

            If bSuccess = True Then
                ' The line saves run as one statement in the transaction; for an existing order
                ' they are preceded by its rollback, delete and header update.
                bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL.ToString)
                sSQL.Clear()
            End If


            ' Charge rows are inserted against lOrderID, which for a new order is its new ID.
            ' Their presence marks the order for repricing at the end.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsHeaderCharges) = TrueFalseErrorType.False Then
                bHasExtraCharges = True
                For Each rowCharge As DataRow In dtsHeaderCharges.Tables(0).Rows
                    sSQL.AppendLine("INSERT INTO StockOrderExtraCharges(StockOrderID, ChargeID, ChargeQuantity, ChargeUOMID)")
                    sSQL.Append("VALUES(" & lOrderID & ", " & rowCharge.Item("ChargeID") & ", " & rowCharge.Item("ChargeQuantity"))
                    sSQL.AppendLine(", " & rowCharge.Item("ChargeUOMID") & ")")
                Next

                bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL.ToString)
                sSQL.Clear()
            End If

            ' A non-empty staged docket number is written again against lOrderID; this is how a
            ' newly inserted order receives it.
            If bSuccess = True And rowOrder.Item("DeliveryDocketNo").ToString <> "" Then
                sSQL.Append(" UPDATE StockOrder SET DeliveryDocketNo = " & typConnection.dbcConnector.Str2SQL(CStr(rowOrder.Item("DeliveryDocketNo"))))
                sSQL.AppendLine(" WHERE ID = " & lOrderID)

                bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL.ToString)
                sSQL.Clear()

            End If

            'set the resulting status after the receipt/rollback
            If bSuccess = True And bReceiptAll = True Then
                ' On the save-only path, the order returns to Entered and is unassigned.
                sSQL.Append("UPDATE StockOrder SET StatusID = " & clsParamVar.GetID(typConnection, "STOCK_ORDER_STATUS", StockOrderStatus.Entered, ReturnTypes.NumField1, False))
                sSQL.AppendLine(", LastUpdated = GetDate(), AssignedToID = 0 ")
                sSQL.AppendLine("WHERE ID = " & lOrderID)

                bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL.ToString)
                sSQL.Clear()
                'need to rellocate stock order (if applicable)

                If bSuccess = True And bIsReturn = False Then
                    ' ReApplyStockOrderOnOrder runs only for orders that are not stock returns.
                    bSuccess = typConnection.dbcConnector.ExecTransaction("EXEC dbo.[ReApplyStockOrderOnOrder] " & lOrderID)
                End If
            End If

            If bSuccess = True And bReceiptAll = False Then
                'does the receipt now
                lstStockTrans = GetStockReceiptTransactions(rowOrder, dtsHeaderBatches, lOrderID, ReceiptDate, typServerQueue, typConnection, bIsReturn)
                ' A Nothing result means the transaction builder failed, and the receipt is
                ' aborted. An empty list leaves bSuccess True but skips the stock posting and the
                ' status update, and the transaction still commits.
                If lstStockTrans Is Nothing Then bSuccess = False
                If bSuccess AndAlso lstStockTrans.Count > 0 Then
                    bSuccess = clsStockTransaction.InsertStockTransactions(lstStockTrans, typConnection)
                    If bSuccess Then bSuccess = clsProductWarehouseBatchBin.UpdateStockLevels(lstStockTrans, typConnection, False, False)

                    'sort the  order header update and do it here
                    If bSuccess Then
                        sSQL.Append("UPDATE StockOrder SET StatusID = " & clsParamVar.GetID(typConnection, "STOCK_ORDER_STATUS", StockOrderStatus.ReceiptedInternally, ReturnTypes.NumField1, False))
                        sSQL.AppendLine(", LastUpdated = GetDate(), ReceiptedByID = " & typServerQueue.UserID & ", AllItemsScanned = 0 ")

                        ' ReceiptDate is set to now unless STOCK_REQUIRES_RELEASE is Yes and a
                        ' receipt date was already staged. The same rule picks each transaction's
                        ' DocumentDate in GetStockReceiptTransactions.
                        If clsClientPreferences.GetClientPrefYesNo("STOCK_REQUIRES_RELEASE", typConnection, YesNoType.No) <> YesNoType.Yes Or ReceiptDate.Year = 1 Then
                            sSQL.AppendLine(", ReceiptDate = GetDate() ")
                        End If

                        sSQL.AppendLine("WHERE ID = " & lOrderID)
                        'set all items scanned flag if possible
                        sSQL.AppendLine(" IF NOT EXISTS(SELECT TOP 1 StockOrderBatchDetail.ID  ")
                        ' AllItemsScanned becomes 1 only when no batch detail on the order is
                        ' still unscanned for a product that requires inward scanning. A scan type
                        ' of 0, or a scan-type parameter with NumField1 = 1, counts as not
                        ' requiring it.
                        sSQL.AppendLine("FROM StockOrderBatchDetail ")
                        sSQL.AppendLine("INNER JOIN StockOrderLine ON StockOrderLine.ID = StockOrderBatchDetail.StockOrderLineID ")
                        sSQL.AppendLine("INNER JOIN Product ON Product.ID = StockorderLine.ProductID ")
                        sSQL.AppendLine("INNER JOIN Param AS P_ScanType ON P_ScanType.ID = Product.InwardScanTypeID ")
                        sSQL.AppendLine("WHERE StockOrderBatchDetail.StockOrderID = " & lOrderID)
                        sSQL.AppendLine("AND StockOrderBatchDetail.ScannedFlag = 0 ")
                        sSQL.AppendLine("AND NOT (Product.InwardScanTypeID = 0 OR P_ScanType.NumField1 = 1 ) )")
                        sSQL.AppendLine(" BEGIN ")
                        sSQL.AppendLine("      UPDATE StockOrder SET AllItemsScanned = 1 WHERE ID = " & lOrderID)
                        sSQL.AppendLine(" END ")
                        bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL.ToString)


                    End If
                End If

            End If

            If bSuccess = True Then bSuccess = typConnection.dbcConnector.CommitTransaction

            If bSuccess Then
                ' Staging rows are deleted after the commit, outside the transaction, and the
                ' results of these deletes are not checked.
                typConnection.dbcConnector.ExecSQL("DELETE FROM ServerStockOrderReceipt WHERE StockOrderID = " & lOriginalOrderID)
                typConnection.dbcConnector.ExecSQL("DELETE FROM ServerStockOrderReceiptBatches WHERE StockOrderID = " & lOriginalOrderID)
                typConnection.dbcConnector.ExecSQL("DELETE FROM ServerStockOrderReceiptCharges WHERE StockOrderID = " & lOriginalOrderID)
            End If


            If bSuccess = False Then
                'all other actions taken care of in this function
                typConnection.dbcConnector.RollbackTransaction()

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

            ' The queue object itself is changed to carry the final order ID before it goes into
            ' the reprice list, so a new order is repriced under its new ID.
            If bSuccess = True And bHasExtraCharges = True Then
                typServerQueue.ReferenceID = lOrderID
                lstRePriceList.Add(typServerQueue)
            End If


            Return bSuccess
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False

    End Function


    ''' <summary>
    ''' Builds one stock transaction per staged batch row, including rows the line save skipped for
    ''' zero quantities. Qty comes from SOHQtyReceived, and TransactionQty from QtyReceived in the
    ''' row's UOM. A return is typed STOCKRETURN, otherwise STOCKRECEIPT. DocumentDate is today,
    ''' unless STOCK_REQUIRES_RELEASE is Yes and a receipt date is set, in which case that date is
    ''' used. Any exception returns Nothing rather than a partial list.
    ''' </summary>
    Private Shared Function GetStockReceiptTransactions(rowStockOrder As DataRow, dtsStockBatches As DataSet, lStockOrderID As Long, dteReceiptDate As Date, typServerQueue As cls_ServerQueue,
                                       typConnection As clsConnectionVars, bIsStockReturn As Boolean) As List(Of cls_WMS_StockTransaction)
        Try
            Dim typStockTrans As cls_WMS_StockTransaction
            Dim lstStockTrans As New List(Of cls_WMS_StockTransaction)
            For Each rowBatchline As DataRow In dtsStockBatches.Tables(0).Rows
                typStockTrans = New cls_WMS_StockTransaction

                typStockTrans.PrincipalID = rowStockOrder.Item("PrincipalID")
                typStockTrans.ProductID = rowBatchline.Item("ProductID")
                typStockTrans.WarehouseID = rowStockOrder.Item("WarehouseID")
                typStockTrans.Serial_Batch = rowBatchline.Item("SerialBatch").ToString
                typStockTrans.BinLocationID = rowBatchline.Item("BinLocationID")
                typStockTrans.GradeID = rowBatchline.Item("GradeID")
                If IsDBNull(rowBatchline.Item("UseByDate")) = False Then typStockTrans.UseByDate = CDate(rowBatchline.Item("UseByDate"))
                If IsDBNull(rowBatchline.Item("MfgDate")) = False Then typStockTrans.MfgDate = CDate(rowBatchline.Item("MfgDate"))
                typStockTrans.Qty = CDbl(rowBatchline.Item("SOHQtyReceived"))
                typStockTrans.TransactionDate = Now
                ' The preference is read again for every row.
                If clsClientPreferences.GetClientPrefYesNo("STOCK_REQUIRES_RELEASE", typConnection, YesNoType.No) <> YesNoType.Yes Or dteReceiptDate.Year = 1 Then
                    typStockTrans.DocumentDate = Today
                Else
                    typStockTrans.DocumentDate = dteReceiptDate
                End If

                typStockTrans.ReferenceID = lStockOrderID
                If bIsStockReturn = True Then
                    typStockTrans.TransactionType = StockTransType.STOCKRETURN
                Else
                    typStockTrans.TransactionType = StockTransType.STOCKRECEIPT
                End If
                typStockTrans.UserID = typServerQueue.UserID
                typStockTrans.UOMID = rowBatchline.Item("UOMID")

                typStockTrans.TransactionQty = CDbl(rowBatchline.Item("QtyReceived"))
                lstStockTrans.Add(typStockTrans)
            Next
            Return lstStockTrans

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return Nothing
    End Function


#End Region

#Region "Customer Order Bulk Slip"

    ''' <summary>
    ''' Posts a staged bulk pick slip that covers several customer orders. After checking the slip's
    ''' status and assignee, it opens a transaction and undoes the earlier pick of every
    ''' non-cancelled order on the slip. It saves each staged line, then either marks the orders
    ''' part picked and re-reserves their stock, or completes the pick. Commitments, Picked status,
    ''' print requests, staging cleanup, and a reallocation pass for lines whose shipped quantity
    ''' differs from the charged quantity follow.
    ''' </summary>
    Private Shared Function ProcessCustomerOrderBulkPick(typServerQueue As cls_ServerQueue, typConnection As clsConnectionVars, ByVal lstRePriceList As List(Of cls_ServerQueue)) As Boolean
        Try
            Dim sSQL As New Text.StringBuilder
            Dim bSuccess As Boolean
            Dim dtsBulkSlipDets As DataSet = Nothing
            Dim dtsCustOrderLines As DataSet = Nothing
            Dim lBulkPickSlipID As Long
            lBulkPickSlipID = typServerQueue.ReferenceID

            If GetCustomerOrderBulkSlipDetails(lBulkPickSlipID, dtsBulkSlipDets, dtsCustOrderLines, typConnection) = False Then
                Return False
            End If

            Dim rowHeader As DataRow = dtsBulkSlipDets.Tables(0).Rows(0)
            With rowHeader
                Select Case clsParamVar.GetEnum(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", CLng(.Item("StatusID")), ReturnTypes.NumField1, False)
                    Case eCustOrdPhysicalStatus.PickJobGenerated, eCustOrdPhysicalStatus.PartPicked
                        ' A slip in a pickable status but assigned to someone other than the
                        ' queuing user is refused. Returning True makes ProcessEntry delete the
                        ' queue row, so the staged pick is not retried.
                        If .Item("AssignedToID") <> typServerQueue.UserID Then
                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, New Exception("Unable to pick order no " & .Item("SlipNumber") & "as it has been assigned to another user."), MsgBoxStyle.Critical)
                            Return True
                        End If

                    ' Any other slip status is refused the same way: it is logged, and True is
                    ' returned so the queue row is removed without processing.
                    Case Else
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, New Exception("Unable to pick order no " & .Item("SlipNumber") & " as it no longer has a valid status for picking."), MsgBoxStyle.Critical)
                        Return True
                End Select
            End With

            bSuccess = typConnection.dbcConnector.BeginTransaction
            'Now we are clear to begin the process again.
            sSQL.AppendLine("EXEC dbo.[RollbackCustOrderBulkSlip] " & lBulkPickSlipID)
            ' Batch details with nothing ordered but something shipped are deleted. Every other
            ' detail is reset to zero shipped and picked, with no stock record linked. Cancelled
            ' orders on the slip are excluded from every reset.
            sSQL.AppendLine(" DELETE CustomerOrderBatchDetail FROM CustomerOrderBatchDetail ")
            sSQL.AppendLine(" INNER JOIN CustomerOrder ON CustomerOrder.ID = CustomerOrderBatchDetail.CustomerOrderID ")
            sSQL.AppendLine(" WHERE CustomerOrder.BulkPickSlipID = " & lBulkPickSlipID & " AND QtyShipped <> 0 ")
            sSQL.AppendLine(" AND CustomerOrder.OperationalStatusID <> " & clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.Cancelled, ReturnTypes.NumField1, False))
            sSQL.AppendLine(" AND CustomerOrderBatchDetail.QtyOrdered = 0 ")
            sSQL.AppendLine("UPDATE CustomerOrderBatchDetail SET QtyShipped = 0, SOHQtyShipped = 0, ProdWHBatchBinID = 0")
            sSQL.AppendLine(", QtyPicked = 0 ")
            sSQL.AppendLine(" FROM CustomerOrderBatchDetail ")
            sSQL.AppendLine(" INNER JOIN CustomerOrder ON CustomerOrder.ID = CustomerOrderBatchDetail.CustomerOrderID ")
            sSQL.AppendLine(" WHERE CustomerOrder.BulkPickSlipID = " & lBulkPickSlipID & " AND (QtyShipped <> 0 OR QtyPicked <> 0) ")
            sSQL.AppendLine(" AND CustomerOrder.OperationalStatusID <> " & clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.Cancelled, ReturnTypes.NumField1, False))

            sSQL.AppendLine(" DELETE CustomerOrderPackage FROM CustomerOrderPackage ")
            sSQL.AppendLine(" INNER JOIN CustomerOrder ON CustomerOrder.ID = CustomerOrderPackage.CustomerOrderID ")
            sSQL.AppendLine(" WHERE CustomerOrder.BulkPickSlipID = " & lBulkPickSlipID)
            sSQL.AppendLine(" AND CustomerOrder.OperationalStatusID <> " & clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.Cancelled, ReturnTypes.NumField1, False))

            ' Order lines are reset to nothing shipped. BackOrderQty becomes 0 when the order
            ' disallows partial backorders, and the full QtyOrdered otherwise.
            sSQL.AppendLine(" UPDATE CustomerOrderLine SET QtyShipped = 0, BackOrderQty = CASE WHEN CustomerOrder.AllowPartialBackorders = 0 THEN")
            sSQL.AppendLine(vbTab & "  0  ")
            sSQL.AppendLine(" ELSE ")
            sSQL.AppendLine("   QtyOrdered ")
            sSQL.AppendLine(" END ")
            sSQL.AppendLine(" FROM CustomerOrderLine ")
            sSQL.AppendLine(" INNER JOIN CustomerOrder ON CustomerOrder.ID = CustomerOrderLine.CustomerOrderID ")
            sSQL.AppendLine(" WHERE CustomerOrder.BulkPickSlipID = " & lBulkPickSlipID)
            sSQL.AppendLine(" AND CustomerOrder.OperationalStatusID <> " & clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.Cancelled, ReturnTypes.NumField1, False))

            If bSuccess Then bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL.ToString)
            sSQL.Clear()

            ' Each staged line is executed as its own statement inside the transaction. The loop
            ' stops at the first failure, leaving the rollback below to undo the earlier lines.
            For Each row As DataRow In dtsCustOrderLines.Tables(0).Rows
                With row
                    ' Any picked quantity forces PickedFlag to 1, a non-part pick ships what was
                    ' picked, and -1 is written as 0.
                    If .Item("QtyPicked") > 0 Then row.Item("PickedFlag") = 1
                    If row.Item("PickedFlag") = 1 And Not typServerQueue.ActionEnum = eCustomerOrderBulkPickStockAction.PartPickCustOrderBulk Then
                        row.Item("QtyShipped") = row.Item("QtyPicked")
                    End If


                    If gcmlFunction.GetValue(row.Item("PickedFlag").ToString) = -1 Then
                        row.Item("PickedFlag") = 0
                    End If

                    ' Cross-dock lines are saved by a separate procedure keyed by their
                    ' consignment item line, and no move-stock call is added for them.
                    If .Item("CrossDockFlag") = YesNoType.Yes Then
                        sSQL.AppendLine("EXEC dbo.SaveCustOrdCrossDockPick " & lBulkPickSlipID & ", " & .Item("CNItemLineID") & ", " & .Item("PickedFlag"))

                    Else
                        ' A stock bin other than the line's bin adds a move-stock call before the
                        ' save. The helper returns nothing when QtyPicked is not positive.
                        If Val(row.Item("StockBinLocationID").ToString) > 0 AndAlso row.Item("StockBinLocationID") <> row.Item("BinLocationID") Then
                            sSQL.Append(GetSQL_MoveCustomerOrderBulkSlipStock(typConnection, row, typServerQueue))
                        End If


                        ' SaveCustOrdBulkPickBatchLine takes the slip, shipped and picked
                        ' quantities, flag, bin, product, unit, serial, grade, dates, package and
                        ' destination; no order line ID is passed.
                        sSQL.Append(" EXEC dbo.SaveCustOrdBulkPickBatchLine " & lBulkPickSlipID)
                        sSQL.Append(", " & .Item("QtyShipped"))
                        sSQL.Append(", " & .Item("QtyPicked"))
                        sSQL.Append(", " & .Item("PickedFlag"))
                        sSQL.Append(", " & .Item("BinLocationID"))
                        sSQL.Append(", " & .Item("ProductID"))
                        sSQL.Append(", " & .Item("ProductUOMID"))
                        sSQL.Append(", " & typConnection.dbcConnector.Str2SQL(.Item("SerialBatch").ToString))
                        sSQL.Append(", " & .Item("GradeID") & ", ")
                        If IsDBNull(.Item("UseByDate")) = True Then
                            sSQL.Append(" NULL ")
                        Else
                            sSQL.Append(typConnection.dbcConnector.Date2SQL(CDate(.Item("UseByDate"))))
                        End If

                        If IsDBNull(.Item("MfgDate")) = True Then
                            sSQL.Append(", NULL ")
                        Else
                            sSQL.Append(", " & typConnection.dbcConnector.Date2SQL(CDate(.Item("MfgDate"))))
                        End If

                        sSQL.Append(", " & .Item("PackageID"))
                        sSQL.Append(", " & .Item("DestinationID"))
                        sSQL.AppendLine()
                    End If

                End With

                If bSuccess Then bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL.ToString)
                sSQL.Clear()
                If bSuccess = False Then Exit For
            Next row


            ' A part pick marks every non-cancelled order on the slip, and the slip itself, as
            ' PartPicked and unassigned. It then adds the summed SOHQtyShipped per stock record
            ' back into ReservedQty for all orders on the slip.
            If bSuccess And typServerQueue.ActionEnum = eCustomerOrderBulkPickStockAction.PartPickCustOrderBulk Then
                sSQL.Append(" UPDATE CustomerOrder SET OperationalStatusID = " & clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.PartPicked, ReturnTypes.NumField1, False))
                sSQL.Append(", AssignedToID = 0 ")
                sSQL.Append(", LastUpdated = getdate() ")
                sSQL.Append(" WHERE BulkPickSlipID = " & lBulkPickSlipID)
                sSQL.AppendLine(" AND CustomerOrder.OperationalStatusID <> " & clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.Cancelled, ReturnTypes.NumField1, False))
                bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL.ToString)
                sSQL.Clear()

                sSQL.Append(" UPDATE CustomerOrderBulkSlip SET StatusID = " & clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.PartPicked, ReturnTypes.NumField1, False))
                sSQL.Append(", AssignedToID = 0 ")
                sSQL.Append(", LastUpdated = getdate() ")
                sSQL.AppendLine(" WHERE ID = " & lBulkPickSlipID)

                If bSuccess Then bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL.ToString)

                sSQL.Clear()


                sSQL.Append(" UPDATE WMS_ProdWHBatchBin SET WMS_ProdWHBatchBin.ReservedQty = WMS_ProdWHBatchBin.ReservedQty + Lines.SOHQuantity")
                sSQL.Append(" FROM")
                sSQL.AppendLine(vbTab & "WMS_ProdWHBatchBin")
                sSQL.AppendLine(" INNER JOIN (")
                sSQL.AppendLine(vbTab & "SELECT ")
                sSQL.AppendLine(vbTab & vbTab & "SUM(CustomerOrderBatchDetail.SOHQtyShipped) AS SOHQuantity")
                sSQL.AppendLine(vbTab & vbTab & ", CustomerOrderBatchDetail.ProdWHBatchBinID ")
                sSQL.AppendLine(vbTab & "FROM ")
                sSQL.AppendLine(vbTab & vbTab & "CustomerOrderBatchDetail")
                sSQL.AppendLine(vbTab & "INNER JOIN CustomerOrderLine ON CustomerOrderLine.ID = CustomerOrderBatchDetail.CustomerOrderLineID")
                sSQL.AppendLine("   INNER JOIN CustomerOrder ON CustomerOrder.ID = CustomerOrderLine.CustomerOrderID ")
                sSQL.AppendLine(vbTab & "WHERE CustomerOrder.BulkPickSlipID = " & lBulkPickSlipID)
                sSQL.AppendLine(vbTab & "GROUP BY CustomerOrderBatchDetail.ProdWHBatchBinID ")
                sSQL.AppendLine(") AS Lines ON Lines.ProdWHBatchBinID = WMS_ProdWHBatchBin.ID ")

                If bSuccess Then bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL.ToString)
                sSQL.Clear()

            Else

                'pick the order so the details are successfully populated


                sSQL.AppendLine(" DECLARE @ConsolMessage AS NVarchar(250) ")
                ' The ConsolidatedMessage text from SysMessage is read once into a variable. A
                ' missing message leaves it null, which the ISNULL below turns into an empty
                ' addition.
                sSQL.AppendLine(" SET @ConsolMessage = (SELECT Description  FROM SysMessage WHERE Name = 'ConsolidatedMessage')")


                sSQL.Append(" UPDATE CustomerOrder SET DispatchBinID = " & dtsBulkSlipDets.Tables(0).Rows(0).Item("DispatchBinID"))
                sSQL.Append(", LastUpdated = getdate() ")
                ' %V1% in the message is replaced with the customer references of the slip's other
                ' orders. The subquery joins them as ', ' + reference, and STUFF removes the first
                ' character. For an order sharing a slip with references B and C, the value is '
                ' B, C', with a leading space.
                sSQL.AppendLine(", Instructions = Instructions + ' ' + ISNULL(REPLACE(@ConsolMessage,'%V1%', Lines.OtherOrders), '')")
                sSQL.AppendLine(" FROM CustomerOrder ")
                sSQL.AppendLine(" LEFT JOIN (")
                sSQL.AppendLine("   SELECT STUFF(ISNULL((SELECT ', '  + InnerOrder.CustomerReference FROM CustomerOrder AS InnerOrder")
                sSQL.AppendLine("   WHERE BulkPickSlipID = " & lBulkPickSlipID)
                sSQL.AppendLine("   AND InnerOrder.ID <> CustomerOrder.ID ")
                sSQL.AppendLine("   FOR xml PATH('')),''),1,1,'') As OtherOrders ")
                sSQL.AppendLine("   ,CustomerOrder.BulkPickSlipID")
                sSQL.AppendLine("   , CustomerOrder.ID as CustomerOrderID ")
                sSQL.AppendLine("  FROM CustomerOrder")
                sSQL.AppendLine(" WHERE CustomerOrder.BulkPickSlipID = " & lBulkPickSlipID & ") AS Lines ON Lines.CustomerOrderID = CustomerOrder.ID")
                sSQL.AppendLine(" WHERE CustomerOrder.BulkPickSlipID = " & lBulkPickSlipID)
                sSQL.AppendLine(" AND CustomerOrder.OperationalStatusID <> " & clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.Cancelled, ReturnTypes.NumField1, False))


                If bSuccess Then bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL.ToString)
                sSQL.Clear()


                If dtsBulkSlipDets.Tables(0).Rows(0).Item("Notes").ToString <> "" Then
                    ' The slip's notes are appended to one order only, whichever one the TOP 1
                    ' subquery returns. The existing notes are cast to NVarchar(4000) for the
                    ' concatenation.
                    sSQL.AppendLine(" UPDATE CustomerOrder SET Notes = CAST(Notes AS NVarchar(4000)) + " & typConnection.dbcConnector.Str2SQL(CStr(dtsBulkSlipDets.Tables(0).Rows(0).Item("Notes"))))
                    sSQL.AppendLine(" FROM CustomerOrder WHERE ID = (SELECT TOP 1 ID FROM CustomerOrder WHERE BulkPickSlipID = " & lBulkPickSlipID & ")")

                    If bSuccess Then bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL.ToString)
                    sSQL.Clear()
                End If

                ' PickBulkCustOrder then completes the pick for the slip with the queuing user.
                sSQL.AppendLine(" EXEC dbo.PickBulkCustOrder " & lBulkPickSlipID & ", " & typServerQueue.UserID)
                If bSuccess Then bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL.ToString)
                sSQL.Clear()

            End If

            'now we can update the commitments
            sSQL.AppendLine(" EXEC dbo.UpdateBulkCustOrdCommitments " & lBulkPickSlipID)
            ' Commitments are recalculated for the slip after either branch.
            If bSuccess Then bSuccess = typConnection.dbcConnector.ExecSQL(sSQL.ToString)
            sSQL.Clear()

            'we have to do this step after pick is complete though

            If bSuccess And typServerQueue.ActionEnum = eCustomerOrderBulkPickStockAction.PickCustOrderBulk Then


                ' Only the full bulk pick action gives the orders Picked status, and only after
                ' the commitments are updated.
                sSQL.AppendLine(" UPDATE CustomerOrder SET OperationalStatusID = " & clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.Picked, ReturnTypes.NumField1, False))
                sSQL.AppendLine(" WHERE BulkPickSlipID = " & lBulkPickSlipID)
                sSQL.AppendLine(" AND CustomerOrder.OperationalStatusID <> " & clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.Cancelled, ReturnTypes.NumField1, False))
                bSuccess = typConnection.dbcConnector.ExecSQL(sSQL.ToString)
                sSQL.Clear()

            End If

            If bSuccess And Not typServerQueue.ActionEnum = eCustomerOrderBulkPickStockAction.PartPickCustOrderBulk Then
                ' When PRINT_CONSIGN_LABELS_ON_BULK_PICK is Yes and the action is not a part pick,
                ' one label request for the slip is inserted with the queue row's printer area and
                ' user. Its result does not affect bSuccess.
                If clsClientPreferences.GetClientPrefDefaultID("PRINT_CONSIGN_LABELS_ON_BULK_PICK", typConnection) = clsYesNoVar.Yes(typConnection) Then
                    Dim typPrintRequest As New cls_PrintRequest
                    typPrintRequest.DocumentType = EnumPrintRequestDocumentType.CustOrdBulkPickConsignLabels
                    typPrintRequest.DocumentID = typServerQueue.ReferenceID
                    typPrintRequest.PrinterAreaID = typServerQueue.PrinterAreaID
                    typPrintRequest.UserID = typServerQueue.UserID
                    sSQL.AppendLine(clsPrintRequest.GetSQL_Insert_PrintRequest(typPrintRequest, typConnection))
                    typConnection.dbcConnector.ExecSQL(sSQL.ToString)
                End If
            End If

            ' Staging rows for the slip are deleted before the commit, while the transaction is
            ' still open.
            If bSuccess = True Then
                typConnection.dbcConnector.ExecSQL("DELETE FROM ServerCustomerOrderBulkPick WHERE BulkPickSlipID = " & lBulkPickSlipID)
                typConnection.dbcConnector.ExecSQL("DELETE FROM ServerCustomerOrderBulkPickBatches WHERE BulkPickSlipID = " & lBulkPickSlipID)
            End If

            If bSuccess Then bSuccess = typConnection.dbcConnector.CommitTransaction

            If bSuccess = False Then
                typConnection.dbcConnector.RollbackTransaction()

                If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
                End If
            End If

            ' Third-party invoices are requested only after a successful commit, and only when the
            ' preference is Yes.
            If bSuccess And clsClientPreferences.GetClientPrefDefaultID("PRINT_THIRD_PARTY_INVOICES_AFTER_BULK_PICK", typConnection) = clsYesNoVar.Yes(typConnection) Then
                PrintThirdPartyInvoices_ForBulkPick(typConnection, typServerQueue, lBulkPickSlipID)
            End If

            'Do we need to do any re-allocation - for lines OVER picked.
            sSQL.Clear()
            ' Lists the slip's orders once per line whose QtyShipped differs from its
            ' ChargeQuantity. An order with two such lines therefore appears twice and is added to
            ' the reprice list twice. This runs whether or not the pick succeeded.
            sSQL.Append("SELECT CustomerOrder.ID")
            sSQL.AppendLine(", CustomerOrder.ConsignmentID")
            sSQL.AppendLine("FROM CustomerOrder")
            sSQL.AppendLine("INNER JOIN CustomerOrderLine ON CustomerOrder.ID = CustomerOrderLine.CustomerOrderID")
            sSQL.AppendLine("WHERE CustomerOrder.BulkPickSlipID = " & lBulkPickSlipID)
            sSQL.AppendLine("AND CustomerOrderLine.QtyShipped <> CustomerOrderLine.ChargeQuantity")


            Dim dtsCustOrdersOverPicked As DataSet = typConnection.dbcConnector.GetDataSet(sSQL.ToString)
            If typConnection.dbcConnector.DatasetIsEmpty(dtsCustOrdersOverPicked) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            ElseIf typConnection.dbcConnector.DatasetIsEmpty(dtsCustOrdersOverPicked) = TrueFalseErrorType.False Then
                For Each rowCustOrderLine As DataRow In dtsCustOrdersOverPicked.Tables(0).Rows
                    Dim objNewServerQueue As New cls_ServerQueue With {.ReferenceTypeEnum = eServerQueueReferenceType.CustomerOrder, .ReferenceID = CLng(rowCustOrderLine.Item("ID"))}
                    lstRePriceList.Add(objNewServerQueue)
                    sSQL.Clear()
                    sSQL.Append("UPDATE CustomerOrder Set NeedsReAllocationFlag = 1 WHERE ID = " & rowCustOrderLine.Item("ID"))
                    ' Each listed order is flagged for reallocation, and
                    ' ProcessReAllocateReservations is called with a blank queue object; that call
                    ' handles every flagged order in the table. bSuccess takes the flag update's
                    ' result, and the reallocation's result is ignored.
                    bSuccess = typConnection.dbcConnector.ExecSQL(sSQL.ToString)
                    ProcessReAllocateReservations(New cls_ServerQueue, typConnection, lstRePriceList)
                Next
            End If

            Return bSuccess

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Inserts one third-party invoice print request per non-cancelled order on the slip whose
    ''' resulting ConsignmentID is not 0, in manifest order. The consignment comes from the first
    ''' consignment item line linked to any of the order's lines, or else from the order's own
    ''' ConsignmentID. OrderPosition is the lowest position, on the slip's manifest, of the
    ''' consignment named by the order's ConsignmentID. One request object is reused for every
    ''' insert.
    ''' </summary>
    Private Shared Sub PrintThirdPartyInvoices_ForBulkPick(typconnection As clsConnectionVars, typServerQueue As cls_ServerQueue, lBulkPickingSlipID As Long)
        Try

            Dim SQL As String = ""
            Dim DAI_List As New List(Of Long)
            Dim ExcludedCusts As New List(Of Long)
            Dim dtsCustOrder As DataSet
            Dim typPrintRequest As New cls_PrintRequest
            ' The slip is loaded only for its ManifestID, which ranks the orders.
            Dim typBulkSlip As cls_CustomerOrderBulkSlip = clsCustomerOrderBulkSlip.GetCustomerOrderBulkSlip(lBulkPickingSlipID, typconnection)

            SQL += " SELECT * FROM ( "
            SQL += "SELECT CustomerOrder.ID, CustomerOrder.OrderNo + CustomerOrder.BackOrderNo AS OrderNo" & vbNewLine
            SQL += ", ISNULL((SELECT TOP 1 TMS_ConsignmentLine.ConsignmentID FROM TMS_CNItemLine " & vbNewLine
            SQL += " INNER JOIN TMS_ConsignmentLine ON TMS_ConsignmentLine.ID = TMS_CNItemLine.ConsignmentLineID " & vbNewLine
            SQL += " WHERE TMS_CNItemLine.CustomerOrderLineID IN(SELECT ID FROM CustomerOrderLine WHERE CustomerOrderID = CustomerOrder.ID)) " & vbNewLine
            SQL += " , CustomerOrder.ConsignmentID  ) AS ConsignmentID " & vbNewLine
            SQL += " ,(SELECT min(orderposition) from TMS_ManifestLine WHERE ManifestID = " & typBulkSlip.ManifestID & " AND ConsignmentID=TMS_Consignment.ID group by ConsignmentID) as OrderPosition"
            SQL += " FROM CustomerOrder "
            SQL += " LEFT JOIN TMS_Consignment ON TMS_Consignment.ID = CustomerOrder.ConsignmentID "
            SQL += " WHERE CustomerOrder.BulkPickSlipID = " & lBulkPickingSlipID
            SQL += " AND CustomerOrder.OperationalStatusID <> " & clsParamVar.GetID(typconnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.Cancelled, ReturnTypes.NumField1, False)
            SQL += " ) AS Lines where ConsignmentID <> 0 "
            SQL += " Order By OrderPosition "

            dtsCustOrder = typconnection.dbcConnector.GetDataSet(SQL)
            If typconnection.dbcConnector.DatasetIsEmpty(dtsCustOrder) = TrueFalseErrorType.Error Then
                typconnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typconnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            ElseIf typconnection.dbcConnector.DatasetIsEmpty(dtsCustOrder) = TrueFalseErrorType.False Then
                For Each rowCustOrder As DataRow In dtsCustOrder.Tables(0).Rows
                    typPrintRequest.DocumentType = EnumPrintRequestDocumentType.CustOrdDocumentStorageThirdPartyInvoice
                    typPrintRequest.DocumentID = CLng(rowCustOrder.Item("ID"))
                    typPrintRequest.PrinterAreaID = typServerQueue.PrinterAreaID
                    typPrintRequest.UserID = typServerQueue.UserID
                    SQL = clsPrintRequest.GetSQL_Insert_PrintRequest(typPrintRequest, typconnection)
                    typconnection.dbcConnector.ExecSQL(SQL)
                Next
            End If
        Catch ex As Exception
            typconnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the PickCustOrderBulkSlipkMoveStock call for one staged line, or an empty builder
    ''' when QtyPicked is not positive. Its arguments are: slip, picked quantity, line bin, product,
    ''' unit, serial, grade, dates (NULL when missing), destination, stock bin and user. No
    ''' separator is added after it; the caller's next statement begins with a space.
    ''' </summary>
    Private Shared Function GetSQL_MoveCustomerOrderBulkSlipStock(typConnection As clsConnectionVars, rowBatchLine As DataRow, typServerQueue As cls_ServerQueue) As System.Text.StringBuilder
        Dim sSQL As New Text.StringBuilder

        Try
            With rowBatchLine
                If Val(.Item("QtyPicked").ToString) > 0 Then
                    sSQL.Append("EXEC dbo.PickCustOrderBulkSlipkMoveStock " & .Item("BulkPickSlipID") & ", " & .Item("QtyPicked") & ", " & .Item("BinLocationID"))
                    sSQL.Append(", " & .Item("ProductID") & ", " & .Item("ProductUOMID") & ", " & typConnection.dbcConnector.Str2SQL(.Item("SerialBatch").ToString))
                    sSQL.Append(", " & .Item("GradeID"))
                    If IsDBNull(.Item("UseByDate")) = True Then
                        sSQL.Append(", NULL ")
                    Else
                        sSQL.Append(", " & typConnection.dbcConnector.Date2SQL(CDate(.Item("UseByDate"))))
                    End If

                    If IsDBNull(.Item("MfgDate")) = True Then
                        sSQL.Append(", NULL ")
                    Else
                        sSQL.Append(", " & typConnection.dbcConnector.Date2SQL(CDate(.Item("MfgDate"))))
                    End If

                    sSQL.Append(", " & .Item("DestinationID") & ", " & .Item("StockBinLocationID") & ", " & typServerQueue.UserID)
                End If
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function


    ''' <summary>
    ''' Fills the two ByRef datasets: the staged slip header, joined to the slip for its principal,
    ''' warehouse, status, assignee and slip number; and the staged lines. Both must have rows. A
    ''' missing header or missing lines is reported and returns False, which ProcessEntry counts as
    ''' a failed attempt.
    ''' </summary>
    Private Shared Function GetCustomerOrderBulkSlipDetails(lBulkPickSlipID As Long, ByRef dtsBulkSlipDets As DataSet, ByRef dtsCustOrderLines As DataSet, typConnection As clsConnectionVars) As Boolean

        Try
            Dim sSQL As New Text.StringBuilder
            sSQL.AppendLine("SELECT ServerCustomerOrderBulkPick.*")
            sSQL.AppendLine(", CustomerOrderBulkSlip.PrincipalID, CustomerOrderBulkSlip.WarehouseID, CustomerOrderBulkSlip.StatusID, CustomerOrderBulkSlip.AssignedToID ")
            sSQL.AppendLine(", CustomerOrderBulkSlip.SlipNumber")
            sSQL.AppendLine("FROM ServerCustomerOrderBulkPick ")
            sSQL.AppendLine("INNER JOIN CustomerOrderBulkSlip ON CustomerOrderBulkSlip.ID = ServerCustomerOrderBulkPick.BulkPickSlipID")
            sSQL.AppendLine("WHERE ServerCustomerOrderBulkPick.BulkPickSlipID = " & lBulkPickSlipID)

            dtsBulkSlipDets = typConnection.dbcConnector.GetDataSet(sSQL.ToString)
            sSQL.Clear()

            If typConnection.dbcConnector.DatasetIsEmpty(dtsBulkSlipDets) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            ElseIf typConnection.dbcConnector.DatasetIsEmpty(dtsBulkSlipDets) = TrueFalseErrorType.True Then
                'end here as header doens't exist
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, New Exception("Unable to find header pick information for Order ID " & lBulkPickSlipID), MsgBoxStyle.Critical)
                Return False
            End If


            sSQL.AppendLine("SELECT * FROM ServerCustomerOrderBulkPickBatches WHERE BulkPickSlipID = " & lBulkPickSlipID)
            dtsCustOrderLines = typConnection.dbcConnector.GetDataSet(sSQL.ToString)
            sSQL.Clear()

            If typConnection.dbcConnector.DatasetIsEmpty(dtsCustOrderLines) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            ElseIf typConnection.dbcConnector.DatasetIsEmpty(dtsCustOrderLines) = TrueFalseErrorType.True Then
                'end here as lines don't exist
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, New Exception("No pick lines found when picking bulk pick ID " & lBulkPickSlipID), MsgBoxStyle.Critical)
                Return False
            End If

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

#End Region


#Region "Label Verification"

    ''' <summary>
    ''' Applies a staged label verification. It reads the bulk slip and manifest IDs and skips
    ''' deleted slips. In one transaction it marks the slip, and possibly the manifest, as verified,
    ''' then walks the manifest's orders to despatch them and request invoices as preferences allow.
    ''' After the commit it writes audit rows and deletes the staging row.
    ''' </summary>
    Private Shared Function ProcessLabelVerification(typServerQueue As cls_ServerQueue, typConnection As clsConnectionVars) As Boolean
        Dim lBulkSlipID As Long
        Dim lManifestID As Long
        Try
            Dim sSQL As New Text.StringBuilder
            Dim bSuccess As Boolean
            Dim dtsServerLabelVerification As DataSet = Nothing
            Dim strAppVersion As String = typConnection.chlHandler._sApplicationVersion

            sSQL.AppendLine("SELECT * FROM ServerLabelVerification WHERE ID = " & typServerQueue.ReferenceID)
            dtsServerLabelVerification = typConnection.dbcConnector.GetDataSet(sSQL.ToString)
            sSQL.Clear()

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsServerLabelVerification)

                Case TrueFalseErrorType.Error
                    'We have truly errored!
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False

                Case TrueFalseErrorType.True
                    'nothing to verify
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, New Exception("Label Verification not found "), MsgBoxStyle.Critical)
                    Return False

                ' Only the first staged row is read, and its IDs decide everything that follows.
                Case TrueFalseErrorType.False
                    With dtsServerLabelVerification.Tables(0).Rows(0)
                        lBulkSlipID = CLng(.Item("BulkSlipID"))
                        lManifestID = CLng(.Item("ManifestID"))

                    End With

            End Select

            ' A slip whose status maps to Deleted counts as done. True is returned and the queue
            ' row is removed, while the staging row stays.
            If clsParamVar.GetEnum(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", clsCustomerOrderBulkSlip.GetCustomerOrderBulkSlip(lBulkSlipID, typConnection).StatusID, ReturnTypes.NumField1, False) = eCustOrdPhysicalStatus.Deleted Then Return True
            bSuccess = typConnection.dbcConnector.BeginTransaction
            If bSuccess = False Then Return False
            'Update tables

            'bulk slip
            If lBulkSlipID > 0 Then
                ' With a slip, the slip is marked verified by the queuing user at the time the row
                ' was queued. The manifest is marked only once no slip on it remains unverified.
                ' Without a slip, the manifest is marked directly.
                sSQL.AppendLine(" UPDATE CustomerOrderBulkSlip SET LabelsVerifiedFlag = " & YesNoType.Yes)

                sSQL.AppendLine(" , LabelsVerifiedByUserID = " & typServerQueue.UserID)
                sSQL.AppendLine(" , LabelsVerifiedDateTime = " & typConnection.dbcConnector.Date2SQL(typServerQueue.LogWhen))

                sSQL.AppendLine(" WHERE ID = " & lBulkSlipID)
                sSQL.AppendLine(" IF NOT EXISTS(SELECT ID FROM CustomerOrderBulkSlip WHERE ManifestID = " & lManifestID & " AND LabelsVerifiedFlag = " & YesNoType.No & ") ")
                sSQL.AppendLine("    UPDATE TMS_Manifest SET LabelsVerifiedFlag = " & YesNoType.Yes & " WHERE ID = " & lManifestID)
            Else

                'manifest
                sSQL.AppendLine(" UPDATE TMS_Manifest SET LabelsVerifiedFlag = " & YesNoType.Yes & " WHERE ID = " & lManifestID)
            End If
            'order header
            sSQL.AppendLine(" DECLARE Csr Cursor LOCAL FOR ")
            ' A local cursor visits each order on the manifest once. An item line linked to an
            ' order line finds its order through that line; otherwise the order named on the
            ' consignment is used. Consignments without an order are excluded, and with a slip
            ' only that slip's orders are kept. Orders are visited from the highest manifest
            ' position down.
            sSQL.AppendLine(" SELECT ")
            sSQL.AppendLine("     CustomerOrder.ID AS CustomerOrderID ")
            sSQL.AppendLine("   , CustomerOrder.CustomerID ")
            sSQL.AppendLine(" FROM TMS_ManifestLine ")
            sSQL.AppendLine(" INNER JOIN TMS_CNItemLine ON TMS_CNItemLine.ID = TMS_ManifestLine.CNItemLineID ")
            sSQL.AppendLine(" INNER JOIN TMS_ConsignmentLine ON TMS_ConsignmentLine.ID = TMS_CNItemLine.ConsignmentLineID ")
            sSQL.AppendLine(" INNER JOIN TMS_Consignment ON TMS_Consignment.ID = TMS_ManifestLine.ConsignmentID ")
            sSQL.AppendLine(" LEFT JOIN CustomerOrderLine ON CustomerOrderLine.ID = TMS_CNItemLine.CustomerOrderLineID ")
            sSQL.AppendLine(" LEFT JOIN CustomerOrder ON (CustomerOrderLine.ID IS NOT NULL AND CustomerOrder.ID = CustomerOrderLine.CustomerOrderID) ")
            sSQL.AppendLine(" OR (CustomerOrderLine.ID IS NULL AND CustomerOrder.ID = TMS_Consignment.CustomerOrderID) ")
            sSQL.AppendLine(" WHERE TMS_ManifestLine.ManifestID = " & lManifestID)
            sSQL.AppendLine(" AND TMS_Consignment.CustomerOrderID > 0 ")
            If lBulkSlipID > 0 Then
                sSQL.AppendLine(" AND CustomerOrder.BulkPickSlipID = " & lBulkSlipID)
            End If
            sSQL.AppendLine(" GROUP BY CustomerOrder.ID, CustomerOrder.CustomerID ")
            sSQL.AppendLine(" ORDER BY MIN(TMS_ManifestLine.OrderPosition) DESC ")
            sSQL.AppendLine(" DECLARE @CustomerOrderID AS Bigint ")
            sSQL.AppendLine(" DECLARE @CustomerID AS Bigint ")
            sSQL.AppendLine(" DECLARE @DocumentCopies AS Int ")
            sSQL.AppendLine(" OPEN Csr ")
            sSQL.AppendLine(" FETCH NEXT FROM Csr INTO @CustomerOrderID, @CustomerID ")
            sSQL.AppendLine(" WHILE @@FETCH_STATUS = 0 ")
            sSQL.AppendLine(" BEGIN ")
            ' DESPATCH_ORDERS_VERIFICATION adds a despatch call per order.
            ' PDA_PRINT_THIRD_PARTY_INVOICES adds a print request with document type 10 and the
            ' debtor's DocumentCopies. Both preferences are read once, when the SQL is built, not
            ' per order.
            If clsClientPreferences.GetClientPrefDefaultID("DESPATCH_ORDERS_VERIFICATION", typConnection) = clsYesNoVar.Yes(typConnection) Then
                sSQL.AppendLine("        EXEC dbo.DespatchCustOrder @CustomerOrderID , " & typServerQueue.UserID & ", 1, 0 ")
            End If
            If clsClientPreferences.GetClientPrefDefaultID("PDA_PRINT_THIRD_PARTY_INVOICES", typConnection) = clsYesNoVar.Yes(typConnection) Then
                sSQL.AppendLine("        SELECT @DocumentCopies = DocumentCopies FROM Debtor WHERE ID = @CustomerID ")
                sSQL.AppendLine("        INSERT INTO PrintRequest(DocumentID, DocumentType, RequestDate, UserID, PrinterAreaID, Copies, LastUpdated) ")
                sSQL.AppendLine("          VALUES(@CustomerOrderID, 10, GetDate(), " & typServerQueue.UserID & ", " & typServerQueue.PrinterAreaID & ", @DocumentCopies, GetDate() )")
            End If
            sSQL.AppendLine("        FETCH NEXT FROM Csr INTO @CustomerOrderID, @CustomerID ")
            sSQL.AppendLine(" END ")
            sSQL.AppendLine(" CLOSE Csr ")
            sSQL.AppendLine(" DEALLOCATE Csr ")

            ' The verification SQL runs as one statement inside the transaction, and the commit
            ' follows only if it succeeded.
            bSuccess = typConnection.dbcConnector.ExecSQL(sSQL.ToString)

            If bSuccess Then bSuccess = typConnection.dbcConnector.CommitTransaction()
            sSQL.Clear()

            If bSuccess Then
                ' The audit rows are written after the commit, one per distinct order on the slip
                ' that has a label-verified item line. Each is stamped with the queued time, this
                ' machine's IP address and name, the current language and the application version.
                ' A second audit entry records the slip number.
                sSQL.AppendLine(" INSERT INTO AuditLog (UserID, AuditTime, SourceEnum, ActionEnum, SourceIPAddress, SourcePCName, ReferenceCode, LangID, VersionNumber, Description) ")
                sSQL.AppendLine(" SELECT DISTINCT ")
                sSQL.AppendLine(typServerQueue.UserID & ", " & typConnection.dbcConnector.Date2SQL(typServerQueue.LogWhen))
                sSQL.AppendLine(" , " & EnumAuditLog_SourceName.Customer_Order_Bulk_Slip & ", " & EnumAuditLog_Action.LabelVerification)
                sSQL.AppendLine(" , " & typConnection.dbcConnector.Str2SQL(clsCommonFunctions.GetLocalIPAddress(typConnection, clsCommonFunctions.enumIPAddressType.SysPrefDefault)))
                sSQL.AppendLine(" , " & typConnection.dbcConnector.Str2SQL(Environment.MachineName.ToString))
                sSQL.AppendLine(" , [CustomerOrder].[ID] ")
                sSQL.AppendLine(" , " & typConnection.chlHandler.Language.CurrentLanguageID)
                sSQL.AppendLine(" , " & typConnection.dbcConnector.Str2SQL(strAppVersion))
                sSQL.AppendLine(" , [CustomerOrder].[OrderNo] + '-' + [CustomerOrder].[BackOrderNo]")
                sSQL.AppendLine(" FROM ")
                sSQL.AppendLine("   TMS_ManifestLine ")
                sSQL.AppendLine(" INNER JOIN TMS_CNItemLine ON TMS_CNItemLine.ID = TMS_ManifestLine.CNItemLineID ")
                sSQL.AppendLine(" INNER JOIN CustomerOrderLine ON CustomerOrderLine.ID = TMS_CNItemLine.CustomerOrderLineID ")
                sSQL.AppendLine(" INNER JOIN CustomerOrder ON CustomerOrderLine.CustomerOrderID = CustomerOrder.ID ")
                sSQL.AppendLine(" WHERE CustomerOrder.BulkPickSlipID = " & lBulkSlipID & " ")
                sSQL.AppendLine(" AND TMS_CNItemLine.LabelVerified = " & YesNoType.Yes & " ")

                bSuccess = typConnection.dbcConnector.ExecSQL(sSQL.ToString)

                'Audit the bulk slip
                Dim typBulkSlip As cls_CustomerOrderBulkSlip = clsCustomerOrderBulkSlip.GetCustomerOrderBulkSlip(lBulkSlipID, typConnection)
                clsAuditLog.AuditLog(EnumAuditLog_SourceName.Customer_Order_Bulk_Slip, EnumAuditLog_Action.LabelVerification, lBulkSlipID.ToString,
                "Slip No: " & typBulkSlip.SlipNumber, typConnection, False)

            End If


            If bSuccess Then
                ' The staging row is deleted only when the audit insert also succeeded.
                typConnection.dbcConnector.ExecSQL("DELETE FROM ServerLabelVerification WHERE ID = " & typServerQueue.ReferenceID)
            End If
            If bSuccess = False Then
                typConnection.dbcConnector.RollbackTransaction()

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

            Return bSuccess

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

#End Region

#Region "Realocate Reservations Auto re-alocation when there are backorder and minimum fullfilment happens"
    ''' <summary>
    ''' Reallocates reserved stock for every customer order whose NeedsReAllocationFlag is 1. The
    ''' queue row's own fields are not used, so the method can be called with a blank object. Each
    ''' order is reloaded and skipped if its flag has been cleared or a reallocation lock is held.
    ''' Otherwise it is rebuilt with lines and batch details, given fresh allocations, and saved
    ''' with the flag cleared. The first failed order stops the loop with False.
    ''' </summary>
    Public Shared Function ProcessReAllocateReservations(typServerQueue As cls_ServerQueue, typConnection As clsConnectionVars, ByVal lstRePriceList As List(Of cls_ServerQueue)) As Boolean
        Dim bSuccess As Boolean
        Try
            Dim sSQL As String = ""
            sSQL = "SELECT ID, OperationalStatusID, LastUpdated FROM CustomerOrder WHERE NeedsReAllocationFlag = 1"

            Dim dtsCustomerOrde As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            'Make sure actual records exist
            If typConnection.dbcConnector.DatasetIsEmpty(dtsCustomerOrde) = TrueFalseErrorType.True Then
                ' No flagged orders counts as success.
                Return True
            ElseIf typConnection.dbcConnector.DatasetIsEmpty(dtsCustomerOrde) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Return False
            End If
            Dim typCustomerOrder As cls_CustomerOrder
            Dim dtsCustOrderLines As DataSet
            Dim dtsCustOrderBatchLines As DataSet
            Dim lCustomerOrderID As Long
            Dim typCustOrderLine As cls_CustomerOrderLine

            ' The lock type ID is looked up once. A held lock makes this pass skip the order,
            ' which stays flagged for a later pass.
            Dim lReAllocateRecordLock As Long = clsParamVar.GetID(typConnection, "RECORD_LOCK_TYPE", eRecordLockType.ReAllocateReservedStock, ReturnTypes.NumField1, False)
            For Each rowTopOrder As DataRow In dtsCustomerOrde.Tables(0).Rows
                lCustomerOrderID = CLng(rowTopOrder.Item("ID"))
                ' The order is read again because its flag may have been cleared since the list
                ' was selected.
                typCustomerOrder = clsCustomerOrder.GetCustomerOrder(lCustomerOrderID, typConnection, False)
                'Get reallocation flag after getting customer order again in case other process reserve stock.
                If typCustomerOrder.NeedsReAllocationFlag = YesNoType.No Then
                    'Continue as another process reserve stock before this process.
                    Continue For
                End If
                'Check Lock 
                If clsRecordLock.CheckLock(lReAllocateRecordLock, lCustomerOrderID, False, typConnection, "", "", 0) = TrueFalseErrorType.True Then
                    'Continue Reserve as the customer order allow partial action. Let other process busy reserving stock.
                    Continue For
                End If
                'get order lines and batch lines
                dtsCustOrderLines = clsCustomerOrderLine.GetCustomerLines(typCustomerOrder, typConnection, False)
                ' Lines and batch details are loaded as datasets and then populated into the order
                ' object. A populate failure ends the whole pass with False.
                dtsCustOrderBatchLines = clsCustomerOrderBatchDetail.GetCustomerOrderBatchDetails(typCustomerOrder, typConnection)
                bSuccess = clsCustomerOrderLine.PopulateOrderLines(typCustomerOrder, dtsCustOrderLines, dtsCustOrderBatchLines, typConnection)
                If bSuccess = False Then
                    Return False
                End If
                'get order totals
                clsCustomerOrder.PopulateAllocationsAndStatus(typCustomerOrder, typConnection)

                For Each rowCustOrdLine As DataRow In dtsCustOrderLines.Tables(0).Rows
                    ' Each line row takes SOHQtyAllocated from the first order line with the same
                    ' ProductID, so line rows sharing a product all receive that first line's
                    ' value.
                    typCustOrderLine = typCustomerOrder.CustomerOrderLines.Find(Function(typSearchLine As cls_CustomerOrderLine) typSearchLine.ProductID = rowCustOrdLine.Item("ProductID"))
                    rowCustOrdLine.Item("SOHQtyAllocated") = typCustOrderLine.SOHQtyAllocated
                Next rowCustOrdLine

                typCustomerOrder.NeedsReAllocationFlag = YesNoType.No
                ' Saving with the flag cleared removes the order from later passes. A new
                ' consignment created during the save is queued for repricing under the
                ' Consignment reference type.
                bSuccess = clsCustomerOrder.UpdateCustomerOrder(typCustomerOrder, False, False, typConnection, False, False)

                'add re-pricing if any new can comsignments were created at end of re-allocation
                If bSuccess = True AndAlso typCustomerOrder._NewConsignment IsNot Nothing AndAlso typCustomerOrder._NewConsignment.ID > 0 Then
                    Dim typNewServerQueue As New cls_ServerQueue
                    typNewServerQueue.ReferenceTypeEnum = eServerQueueReferenceType.Consignment
                    typNewServerQueue.ReferenceID = typCustomerOrder._NewConsignment.ID
                    lstRePriceList.Add(typNewServerQueue)
                End If

                If bSuccess = False Then
                    Return False
                End If

            Next rowTopOrder
            Return bSuccess
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

#End Region


#Region "Purchase Order"
    ''' <summary>
    ''' Saves staged receipt rows that are not tied to an existing order line (PurchaseOrderLineID 0
    ''' or less) as new lines of lPurchaseOrderID, passing 0 as the line ID. The rows are found by
    ''' the staged order's ID (dtsPurchaseOrder), which for an order made on the handheld is not
    ''' the new order's. Rows with zero QtyReceived are skipped.
    ''' Returns True when there is nothing to save.
    ''' </summary>
    Private Shared Function SaveNewPurchaseOrderLines(dtsPurchaseOrder As DataSet, lPurchaseOrderID As Long, bIsPartReceived As Boolean, typConnection As clsConnectionVars)
        SaveNewPurchaseOrderLines = True
        Dim sSQL As String
        Try

            sSQL = "SELECT * FROM ServerPurchaseOrderBinLine WHERE PurchaseOrderID = " & dtsPurchaseOrder.Tables(0).Rows(0).Item("PurchaseOrderID").ToString & " AND PurchaseOrderLineID <= 0 "
            Dim dtsPurchaseOrderBin As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            If typConnection.dbcConnector.DatasetIsEmpty(dtsPurchaseOrder) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                SaveNewPurchaseOrderLines = False
            End If
            If dtsPurchaseOrderBin.Tables(0).Rows.Count > 0 Then
                Dim stbSQL As Object = New System.Text.StringBuilder
                For Each rowPurchaseOrderBinLine As DataRow In dtsPurchaseOrderBin.Tables(0).Rows
                    If Val(rowPurchaseOrderBinLine.Item("QtyReceived")) <> 0 Then
                        ' Each call passes 0 as the line ID and, after the bin, a fixed 0 followed
                        ' by the receipt flag as yes/no. Calls are appended with no separator
                        ' other than the leading space of ' EXEC'.
                        stbSQL.Append(" EXEC dbo.SavePurchaseOrderBinLine " & lPurchaseOrderID & ", 0 ")
                        stbSQL.Append(", " & rowPurchaseOrderBinLine.Item("ProductID"))
                        stbSQL.Append(", " & typConnection.dbcConnector.Str2SQL(rowPurchaseOrderBinLine.Item("SerialBatch").ToString))
                        stbSQL.Append(", " & rowPurchaseOrderBinLine.Item("QtyReceived"))
                        stbSQL.Append(", " & rowPurchaseOrderBinLine.Item("UOMID"))
                        stbSQL.Append(", " & rowPurchaseOrderBinLine.Item("GradeID"))
                        If IsDBNull(rowPurchaseOrderBinLine.Item("UseByDate")) = False Then
                            stbSQL.Append(", " & typConnection.dbcConnector.Date2SQL(CDate(rowPurchaseOrderBinLine.Item("UseByDate"))))
                        Else
                            stbSQL.Append(", NULL")
                        End If

                        stbSQL.Append(", " & rowPurchaseOrderBinLine.Item("BinLocationID"))
                        stbSQL.Append(", 0 ")
                        stbSQL.Append(", " & clsCommonFunctions.BooleanToYesNo(bIsPartReceived, typConnection))
                    End If
                Next
                ' The whole set runs as one statement inside the transaction opened by
                ' ProcessPurchaseOrder.
                If SaveNewPurchaseOrderLines = True Then
                    SaveNewPurchaseOrderLines = typConnection.dbcConnector.ExecTransaction(stbSQL.ToString)
                    stbSQL.Clear()
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Posts a staged purchase order. A staged OrderNo marks a new order, which is inserted first.
    ''' For an existing order, each line is rebuilt in memory from its staged bin lines, with costs,
    ''' tax and backorders recalculated. Inserting a new order and saving unmatched staged lines
    ''' happen inside a transaction. The order is saved through UpdatePurchaseOrder after the
    ''' commit, and the staging rows are then deleted by the staged order ID.
    ''' </summary>
    Private Shared Function ProcessPurchaseOrder(typServerQueue As cls_ServerQueue, typConnection As clsConnectionVars) As Boolean
        Dim bIsNewPurchaseOrder As Boolean
        Dim bSuccess As Boolean = True
        Try
            ' When a user is given, the handler's user becomes the queuing user for the rest of
            ' the run.
            If typServerQueue.UserID > 0 Then
                typConnection.chlHandler.UserID = CInt(typServerQueue.UserID)
            End If
            Dim strSQL = "SELECT * FROM ServerPurchaseOrder WHERE PurchaseOrderID = " & typServerQueue.ReferenceID
            Dim dtsServerPurchaseOrder As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsServerPurchaseOrder)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    typConnection.chlHandler.LogError("ProcessPurchaseOrder", "Unable to find header purchase order information for Purchase Order ID " & typServerQueue.ReferenceID)
                    Return False
            End Select
            Dim rowPurchaseOrder As DataRow = dtsServerPurchaseOrder.Tables(0).Rows(0)
            Dim lPurchaseOrderID = CLng(rowPurchaseOrder.Item("PurchaseOrderID"))
            Dim lLastOrderID As Long = lPurchaseOrderID
            Dim sOrderNo As String = ""
            If IsDBNull(rowPurchaseOrder.Item("OrderNo")) = False Then sOrderNo = CStr(rowPurchaseOrder.Item("OrderNo"))
            ' An order number present in the staging row is what marks the order as new.
            bIsNewPurchaseOrder = Not String.IsNullOrEmpty(sOrderNo)
            Dim strSaveSQL As String
            bSuccess = typConnection.dbcConnector.BeginTransaction()
            If bSuccess = False Then Return False
            If bIsNewPurchaseOrder Then
                strSaveSQL = "EXEC dbo.InsertPurchaseOrder " & rowPurchaseOrder.Item("PrincipalID") & ", " & rowPurchaseOrder.Item("WarehouseID") & ", " & rowPurchaseOrder.Item("SupplierID") & ", "
                strSaveSQL &= typConnection.dbcConnector.Str2SQL(CStr(rowPurchaseOrder.Item("Reference"))) & ", " & rowPurchaseOrder.Item("UserID") & ", " & typConnection.dbcConnector.Str2SQL(CStr(rowPurchaseOrder.Item("DeliveryDocketNo")))
                bSuccess = typConnection.dbcConnector.ExecTransaction(strSaveSQL)
                ' The new order's identity replaces lPurchaseOrderID, while lLastOrderID keeps the
                ' staged ID for deleting the staging rows later.
                If bSuccess Then lPurchaseOrderID = typConnection.dbcConnector.Identity
            End If
            Dim typPurchaseOrder As cls_PurchaseOrder = clsPurchaseOrder.GetPurchaseOrderDetails(lPurchaseOrderID, typConnection, True)
            Dim lStatusReceipted As Long = clsParamVar.GetID(typConnection, "PURCHASE_ORDER_STATUS", ePurchaseOrderStatus.Receipted, ReturnTypes.NumField1, False)
            Dim lStatusCreated As Long = clsParamVar.GetID(typConnection, "PURCHASE_ORDER_STATUS", ePurchaseOrderStatus.Created, ReturnTypes.NumField1, False)
            ' bReceiptAll is True when the staged status equals Receipted, and is passed on as the
            ' receipt flag for the new lines.
            Dim bReceiptAll = rowPurchaseOrder.Item("StatusID") = lStatusReceipted
            Dim bOrderIsClosed = rowPurchaseOrder.Item("StatusID") = lStatusCreated
            With typPurchaseOrder
                'this should only contain the main order details if we have gotten here though
                If Not String.IsNullOrEmpty(sOrderNo) Then
                    .OrderNo = sOrderNo
                    .BackOrderNo = CStr(rowPurchaseOrder.Item("BackOrderNo"))
                    .OrderDate = CDate(rowPurchaseOrder.Item("OrderDate"))
                    .DateWanted = CDate(rowPurchaseOrder.Item("DateWanted"))
                    .AllowBackorderFlag = CType(rowPurchaseOrder.Item("AllowBackOrderFlag"), YesNoType)
                End If
                .PrincipalID = CLng(rowPurchaseOrder.Item("PrincipalID"))
                .SupplierID = CLng(rowPurchaseOrder.Item("SupplierID"))
                .WarehouseID = CLng(rowPurchaseOrder.Item("WarehouseID"))
                .Reference = CStr(rowPurchaseOrder.Item("Reference"))
                .DeliveryDocketNo = CStr(rowPurchaseOrder.Item("DeliveryDocketNo"))
                .StatusID = CLng(rowPurchaseOrder.Item("StatusID"))
                .ReceiptDate = CDate(rowPurchaseOrder.Item("ReceiptDate"))
                .ReceiptedByID = CLng(rowPurchaseOrder.Item("UserID"))
                .LastUpdatedByID = CLng(rowPurchaseOrder.Item("UserID"))
                .LastUpdated = Now()
                ' _IsReceipt is True for any status other than Receipted; backorder quantities are
                ' worked out only in that case.
                ._IsReceipt = Not .StatusID = lStatusReceipted
            End With

            If bIsNewPurchaseOrder Then
                typPurchaseOrder.ActualReceiptDate = Now
                typPurchaseOrder.ReceiptNotes = ""
            End If

            Dim bBackOrderAdd As Boolean = False
            If bSuccess Then bSuccess = SaveNewPurchaseOrderLines(dtsServerPurchaseOrder, lPurchaseOrderID, bReceiptAll, typConnection)

            ' Line rebuilding applies only to existing orders; a new order's lines come from
            ' SaveNewPurchaseOrderLines alone.
            If bSuccess = True And Not bIsNewPurchaseOrder Then
                For Each typPurchaseOrderLine As cls_PurchaseOrderLine In typPurchaseOrder.PurchaseOrderLines
                    Dim strBatchSQL = "SELECT * FROM ServerPurchaseOrderBinLine WHERE PurchaseOrderLineID = " & typPurchaseOrderLine.ID
                    Dim dtsPurchaseOrderBatchLines As DataSet = typConnection.dbcConnector.GetDataSet(strBatchSQL)

                    If typConnection.dbcConnector.DatasetIsEmpty(dtsServerPurchaseOrder) = TrueFalseErrorType.Error Then
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        bSuccess = False
                    End If
                    If dtsPurchaseOrderBatchLines.Tables(0).Rows.Count > 0 Then
                        Dim cLineQtyReceived As Decimal = 0
                        Dim lProductID As Long = 0
                        For Each rowPOrderBatchDetails As DataRow In dtsPurchaseOrderBatchLines.Tables(0).Rows
                            If lProductID = 0 Then lProductID = CLng(rowPOrderBatchDetails.Item("ProductID"))
                            ' Sums the staged quantities for the line, so three scans of 1, 1 and
                            ' 2 give a QtyReceived of 4. The product comes from the first scan.
                            cLineQtyReceived = cLineQtyReceived + rowPOrderBatchDetails.Item("QtyReceived")
                        Next

                        With typPurchaseOrderLine
                            'serial or batch, the product is the same for all scanned lines,
                            'so take it from the scan in case the line was not populated with it
                            .ProductID = lProductID

                            .QtyReceived = cLineQtyReceived
                            ' Costs follow from the new quantity. For example, 5 received at a
                            ' unit cost of 2.00 gives an extended cost of 10.00; a 10 percent tax
                            ' gives 10 x 10 / 100 = 1.00 before rounding, for a line total of
                            ' 11.00.
                            .LineExtendedCost = .QtyReceived * .UnitCost
                            .Tax = gcmlFunction.RoundNumber(.LineExtendedCost * (._TaxPercentage / 100), -1)
                            .LineTotal = .LineExtendedCost + .Tax
                            .LocalExtendedCost = .LocalUnitCost * .QtyReceived
                            If typPurchaseOrder._IsReceipt Then
                                If typPurchaseOrder.AllowBackorderFlag = YesNoType.Yes Then
                                    ' When receiving with backorders allowed, a short receipt
                                    ' creates a backorder for the difference. For example, 8
                                    ' ordered and 5 received gives a QtyBackOrder of 3 and marks
                                    ' the order for a backorder below.
                                    If .QtyReceived < .QtyOrdered Then
                                        .QtyBackOrder = .QtyOrdered - .QtyReceived
                                        bBackOrderAdd = True
                                    End If
                                End If
                            End If
                        End With
                        For Each rowReceivedProduct As DataRow In dtsPurchaseOrderBatchLines.Tables(0).Rows
                            Dim decQtyReceived As Decimal = CDec(rowReceivedProduct.Item("QtyReceived"))
                            Dim typPurchaseOrderBatchDetail As New cls_PurchaseOrderBatchDetail
                            With typPurchaseOrderBatchDetail
                                .PurchaseOrderID = lPurchaseOrderID
                                .PurchaseOrderLineID = typPurchaseOrderLine.ID
                                ' Each staged scan becomes a batch detail with QtyOrdered set to
                                ' the scanned quantity. For a Receipted order the quantity is held
                                ' in PDAQtyReceived and QtyReceived is 0; otherwise it goes
                                ' straight to QtyReceived.
                                .QtyOrdered = decQtyReceived

                                If typPurchaseOrder.StatusID = lStatusReceipted Then
                                    .PDAQtyReceived = decQtyReceived
                                    .QtyReceived = 0
                                Else
                                    .QtyReceived = decQtyReceived
                                End If

                                .SerialBatch = CStr(rowReceivedProduct.Item("SerialBatch"))
                                If IsDBNull(rowReceivedProduct.Item("UseByDate")) = False Then
                                    .UseByDate = CDate(rowReceivedProduct.Item("UseByDate"))
                                End If
                                If IsDBNull(rowReceivedProduct.Item("MfgDate")) = False Then
                                    .MfgDate = CDate(rowReceivedProduct.Item("MfgDate"))
                                End If
                                .GradeID = CLng(rowReceivedProduct.Item("GradeID"))
                                .BinLocationID = CLng(rowReceivedProduct.Item("BinLocationID"))
                            End With
                            typPurchaseOrderLine.BatchDetailLines.Add(typPurchaseOrderBatchDetail)
                        Next
                    Else
                        ' A line with no staged scans keeps its current QtyReceived, but its
                        ' costs, tax and backorder are recalculated in the same way.
                        With typPurchaseOrderLine
                            .LineExtendedCost = .QtyReceived * .UnitCost
                            .Tax = gcmlFunction.RoundNumber(.LineExtendedCost * (._TaxPercentage / 100), -1)
                            .LineTotal = .LineExtendedCost + .Tax
                            .LocalExtendedCost = .LocalUnitCost * .QtyReceived
                            If typPurchaseOrder._IsReceipt Then
                                If typPurchaseOrder.AllowBackorderFlag = YesNoType.Yes Then
                                    If .QtyReceived < .QtyOrdered Then
                                        .QtyBackOrder = .QtyOrdered - .QtyReceived
                                        bBackOrderAdd = True
                                    End If
                                End If
                            End If
                        End With
                    End If

                Next

            End If

            ' _CreateBackOrder is raised only when some line came up short while receiving with
            ' backorders allowed.
            If typPurchaseOrder._IsReceipt Then
                If typPurchaseOrder.AllowBackorderFlag = YesNoType.Yes Then
                    If bBackOrderAdd Then typPurchaseOrder._CreateBackOrder = True
                End If
            End If
            ' Only the new-order insert and the new-line saves are inside this transaction; the
            ' order saves below run after the commit.
            If bSuccess = True Then bSuccess = typConnection.dbcConnector.CommitTransaction

            If bSuccess = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            End If
            ' After the commit, the new order is reloaded with its lines, given the staged number and
            ' dates, set to Created with the staged receipt date and user, and saved again.
            ' AssignedToID is cleared before each save.
            If bIsNewPurchaseOrder Then
                Dim typnewPurchaseOrder = clsPurchaseOrder.GetPurchaseOrderDetails(lPurchaseOrderID, typConnection, True)
                With typnewPurchaseOrder
                    .OrderNo = typPurchaseOrder.OrderNo
                    .BackOrderNo = typPurchaseOrder.BackOrderNo
                    .OrderDate = typPurchaseOrder.OrderDate
                    .DateWanted = typPurchaseOrder.DateWanted
                    .AllowBackorderFlag = typPurchaseOrder.AllowBackorderFlag
                    .ReceiptDate = rowPurchaseOrder.Item("ReceiptDate")
                    .ActualReceiptDate = rowPurchaseOrder.Item("ReceiptDate")
                    .ReceiptedByID = rowPurchaseOrder.Item("UserID")
                    .LastUpdatedByID = rowPurchaseOrder.Item("UserID")
                    .LastUpdated = Now
                    .StatusID = lStatusCreated
                    ._IsReceipt = True

                End With
                typConnection.dbcConnector.ExecSQL("UPDATE PurchaseOrder SET AssignedToID = 0 WHERE ID = " & lPurchaseOrderID)
                bSuccess = clsPurchaseOrder.UpdatePurchaseOrder(typnewPurchaseOrder, False, typConnection)

            End If
            ' An existing order is saved from the object rebuilt above, after the staged user and
            ' the current time are stamped as its last update.
            If bSuccess = True And bIsNewPurchaseOrder = False Then
                With typPurchaseOrder
                    .LastUpdated = Now
                    .LastUpdatedByID = CLng(rowPurchaseOrder.Item("UserID"))
                End With
                typConnection.dbcConnector.ExecSQL("UPDATE PurchaseOrder SET AssignedToID = 0 WHERE ID = " & lLastOrderID)
                bSuccess = clsPurchaseOrder.UpdatePurchaseOrder(typPurchaseOrder, False, typConnection)
            End If
            ' Staging rows are deleted by the staged ID kept in lLastOrderID, because a new
            ' order's own ID differs from it.
            If bSuccess = True Then
                typConnection.dbcConnector.ExecSQL("DELETE FROM ServerPurchaseOrder WHERE PurchaseOrderID = " & lLastOrderID)
                typConnection.dbcConnector.ExecSQL("DELETE FROM ServerPurchaseOrderBinLine WHERE PurchaseOrderID = " & lLastOrderID)
            End If
            Return bSuccess

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False

    End Function
#End Region

End Class
