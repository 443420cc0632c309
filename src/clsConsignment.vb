' Loads, checks and creates transport consignments against the database through the connection
' bundle passed to every method, which carries the connector and the error handler. Reads go
' through GetConsignment, which builds the header from a WHERE clause and then, unless only the
' header is wanted, fills in addresses, areas, charges, depots and costs. InsertConsignment saves
' the addresses, header, lines, charges and costs, then assigns the consignment number, links
' containers, pallets and manifests and queues SMS logs, in one transaction unless the caller
' already holds one. After committing it may split the consignment and reconcile barcodes that
' were scanned before the consignment existed. Database failures are reported through the handler
' and yield a default result instead of an exception.
Imports DBStructure.clsConsignmentLine
Imports DBStructure.clsConsignmentNumber
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Text
Imports CentralHandlerLibrary


Partial Public Class clsConsignment
    Implements AdvancedTextBox.iGetDetails


    ''' <summary>
    ''' Shared across all instances and callers for the life of the process; starts at -1.
    ''' </summary>
    Private Shared _iDefaultDeliveryDays As Integer = -1
    Private Shared _iDefaultNumWorkingDays As Integer = -1
    ''' <summary>
    ''' Cached client-preference sets, filled on first access by the two properties below and never
    ''' reloaded.
    ''' </summary>
    Private Shared _typClientPref_Consignment As clsDefaultValueVar
    Private Shared _typClientPref_Manifest As clsDefaultValueVar
    Private Shared _typChargeZone As cls_ChargeZone

    ''' <summary>
    ''' Returns the shared CONSIGNMENT defaults; the connection is used only on the first call that
    ''' finds the cache empty, and every later call returns that same instance whatever connection
    ''' it passes.
    ''' </summary>
    Public Shared ReadOnly Property _typConsignmentDefaults(ByVal typConnection As clsConnectionVars) As clsDefaultValueVar
        Get
            If _typClientPref_Consignment Is Nothing Then
                ' Load the defaults on first use only
                _typClientPref_Consignment = New clsDefaultValueVar(typConnection, "CONSIGNMENT")
            End If
            Return _typClientPref_Consignment
        End Get
    End Property


    ''' <summary>
    ''' Same lazy cache as the consignment defaults but for the MANIFEST set; InsertConsignment
    ''' reads FULL_ITEM_TRACKING from it.
    ''' </summary>
    Public Shared ReadOnly Property _typManifestDefaults(ByVal typConnection As clsConnectionVars) As clsDefaultValueVar
        Get
            If _typClientPref_Manifest Is Nothing Then
                ' Load the defaults on first use only
                _typClientPref_Manifest = New clsDefaultValueVar(typConnection, "MANIFEST")
            End If
            Return _typClientPref_Manifest
        End Get
    End Property


    ''' <summary>
    ''' Get Consignment Details After pickup and before delivery
    ''' </summary>
    ''' <param name="lConsignmentID">Consignment ID</param>
    ''' <returns>Consignment Object</returns>
    Public Shared Function GetConsignment(ByVal lConsignmentID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bHeaderOnly As Boolean = False) As cls_TMS_Consignment

        ' Returned unchanged as an empty consignment if the lookup throws, so callers get an
        ' object with default fields and never Nothing.
        Dim typConsignment As New cls_TMS_Consignment

        Try
            ' Turns the numeric ID into a WHERE clause and delegates to the string overload, which
            ' does all loading and enrichment.
            typConsignment = GetConsignment(" WHERE [ID] = " & lConsignmentID, typConnection, bHeaderOnly)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typConsignment

    End Function

    ''' <summary>
    ''' Get the SubcontractorConsignmentLabelPrintFormID from database where consignment ID
    ''' </summary>
    ''' <param name="lConsignmentID">The consignment ID</param>
    ''' <returns>
    ''' Long return value is DBSWZ_Form.ID
    ''' ByRef parameter lBarcodeFormat is the ID for the Enum type
    ''' </returns>
    ''' <remarks> </remarks>
    Public Shared Function GetConsignmentSubcontractorConsignmentLabelPrintFormID(ByVal lConsignmentID As Long, ByVal typConnection As clsConnectionVars, ByRef lBarcodeFormat As Long, Optional ByRef sLabelPrinterName As String = "", _
        Optional ByRef bDoNotPrintLabels As Boolean = False) As Long

        ' Stays 0 when no row matches, which tells the caller that no label form is configured for
        ' the consignment's subcontractor.
        Dim lSubconsignmentLabelPrintFormID As Long = 0
        Dim sb_Details As StringBuilder
        Dim dsList As DataSet
        Dim drList As DataRow
        Dim dbConWH As DBConnector.iDatabaseInterface

        Try

            sb_Details = New StringBuilder

            ' Follows consignment to subcontractor to its label-format PARAM row; that row's
            ' NumField4 points to the barcode-format PARAM row, and NumField2 and NumField3 must
            ' both match the DWZ_Form row's ReportItemID and ID.
            sb_Details.AppendLine("SELECT DWZ_Form.ID, P_BarcodeFormat.NumField1 AS BarcodeFormatEnum, Subcon.LabelPrinterName, Subcon.DoNotAutoPrintLabels")
            sb_Details.AppendLine(" FROM TMS_Consignment AS Consignment" & vbCrLf)
            sb_Details.AppendLine("JOIN TMS_Subcontractor Subcon ON Consignment.SubcontractorID = Subcon.ID " & vbCrLf)
            sb_Details.AppendLine("JOIN PARAM P_Format ON Subcon.ConsignmentLabelFormatID = P_Format.ID " & vbCrLf)
            sb_Details.AppendLine("JOIN PARAM P_BarcodeFormat ON P_BarcodeFormat.ID = P_Format.NumField4 " & vbCrLf)
            sb_Details.AppendLine("join DWZ_Form ON DWZ_Form.ReportItemID = P_Format.NumField2 and P_Format.NumField3 = DWZ_Form.ID " & vbCrLf)
            ' Only the first matching row is read below, so any extra rows produced by the joins
            ' are ignored.
            sb_Details.AppendFormat("WHERE Consignment.[ID] = {0}", lConsignmentID)

            dbConWH = typConnection.dbcConnector
            dsList = dbConWH.GetDataSet(sb_Details.ToString)

            ' The ByRef outputs are written only in the False (data found) branch; on error or no
            ' row they keep whatever values the caller passed in.
            Select Case dbConWH.DatasetIsEmpty(dsList)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, dbConWH.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    drList = dsList.Tables(0).Rows(0)

                    ' The column text is converted implicitly to Long; BarcodeFormatEnum is the
                    ' barcode-format PARAM's NumField1.
                    lSubconsignmentLabelPrintFormID = drList.Item("ID").ToString
                    lBarcodeFormat = drList.Item("BarcodeFormatEnum").ToString
                    sLabelPrinterName = drList.Item("LabelPrinterName").ToString
                    ' Sets the flag only to True; when the subcontractor is set to No the caller's
                    ' initial value is kept, so callers should pass False.
                    If drList.Item("DoNotAutoPrintLabels") = DBConnector.YesNoType.Yes Then
                        bDoNotPrintLabels = True
                    End If

                    drList = Nothing
            End Select

            dbConWH = Nothing

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lSubconsignmentLabelPrintFormID
    End Function

    ''' <summary>
    ''' Get all Details from database for consignment and pass back an object of type cls_TMS_Consignment
    ''' </summary>
    ''' <param name="sSearchClause">The WHERE criteria to be passed to the SQL Statement obtained from GetSQL_TMS_Consignment</param>
    ''' <returns>The Consignment object filled with data from the database</returns>
    Public Shared Function GetConsignment(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars, Optional ByVal bHeaderOnly As Boolean = False) As cls_TMS_Consignment

        ' Default object returned when the query errors, finds nothing, or an exception is caught.
        Dim typConsignment As New cls_TMS_Consignment

        Try
            Dim sSQL As String = ""
            Dim dsConsignment As DataSet

            ' The search clause is appended to the generated SELECT as given, so it must start
            ' with WHERE, as the ID overload builds it.
            sSQL = GetSQL_TMS_Consignment(sSearchClause, typConnection)
            dsConsignment = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsConsignment)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    ' Only row 0 is turned into the consignment, so a clause matching several rows
                    ' loads just the first.
                    typConsignment = Populate_TMS_Consignment(dsConsignment, typConnection, 0)

                    ' Header-only loads skip every lookup below;
                    ' CanConfirmConsignmentLookingAtContainers uses this when it needs only the
                    ' consignment number.
                    If Not bHeaderOnly Then

                        ' Addresses are loaded first because the subcontractor zone lookup below
                        ' uses the receiver address ID.
                        clsAddress.GetAddress(typConnection, typConsignment.SenderAddressID, typConsignment.SenderAddress)
                        clsAddress.GetAddress(typConnection, typConsignment.ReceiverAddressID, typConsignment.ReceiverAddress)

                        Call PopulateSenderArea(typConsignment, typConnection)
                        Call PopulateReceiverArea(typConsignment, typConnection)
                        Call PopulateDebtor(typConsignment, typConnection)

                        Call SetTransportMode(typConsignment, typConsignment.TransportModeID, typConnection)
                        ' Zone depends on both the subcontractor and the receiver address already
                        ' on the header.
                        Call PopulateSubcontractorZone(typConsignment, typConsignment.SubcontractorID, typConsignment.ReceiverAddressID, typConnection)
                        Call PopulateSubcontractorCalcMethod(typConsignment, typConsignment.SubcontractorID, typConnection)
                        Call PopulateChargeType(typConsignment, typConnection)

                        ' Runs after sender and receiver areas are populated, since area depots
                        ' are derived from them.
                        Call PopulateAreaDepots(typConsignment, typConnection, True)

                        typConsignment.ConsignmentCosts = clsConsignmentCost.GetTMS_ConsignmentCost(typConsignment.ID, False, typConnection)

                        ' Manifest details are only loaded for consignments flagged for direct
                        ' delivery.
                        If typConsignment.DirectDeliveryFlag = DBConnector.YesNoType.Yes Then PopulateDirectManifestDetails(typConsignment, typConnection)
                    End If
            End Select

            dsConsignment = Nothing
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typConsignment

    End Function

    ''' <summary>
    ''' Returns False, after warning the user, when the container is already attached to a different
    ''' consignment; the optional number is used only in that message.
    ''' </summary>
    Public Shared Function CanConfirmConsignmentLookingAtContainers(ByVal lContainerID As Long, ByVal lConsignmentID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal lConsignmentNo As String = "") As Boolean
        Dim bCanConfirm As Boolean = True
        Dim lConsignmentIDFromContainer As Long

        Try

            Dim typContainer As cls_TMS_Container = clsTMS_Container.GetTMS_Container(lContainerID, typConnection)
            lConsignmentIDFromContainer = typContainer.ConsignmentID

            ' For a Long, comparing with Nothing means comparing with 0, so a container with no
            ' consignment attached always passes.
            If lConsignmentIDFromContainer <> Nothing Then
                If lConsignmentID <> lConsignmentIDFromContainer Then
                    ' The message shows the caller's consignment number, the number of the
                    ' consignment holding the container (fetched header-only) and the container
                    ' number.
                    typConnection.chlHandler.MLMsg_Handler("frmTMS_Manifest_74", MsgBoxStyle.Exclamation, New String() {lConsignmentNo, GetConsignment(lConsignmentIDFromContainer, typConnection, True).Consignment_Number, typContainer.ContainerNo})
                    bCanConfirm = False
                End If
            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Starts True, so if the container lookup throws, the error is reported and True is still
        ' returned.
        Return bCanConfirm
    End Function
    ''' <summary>
    ''' Indicates if a consignment has line items which have been removed and/or split from other line items.
    ''' </summary>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Shared Function IsConsignmentSplit(ByVal lConsignmentID As Long, ByVal typConnection As clsConnectionVars) As Boolean

        ' Returns True as soon as one item line exists under any line of the consignment; TOP 1
        ' stops at the first match.
        Try
            Dim sSQL As String = ""
            Dim dsConsignment As DataSet

            sSQL = "SELECT TOP 1 TMS_CNItemLine.ID FROM TMS_ConsignmentLine INNER JOIN TMS_CNItemLine ON TMS_CNItemLine.ConsignmentLineID = TMS_ConsignmentLine.ID "
            sSQL = sSQL & " WHERE TMS_ConsignmentLine.ConsignmentID = " & lConsignmentID

            dsConsignment = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsConsignment)

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' A query error is reported and treated as not split.
                    Return False

                Case DBConnector.TrueFalseErrorType.False
                    Return True

                Case DBConnector.TrueFalseErrorType.True
                    Return False

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Get the Charge zone ID for TMS Consignment based on Consignment ID
    ''' </summary>
    ''' <param name="lConsignmentID">Consignment ID</param>
    ''' <returns>Charge zone ID (Long)</returns>
    Public Shared Function GetChargeZoneID(ByVal lConsignmentID As Long, ByVal typConnection As clsConnectionVars) As Long

        Dim lChargeZoneID As Long = 0

        Try
            Dim sSQL As String = ""
            Dim dsMode As DataSet

            sSQL = "SELECT [ChargeZoneID] FROM [TMS_Consignment] WHERE [ID] = " & lConsignmentID
            dsMode = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsMode)

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    ' Val of the column text turns a NULL (empty string) into 0, and rounding
                    ' before CLng handles a decimal value; for example NULL gives 0 and 12 gives
                    ' 12.
                    lChargeZoneID = CLng(System.Math.Round(Val(dsMode.Tables(0).Rows(0).Item("ChargeZoneID").ToString)))
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lChargeZoneID
    End Function

    ''' <summary>
    ''' Returns the lookup number from the database (TMS_Consignment.Consignment_Number) based on the ID
    ''' </summary>
    ''' <param name="lConsignmentID">The ID in the TMS_Consignment table</param>
    ''' <returns>The Consignment Number from the TMS_Consignment table matching the ID</returns>
    ''' <remarks></remarks>
    Private Shared Function GetConsignmentNo(ByVal lConsignmentID As Long, ByVal typConnection As clsConnectionVars) As String

        ' Stays empty when the ID is not found or the query fails.
        Dim sConsignmentNumber As String = ""

        Try
            Dim sSQL As String = ""
            Dim dsConsignment As DataSet
            Dim dbConProfiles As DBConnector.iDatabaseInterface

            ' Used after the insert to read back the number the database assigned.
            sSQL = "SELECT [Consignment_Number] FROM TMS_Consignment WHERE [ID] = " & lConsignmentID
            dbConProfiles = typConnection.dbcConnector
            dsConsignment = dbConProfiles.GetDataSet(sSQL)

            Select Case dbConProfiles.DatasetIsEmpty(dsConsignment)

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, dbConProfiles.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    sConsignmentNumber = dsConsignment.Tables(0).Rows(0).Item("Consignment_Number").ToString
            End Select

            dbConProfiles = Nothing

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sConsignmentNumber
    End Function

    ''' <summary>
    ''' Save Consignment
    ''' </summary>
    ''' <param name="typConsignment">TMS Consignment Object</param>
    ''' <returns>Result = Pass/Fail (Boolean)</returns>
    ''' <remarks></remarks>
    Public Shared Function InsertConsignment(ByVal typConsignment As cls_TMS_Consignment, ByVal typConnection As clsConnectionVars, _
        Optional ByVal bUseTransaction As Boolean = False, Optional ByVal bBookingSystem As Boolean = False, _
        Optional ByVal bConsolidatedParent As Boolean = False, Optional ByVal sOverridePrefix As String = "", _
        Optional ByVal iRetryNumber As Integer = 0) As Boolean

        ' Starts False and becomes True only after the sender address saves; each later step runs
        ' only while it is still True.
        Dim bResult As Boolean

        Try
            Dim sSQL As String = ""
            ' Each preference is on when its stored default ID equals the ID of the Yes parameter.
            Dim bUseCommonNumber As Boolean = clsClientPreferences.GetClientPrefDefaultID("CONS_USE_COMMON_NUMBER", typConnection) = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ManageParameters.ReturnTypes.ID)
            Dim bUseSubcontractorNumber As Boolean = clsClientPreferences.GetClientPrefDefaultID("CONS_USE_SUBCONTRACTOR_NUMBER", typConnection) = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ManageParameters.ReturnTypes.ID)

            Dim bUsePreDelivConsign As Boolean = clsClientPreferences.GetClientPrefDefaultID("USE_CONSIGN_PRE_DELIV", typConnection) = clsYesNoVar.Yes(typConnection)

            With typConsignment
                ' Caches the status's NumField1 value on the object before saving so the insert
                ' SQL and later checks can use it.
                typConsignment._PhysicalStatusValue = clsParamVar.GetEnum(typConnection, "CONSIGN_OPER_STATUS", _
                     typConsignment.PhysicalStatusID, ManageParameters.ReturnTypes.NumField1, False)

                If bUsePreDelivConsign Then
                    Call SetConsignmentPreDeliveryFlag(typConsignment, typConnection)
                End If

                ' When bUseTransaction is True the caller is expected to hold an open transaction,
                ' and this method neither begins, commits nor rolls it back.
                If bUseTransaction = False Then typConnection.dbcConnector.BeginTransaction()
                .SenderAddressID = clsAddress.SaveAddress(typConsignment.SenderAddress, typConnection)
                ' SaveAddress signals failure with -1, so any ID of 0 or more counts as success.
                If .SenderAddressID > -1 Then bResult = True

                If bResult Then
                    .ReceiverAddressID = clsAddress.SaveAddress(.ReceiverAddress, typConnection)
                    bResult = .ReceiverAddressID > -1
                End If

                If bResult Then
                    ' The header insert uses the address IDs just saved, which is why both
                    ' addresses come first.
                    sSQL = sSQL & GetSQL_Insert_TMS_Consignment(typConsignment, typConnection, "")

                    ' Finally run the SQL Statement
                    bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                End If

                If bResult Then
                    ' Read straight after the header insert, before the line, charge and cost
                    ' statements insert other rows into the same scope.
                    .ID = typConnection.dbcConnector.ScopeIdentity
                    ' A positive register ID means the number came from the consignment number
                    ' register and must be marked Used against this consignment.
                    If ._CNRegisterID > 0 Then
                        ' Mark as 'Used'
                        bResult = clsConsignmentNumber.UpdateConsignmentNumberStatus(._CNRegisterID, eConsignmentNumberStatus.Used, .ID, typConnection, True)
                    End If
                End If

                ' Lines, extra charges and costs all need the new consignment ID set above.
                If bResult Then bResult = clsConsignmentLine.SaveConsignmentLines(typConsignment, typConnection)

                If bResult Then
                    bResult = clsConsignmentExtraCharge.SaveConsignmentExtraChargeLines(typConsignment, typConnection)
                End If

                If bResult Then
                    ' The cost SQL refers to @ConsignmentID, so the variable is declared and set
                    ' in the same batch.
                    sSQL = "DECLARE @ConsignmentID AS  Bigint " & vbNewLine
                    sSQL &= " SET @ConsignmentID = " & typConsignment.ID & vbNewLine
                    sSQL &= clsConsignmentCost.GetSQL_Save_TMS_ConsignmentCost(typConsignment, False, typConnection)
                    bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                End If

                ' The number is assigned last so every earlier insert has succeeded before a
                ' number is generated.
                If bResult Then

                    ' Lets update the consignment with the consignment number - Must be after all other updates
                    sSQL = "DECLARE @ConsignmentNo AS Varchar(50) " & vbNewLine

                    ' A supplied number is kept only when it is non-empty and either came from the
                    ' register or the object says to use it; otherwise the branches below choose,
                    ' in order, booking, consolidated parent, common number, subcontractor
                    ' sequence, then the default CONSIGNMENT sequence with the optional prefix
                    ' override.
                    If .Consignment_Number <> "" And (._CNRegisterID > 0 Or ._UseSuppliedConsignmentNo) Then
                        sSQL = sSQL & " SET @ConsignmentNo = " & typConnection.dbcConnector.Str2SQL(.Consignment_Number) & vbNewLine
                    Else
                        If bBookingSystem Then
                            sSQL = sSQL & " SET @ConsignmentNo = " & "(" & clsCommonFunctions.GenerateNumber(typConnection, "CONSIGNMENT_BOOKING", "", "", True, "", 0, False) & ")" & vbNewLine
                        ElseIf bConsolidatedParent Then
                            sSQL = sSQL & " SET @ConsignmentNo = " & "(" & clsCommonFunctions.GenerateNumber(typConnection, "CONSOLIDATED_CONSIGNMENT", "", "", True, "", 0, False) & ")" & vbNewLine
                        ElseIf bUseCommonNumber AndAlso Not bUseSubcontractorNumber Then
                            sSQL = sSQL & " SET @ConsignmentNo = " & "(" & typConnection.dbcConnector.Str2SQL(clsCommonNumber.GenerateCommonNumber(typConnection)) & ")" & vbNewLine
                        ElseIf bUseSubcontractorNumber Then
                            Dim typSubcon As cls_TMS_Subcontractor
                            typSubcon = clsSubcontractor.GetSubcontractor(typConsignment.SubcontractorID, typConnection)
                            ' The subcontractor's start value, length, prefix and suffix define
                            ' the number, produced as SQL against existing
                            ' TMS_Consignment.Consignment_Number values.
                            sSQL = sSQL & " SET @ConsignmentNo = " & "(" & clsCommonFunctions.GetSQL_GenerateNumber(typSubcon.ConnoteNumberStartAt, "TMS_Consignment", "Consignment_Number", typConnection, typSubcon.ConnoteNumberLength, typSubcon.ConnotePrefix, typSubcon.ConnoteSuffix, "", False) & ")" & vbNewLine
                        Else
                            sSQL = sSQL & " SET @ConsignmentNo = " & "(" & clsCommonFunctions.GenerateNumber(typConnection, "CONSIGNMENT", sOverridePrefix, "", True, "", 0, False) & ")" & vbNewLine
                        End If
                    End If

                    sSQL = sSQL & " UPDATE TMS_Consignment "
                    sSQL = sSQL & "   SET Consignment_Number = @ConsignmentNo "

                    ' A blank reference is filled with the new number only when the object asks
                    ' for a default reference.
                    If ._DefaultReference And .Consignment_Reference.Trim = "" Then
                        sSQL = sSQL & "   , Consignment_Reference = @ConsignmentNo "
                    End If

                    sSQL = sSQL & " WHERE ID = " & typConsignment.ID & vbNewLine

                    bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                    If bResult Then
                        ' Reads the stored number back because several branches compute it inside
                        ' SQL, so the object would not otherwise know it.
                        .Consignment_Number = GetConsignmentNo(.ID, typConnection)
                        If ._DefaultReference And .Consignment_Reference.Trim = "" Then .Consignment_Reference = .Consignment_Number
                    End If
                End If

                ' The container is linked only when one is set and the consignment is in the
                ' status whose NumField1 is 2, the same value later named the on-vehicle status.
                If bResult And ._ContainerID <> Nothing Then
                    If (.PhysicalStatusID = clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", 2, ManageParameters.ReturnTypes.NumField1, False)) Then
                        ' Update the Container Record
                        bResult = clsTMS_Container.UpdateConsignmentToContainer(._ContainerID, .ID, typConnection)
                    End If
                End If

                If bResult Then
                    If typConsignment._SaveConsignmentPallet Then
                        bResult = clsTMS_ConsignmentPallet.SaveConsignmentPallet(typConsignment, typConnection)
                    End If
                End If

                ' The print request's outcome is not checked, so it never stops the save.
                If bResult Then CreatePrintRequestForEDIConsignment(.ID, typConnection, True)

                If bResult Then
                    bResult = SaveConsignManifestDetails(typConsignment, typConnection)
                End If

                If bResult Then bResult = clsConsignmentContainer.SaveContainers(typConsignment, typConnection)

                If bResult Then

                    Dim lPickupManifestStatusID As Long = clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", _
                        0, ManageParameters.ReturnTypes.NumField1, False)

                    Dim lOnVehicleStatusID As Long = clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", _
                        2, ManageParameters.ReturnTypes.NumField1, False)

                    ' With automatic pickup off, a creation SMS log of type 0 is queued for
                    ' consignments in the NumField1 0 or 2 status.
                    If (.AutoPickup = 0) AndAlso ((.PhysicalStatusID = lPickupManifestStatusID) OrElse (.PhysicalStatusID = lOnVehicleStatusID)) Then
                        Call clsSendSMS.CreateConsignmentCreatedSMSLog(typConnection, .ID, 0, True)
                    End If

                    ' With automatic delivery off, an on-vehicle consignment also gets a type 1
                    ' SMS log.
                    If .AutoDelivery = 0 AndAlso .PhysicalStatusID = lOnVehicleStatusID Then
                        Call clsSendSMS.CreateConsignmentCreatedSMSLog(typConnection, .ID, 1, True)
                    End If

                End If


                If bUseTransaction = False Then
                    ' Only reached when this method owns the transaction; a failed commit turns
                    ' the result False and leads to the rollback below.
                    If bResult Then bResult = typConnection.dbcConnector.CommitTransaction

                    If bResult = False Then
                        typConnection.dbcConnector.RollbackTransaction()
                        If clsCommonFunctions.IsDeadlock(typConnection.dbcConnector.GetErrorException, typConnection) Then
                            ' On deadlock the whole insert is repeated with the retry count
                            ' incremented, and ShouldRetryDeadlock decides when to stop; the same
                            ' object is reused, so it keeps any IDs and number set before the
                            ' failure.
                            If clsCommonFunctions.ShouldRetryDeadlock(typConnection.dbcConnector, iRetryNumber, typConnection) Then
                                Return InsertConsignment(typConsignment, typConnection, bUseTransaction, bBookingSystem, bConsolidatedParent, sOverridePrefix, iRetryNumber + 1)
                            Else
                                Return False
                            End If
                        Else
                            ' Non-deadlock failures are reported once and the connector's stored
                            ' error is cleared so it does not carry over to the next call.
                            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                            typConnection.dbcConnector.ClearErrorException()
                            Return False
                        End If
                    End If
                End If

                ' The freight type's FlagField1 marks freight that is always split into item
                ' lines.
                Dim bSplitConsignment As Boolean = clsParamVar.GetFlag(typConnection, "FREIGHT_TYPE", ManageParameters.ReturnTypes.ID, typConsignment.FreightTypeID, ManageParameters.ReturnTypes.FlagField1, False)

                ' Splitting runs after the commit when full item tracking is on or the freight
                ' type demands it, except for the status whose NumField1 is -2.
                If bResult AndAlso ((Val(_typManifestDefaults(typConnection).GetValue("FULL_ITEM_TRACKING", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ManageParameters.ReturnTypes.ID)) Or bSplitConsignment) AndAlso typConsignment.PhysicalStatusID <> clsParamVar.GetID(typConnection, "CONSIGN_OPER_STATUS", -2, ManageParameters.ReturnTypes.NumField1, False) Then

                    ' The caller's transaction flag is passed on so the split joins the same
                    ' transaction when the caller owns one.
                    Call clsConsignmentPlanning.SplitConsignment(typConsignment.ID, bUseTransaction, typConnection, False, typConsignment)

                End If

                ' TSM-1058 - Update the unmatched barcodes (Barcodes not added to consignment when scanned/imported)
                Dim sBarcodeList As String = ""
                ' Collects every item barcode, each passed through Str2SQL and joined with ", ",
                ' to build one IN list for the unmatched-barcode lookup.
                For Each typLine As cls_TMS_ConsignmentLine In typConsignment.ConsignmentLines
                    For Each typLine2 As cls_TMS_CNItemLine In typLine.CNItemLines
                        If sBarcodeList <> "" Then sBarcodeList &= ", "
                        sBarcodeList &= typConnection.dbcConnector.Str2SQL(typLine2.Barcode)
                    Next
                Next
                ' Skipped when the consignment has no item lines, which also avoids an empty IN
                ' list.
                If sBarcodeList <> "" Then
                    Call ProcessUnmatchedBarcodesList(clsUnmatchedBarcodes.GetUnmatchedBarcodesList("WHERE Barcode IN (" & sBarcodeList & ")", typConnection), typConnection, typConsignment)
                End If

            End With

        Catch ex As Exception
            ' Only rolls back a transaction this method began.
            If bUseTransaction = False Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Update unmatched barcodes which may have been listed before the consignment was saved.
    ''' The consignment may have only been saved as a preliminary draft consignment when the barcodes were scanned/imported.
    ''' </summary>
    ''' <param name="lstUnmatchedBarcodes"></param>
    ''' <param name="typConnection"></param>
    ''' <param name="typConsignment"></param>
    ''' <remarks>TSM-1058</remarks>
    Private Shared Sub ProcessUnmatchedBarcodesList(ByVal lstUnmatchedBarcodes As List(Of cls_UnmatchedBarcodes), ByVal typConnection As clsConnectionVars, ByVal typConsignment As cls_TMS_Consignment)
        ' For each unmatched barcode: moves its current planning record to the scanning depot, may
        ' reassign the consignment's pickup or delivery depot, links the scan log to the item
        ' line, then deletes the unmatched entry.
        Dim sSQL As String

        Try

            For Each typUnmatchedBarcode As cls_UnmatchedBarcodes In lstUnmatchedBarcodes
                Dim typBarcodeScanLog As cls_BarcodeScanLog = clsBarcodeScanLog.GetBarcodeScanLog(typUnmatchedBarcode.BarcodeScanLogID, typConnection)

                ' Virtual depots are excluded from the planning and depot updates, but the scan
                ' log is still linked and the unmatched entry still deleted.
                If clsTMS_Depot.GetTMS_Depot(typBarcodeScanLog.DepotID, typConnection, True).VirtualDepot <> DBConnector.YesNoType.Yes Then  ' Don't allow a virtual depot to be updated

                    Dim drCurrentPlanningDataRow As DataRow = clsTMS_Manifest.GetCurrentPlanningRecordDataRow(typBarcodeScanLog.Barcode, typConnection)
                    If drCurrentPlanningDataRow IsNot Nothing Then
                        Dim lPlanningID As Long = drCurrentPlanningDataRow.Item("CurrentPlanningID")
                        ' Sets the planning record's location to the scan depot with the
                        ' TRACKING_LOCATION type whose NumField1 is 3.
                        sSQL = "UPDATE TMS_ConsignmentPlanning " & _
                                "SET LocationReferenceID = " & typBarcodeScanLog.DepotID & ", " & _
                                "LocationReferenceTypeID = " & clsParamVar.GetID(typConnection, "TRACKING_LOCATION", 3, ManageParameters.ReturnTypes.NumField1, False) & " " & _
                                "WHERE ID = " & lPlanningID
                        typConnection.dbcConnector.ExecSQL(sSQL)
                    End If

                    ' TSM-1058
                    If typBarcodeScanLog.DepotID <> typConsignment.PickupDepotID AndAlso clsPickupDeliveryAreaDepot.GetPickupDeliveryAreaDepot("WHERE DepotID = " & typBarcodeScanLog.DepotID & " AND PickupDeliveryAreaID = " & typConsignment.SenderAreaID, typConnection).ID <> 0 Then
                        ' Only the database row changes; typConsignment keeps its original depot
                        ' IDs, so every barcode in the list is compared against those.
                        sSQL = "UPDATE TMS_Consignment SET PickupDepotID = " & typBarcodeScanLog.DepotID & " WHERE ID = " & typConsignment.ID
                        typConnection.dbcConnector.ExecSQL(sSQL)
                    End If
                    ' Same rule for the delivery depot, checked against the receiver's area.
                    If typBarcodeScanLog.DepotID <> typConsignment.DeliveryDepotID AndAlso clsPickupDeliveryAreaDepot.GetPickupDeliveryAreaDepot("WHERE DepotID = " & typBarcodeScanLog.DepotID & " AND PickupDeliveryAreaID = " & typConsignment.ReceiverAreaID, typConnection).ID <> 0 Then
                        sSQL = "UPDATE TMS_Consignment SET DeliveryDepotID = " & typBarcodeScanLog.DepotID & " WHERE ID = " & typConsignment.ID
                        typConnection.dbcConnector.ExecSQL(sSQL)
                    End If
                End If

                For Each typCNLine As cls_TMS_ConsignmentLine In typConsignment.ConsignmentLines
                    For Each typCNItem As cls_TMS_CNItemLine In typCNLine.CNItemLines
                        ' Exit For leaves only the item loop, so a barcode repeated on another
                        ' consignment line updates the scan log again with that line's item ID.
                        If typCNItem.Barcode = typBarcodeScanLog.Barcode Then
                            typBarcodeScanLog.CNItemLineID = typCNItem.ID
                            clsBarcodeScanLog.UpdateBarcodeScanLog(typBarcodeScanLog, typConnection)
                            Exit For
                        End If
                    Next
                Next

                ' The unmatched entry is removed whether or not a matching item line was found; an
                ' exception stops the loop and leaves the remaining entries in place.
                sSQL = clsUnmatchedBarcodes.GetSQL_Delete_UnmatchedBarcodes(typUnmatchedBarcode, typConnection)
                typConnection.dbcConnector.ExecSQL(sSQL)
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Calls the CreateSMSLog stored procedure on a separate SqlConnection from the connector and
    ''' returns True when the procedure hands back a positive log ID.
    ''' </summary>
    Private Shared Function CreateSMSLog(ByVal typConnection As clsConnectionVars, ByVal lDocumentTypeID As Long, ByVal lConsignmentID As Long, ByVal lDocumentID_2 As Long)

        Dim bResult As Boolean = False
        Dim sqlConnection As SqlConnection = Nothing
        Dim sqlCommand As SqlClient.SqlCommand = Nothing

        Try

            sqlConnection = typConnection.dbcConnector.GetSqlConnection
            sqlCommand = New SqlClient.SqlCommand("CreateSMSLog", sqlConnection)

            sqlCommand.CommandType = CommandType.StoredProcedure
            sqlCommand.Parameters.Add("@DocumentTypeID", SqlDbType.BigInt).Value = lDocumentTypeID
            sqlCommand.Parameters.Add("@ConsignmentID", SqlDbType.BigInt).Value = lConsignmentID
            sqlCommand.Parameters.Add("@DocumentID_2", SqlDbType.BigInt).Value = lDocumentID_2
            sqlCommand.Parameters.Add("@UserID", SqlDbType.BigInt).Value = typConnection.chlHandler.UserID
            ' The procedure writes the new log ID into this output parameter, read after
            ' execution.
            sqlCommand.Parameters.Add("@SMSLogID", SqlDbType.BigInt).Direction = ParameterDirection.Output

            sqlConnection.Open()

            sqlCommand.ExecuteNonQuery()

            Dim lSMSLogID As Object = sqlCommand.Parameters("@SMSLogID").Value

            sqlConnection.Close()

            bResult = lSMSLogID > 0

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        Finally
            If sqlCommand IsNot Nothing Then sqlCommand.Dispose()
            ' Closing here covers the case where the command throws before the explicit close
            ' above.
            If sqlConnection IsNot Nothing Then sqlConnection.Close()
        End Try

        Return bResult

    End Function


End Class
