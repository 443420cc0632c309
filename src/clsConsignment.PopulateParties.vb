' Fills a consignment's derived fields from database lookups. These cover pickup and delivery
' depots, sender and receiver area details, receiver details and phone list, the debtor, the
' charge-type pricing code, the subcontractor and the direct manifest ID, and it also builds the
' consignment SELECT statement. Every method is Shared, takes the consignment plus a connection,
' and reports exceptions through chlHandler.Err_Handler without rethrowing, so a failure can leave
' a consignment partly filled. PopulateReceiver chooses ReceiverAreaID and then calls
' PopulateReceiverArea. PopulateAreaDepots works from SenderAreaID and ReceiverAreaID, so those
' should be set before it runs.
Imports CentralHandlerLibrary
Imports DBConnector
Imports DBStructure.clsTables
Imports ICS_Enums.ICS_Enums
Imports ICS_Security.CryptoString
Imports SystemPublicInterface.clsItemConsignment
Imports SystemPublicInterface.clsDirectManifest
Imports Newtonsoft
Imports Newtonsoft.Json.JsonConvert
Imports Newtonsoft.Json
Imports PdfSharp.Pdf.IO
Imports PdfSharp.Pdf
Imports PdfSharp
Imports System.Web.UI.WebControls


Imports ManageParameters
Imports ICSGrid
Imports ManageParameters.eParameter
Imports DevExpress.XtraExport.Helpers
Imports itextsharp
Imports System.IO.Ports
Imports DevExpress.Utils.Drawing.Helpers
Imports PdfSharp.Drawing
Imports DevExpress.CodeParser


Partial Public Class clsConsignment
    Implements AdvancedTextBox.iGetDetails

    ''' =============================================================================
    ''' <summary>
    ''' PopulateAreaDepots
    ''' </summary>
    ''' <param name="typConsignment"></param>
    ''' <param name="typConnection"></param>
    ''' <param name="bFromLoad"></param>
    ''' <remarks></remarks>
    Public Shared Sub PopulateAreaDepots( _
            ByVal typConsignment As cls_TMS_Consignment, _
            ByVal typConnection As clsConnectionVars, _
            Optional ByVal bFromLoad As Boolean = False)

        ' Any exception below goes to Err_Handler, so depot fields already written before the
        ' failure keep their new values.
        Try
            ' With neither area known, no depot can be derived, so both depot IDs and their code
            ' and description texts are cleared and nothing else is looked up.
            If typConsignment.SenderAreaID = 0 And _
                        typConsignment.ReceiverAreaID = 0 Then
                typConsignment.PickupDepotID = 0
                typConsignment.DeliveryDepotID = 0
                typConsignment._FromDepotCode = ""
                typConsignment._FromDepotDesc = ""
                typConsignment._ToDepotCode = ""
                typConsignment._ToDepotDesc = ""
                Exit Sub
            End If

            ' When called while loading a saved consignment that already holds both depots, the
            ' stored depot IDs are kept as they are and only their code and description are
            ' fetched by ID; the area-based selection in the Else branch is not run, so saved
            ' choices are not recalculated.
            If bFromLoad = True And _
                        typConsignment.PickupDepotID > 0 And _
                        typConsignment.DeliveryDepotID > 0 Then
                ' One depot instance serves both lookups. Each call searches by ID and is handed
                ' the consignment's code and description fields for that end.
                Dim clsDepot As New clsTMS_Depot
                clsDepot.GetDetails(typConsignment.PickupDepotID, _
                        typConsignment._FromDepotCode, _
                        typConsignment._FromDepotDesc, "", "", _
                        AdvancedTextBox.eSearchField.ID, _
                        typConnection.chlHandler)
                clsDepot.GetDetails(typConsignment.DeliveryDepotID, _
                        typConsignment._ToDepotCode, _
                        typConsignment._ToDepotDesc, "", "", _
                        AdvancedTextBox.eSearchField.ID, _
                        typConnection.chlHandler)
            Else

                ' Both areas are fetched even when one of the IDs is zero; the later steps only
                ' check the area's DepotID and ID fields.
                Dim typSenderArea As cls_PickupDeliveryArea = _
                        clsPickupDeliveryArea.GetPickupDeliveryArea( _
                        typConsignment.SenderAreaID, _
                        typConnection)

                Dim typReceiverArea As cls_PickupDeliveryArea = _
                        clsPickupDeliveryArea.GetPickupDeliveryArea( _
                        typConsignment.ReceiverAreaID, _
                        typConnection)

                ' An area with a fixed depot decides the pickup depot outright. Without one, the
                ' current pickup depot survives only if IsDepotValidForArea accepts it for the
                ' sender area; otherwise it is cleared so the fallbacks below can choose one.
                If typSenderArea.DepotID > 0 Then
                    typConsignment.PickupDepotID = typSenderArea.DepotID
                    typConsignment._FromDepotCode = typSenderArea._DepotCode
                    typConsignment._FromDepotDesc = typSenderArea._DepotName
                Else
                    If clsPickupDeliveryArea.IsDepotValidForArea( _
                            typConsignment.PickupDepotID, _
                            typSenderArea.ID, _
                            typConnection) = False Then
                        typConsignment.PickupDepotID = 0
                        typConsignment._FromDepotCode = ""
                        typConsignment._FromDepotDesc = ""
                    End If
                End If

                ' Unlike the sender side, an existing delivery depot is not kept when the receiver
                ' area has no fixed depot; it is cleared and left to the fallbacks below.
                If typReceiverArea.DepotID > 0 Then
                    typConsignment.DeliveryDepotID = typReceiverArea.DepotID
                    typConsignment._ToDepotCode = typReceiverArea._DepotCode
                    typConsignment._ToDepotDesc = typReceiverArea._DepotName
                Else
                    typConsignment.DeliveryDepotID = 0
                    typConsignment._ToDepotCode = ""
                    typConsignment._ToDepotDesc = ""
                End If

                ' Fallbacks for a pickup depot still at zero. This branch runs before the receiver
                ' fallbacks, so it only sees a delivery depot that came from the receiver area's
                ' fixed depot.
                Dim typSenderAreaDepot As cls_PickupDeliveryAreaDepot
                If typConsignment.SenderAreaID > 0 Then
                    ' Prefers the same depot at both ends. Example: sender area 5 has no fixed
                    ' depot and receiver area 9 is fixed to depot 12. The query then looks for an
                    ' area-depot link with PickupDeliveryAreaID 5 and DepotID 12, and if one
                    ' exists the pickup depot becomes 12.
                    If typConsignment.PickupDepotID = 0 And typConsignment.DeliveryDepotID > 0 Then
                        typSenderAreaDepot = _
                                clsPickupDeliveryAreaDepot.GetPickupDeliveryAreaDepot( _
                                "WHERE PickupDeliveryAreaID = " & typConsignment.SenderAreaID & _
                                " AND DepotID = " & typConsignment.DeliveryDepotID, typConnection)

                        ' An ID above zero means a matching link row was found; otherwise the
                        ' pickup depot stays at zero for the default lookup below.
                        If typSenderAreaDepot.ID > 0 Then
                            typConsignment.PickupDepotID = typSenderAreaDepot.DepotID
                            typConsignment._FromDepotCode = typSenderAreaDepot._DepotCode
                            typConsignment._FromDepotDesc = typSenderAreaDepot._DepotName
                        End If
                    End If
                    ' Still no pickup depot, so the area's link flagged IsDefault is used. The
                    ' result is assigned without checking its ID, so the fields take whatever the
                    ' returned object holds when no default exists.
                    If typConsignment.PickupDepotID = 0 Then
                        typSenderAreaDepot = _
                                clsPickupDeliveryAreaDepot.GetPickupDeliveryAreaDepot("WHERE PickupDeliveryAreaID = " & typConsignment.SenderAreaID & " AND IsDefault = " & YesNoType.Yes, typConnection)
                        typConsignment.PickupDepotID = typSenderAreaDepot.DepotID
                        typConsignment._FromDepotCode = typSenderAreaDepot._DepotCode
                        typConsignment._FromDepotDesc = typSenderAreaDepot._DepotName
                    End If
                End If

                ' Mirror of the sender fallbacks. By now the pickup depot is final, so a delivery
                ' depot can be matched to a pickup depot chosen by any of the steps above.
                Dim typReceiverAreaDepot As cls_PickupDeliveryAreaDepot
                If typConsignment.ReceiverAreaID > 0 Then
                    ' Example: pickup depot 12 was chosen for sender area 5 and receiver area 9
                    ' has no depot yet. A link for area 9 with DepotID 12 makes 12 the delivery
                    ' depot as well.
                    If typConsignment.DeliveryDepotID = 0 And typConsignment.PickupDepotID > 0 Then
                        typReceiverAreaDepot = _
                                clsPickupDeliveryAreaDepot.GetPickupDeliveryAreaDepot( _
                                "WHERE PickupDeliveryAreaID = " & typConsignment.ReceiverAreaID & _
                                " AND DepotID = " & typConsignment.PickupDepotID, typConnection)

                        If typReceiverAreaDepot.ID > 0 Then
                            typConsignment.DeliveryDepotID = typReceiverAreaDepot.DepotID
                            typConsignment._ToDepotCode = typReceiverAreaDepot._DepotCode
                            typConsignment._ToDepotDesc = typReceiverAreaDepot._DepotName
                        End If
                    End If
                    ' With no matching link, the receiver area's default depot is taken and
                    ' assigned unchecked, as on the sender side.
                    If typConsignment.DeliveryDepotID = 0 Then
                        typReceiverAreaDepot = _
                                clsPickupDeliveryAreaDepot.GetPickupDeliveryAreaDepot("WHERE PickupDeliveryAreaID = " & typConsignment.ReceiverAreaID & " AND IsDefault = " & YesNoType.Yes, typConnection)

                        typConsignment.DeliveryDepotID = typReceiverAreaDepot.DepotID
                        typConsignment._ToDepotCode = typReceiverAreaDepot._DepotCode
                        typConsignment._ToDepotDesc = typReceiverAreaDepot._DepotName
                    End If
                End If
            End If

        Catch ex As Exception
            ' The error is reported with this method's name and is not rethrown, so the caller
            ' continues with whatever depot fields were already set.
            typConnection.chlHandler.Err_Handler( _
                    System.Reflection.MethodBase.GetCurrentMethod().Name, _
                    ex, MsgBoxStyle.Critical)
        End Try

    End Sub
    '==============================================================================

    ''' =============================================================================
    ''' <summary>
    ''' GetSenderReceiverAreaID
    ''' </summary>
    ''' <param name="sCode"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetSenderReceiverAreaID( _
                ByVal sCode As String, _
                ByVal typConnection As clsConnectionVars) _
            As Long

        ' Zero is returned when no area has the code or when the query fails.
        Dim lID As Long = 0

        Try
            Dim sSQL As String = ""

            sSQL = "Select ID FROM PickupDeliveryArea "
            ' The code is passed through Str2SQL before being placed in the WHERE clause rather
            ' than concatenated raw.
            sSQL &= " WHERE Code = " & typConnection.dbcConnector.Str2SQL(sCode)

            Dim dtsArea As DataSet = _
                        typConnection.dbcConnector.GetDataSet(sSQL)

            ' Only a False result, meaning rows came back, reads the ID; True and Error both leave
            ' zero. If several areas share the code, the first row returned wins.
            If typConnection.chlHandler.DatabaseObject.DatasetIsEmpty(dtsArea) = TrueFalseErrorType.False Then
                lID = CType(dtsArea.Tables(0).Rows(0).Item("ID"), Long)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler( _
                        System.Reflection.MethodBase.GetCurrentMethod().Name, _
                        ex, MsgBoxStyle.Critical)
        End Try

        Return lID
    End Function

    ''' =============================================================================
    ''' <summary>
    ''' PopulateSenderArea
    ''' </summary>
    ''' <param name="typConsignment"></param>
    ''' <param name="typConnection"></param>
    ''' <remarks></remarks>
    Public Shared Sub PopulateSenderArea(ByVal typConsignment As cls_TMS_Consignment, _
            ByVal typConnection As clsConnectionVars)

        ' The area object is filled from the first row of the query result; see the row index
        ' argument below.
        Dim typSenderArea As cls_PickupDeliveryArea
        Dim sSQL As String = ""

        Try
            ' The shared area query builder is given a WHERE on the consignment's SenderAreaID, so
            ' this must be set beforehand.
            sSQL = clsPickupDeliveryArea.GetSQL_PickupDeliveryArea( _
                            " WHERE ID = " & typConsignment.SenderAreaID, typConnection)

            ' Row index 0 takes the first row of the data set for the area.
            typSenderArea = _
                    clsPickupDeliveryArea.Populate_PickupDeliveryArea( _
                    typConnection.dbcConnector.GetDataSet(sSQL), _
                    typConnection, 0)

            ' The area's Yes/No flags are turned into Booleans by comparing with YesNoType.Yes, so
            ' any other stored value reads as False.
            With typConsignment
                ._SenderAreaCode = typSenderArea.Code
                ._SenderAreaDescription = typSenderArea.Description
                ._SenderAreaIsPreforwarding = typSenderArea.OnforwardFlag = YesNoType.Yes
                ._SenderAreaPreForwarderID = typSenderArea.OnforwarderID
                ._SenderAreaIsDepot = typSenderArea.DepotFlag = YesNoType.Yes
                ' The sender area's delivery zone becomes the consignment's From zone;
                ' PopulateReceiverArea sets the matching To zone.
                ._FromDeliveryZoneID = typSenderArea.DeliveryZoneID
                ._FromDeliveryZoneCode = typSenderArea._DeliveryZoneCode
                ._FromDeliveryZoneDesc = typSenderArea._DeliveryZoneDesc
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler( _
                        System.Reflection.MethodBase.GetCurrentMethod().Name, _
                        ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' =============================================================================
    ''' <summary>
    ''' PopulateReceiver
    ''' </summary>
    ''' <param name="lReceiverID"></param>
    ''' <param name="typConsignment"></param>
    ''' <param name="cmbRecvTelephone"></param>
    ''' <param name="typConnection"></param>
    ''' <remarks></remarks>
    Public Shared Sub PopulateReceiver( _
                ByVal lReceiverID As Long, _
                ByVal typConsignment As cls_TMS_Consignment, _
                ByRef cmbRecvTelephone As AdvancedTextBox.StdComboBox, _
                ByVal typConnection As clsConnectionVars)

        ' Any failure, including in the area and phone steps, is only reported, so the consignment
        ' may hold receiver fields from before the failure.
        Try
            ' The receiver record is loaded by ID and its core fields are copied onto the
            ' consignment.
            Dim typReceiver As cls_SenderReceiver = _
                        clsSenderReceiver.GetSenderReceiver( _
                        lReceiverID, typConnection)

            With typConsignment
                .ReceiverID = typReceiver.ID
                .ReceiverName = typReceiver.Name
                .ReceiverContactName = typReceiver.ContactPerson
                .ReceiverAddress = typReceiver.Address
                ' The address ID is taken from the copied address object, and ReceiverManAddress
                ' is reset to 0 each time a receiver is chosen.
                .ReceiverAddressID = .ReceiverAddress.ID
                .ReceiverManAddress = 0
                ._ReceiverFreightTypeID = typReceiver.FreightTypeID
                ._Receiver = typReceiver
                ' Three ways to pick the receiver area. When the consignment uses sender-receiver
                ' depots and a sender area exists, a depot row linked to this receiver and sender
                ' area supplies the area, falling back to the receiver's own area.
                If ._UseSenderReceiverDepot = True And .SenderAreaID > 0 Then
                    Dim typSenderReceiverDepot As cls_SenderReceiverDepot = clsSenderReceiverDepot.GetSenderReceiverDepot_byArea(lReceiverID, .SenderAreaID, typConnection)
                    If typSenderReceiverDepot.ID > 0 Then
                        .ReceiverAreaID = typSenderReceiverDepot.AreaID
                    Else
                        .ReceiverAreaID = typReceiver.PickupDeliveryAreaID
                    End If
                ElseIf clsClientPreferences.GetClientPrefDefaultID("DEFAULT_SENDER_RECEIVER_AREA", typConnection) <> clsYesNoVar.No(typConnection) And typReceiver.PickupDeliveryAreaID = 0 Then
                    Dim typPostcodeToDeliveryArea As cls_PostCodeToDeliveryArea = clsPostcodeToDeliveryArea.GetPostCodeToDeliveryArea_Customer(.ReceiverAddress.Suburb, .ReceiverAddress.Postcode, .Customer.ID, typConnection)
                    If typPostcodeToDeliveryArea.PickupDeliveryAreaID > 0 Then
                        .ReceiverAreaID = typPostcodeToDeliveryArea.PickupDeliveryAreaID
                    End If
                Else
                    ' In every other case the receiver's own stored area is used, even when it is
                    ' zero.
                    .ReceiverAreaID = typReceiver.PickupDeliveryAreaID
                End If

                ' A second postcode lookup, this time keyed on DebtorID. It overrides whatever
                ' area the branches above chose, but only under the same preference and only when
                ' the match is flagged as a debtor override.
                Dim typPostCode As cls_PostCodeToDeliveryArea = clsPostcodeToDeliveryArea.GetPostCodeToDeliveryArea_Customer(typReceiver.Address.Suburb, typReceiver.Address.Postcode, .DebtorID, typConnection)
                If clsClientPreferences.GetClientPrefDefaultID("DEFAULT_SENDER_RECEIVER_AREA", typConnection) <> clsYesNoVar.No(typConnection) And typPostCode IsNot Nothing AndAlso typPostCode.PickupDeliveryAreaID > 0 AndAlso typPostCode._IsDebtorOverride Then
                    .ReceiverAreaID = typPostCode.PickupDeliveryAreaID
                End If

                ' Each receiver-level option is copied only when its client preference is Yes;
                ' otherwise the consignment keeps its current value.
                If clsClientPreferences.GetClientPrefDefaultID("SHOW_RECEIVER_TAIL_LIFT", typConnection) = clsYesNoVar.Yes(typConnection) Then
                    .IsTailLift = typReceiver.TailLiftFlag
                End If
                If clsClientPreferences.GetClientPrefDefaultID("SHOW_RECEIVER_HAND_UNLOAD", typConnection) = clsYesNoVar.Yes(typConnection) Then
                    .IsHandUnload = typReceiver.HandUnloadFlag
                End If
                If clsClientPreferences.GetClientPrefDefaultID("CONSIGN_RECEIVER_NOTES", typConnection) = clsYesNoVar.Yes(typConnection) Then
                    .Instructions = typReceiver.Notes
                End If
                ' Receiver notes are appended after any existing instructions with a line break,
                ' or set directly when the instructions are empty.
                If clsClientPreferences.GetClientPrefDefaultID("SHOW_RECEIVER_DELIVERY_INSTRUCTIONS", typConnection) = clsYesNoVar.Yes(typConnection) Then
                    If .Instructions = "" Then .Instructions = typReceiver.Notes Else .Instructions &= vbCrLf & typReceiver.Notes
                End If


                ' Called last so the area code, flags and To zone reflect the final ReceiverAreaID
                ' chosen above.
                PopulateReceiverArea(typConsignment, typConnection)

            End With

            ' The combo box is optional; passing Nothing fills the consignment only and skips the
            ' phone list.
            If cmbRecvTelephone IsNot Nothing Then
                With cmbRecvTelephone
                    ' The list is cleared first, so it shows only this receiver's numbers.
                    .Items.Clear()

                    If IsNothing(typReceiver.Telephone) = False Then

                        ' Each telephone whose type parameter has FlagField1 equal to 0 is added
                        ' to the list. Numbers whose type has any other FlagField1 value are not
                        ' listed and cannot become the default.
                        For i As Integer = 0 To UBound(typReceiver.Telephone)
                            Dim typTelephone As cls_Telephone = _
                                                        typReceiver.Telephone(i)

                            If clsParamVar.GetClass(typConnection, "TELEPHONE_TYPE", typTelephone.TelephoneTypeID, False).FlagField1 = 0 Then
                                .Items.Add(typTelephone.TelephoneNo)
                                ' An entry marked default becomes the consignment's telephone
                                ' number. If several are marked, the last one wins; if none is,
                                ' ReceiverTelephoneNo keeps its earlier value.
                                If typTelephone.IsDefault = 1 Then
                                    typConsignment.ReceiverTelephoneNo = typTelephone.TelephoneNo
                                End If
                            End If
                            typTelephone = Nothing

                        Next
                    End If
                End With
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler( _
                    System.Reflection.MethodBase.GetCurrentMethod().Name, _
                    ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' =============================================================================
    ''' <summary>
    ''' PopulateReceiverArea
    ''' </summary>
    ''' <param name="typConsignment"></param>
    ''' <param name="typConnection"></param>
    ''' <remarks></remarks>
    Public Shared Sub PopulateReceiverArea( _
                ByVal typConsignment As cls_TMS_Consignment, _
                ByVal typConnection As clsConnectionVars)

        ' Counterpart of PopulateSenderArea for the receiver end, and called from PopulateReceiver
        ' once ReceiverAreaID is settled.
        Dim typReceiverArea As cls_PickupDeliveryArea
        Dim sSQL As String = ""

        Try
            ' The query is filtered on ReceiverAreaID, so that ID must be set before this call.
            sSQL = clsPickupDeliveryArea.GetSQL_PickupDeliveryArea( _
                    " WHERE ID = " & typConsignment.ReceiverAreaID, typConnection)

            ' As on the sender side, the area is built from row 0 of the result.
            typReceiverArea = _
                    clsPickupDeliveryArea.Populate_PickupDeliveryArea( _
                    typConnection.dbcConnector.GetDataSet(sSQL), _
                    typConnection, 0)

            With typConsignment
                ._ReceiverAreaCode = typReceiverArea.Code
                ._ReceiverAreaDescription = typReceiverArea.Description
                ' Flags compare against YesNoType.Yes, so any other stored value reads as False.
                ._ReceiverAreaIsOnforwarding = typReceiverArea.OnforwardFlag = YesNoType.Yes
                ._ReceiverAreaOnForwarderID = typReceiverArea.OnforwarderID
                ._ReceiverAreaIsDepot = typReceiverArea.DepotFlag = YesNoType.Yes
                ' The receiver area's delivery zone becomes the consignment's To zone.
                ._ToDeliveryZoneID = typReceiverArea.DeliveryZoneID
                ._ToDeliveryZoneCode = typReceiverArea._DeliveryZoneCode
                ._ToDeliveryZoneDesc = typReceiverArea._DeliveryZoneDesc
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler( _
                    System.Reflection.MethodBase.GetCurrentMethod().Name, _
                    ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' =============================================================================
    ''' <summary>
    ''' PopulateDebtor
    ''' </summary>
    ''' <param name="typConsignment"></param>
    ''' <param name="typConnection"></param>
    ''' <remarks></remarks>
    Public Shared Sub PopulateDebtor( _
                ByVal typConsignment As cls_TMS_Consignment, _
                ByVal typConnection As clsConnectionVars)

        ' Errors are reported only, so Customer may be replaced while its addresses are still
        ' unfilled.
        Try
            Dim sSQL As String = ""

            ' The debtor is selected by the consignment's DebtorID, with the same False option
            ' passed to both the SQL builder and Populate_Debtor.
            sSQL = clsDebtor.GetSQL_Debtor(" WHERE ID = " & typConsignment.DebtorID, typConnection, False)
            Dim typDebtor As cls_Debtor = _
                    clsDebtor.Populate_Debtor(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0, False)
            ' The debtor object becomes the consignment's Customer, and its postal and operational
            ' addresses are then loaded by their IDs onto that same object.
            typConsignment.Customer = typDebtor
            With typConsignment.Customer
                clsAddress.GetAddress(typConnection, .PostalAddressID, .PostalAddress)
                clsAddress.GetAddress(typConnection, .OperationalAddressID, .OperationalAddress)
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler( _
                    System.Reflection.MethodBase.GetCurrentMethod().Name, _
                    ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Derives the pricing code linked to the consignment's charge type from the
    ''' CHARGE_TYPE_FEATURES parameter.
    ''' </summary>
    Public Shared Sub PopulateChargeType(ByVal typConsignment As cls_TMS_Consignment, ByVal typConnection As clsConnectionVars)
        Try
            ' Reset first, so a consignment without a charge type, or one whose lookup fails,
            ' never carries an earlier code.
            typConsignment._ChargeTypePricingCodeID = 0
            If typConsignment.ChargeTypeID > 0 Then
                ' The parameter is looked up by charge type ID and its Value is returned as text.
                Dim typParameter As String = clsParamVar.GetValue(typConnection, "CHARGE_TYPE_FEATURES", ReturnTypes.ID, typConsignment.ChargeTypeID, ReturnTypes.Value, False, False).ToString()
                ' Val reads the leading number from the text. For example, "15" gives 15 and text
                ' with no leading digits gives 0.
                typConsignment._ChargeTypePricingCodeID = Val(typParameter)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the subcontractor object for SubcontractorID onto the consignment; failures are
    ''' reported and the field keeps its earlier value.
    ''' </summary>
    Public Shared Sub PopulateSubcontractor(ByVal typConsignment As cls_TMS_Consignment, ByVal typConnection As clsConnectionVars)
        Try
            typConsignment._SubContractor = clsSubcontractor.GetSubcontractor(typConsignment.SubcontractorID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Records the manifest the consignment is on by reading one of its manifest lines.
    ''' </summary>
    Public Shared Sub PopulateDirectManifestDetails(ByVal typConsignment As cls_TMS_Consignment, ByVal typConnection As clsConnectionVars)

        Try
            Dim sSQL As String = ""

            ' TOP 1 returns one manifest line for this consignment; there is no ORDER BY, so with
            ' several lines the row chosen is up to the database.
            sSQL = "SELECT TOP 1 ManifestID FROM TMS_ManifestLine WHERE ConsignmentID = " & typConsignment.ID

            Dim dtsConsignment As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            ' There are three outcomes. Error reports the connector's own exception, False stores
            ' the manifest ID, and True (no manifest lines) leaves _DirectManifestID unchanged.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsConsignment)

                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case TrueFalseErrorType.False
                    typConsignment._DirectManifestID = CLng(dtsConsignment.Tables(0).Rows(0).Item("ManifestID"))

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


    ''' =============================================================================
    ''' <summary>
    ''' GetSQL_TMS_Consignment
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_TMS_Consignment( _
                ByVal sCondition As String, _
                ByVal typConnection As clsConnectionVars) _
            As String

        ' On failure this stays as set in the Catch block below.
        Dim sSQL As String = ""

        Try
            ' Builds the full column list of TMS_Consignment, one column per line, for the
            ' consignment loader to read by name.
            sSQL = " SELECT "
            sSQL &= "  [ID] " & vbCrLf
            sSQL &= ", [Consignment_Number] " & vbCrLf
            sSQL &= ", [Consignment_Reference] " & vbCrLf
            sSQL &= ", [Consignment_Date] " & vbCrLf
            ' DebtorID is qualified with the table name, so a condition that joins another table
            ' also holding DebtorID does not make the column ambiguous.
            sSQL &= ", [TMS_Consignment].[DebtorID] " & vbCrLf
            sSQL &= ", [CustomerReference] " & vbCrLf
            sSQL &= ", [SenderID] " & vbCrLf
            sSQL &= ", [SenderManAddress] " & vbCrLf
            sSQL &= ", [SenderAddressID] " & vbCrLf
            sSQL &= ", [SenderName] " & vbCrLf
            sSQL &= ", [SenderContactName] " & vbCrLf
            sSQL &= ", [SenderTelephoneNo] " & vbCrLf
            sSQL &= ", [SenderAreaID] " & vbCrLf
            sSQL &= ", [PickupFlag] " & vbCrLf
            sSQL &= ", [PickupDate] " & vbCrLf
            sSQL &= ", [PickupTimeFrom] " & vbCrLf
            sSQL &= ", [PickupTimeTo] " & vbCrLf
            sSQL &= ", [ReceiverID] " & vbCrLf
            sSQL &= ", [ReceiverManAddress] " & vbCrLf
            sSQL &= ", [ReceiverAddressID] " & vbCrLf
            sSQL &= ", [ReceiverName] " & vbCrLf
            sSQL &= ", [ReceiverContactName] " & vbCrLf
            sSQL &= ", [ReceiverTelephoneNo] " & vbCrLf
            sSQL &= ", [ReceiverAreaID] " & vbCrLf
            sSQL &= ", [DeliveryFlag] " & vbCrLf
            sSQL &= ", [DeliveryDate] " & vbCrLf
            sSQL &= ", [DeliveryTimeFrom] " & vbCrLf
            sSQL &= ", [DeliveryTimeTo] " & vbCrLf
            sSQL &= ", [ActualDeliveryDate] " & vbCrLf
            sSQL &= ", [ActualDeliveryTime] " & vbCrLf
            sSQL &= ", [FinancialStatusID] " & vbCrLf
            sSQL &= ", [PhysicalStatusID] " & vbCrLf
            sSQL &= ", [Instructions] " & vbCrLf
            sSQL &= ", [FreightTypeID] " & vbCrLf
            sSQL &= ", [SalesmanID] " & vbCrLf
            sSQL &= ", [PrintedFlag] " & vbCrLf
            sSQL &= ", [PODRequiredFlag] " & vbCrLf
            sSQL &= ", [TransportModeID] " & vbCrLf
            sSQL &= ", [ChargeZoneID] " & vbCrLf
            sSQL &= ", [DGClassID] " & vbCrLf
            sSQL &= ", [DGSubClassID] " & vbCrLf
            sSQL &= ", [DGUNIDNumber] " & vbCrLf
            sSQL &= ", [DGShippingDesc] " & vbCrLf
            sSQL &= ", [DGPAckGroupID] " & vbCrLf
            sSQL &= ", [EnteredByID] " & vbCrLf
            sSQL &= ", [SubTotal] " & vbCrLf
            sSQL &= ", [OrgSubTotal] " & vbCrLf
            sSQL &= ", [OverrideSubTotal] " & vbCrLf
            sSQL &= ", [ExtraCharges] " & vbCrLf
            sSQL &= ", [Tax] " & vbCrLf
            sSQL &= ", [Total] " & vbCrLf
            sSQL &= ", [Note] " & vbCrLf
            sSQL &= ", [Forwarding_PreforwarderID] " & vbCrLf
            sSQL &= ", [Forwarding_OnforwarderID] " & vbCrLf
            sSQL &= ", [Forwarding_PreforwardingReference] " & vbCrLf
            sSQL &= ", [Forwarding_OnforwardingReference] " & vbCrLf
            sSQL &= ", [PricingDetail] " & vbCrLf
            sSQL &= ", [InsurerOfGoods] " & vbCrLf
            sSQL &= ", [InsuredValue] " & vbCrLf
            sSQL &= ", [LastUpdated] " & vbCrLf
            sSQL &= ", [LastUserID] " & vbCrLf
            sSQL &= ", [DateEntered] " & vbCrLf
            sSQL &= ", [AutoPickup] " & vbCrLf
            sSQL &= ", [AutoDelivery] " & vbCrLf
            sSQL &= ", [CubicWeight] " & vbCrLf
            sSQL &= ", [ChargeWeight] " & vbCrLf
            sSQL &= ", [CubicOnForwardWeight] " & vbCrLf
            sSQL &= ", [ChargeOnForwardWeight] " & vbCrLf
            sSQL &= ", [CustomerManAddress] " & vbCrLf
            sSQL &= ", [CustomerAddress] " & vbCrLf
            sSQL &= ", [CustomerContactName] " & vbCrLf
            sSQL &= ", [CustomerName] " & vbCrLf
            sSQL &= ", [InvoiceID] " & vbCrLf
            sSQL &= ", [CNQuoteID] " & vbCrLf
            sSQL &= ", [CustomerOrderID] " & vbCrLf
            sSQL &= ", [ConsignImported] " & vbCrLf
            sSQL &= ", [WebUserID] " & vbCrLf
            sSQL &= ", [ContainerID]" & vbCrLf
            sSQL &= ", [SealNo]" & vbCrLf
            sSQL &= ", [PrintDate]" & vbCrLf
            sSQL &= ", [PrintCount]" & vbCrLf
            sSQL &= ", [ExtraChargeCalcDescription] " & vbCrLf
            sSQL &= ", [ExtraChargesPricedOK] " & vbCrLf
            sSQL &= ", [ConsignmentCalcDescription] " & vbCrLf
            sSQL &= ", [PricedOK] " & vbCrLf
            sSQL &= ", [BookInFlag] " & vbCrLf
            sSQL &= ", [ZeroCostConsignment] " & vbCrLf
            sSQL &= ", [IsConsolidatedChild] " & vbCrLf
            sSQL &= ", [IsConsolidatedParent] " & vbCrLf
            sSQL &= ", [ConsolidatedParentID] " & vbCrLf
            sSQL &= ", [CategoryID] " & vbCrLf
            sSQL &= ", [IsDamaged] " & vbCrLf
            sSQL &= ", [IsShort] " & vbCrLf
            sSQL &= ", [IsLate] " & vbCrLf
            sSQL &= ", [ReturnRequestID] " & vbCrLf
            sSQL &= ", [SubcontractorID] " & vbCrLf
            sSQL &= ", [IsSpecialRequirements] " & vbCrLf
            sSQL &= ", [PickupDepotID] " & vbCrLf
            sSQL &= ", [DeliveryDepotID] " & vbCrLf
            sSQL &= ", [Job_Reference] " & vbCrLf
            sSQL &= ", [StockOrderID] " & vbCrLf
            sSQL &= ", [ChargeTypeID] " & vbCrLf
            sSQL &= ", [EDIResponseRequired]" & vbCrLf
            sSQL &= ", [TransitDays]" & vbCrLf
            sSQL &= ", [LabelPrintCount] " & vbCrLf
            sSQL &= ", [IsOversizeLoad]" & vbCrLf
            sSQL &= ", [AssignedToID]" & vbCrLf
            sSQL &= ", [DestinationDeliveredDate]" & vbCrLf
            sSQL &= ", [IsHandUnload]" & vbCrLf
            sSQL &= ", [IsTailLift]" & vbCrLf
            sSQL &= ", [IsPhonecall]" & vbCrLf
            sSQL &= ", [IsChepTransfer]" & vbCrLf
            sSQL &= ", [IsTimeslot]" & vbCrLf
            sSQL &= ", [IsPickupBooking]" & vbCrLf
            sSQL &= ", [LoadInterfaced]" & vbCrLf
            sSQL &= ", [LoadInterfacedDate]" & vbCrLf
            sSQL &= ", [PickupAttempts]" & vbCrLf
            sSQL &= ", [PalletPickUpForConsignmentID]" & vbCrLf
            sSQL &= ", [PODID] " & vbCrLf
            sSQL &= ", [RequiresPreDelivery] " & vbCrLf
            sSQL &= ", [PreDeliveryCompleted] " & vbCrLf
            sSQL &= ", [PreDeliveryBookinDate] " & vbCrLf
            sSQL &= ", [PreDeliveryRejected] " & vbCrLf
            sSQL &= ", [DirectDeliveryFlag] " & vbCrLf
            sSQL &= ", [TotalCost] " & vbCrLf
            sSQL &= ", [PickupArrivedDate] " & vbCrLf
            sSQL &= ", [PickupArrivedUserID] " & vbCrLf
            sSQL &= ", [ConsignmentPickupOptionID] " & vbCrLf
            sSQL &= ", [ActualPickupDate] " & vbCrLf
            sSQL &= ", [TotalWeight] " & vbCrLf
            sSQL &= ", [TotalItems] " & vbCrLf
            sSQL &= ", [TotalCostWeight] " & vbCrLf
            sSQL &= ", [ContainerPickupSenderID] " & vbCrLf
            sSQL &= ", [ContainerPickupDirectFlag] " & vbCrLf
            sSQL &= ", [ContainerDropOffReceiverID] " & vbCrLf
            sSQL &= ", [ContainerDropOffDirectFlag] " & vbCrLf
            sSQL &= ", [SenderResidentialFlag] " & vbCrLf
            sSQL &= ", [ReceiverResidentialFlag] " & vbCrLf
            ' The FROM line ends with a line break, so the condition can begin directly with
            ' WHERE, a JOIN or ORDER BY.
            sSQL &= " FROM [TMS_Consignment] " & vbCrLf
            ' The condition is appended verbatim, so the caller must supply a complete, valid
            ' clause; an empty condition selects every consignment.
            sSQL &= sCondition

        Catch ex As Exception
            ' On an exception the method returns an EXEC LogCriticalError statement naming this
            ' method instead of the SELECT, so a caller that runs the result logs the failure
            ' rather than reading rows.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Callers receive either the finished SELECT or the logging statement.
        Return sSQL
    End Function
    '==============================================================================

End Class
'==============================================================================
