' Processes a queued handheld scanning request against one manifest.
' ProcessScanOntoManifestRequest reads the request's barcode scans in scan order. For each barcode
' it takes the consignment off any delivery manifest where the consignment is already Delivered,
' then adds or re-adds the consignment or item to the target manifest. The lookup helpers build
' SQL over manifest line, consignment, item line and planning tables. They return a DataView,
' DataRow or list, or Nothing or an empty list when nothing matched. Errors go to
' typConnection.chlHandler instead of being thrown, so callers read failure from the return value.
' ValidateCustomerOrderStatus separately checks the customer orders behind a manifest's
' consignments.
Imports CommonLibrary.clsTMS_GeneralFunctions
Partial Public Class clsTMS_Manifest
    Implements AdvancedTextBox.iGetDetails
#Region "Public Business Logic Functions"
#Region "Check Status Of Manifest And Consignments"
    ''' <summary>
    ''' Returns True straight away when the CHECK_ORDER_STATUS preference is not Yes. Otherwise it
    ''' returns False if any order on the manifest has an operational status other than Cancelled or
    ''' FailedCourierPickup. It also returns False on a query error or an exception, so only a
    ''' confirmed empty result passes.
    ''' </summary>
    Private Shared Function ValidateCustomerOrderStatus(lManifestID As Long, sManifestNo As String, typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            '! Check preference CHECK_ORDER_STATUS to see if we need to check the status of the customer order on the consignment
            If clsClientPreferences.GetClientPrefDefaultID("CHECK_ORDER_STATUS", typConnection) <> clsYesNoVar.Yes(typConnection) Then Return True

            '! Add SQL to get the order status of each consignment on the manifest which is not in a valid order status
            sSQL = "SELECT TOP 10 CustomerOrder.OrderNo + '-' + CustomerOrder.BackOrderNo AS OrderNo "
            sSQL &= " FROM TMS_ManifestLine "
            sSQL &= " INNER JOIN TMS_Consignment ON TMS_Consignment.ID = TMS_ManifestLine.ConsignmentID "
            sSQL &= " INNER JOIN CustomerOrder ON CustomerOrder.ID = TMS_Consignment.CustomerOrderID "
            ' The manifest ID is a Long, so it is concatenated as a bare number without quoting.
            sSQL &= " WHERE TMS_ManifestLine.ManifestID = " & lManifestID
            ' Both excluded status IDs come from the parameter table's NumField1 for the
            ' CUSTOMER_ORDER_PHYSICAL_STATUS group, not from the enum values themselves.
            sSQL &= " AND CustomerOrder.OperationalStatusID NOT IN( " & clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.Cancelled, ManageParameters.ReturnTypes.NumField1)
            sSQL &= ", " & clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.FailedCourierPickup, ManageParameters.ReturnTypes.NumField1)
            sSQL &= ")"
            ' Grouping collapses several consignments on the same order and back order into one
            ' row. Combined with TOP 10, the message lists at most ten distinct orders.
            sSQL &= " GROUP BY CustomerOrder.OrderNo, CustomerOrder.BackOrderNo "

            Dim dsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' DatasetIsEmpty is three-state: False means rows came back, True means none, and any
            ' other value means the query failed.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
                Case DBConnector.TrueFalseErrorType.False
                    Dim sOrderList As String = ""
                    For Each rowData As DataRow In dsData.Tables(0).Rows
                        ' Each order is indented and put on its own line, e.g. order 1234 with
                        ' back order 01 becomes "    1234-01" followed by a newline.
                        sOrderList &= "    " & rowData("OrderNo").ToString() & vbNewLine
                    Next
                    ' The multilingual message clsTMS_Manifest_5 receives the manifest number and
                    ' the order list. It is logged, not raised, and the False result is what
                    ' blocks the caller.
                    typConnection.chlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.chlHandler.GetMLMessage("clsTMS_Manifest_5", sManifestNo, sOrderList))
                    Return False
                Case DBConnector.TrueFalseErrorType.True
                    Return True
                Case Else
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        ' Reached only after an exception has been reported in the Catch block.
        Return False
    End Function
#End Region
#Region "Process Manifest Queue Routines"

    ''' <summary>
    ''' Returns the IDs of the manifest's lines whose LineStatusID is one of the given tracking
    ''' statuses. Each status is mapped to its parameter-table ID. A query with no match or an error
    ''' yields an empty list, so callers cannot tell those two cases apart.
    ''' </summary>
    Private Shared Function GetManifestLineIDs(lManifestID As Long, typConnection As clsConnectionVars, ParamArray eValidLineStatus() As Long) As List(Of Long)
        Dim lstLineIDs As New List(Of Long)
        Try
            Dim sSQL As String = ""
            sSQL = "SELECT ID FROM TMS_ManifestLine WHERE ManifestID = " & lManifestID
            sSQL &= " AND LineStatusID IN("
            ' The flag starts False, so the first status gets no leading comma. It is set after
            ' each status, so three statuses give "IN(a, b, c)".
            Dim bFirstOne As Boolean
            For Each eOneStatus As e_TrackingStatus In eValidLineStatus
                If bFirstOne Then
                    sSQL &= ", "
                End If
                sSQL &= clsParamVar.GetID(typConnection, "TRACKING_STATUS", eOneStatus)
                bFirstOne = True
            Next
            sSQL &= ")"
            Dim dsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
                Case DBConnector.TrueFalseErrorType.False
                    For Each rowData As DataRow In dsData.Tables(0).Rows
                        lstLineIDs.Add(CLng(rowData("ID")))
                    Next
                Case DBConnector.TrueFalseErrorType.True
                    'no records
                Case Else
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
                    ' The connector's stored exception is cleared after reporting, and the caller
                    ' still receives the list, which is empty here.
                    typConnection.dbcConnector.ClearErrorException()
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return lstLineIDs
    End Function

    ''' <summary>
    ''' Returns True once the request has been handled, including the locked-status case where the
    ''' queue row is only marked processed. It returns False on a scan-log query error or an
    ''' exception. Passing bProcessSaved = True skips the in-transit and email follow-ups but still
    ''' resequences.
    ''' </summary>
    Private Shared Function ProcessScanOntoManifestRequest(typConnection As clsConnectionVars, rowManifestQueue As DataRow, Optional bProcessSaved As Boolean = False) As Boolean
        ' Both views are declared outside Try so the Finally block can dispose whichever views
        ' were assigned last.
        Dim dvDeliveries As DataView = New DataView
        Dim dvManifests As DataView = New DataView
        Try
            Dim dsData As DataSet
            Dim sSQL As String = ""
            Dim barcodeScanLog As cls_BarcodeScanLog
            Dim manifest As cls_TMS_Manifest
            Dim lManifestID As Long
            Dim rowTempPlanning As DataRow
            Dim trackParams As New clsTrackingParams(typConnection)
            Dim eManifestType As e_ManifestType
            Dim bIsDelivery As Boolean
            ' Reused for every scan: cleared and given a single manifest line before each tracking
            ' removal.
            Dim lMLsToRemove As New List(Of Long)
            ' Becomes True only when a delivery scan matched a line already on this manifest. It
            ' gates the unscanned-consignment email alert.
            Dim bManifestSaved As Boolean = False
            ' True only for a Proposed manifest. It selects SetConsignmentToActiveManifest instead
            ' of SetConsignmentToManifest when adding lines.
            Dim bManifestWasUnlocked As Boolean = False
            Dim lManifestLinesToRemove As New List(Of Long)
            ' Maps a delivered consignment ID to the manifest line IDs to remove for it. It is
            ' rebuilt for each scan that finds deliveries.
            Dim dictCompletedConsignments As New Dictionary(Of Long, List(Of Long))

            '! Get the manifest we want to scan onto 
            lManifestID = CLng(rowManifestQueue("ManifestID"))
            manifest = GetTMS_Manifest(lManifestID, typConnection, True)
            ' The stored status ID is turned back into an e_ManifestStatus through the parameter
            ' table's NumField1, so the Case values compare against enum members.
            Select Case clsParamVar.GetEnum(typConnection, "MANIFEST_STATUS", manifest.StatusID, ManageParameters.ReturnTypes.NumField1)
                Case e_ManifestStatus.InTransit, e_ManifestStatus.Confirmed, e_ManifestStatus.Arrived
                    '! If the manifest is in a state where it is not possible to de-allocate consignments from it (DEPARTED, CONFIRMED or ARRIVED) then
                    '! log an error telling the user to unlock the manifest and mark the request as processed
                    Dim sCurrentStatus As String = ""
                    Dim sUser As String = ""
                    ' Fetches the status description text for the message, looked up by the
                    ' status's parameter ID.
                    sCurrentStatus = clsParamVar.GetValue(typConnection, "MANIFEST_STATUS", ManageParameters.ReturnTypes.ID, manifest.StatusID, ManageParameters.ReturnTypes.Description)
                    sUser = clsUser.GetUserUName(CLng(rowManifestQueue("UserID")), typConnection)
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.chlHandler.GetMLMessage("clsTMS_Manifest_7", manifest.ManifestNumber, sCurrentStatus, sUser), vbCritical)
                    ' The queue row is flagged processed even though none of its scans were
                    ' applied, so the request is not picked up again.
                    sSQL = "UPDATE PDA_ManifestQueue SET Processed = 1 WHERE ID = " & rowManifestQueue("ID")
                    typConnection.dbcConnector.ExecSQL(sSQL)

                    '   Return True so we automatically consider this as "processed"
                    Return True

                Case e_ManifestStatus.Proposed
                    '! If the manifest is in the SAVED state then we take a note to see if we need to unlock the manifest after processing
                    bManifestWasUnlocked = True
            End Select

            '! Determine if the manifest type is a delivery or line haul manifest
            If manifest.FromDepotID = manifest.ToDepotID Then
                ' A manifest that starts and ends at the same depot counts as Delivery. For
                ' example, depot 5 to depot 5 is Delivery, while depot 5 to depot 7 is Line_Haul.
                ' The type is passed to every add call below.
                eManifestType = e_ManifestType.Delivery
            Else
                eManifestType = e_ManifestType.Line_Haul
            End If

            '! Get the barcode log listing we want to process on the manifest 
            '! Order the list by the date that each scan occured on the PDA
            sSQL = clsBarcodeScanLog.GetSQL_BarcodeScanLog(typConnection, "WHERE ManifestQueueID = " & rowManifestQueue("ID") & " ORDER BY ScanDate ASC")

            ' Only scans belonging to this queue row are read.
            dsData = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
                Case DBConnector.TrueFalseErrorType.False
                    'process the recordset
                Case DBConnector.TrueFalseErrorType.True
                    'no record
                Case Else
                    '!Log any errors
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
                    ' A failed scan-log query aborts before any manifest line is changed.
                    Return False
            End Select

            '! Loop through the list of barcode scan logs
            For lBarcodeRow As Integer = 0 To dsData.Tables(0).Rows.Count - 1
                '! Put this barcode scan log into a clsBarcodeScanLog object
                barcodeScanLog = clsBarcodeScanLog.Populate_BarcodeScanLog(dsData, typConnection, lBarcodeRow)
                ' Compares the scan's action ID with the parameter ID of the Delivery action.
                ' Delivery scans never add a new consignment in the branches below.
                bIsDelivery = (barcodeScanLog.ScanActionID = clsParamVar.GetID(typConnection, "BARCODE_SCAN_ACTION", eBarcodeScanAction.Delivery, ManageParameters.ReturnTypes.NumField1))

                '! Get a DataView containing any consignments that this barcode consignment / item has previously been DELIVERED on another manifest 
                dvDeliveries = GetDeliveredConsignmentsForBarcode(barcodeScanLog.Barcode, typConnection)
                If dvDeliveries IsNot Nothing AndAlso dvDeliveries.Table.Rows.Count > 0 Then
                    '! If so, Remove these consignments and items from the manifest that they were delivered too.
                    '! As we are scanning the POD so they have been delivered
                    dictCompletedConsignments = New Dictionary(Of Long, List(Of Long))
                    lManifestLinesToRemove = New List(Of Long)
                    ' Rows arrive ordered by ConsignmentID, so consecutive rows for one
                    ' consignment are collected into one list. For example, rows (C10,L1),
                    ' (C10,L2), (C12,L7) produce {10: [1, 2], 12: [7]}.
                    Dim lCurrentConsignmentID As Long = CLng(dvDeliveries(0)("ConsignmentID"))

                    For iDeliveredRow As Integer = 0 To dvDeliveries.Table.Rows.Count - 1
                        If lCurrentConsignmentID = dvDeliveries(iDeliveredRow)("ConsignmentID") Then
                            lManifestLinesToRemove.Add(CLng(dvDeliveries(iDeliveredRow)("ManifestLineID")))
                        Else
                            ' Dictionary.Add throws on a duplicate key. The ConsignmentID ordering
                            ' keeps each consignment in one contiguous run, so each key is added
                            ' once.
                            dictCompletedConsignments.Add(lCurrentConsignmentID, lManifestLinesToRemove)
                            lCurrentConsignmentID = CLng(dvDeliveries(iDeliveredRow)("ConsignmentID"))
                            lManifestLinesToRemove = New List(Of Long)
                            lManifestLinesToRemove.Add(CLng(dvDeliveries(iDeliveredRow)("ManifestLineID")))
                        End If
                    Next
                    ' Stores the final group. Without this line the last consignment in the view
                    ' would never be removed.
                    dictCompletedConsignments.Add(lCurrentConsignmentID, lManifestLinesToRemove)

                    ' Takes the grouped lines off the manifests they were delivered on, using the
                    ' shared tracking parameters.
                    RemoveConsignmentsFromCompletedManifest(dictCompletedConsignments, typConnection, trackParams)

                End If

                '! Get a DataView containing any consignments / items that need to be added too the current manifest
                dvManifests = GetOutstandingManifestLines(barcodeScanLog.Barcode, typConnection)
                If dvManifests IsNot Nothing AndAlso dvManifests.Table.Rows.Count > 0 Then
                    '! If the consignment has previously been added to this manifest then we just need to update the current planning ID 

                    dvManifests.RowFilter = "ManifestID = " & lManifestID
                    '! These item was removed from the current manifest, so readd back onto the manifest
                    If dvManifests.Count = 0 Then
                        ' Clearing the filter makes row 0 the first outstanding line found on any
                        ' other manifest. That line's tracking is removed before the consignment
                        ' is moved here.
                        dvManifests.RowFilter = ""
                        '!These items had not been added to the manifest so we need to add it to the manifest
                        lMLsToRemove.Clear()
                        ' Row 0's CurrentPlanningID is the line's PrevPlanningID (see
                        ' GetOutstandingManifestLines). That planning record is what gets put on
                        ' this manifest.
                        lMLsToRemove.Add(CLng(dvManifests(0)("ManifestLineID")))
                        RemoveAnyStatusTrackingFromManifest(lMLsToRemove, 0, trackParams, typConnection, False)

                        If bManifestWasUnlocked Then
                            ' A Proposed manifest takes the active-manifest variant, and every
                            ' other allowed status takes the plain one. The remaining arguments
                            ' are identical in both calls.
                            SetConsignmentToActiveManifest(0, CLng(dvManifests(0)("CurrentPlanningID")), lManifestID, 0, eManifestType, trackParams, typConnection, False, 0, False, False)
                        Else
                            SetConsignmentToManifest(0, CLng(dvManifests(0)("CurrentPlanningID")), lManifestID, 0, eManifestType, trackParams, typConnection, False, 0, False, False)

                        End If
                    ElseIf bIsDelivery Then
                        ' Here the filter is still applied, so row 0 is a line on this manifest. A
                        ' delivery scan of it strips its tracking status instead of adding
                        ' anything. A non-delivery scan of an item already on this manifest
                        ' changes nothing.
                        lMLsToRemove.Clear()
                        lMLsToRemove.Add(CLng(dvManifests(0)("ManifestLineID")))
                        RemoveAnyStatusTrackingFromManifest(lMLsToRemove, 0, trackParams, typConnection, False)
                        ' Records that this manifest had a delivered line removed, for the email
                        ' alert after the loop.
                        bManifestSaved = True

                    End If
                ElseIf Not bIsDelivery Then
                    '! If this consignment / item has not previously been added to a manifest then add it to the current manifest
                    rowTempPlanning = GetCurrentPlanningRecordDataRow(barcodeScanLog.Barcode, typConnection)
                    ' No outstanding manifest line and no current planning record means the scan
                    ' is skipped without error. Delivery scans never reach this branch.
                    If rowTempPlanning IsNot Nothing Then
                        If bManifestWasUnlocked Then
                            SetConsignmentToActiveManifest(0, CLng(rowTempPlanning("CurrentPlanningID")), lManifestID, 0, eManifestType, trackParams, typConnection, False, 0, False, False)

                        Else
                            SetConsignmentToManifest(0, CLng(rowTempPlanning("CurrentPlanningID")), lManifestID, 0, eManifestType, trackParams, typConnection, False, 0, False, False)
                        End If
                    End If
                End If
            Next lBarcodeRow

            ' The in-transit update and the email alert run only for requests not processed in
            ' saved mode.
            If bProcessSaved = False Then
                '! If we are auto updating the manifest to "In Transit" after scanning then set the manifest status to "In Transit"
                If clsClientPreferences.GetClientPrefYesNo("AUTO_MANIFEST_IN_TRANSIT", typConnection) = DBConnector.YesNoType.Yes Then
                    ' Uses the same queue row, so the in-transit request is tied to this scanning
                    ' request.
                    ProcessManifestInTransitRequest(typConnection, rowManifestQueue)
                End If
                '! If delivered lines were removed and the alert preference is set then email an alert about the unscanned consignments
                If bManifestSaved And clsClientPreferences.GetClientPrefYesNo("EMAILALERT_UNSCANNED_CONSIGNMENTS", typConnection) = DBConnector.YesNoType.Yes Then
                    ' Emails about consignments left unscanned on the manifest.
                    EmailAlertUnscannedConsignments(lManifestID, typConnection)
                End If
            End If

            '! If they are using transportation sequencing by manifest line then use the line numbers to sequence the consignments
            If clsClientPreferences.GetClientPrefYesNo("ORDER_BY_MANIFEST_LINE", typConnection) = DBConnector.YesNoType.Yes Then
                ' Resequencing runs in both modes, after all scans have been applied.
                ResequenceManifestConsignments(lManifestID, typConnection)
            End If

            ' Also reached when the scan log was empty, because the loop then runs zero times.
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        Finally
            'dispose of the views
            If dvDeliveries IsNot Nothing Then
                ' Disposes only the views held at this point; views replaced inside the loop were
                ' reassigned earlier.
                dvDeliveries.Dispose()
            End If
            If dvManifests IsNot Nothing Then
                dvManifests.Dispose()
            End If
        End Try
        ' Reached only after an exception.
        Return False

    End Function

    ''' <summary>
    ''' Returns the first line on the given manifest that matches the barcode. An item line matches
    ''' by item barcode, and a consignment-level line (CNItemLineID = 0) matches by consignment
    ''' number or reference. The line ID is also exposed as CurrentPlanningID.
    ''' </summary>
    Private Shared Function GetManifestLineDataRow(sBarcode As String, lManifestID As Long, typConnection As clsConnectionVars) As DataRow
        Try
            Dim rowReturn As DataRow
            Dim sSQL As String = ""
            'this will bring back any results on or after the date time for the item
            sSQL = "SELECT TMS_ManifestLine.ID AS CurrentPlanningID, TMS_ManifestLine.*, TMS_Consignment.FreightTypeID FROM TMS_ManifestLine " & vbNewLine
            sSQL &= " LEFT JOIN TMS_CNItemLine ON TMS_ManifestLine.CNItemLineID = TMS_CNItemLine.ID" & vbNewLine
            ' The consignment join only fires for consignment-level lines, so FreightTypeID is
            ' null for item-level lines.
            sSQL &= " LEFT JOIN TMS_Consignment ON TMS_Consignment.ID = TMS_ManifestLine.ConsignmentID AND TMS_ManifestLine.CNItemLineID = 0 "
            sSQL &= " WHERE TMS_ManifestLine.ManifestID = " & lManifestID
            sSQL &= " AND (TMS_CNItemLine.Barcode = " & typConnection.dbcConnector.Str2SQL(sBarcode) & vbNewLine
            ' AND binds tighter than OR, and the parentheses make the condition: item barcode
            ' matches, OR (consignment-level line AND (number OR reference matches)).
            sSQL &= " OR TMS_ManifestLine.CNItemLineID = 0 AND (TMS_Consignment.Consignment_Number = " & typConnection.dbcConnector.Str2SQL(sBarcode) & vbNewLine
            sSQL &= " OR TMS_Consignment.Consignment_Reference = " & typConnection.dbcConnector.Str2SQL(sBarcode) & vbNewLine
            sSQL &= ") ) "
            Dim dsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
                Case DBConnector.TrueFalseErrorType.False
                    ' Only the first row is returned. The query has no ORDER BY, so which one is
                    ' returned when several lines match is not fixed.
                    rowReturn = dsData.Tables(0).Rows(0)
                ' Empty results and query errors both give Nothing, and the error is not reported
                ' here.
                Case Else
                    rowReturn = Nothing
            End Select
            Return rowReturn
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks for a current planning record in two stages: first by item barcode, then by
    ''' consignment number or reference on consignment-level planning rows. Both stages add the
    ''' condition from GetSQL_InGreaterThanOutStatement. It returns the first matching row, or
    ''' Nothing.
    ''' </summary>
    Public Shared Function GetCurrentPlanningRecordDataRow(sBarcode As String, typConnection As clsConnectionVars) As DataRow
        Try
            Dim rowReturn As DataRow
            Dim sSQL As String = ""
            sSQL = "SELECT TRK.ID AS CurrentPlanningID, TRK.ConsignmentID, TRK.CNItemLineID, TRK.StatusID "
            sSQL &= " FROM TMS_ConsignmentPlanning AS TRK " & vbNewLine
            sSQL &= " INNER JOIN TMS_CNItemLine ON TRK.CNItemLineID = TMS_CNItemLine.ID" & vbNewLine
            sSQL &= " WHERE TMS_CNItemLine.Barcode = " & typConnection.dbcConnector.Str2SQL(sBarcode) & vbNewLine
            sSQL &= " AND " & vbNewLine
            sSQL &= GetSQL_InGreaterThanOutStatement(typConnection)
            Dim dsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
                ' The fallback query runs only when the item-barcode query returned no rows. A
                ' query error is not retried and falls to Nothing below.
                Case DBConnector.TrueFalseErrorType.True
                    sSQL = "SELECT TRK.ID AS CurrentPlanningID, TRK.ConsignmentID, TRK.CNItemLineID, TRK.StatusID "
                    sSQL &= " FROM TMS_ConsignmentPlanning AS TRK " & vbNewLine
                    ' Restricting the join to CNItemLineID = 0 makes only consignment-level
                    ' planning rows match a consignment number or reference.
                    sSQL &= " INNER JOIN TMS_Consignment ON TMS_Consignment.ID = TRK.ConsignmentID AND TRK.CNItemLineID = 0 "
                    sSQL &= " WHERE " & vbNewLine
                    sSQL &= " (TMS_Consignment.Consignment_Number = " & typConnection.dbcConnector.Str2SQL(sBarcode) & vbNewLine
                    sSQL &= " OR TMS_Consignment.Consignment_Reference = " & typConnection.dbcConnector.Str2SQL(sBarcode) & " )" & vbNewLine
                    sSQL &= " AND " & vbNewLine
                    sSQL &= GetSQL_InGreaterThanOutStatement(typConnection)
                    dsData = typConnection.dbcConnector.GetDataSet(sSQL)
            End Select
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
                Case DBConnector.TrueFalseErrorType.False
                    ' Takes the first row when several planning records match.
                    rowReturn = dsData.Tables(0).Rows(0)
                Case Else
                    rowReturn = Nothing
            End Select
            Return rowReturn
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns a DataView which holds the manifest lines that reference the specified barcode and are neither deleted nor completed
    ''' </summary>
    ''' <param name="sBarcode"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetOutstandingManifestLines(sBarcode As String, typConnection As clsConnectionVars) As DataView

        ' Returns Nothing for both an empty result and an error. Callers test for Nothing before
        ' reading rows.
        Try
            Dim sSQL As String = ""
            Dim dsData As DataSet
            '! -We are matching scanned barcode to Item Barcode, Consignment Ref or Consignment number returning what stage it is at
            For lCounter As Integer = 1 To 3
                ' Three SELECTs joined by UNION ALL, each capped at TOP 2, give at most six rows.
                ' Item-barcode matches come first, then consignment-number matches, then reference
                ' matches. PrevPlanningID is exposed as CurrentPlanningID for the add-to-manifest
                ' calls.
                sSQL &= "SELECT TOP 2 ManifestLine.ConsignmentID, ManifestLine.PrevPlanningID AS CurrentPlanningID, ManifestID, CNItemLineID, LineStatusID AS StatusID " & vbNewLine
                sSQL &= ", ManifestLine.ID AS ManifestLineID, ManifestLine.ManifestType, TMS_Manifest.FromDepotID, TMS_Manifest.ToDepotID " & vbNewLine
                sSQL &= ", TMS_Consignment.FreightTypeID "
                sSQL &= " FROM TMS_ManifestLine AS ManifestLine " & vbNewLine
                sSQL &= " LEFT JOIN TMS_CNItemLine ON ManifestLine.CNItemLineID = TMS_CNItemLine.ID" & vbNewLine
                sSQL &= " LEFT JOIN TMS_Manifest ON TMS_Manifest.ID = ManifestLine.ManifestID " & vbNewLine
                sSQL &= " LEFT JOIN TMS_Consignment ON TMS_Consignment.ID = ManifestLine.ConsignmentID " & vbNewLine
                sSQL &= " WHERE "
                ' Each iteration appends exactly one of the three match conditions.
                If lCounter = 1 Then
                    sSQL &= " TMS_CNItemLine.Barcode = " & typConnection.dbcConnector.Str2SQL(sBarcode) & vbNewLine
                End If
                If lCounter = 2 Then
                    sSQL &= " ManifestLine.CNItemLineID = 0 AND TMS_Consignment.Consignment_Number = " & typConnection.dbcConnector.Str2SQL(sBarcode) & vbNewLine
                End If
                If lCounter = 3 Then
                    sSQL &= " ManifestLine.CNItemLineID = 0 AND TMS_Consignment.Consignment_Reference = " & typConnection.dbcConnector.Str2SQL(sBarcode) & vbNewLine
                End If
                ' The Deleted/Completed exclusion is repeated inside every branch, so it applies
                ' to each SELECT of the union.
                sSQL &= " AND LineStatusID NOT IN (" & clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.Deleted)
                sSQL &= ", " & clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.COMPLETED) & " )" & vbNewLine

                ' No UNION ALL after the third SELECT, so the statement ends cleanly.
                If lCounter <> 3 Then
                    sSQL &= " UNION ALL "
                End If
            Next lCounter
            'lets get the recordset
            dsData = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
                Case DBConnector.TrueFalseErrorType.False
                    Return New DataView(dsData.Tables(0))
                Case Else
                    Return Nothing
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns lines on delivery-type manifests for an item barcode whose consignment is marked
    ''' Delivered, or Nothing when there are none or the query fails. The grouping loop in
    ''' ProcessScanOntoManifestRequest relies on the ConsignmentID ordering of this result.
    ''' </summary>
    Public Shared Function GetDeliveredConsignmentsForBarcode(sBarcode As String, typConnection As clsConnectionVars) As DataView
        Try
            Dim dsData As DataSet
            Dim sSQL As String = ""
            sSQL = "SELECT ManifestLine.ConsignmentID, ManifestID, CNItemLineID, LineStatusID AS StatusID " & vbNewLine
            sSQL &= ", ManifestLine.ID AS ManifestLineID, ManifestLine.ManifestType, TMS_Manifest.FromDepotID, TMS_Manifest.ToDepotID " & vbNewLine
            sSQL &= " FROM TMS_ManifestLine AS ManifestLine " & vbNewLine
            sSQL &= " LEFT JOIN TMS_CNItemLine ON ManifestLine.CNItemLineID = TMS_CNItemLine.ID" & vbNewLine
            sSQL &= " LEFT JOIN TMS_Manifest ON TMS_Manifest.ID = ManifestLine.ManifestID " & vbNewLine
            sSQL &= " LEFT JOIN TMS_Consignment ON TMS_Consignment.ID = ManifestLine.ConsignmentID " & vbNewLine
            ' ManifestType is compared with the enum value itself, not with a parameter-table ID.
            sSQL &= " WHERE ManifestLine.ManifestType = " & e_ManifestType.Delivery & vbNewLine
            ' Only item barcodes are matched here, not consignment numbers or references.
            sSQL &= " AND TMS_CNItemLine.Barcode = " & typConnection.dbcConnector.Str2SQL(sBarcode) & vbNewLine
            ' The Delivered ID comes from the CONSIGN_OPER_STATUS parameter group's NumField1 and
            ' is compared against the consignment's PhysicalStatusID.
            sSQL &= " AND TMS_Consignment.PhysicalStatusID IN (" & clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", eConsignOperStatus.Delivered, ManageParameters.ReturnTypes.NumField1) & ")" & vbNewLine
            ' Sorting by ConsignmentID keeps each consignment's lines contiguous, as the grouping
            ' loop requires.
            sSQL &= " ORDER BY ManifestLine.ConsignmentID, ManifestLine.ManifestID " & vbNewLine
            dsData = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
                Case DBConnector.TrueFalseErrorType.False
                    Return New DataView(dsData.Tables(0))
                Case Else
                    Return Nothing
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
            Return Nothing
        End Try
    End Function
#End Region

#End Region
End Class
