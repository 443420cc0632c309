' Reads and writes pickup-request consignments in the TMS_CNPickupRequest table, moving data
' between its rows and cls_TMS_Consignment objects through SQL text built by string concatenation.
' A read runs GetSQL_TMS_CNPickupRequest, maps the first row with Populate_TMS_CNPickupRequest and
' then, unless only the header is wanted, adds addresses, areas, debtor, depots, transport mode
' and costs. Insert and update save the sender and receiver addresses first, then the header row,
' then the lines, all inside one transaction that this class opens and closes unless the caller
' says it already holds one. Every method uses the connector and error handler of the shared
' connection object and catches its own exceptions, so a failure shows up as a default object, an
' empty string or False.
Imports CentralHandlerLibrary
Imports DBConnector
Imports CommonLibrary

''' <summary>
''' Holds no consignment state of its own; each method takes or returns a cls_TMS_Consignment, and
''' the only field is the connection passed to the constructor.
''' </summary>
Public Class clsCNPickupRequest

    ''' <summary>
    ''' Gives access to both the database connector (queries, transactions, SQL quoting) and the
    ''' error handler; every method depends on it, so it has to be set before any other member is
    ''' called.
    ''' </summary>
    Private _typConnection As clsConnectionVars

#Region "Constructor"
    ''' <summary>
    ''' Only stores the connection; nothing is queried until a method is called.
    ''' </summary>
    Public Sub New(ByVal typConnection As clsConnectionVars)

        Try
            _typConnection = typConnection

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub
#End Region

#Region "Populate"
    ''' <summary>
    ''' Copies row lRow of the first table into a new consignment, converting each column to the
    ''' member's type. Only the date columns are checked for DBNull; a NULL in any other converted
    ''' column throws, the error is reported, and the object comes back with the members set before
    ''' that column filled and the rest left at their defaults.
    ''' </summary>
    Public Function Populate_TMS_CNPickupRequest(ByVal dtsDataset As DataSet, Optional ByVal lRow As Long = 0) As cls_TMS_Consignment

        ' Created before the Try so that an empty result, an error result or an exception still
        ' returns an object instead of Nothing.
        Dim typTMS_CNPickupRequest As New cls_TMS_Consignment
        Try

            ' DatasetIsEmpty gives three outcomes: True for no rows, False for data and Error when
            ' the query itself failed.
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                ' No row found: the blank consignment is returned as constructed, with ID left at
                ' its default.
                Case TrueFalseErrorType.True

                Case TrueFalseErrorType.False
                    ' lRow must be a valid row index; the default of 0 reads the first row, and an
                    ' index past the end throws and is reported by the Catch below.
                    With dtsDataset.Tables(0).Rows(lRow)

                        typTMS_CNPickupRequest.ID = CLng(.Item("ID"))
                        typTMS_CNPickupRequest.Consignment_Number = .Item("Consignment_Number").ToString
                        typTMS_CNPickupRequest.Consignment_Reference = .Item("Consignment_Reference").ToString

                        ' Dates are set only when present, so a NULL date leaves whatever default
                        ' the consignment class gives that member.
                        If Not IsDBNull(.Item("Consignment_Date")) Then typTMS_CNPickupRequest.Consignment_Date = CDate(.Item("Consignment_Date"))
                        typTMS_CNPickupRequest.DebtorID = CLng(.Item("DebtorID"))
                        typTMS_CNPickupRequest.CustomerReference = .Item("CustomerReference").ToString
                        typTMS_CNPickupRequest.SenderID = CLng(.Item("SenderID"))
                        typTMS_CNPickupRequest.SenderAddressID = CLng(.Item("SenderAddressID"))
                        typTMS_CNPickupRequest.SenderManAddress = CInt(.Item("SenderManAddress"))
                        typTMS_CNPickupRequest.SenderName = .Item("SenderName").ToString
                        typTMS_CNPickupRequest.SenderContactName = .Item("SenderContactName").ToString
                        typTMS_CNPickupRequest.SenderTelephoneNo = .Item("SenderTelephoneNo").ToString
                        typTMS_CNPickupRequest.SenderAreaID = CLng(.Item("SenderAreaID"))
                        typTMS_CNPickupRequest.PickupFlag = CInt(.Item("PickupFlag"))

                        If Not IsDBNull(.Item("PickupDate")) Then typTMS_CNPickupRequest.PickupDate = CDate(.Item("PickupDate"))
                        If Not IsDBNull(.Item("PickupTimeFrom")) Then typTMS_CNPickupRequest.PickupTimeFrom = CDate(.Item("PickupTimeFrom"))
                        If Not IsDBNull(.Item("PickupTimeTo")) Then typTMS_CNPickupRequest.PickupTimeTo = CDate(.Item("PickupTimeTo"))
                        typTMS_CNPickupRequest.ReceiverID = CLng(.Item("ReceiverID"))
                        typTMS_CNPickupRequest.ReceiverAddressID = CLng(.Item("ReceiverAddressID"))
                        typTMS_CNPickupRequest.ReceiverManAddress = CInt(.Item("ReceiverManAddress"))
                        typTMS_CNPickupRequest.ReceiverName = .Item("ReceiverName").ToString
                        typTMS_CNPickupRequest.ReceiverContactName = .Item("ReceiverContactName").ToString
                        typTMS_CNPickupRequest.ReceiverAreaID = CLng(.Item("ReceiverAreaID"))
                        typTMS_CNPickupRequest.ReceiverTelephoneNo = .Item("ReceiverTelephoneNo").ToString
                        typTMS_CNPickupRequest.DeliveryFlag = CInt(.Item("DeliveryFlag"))

                        If Not IsDBNull(.Item("DeliveryDate")) Then typTMS_CNPickupRequest.DeliveryDate = CDate(.Item("DeliveryDate"))
                        If Not IsDBNull(.Item("DeliveryTimeFrom")) Then typTMS_CNPickupRequest.DeliveryTimeFrom = CDate(.Item("DeliveryTimeFrom"))
                        If Not IsDBNull(.Item("DeliveryTimeTo")) Then typTMS_CNPickupRequest.DeliveryTimeTo = CDate(.Item("DeliveryTimeTo"))
                        If Not IsDBNull(.Item("ActualDeliveryDate")) Then typTMS_CNPickupRequest.ActualDeliveryDate = CDate(.Item("ActualDeliveryDate"))
                        If Not IsDBNull(.Item("ActualDeliveryTime")) Then typTMS_CNPickupRequest.ActualDeliveryTime = CDate(.Item("ActualDeliveryTime"))
                        typTMS_CNPickupRequest.PhysicalStatusID = CLng(.Item("PhysicalStatusID"))
                        typTMS_CNPickupRequest.Instructions = .Item("Instructions").ToString
                        typTMS_CNPickupRequest.FreightTypeID = CLng(.Item("FreightTypeID"))
                        typTMS_CNPickupRequest.PrintedFlag = CInt(.Item("PrintedFlag"))
                        typTMS_CNPickupRequest.PODRequiredFlag = CInt(.Item("PODRequiredFlag"))
                        typTMS_CNPickupRequest.TransportModeID = CLng(.Item("TransportModeID"))
                        typTMS_CNPickupRequest.ChargeZoneID = CLng(.Item("ChargeZoneID"))
                        typTMS_CNPickupRequest.EnteredByID = CLng(.Item("EnteredByID"))
                        typTMS_CNPickupRequest.SubTotal = CDec(.Item("SubTotal"))
                        typTMS_CNPickupRequest.ExtraCharges = CDec(.Item("ExtraCharges"))
                        typTMS_CNPickupRequest.Tax = CDec(.Item("Tax"))
                        typTMS_CNPickupRequest.Total = CDec(.Item("Total"))
                        typTMS_CNPickupRequest.Note = .Item("Note").ToString
                        typTMS_CNPickupRequest.InsurerOfGoods = .Item("InsurerOfGoods").ToString
                        typTMS_CNPickupRequest.InsuredValue = CDbl(.Item("InsuredValue"))
                        typTMS_CNPickupRequest.DGClassID = CLng(.Item("DGClassID"))
                        typTMS_CNPickupRequest.DGSubClassID = CLng(.Item("DGSubClassID"))
                        typTMS_CNPickupRequest.DGUNIDNumber = .Item("DGUNIDNumber").ToString
                        typTMS_CNPickupRequest.DGShippingDesc = .Item("DGShippingDesc").ToString
                        typTMS_CNPickupRequest.DGPackGroupID = CLng(.Item("DGPackGroupID"))
                        If Not IsDBNull(.Item("LastUpdated")) Then typTMS_CNPickupRequest.LastUpdated = CDate(.Item("LastUpdated"))
                        typTMS_CNPickupRequest.LastUserID = CLng(.Item("LastUserID"))
                        ' The stored integer is cast to YesNoType; the insert and update SQL write
                        ' the enum back as that same number.
                        typTMS_CNPickupRequest.OverrideSubTotal = CType(.Item("OverrideSubTotal"), YesNoType)
                        typTMS_CNPickupRequest.OrgSubTotal = CDec(.Item("OrgSubTotal"))
                        If Not IsDBNull(.Item("DateEntered")) Then typTMS_CNPickupRequest.DateEntered = CDate(.Item("DateEntered"))
                        typTMS_CNPickupRequest.AutoPickup = CInt(.Item("AutoPickup"))
                        typTMS_CNPickupRequest.AutoDelivery = CInt(.Item("AutoDelivery"))
                        typTMS_CNPickupRequest.CubicWeight = CDbl(.Item("CubicWeight"))
                        typTMS_CNPickupRequest.ChargeWeight = CDbl(.Item("ChargeWeight"))
                        typTMS_CNPickupRequest.CubicOnForwardWeight = CDbl(.Item("CubicOnForwardWeight"))
                        typTMS_CNPickupRequest.ChargeOnForwardWeight = CDbl(.Item("ChargeOnForwardWeight"))
                        typTMS_CNPickupRequest.CustomerManAddress = CInt(.Item("CustomerManAddress"))
                        typTMS_CNPickupRequest.CustomerName = .Item("CustomerName").ToString
                        typTMS_CNPickupRequest.CustomerAddress = .Item("CustomerAddress").ToString
                        typTMS_CNPickupRequest.CustomerContactName = .Item("CustomerContactName").ToString
                        typTMS_CNPickupRequest.SalesmanID = CLng(.Item("SalesmanID"))
                        typTMS_CNPickupRequest.InvoiceID = CLng(.Item("InvoiceID"))
                        typTMS_CNPickupRequest.Forwarding_PreforwarderID = CLng(.Item("Forwarding_PreforwarderID"))
                        typTMS_CNPickupRequest.Forwarding_OnforwarderID = CLng(.Item("Forwarding_OnforwarderID"))
                        typTMS_CNPickupRequest.Forwarding_PreforwardingReference = .Item("Forwarding_PreforwardingReference").ToString
                        typTMS_CNPickupRequest.Forwarding_OnforwardingReference = .Item("Forwarding_OnforwardingReference").ToString
                        typTMS_CNPickupRequest.ConsignImported = CInt(.Item("ConsignImported"))
                        typTMS_CNPickupRequest.WebUserID = CLng(.Item("WebUserID"))
                        ' The SealNo column is read into the underscore member _SealNo, which the
                        ' insert and update SQL also write from.
                        typTMS_CNPickupRequest._SealNo = .Item("SealNo").ToString
                        If Not IsDBNull(.Item("PrintDate")) Then typTMS_CNPickupRequest.PrintDate = CDate(.Item("PrintDate"))
                        typTMS_CNPickupRequest.PrintCount = CInt(.Item("PrintCount"))
                        typTMS_CNPickupRequest.CategoryID = CLng(.Item("CategoryID"))
                        typTMS_CNPickupRequest.IsDamaged = CType(.Item("IsDamaged"), YesNoType)
                        typTMS_CNPickupRequest.IsShort = CType(.Item("IsShort"), YesNoType)
                    End With
                ' The query failed, so the connector's stored exception is reported rather than an
                ' exception from this method.
                Case TrueFalseErrorType.Error
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                        _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical)

            End Select

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' The caller cannot tell a missing row from a failed read except by checking the returned
        ' members, such as ID.
        Return typTMS_CNPickupRequest
    End Function

    ''' <summary>
    ''' Looks up the pickup/delivery area whose ID is SenderAreaID and copies its code, description,
    ''' depot, forwarding details and delivery zone into the sender-side members of the consignment.
    ''' </summary>
    Public Sub PopulateSenderArea(ByVal typConsignment As cls_TMS_Consignment)
        Try
            Dim sSQL As String = ""
            ' The numeric area ID is placed straight into the WHERE clause; an ID of 0 simply asks
            ' for an area with ID 0.
            sSQL = clsPickupDeliveryArea.GetSQL_PickupDeliveryArea(" WHERE ID = " & typConsignment.SenderAreaID, _typConnection)

            Dim typArea As cls_PickupDeliveryArea
            ' Takes row 0 of the area query, so the area lookup is expected to return at most one
            ' row per ID.
            typArea = clsPickupDeliveryArea.Populate_PickupDeliveryArea(_typConnection.dbcConnector.GetDataSet(sSQL), _typConnection, 0)

            typConsignment._SenderAreaCode = typArea.Code
            typConsignment._SenderAreaDescription = typArea.Description
            ' PickupDepotID comes from the area; GetTMS_CNPickupRequest checks it for 0 afterwards
            ' to decide whether the depot fallback is needed.
            typConsignment.PickupDepotID = typArea.DepotID

            ' The area's OnforwardFlag means preforwarding on the sender side;
            ' PopulateReceiverArea reads the same flag as onforwarding for the receiver.
            typConsignment._SenderAreaIsPreforwarding = (typArea.OnforwardFlag = YesNoType.Yes)
            typConsignment._SenderAreaPreForwarderID = typArea.OnforwarderID
            typConsignment._SenderAreaIsDepot = (typArea.DepotFlag = YesNoType.Yes)
            typConsignment._FromDeliveryZoneID = typArea.DeliveryZoneID
            typConsignment._FromDeliveryZoneCode = typArea._DeliveryZoneCode

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Loads a sender/receiver record by ID and makes it the consignment's receiver: name, contact,
    ''' address and area are copied, the receiver area details are filled, and, when a combo box is
    ''' given, the receiver's telephone numbers are listed in it.
    ''' </summary>
    Public Sub PopulateReceiver(ByVal lReceiverID As Long, ByVal typConsignment As cls_TMS_Consignment, ByRef cmbRecvTelephone As AdvancedTextBox.StdComboBox)
        Try

            ' Get the Receiver details and populate them. 
            Dim typSenderReceiver As cls_SenderReceiver
            ' Any exception from here on is caught below, leaving the consignment with whatever
            ' receiver members were already copied.
            typSenderReceiver = clsSenderReceiver.GetSenderReceiver(lReceiverID, _typConnection)
            typConsignment.ReceiverID = typSenderReceiver.ID
            typConsignment.ReceiverName = typSenderReceiver.Name
            typConsignment.ReceiverContactName = typSenderReceiver.ContactPerson

            typConsignment.ReceiverAddress = typSenderReceiver.Address
            ' The address ID is read from the address object just assigned, so ReceiverAddressID
            ' and ReceiverAddress always agree after this call.
            typConsignment.ReceiverAddressID = typConsignment.ReceiverAddress.ID
            ' Reset to 0 each time a stored receiver is picked.
            typConsignment.ReceiverManAddress = 0
            typConsignment.ReceiverAreaID = typSenderReceiver.PickupDeliveryAreaID

            ' Fills the receiver area members through the shared clsConsignment routine, which
            ' reads the ReceiverAreaID set just above.
            clsConsignment.PopulateReceiverArea(typConsignment, _typConnection)

            ' With no combo box the telephone list is skipped entirely, so ReceiverTelephoneNo
            ' keeps its previous value.
            If Not cmbRecvTelephone Is Nothing Then
                ' Cleared first so the numbers of a previously chosen receiver do not remain in
                ' the list.
                cmbRecvTelephone.Items.Clear()
                If Not IsNothing(typSenderReceiver.Telephone) Then
                    ' UBound of an empty array is -1, so a receiver with an empty telephone array
                    ' adds nothing; a Nothing array is skipped by the check above.
                    For i As Integer = 0 To UBound(typSenderReceiver.Telephone)
                        ' Each number costs one TELEPHONE_TYPE parameter lookup; only types whose
                        ' FlagField1 is 0 are shown, and a number of any other type is neither
                        ' listed nor used as the default.
                        If clsParamVar.GetClass(_typConnection, "TELEPHONE_TYPE", typSenderReceiver.Telephone(i).TelephoneTypeID, False).FlagField1 = 0 Then ' Check if it's a private number
                            cmbRecvTelephone.Items.Add(typSenderReceiver.Telephone(i).TelephoneNo)
                            ' If several listed numbers are marked default the last one wins; if
                            ' none is, ReceiverTelephoneNo is left unchanged.
                            If typSenderReceiver.Telephone(i).IsDefault = 1 Then typConsignment.ReceiverTelephoneNo = typSenderReceiver.Telephone(i).TelephoneNo
                        End If
                    Next i
                End If
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Same lookup as PopulateSenderArea but keyed on ReceiverAreaID and writing the receiver-side
    ''' and delivery depot members.
    ''' </summary>
    Public Sub PopulateReceiverArea(ByVal typConsignment As cls_TMS_Consignment)
        Try
            Dim sSQL As String = ""
            sSQL = clsPickupDeliveryArea.GetSQL_PickupDeliveryArea(" WHERE ID = " & typConsignment.ReceiverAreaID, _typConnection)

            Dim typArea As cls_PickupDeliveryArea
            typArea = clsPickupDeliveryArea.Populate_PickupDeliveryArea(_typConnection.dbcConnector.GetDataSet(sSQL), _typConnection, 0)

            typConsignment._ReceiverAreaCode = typArea.Code
            typConsignment._ReceiverAreaDescription = typArea.Description
            ' DeliveryDepotID comes from the area; a 0 here triggers the depot fallback in
            ' GetTMS_CNPickupRequest.
            typConsignment.DeliveryDepotID = typArea.DepotID
            ' The same OnforwardFlag that marks sender preforwarding marks receiver onforwarding
            ' here.
            typConsignment._ReceiverAreaIsOnforwarding = (typArea.OnforwardFlag = YesNoType.Yes)
            typConsignment._ReceiverAreaOnForwarderID = typArea.OnforwarderID
            typConsignment._ReceiverAreaIsDepot = (typArea.DepotFlag = YesNoType.Yes)
            ' The receiver area's delivery zone becomes the "to" zone, paired with the "from" zone
            ' set by PopulateSenderArea.
            typConsignment._ToDeliveryZoneID = typArea.DeliveryZoneID
            typConsignment._ToDeliveryZoneCode = typArea._DeliveryZoneCode

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Loads the debtor named by DebtorID, sets it as the consignment's Customer, then fetches that
    ''' customer's postal and operational addresses from their stored IDs.
    ''' </summary>
    Public Sub PopulateDebtor(ByVal typConsignment As cls_TMS_Consignment)
        Try
            Dim typDebtor As cls_Debtor

            Dim sSQL As String = ""
            ' DebtorID is placed straight into the WHERE clause; the trailing False is passed
            ' through unchanged to the debtor helpers.
            sSQL = clsDebtor.GetSQL_Debtor(" WHERE ID = " & typConsignment.DebtorID, _typConnection, False)
            typDebtor = clsDebtor.Populate_Debtor(_typConnection.dbcConnector.GetDataSet(sSQL), _typConnection, 0, False)
            ' Customer refers to the loaded debtor object, so the address calls in the With block
            ' act on that same object.
            typConsignment.Customer = typDebtor
            With typConsignment.Customer
                ' Each GetAddress call is given an address ID and the matching address member of
                ' the customer to load it into; the postal and operational addresses are fetched
                ' separately.
                clsAddress.GetAddress(_typConnection, .PostalAddressID, .PostalAddress)
                clsAddress.GetAddress(_typConnection, .OperationalAddressID, .OperationalAddress)
            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Chooses the transport mode and applies it. The JOB_REFERENCE_MAPPING parameters for this
    ''' debtor (NumField1 = DebtorID) are searched for the first whose Code occurs anywhere in
    ''' Job_Reference; if one matches, its NumField2 is used instead of lTransportModeID. Returns
    ''' True unless an exception is raised.
    ''' </summary>
    Public Function SetTransportMode(ByRef typConsignment As cls_TMS_Consignment, ByVal lTransportModeID As Long) As Boolean
        Try
            'Get Job Reference Mapping
            Dim sjobref As String = typConsignment.Job_Reference
            ' Example: Job_Reference "ABC-1234" and a mapping with Code "ABC" and NumField2 5 give
            ' transport mode 5 whatever was passed in; if several codes occur in the reference,
            ' the first in list order wins.
            Dim Paramtemp As ManageParameters.cls_Param = clsParamVar.GetParamList_Condition(_typConnection, "JOB_REFERENCE_MAPPING", " NumField1 = " & typConsignment.DebtorID).Where(Function(x) sjobref.Contains(x.Code)).FirstOrDefault
            ' No mapping matched, or the debtor has none, so the caller's mode ID is kept.
            If Paramtemp Is Nothing Then
                PopulateTransportMode(typConsignment, lTransportModeID)
            Else
                PopulateTransportMode(typConsignment, Paramtemp.NumField2)
            End If
            Return True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sets TransportModeID and the values derived from it. A positive ID reads the TRANSPORT_MODE
    ''' parameter: FlagField1 = 1 turns on ignoring lines for pricing, Code becomes the mode code
    ''' and NumField1 the extra charge ID.
    ''' </summary>
    Public Sub PopulateTransportMode(ByRef typConsignment As cls_TMS_Consignment, ByVal lTransportModeID As Long)
        Try
            With typConsignment
                .TransportModeID = lTransportModeID
                ' Zero or a negative ID means no mode; the else branch clears every derived member
                ' so values left from an earlier mode do not remain.
                If .TransportModeID > 0 Then
                    Dim paramVar As ManageParameters.cls_Param = clsParamVar.GetClass(_typConnection, "TRANSPORT_MODE", .TransportModeID, False)
                    ._TransportMode_IgnoreLinesForPricing = (paramVar.FlagField1 = 1)
                    ._TransportModeCode = paramVar.Code
                    ._TransportMode_ExtraChargeID = paramVar.NumField1
                Else
                    ._TransportMode_IgnoreLinesForPricing = False
                    ._TransportModeCode = ""
                    ._TransportMode_ExtraChargeID = 0
                End If
            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region "Update"
    ''' <summary>
    ''' Saves an existing request: sender address, receiver address, header row and then the lines,
    ''' stopping at the first failed step. With bInTransaction False this method opens, commits or
    ''' rolls back its own transaction; with True the caller owns it, and a failure only returns
    ''' False, leaving the rollback to the caller.
    ''' </summary>
    Public Function UpdateTMS_CNPickupRequest(ByVal typTMS_CNPickupRequest As cls_TMS_Consignment, Optional ByVal bInTransaction As Boolean = False) As Boolean

        ' Stays False unless every step below succeeds, so any exception also gives False.
        Dim bSuccess As Boolean = False

        Try
            Dim sSQL As String = ""
            Dim bIsOK As Boolean
            ' Line saving is delegated to a line helper that shares this connection and therefore
            ' the same open transaction.
            Dim clsRequestLine As New clsCNPickupRequestLine(_typConnection)
            'Begin a new transaction
            If Not bInTransaction Then
                ' The BeginTransaction result is not checked here; the later steps run regardless
                ' of it.
                _typConnection.dbcConnector.BeginTransaction()
            End If

            'Save the sender and receiver addresses

            typTMS_CNPickupRequest.SenderAddressID = clsAddress.SaveAddress(typTMS_CNPickupRequest.SenderAddress, _typConnection)
            ' SaveAddress returns the address ID, with -1 or lower meaning failure; bIsOK starts
            ' as False, so a returned -1 keeps it False and skips every step that follows.
            If (typTMS_CNPickupRequest.SenderAddressID > -1) Then bIsOK = True

            If bIsOK Then

                ' The receiver address is saved only after the sender address succeeded.
                typTMS_CNPickupRequest.ReceiverAddressID = clsAddress.SaveAddress(typTMS_CNPickupRequest.ReceiverAddress, _typConnection)

                bIsOK = (typTMS_CNPickupRequest.ReceiverAddressID > -1)
            End If
            'Update the header
            If bIsOK Then
                'Generate the SQL and execute

                sSQL = sSQL & GetSQL_Update_TMS_CNPickupRequest(typTMS_CNPickupRequest) & vbCrLf

                ' ExecTransaction runs the statement inside the currently open transaction and
                ' reports success as a Boolean.
                bIsOK = _typConnection.dbcConnector.ExecTransaction(sSQL)
            End If
            'Update lines
            If bIsOK Then bIsOK = clsRequestLine.SavePickupLines(typTMS_CNPickupRequest)

            'Commit the transaction
            If Not bInTransaction Then
                ' A failed commit turns bIsOK False and leads into the rollback below.
                If bIsOK Then bIsOK = _typConnection.dbcConnector.CommitTransaction()

                ' Rolls back when any step, including the commit, failed; the connector's
                ' exception is reported only when one was recorded.
                If Not bIsOK Then
                    _typConnection.dbcConnector.RollbackTransaction()
                    If Not _typConnection.dbcConnector.GetErrorException Is Nothing Then
                        _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                        _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    End If
                End If
            End If
            ' In caller-owned mode this is the only signal of failure, since nothing was rolled
            ' back.
            bSuccess = bIsOK
        Catch ex As Exception
            ' An exception rolls back only a transaction this method opened.
            If Not bInTransaction Then _typConnection.dbcConnector.RollbackTransaction()
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess

    End Function

#End Region

#Region "Insert"
    ''' <summary>
    ''' Creates a new request: saves both addresses, inserts the header, marks a reserved
    ''' consignment number as used, saves the lines, generates the consignment number on the server
    ''' and reads it back. bUseTransaction True means the caller already holds the transaction; then
    ''' nothing is committed or rolled back here and a failure only returns False.
    ''' </summary>
    Public Function InsertTMS_CNPickupRequest(ByVal typTMS_CNPickupRequest As cls_TMS_Consignment, _
                                              Optional ByVal bUseTransaction As Boolean = False) As Boolean
        ' Starts False, so bIsOk becomes True only once the sender address is saved.
        Dim bIsOk As Boolean
        Try
            Dim sSQL As String = ""
            Dim clsRequestLine As New clsCNPickupRequestLine(_typConnection)
            With typTMS_CNPickupRequest
                ' The BeginTransaction result is not checked here; the later steps run regardless
                ' of it.
                If bUseTransaction = False Then _typConnection.dbcConnector.BeginTransaction()

                .SenderAddressID = clsAddress.SaveAddress(.SenderAddress, _typConnection)
                ' A returned address ID of -1 or lower counts as failure and skips every later
                ' step.
                If (.SenderAddressID > -1) Then bIsOk = True

                If bIsOk = True Then
                    ' The receiver address is saved only after the sender address succeeded.
                    .ReceiverAddressID = clsAddress.SaveAddress(.ReceiverAddress, _typConnection)
                    bIsOk = (.ReceiverAddressID > -1)
                End If

                If bIsOk = True Then
                    ' Passing "" as the number SQL makes the insert write the object's current
                    ' Consignment_Number as a quoted string; the real number is written by the
                    ' UPDATE further down.
                    sSQL = sSQL & GetSQL_Insert_TMS_CNPickupRequest(typTMS_CNPickupRequest, "")
                    bIsOk = _typConnection.dbcConnector.ExecTransaction(sSQL)
                End If

                ' Every later step needs the new row's ID: the register update, the line save, the
                ' number UPDATE and the read-back all use .ID.
                If bIsOk Then
                    'Do post insert stuff.
                    .ID = _typConnection.dbcConnector.Identity
                    ' A reserved number (register ID above 0) is marked Used and linked to the new
                    ' ID; with no reservation this step is skipped and bIsOk keeps its value.
                    If ._CNRegisterID > 0 Then bIsOk = clsConsignmentNumber.UpdateConsignmentNumberStatus(._CNRegisterID, eConsignmentNumberStatus.Used, .ID, _typConnection, True)
                End If

                ' Lines are saved only once the header row and its ID exist.
                If bIsOk Then bIsOk = clsRequestLine.SavePickupLines(typTMS_CNPickupRequest)

                If bIsOk Then
                    'Get a Consignment Number from the Numbers parameter type.
                    sSQL = "DECLARE @ConsignmentNo AS Varchar(50) " & vbCrLf
                    ' GenerateNumber must return SQL text, not a finished number, because its
                    ' result is embedded as a parenthesised expression assigned to @ConsignmentNo,
                    ' so the number is produced on the server inside the same transaction.
                    sSQL = sSQL & " SET @ConsignmentNo = (" & clsCommonFunctions.GenerateNumber(_typConnection, "CN_PICKUP_REQUEST", "", "", True, "", 0, False) & ")" & vbCrLf

                    sSQL = sSQL & " UPDATE TMS_CNPickupRequest "
                    sSQL = sSQL & "   SET Consignment_Number = @ConsignmentNo "

                    ' Example: with _DefaultReference True and a reference of "  ", the trimmed
                    ' reference is empty, so Consignment_Reference is set to the same generated
                    ' number; any non-blank reference is kept.
                    If ._DefaultReference And .Consignment_Reference.Trim = "" Then
                        sSQL = sSQL & "   , Consignment_Reference = @ConsignmentNo "
                    End If
                    ' The DECLARE, SET and UPDATE go to the server as one batch, since
                    ' @ConsignmentNo exists only within it.
                    sSQL = sSQL & " WHERE ID = " & typTMS_CNPickupRequest.ID & vbCrLf
                    bIsOk = _typConnection.dbcConnector.ExecTransaction(sSQL)
                End If

                If bIsOk Then
                    'Fetch the consignment number from the database to set the correct value before continuing
                    .Consignment_Number = GetConsignmentNo(.ID)
                End If

                If bUseTransaction = False Then
                    ' A failed commit turns bIsOk False and leads into the rollback below.
                    If bIsOk = True Then bIsOk = _typConnection.dbcConnector.CommitTransaction()

                    ' On failure in self-owned mode the whole insert is rolled back, including the
                    ' addresses, lines and register change.
                    If bIsOk = False Then
                        _typConnection.dbcConnector.RollbackTransaction()
                        _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                            _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        ' In caller-owned mode a failure falls through to the final Return with
                        ' bIsOk False and no rollback.
                        Return bIsOk
                    End If
                End If
            End With

        Catch ex As Exception
            ' An exception rolls back only a transaction this method opened.
            If bUseTransaction = False Then _typConnection.dbcConnector.RollbackTransaction()

            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
        Return bIsOk
    End Function

    ''' <summary>
    ''' Reads Consignment_Number for one ID; returns "" when the row is missing, the query fails or
    ''' an exception occurs.
    ''' </summary>
    Private Function GetConsignmentNo(ByVal lConsignmentID As Long) As String
        Dim sJobRef As String = ""
        Try
            Dim sSQL As String = ""
            sSQL = "SELECT [Consignment_Number] FROM TMS_CNPickupRequest WHERE [ID] = " & lConsignmentID

            With _typConnection.dbcConnector
                ' The query runs on the same connector, so inside InsertTMS_CNPickupRequest it
                ' happens before the commit.
                Dim dtsTemp As DataSet = .GetDataSet(sSQL)
                Select Case .DatasetIsEmpty(dtsTemp)
                    Case TrueFalseErrorType.True

                    Case TrueFalseErrorType.False
                        sJobRef = dtsTemp.Tables(0).Rows(0).Item("Consignment_Number").ToString

                    Case TrueFalseErrorType.Error
                        _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                            .GetErrorException, MsgBoxStyle.Critical)
                End Select
            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sJobRef
    End Function
#End Region

#Region "Delete"

#End Region

#Region "SQL"
    ''' <summary>
    ''' Builds the INSERT for one request. The VALUES list must stay in the same order as the column
    ''' list, one value per column, and a new column also has to be added to the SELECT, the update
    ''' SQL and Populate_TMS_CNPickupRequest.
    ''' </summary>
    Public Function GetSQL_Insert_TMS_CNPickupRequest(ByVal typTMS_CNPickupRequest As cls_TMS_Consignment, Optional ByVal sConsignmentNoSQL As String = "") As String
        Dim sSQL As String = ""
        Try

            With typTMS_CNPickupRequest
                sSQL = " INSERT INTO [TMS_CNPickupRequest] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [Consignment_Number] "
                sSQL = sSQL & ", [Consignment_Reference] "
                sSQL = sSQL & ", [Consignment_Date] "
                sSQL = sSQL & ", [DebtorID] "
                sSQL = sSQL & ", [CustomerReference] "
                sSQL = sSQL & ", [SenderID] "
                sSQL = sSQL & ", [SenderAddressID] "
                sSQL = sSQL & ", [SenderManAddress] "
                sSQL = sSQL & ", [SenderName] "
                sSQL = sSQL & ", [SenderContactName] "
                sSQL = sSQL & ", [SenderTelephoneNo] "
                sSQL = sSQL & ", [SenderAreaID] "
                sSQL = sSQL & ", [PickupFlag] "
                sSQL = sSQL & ", [PickupDate] "
                sSQL = sSQL & ", [PickupTimeFrom] "
                sSQL = sSQL & ", [PickupTimeTo] "
                sSQL = sSQL & ", [ReceiverID] "
                sSQL = sSQL & ", [ReceiverAddressID] "
                sSQL = sSQL & ", [ReceiverManAddress] "
                sSQL = sSQL & ", [ReceiverName] "
                sSQL = sSQL & ", [ReceiverContactName] "
                sSQL = sSQL & ", [ReceiverAreaID] "
                sSQL = sSQL & ", [ReceiverTelephoneNo] "
                sSQL = sSQL & ", [DeliveryFlag] "
                sSQL = sSQL & ", [DeliveryDate] "
                sSQL = sSQL & ", [DeliveryTimeFrom] "
                sSQL = sSQL & ", [DeliveryTimeTo] "
                sSQL = sSQL & ", [ActualDeliveryDate] "
                sSQL = sSQL & ", [ActualDeliveryTime] "
                sSQL = sSQL & ", [PhysicalStatusID] "
                sSQL = sSQL & ", [Instructions] "
                sSQL = sSQL & ", [FreightTypeID] "
                sSQL = sSQL & ", [PrintedFlag] "
                sSQL = sSQL & ", [PODRequiredFlag] "
                sSQL = sSQL & ", [TransportModeID] "
                sSQL = sSQL & ", [ChargeZoneID] "
                sSQL = sSQL & ", [EnteredByID] "
                sSQL = sSQL & ", [SubTotal] "
                sSQL = sSQL & ", [ExtraCharges] "
                sSQL = sSQL & ", [Tax] "
                sSQL = sSQL & ", [Total] "
                sSQL = sSQL & ", [Note] "
                sSQL = sSQL & ", [InsurerOfGoods] "
                sSQL = sSQL & ", [InsuredValue] "
                sSQL = sSQL & ", [DGClassID] "
                sSQL = sSQL & ", [DGSubClassID] "
                sSQL = sSQL & ", [DGUNIDNumber] "
                sSQL = sSQL & ", [DGShippingDesc] "
                sSQL = sSQL & ", [DGPackGroupID] "
                sSQL = sSQL & ", [LastUpdated] "
                sSQL = sSQL & ", [LastUserID] "
                sSQL = sSQL & ", [OverrideSubTotal] "
                sSQL = sSQL & ", [OrgSubTotal] "
                sSQL = sSQL & ", [DateEntered] "
                sSQL = sSQL & ", [AutoPickup] "
                sSQL = sSQL & ", [AutoDelivery] "
                sSQL = sSQL & ", [CubicWeight] "
                sSQL = sSQL & ", [ChargeWeight] "
                sSQL = sSQL & ", [CubicOnForwardWeight] "
                sSQL = sSQL & ", [ChargeOnForwardWeight] "
                sSQL = sSQL & ", [CustomerManAddress] "
                sSQL = sSQL & ", [CustomerName] "
                sSQL = sSQL & ", [CustomerAddress] "
                sSQL = sSQL & ", [CustomerContactName] "
                sSQL = sSQL & ", [SalesmanID] "
                sSQL = sSQL & ", [InvoiceID] "
                sSQL = sSQL & ", [Forwarding_PreforwarderID] "
                sSQL = sSQL & ", [Forwarding_OnforwarderID] "
                sSQL = sSQL & ", [Forwarding_PreforwardingReference] "
                sSQL = sSQL & ", [Forwarding_OnforwardingReference] "
                sSQL = sSQL & ", [ConsignImported] "
                sSQL = sSQL & ", [WebUserID] "
                sSQL = sSQL & ", [SealNo] "
                sSQL = sSQL & ", [PrintDate] "
                sSQL = sSQL & ", [PrintCount] "
                sSQL = sSQL & ", [CategoryID] "
                sSQL = sSQL & ", [IsDamaged] "
                sSQL = sSQL & ", [IsShort] "
                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "

                ' A non-empty sConsignmentNoSQL is inserted as raw SQL (for example a subquery)
                ' instead of a quoted literal of Consignment_Number.
                If sConsignmentNoSQL.Length > 0 Then
                    sSQL = sSQL & "  " & sConsignmentNoSQL
                Else
                    sSQL = sSQL & "  " & _typConnection.dbcConnector.Str2SQL(.Consignment_Number)
                End If

                ' Likewise, a non-empty _Consignment_ReferenceSQL on the object is written
                ' unquoted in place of the reference string.
                If ._Consignment_ReferenceSQL.Length > 0 Then
                    sSQL = sSQL & ", " & ._Consignment_ReferenceSQL
                Else
                    sSQL = sSQL & ", " & _typConnection.dbcConnector.Str2SQL(.Consignment_Reference)
                End If


                ' Date2SQL converts each date member into SQL text; every date column goes through
                ' it, whether or not the member was set.
                sSQL = sSQL & ", " & _typConnection.dbcConnector.Date2SQL(.Consignment_Date)
                ' Numeric members are joined in by VB's string conversion with no quoting.
                sSQL = sSQL & ", " & .DebtorID
                sSQL = sSQL & ", " & _typConnection.dbcConnector.Str2SQL(.CustomerReference)
                sSQL = sSQL & ", " & .SenderID
                sSQL = sSQL & ", " & .SenderAddressID
                sSQL = sSQL & ", " & .SenderManAddress
                sSQL = sSQL & ", " & _typConnection.dbcConnector.Str2SQL(.SenderName)
                sSQL = sSQL & ", " & _typConnection.dbcConnector.Str2SQL(.SenderContactName)
                sSQL = sSQL & ", " & _typConnection.dbcConnector.Str2SQL(.SenderTelephoneNo)
                sSQL = sSQL & ", " & .SenderAreaID
                sSQL = sSQL & ", " & .PickupFlag
                sSQL = sSQL & ", " & _typConnection.dbcConnector.Date2SQL(.PickupDate)
                sSQL = sSQL & ", " & _typConnection.dbcConnector.Date2SQL(.PickupTimeFrom)
                sSQL = sSQL & ", " & _typConnection.dbcConnector.Date2SQL(.PickupTimeTo)
                sSQL = sSQL & ", " & .ReceiverID
                sSQL = sSQL & ", " & .ReceiverAddressID
                sSQL = sSQL & ", " & .ReceiverManAddress
                sSQL = sSQL & ", " & _typConnection.dbcConnector.Str2SQL(.ReceiverName)
                sSQL = sSQL & ", " & _typConnection.dbcConnector.Str2SQL(.ReceiverContactName)
                sSQL = sSQL & ", " & .ReceiverAreaID
                sSQL = sSQL & ", " & _typConnection.dbcConnector.Str2SQL(.ReceiverTelephoneNo)
                sSQL = sSQL & ", " & .DeliveryFlag
                sSQL = sSQL & ", " & _typConnection.dbcConnector.Date2SQL(.DeliveryDate)
                sSQL = sSQL & ", " & _typConnection.dbcConnector.Date2SQL(.DeliveryTimeFrom)
                sSQL = sSQL & ", " & _typConnection.dbcConnector.Date2SQL(.DeliveryTimeTo)
                sSQL = sSQL & ", " & _typConnection.dbcConnector.Date2SQL(.ActualDeliveryDate)
                sSQL = sSQL & ", " & _typConnection.dbcConnector.Date2SQL(.ActualDeliveryTime)
                sSQL = sSQL & ", " & .PhysicalStatusID
                sSQL = sSQL & ", " & _typConnection.dbcConnector.Str2SQL(.Instructions)
                sSQL = sSQL & ", " & .FreightTypeID
                sSQL = sSQL & ", " & .PrintedFlag
                sSQL = sSQL & ", " & .PODRequiredFlag
                sSQL = sSQL & ", " & .TransportModeID
                sSQL = sSQL & ", " & .ChargeZoneID
                sSQL = sSQL & ", " & .EnteredByID
                sSQL = sSQL & ", " & .SubTotal
                sSQL = sSQL & ", " & .ExtraCharges
                sSQL = sSQL & ", " & .Tax
                sSQL = sSQL & ", " & .Total
                sSQL = sSQL & ", " & _typConnection.dbcConnector.Str2SQL(.Note)
                sSQL = sSQL & ", " & _typConnection.dbcConnector.Str2SQL(.InsurerOfGoods)
                sSQL = sSQL & ", " & .InsuredValue
                sSQL = sSQL & ", " & .DGClassID
                sSQL = sSQL & ", " & .DGSubClassID
                sSQL = sSQL & ", " & _typConnection.dbcConnector.Str2SQL(.DGUNIDNumber)
                sSQL = sSQL & ", " & _typConnection.dbcConnector.Str2SQL(.DGShippingDesc)
                sSQL = sSQL & ", " & .DGPackGroupID
                ' LastUpdated is always the server time at insert; the object's LastUpdated member
                ' is ignored.
                sSQL = sSQL & ", getdate() "
                sSQL = sSQL & ", " & .LastUserID
                ' The & operator turns a YesNoType member into its underlying number, the same
                ' number Populate casts back with CType.
                sSQL = sSQL & ", " & .OverrideSubTotal
                sSQL = sSQL & ", " & .OrgSubTotal
                ' DateEntered is also the server time at insert; the update SQL never writes this
                ' column, so it keeps the creation time.
                sSQL = sSQL & ", getdate() "
                sSQL = sSQL & ", " & .AutoPickup
                sSQL = sSQL & ", " & .AutoDelivery
                sSQL = sSQL & ", " & .CubicWeight
                sSQL = sSQL & ", " & .ChargeWeight
                sSQL = sSQL & ", " & .CubicOnForwardWeight
                sSQL = sSQL & ", " & .ChargeOnForwardWeight
                sSQL = sSQL & ", " & .CustomerManAddress
                sSQL = sSQL & ", " & _typConnection.dbcConnector.Str2SQL(.CustomerName)
                sSQL = sSQL & ", " & _typConnection.dbcConnector.Str2SQL(.CustomerAddress)
                sSQL = sSQL & ", " & _typConnection.dbcConnector.Str2SQL(.CustomerContactName)
                sSQL = sSQL & ", " & .SalesmanID
                sSQL = sSQL & ", " & .InvoiceID
                sSQL = sSQL & ", " & .Forwarding_PreforwarderID
                sSQL = sSQL & ", " & .Forwarding_OnforwarderID
                sSQL = sSQL & ", " & _typConnection.dbcConnector.Str2SQL(.Forwarding_PreforwardingReference)
                sSQL = sSQL & ", " & _typConnection.dbcConnector.Str2SQL(.Forwarding_OnforwardingReference)
                sSQL = sSQL & ", " & .ConsignImported
                sSQL = sSQL & ", " & .WebUserID
                sSQL = sSQL & ", " & _typConnection.dbcConnector.Str2SQL(._SealNo)
                sSQL = sSQL & ", " & _typConnection.dbcConnector.Date2SQL(.PrintDate)
                sSQL = sSQL & ", " & .PrintCount
                sSQL = sSQL & ", " & .CategoryID
                ' IsDamaged and IsShort are written as their enum numbers, as OverrideSubTotal is.
                sSQL = sSQL & ", " & .IsDamaged
                sSQL = sSQL & ", " & .IsShort
                sSQL = sSQL & " ) "
            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' On an exception this returns whatever text was built so far, possibly an incomplete
        ' statement.
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds the UPDATE for the row whose ID matches the object. Consignment_Number, EnteredByID
    ''' and DateEntered are not in the SET list, so an update never changes the generated number,
    ''' who entered the request or when.
    ''' </summary>
    Public Function GetSQL_Update_TMS_CNPickupRequest(ByVal typTMS_CNPickupRequest As cls_TMS_Consignment) As String
        Dim sSQL As String = ""
        Try

            With typTMS_CNPickupRequest
                sSQL = " UPDATE [TMS_CNPickupRequest] "
                sSQL = sSQL & " SET "
                ' The reference is always written as a quoted literal; the
                ' _Consignment_ReferenceSQL option exists only on insert.
                sSQL = sSQL & "  [Consignment_Reference] = " & _typConnection.dbcConnector.Str2SQL(.Consignment_Reference)
                sSQL = sSQL & ", [Consignment_Date] = " & _typConnection.dbcConnector.Date2SQL(.Consignment_Date)
                sSQL = sSQL & ", [DebtorID] = " & .DebtorID
                sSQL = sSQL & ", [CustomerReference] = " & _typConnection.dbcConnector.Str2SQL(.CustomerReference)
                sSQL = sSQL & ", [SenderID] = " & .SenderID
                sSQL = sSQL & ", [SenderAddressID] = " & .SenderAddressID
                sSQL = sSQL & ", [SenderManAddress] = " & .SenderManAddress
                sSQL = sSQL & ", [SenderName] = " & _typConnection.dbcConnector.Str2SQL(.SenderName)
                sSQL = sSQL & ", [SenderContactName] = " & _typConnection.dbcConnector.Str2SQL(.SenderContactName)
                sSQL = sSQL & ", [SenderTelephoneNo] = " & _typConnection.dbcConnector.Str2SQL(.SenderTelephoneNo)
                sSQL = sSQL & ", [SenderAreaID] = " & .SenderAreaID
                sSQL = sSQL & ", [PickupFlag] = " & .PickupFlag
                sSQL = sSQL & ", [PickupDate] = " & _typConnection.dbcConnector.Date2SQL(.PickupDate)
                sSQL = sSQL & ", [PickupTimeFrom] = " & _typConnection.dbcConnector.Date2SQL(.PickupTimeFrom)
                sSQL = sSQL & ", [PickupTimeTo] = " & _typConnection.dbcConnector.Date2SQL(.PickupTimeTo)
                sSQL = sSQL & ", [ReceiverID] = " & .ReceiverID
                sSQL = sSQL & ", [ReceiverAddressID] = " & .ReceiverAddressID
                sSQL = sSQL & ", [ReceiverManAddress] = " & .ReceiverManAddress
                sSQL = sSQL & ", [ReceiverName] = " & _typConnection.dbcConnector.Str2SQL(.ReceiverName)
                sSQL = sSQL & ", [ReceiverContactName] = " & _typConnection.dbcConnector.Str2SQL(.ReceiverContactName)
                sSQL = sSQL & ", [ReceiverAreaID] = " & .ReceiverAreaID
                sSQL = sSQL & ", [ReceiverTelephoneNo] = " & _typConnection.dbcConnector.Str2SQL(.ReceiverTelephoneNo)
                sSQL = sSQL & ", [DeliveryFlag] = " & .DeliveryFlag
                sSQL = sSQL & ", [DeliveryDate] = " & _typConnection.dbcConnector.Date2SQL(.DeliveryDate)
                sSQL = sSQL & ", [DeliveryTimeFrom] = " & _typConnection.dbcConnector.Date2SQL(.DeliveryTimeFrom)
                sSQL = sSQL & ", [DeliveryTimeTo] = " & _typConnection.dbcConnector.Date2SQL(.DeliveryTimeTo)
                sSQL = sSQL & ", [ActualDeliveryDate] = " & _typConnection.dbcConnector.Date2SQL(.ActualDeliveryDate)
                sSQL = sSQL & ", [ActualDeliveryTime] = " & _typConnection.dbcConnector.Date2SQL(.ActualDeliveryTime)
                sSQL = sSQL & ", [PhysicalStatusID] = " & .PhysicalStatusID
                sSQL = sSQL & ", [Instructions] = " & _typConnection.dbcConnector.Str2SQL(.Instructions)
                sSQL = sSQL & ", [FreightTypeID] = " & .FreightTypeID
                sSQL = sSQL & ", [PrintedFlag] = " & .PrintedFlag
                sSQL = sSQL & ", [PODRequiredFlag] = " & .PODRequiredFlag
                sSQL = sSQL & ", [TransportModeID] = " & .TransportModeID
                sSQL = sSQL & ", [ChargeZoneID] = " & .ChargeZoneID
                sSQL = sSQL & ", [SubTotal] = " & .SubTotal
                sSQL = sSQL & ", [ExtraCharges] = " & .ExtraCharges
                sSQL = sSQL & ", [Tax] = " & .Tax
                sSQL = sSQL & ", [Total] = " & .Total
                sSQL = sSQL & ", [Note] = " & _typConnection.dbcConnector.Str2SQL(.Note)
                sSQL = sSQL & ", [InsurerOfGoods] = " & _typConnection.dbcConnector.Str2SQL(.InsurerOfGoods)
                sSQL = sSQL & ", [InsuredValue] = " & .InsuredValue
                sSQL = sSQL & ", [DGClassID] = " & .DGClassID
                sSQL = sSQL & ", [DGSubClassID] = " & .DGSubClassID
                sSQL = sSQL & ", [DGUNIDNumber] = " & _typConnection.dbcConnector.Str2SQL(.DGUNIDNumber)
                sSQL = sSQL & ", [DGShippingDesc] = " & _typConnection.dbcConnector.Str2SQL(.DGShippingDesc)
                sSQL = sSQL & ", [DGPackGroupID] = " & .DGPackGroupID
                ' LastUpdated is set to the server time on every update.
                sSQL = sSQL & ", [LastUpdated] = getdate() "
                sSQL = sSQL & ", [LastUserID] = " & .LastUserID
                sSQL = sSQL & ", [OverrideSubTotal] = " & .OverrideSubTotal
                sSQL = sSQL & ", [OrgSubTotal] = " & .OrgSubTotal
                sSQL = sSQL & ", [AutoPickup] = " & .AutoPickup
                sSQL = sSQL & ", [AutoDelivery] = " & .AutoDelivery
                sSQL = sSQL & ", [CubicWeight] = " & .CubicWeight
                sSQL = sSQL & ", [ChargeWeight] = " & .ChargeWeight
                sSQL = sSQL & ", [CubicOnForwardWeight] = " & .CubicOnForwardWeight
                sSQL = sSQL & ", [ChargeOnForwardWeight] = " & .ChargeOnForwardWeight
                sSQL = sSQL & ", [CustomerManAddress] = " & .CustomerManAddress
                sSQL = sSQL & ", [CustomerName] = " & _typConnection.dbcConnector.Str2SQL(.CustomerName)
                sSQL = sSQL & ", [CustomerAddress] = " & _typConnection.dbcConnector.Str2SQL(.CustomerAddress)
                sSQL = sSQL & ", [CustomerContactName] = " & _typConnection.dbcConnector.Str2SQL(.CustomerContactName)
                sSQL = sSQL & ", [SalesmanID] = " & .SalesmanID
                sSQL = sSQL & ", [InvoiceID] = " & .InvoiceID
                sSQL = sSQL & ", [Forwarding_PreforwarderID] = " & .Forwarding_PreforwarderID
                sSQL = sSQL & ", [Forwarding_OnforwarderID] = " & .Forwarding_OnforwarderID
                sSQL = sSQL & ", [Forwarding_PreforwardingReference] = " & _typConnection.dbcConnector.Str2SQL(.Forwarding_PreforwardingReference)
                sSQL = sSQL & ", [Forwarding_OnforwardingReference] = " & _typConnection.dbcConnector.Str2SQL(.Forwarding_OnforwardingReference)
                sSQL = sSQL & ", [ConsignImported] = " & .ConsignImported
                sSQL = sSQL & ", [WebUserID] = " & .WebUserID
                sSQL = sSQL & ", [SealNo] = " & _typConnection.dbcConnector.Str2SQL(._SealNo)
                sSQL = sSQL & ", [PrintDate] = " & _typConnection.dbcConnector.Date2SQL(.PrintDate)
                sSQL = sSQL & ", [PrintCount] = " & .PrintCount
                sSQL = sSQL & ", [CategoryID] = " & .CategoryID
                sSQL = sSQL & ", [IsDamaged] = " & .IsDamaged
                sSQL = sSQL & ", [IsShort] = " & .IsShort
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                ' An ID of 0 (a never-inserted object) produces WHERE [ID] = 0 and updates
                ' whichever row, if any, has that ID.
                sSQL = sSQL & .ID

            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Returns a DELETE keyed on the object's ID as text only; the caller decides where and when to
    ''' run it.
    ''' </summary>
    Public Function GetSQL_Delete_TMS_CNPickupRequest(ByVal typTMS_CNPickupRequest As cls_TMS_Consignment) As String
        Dim sSQL As String = ""
        Try

            'We use field ID to do the search.

            sSQL = " DELETE [TMS_CNPickupRequest] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [ID] = " & typTMS_CNPickupRequest.ID

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Returns the SELECT of every column Populate_TMS_CNPickupRequest reads, with sCondition
    ''' appended as given. The condition must carry its own leading space and keyword, for example "
    ''' WHERE [ID] = 42"; an empty condition selects every row.
    ''' </summary>
    Public Function GetSQL_TMS_CNPickupRequest(Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try

            sSQL = " SELECT "
            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [Consignment_Number] "
            sSQL = sSQL & ", [Consignment_Reference] "
            sSQL = sSQL & ", [Consignment_Date] "
            sSQL = sSQL & ", [DebtorID] "
            sSQL = sSQL & ", [CustomerReference] "
            sSQL = sSQL & ", [SenderID] "
            sSQL = sSQL & ", [SenderAddressID] "
            sSQL = sSQL & ", [SenderManAddress] "
            sSQL = sSQL & ", [SenderName] "
            sSQL = sSQL & ", [SenderContactName] "
            sSQL = sSQL & ", [SenderTelephoneNo] "
            sSQL = sSQL & ", [SenderAreaID] "
            sSQL = sSQL & ", [PickupFlag] "
            sSQL = sSQL & ", [PickupDate] "
            sSQL = sSQL & ", [PickupTimeFrom] "
            sSQL = sSQL & ", [PickupTimeTo] "
            sSQL = sSQL & ", [ReceiverID] "
            sSQL = sSQL & ", [ReceiverAddressID] "
            sSQL = sSQL & ", [ReceiverManAddress] "
            sSQL = sSQL & ", [ReceiverName] "
            sSQL = sSQL & ", [ReceiverContactName] "
            sSQL = sSQL & ", [ReceiverAreaID] "
            sSQL = sSQL & ", [ReceiverTelephoneNo] "
            sSQL = sSQL & ", [DeliveryFlag] "
            sSQL = sSQL & ", [DeliveryDate] "
            sSQL = sSQL & ", [DeliveryTimeFrom] "
            sSQL = sSQL & ", [DeliveryTimeTo] "
            sSQL = sSQL & ", [ActualDeliveryDate] "
            sSQL = sSQL & ", [ActualDeliveryTime] "
            sSQL = sSQL & ", [PhysicalStatusID] "
            sSQL = sSQL & ", [Instructions] "
            sSQL = sSQL & ", [FreightTypeID] "
            sSQL = sSQL & ", [PrintedFlag] "
            sSQL = sSQL & ", [PODRequiredFlag] "
            sSQL = sSQL & ", [TransportModeID] "
            sSQL = sSQL & ", [ChargeZoneID] "
            sSQL = sSQL & ", [EnteredByID] "
            sSQL = sSQL & ", [SubTotal] "
            sSQL = sSQL & ", [ExtraCharges] "
            sSQL = sSQL & ", [Tax] "
            sSQL = sSQL & ", [Total] "
            sSQL = sSQL & ", [Note] "
            sSQL = sSQL & ", [InsurerOfGoods] "
            sSQL = sSQL & ", [InsuredValue] "
            sSQL = sSQL & ", [DGClassID] "
            sSQL = sSQL & ", [DGSubClassID] "
            sSQL = sSQL & ", [DGUNIDNumber] "
            sSQL = sSQL & ", [DGShippingDesc] "
            sSQL = sSQL & ", [DGPackGroupID] "
            sSQL = sSQL & ", [LastUpdated] "
            sSQL = sSQL & ", [LastUserID] "
            sSQL = sSQL & ", [OverrideSubTotal] "
            sSQL = sSQL & ", [OrgSubTotal] "
            sSQL = sSQL & ", [DateEntered] "
            sSQL = sSQL & ", [AutoPickup] "
            sSQL = sSQL & ", [AutoDelivery] "
            sSQL = sSQL & ", [CubicWeight] "
            sSQL = sSQL & ", [ChargeWeight] "
            sSQL = sSQL & ", [CubicOnForwardWeight] "
            sSQL = sSQL & ", [ChargeOnForwardWeight] "
            sSQL = sSQL & ", [CustomerManAddress] "
            sSQL = sSQL & ", [CustomerName] "
            sSQL = sSQL & ", [CustomerAddress] "
            sSQL = sSQL & ", [CustomerContactName] "
            sSQL = sSQL & ", [SalesmanID] "
            sSQL = sSQL & ", [InvoiceID] "
            sSQL = sSQL & ", [Forwarding_PreforwarderID] "
            sSQL = sSQL & ", [Forwarding_OnforwarderID] "
            sSQL = sSQL & ", [Forwarding_PreforwardingReference] "
            sSQL = sSQL & ", [Forwarding_OnforwardingReference] "
            sSQL = sSQL & ", [ConsignImported] "
            sSQL = sSQL & ", [WebUserID] "
            sSQL = sSQL & ", [SealNo] "
            sSQL = sSQL & ", [PrintDate] "
            sSQL = sSQL & ", [PrintCount] "
            sSQL = sSQL & ", [CategoryID] "
            sSQL = sSQL & ", [IsDamaged] "
            sSQL = sSQL & ", [IsShort] "
            sSQL = sSQL & " FROM [TMS_CNPickupRequest] "
            ' sCondition is appended without any quoting or checking.
            sSQL = sSQL & sCondition

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Convenience overload: turns the ID into " WHERE [ID] = n" and calls the string overload, so
    ''' ID 42 becomes " WHERE [ID] = 42".
    ''' </summary>
    Public Function GetTMS_CNPickupRequest(ByVal lTMS_CNPickupRequestID As Long, Optional ByVal bHeaderOnly As Boolean = False) As cls_TMS_Consignment
        Dim typTMS_CNPickupRequest As New cls_TMS_Consignment
        Try

            typTMS_CNPickupRequest = GetTMS_CNPickupRequest(" WHERE [ID] = " & lTMS_CNPickupRequestID, bHeaderOnly)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_CNPickupRequest
    End Function
    ''' <summary>
    ''' Loads the first row matching sSearchClause; any further matching rows are ignored. With
    ''' bHeaderOnly True only the table's own columns are filled; otherwise related data is added in
    ''' a fixed order.
    ''' </summary>
    Public Function GetTMS_CNPickupRequest(ByVal sSearchClause As String, Optional ByVal bHeaderOnly As Boolean = False) As cls_TMS_Consignment
        Dim typTMS_CNPickupRequest As New cls_TMS_Consignment
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_TMS_CNPickupRequest(sSearchClause)
            Dim dtsData As DataSet = _typConnection.dbcConnector.GetDataSet(sSQL)
            ' Row 0 is the first match; an empty result gives a blank consignment, and the
            ' enrichment below then runs with its default IDs.
            typTMS_CNPickupRequest = Populate_TMS_CNPickupRequest(dtsData, 0)
            If bHeaderOnly = False Then
                ' Both addresses are loaded from the IDs just read into the header.
                clsAddress.GetAddress(_typConnection, typTMS_CNPickupRequest.SenderAddressID, typTMS_CNPickupRequest.SenderAddress)
                clsAddress.GetAddress(_typConnection, typTMS_CNPickupRequest.ReceiverAddressID, typTMS_CNPickupRequest.ReceiverAddress)
                ' The area lookups must run before the depot check below, because they set
                ' PickupDepotID and DeliveryDepotID.
                PopulateSenderArea(typTMS_CNPickupRequest)
                PopulateReceiverArea(typTMS_CNPickupRequest)
                PopulateDebtor(typTMS_CNPickupRequest)

                ' Example: an area with DepotID 0 leaves DeliveryDepotID at 0, so the shared
                ' area-depot routine is asked to fill the depots; when both are non-zero it is not
                ' called.
                If typTMS_CNPickupRequest.DeliveryDepotID = 0 Or typTMS_CNPickupRequest.PickupDepotID = 0 Then
                    clsConsignment.PopulateAreaDepots(typTMS_CNPickupRequest, _typConnection, False)
                End If

                ' Re-applies the stored transport mode so its code, pricing flag and extra charge
                ' ID are filled; a job reference mapping for the debtor can replace the stored
                ' mode here.
                SetTransportMode(typTMS_CNPickupRequest, typTMS_CNPickupRequest.TransportModeID)

                ' Costs are fetched by the consignment ID, so they come from the row read above.
                typTMS_CNPickupRequest.ConsignmentCosts = clsConsignmentCost.GetTMS_ConsignmentCost(typTMS_CNPickupRequest.ID, False, _typConnection)
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_CNPickupRequest
    End Function

    ''' <summary>
    ''' Sets PhysicalStatusID of one request to the status that the CN_PICKUP_REQ_STATUS parameter
    ''' lookup returns for eOperStatus. With bWithinTxn False it opens, commits or rolls back its
    ''' own transaction; with True it runs inside the caller's transaction and only returns the
    ''' result.
    ''' </summary>
    Public Function UpdatePickupRequestStatus(ByVal lConsignmentID As Long, ByVal eOperStatus As ePickupRequestStatus, Optional ByVal bWithinTxn As Boolean = False) As Boolean
        Try
            Dim sSQL As String = ""
            ' The parameter lookup turns the enum value into the status ID stored in the table, so
            ' the enum number itself is not written.
            Dim lStatusID As Long = clsParamVar.GetID(_typConnection, "CN_PICKUP_REQ_STATUS", eOperStatus, ManageParameters.ReturnTypes.NumField1, False)
            sSQL = "UPDATE TMS_CNPickupRequest SET PhysicalStatusID = " & lStatusID
            sSQL = sSQL & " WHERE ID = " & lConsignmentID
            If Not bWithinTxn Then
                ' A failed BeginTransaction is reported and ends the call with False before any
                ' SQL runs.
                If Not _typConnection.dbcConnector.BeginTransaction() Then 'Begin Transaction if not already within one
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                    _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                End If
            End If
            Dim bSuccess = _typConnection.dbcConnector.ExecTransaction(sSQL)
            If Not bWithinTxn Then
                ' The commit runs only after a successful update; a failed commit becomes False
                ' and goes to the rollback below.
                If bSuccess = True Then bSuccess = _typConnection.dbcConnector.CommitTransaction() 'Commit if required and if successful

                ' In self-owned mode any failure rolls back and reports the connector's stored
                ' exception.
                If bSuccess = False Then
                    _typConnection.dbcConnector.RollbackTransaction()
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                    _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If

            ' In caller-owned mode this is just the execution result; nothing has been committed
            ' yet.
            Return bSuccess
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
#End Region

    ''' <summary>
    ''' The values are set explicitly from 1, so 0 is not a member.
    ''' </summary>
    Public Enum eCNReturnDuplicateType
        Collected = 1
        Futile = 2
    End Enum

    ''' <summary>
    ''' Returns True only when a request with this ID exists and its DebtorID equals lDebtorID; a
    ''' missing row, another debtor, a query error or an exception all end the function with its
    ''' default result of False.
    ''' </summary>
    Public Function IsValidConsignmentID(ByVal lCNPickupReqID As Long, ByVal lDebtorID As Long) As Boolean
        Try
            Dim sSQL As String = ""
            sSQL = " SELECT DebtorID FROM TMS_CNPickupRequest WHERE ID = " & lCNPickupReqID
            Dim dtsTemp As DataSet = _typConnection.dbcConnector.GetDataSet(sSQL)

            ' Errors here go to LogError, which takes the exception text, instead of Err_Handler.
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dtsTemp)
                Case TrueFalseErrorType.Error
                    _typConnection.chlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException.ToString)
                Case TrueFalseErrorType.False
                    ' The DataRow item is an Object, so this comparison with a Long is decided at
                    ' run time; a NULL DebtorID makes it throw, which the Catch logs, and the
                    ' result is False.
                    If dtsTemp.Tables(0).Rows(0).Item("DebtorID") = lDebtorID Then Return True
            End Select

        Catch ex As Exception
            _typConnection.chlHandler.LogError(System.Reflection.MethodBase.GetCurrentMethod.Name, ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Marks a request as printed outside any transaction by running GetSQL_UpdatePrintedFlag
    ''' through ExecSQL, and reports the connector's exception when that fails.
    ''' </summary>
    Public Sub UpdatePrintedFlag(ByVal lPickupRequestID As Long, ByVal ynPrinted As DBConnector.YesNoType)

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_UpdatePrintedFlag(lPickupRequestID, ynPrinted)

            If Not _typConnection.dbcConnector.ExecSQL(sSQL) Then
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                            _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Builds one UPDATE that sets PrintedFlag, adds one to PrintCount and sets PrintDate to the
    ''' server time; for example, a stored PrintCount of 2 becomes 3.
    ''' </summary>
    Public Function GetSQL_UpdatePrintedFlag(ByVal lPickupRequestID As Long, ByVal ynPrinted As DBConnector.YesNoType) As String
        Dim sSQL As String = ""
        Try

            sSQL = " UPDATE TMS_CNPickupRequest "
            ' ynPrinted is written as its enum number, so the same statement can also set the flag
            ' back to the No value while still raising the count.
            sSQL = sSQL & " SET PrintedFlag = " & ynPrinted
            sSQL = sSQL & " , PrintCount = PrintCount + 1 "
            sSQL = sSQL & " , PrintDate = getdate() "
            sSQL = sSQL & " WHERE ID = " & lPickupRequestID

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

End Class
