' Handles a queued scan-into-depot request for a manifest. An in-transit manifest is moved to
' Arrived, then each barcode scanned under the queue entry is matched to a manifest line and
' completed. An item whose line sits on another manifest is moved onto this one, and a barcode
' with no planning record is logged as unmatched. DeliverManifestLine completes one line and, once
' the consignment is at its delivery depot, marks it Arrived and optionally Delivered inside a
' transaction. The email helpers share the lazily built _typManifestDefaults, and the resequencing
' pair renumbers OrderPosition in the order the SQL builder defines.
Imports System.Data.SqlClient
Imports AdvancedTextBox
Imports DBConnector
Imports PV_Support
Partial Public Class clsTMS_Manifest : Implements iGetDetails

#Region "DimDestroy"

#End Region
#Region "Public Methods"

#Region "Manifest Scanning"

    ''' <summary>
    ''' Expects the queue row to carry ManifestID, UserID and ID columns. It returns False only when
    ''' the barcode query errors or an exception is raised. A closed or completed manifest, and any
    ''' per-barcode failure, still ends in True, because per-barcode failures are kept in bResult
    ''' and never returned.
    ''' </summary>
    Private Shared Function ProcessScanIntoDepotRequest(typConnection As clsConnectionVars, rowManifestQueue As DataRow) As Boolean

        Dim lPlanningID As Long
        Dim lManifestID As Long
        Dim udtTMS_Manifest As cls_TMS_Manifest
        Dim sSql As String = ""
        Dim dsBarcode As DataSet
        Dim rowConsignmentLine As DataRow
        Dim udtBarcodeScanLog As cls_BarcodeScanLog
        Dim udtManifestType As e_ManifestType
        Dim dvTracking As New DataView
        ' bResult holds the outcome for the current barcode only and is reset to True at the start
        ' of each loop pass, so one failed barcode does not block the next.
        Dim bResult As New Boolean
        Dim bIsSplitTracking As Boolean
        Dim bIsDelivery As Boolean

        ' Filled from the queue row's UserID column and stamped as UpdatedByID when the manifest
        ' is moved to Arrived.
        Dim lActiveManifestID As Long

        '-----------------------------------------------------------------
        ' Scan on the consignment into the depot
        '-----------------------------------------------------------------

        Try

            Dim typTracking As New clsTrackingParams(typConnection)
            bResult = True

            ' Reused for each split-tracking barcode and cleared first, so each removal call
            ' receives exactly one planning ID.
            Dim alManifestsToRemove As New List(Of Long)

            lManifestID = CLng(rowManifestQueue("ManifestID"))
            lActiveManifestID = CLng(rowManifestQueue("UserID"))
            ' Equal from and to depots make the manifest a Delivery, otherwise it is Line_Haul.
            ' For example, FromDepotID 4 and ToDepotID 4 gives Delivery, while 4 and 7 gives
            ' Line_Haul. The type is passed on when an item is added to this manifest.
            udtTMS_Manifest = clsTMS_Manifest.GetTMS_Manifest(lManifestID, typConnection, True)

            If udtTMS_Manifest.FromDepotID = udtTMS_Manifest.ToDepotID Then
                udtManifestType = e_ManifestType.Delivery
            Else
                udtManifestType = e_ManifestType.Line_Haul
            End If

            'Make sure the manifest is not closed or completed
            udtTMS_Manifest = clsTMS_Manifest.GetTMS_Manifest(lManifestID, typConnection, True)

            ' Closed or Completed stops the whole request before any barcode is read. InTransit is
            ' switched to Arrived with a finish time. Any other status is left as it is and
            ' processing continues.
            Select Case clsParamVar.GetEnum(typConnection, "MANIFEST_STATUS", udtTMS_Manifest.StatusID, ReturnTypes.Value)
                Case e_ManifestStatus.Closed, e_ManifestStatus.Completed
                    Dim sCurrentStatus As String = ""
                    Dim sUser As String = ""
                    sCurrentStatus = clsParamVar.GetValue(typConnection, "MANIFEST_STATUS", ReturnTypes.ID, udtTMS_Manifest.StatusID, ReturnTypes.Description)
                    sUser = clsUser.GetUserUName(CLng(rowManifestQueue("UserID")), typConnection)

                    ' The message is filled with the manifest number, the status description and
                    ' the user name of the queue row, then the request ends as handled.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.chlHandler.GetMLMessage("clsTMS_Manifest_6", udtTMS_Manifest.ManifestNumber, sCurrentStatus, sUser), MsgBoxStyle.Critical)
                    Return True
                Case e_ManifestStatus.InTransit
                    udtTMS_Manifest.StatusID = clsTMS_Manifest.GetManifestStatusID(e_ManifestStatus.Arrived, typConnection)
                    udtTMS_Manifest.ActFinishDateTime = Now
                    udtTMS_Manifest.LastUpdated = Now
                    udtTMS_Manifest.UpdatedByID = lActiveManifestID
                    clsTMS_Manifest.UpdateTMS_Manifest(udtTMS_Manifest, typConnection, False, False, False, True)
            End Select

            ' Get all the barcodes on this manifest.
            sSql = clsBarcodeScanLog.GetSQL_BarcodeScanLog(typConnection, "WHERE ManifestQueueID = " & rowManifestQueue("ID"))
            ' Reads every scan-log row recorded against this queue entry, in the order the
            ' generated SQL returns them.
            dsBarcode = typConnection.dbcConnector.GetDataSet(sSql)
            ' Only a query error aborts the request; an empty result is not treated as a failure
            ' here.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsBarcode)
                Case TrueFalseErrorType.[Error]
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
            End Select
            For iRow As Integer = 0 To dsBarcode.Tables(0).Rows.Count - 1
                bResult = True
                udtBarcodeScanLog = clsBarcodeScanLog.Populate_BarcodeScanLog(dsBarcode, typConnection, iRow)

                ' Compares the scan action ID against the parameter ID of Split_Tracking to decide
                ' which path the barcode takes.
                bIsSplitTracking = (udtBarcodeScanLog.ScanActionID = clsParamVar.GetID(typConnection, "BARCODE_SCAN_ACTION", eBarcodeScanAction.Split_Tracking, ReturnTypes.Value))
                ' Looks for the barcode's line on this manifest first. A hit means the item was
                ' already planned on it.
                rowConsignmentLine = GetManifestLineDataRow(udtBarcodeScanLog.Barcode, lManifestID, typConnection)

                ' A split-tracking scan only strips status tracking from the line's planning
                ' record, and it never delivers. When the barcode is not on this manifest, nothing
                ' happens.
                If bIsSplitTracking Then
                    alManifestsToRemove.Clear()
                    If rowConsignmentLine IsNot Nothing Then
                        alManifestsToRemove.Add(CLng(rowConsignmentLine("CurrentPlanningID")))
                        ' Remove the tracking from the manifest if an active manifest is used
                        RemoveAnyStatusTrackingFromManifest(alManifestsToRemove, 0, typTracking, typConnection)
                    End If
                Else

                    'Deliver
                    If rowConsignmentLine IsNot Nothing Then
                        ' True when the line refers to an item line (CNItemLineID above 0).
                        ' DeliverManifestLine receives it as bIsSplit and then checks that every
                        ' item of the consignment is at the depot before changing consignment
                        ' status.
                        bIsDelivery = (rowConsignmentLine("CNItemLineID") > 0)
                        ' The line is already on this manifest, so it is completed against this
                        ' manifest's destination depot.
                        DeliverManifestLine(CLng(rowConsignmentLine("CurrentPlanningID")), CLng(rowConsignmentLine("ConsignmentID")), typConnection, CLng(Val(rowConsignmentLine("FreightTypeID").ToString)), typTracking, udtTMS_Manifest.ToDepotID,
                                            bIsDelivery)

                    Else

                        ' Find the manifest line that contains this item, from any manifest
                        dvTracking = GetOutstandingManifestLines(udtBarcodeScanLog.Barcode, typConnection)
                        ' Searches outstanding lines on any manifest, and only the first row of
                        ' the view is used.
                        If dvTracking IsNot Nothing Then
                            If dvTracking.Count > 0 Then
                                rowConsignmentLine = dvTracking.Item(0).Row

                                ' From here bIsSplitTracking means the item must be added onto
                                ' this manifest after being handled on the other one.
                                bIsSplitTracking = False
                                ' A Loaded or Cancelled line on the other manifest is completed
                                ' there using that manifest's own ToDepotID. It is then moved here
                                ' only if the two manifests share an origin but differ in
                                ' destination. A different origin clears the row so the
                                ' planning-record fallback below takes over.
                                If dvTracking.Item(0).Item("StatusID") = clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.Loaded, ReturnTypes.Value) _
                                Or dvTracking.Item(0).Item("StatusID") = clsParamVar.GetID(typConnection, "TRACKING_STATUS", e_TrackingStatus.Cancelled, ReturnTypes.Value) Then
                                    bIsDelivery = (dvTracking.Item(0).Item("CNItemLineID") > 0)
                                    DeliverManifestLine(CLng(dvTracking.Item(0).Item("ManifestLineID")), CLng(dvTracking.Item(0).Item("ConsignmentID")), typConnection, CLng(Val(dvTracking.Item(0).Item("FreightTypeID").ToString)), typTracking,
                                                           CLng(dvTracking.Item(0).Item("ToDepotID")), bIsDelivery)
                                    If dvTracking.Item(0).Item("ToDepotID") <> udtTMS_Manifest.ToDepotID Then
                                        If dvTracking.Item(0).Item("FromDepotID") = udtTMS_Manifest.FromDepotID Then
                                            bIsSplitTracking = True
                                        Else
                                            rowConsignmentLine = Nothing
                                        End If
                                    End If
                                Else
                                    ' Any other status removes the tracking from the other
                                    ' manifest instead of completing it, and that call's result
                                    ' gates the move onto this manifest.
                                    bResult = RemoveTrackingFromManifest(CLng(dvTracking.Item(0).Item("ManifestLineID")), 0, CType(dvTracking.Item(0).Item("ManifestType"), e_ManifestType), typTracking, 0, typConnection)
                                    If dvTracking.Item(0).Item("FromDepotID") = udtTMS_Manifest.FromDepotID Then
                                        bIsSplitTracking = True
                                    Else
                                        rowConsignmentLine = Nothing
                                    End If
                                End If

                                ' In the Loaded/Cancelled branch bResult is still True from the
                                ' loop reset, so only the split flag decides.
                                If bResult And bIsSplitTracking Then
                                    ' Tracking line doesnt exist for this manifest, add it and set to arrived
                                    SetConsignmentToActiveManifest(0, CLng(rowConsignmentLine("CurrentPlanningID")), lManifestID, 0, udtManifestType, typTracking, typConnection, False, 0, False, False)

                                    If bResult Then
                                        ' The line just added is read back from this manifest for
                                        ' its planning ID. If it cannot be found, bResult turns
                                        ' False. The fallback below then finds the planning record
                                        ' but neither adds nor delivers it.
                                        rowConsignmentLine = GetManifestLineDataRow(udtBarcodeScanLog.Barcode, lManifestID, typConnection)
                                        If rowConsignmentLine IsNot Nothing Then
                                            lPlanningID = CLng(rowConsignmentLine("CurrentPlanningID"))
                                        Else
                                            bResult = False
                                        End If
                                    End If

                                    ' The planning ID read back is passed as the manifest line ID,
                                    ' so the new line on this manifest is the one completed.
                                    If bResult Then
                                        bIsDelivery = (rowConsignmentLine("CNItemLineID") > 0)
                                        DeliverManifestLine(lPlanningID, CLng(rowConsignmentLine("ConsignmentID")), typConnection, CLng(Val(rowConsignmentLine("FreightTypeID").ToString)), typTracking, udtTMS_Manifest.ToDepotID,
                                                            bIsDelivery)
                                    End If
                                End If
                            End If
                        End If

                    End If
                    ' Find the current manifest line and set to arrived
                    If rowConsignmentLine Is Nothing Then
                        ' Reached when the barcode matched nothing usable on this or another
                        ' manifest, or when the other manifest started at a different depot. The
                        ' item's current planning record is then used instead.
                        rowConsignmentLine = GetCurrentPlanningRecordDataRow(udtBarcodeScanLog.Barcode, typConnection)
                        If rowConsignmentLine IsNot Nothing Then
                            ' Adding to this manifest is skipped when an earlier step for this
                            ' barcode already failed.
                            If bResult Then
                                ' Tracking line doesnt exist for this manifest, add it and set to arrived
                                bResult = SetConsignmentToActiveManifest(0, CLng(rowConsignmentLine("CurrentPlanningID")), lManifestID, 0, udtManifestType, typTracking, typConnection, False, 0, False, False)

                                If bResult Then
                                    ' The new line is read back from this manifest to get its
                                    ' planning ID.
                                    rowConsignmentLine = GetManifestLineDataRow(udtBarcodeScanLog.Barcode, lManifestID, typConnection)
                                    If rowConsignmentLine IsNot Nothing Then
                                        lPlanningID = CLng(rowConsignmentLine("CurrentPlanningID"))
                                    Else
                                        bResult = False
                                    End If
                                End If
                            End If

                            ' Delivery runs only if the add and the read-back both succeeded.
                            ' lPlanningID is set in that same path, so a stale value from an
                            ' earlier barcode is not used.
                            If bResult Then
                                bIsDelivery = (rowConsignmentLine("CNItemLineID") > 0)
                                DeliverManifestLine(lPlanningID, CLng(rowConsignmentLine("ConsignmentID")), typConnection, CLng(Val(rowConsignmentLine("FreightTypeID").ToString)), typTracking, udtTMS_Manifest.ToDepotID,
                                                    bIsDelivery)
                            End If
                        Else
                            ' With no planning record at all, the barcode is stored as unmatched
                            ' with its scan-log ID and scan date, and the loop moves on to the
                            ' next barcode.
                            clsUnmatchedBarcodes.InsertUnmatchedBarcodes(New cls_UnmatchedBarcodes With {.Barcode = udtBarcodeScanLog.Barcode,
                                                                                    .BarcodeScanLogID = udtBarcodeScanLog.ID,
                                                                                    .ScanWhen = udtBarcodeScanLog.ScanDate}, typConnection)
                        End If
                    End If
                End If

            Next
            ' The loop finished, so the request counts as processed even if single barcodes
            ' failed.
            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally
            ' dvTracking starts as an empty DataView and is replaced by each lookup, so only the
            ' view held at the end is disposed here.
            If dvTracking IsNot Nothing Then dvTracking.Dispose()
        End Try

        ' Reached only after an exception has been reported in the Catch block.
        Return False

    End Function


    ''' <summary>
    ''' Completes one manifest line. When every item of the consignment is at lManifestToDepotID,
    ''' and that depot is the consignment's delivery depot, it sets the consignment Arrived. With
    ''' AutoDelivery it also creates destination item lines and sets Delivered. The result reflects
    ''' the last step attempted.
    ''' </summary>
    Private Shared Function DeliverManifestLine(lManifestLineID As Long, lConsignmentID As Long, typConnection As clsConnectionVars, lFreightTypeID As Long, typTracking As clsTrackingParams, lManifestToDepotID As Long,
                                                bIsSplit As Boolean) As Boolean
        Dim bAllCNItemsAtLocation As Boolean
        Try

            Dim bResult As Boolean
            Dim udtTMS_ManifestLine As cls_TMS_ManifestLine
            Dim lManifestDepotID As Long
            Dim sSql As String = ""
            Dim dsCheck As DataSet
            Dim alIDs As New List(Of Long)

            udtTMS_ManifestLine = clsManifestLine.GetTMS_ManifestLine(lManifestLineID, typConnection)
            ' Lines in these states are first forced to Active, so the Completed step below always
            ' starts from Active. Other states, such as Loaded, go straight to Completed.
            Select Case clsParamVar.GetEnum(typConnection, "TRACKING_STATUS", udtTMS_ManifestLine.LineStatusID, ReturnTypes.Value)
                Case e_TrackingStatus.Default_Status, e_TrackingStatus.Active, e_TrackingStatus.Completed, e_TrackingStatus.Cancelled, e_TrackingStatus.Scan_On_To_Close_Depot
                    bResult = SetManifestLineTo(lManifestLineID, e_TrackingStatus.Active, typTracking, lFreightTypeID, typConnection, False, 0L)
            End Select
            ' Completed is applied in every case, and its result replaces that of the Active step.
            bResult = SetManifestLineTo(lManifestLineID, e_TrackingStatus.Completed, typTracking, lFreightTypeID, typConnection, False, 0L)
            If bResult Then

                ' Without item-level tracking the consignment counts as fully present. Otherwise
                ' every item must sit at the manifest's destination, given as a Warehouse_Depot
                ' location.
                If Not bIsSplit Then
                    bAllCNItemsAtLocation = True
                Else
                    bAllCNItemsAtLocation = clsCNItemLine.CheckAllItemsAtLocation(lConsignmentID, e_LocationReferenceType.Warehouse_Depot, lManifestToDepotID, typConnection)
                End If
            End If
            ' bAllCNItemsAtLocation stays False when completion failed, so no consignment status
            ' changes after a failed line update.
            If bResult And bAllCNItemsAtLocation Then
                'Check if consignment is being delivered to receiver's dedicated depot
                sSql = "SELECT DeliveryDepotID, AutoDelivery FROM TMS_Consignment WHERE ID = " & lConsignmentID
                dsCheck = typConnection.dbcConnector.GetDataSet(sSql)

                Select Case typConnection.dbcConnector.DatasetIsEmpty(dsCheck)
                    ' No consignment row means no status change, and the completion result is
                    ' returned unchanged.
                    Case TrueFalseErrorType.True
                    Case TrueFalseErrorType.[Error]
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        bResult = False

                    Case Else

                        ' Despite its name, lManifestDepotID holds the consignment's delivery
                        ' depot, which is compared with the manifest's destination below.
                        lManifestDepotID = CLng(dsCheck.Tables(0).Rows(0)("DeliveryDepotID"))

                        ' 2. If consighment's delivery depot is same as manifest depot.
                        '   - set consignment operational status to 'Arrived'
                        '   - 2.1 If consignment has auto delivery set to YES then
                        '       - Generate destination item line record based as per source item line
                        '       - Set consighment's operational status to 'Delivered'

                        If lManifestToDepotID = lManifestDepotID Then

                            ' Arrived is written outside the transaction opened later, so it stays
                            ' in place even if the auto-delivery steps roll back.
                            bResult = clsConsignment.UpdateConsigmmentStatus(lConsignmentID, eConsignOperStatus.Arrived, typConnection, eConsignFinStatus.NoChange, False)

                            ' AutoDelivery is compared with YesNoType.Yes. Any other value leaves
                            ' the consignment at Arrived.
                            If bResult And dsCheck.Tables(0).Rows(0)("AutoDelivery") = DBConnector.YesNoType.Yes Then

                                ' Get Consigment item lines from the source depot
                                sSql = "SELECT TMS_CNItemLine.ID FROM TMS_CNItemLine "
                                sSql = sSql & " INNER JOIN TMS_ConsignmentLine ON TMS_ConsignmentLine.ID = TMS_CNItemLine.ConsignmentLineID "
                                sSql = sSql & " WHERE TMS_ConsignmentLine.ConsignmentID = " & lConsignmentID

                                dsCheck = typConnection.dbcConnector.GetDataSet(sSql)

                                Select Case typConnection.dbcConnector.DatasetIsEmpty(dsCheck)
                                    ' When there are no item lines, the ID list stays empty and
                                    ' destination record creation still runs with it.
                                    Case TrueFalseErrorType.True
                                    Case TrueFalseErrorType.Error
                                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                                        ' Returns at once, with Arrived already saved and no
                                        ' transaction open.
                                        Return False

                                    Case Else

                                        For Each rowCNItemLine As DataRow In dsCheck.Tables(0).Rows
                                            alIDs.Add(CLng(rowCNItemLine("ID")))
                                        Next

                                End Select

                                ' The transaction covers both the destination item-line SQL and
                                ' the Delivered status, so they succeed or fail together.
                                typConnection.dbcConnector.BeginTransaction()

                                sSql = clsConsignmentLine.GetSQL_CreateDestinationRecord(New cls_TMS_Consignment With {.ID = lConsignmentID, .DeliveryDepotID = lManifestDepotID}, alIDs, typConnection)

                                bResult = typConnection.dbcConnector.ExecTransaction(sSql)
                                If bResult Then
                                    bResult = clsConsignment.UpdateConsigmmentStatus(lConsignmentID, eConsignOperStatus.Delivered, typConnection, eConsignFinStatus.NoChange)
                                End If
                                If bResult Then
                                    bResult = typConnection.dbcConnector.CommitTransaction
                                End If
                                ' Any failure rolls back both steps and reports the connector's
                                ' last error.
                                If Not bResult Then
                                    typConnection.dbcConnector.RollbackTransaction()
                                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                                End If

                            End If

                        End If

                End Select

            End If

            Return bResult

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Sends the unscanned-consignment alert only when the MANIFEST default
    ''' EMAILALERT_UNSCANNED_CONSIGNMENTS equals the Yes ID. It returns True whether the alert was
    ''' sent or switched off, and False only on an exception.
    ''' </summary>
    Private Shared Function EmailAlertUnscannedConsignments(lManifestID As Long, typConnection As clsConnectionVars) As Boolean

        Dim bResult As Boolean = False

        Try

            ' The defaults are built once from the first connection passed in, then reused by both
            ' email helpers for the rest of the process.
            If _typManifestDefaults Is Nothing Then _typManifestDefaults = New clsDefaultValueVar(typConnection, "MANIFEST")

            ' Val converts both sides to numbers, so the setting and the Yes ID are compared
            ' numerically rather than as text.
            If Val(_typManifestDefaults.GetValue("EMAILALERT_UNSCANNED_CONSIGNMENTS",
                clsDefaultValueVar.EnumReturnValue.DefaultValue)) = Val(clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ReturnTypes.ID)) Then
                ' The Using block disposes the alert sender after the single send call.
                Using udtConNotScanned As New clsEmailLog.ManifestNonScannedAlert(typConnection)
                    udtConNotScanned.EmailConsignmentNonScannedAlert(lManifestID)
                End Using
            End If

            bResult = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Same gating as the unscanned alert, keyed on EMAIL_CONSIGNMENT_AUDITLOG, with the log sent
    ''' for one manifest queue entry.
    ''' </summary>
    Private Shared Function EmailConsignmentAuditLog(lManifestQueueID As Long, typConnection As clsConnectionVars) As Boolean

        Dim bResult As Boolean = False

        Try

            If _typManifestDefaults Is Nothing Then _typManifestDefaults = New clsDefaultValueVar(typConnection, "MANIFEST")

            If Val(_typManifestDefaults.GetValue("EMAIL_CONSIGNMENT_AUDITLOG",
                clsDefaultValueVar.EnumReturnValue.DefaultValue)) = Val(clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ReturnTypes.ID)) Then
                Using udtConAudit As New clsEmailLog.ConsignmentAuditLog(typConnection)
                    udtConAudit.EmailConsignmentAuditLog(lManifestQueueID)
                End Using
            End If

            bResult = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult

    End Function
#End Region

#Region "Manifest Line Sorting"
    Public Shared Function ResequenceManifestConsignments(lManifestID As Long, typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try

            Dim dsCheck As DataSet
            Dim sSql As String = ""
            Dim iPosition As Integer = 0

            sSql = GetSQL_ManifestLineSequence(lManifestID, typConnection)

            dsCheck = typConnection.dbcConnector.GetDataSet(sSql)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsCheck)
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.[Error]
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case Else

                    sSql = ""

                    ' Update the order for each manifest line
                    For Each rowManLine As DataRow In dsCheck.Tables(0).Rows
                        ' Positions start at 1 and follow the ORDER BY built by
                        ' GetSQL_ManifestLineSequence.
                        iPosition = iPosition + 1

                        If rowManLine("OrderPosition") <> iPosition Then
                            sSql = sSql & " UPDATE TMS_ManifestLine "
                            sSql = sSql & "   SET OrderPosition = " & CStr(iPosition)
                            sSql = sSql & " ,LastMovementDate = GetDate() "
                            ' Each UPDATE ends with a newline, so every changed line becomes its
                            ' own statement in one batch, and each also touches LastMovementDate.
                            sSql = sSql & " WHERE ID = " & rowManLine("ID") & vbNewLine
                        End If

                    Next

                    ' An empty batch means the lines are already in sequence, and bResult stays
                    ' False.
                    If sSql <> "" Then

                        bResult = typConnection.dbcConnector.ExecSQL(sSql)
                        If bResult = False Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                    End If

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bResult = False
        End Try

        Return bResult

    End Function
    ''' <summary>
    ''' LEFT JOINs keep lines that have no item, consignment or receiver. Their ISNULL sort keys (0
    ''' or '') place them before lines with values. ORDER_BY_MANIFEST_LINE takes precedence over
    ''' ORDER_BY_MANIFEST_LINE_DESC, and either one puts ML.ID ahead of the delivery-run, drop and
    ''' consignment keys.
    ''' </summary>
    Private Shared Function GetSQL_ManifestLineSequence(lManifestID As Long, typConnection As clsConnectionVars) As String
        Dim sSql As String = ""
        Try

            sSql = sSql & " SELECT " & vbNewLine
            sSql = sSql & "     ML.ID " & vbNewLine
            sSql = sSql & " " & vbTab & ", REC.DeliveryRunID " & vbNewLine
            sSql = sSql & " " & vbTab & ", REC.DropSequence " & vbNewLine
            sSql = sSql & " " & vbTab & ", CN.Consignment_Number " & vbNewLine
            sSql = sSql & " " & vbTab & ", CNIL.ItemNo " & vbNewLine
            sSql = sSql & " " & vbTab & ", ML.OrderPosition " & vbNewLine
            sSql = sSql & " FROM TMS_ManifestLine ML " & vbNewLine
            sSql = sSql & " LEFT JOIN TMS_CNItemLine CNIL ON CNIL.ID = ML.CNItemLineID " & vbNewLine
            sSql = sSql & " LEFT JOIN TMS_ConsignmentLine CNL ON CNL.ID = CNIL.ConsignmentLineID " & vbNewLine
            sSql = sSql & " LEFT JOIN TMS_Consignment CN ON CN.ID = CNL.ConsignmentID " & vbNewLine
            sSql = sSql & " LEFT JOIN SenderReceiver REC ON REC.ID = CN.ReceiverID " & vbNewLine
            sSql = sSql & " WHERE ML.ManifestID = " & lManifestID & vbNewLine
            ' The optional ID key ends with a comma, so the ISNULL keys below always complete the
            ' ORDER BY clause.
            sSql = sSql & " ORDER BY " & vbNewLine


            If clsClientPreferences.GetClientPrefYesNo("ORDER_BY_MANIFEST_LINE", typConnection) = DBConnector.YesNoType.Yes Then
                sSql = sSql & " " & vbTab & " ML.ID, " & vbNewLine
            ElseIf clsClientPreferences.GetClientPrefYesNo("ORDER_BY_MANIFEST_LINE_DESC", typConnection) = DBConnector.YesNoType.Yes Then
                sSql = sSql & " " & vbTab & " ML.ID DESC, " & vbNewLine
            End If

            sSql = sSql & "     ISNULL(REC.DeliveryRunID, 0) " & vbNewLine
            sSql = sSql & " " & vbTab & ", ISNULL(REC.DropSequence, 0) " & vbNewLine
            sSql = sSql & " " & vbTab & ", ISNULL(REC.Code, '') " & vbNewLine
            sSql = sSql & " " & vbTab & ", ISNULL(CN.Consignment_Number, '') " & vbNewLine
            sSql = sSql & " " & vbTab & ", ISNULL(CNIL.ItemNo, 0) " & vbNewLine

        Catch ex As Exception
            ' On an exception the caller gets an EXEC LogCriticalError batch naming this method
            ' instead of the select.
            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSql
    End Function
#End Region

#End Region
End Class
