' Works through the queue of manifest actions sent from PDAs, and keeps consignment and customer
' order delivery dates in line with a manifest. StartProcessPDA_ManifestQueue wraps
' ProcessPDA_ManifestQueue. It then closes and disposes the connection and always raises
' ProcessingComplete. ProcessPDA_ManifestQueue reads unprocessed queue rows oldest first and sends
' each one to a handler by its UpdateType. It can then update the depot and link barcode scan log
' rows to item lines, and finally deletes or flags the row. UpdateDocumentDeliveryDates builds one
' SQL batch of date updates and skips locked records. ProcessManifestInTransitRequest moves a
' manifest to in transit in one transaction and sends alerts after the commit.
Imports ICS.Connections
Imports CentralHandlerLibrary.Handler
Imports DBConnector.DBConnection
Imports DBConnector
Imports <xmlns:ns="DBStructure.xsd">
Imports System.Reflection

Partial Public Class clsTMS_Manifest
    Implements AdvancedTextBox.iGetDetails

#Region "UpdateDocumentDeliveryDates"

    ''' <summary>
    ''' Returns True when there is nothing to do or every statement succeeded. When bWithinTxn is
    ''' True the caller owns the transaction, and this method never begins, commits or rolls it
    ''' back. bFromServer only changes the lock timeout passed to CheckLock.
    ''' </summary>
    Public Shared Function UpdateDocumentDeliveryDates(ByVal typManifest As cls_TMS_Manifest, ByVal typConnection As clsConnectionVars, _
                                              ByVal bWithinTxn As Boolean, Optional ByVal bFromServer As Boolean = False) As Boolean
        ' Created before the Try so that the Finally can dispose it even when the method exits
        ' early.
        Dim dt As New DataTable
        Try
            'IF UpdateDeliveryDate ticked AND Status <> complete
            If typManifest.ID = 0 OrElse typManifest._UpdateDocumentDeliveryDates = False Then
                ' An unsaved manifest (ID 0) or a manifest with the flag off counts as success, so
                ' callers carry on with their own save.
                UpdateDocumentDeliveryDates = True
                Exit Function
            End If

            'Get all consignments on the manifest - where the actual consignment delivery date <> order delivery date then update the consignment delivery date to the order delivery date
            If typManifest.StatusID = clsParamVar.GetID(typConnection, "MANIFEST_STATUS", e_ManifestStatus.Completed) Then
                ' Completed manifests keep their document dates unchanged, and this still reports
                ' success.
                UpdateDocumentDeliveryDates = True
                Return UpdateDocumentDeliveryDates
            End If

            Dim strSQL As String = String.Empty
            ' Returns one row per manifest line, so the same consignment or customer order can
            ' appear on several rows.
            dt = clsManifestLine.GetManifestLinesJoinCustOrders("ManifestID = " & typManifest.ID, typConnection)

            ' Two different record lock types are looked up: the first is checked before each
            ' consignment update, the second before each customer order update.
            Dim lngRecordLockTypeID_Consignment As Long = typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", CType(5, ManageParameters.SearchParam_Types), 1, CType(6, ManageParameters.SearchParam_SortByTypes))
            Dim lngRecordLockTypeID_Journeys As Long = typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", CType(5, ManageParameters.SearchParam_Types), 33, CType(6, ManageParameters.SearchParam_SortByTypes))
            Dim strErrorMessage As String = ""
            Dim strName As String = ""

            ' Keyed by ID, so each consignment and each customer order gets at most one update
            ' statement. The value is the date to write.
            Dim dicConsignmentIDs As New Dictionary(Of Long, Date)
            Dim dicCustOrderIDs As New Dictionary(Of Long, Date)
            ' Shared field, created on the first call with that call's connection and reused by
            ' later calls.
            If _typConsignmentDefaults Is Nothing Then _typConsignmentDefaults = New clsDefaultValueVar(typConnection, "CONSIGNMENT")
            For Each row As DataRow In dt.Rows
                'Only update the consignment once - a consignment could have multiple lines
                If row.Item("ConsignmentID") > 0 AndAlso dicConsignmentIDs.Keys.Contains(CLng(row.Item("ConsignmentID"))) = False Then
                    ' 2086 - check for default UseActualPickupDeliveryDates - use actual pickup/deliver dates or actual manifest start date
                    If _typConsignmentDefaults.GetValue_DefaultValue("USE_ACTUAL_PICKUP_DELIVERY_DATES") = Val(clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes)) Then
                        ' In actual-date mode an existing consignment date is still queued, so an
                        ' update is issued even though the date does not change. A missing date
                        ' becomes the current time.
                        If IsDBNull(row.Item("ConsignmentDeliveryDate")) = False Then
                            dicConsignmentIDs.Add(CLng(row.Item("ConsignmentID")), row.Item("ConsignmentDeliveryDate"))
                        Else
                            dicConsignmentIDs.Add(CLng(row.Item("ConsignmentID")), Now())
                            ' Written back into the row so that the customer order comparison
                            ' below uses the new date.
                            row.Item("ConsignmentDeliveryDate") = dicConsignmentIDs(CLng(row.Item("ConsignmentID")))
                        End If
                    Else
                        ' 1388 - if consignment has a delivery date set, and it is within the Manifest start/finish date range, keep the consignment booking date.
                        If IsDBNull(row.Item("ConsignmentDeliveryDate")) = False Then
                            'this is actually start/end date of manifest
                            If typManifest.EstStartDateTime.Date <= row.Item("ConsignmentDeliveryDate") And typManifest.EstFinishDateTime.Date >= row.Item("ConsignmentDeliveryDate") Then
                                'no need to update consignment delivery date
                            Else
                                ' if the consignment date is not in this range, set it to the manifest start date
                                dicConsignmentIDs.Add(CLng(row.Item("ConsignmentID")), typManifest.EstStartDateTime.Date)
                                ' Example: manifest estimated from the 3rd to the 5th. A
                                ' consignment dated the 4th gets no entry and is left alone. One
                                ' dated the 8th is queued and set to the 3rd.
                                row.Item("ConsignmentDeliveryDate") = typManifest.EstStartDateTime.Date
                            End If
                        Else
                            ' A consignment with no delivery date gets the manifest's estimated
                            ' start date.
                            dicConsignmentIDs.Add(CLng(row.Item("ConsignmentID")), typManifest.EstStartDateTime.Date)
                            'Update data table as we will check against this value
                            row.Item("ConsignmentDeliveryDate") = typManifest.EstStartDateTime.Date
                        End If
                    End If
                End If

                ' Runs for every row, using the row's consignment date as possibly updated above.
                ' Only the first row seen for an order decides it. An order is queued only when
                ' its date is missing or differs from that consignment date.
                If row.Item("CustomerOrderID") > 0 AndAlso dicCustOrderIDs.Keys.Contains(CLng(row.Item("CustomerOrderID"))) = False Then
                    If IsDBNull(row.Item("CustomerOrderDeliveryDate")) = False Then
                        If row.Item("CustomerOrderDeliveryDate") <> row.Item("ConsignmentDeliveryDate") Then
                            dicCustOrderIDs.Add(CLng(row.Item("CustomerOrderID")), row.Item("ConsignmentDeliveryDate"))
                        End If
                    Else
                        dicCustOrderIDs.Add(CLng(row.Item("CustomerOrderID")), row.Item("ConsignmentDeliveryDate"))
                    End If
                End If
            Next

            ' Only server calls read a client preference for this value; other callers pass 0 to
            ' CheckLock.
            Dim lngMinutesToUnlock As Long = 0

            If bFromServer = True Then
                lngMinutesToUnlock = clsClientPreferences.GetClientPrefDefaultID("MINUTES_TO_UNLOCK_CONSIGNMENT_BY_SERVER", typConnection)
            End If

            For Each kvp As KeyValuePair(Of Long, Date) In dicConsignmentIDs
                ' A True result means the record is locked. The lock owner and error text come
                ' back by reference and are shown, and only that record is skipped while the rest
                ' are still updated.
                If clsRecordLock.CheckLock(lngRecordLockTypeID_Consignment, kvp.Key, True, typConnection, strErrorMessage, strName, lngMinutesToUnlock) Then
                    typConnection.chlHandler.MLMsg_Handler("clsTMS_Manifest_2", MsgBoxStyle.Exclamation, strName, strErrorMessage)
                    Continue For
                End If

                ' Statements are joined with newlines into one batch that is executed once below.
                strSQL = strSQL & clsConsignment.GetSQL_Update_DeliveryDate(kvp.Key, kvp.Value, typConnection) & vbNewLine
            Next

            For Each kvp As KeyValuePair(Of Long, Date) In dicCustOrderIDs
                If clsRecordLock.CheckLock(lngRecordLockTypeID_Journeys, kvp.Key, True, typConnection, strErrorMessage, strName, lngMinutesToUnlock) Then
                    typConnection.chlHandler.MLMsg_Handler("clsTMS_Manifest_3", MsgBoxStyle.Exclamation, strName, strErrorMessage)
                    Continue For
                End If

                strSQL = strSQL & clsPreDeliveryConfirmation.GetSQL_Update_DeliveryDate(kvp.Key, kvp.Value, typConnection) & vbNewLine
            Next

            ' True when at least one update statement was built; an empty batch means success with
            ' no database work.
            If strSQL = "" = False Then
                ' Inside the caller's transaction, success is assumed here and only
                ' ExecTransaction can fail; the caller must roll back on False.
                If bWithinTxn Then
                    UpdateDocumentDeliveryDates = True
                Else
                    UpdateDocumentDeliveryDates = typConnection.dbcConnector.BeginTransaction
                End If

                If UpdateDocumentDeliveryDates Then
                    UpdateDocumentDeliveryDates = typConnection.dbcConnector.ExecTransaction(strSQL)
                End If

                If bWithinTxn = False Then
                    If UpdateDocumentDeliveryDates Then
                        UpdateDocumentDeliveryDates = typConnection.dbcConnector.CommitTransaction
                    End If
                End If

                ' Rollback and error reporting happen only when this method opened the
                ' transaction, including when BeginTransaction itself failed.
                If UpdateDocumentDeliveryDates = False And bWithinTxn = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    typConnection.dbcConnector.ClearErrorException()
                End If
            Else
                UpdateDocumentDeliveryDates = True
            End If

        Catch ex As Exception
            ' Exceptions return False. Inside a caller's transaction, nothing is rolled back here.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            UpdateDocumentDeliveryDates = False

        Finally
            dt.Dispose()
        End Try
    End Function

#End Region
#Region "ProcessingComplete"
    ''' <summary>
    ''' After processing, the connection is closed and disposed, so the caller must not reuse
    ''' typConnection. ProcessingComplete is raised whatever happens.
    ''' </summary>
    Public Sub StartProcessPDA_ManifestQueue(ByVal typConnection As clsConnectionVars)
        Try
            ProcessPDA_ManifestQueue(typConnection)
            If typConnection.dbcConnector IsNot Nothing Then
                typConnection.dbcConnector.CloseDatabase()
                typConnection.Dispose()
            Else
                ' The ICS event source is registered in the Application log the first time it is
                ' needed.
                If EventLog.SourceExists("ICS", ".") = False Then
                    EventLog.CreateEventSource(New EventSourceCreationData("ICS", "Application"))
                End If
                Dim logSystem As New EventLog("Application", ".", "ICS")
                logSystem.WriteEntry(System.Reflection.MethodBase.GetCurrentMethod.Name & vbNewLine & My.Application.Info.DirectoryPath & vbNewLine & " Connection was already disposed", EventLogEntryType.Error)
            End If

        Catch ex As Exception
            ' Falls back to the Windows event log when the connection or its handler is missing.
            ' The message records whether typConnection itself was Nothing.
            If typConnection Is Nothing OrElse typConnection.chlHandler Is Nothing Then
                Dim strMsg As String = ""
                strMsg = System.Reflection.MethodBase.GetCurrentMethod.Name & vbNewLine & My.Application.Info.DirectoryPath & vbNewLine & " Unable to use chlHandler, typConnection "
                If typConnection Is Nothing = False Then
                    strMsg = strMsg & " is not nothing "
                Else
                    strMsg = strMsg & " is nothing "
                End If
                strMsg = strMsg & ", error received is: " & vbNewLine & ex.ToString
                If EventLog.SourceExists("ICS", ".") = False Then
                    EventLog.CreateEventSource(New EventSourceCreationData("ICS", "Application"))
                End If
                Dim logSystem As New EventLog("Application", ".", "ICS")
                logSystem.WriteEntry(strMsg, EventLogEntryType.Error)
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End If
        Finally
            ' Raised in the Finally so listeners are notified even after an error or a disposed
            ' connection.
            RaiseEvent ProcessingComplete(Me, New EventArgs)
        End Try
    End Sub
    ''' <summary>
    ''' Updates barcodescanlog.cnitemlineid based on matching records in tms_cnitemline
    ''' </summary>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function UpdateBarcodeScanLogCNItemIDs(typConnection As clsConnectionVars, lManifestQueueID As Long) As Boolean
        ' Only scan log rows for this queue entry are touched, and only those still at
        ' CNItemLineID 0 and scanned within the last month. Each takes the first TMS_CNItemLine
        ' with the same barcode. Rows with no matching barcode are excluded by the IS NOT NULL
        ' filter and stay at 0.
        Try
            Dim strSQL As String
            strSQL = "UPDATE Barcodescanlog SET CNItemLineID = Lines.CNItemLineID "
            strSQL = strSQL & " FROM BarcodeScanLog "
            strSQL = strSQL & " INNER JOIN ( "
            strSQL = strSQL & " " & vbTab & "select BarcodeScanLog.ID, (SELECT TOP 1 ID FROM TMS_CNItemLine WHERE Barcode = BarcodeScanLog.Barcode) AS CNItemLineID "
            strSQL = strSQL & " " & vbTab & "FROM BarcodeScanLog  "
            strSQL = strSQL & " " & vbTab & "WHERE BarcodeScanLog.CNItemLineID = 0  "
            strSQL = strSQL & " " & vbTab & "AND BarcodeScanLog.ScanDate >= DATEADD(month,-1,GETDATE())  "
            strSQL = strSQL & " " & vbTab & "AND BarcodeScanLog.ManifestQueueID =  " & lManifestQueueID
            strSQL = strSQL & " ) AS Lines ON Lines.ID = BarcodeScanLog.ID "
            strSQL = strSQL & "  WHERE Lines.CNItemLineID IS NOT NULL "

            ' The result of ExecSQL is returned as is; the caller uses it to decide whether the
            ' queue row is removed.
            Return typConnection.dbcConnector.ExecSQL(strSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Any handler returning False leaves the queue row in place with Processed = 0, so it is
    ''' picked up again on the next run.
    ''' </summary>
    Public Shared Sub ProcessPDA_ManifestQueue(ByVal typConnection As clsConnectionVars)
        Try
            Dim strSQL As String = ""
            Dim dsQueue As DataSet
            Dim bProcessed As Boolean = True
            ' Each row runs under the UserID stored on that queue row, so changes are made as the
            ' queuing user. The original user is put back after the loop.
            Dim intSaveCurrentUser As Long = typConnection.chlHandler.UserID
            ' Takes rows queued at least one second ago or with no queue time. In SQL Server an
            ' ascending order puts NULL WhenQueued rows first.
            strSQL = "SELECT * FROM PDA_ManifestQueue WHERE Processed = 0 AND (WhenQueued IS NULL OR DATEDIFF(SECOND, WhenQueued, GETDATE()) > 0) order by WhenQueued ASC"
            dsQueue = typConnection.dbcConnector.GetDataSet(strSQL)

            ' -1 reports the connector's error and 1 ends the run without processing; any other
            ' result goes on to the loop.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsQueue)
                Case -1
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Sub
                Case 1
                    Exit Sub
            End Select

            'loop through the queue entries and process them in turn
            Dim bPartSaveOntoManifestOnly As Boolean = False    'set to true for the "partially saved to Manifest" action to do everything other than processing the depot location
            For Each row As DataRow In dsQueue.Tables(0).Rows
                ' Reset for each row so the part-save flag of one row cannot change how the next
                ' row is finished.
                bPartSaveOntoManifestOnly = False
                typConnection.chlHandler.UserID = row.Item("UserID")
                ' Types with no branch here, such as ProcessDepotAuditScan and
                ' ProcessInboundScanning, keep bProcessed True and go straight to the depot and
                ' scan log steps.
                If row.Item("UpdateType") = e_ManifestQueueAction.MakeInTransit Then
                    'handle this here, rather than in the ProcessCN
                    bProcessed = ProcessManifestInTransitRequest(typConnection, row)
                ElseIf row.Item("UpdateType") = e_ManifestQueueAction.ProcessOntoManfest Then
                    bProcessed = ProcessScanOntoManifestRequest(typConnection, row, False)
                ElseIf row.Item("UpdateType") = e_ManifestQueueAction.ProcessIntoDepot Then
                    bProcessed = ProcessScanIntoDepotRequest(typConnection, row)
                ElseIf row.Item("UpdateType") = e_ManifestQueueAction.EmailAuditLogReport Then
                    If clsClientPreferences.GetClientPrefYesNo("EMAIL_CONSIGNMENT_AUDITLOG", typConnection, DBConnector.YesNoType.No) = DBConnector.YesNoType.Yes Then
                        bProcessed = EmailConsignmentAuditLog(CLng(row.Item("ID")), typConnection)
                    Else
                        ' With the email preference off, the row counts as processed and is
                        ' deleted without sending anything.
                        bProcessed = True
                    End If
                ElseIf row.Item("UpdateType") = e_ManifestQueueAction.PartSavedOntoManifest Then
                    If clsClientPreferences.GetClientPrefYesNo("PROCESS_PART_SAVED_MANIFESTS", typConnection, DBConnector.YesNoType.No) = DBConnector.YesNoType.Yes Then
                        bPartSaveOntoManifestOnly = True
                        bProcessed = ProcessScanOntoManifestRequest(typConnection, row, bPartSaveOntoManifestOnly)
                    Else
                        ' With the preference off, the row is left in the queue and tried again on
                        ' each run.
                        bProcessed = False
                    End If
                ElseIf row.Item("UpdateType") = e_ManifestQueueAction.PartSavedIntoDepot Then
                    ' PartSavedIntoDepot rows are never handled here, so they are skipped each run
                    ' but still get the reset below.
                    bProcessed = False
                End If

                If bProcessed Then
                    If row.Item("UpdateType") = e_ManifestQueueAction.ProcessIntoDepot Then
                        ' Depot update always follows a successful ProcessIntoDepot. For audit and
                        ' inbound scans it runs only when UPDATE_DEPOT_FROM_SCAN is Yes.
                        bProcessed = CheckForUpdateDepot(CLng(row.Item("ID")), typConnection)
                    ElseIf (row.Item("UpdateType") = e_ManifestQueueAction.ProcessDepotAuditScan Or row.Item("UpdateType") = e_ManifestQueueAction.ProcessInboundScanning) _
                        AndAlso clsClientPreferences.GetClientPrefYesNo("UPDATE_DEPOT_FROM_SCAN", typConnection, DBConnector.YesNoType.No) = DBConnector.YesNoType.Yes Then

                        bProcessed = CheckForUpdateDepot(CLng(row.Item("ID")), typConnection)
                    End If
                End If

                If bProcessed Then
                    ' Only parcel-level actions link scan log rows to item lines; MakeInTransit
                    ' and EmailAuditLogReport skip this step.
                    If (row.Item("UpdateType") = e_ManifestQueueAction.ProcessIntoDepot Or row.Item("UpdateType") = e_ManifestQueueAction.PartSavedIntoDepot _
                        Or (bPartSaveOntoManifestOnly AndAlso row.Item("UpdateType") = e_ManifestQueueAction.PartSavedOntoManifest) _
                        Or row.Item("UpdateType") = e_ManifestQueueAction.ProcessOntoManfest _
                        Or row.Item("UpdateType") = e_ManifestQueueAction.ProcessDepotAuditScan) _
                        Or row.Item("UpdateType") = e_ManifestQueueAction.ProcessInboundScanning Then
                        'the queue entry has been processed and resulted in a transaction associated with a parcel
                        'run the update to ScanLog for any items where we could find the correct CN and ConsignmentItem from the Barcode without a non-Unique ConsignmentItem
                        bProcessed = UpdateBarcodeScanLogCNItemIDs(typConnection, CLng(row.Item("ID")))
                    End If
                End If

                If bProcessed Then
                    ' Part-saved rows are flagged Processed = 1 instead of deleted. The queue
                    ' query selects only Processed = 0, so they drop out but stay in the table.
                    ' Results of both statements are not checked.
                    If bPartSaveOntoManifestOnly Then
                        'our changes are saved and will update on scan in, but we want to flag the queue entry as processed.
                        strSQL = "UPDATE PDA_ManifestQueue SET Processed = 1 WHERE ID = " & row.Item("ID")
                        typConnection.dbcConnector.ExecSQL(strSQL)
                    Else
                        strSQL = "DELETE FROM PDA_ManifestQueue WHERE ID = " & row.Item("ID")
                        typConnection.dbcConnector.ExecSQL(strSQL)
                    End If
                End If
                'row processed, with or without error
                bProcessed = True
            Next
            typConnection.chlHandler.UserID = intSaveCurrentUser

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Exit Sub
        End Try

    End Sub

#End Region

#Region "ProcessInTransitRequest"
    ''' <summary>
    ''' True means the queue row may be removed: the manifest was moved to in transit, or there was
    ''' nothing to do. False leaves it for another try.
    ''' </summary>
    Private Shared Function ProcessManifestInTransitRequest(ByVal typConnection As clsConnectionVars, ByVal rowManifestQueue As DataRow) As Boolean
        Dim bTransactionOK As Boolean
        Try
            Dim lngManifestID As Long
            Dim strSQL As String = ""
            Dim dsTemp As DataSet
            Dim typManifest As cls_TMS_Manifest
            Dim lngRecordLockTypeID As Long
            Dim lngManifestLineIDs As New List(Of Long)
            Dim lngVehicleStatusID As Long
            Dim typTrackingParams As New clsTrackingParams(typConnection)
            lngManifestID = rowManifestQueue.Item("ManifestID")
            'get the TMS_ManifestID
            If lngManifestID = 0 Then Return True
            typManifest = clsTMS_Manifest.GetTMS_Manifest(lngManifestID, typConnection, True)
            ' set all lines with a status of 'Tracking' to 'Active'
            Select Case clsParamVar.GetEnum(typConnection, "MANIFEST_STATUS", CLng(typManifest.StatusID))
                ' A manifest already in transit, completed, cancelled or closed is left unchanged
                ' and its queue row is cleared.
                Case e_ManifestStatus.InTransit, e_ManifestStatus.Completed, e_ManifestStatus.Cancelled, e_ManifestStatus.Closed
                    Return True
            End Select
            lngRecordLockTypeID = typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", CType(5, ManageParameters.SearchParam_Types), 7, CType(6, ManageParameters.SearchParam_SortByTypes))
            ' Locks of this type on the manifest are removed outside the transaction, before any
            ' check below, so they are gone even if processing stops later.
            strSQL = "DELETE FROM RecordLock WHERE RefTypeID = " & lngRecordLockTypeID & " AND ReferenceID = " & lngManifestID
            typConnection.dbcConnector.ExecSQL(strSQL)

            'if the manifest has not been set to in transit at least once, then we don't need to trigger the in Transit events
            strSQL = "SELECT TOP 1 ID FROM TMS_ManifestLine WHERE ManifestID = " & lngManifestID
            ' Looks for any line of this manifest that is still at Tracking status.
            strSQL = strSQL & " AND LineStatusID = " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.Tracking)
            dsTemp = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsTemp)
                Case -1
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case 0
                    ' Logs a message with the manifest number and leaves through OutOfHere with
                    ' True, so nothing else runs.
                    typConnection.chlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.chlHandler.GetMLMessage("clsTMS_Manifest_4", typManifest.ManifestNumber))
                    bTransactionOK = True
                    GoTo OutOfHere
            End Select

            ' When this validation fails, True is returned, so the queue row is removed with no
            ' manifest change.
            If ValidateCustomerOrderStatus(lngManifestID, typManifest.ManifestNumber, typConnection) = False Then
                Return True
            End If
            ' Lines at AtPickup or AtDelivery are collected before the transaction starts and are
            ' made active inside it.
            lngManifestLineIDs = GetManifestLineIDs(lngManifestID, typConnection, New Long() {e_TrackingStatus.AtPickup, e_TrackingStatus.AtDelivery})

            ' The manifest update, the fleet status change and the line activation share one
            ' transaction; any failure rolls back all three.
            bTransactionOK = typConnection.dbcConnector.BeginTransaction()
            'set the status of the manifest line to active and save the changes
            If bTransactionOK Then
                ' Only the in-memory manifest is changed here; the UPDATE built from it writes the
                ' new start time and InTransit status.
                typManifest.ActStartDateTime = Now
                typManifest.StatusID = clsParamVar.GetID(typConnection, "MANIFEST_STATUS", e_ManifestStatus.InTransit)
                'dont pass a DataRow - use the manifest record to write the record when updating the index
                strSQL = GetSQL_Update_TMS_Manifest(typManifest, typConnection, False)
                bTransactionOK = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If

            If bTransactionOK Then
                lngVehicleStatusID = clsParamVar.GetID(typConnection, "VEHICLE_STATUS", eFleetStatus.Available)
                ' Every fleet record linked to the manifest through TMS_ManifestFleet is set to
                ' the Available vehicle status.
                strSQL = " UPDATE [Fleet] "
                strSQL = strSQL & " SET [FleetStatusID] = " & lngVehicleStatusID & vbNewLine
                strSQL = strSQL & " FROM TMS_ManifestFleet "
                strSQL = strSQL & " INNER JOIN Fleet ON Fleet.ID = TMS_ManifestFleet.FleetID "
                strSQL = strSQL & " WHERE TMS_ManifestFleet.[ManifestID] = " & lngManifestID & vbNewLine
                bTransactionOK = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If

            If bTransactionOK And lngManifestLineIDs.Count > 0 Then
                ' Skipped when no line was at pickup or delivery, since there is nothing to
                ' activate.
                strSQL = GetSQL_SetManifestLineToActive(lngManifestLineIDs, typTrackingParams, typConnection, 0, Nothing, -1) & vbNewLine & vbNewLine
                bTransactionOK = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If

            'commit the transaction
            If bTransactionOK Then
                bTransactionOK = typConnection.dbcConnector.CommitTransaction
            End If
            ' Also reached when BeginTransaction failed, and a rollback is still requested.
            If bTransactionOK = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

            'manifest made in transit - optionally email cust orders, consignments, and items at depots with the actual delivery/arrival dates
            If bTransactionOK = True Then
                ' Alerts are sent only after a commit, outside the transaction. If one throws, the
                ' Catch returns False. On the next run, the now-in-transit manifest takes the
                ' early True exit, and that run does not re-send the alerts.
                Using typCNInTransitAlert As New clsEmailLog.ConsignmentInTransitAlert(typConnection)
                    typCNInTransitAlert.EmailManifestConsignmentsInTransitAlert(lngManifestID)
                End Using
                Using typCNPUInTransitAlert As New clsEmailLog.ConsignmentPickupInTransitAlert(typConnection)
                    typCNPUInTransitAlert.EmailManifestConsignmentPickupsInTransitAlert(lngManifestID)
                End Using
            End If

' Target of the early exit when no lines are tracking; bTransactionOK is already True there.
OutOfHere:
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bTransactionOK = False
        End Try

        ' Returned after the Try so both the label exit and the Catch pass their result through
        ' the same point.
        Return bTransactionOK
    End Function

#End Region

End Class
