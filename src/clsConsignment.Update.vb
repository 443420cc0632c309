' Saves an edited consignment and the records that hang off it, decides whether it needs
' pre-delivery confirmation, and builds a readable summary of its charges. UpdateConsignment
' drives the save. It runs the address, header, line, extra-charge, cost, invoice, container,
' pallet, print-request, parent-reconcile and manifest writes in order on the shared
' typConnection, and each step runs only while the running bReturn is still True. Unless the
' caller already owns a transaction, UpdateConsignment begins, commits or rolls back itself, and
' retries the whole save on a deadlock. Splitting, SMS log changes and the GPS change mark run
' after the commit decision. GetConsignmentCharges only reads the consignment and formats text.
Imports CommonLibrary
Imports CommonLibrary.IntegrationBase
Imports DBConnector

Partial Public Class clsConsignment
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' Puts the consignment's outstanding planning records onto a pickup manifest, either a new one
    ''' built from the consignment's pickup and delivery data or the existing one in
    ''' _ManifestIDToAddConsignTo. It returns True with nothing written when no manifest is wanted
    ''' or no planning record qualifies.
    ''' </summary>
    Private Shared Function SaveConsignManifestDetails(typConsignment As cls_TMS_Consignment,
                                                       typConnection As clsConnectionVars) As Boolean
        Try
            ' Nothing to do unless a new manifest is requested or a positive existing manifest ID
            ' is given.
            If Not typConsignment._CreateNewManifest And typConsignment._ManifestIDToAddConsignTo < 1 Then Return True

            Dim lManifestID As Int64
            ' The query helper returns an empty list on a query error as well as when no rows
            ' match, so both cases end here as success.
            Dim lstConsignmentPlanningIDs As List(Of Int64) = GetOutstandingConsignPlanningRecords(typConsignment.ID, typConnection)

            If lstConsignmentPlanningIDs.Count = 0 Then Return True

            If typConsignment._CreateNewManifest Then
                Dim typManifest As New cls_TMS_Manifest
                typManifest.FromDepotID = typConsignment.PickupDepotID
                ' From and to depot are both set to the pickup depot.
                typManifest.ToDepotID = typConsignment.PickupDepotID
                typManifest.DriverID = typConsignment._ManifestDriverID
                typManifest.VehicleTypeID = typConsignment._ManifestVehicleTypeID
                typManifest.SubcontractorID = typConsignment._ManifestSubcontractorID
                ' A fleet row is added only for a positive fleet ID, so ManifestFleet(0) always
                ' refers to the row just added.
                If typConsignment._ManifestFleetID > 0 Then
                    typManifest.ManifestFleet.Add(New cls_TMS_ManifestFleet)
                    typManifest.ManifestFleet(0).FleetID = typConsignment._ManifestFleetID
                End If
                typManifest.EstStartDateTime = typConsignment.PickupDate
                ' Adds the time-of-day part of PickupTimeFrom as minutes to the pickup date, e.g.
                ' 09:30 adds 570 minutes. When the hour is 0, nothing is added, so a time such as
                ' 00:45 leaves the start at midnight.
                If typConsignment.PickupTimeFrom.Hour > 0 Then typManifest.EstStartDateTime = typManifest.EstStartDateTime.AddMinutes(typConsignment.PickupTimeFrom.Subtract(typConsignment.PickupTimeFrom.Date).TotalMinutes)
                typManifest.EstFinishDateTime = typConsignment.DeliveryDate
                ' The finish time is derived the same way from DeliveryDate and DeliveryTimeFrom.
                If typConsignment.DeliveryTimeFrom.Hour > 0 Then typManifest.EstFinishDateTime = typManifest.EstFinishDateTime.AddMinutes(typConsignment.DeliveryTimeFrom.Subtract(typConsignment.DeliveryTimeFrom.Date).TotalMinutes)
                typManifest.DateEntered = Today
                typManifest.StatusID = clsParamVar.GetID(typConnection, "MANIFEST_STATUS", 0, ManageParameters.ReturnTypes.NumField1, False)
                ' Looks up the depot code and description only when a pickup depot is set and its
                ' code is still blank. The values are written back into the consignment's own
                ' fields before the code is copied to the manifest.
                If typConsignment.PickupDepotID > 0 And typConsignment._FromDepotCode = "" Then
                    Dim depot As New clsTMS_Depot
                    depot.GetDetails(typConsignment.PickupDepotID, typConsignment._FromDepotCode, typConsignment._FromDepotDesc, "", "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)
                End If
                typManifest._FromDepotCode = typConsignment._FromDepotCode

                ' The inserted manifest's ID is read back from typManifest.ID, so it must be set
                ' by the insert before it is stored on the consignment.
                If Not clsTMS_Manifest.InsertTMS_Manifest(typManifest, typConnection, True, True) Then Return False
                lManifestID = typManifest.ID
                typConsignment._ManifestIDToAddConsignTo = lManifestID
                ' Fetches the new manifest's ManifestNumber by ID into _NewManifestNumber so the
                ' caller can show it.
                clsCommonFunctions.GetDetail(lManifestID, typConsignment._NewManifestNumber, "", AdvancedTextBox.eSearchField.ID, "TMS_Manifest", "ManifestNumber", "ManifestNumber", False, "", typConnection.chlHandler, "")
            Else
                lManifestID = typConsignment._ManifestIDToAddConsignTo
            End If

            ' Attaches every outstanding planning ID to the chosen manifest as a pickup. The
            ' result of that call is the result of the whole save step.
            Return clsTMS_Manifest.SetConsignmentToManifest(0, lstConsignmentPlanningIDs, lManifestID, 0, e_ManifestType.Pickup,
                                            New clsTrackingParams(typConnection), typConnection, True, 0, False, False)

        Catch ex As Exception
            ' Some error has occured, return the error.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' Errors are reported through the handler, and False makes UpdateConsignment roll
            ' back.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the IDs of the consignment's planning rows that have an actual in-flag but neither
    ''' an actual nor a proposed out-flag. These are the rows not yet sent out or planned out.
    ''' </summary>
    Private Shared Function GetOutstandingConsignPlanningRecords(lConsignmentID As Int64, typConnection As clsConnectionVars) As List(Of Int64)
        Dim lstRecords As New List(Of Int64)

        ' On a database error or an exception the error is reported and the list gathered so far,
        ' normally empty, is returned instead of raising.
        Try
            Dim strSql As String = ""
            Dim datData As DataSet

            ' Retrieves all new records
            strSql = "SELECT ID " &
                     "FROM TMS_ConsignmentPlanning " &
                     "WHERE ConsignmentID = " & lConsignmentID &
                     " AND InActualFlag = " & CInt(YesNoType.Yes) &
                     " AND OutActualFlag = " & CInt(YesNoType.No)
            ' Also excludes rows already proposed for an outbound movement.
            strSql &= " AND OutProposedFlag = " & CInt(YesNoType.No)

            datData = typConnection.dbcConnector.GetDataSet(strSql)
            ' Rows are read only in the False (not empty) case. An empty data set leaves the list
            ' empty.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(datData)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Try

                Case DBConnector.TrueFalseErrorType.False
                    ' Loop through, adding the values to the array
                    For Each rowItem As DataRow In datData.Tables(0).Rows
                        ' The ID column is converted implicitly to Int64 as it is added.
                        lstRecords.Add(rowItem.Item("ID"))
                    Next

            End Select

        Catch ex As Exception
            ' Some error has occured, return the error.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstRecords
    End Function

    ''' <summary>
    ''' Recomputes RequiresPreDelivery from scratch. It starts at No, and the first matching rule
    ''' sets Yes and exits, so later rules are not evaluated once one matches.
    ''' </summary>
    Public Shared Sub SetConsignmentPreDeliveryFlag(typConsignment As cls_TMS_Consignment, typConnection As clsConnectionVars)

        Try
            typConsignment.RequiresPreDelivery = YesNoType.No

            ' Rule one: when pickup is not automatic and the sender's record asks for pre-delivery
            ' confirmation, the flag is Yes. The sender record is fetched only when SenderID is
            ' positive, because AndAlso short-circuits.
            If typConsignment.AutoPickup = 0 And typConsignment.SenderID > 0 AndAlso clsSenderReceiver.GetSenderReceiver(typConsignment.SenderID, typConnection).PreDeliveryConfirmation = YesNoType.Yes Then
                typConsignment.RequiresPreDelivery = YesNoType.Yes
                Exit Sub
            End If

            ' Rule two applies the same test to the receiver when delivery is not automatic.
            If typConsignment.AutoDelivery = 0 And typConsignment.ReceiverID > 0 AndAlso clsSenderReceiver.GetSenderReceiver(typConsignment.ReceiverID, typConnection).PreDeliveryConfirmation = YesNoType.Yes Then
                typConsignment.RequiresPreDelivery = YesNoType.Yes
                Exit Sub
            End If

            ' Rule three: a positive client preference value is treated as a cubic threshold. A
            ' total strictly above it sets Yes, e.g. threshold 10 with total 12 sets Yes, while a
            ' total of exactly 10 does not. A value of 0 or less disables the rule.
            Dim iPreDeliveryRequiredCubicity As Integer = clsClientPreferences.GetClientPrefDefaultID("CUBIC_PRE_DELIVERY_REQUIRED", typConnection)
            If iPreDeliveryRequiredCubicity > 0 _
            AndAlso iPreDeliveryRequiredCubicity < typConsignment.GetTotalCubic(-1) Then
                typConsignment.RequiresPreDelivery = YesNoType.Yes
                Exit Sub
            End If

            ' Rule four: when a home-delivery freight type preference is set and the consignment
            ' uses that freight type, the flag is Yes.
            Dim lHomeDeliveryFreightTypeID As Int64 = clsClientPreferences.GetClientPrefDefaultID("CN_HOMEDELIVERY_FT", typConnection)
            If lHomeDeliveryFreightTypeID > 0 _
            AndAlso typConsignment.FreightTypeID = lHomeDeliveryFreightTypeID Then
                typConsignment.RequiresPreDelivery = YesNoType.Yes
            End If

        Catch ex As Exception
            ' On an exception the flag keeps whatever value it had reached, at least the initial
            ' No.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the stored procedure that creates a print request for the consignment, passing the
    ''' consignment ID and the current user ID. With bWithinTxn True, the caller owns the
    ''' transaction, so nothing is begun, committed or rolled back here.
    ''' </summary>
    Public Shared Function CreatePrintRequestForEDIConsignment(lConsignmentID As Long, typConnection As clsConnectionVars, Optional bWithinTxn As Boolean = False) As Boolean
        CreatePrintRequestForEDIConsignment = False

        Try
            Dim sSQL As String = ""
            sSQL = "EXEC [dbo].[CreatePrinRequest_Consignment] " & lConsignmentID & ", " & typConnection.chlHandler.UserID

            Dim bResult As Boolean
            If Not bWithinTxn Then
                bResult = typConnection.dbcConnector.BeginTransaction
                ' If its own transaction cannot be started, it returns the initial False without
                ' reporting an error.
                If Not bResult Then Exit Function
            End If

            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

            If Not bWithinTxn Then
                If bResult Then
                    bResult = typConnection.dbcConnector.CommitTransaction
                End If
                ' A failed execute or a failed commit rolls back and reports the connector's
                ' stored error.
                If Not bResult Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If

            ' Returns True only when the execute, and the commit if one was done here, both
            ' succeeded.
            CreatePrintRequestForEDIConsignment = bResult

        Catch ex As Exception
            ' Rolls back only a transaction this method started.
            If Not bWithinTxn Then
                typConnection.dbcConnector.RollbackTransaction()
            End If
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Writes only the TMS_Consignment header row, with no addresses, lines, charges or related
    ''' records. It neither begins nor commits a transaction, so transaction handling is left to the
    ''' caller.
    ''' </summary>
    Public Shared Function UpdateConsignmentHeaderOnly(typConsignment As cls_TMS_Consignment, typConnection As clsConnectionVars) As Boolean
        Try
            Dim strSQL As String = ""
            strSQL &= GetSQL_Update_TMS_Consignment(typConsignment, typConnection) & vbNewLine
            Return typConnection.dbcConnector.ExecTransaction(strSQL)
        Catch ex As Exception
            ' Some error has occured, return the error.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Saves the whole consignment. bInTransaction True means the caller owns the transaction and
    ''' must commit or roll back. iRetryNumber counts deadlock retries and goes up by one on each
    ''' recursive attempt.
    ''' </summary>
    Public Shared Function UpdateConsignment(typConsignment As cls_TMS_Consignment, typConnection As clsConnectionVars, Optional bInTransaction As Boolean = False,
                                             Optional iRetryNumber As Integer = 0) As Boolean
        Try
            Dim bReturn As Boolean = False
            Dim strSQL As String = ""

            ' The pre-delivery flag is recalculated only when the client preference is switched
            ' on, so the value saved below reflects the current sender, receiver, cubic and
            ' freight type.
            If clsClientPreferences.GetClientPrefDefaultID("USE_CONSIGN_PRE_DELIV", typConnection) = clsYesNoVar.Yes(typConnection) Then SetConsignmentPreDeliveryFlag(typConsignment, typConnection)

            ' Maps the physical status ID to its enum through the parameter table. The enum drives
            ' the invoice, reconcile and pre-delivery checks below.
            typConsignment._PhysicalStatusValue = CType(clsParamVar.GetEnum(typConnection, "CONSIGN_OPER_STATUS", typConsignment.PhysicalStatusID, ManageParameters.ReturnTypes.NumField1, False), eConsignOperStatus)
            If typConsignment._PhysicalStatusValue = eConsignOperStatus.Confirmed Then
                ' Confirming stamps the actual pickup time now. The planned pickup date is also
                ' overwritten when the client uses actual dates.
                typConsignment.ActualPickupDate = Now
                If clsClientPreferences.GetClientPrefDefaultID("USE_ACTUAL_PICKUP_DELIVERY_DATES", typConnection) = clsYesNoVar.Yes(typConnection) Then
                    typConsignment.PickupDate = Now
                End If
            End If

            ' Only the outermost caller begins the transaction. A nested caller's statements join
            ' its transaction.
            If Not bInTransaction Then typConnection.dbcConnector.BeginTransaction()

            'ID-7406: to avoid duplicate address in AddresView. Redmine bug 1696
            typConsignment.SenderAddressID = clsAddress.SaveAddress(typConsignment.SenderAddress, typConnection)
            ' SaveAddress returns an address ID, and any value above -1 counts as success. The
            ' receiver is saved only if the sender succeeded.
            If typConsignment.SenderAddressID > -1 Then bReturn = True
            If bReturn Then
                typConsignment.ReceiverAddressID = clsAddress.SaveAddress(typConsignment.ReceiverAddress, typConnection)
                bReturn = typConsignment.ReceiverAddressID > -1
            End If

            'updating TMS_Consignment table
            If bReturn Then
                ' strSQL is still empty here, so the batch holds only the header update.
                strSQL &= GetSQL_Update_TMS_Consignment(typConsignment, typConnection) & vbNewLine
                bReturn = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If

            'updating TMS_ConsignmentLine table
            If bReturn Then bReturn = clsConsignmentLine.SaveConsignmentLines(typConsignment, typConnection)

            'updating TMS_ConsignmentExtraCharge table
            If bReturn Then bReturn = clsConsignmentExtraCharge.SaveConsignmentExtraChargeLines(typConsignment, typConnection)

            'updating TMS_ConsignmentCost 
            If bReturn Then
                ' strSQL is reset and starts with an @ConsignmentID declaration, so the later
                ' statements in this one batch can refer to the consignment by that variable.
                strSQL = "DECLARE @ConsignmentID AS Bigint " & vbNewLine
                strSQL &= "SET @ConsignmentID = " & typConsignment.ID & vbNewLine
                ' Clears the consignment's import exceptions in the same batch, but only when some
                ' exist.
                If clsCNImportExceptions.IsExistExceptions(typConsignment.ID, typConnection) Then
                    strSQL &= clsCNImportExceptions.GetSQL_Update_TMS_CNImportExceptionsByClearAllByConsignmentID(typConsignment.ID, typConnection) & vbNewLine
                End If
                strSQL &= clsConsignmentCost.GetSQL_Save_TMS_ConsignmentCost(typConsignment, False, typConnection)
                bReturn = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If

            'updating  FMS_InvoiceHeader table
            If bReturn Then
                With typConsignment
                    ' When the status has just moved off Pending, e.g. from Pending to Confirmed,
                    ' FlagField1 on the linked invoice header is reset to 0. Saves that stay on
                    ' Pending, or that were already past Pending, leave the invoice alone.
                    If (Not ._PhysicalStatusValue = eConsignOperStatus.Pending) _
                        And ._PrevPhysicalStatusValue = eConsignOperStatus.Pending Then
                        strSQL = " UPDATE FMS_InvoiceHeader SET " _
                            & "FlagField1 = " & 0 _
                            & " WHERE ID = " & typConsignment.InvoiceID
                        bReturn = typConnection.dbcConnector.ExecTransaction(strSQL)
                    End If
                End With
            End If

            'updating TMS_ConsignmentContainer table
            If bReturn Then
                If typConsignment._ContainerID <> 0 Then
                    ' The container link is written only when a container is set and the status
                    ' equals the CONSIGN_OPER_STATUS lookup that the SMS step below stores as
                    ' lConsignConfirmedStatusID.
                    If typConsignment.PhysicalStatusID = clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", 2,
                                                                           ManageParameters.ReturnTypes.NumField1, False) Then
                        bReturn = clsTMS_Container.UpdateConsignmentToContainer(typConsignment._ContainerID, typConsignment.ID, typConnection)
                    End If
                End If
            End If

            'updating TMS_ConsignmentContainer_Pallet table
            If bReturn Then
                ' Pallets are saved only when the caller has marked them for saving.
                If typConsignment._SaveConsignmentPallet Then
                    bReturn = clsTMS_ConsignmentPallet.SaveConsignmentPallet(typConsignment, typConnection)
                End If
            End If

            ' Joins the open transaction. Its result is not assigned to bReturn, so a failed print
            ' request does not stop the save.
            If bReturn Then CreatePrintRequestForEDIConsignment(typConsignment.ID, typConnection, True)

            ' 3.69.76 - no need to set some fields from parent if the consignment is delivered or POD or No POD
            If (Not typConsignment._PhysicalStatusValue = eConsignOperStatus.Delivered) _
                And Not (typConsignment._PhysicalStatusValue = eConsignOperStatus.POD) _
                And Not typConsignment._PhysicalStatusValue = eConsignOperStatus.NoPOD Then
                ' Runs only while earlier steps succeeded and the status is outside the three
                ' excluded ones.
                If bReturn Then
                    bReturn = clsConsolidatedConsignmentFunction.ReconcileChildChangesInParent(typConsignment, True, typConnection)
                End If
            End If

            'updating Customer Order record
            If typConsignment.CustomerOrderID > 0 Then
                ' The customer and stock order updates run whenever an order ID is positive, even
                ' after an earlier failure. Their results are not checked.
                clsCustomerOrder.UpdateSharedConsignmentFields(typConsignment.CustomerOrderID, typConsignment.Instructions, typConsignment.ChargeTypeID, typConsignment.DeliveryDate, typConnection)
            End If

            'updating Stock Order record
            If typConsignment.StockOrderID > 0 Then
                ' The stock order receives the pickup date, while the customer order above
                ' receives the delivery date.
                clsStockOrder.UpdateSharedConsignmentFields(typConsignment.StockOrderID, typConsignment.Instructions, typConsignment.ChargeTypeID, typConnection, typConsignment.PickupDate)
            End If

            'updating TMS_ManifestConsign records
            If bReturn Then
                ' Manifest work happens after the lines and planning-related saves, inside the
                ' same transaction, so a failure here rolls back the whole consignment save.
                bReturn = SaveConsignManifestDetails(typConsignment, typConnection)
            End If

            'updating TMS_ConsignmentContainer table
            If bReturn Then bReturn = clsConsignmentContainer.SaveContainers(typConsignment, typConnection)

            ' With its own transaction, success commits, and a failed step or a failed commit
            ' rolls back everything done since the transaction began.
            If Not bInTransaction Then
                If bReturn Then
                    bReturn = typConnection.dbcConnector.CommitTransaction()
                End If
                If Not bReturn Then
                    typConnection.dbcConnector.RollbackTransaction()
                    If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                        ' Check if a deadlock occured
                        If clsCommonFunctions.IsDeadlock(typConnection.dbcConnector.GetErrorException(), typConnection) Then
                            ' Check we should retry this deadlock
                            If clsCommonFunctions.ShouldRetryDeadlock(typConnection.dbcConnector, iRetryNumber, typConnection) Then
                                ' Retries the entire save from the start in a fresh transaction
                                ' with the counter raised by one, and returns that attempt's
                                ' result straight away. ShouldRetryDeadlock decides whether
                                ' another attempt is allowed. When it refuses, the deadlock is not
                                ' reported here and the method carries on with bReturn False.
                                Return UpdateConsignment(typConsignment, typConnection, bInTransaction, iRetryNumber + 1)
                            End If
                        Else
                            ' Not a deadlock error
                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                            ' The stored error is cleared after reporting so a later call does not
                            ' see it again.
                            typConnection.dbcConnector.ClearErrorException()
                        End If
                    End If
                End If
            End If

            ' Reads the freight type's FlagField1 as the external-consignment flag. An external
            ' consignment is treated as if full item tracking were on.
            Dim bExternalConsign As Boolean = clsParamVar.GetFlag(typConnection, "FREIGHT_TYPE", ManageParameters.ReturnTypes.ID, typConsignment.FreightTypeID,
                                                                  ManageParameters.ReturnTypes.FlagField1, False)

            ' Splitting runs only after a successful save, and only with full item tracking
            ' switched on by default or an external consignment. When this method owns the
            ' transaction, the split runs after the commit.
            If bReturn AndAlso (Val(_typManifestDefaults(typConnection).GetValue("FULL_ITEM_TRACKING", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ManageParameters.ReturnTypes.ID) Or bExternalConsign) Then
                Select Case clsConsignmentStatusVar.GetEnumValue(typConsignment.PhysicalStatusID, typConnection)
                    ' The range Pending To Confirmed covers every enum value numerically between
                    ' the two, so which statuses skip the split depends on the enum's ordering.
                    Case eConsignOperStatus.Exception, eConsignOperStatus.Pending To eConsignOperStatus.Confirmed
                        ' do nothing
                    Case Else
                        ' Consolidated children are never split here.
                        If typConsignment.IsConsolidatedChild = YesNoType.No Then clsConsignmentPlanning.SplitConsignment(typConsignment.ID, bInTransaction, typConnection, False, typConsignment)
                End Select
            End If

            ' Remove or raise consignment pending SMS if required
            If bReturn Then
                ' Looks up the pending and confirmed status IDs by parameter number, so the SMS
                ' rules compare IDs rather than enum values.
                Dim lConsignPendingStatusID As Int64 = clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", 0, ManageParameters.ReturnTypes.NumField1, False)
                Dim lConsignConfirmedStatusID As Int64 = clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", 2, ManageParameters.ReturnTypes.NumField1, False)
                ' Automatic pickup removes the pending pickup SMS log while the consignment is
                ' pending or confirmed.
                If (typConsignment.AutoPickup = 1 AndAlso (typConsignment.PhysicalStatusID = lConsignPendingStatusID Or typConsignment.PhysicalStatusID = lConsignConfirmedStatusID)) Then
                    clsSendSMS.RemoveConsignmentCreatedSMSLog(typConnection, typConsignment.ID, clsSendSMS.e_SMSOption.PickupSMS, bInTransaction)
                End If

                If (typConsignment.AutoDelivery = 1 AndAlso (typConsignment.PhysicalStatusID = lConsignPendingStatusID Or typConsignment.PhysicalStatusID = lConsignConfirmedStatusID)) Then
                    clsSendSMS.RemoveConsignmentCreatedSMSLog(typConnection, typConsignment.ID, clsSendSMS.e_SMSOption.DeliverySMS, bInTransaction)
                End If

                ' Manual pickup creates a pickup SMS log at either pending or confirmed. Manual
                ' delivery below creates one only at confirmed, while automatic delivery removes
                ' it at either status.
                If (typConsignment.AutoPickup = 0 AndAlso (typConsignment.PhysicalStatusID = lConsignPendingStatusID Or typConsignment.PhysicalStatusID = lConsignConfirmedStatusID)) Then
                    clsSendSMS.CreateConsignmentCreatedSMSLog(typConnection, typConsignment.ID, clsSendSMS.e_SMSOption.PickupSMS, bInTransaction)
                End If

                If (typConsignment.AutoDelivery = 0 AndAlso typConsignment.PhysicalStatusID = lConsignConfirmedStatusID) Then
                    clsSendSMS.CreateConsignmentCreatedSMSLog(typConnection, typConsignment.ID, clsSendSMS.e_SMSOption.DeliverySMS, bInTransaction)
                End If
            End If

            ' Always marks GPS data as changed, whether the save succeeded or not.
            clsGPSConsignment.SetGPSChanged(typConsignment.ID, typConnection)
            Return bReturn

        Catch ex As Exception
            ' Rolls back only when this call owns the transaction. A nested caller gets False and
            ' must roll back itself.
            If Not bInTransaction Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a multi-line, translated charge breakdown for display. It returns an empty string for
    ''' a missing consignment, missing lines, or when no line contributes any charge.
    ''' </summary>
    Public Shared Function GetConsignmentCharges(typConsignment As cls_TMS_Consignment, typConnection As clsConnectionVars) As String
        GetConsignmentCharges = ""

        Try
            If IsNothing(typConsignment) Then Exit Try

            Dim bChargesExist As Boolean = False
            Dim strFixedCharges As String = ""
            Dim decRate As Decimal = 0
            Dim decFixAmt As Decimal = 0
            Dim decMinChargeAmt As Decimal = 0
            Dim decChargeQty As Decimal = 0
            Dim bHasCommChargeRate As Boolean = False
            Dim strCommCharges As String = ""
            Dim strCommChargesLine As String = ""
            Dim strSubTotalCharge As String = ""
            Dim strSubTotalCharge_Override As String = ""

            With typConsignment
                decChargeQty = 0
                ' A missing line array ends the method with the empty result.
                If IsNothing(typConsignment.ConsignmentLines) Then Exit Try
                If .ConsignmentLines.Length > 0 Then
                    For lCLIndex As Integer = 0 To .ConsignmentLines.Length - 1
                        With .ConsignmentLines(lCLIndex)
                            If .CommodityID > 0 Then
                                bHasCommChargeRate = True
                                ' A commodity line with a fixed amount and no rate is shown as a
                                ' fixed charge. Otherwise it is shown as quantity times rate, or
                                ' omitted when its quantity is zero.
                                If .ChargeFixedAmt <> 0 And .ChargeRate = 0 Then
                                    strCommChargesLine = typConnection.chlHandler.GetMLMessage("cls_Consignment_10",
                                    {"[" & ._CommodityCode & "]",
                                     typConnection.mlpProcessor.FormatNumber(.ChargeFixedAmt, "CURRENCY")})
                                Else
                                    If .ChargeQuantity = 0 Then
                                        strCommChargesLine = ""
                                    Else
                                        strCommChargesLine = typConnection.chlHandler.GetMLMessage("cls_Consignment_2",
                                        {"[" & ._CommodityCode & "] - " & ._CommodityDescription,
                                        typConnection.mlpProcessor.FormatNumber(.ChargeQuantity, "DECIMAL"),
                                        typConnection.mlpProcessor.FormatNumber(.ChargeRate, "DECIMALTWO"),
                                        typConnection.mlpProcessor.FormatNumber(.ChargeQuantity * .ChargeRate, "CURRENCY")})
                                    End If
                                End If
                                ' Each commodity line is put on its own new line only when it has
                                ' text, so skipped lines leave no blank rows.
                                strCommCharges &= IIf(strCommChargesLine = "", "", vbNewLine & strCommChargesLine)

                                ' The commodity's minimum charge is always listed when it is
                                ' non-zero, even if the line text above was omitted.
                                If Not .MinChargeAmt = 0 Then
                                    strCommCharges &= vbNewLine &
                                    typConnection.chlHandler.GetMLMessage("cls_Consignment_9",
                                    {"[" & ._CommodityCode & "] - " & ._CommodityDescription,
                                     typConnection.mlpProcessor.FormatNumber(.MinChargeAmt, "CURRENCY")})
                                End If

                            Else
                                ' Non-commodity lines are merged into one summary. Quantities add
                                ' up, while rate, fixed amount and minimum come from the last such
                                ' line. For example, quantities 3 and 2 with a last rate of 1.5
                                ' and a fixed amount of 10 give 5 × 1.5 + 10 = 17.50.
                                bChargesExist = True
                                decRate = .ChargeRate
                                decFixAmt = .ChargeFixedAmt
                                decMinChargeAmt = .MinChargeAmt
                                decChargeQty += .ChargeQuantity
                            End If

                        End With '.ConsignmentLines(lCLIndex)
                    Next 'lCLIndex

                    ' A zero ChargeWeight hides the general charge summary even when non-commodity
                    ' lines exist.
                    If bChargesExist Then bChargesExist = Not (typConsignment.ChargeWeight = 0)
                    If bChargesExist Then
                        ' When cubic weight equals charge weight, the cubic-based wording
                        ' (messages 6 and 7) is used. Otherwise messages 1 and 8 are used. The
                        ' figures are the same in both.
                        If typConsignment.CubicWeight = typConsignment.ChargeWeight Then
                            strFixedCharges = typConnection.chlHandler.GetMLMessage("cls_Consignment_6",
                            {typConnection.mlpProcessor.FormatNumber(decChargeQty, "DECIMAL"),
                             typConnection.mlpProcessor.FormatNumber(decRate, "DECIMAL"),
                             typConnection.mlpProcessor.FormatNumber(decFixAmt, "CURRENCY"),
                             typConnection.mlpProcessor.FormatNumber((decChargeQty * decRate) + decFixAmt, "CURRENCY")})
                            If decMinChargeAmt <> 0 Then
                                strFixedCharges &= vbNewLine &
                                typConnection.chlHandler.GetMLMessage("cls_Consignment_7",
                                {typConnection.mlpProcessor.FormatNumber(decMinChargeAmt, "CURRENCY")})
                            End If
                        Else
                            strFixedCharges = typConnection.chlHandler.GetMLMessage("cls_Consignment_1",
                            {typConnection.mlpProcessor.FormatNumber(decChargeQty, "DECIMAL"),
                             typConnection.mlpProcessor.FormatNumber(decRate, "DECIMAL"),
                             typConnection.mlpProcessor.FormatNumber(decFixAmt, "CURRENCY"),
                             typConnection.mlpProcessor.FormatNumber((decChargeQty * decRate) + decFixAmt, "CURRENCY")})
                            If decMinChargeAmt <> 0 Then
                                strFixedCharges &= vbNewLine &
                                typConnection.chlHandler.GetMLMessage("cls_Consignment_8",
                                {typConnection.mlpProcessor.FormatNumber(decMinChargeAmt, "CURRENCY")})
                            End If
                        End If
                    End If
                End If

                ' The original subtotal is shown whenever any charge text exists. The overridden
                ' subtotal is added only when the override flag is Yes.
                If bHasCommChargeRate Or bChargesExist Then
                    strSubTotalCharge = vbNewLine & typConnection.chlHandler.GetMLMessage("cls_Consignment_3",
                    {typConnection.mlpProcessor.FormatNumber(.OrgSubTotal, "CURRENCY")})

                    If .OverrideSubTotal = YesNoType.Yes Then
                        strSubTotalCharge_Override = vbNewLine & typConnection.chlHandler.GetMLMessage("cls_Consignment_4",
                        {typConnection.mlpProcessor.FormatNumber(.SubTotal, "CURRENCY")})
                    End If

                    ' Message 5 combines the four parts in a fixed order: general charges,
                    ' commodity charges, subtotal, then override.
                    GetConsignmentCharges = typConnection.chlHandler.GetMLMessage("cls_Consignment_5",
                    {strFixedCharges, strCommCharges, strSubTotalCharge, strSubTotalCharge_Override})
                End If
            End With 'typConsignment

            ' vbNewLine is a two-character CR LF, and Mid is 1-based, so Mid(..., 3) drops exactly
            ' one leading line break.
            If GetConsignmentCharges.StartsWith(vbNewLine) Then
                GetConsignmentCharges = Mid(GetConsignmentCharges, 3)
            End If

        Catch ex As Exception
            ' On an exception the text built so far is not returned, because the result is
            ' assigned only at the end.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
