''' <summary>
''' Stores consignment templates in TMS_ConsignmentTemplate and turns them into dated consignments.
''' Reads go through GetConsignment: it builds a SELECT with GetSQL_TMS_Consignment, copies the
''' first row into a cls_TMS_ConsignmentTemplate with Populate_TMS_Consignment, then loads the
''' addresses, areas, debtor, lines and extra charges. InsertConsignment and UpdateConsignment save
''' both addresses first. They then run the header SQL from GetSQL_Insert_TMS_Consignment or
''' GetSQL_Update_TMS_Consignment, together with the line and extra-charge SQL, inside a connector
''' transaction. CreateConsignment loads each requested template, clears its identity, stamps the
''' given date and the Entered statuses, and hands it to the inherited consignment insert. Each
''' method catches exceptions and reports them through typConnection.chlHandler rather than
''' rethrowing them.
''' </summary>
Public Class clsConsignmentTemplate
    Inherits clsConsignment


    ''' <summary>
    ''' Creates one consignment per template ID, in list order, all dated dteConsignmentDate, and
    ''' returns how many were inserted. A duplicate ID in the list is processed twice and yields two
    ''' consignments. An empty list returns 0. Example: IDs {4, 9, 12} where only 9 fails to insert
    ''' returns 2.
    ''' </summary>
    Public Shared Function CreateConsignment(ByVal typConsignmentTemplateIDs As List(Of Long), ByVal dteConsignmentDate As Date, _
                                         ByVal typConnection As clsConnectionVars) As Long
        Dim lCreateConsignment As Long = 0

        Try
            ' The count is kept separately and copied to the result only after the loop. If an
            ' exception escapes the loop, the method therefore returns 0, even though earlier
            ' templates may already have been inserted.
            Dim lConsignmentsCreated As Long = 0
            For Each lConsignmentTemplateID As Long In typConsignmentTemplateIDs
                ' The private overload catches and logs its own errors, so a failing template
                ' normally yields False here and the loop moves on to the next ID.
                If CreateConsignment(lConsignmentTemplateID, dteConsignmentDate, typConnection) = True Then
                    lConsignmentsCreated = lConsignmentsCreated + 1
                End If
            Next
            lCreateConsignment = lConsignmentsCreated
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Returns 0 when nothing was created, including when the list was empty and the loop never
        ' ran.
        Return lCreateConsignment

    End Function


    ''' <summary>
    ''' Turns a single template into a real consignment. It loads the template through this class's
    ''' GetConsignment, rewrites the identity, dates and statuses on that loaded object in place,
    ''' and passes it to the base class insert. Returns True only when that insert reports success;
    ''' load or insert errors are logged and give False.
    ''' </summary>
    Private Shared Function CreateConsignment(ByVal lConsignmentTemplateID As Long, ByVal dteConsignmentDate As Date, _
                                           ByVal typConnection As clsConnectionVars) As Boolean

        Dim bCreatedConsignment As Boolean = False

        Try

            ' If the ID matches no template row, GetConsignment returns a fresh unpopulated
            ' object, and the steps below still run on it.
            Dim typTMSConsignmentTemplate As cls_TMS_ConsignmentTemplate = clsConsignmentTemplate.GetConsignment(lConsignmentTemplateID, typConnection)

            With typTMSConsignmentTemplate
                'Create New Consignment Data from template
                .ID = 0
                ' ID is zeroed just above and the number blanked here, so the template's own row
                ' identity and number are not carried onto the new consignment.
                .Consignment_Number = ""

                ' The reference flag is only ever switched on here. When the CN_DEFAULTREFERENCE
                ' default is not Yes, _DefaultReference keeps whatever value the loaded object
                ' already had.
                If clsConsignment._typConsignmentDefaults(typConnection).GetValue_DefaultValue("CN_DEFAULTREFERENCE") = clsYesNoVar.Yes(typConnection) Then
                    ._DefaultReference = True
                End If
                ' Pickup is taken to be the consignment date itself. GetDeliveryDate is then
                ' passed the object after both dates are updated, so these three assignments must
                ' stay in this order.
                .Consignment_Date = dteConsignmentDate
                .PickupDate = .Consignment_Date
                .DeliveryDate = clsConsignment.GetDeliveryDate(typTMSConsignmentTemplate, typConnection, Date.MinValue)
                ' The Entered status ID is fetched as a value and passed through Val before CLng,
                ' so a non-numeric result becomes 0 rather than raising a conversion error. The
                ' physical status on the next line works the same way.
                .FinancialStatusID = CLng(Val(clsConsignmentFinancialStatusVar.GetValue(eConsignFinStatus.Entered, ManageParameters.ReturnTypes.ID, typConnection)))
                .PhysicalStatusID = CLng(Val(clsConsignmentStatusVar.GetValue(eConsignOperStatus.Entered, ManageParameters.ReturnTypes.ID, typConnection)))
                ' Depots are looked up from the areas only when either one is missing (0). A
                ' template that already carries both depot IDs keeps them unchanged.
                If (.PickupDepotID = 0) Or (.DeliveryDepotID = 0) Then
                    clsConsignment.PopulateAreaDepots(typTMSConsignmentTemplate, typConnection, False)
                End If

                ' The reset runs only when ConsignmentLines is an array; IsArray is False for
                ' Nothing, so a template without lines skips it. Each copied line gets ID 0 so it
                ' is not tied to the template's own line rows.
                If IsArray(.ConsignmentLines) = True Then
                    For l As Integer = 0 To .ConsignmentLines.Count - 1
                        .ConsignmentLines(l).ID = 0
                    Next
                End If
                ' Extra-charge lines get the same ID reset under the same IsArray guard.
                If IsArray(.ExtraChargeLines) = True Then
                    For l As Integer = 0 To .ExtraChargeLines.Count - 1
                        .ExtraChargeLines(l).ID = 0
                    Next
                End If
            End With

            'This calls the exact same code as stdtms
            bCreatedConsignment = clsConsignment.InsertConsignment(typTMSConsignmentTemplate, typConnection, False, False, False, "", 0)


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' This holds the result of the base clsConsignment.InsertConsignment call. That base-class
        ' method received the template object, not this class's shadowing InsertConsignment, which
        ' writes to TMS_ConsignmentTemplate.
        Return bCreatedConsignment


    End Function

    ''' <summary>
    ''' Checks whether another template already uses sCode. lExceptID excludes one row so an edit
    ''' can keep its own code: editing template 5 with code 'A' passes 5, and only a different row
    ''' with code 'A' makes this True. With the default 0, every row except one with ID 0 is
    ''' considered.
    ''' </summary>
    Public Shared Function IsExist_ConsignmentTemplate(ByVal sCode As String, _
                                                     ByVal typConnection As clsConnectionVars, _
                                                     Optional ByVal lExceptID As Long = 0) As Boolean
        Dim bIsExist As Boolean = False
        Dim sSQL As String
        Dim dstDataset As DataSet


        Try
            sSQL = ""
            ' Str2SQL turns the code into a SQL literal. The condition starts with a space and
            ' WHERE because GetSQL_TMS_Consignment appends it directly after the FROM clause.
            sSQL = clsConsignmentTemplate.GetSQL_TMS_Consignment(" WHERE [Code] = " & typConnection.dbcConnector.Str2SQL(sCode) & _
                                                     " AND [ID] <> " & lExceptID, typConnection)
            dstDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            ' The connector answers whether the set is empty, so the cases read inverted. False
            ' (not empty) means a matching row exists and returns True; True (empty) means no
            ' clash and returns False.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' A query error is logged and then reported as not existing, so callers cannot
                    ' tell it apart from a free code.
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    Return True
                Case DBConnector.TrueFalseErrorType.True
                    Return False
            End Select

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try

        ' Reached only when an exception was caught or the connector returned a value outside the
        ' three cases, and then reports False.
        Return bIsExist
    End Function

    ''' <summary>
    ''' Copies the first row of dstDataset into an existing template object, column by column.
    ''' Shadows hides the base class method of the same name for calls made through this class.
    ''' Column names must match those selected by GetSQL_TMS_Consignment. An empty table throws on
    ''' Rows(0), which is caught and logged, leaving the object unchanged.
    ''' </summary>
    Public Shadows Shared Sub Populate_TMS_Consignment(ByVal dstDataset As DataSet, ByVal typTMS_Consignment As cls_TMS_ConsignmentTemplate, _
                                      ByVal typConnection As clsConnectionVars)
        Try
            ' Text columns read with ToString turn NULL into an empty string, and nullable date
            ' columns are guarded with IsDBNull. Every other column is assigned directly, so a
            ' NULL in one of them throws and leaves every later property at its previous value.
            With dstDataset.Tables(0).Rows(0)
                typTMS_Consignment.ID = .Item("ID")
                typTMS_Consignment.Consignment_Number = .Item("Consignment_Number").ToString
                typTMS_Consignment.Consignment_Reference = .Item("Consignment_Reference").ToString
                ' A NULL date leaves the property at its prior value rather than clearing it. The
                ' other guarded dates below follow the same rule.
                If IsDBNull(.Item("Consignment_Date")) = False Then
                    typTMS_Consignment.Consignment_Date = .Item("Consignment_Date")
                End If

                typTMS_Consignment.DebtorID = .Item("DebtorID")
                typTMS_Consignment.CustomerReference = .Item("CustomerReference").ToString

                typTMS_Consignment.SenderID = .Item("SenderID")
                typTMS_Consignment.SenderAddressID = .Item("SenderAddressID")
                typTMS_Consignment.SenderManAddress = .Item("SenderManAddress")
                typTMS_Consignment.SenderName = .Item("SenderName").ToString
                typTMS_Consignment.SenderContactName = .Item("SenderContactName").ToString
                typTMS_Consignment.SenderTelephoneNo = .Item("SenderTelephoneNo").ToString
                typTMS_Consignment.SenderAreaID = .Item("SenderAreaID")
                typTMS_Consignment.PickupFlag = .Item("PickupFlag")

                If IsDBNull(.Item("PickupDate")) = False Then
                    typTMS_Consignment.PickupDate = .Item("PickupDate")
                End If
                If IsDBNull(.Item("PickupTimeFrom")) = False Then
                    typTMS_Consignment.PickupTimeFrom = .Item("PickupTimeFrom")
                End If
                If IsDBNull(.Item("PickupTimeTo")) = False Then
                    typTMS_Consignment.PickupTimeTo = .Item("PickupTimeTo")
                End If

                typTMS_Consignment.ReceiverID = .Item("ReceiverID")
                typTMS_Consignment.ReceiverAddressID = .Item("ReceiverAddressID")
                typTMS_Consignment.ReceiverManAddress = .Item("ReceiverManAddress")
                typTMS_Consignment.ReceiverName = .Item("ReceiverName").ToString
                typTMS_Consignment.ReceiverContactName = .Item("ReceiverContactName").ToString
                typTMS_Consignment.ReceiverTelephoneNo = .Item("ReceiverTelephoneNo").ToString
                typTMS_Consignment.ReceiverAreaID = .Item("ReceiverAreaID")
                typTMS_Consignment.DeliveryFlag = .Item("DeliveryFlag")

                If IsDBNull(.Item("DeliveryDate")) = False Then
                    typTMS_Consignment.DeliveryDate = .Item("DeliveryDate")
                End If
                If IsDBNull(.Item("DeliveryTimeFrom")) = False Then
                    typTMS_Consignment.DeliveryTimeFrom = .Item("DeliveryTimeFrom")
                End If
                If IsDBNull(.Item("DeliveryTimeTo")) = False Then
                    typTMS_Consignment.DeliveryTimeTo = .Item("DeliveryTimeTo")
                End If
                If IsDBNull(.Item("ActualDeliveryDate")) = False Then
                    typTMS_Consignment.ActualDeliveryDate = .Item("ActualDeliveryDate")
                End If
                If IsDBNull(.Item("ActualDeliveryTime")) = False Then
                    typTMS_Consignment.ActualDeliveryTime = .Item("ActualDeliveryTime")
                End If

                typTMS_Consignment.FinancialStatusID = .Item("FinancialStatusID")
                typTMS_Consignment.PhysicalStatusID = .Item("PhysicalStatusID")
                typTMS_Consignment.Instructions = .Item("Instructions").ToString
                typTMS_Consignment.FreightTypeID = .Item("FreightTypeID")
                typTMS_Consignment.SalesmanID = .Item("SalesmanID")
                typTMS_Consignment.PrintedFlag = .Item("PrintedFlag")
                typTMS_Consignment.PODRequiredFlag = .Item("PODRequiredFlag")

                typTMS_Consignment.TransportModeID = .Item("TransportModeID")
                typTMS_Consignment.ChargeZoneID = .Item("ChargeZoneID")

                typTMS_Consignment.EnteredByID = .Item("EnteredByID")
                typTMS_Consignment.SubTotal = .Item("SubTotal")
                typTMS_Consignment.OrgSubTotal = .Item("OrgSubTotal")
                typTMS_Consignment.OverrideSubTotal = .Item("OverrideSubTotal")

                typTMS_Consignment.ExtraCharges = .Item("ExtraCharges")
                typTMS_Consignment.Tax = .Item("Tax")
                typTMS_Consignment.Total = .Item("Total")

                typTMS_Consignment.Note = .Item("Note").ToString
                typTMS_Consignment.Forwarding_PreforwarderID = .Item("Forwarding_PreforwarderID")
                typTMS_Consignment.Forwarding_OnforwarderID = .Item("Forwarding_OnforwarderID")
                typTMS_Consignment.Forwarding_PreforwardingReference = .Item("Forwarding_PreforwardingReference").ToString
                typTMS_Consignment.Forwarding_OnforwardingReference = .Item("Forwarding_OnforwardingReference").ToString

                typTMS_Consignment.InsurerOfGoods = .Item("InsurerOfGoods").ToString
                typTMS_Consignment.InsuredValue = .Item("InsuredValue")

                If IsDBNull(.Item("LastUpdated")) = False Then
                    typTMS_Consignment.LastUpdated = .Item("LastUpdated")
                End If

                typTMS_Consignment.LastUserID = .Item("LastUserID")
                typTMS_Consignment.DGClassID = .Item("DGClassID")
                typTMS_Consignment.DGSubClassID = .Item("DGSubClassID")
                typTMS_Consignment.DGUNIDNumber = .Item("DGUNIDNumber").ToString
                typTMS_Consignment.DGShippingDesc = .Item("DGShippingDesc").ToString
                ' The SQL spells this column DGPAckGroupID. DataRow lookup by name falls back to a
                ' case-insensitive match, so the spelling here still finds it.
                typTMS_Consignment.DGPackGroupID = .Item("DGPAckGroupID")

                If IsDBNull(.Item("DateEntered")) = False Then
                    typTMS_Consignment.DateEntered = .Item("DateEntered")
                End If

                typTMS_Consignment.AutoPickup = .Item("AutoPickup")
                typTMS_Consignment.AutoDelivery = .Item("AutoDelivery")
                typTMS_Consignment.CubicWeight = .Item("CubicWeight")
                typTMS_Consignment.ChargeWeight = .Item("ChargeWeight")
                typTMS_Consignment.CubicOnForwardWeight = .Item("CubicOnForwardWeight")
                typTMS_Consignment.ChargeOnForwardWeight = .Item("ChargeOnForwardWeight")
                typTMS_Consignment.CustomerManAddress = .Item("CustomerManAddress")
                typTMS_Consignment.CustomerAddress = .Item("CustomerAddress")
                typTMS_Consignment.CustomerContactName = .Item("CustomerContactName")
                typTMS_Consignment.CustomerName = .Item("CustomerName")
                typTMS_Consignment.InvoiceID = .Item("InvoiceID")
                typTMS_Consignment.CNQuoteID = .Item("CNQuoteID")
                typTMS_Consignment.CustomerOrderID = .Item("CustomerOrderID")
                typTMS_Consignment.ConsignImported = .Item("ConsignImported")
                typTMS_Consignment.WebUserID = .Item("WebUserID")

                typTMS_Consignment.Pickup_Monday = .Item("Pickup_Monday")
                typTMS_Consignment.Pickup_Tuesday = .Item("Pickup_Tuesday")
                typTMS_Consignment.Pickup_Wednesday = .Item("Pickup_Wednesday")
                typTMS_Consignment.Pickup_Thursday = .Item("Pickup_Thursday")
                typTMS_Consignment.Pickup_Friday = .Item("Pickup_Friday")
                typTMS_Consignment.Pickup_Saturday = .Item("Pickup_Saturday")
                typTMS_Consignment.Pickup_Sunday = .Item("Pickup_Sunday")

                typTMS_Consignment.AutoCreate = .Item("AutoCreate")
                typTMS_Consignment.AutoCreate_DaysPriorToPickup = .Item("AutoCreate_DaysPriorToPickup")

                If IsDBNull(.Item("AutoCreate_EndDate")) = False Then
                    typTMS_Consignment.AutoCreate_EndDate = .Item("AutoCreate_EndDate")
                End If

                If IsDBNull(.Item("AutoCreate_StartDate")) = False Then typTMS_Consignment.AutoCreate_StartDate = .Item("AutoCreate_StartDate")

                ' Code and Description are read without ToString, so a NULL in either throws here,
                ' after most fields are already set.
                typTMS_Consignment.Code = .Item("Code")
                typTMS_Consignment.Description = .Item("Description")
                typTMS_Consignment.PickupDepotID = .Item("PickupDepotID")
                typTMS_Consignment.DeliveryDepotID = .Item("DeliveryDepotID")

                ' These keep second copies of the AutoPickup and AutoDelivery values as loaded,
                ' held beside the editable properties set above.
                typTMS_Consignment._OrigAutoPickup = .Item("AutoPickup")
                typTMS_Consignment._OrigAutoDelivery = .Item("AutoDelivery")

            End With

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)

        End Try
    End Sub

    ''' <summary>
    ''' Builds the template SELECT. sCondition is appended verbatim after FROM, so it must bring its
    ''' own leading space and keyword; for example, ' WHERE [ID] = 7' ends the query with FROM
    ''' [TMS_ConsignmentTemplate] followed by WHERE [ID] = 7. An empty condition selects all rows.
    ''' On an exception the method returns an EXEC LogCriticalError statement naming itself instead
    ''' of the SELECT.
    ''' </summary>
    Public Shared Function GetSQL_TMS_Consignment(ByVal sCondition As String, _
                                      ByVal typConnection As clsConnectionVars) As String


        Dim sSQL As String

        Try
            sSQL = " SELECT "
            sSQL += "  [ID] " & vbNewLine
            sSQL += ", [Consignment_Number] " & vbNewLine
            sSQL += ", [Consignment_Reference] " & vbNewLine
            sSQL += ", [Consignment_Date] " & vbNewLine
            sSQL += ", [DebtorID] " & vbNewLine
            sSQL += ", [CustomerReference] " & vbNewLine

            sSQL += ", [SenderID] " & vbNewLine
            sSQL += ", [SenderManAddress] " & vbNewLine
            sSQL += ", [SenderAddressID] " & vbNewLine
            sSQL += ", [SenderName] " & vbNewLine
            sSQL += ", [SenderContactName] " & vbNewLine
            sSQL += ", [SenderTelephoneNo] " & vbNewLine
            sSQL += ", [SenderAreaID] " & vbNewLine
            sSQL += ", [PickupFlag] " & vbNewLine
            sSQL += ", [PickupDate] " & vbNewLine
            sSQL += ", [PickupTimeFrom] " & vbNewLine
            sSQL += ", [PickupTimeTo] " & vbNewLine

            sSQL += ", [ReceiverID] " & vbNewLine
            sSQL += ", [ReceiverManAddress] " & vbNewLine
            sSQL += ", [ReceiverAddressID] " & vbNewLine
            sSQL += ", [ReceiverName] " & vbNewLine
            sSQL += ", [ReceiverContactName] " & vbNewLine
            sSQL += ", [ReceiverTelephoneNo] " & vbNewLine
            sSQL += ", [ReceiverAreaID] " & vbNewLine
            sSQL += ", [DeliveryFlag] " & vbNewLine
            sSQL += ", [DeliveryDate] " & vbNewLine
            sSQL += ", [DeliveryTimeFrom] " & vbNewLine
            sSQL += ", [DeliveryTimeTo] " & vbNewLine
            sSQL += ", [ActualDeliveryDate] " & vbNewLine
            sSQL += ", [ActualDeliveryTime] " & vbNewLine

            sSQL += ", [FinancialStatusID] " & vbNewLine
            sSQL += ", [PhysicalStatusID] " & vbNewLine
            sSQL += ", [Instructions] " & vbNewLine

            sSQL += ", [FreightTypeID] " & vbNewLine
            sSQL += ", [SalesmanID] " & vbNewLine
            sSQL += ", [PrintedFlag] " & vbNewLine
            sSQL += ", [PODRequiredFlag] " & vbNewLine

            sSQL += ", [TransportModeID] " & vbNewLine
            sSQL += ", [ChargeZoneID] " & vbNewLine

            sSQL += ", [DGClassID] " & vbNewLine
            sSQL += ", [DGSubClassID] " & vbNewLine
            sSQL += ", [DGUNIDNumber] " & vbNewLine
            sSQL += ", [DGShippingDesc] " & vbNewLine
            sSQL += ", [DGPAckGroupID] " & vbNewLine

            sSQL += ", [EnteredByID] " & vbNewLine
            sSQL += ", [SubTotal] " & vbNewLine
            sSQL += ", [OrgSubTotal] " & vbNewLine
            sSQL += ", [OverrideSubTotal] " & vbNewLine
            sSQL += ", [ExtraCharges] " & vbNewLine
            sSQL += ", [Tax] " & vbNewLine
            sSQL += ", [Total] " & vbNewLine

            sSQL += ", [Note] " & vbNewLine
            ' These fragments have no line break, which only affects the layout of the SQL text,
            ' since each one begins with its separating comma.
            sSQL += ", [Forwarding_PreforwarderID] "
            sSQL += ", [Forwarding_OnforwarderID] "
            sSQL += ", [Forwarding_PreforwardingReference] "
            sSQL += ", [Forwarding_OnforwardingReference] "
            sSQL += ", [InsurerOfGoods] " & vbNewLine
            sSQL += ", [InsuredValue] " & vbNewLine
            sSQL += ", [LastUpdated] " & vbNewLine
            sSQL += ", [LastUserID] " & vbNewLine
            sSQL += ", [DateEntered] " & vbNewLine
            sSQL += ", [AutoPickup] " & vbNewLine
            sSQL += ", [AutoDelivery] " & vbNewLine
            sSQL += ", [CubicWeight] " & vbNewLine
            sSQL += ", [ChargeWeight] " & vbNewLine
            sSQL += ", [CubicOnForwardWeight] " & vbNewLine
            sSQL += ", [ChargeOnForwardWeight] " & vbNewLine
            sSQL += ", [CustomerManAddress] "
            sSQL += ", [CustomerAddress] "
            sSQL += ", [CustomerContactName] "
            sSQL += ", [CustomerName] "
            sSQL += ", [InvoiceID] "
            sSQL += ", [CNQuoteID] "
            sSQL += ", [CustomerOrderID] "
            sSQL += ", [ConsignImported] "
            sSQL += ", [WebUserID] "

            sSQL += ", [Pickup_Monday] "
            sSQL += ", [Pickup_Tuesday] "
            sSQL += ", [Pickup_Wednesday] "
            sSQL += ", [Pickup_Thursday] "
            sSQL += ", [Pickup_Friday] "
            sSQL += ", [Pickup_Saturday] "
            sSQL += ", [Pickup_Sunday] "

            sSQL += ", [AutoCreate] "
            sSQL += ", [AutoCreate_StartDate] "
            sSQL += ", [AutoCreate_EndDate] "
            sSQL += ", [AutoCreate_DaysPriorToPickup] "

            sSQL += ", [Code] "
            sSQL += ", [Description] "


            sSQL += ", [PickupDepotID] "
            sSQL += ", [DeliveryDepotID] "

            ' Every column read by Populate_TMS_Consignment must appear in this list; a missing
            ' one makes Item throw there.
            sSQL += " FROM [TMS_ConsignmentTemplate] " & vbNewLine

            sSQL += sCondition

        Catch ex As Exception
            ' The caller receives this statement in place of the SELECT, so whatever executes the
            ' result runs the logging procedure instead of a query.
            sSQL = "EXEC LogCriticalError '" + Reflection.MethodBase.GetCurrentMethod.Name + "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds one INSERT for TMS_ConsignmentTemplate from the object. ID is omitted, so the
    ''' database supplies it. The column list and the VALUES list are matched by position, so any
    ''' column added, removed or reordered must change in both lists at the same spot. On an
    ''' exception the logging statement is returned instead.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_Consignment(ByVal typTMS_Consignment As cls_TMS_ConsignmentTemplate, _
                                              ByVal typConnection As clsConnectionVars, _
                                              Optional ByVal sConsignmentNoSQL As String = "") As String

        Dim sSQL As String = ""

        Try

            With typTMS_Consignment

                sSQL = " INSERT INTO [TMS_ConsignmentTemplate] "
                sSQL += " ( "

                sSQL += "  [Consignment_Number] "
                sSQL += ", [Consignment_Reference] "
                sSQL += ", [Consignment_Date] "
                sSQL += ", [DebtorID] "
                sSQL += ", [CustomerReference] "

                sSQL += ", [SenderID] "
                sSQL += ", [SenderAddressID] "
                sSQL += ", [SenderManAddress] "
                sSQL += ", [SenderName] "
                sSQL += ", [SenderContactName] "
                sSQL += ", [SenderTelephoneNo] "
                sSQL += ", [SenderAreaID] "
                sSQL += ", [PickupFlag] "
                sSQL += ", [PickupDate] "
                sSQL += ", [PickupTimeFrom] "
                sSQL += ", [PickupTimeTo] "

                sSQL += ", [ReceiverID] "
                sSQL += ", [ReceiverAddressID] "
                sSQL += ", [ReceiverManAddress] "
                sSQL += ", [ReceiverName] "
                sSQL += ", [ReceiverContactName] "
                sSQL += ", [ReceiverTelephoneNo] "
                sSQL += ", [ReceiverAreaID] "
                sSQL += ", [DeliveryFlag] "
                sSQL += ", [DeliveryDate] "
                sSQL += ", [DeliveryTimeFrom] "
                sSQL += ", [DeliveryTimeTo] "
                sSQL += ", [ActualDeliveryDate] "
                sSQL += ", [ActualDeliveryTime] "

                sSQL += ", [FinancialStatusID] "
                sSQL += ", [PhysicalStatusID] "
                sSQL += ", [Instructions] "

                sSQL += ", [FreightTypeID] "
                sSQL += ", [SalesmanID] "
                sSQL += ", [PrintedFlag] "
                sSQL += ", [PODRequiredFlag] "

                sSQL += ", [TransportModeID] "
                sSQL += ", [ChargeZoneID] "

                sSQL += ", [DGClassID] "
                sSQL += ", [DGSubClassID] "
                sSQL += ", [DGUNIDNumber] "
                sSQL += ", [DGShippingDesc] "
                sSQL += ", [DGPAckGroupID] "

                sSQL += ", [EnteredByID] "
                sSQL += ", [SubTotal] "
                sSQL += ", [OrgSubTotal] "
                sSQL += ", [OverrideSubTotal] "
                sSQL += ", [ExtraCharges] "
                sSQL += ", [Tax] "
                sSQL += ", [Total] "

                sSQL += ", [Note] "
                sSQL += ", [Forwarding_PreforwarderID] "
                sSQL += ", [Forwarding_OnforwarderID] "
                sSQL += ", [Forwarding_PreforwardingReference] "
                sSQL += ", [Forwarding_OnforwardingReference] "
                sSQL += ", [InsurerOfGoods] "
                sSQL += ", [InsuredValue] "
                sSQL += ", [LastUpdated] "
                sSQL += ", [LastUserID] "
                sSQL += ", [DateEntered] "
                sSQL += ", [AutoPickup] "
                sSQL += ", [AutoDelivery] "
                sSQL += ", [CubicWeight] "
                sSQL += ", [ChargeWeight] "
                sSQL += ", [CubicOnForwardWeight] "
                sSQL += ", [ChargeOnForwardWeight] "
                sSQL += ", [CustomerManAddress] "
                sSQL += ", [CustomerAddress] "
                sSQL += ", [CustomerContactName] "
                sSQL += ", [CustomerName] "
                sSQL += ", [CNQuoteID] "
                sSQL += ", [CustomerOrderID] "
                sSQL += ", [ConsignImported] "
                sSQL += ", [WebUserID] "

                sSQL += ", [Pickup_Monday] "
                sSQL += ", [Pickup_Tuesday] "
                sSQL += ", [Pickup_Wednesday] "
                sSQL += ", [Pickup_Thursday] "
                sSQL += ", [Pickup_Friday] "
                sSQL += ", [Pickup_Saturday] "
                sSQL += ", [Pickup_Sunday] "
                sSQL += ", [AutoCreate] "
                sSQL += ", [AutoCreate_StartDate] "
                sSQL += ", [AutoCreate_EndDate] "
                sSQL += ", [AutoCreate_DaysPriorToPickup] "

                sSQL += ", [Code] "
                sSQL += ", [Description] "

                sSQL += ", [PickupDepotID] "
                sSQL += ", [DeliveryDepotID] "

                sSQL += " ) " & vbNewLine
                sSQL += " VALUES "
                sSQL += " ( "
                ' A non-empty sConsignmentNoSQL such as '@ConsignmentNo' is inserted unquoted as
                ' an expression, so the number can come from a variable set earlier in the same
                ' batch. Otherwise the object's own number is quoted as a literal.
                If sConsignmentNoSQL.Length > 0 Then
                    sSQL = sSQL & "  " & sConsignmentNoSQL
                Else
                    sSQL = sSQL & "  " & typConnection.dbcConnector.Str2SQL(.Consignment_Number)
                End If

                ' The reference uses the same choice: a prepared SQL expression in
                ' _Consignment_ReferenceSQL wins over quoting Consignment_Reference.
                If ._Consignment_ReferenceSQL.Length > 0 Then
                    sSQL = sSQL & ", " & ._Consignment_ReferenceSQL
                Else
                    sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Consignment_Reference)
                End If

                ' Values follow the column order above, so Consignment_Date is both the third
                ' column and the third value. Numbers are concatenated as they format, text goes
                ' through Str2SQL and dates through Date2SQL.
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.Consignment_Date)
                sSQL = sSQL & ", " & .DebtorID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.CustomerReference)

                sSQL = sSQL & ", " & .SenderID
                sSQL = sSQL & ", " & .SenderAddressID
                sSQL = sSQL & ", " & .SenderManAddress
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.SenderName)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.SenderContactName)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.SenderTelephoneNo)
                sSQL = sSQL & ", " & .SenderAreaID
                sSQL = sSQL & ", " & .PickupFlag
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.PickupDate)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.PickupTimeFrom)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.PickupTimeTo)

                sSQL = sSQL & ", " & .ReceiverID
                sSQL = sSQL & ", " & .ReceiverAddressID
                sSQL = sSQL & ", " & .ReceiverManAddress
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.ReceiverName)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.ReceiverContactName)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.ReceiverTelephoneNo)
                sSQL = sSQL & ", " & .ReceiverAreaID
                sSQL = sSQL & ", " & .DeliveryFlag
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.DeliveryDate)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.DeliveryTimeFrom)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.DeliveryTimeTo)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.ActualDeliveryDate)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.ActualDeliveryTime)

                sSQL = sSQL & ", " & .FinancialStatusID
                sSQL = sSQL & ", " & .PhysicalStatusID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Instructions)

                sSQL = sSQL & ", " & .FreightTypeID
                sSQL = sSQL & ", " & .SalesmanID
                sSQL = sSQL & ", " & .PrintedFlag
                sSQL = sSQL & ", " & .PODRequiredFlag

                sSQL = sSQL & ", " & .TransportModeID
                sSQL = sSQL & ", " & .ChargeZoneID

                sSQL = sSQL & ", " & .DGClassID
                sSQL = sSQL & ", " & .DGSubClassID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.DGUNIDNumber)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.DGShippingDesc)
                sSQL = sSQL & ", " & .DGPackGroupID

                sSQL = sSQL & ", " & .EnteredByID
                sSQL = sSQL & ", " & .SubTotal
                sSQL = sSQL & ", " & .OrgSubTotal
                sSQL = sSQL & ", " & .OverrideSubTotal
                sSQL = sSQL & ", " & .ExtraCharges
                sSQL = sSQL & ", " & .Tax
                sSQL = sSQL & ", " & .Total

                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Note)

                sSQL = sSQL & ", " & .Forwarding_PreforwarderID
                sSQL = sSQL & ", " & .Forwarding_OnforwarderID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Forwarding_PreforwardingReference)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Forwarding_OnforwardingReference)

                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.InsurerOfGoods)
                sSQL = sSQL & ", " & .InsuredValue
                ' LastUpdated and DateEntered are both stamped with the server's GetDate(), so the
                ' object's own values for these two columns are not used on insert.
                sSQL = sSQL & ", GetDate() "
                sSQL = sSQL & ", " & .LastUserID
                sSQL = sSQL & ", getdate() "
                sSQL = sSQL & ", " & .AutoPickup
                sSQL = sSQL & ", " & .AutoDelivery
                sSQL = sSQL & ", " & .CubicWeight
                sSQL = sSQL & ", " & .ChargeWeight
                sSQL = sSQL & ", " & .CubicOnForwardWeight
                sSQL = sSQL & ", " & .ChargeOnForwardWeight
                sSQL = sSQL & ", " & .CustomerManAddress
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.CustomerAddress)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.CustomerContactName)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.CustomerName)
                sSQL = sSQL & ", " & .CNQuoteID
                sSQL = sSQL & ", " & .CustomerOrderID
                sSQL = sSQL & ", " & .ConsignImported
                sSQL = sSQL & ", " & .WebUserID

                sSQL = sSQL & ", " & .Pickup_Monday
                sSQL = sSQL & ", " & .Pickup_Tuesday
                sSQL = sSQL & ", " & .Pickup_Wednesday
                sSQL = sSQL & ", " & .Pickup_Thursday
                sSQL = sSQL & ", " & .Pickup_Friday
                sSQL = sSQL & ", " & .Pickup_Saturday
                sSQL = sSQL & ", " & .Pickup_Sunday

                sSQL = sSQL & ", " & .AutoCreate
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.AutoCreate_StartDate)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.AutoCreate_EndDate)
                sSQL = sSQL & ", " & .AutoCreate_DaysPriorToPickup

                ' Code is stored as a quoted literal. Uniqueness is not checked here;
                ' IsExist_ConsignmentTemplate is the check for that.
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Description)

                sSQL = sSQL & ", " & .PickupDepotID
                sSQL = sSQL & ", " & .DeliveryDepotID

                ' The VALUES list closes with a line break, so any statement the caller appends
                ' starts on a new line of the batch.
                sSQL = sSQL & " ) " & vbNewLine

            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Builds an UPDATE that rewrites every editable column of the row whose ID equals the object's
    ''' ID. Consignment_Number, DateEntered and InvoiceID are not in the SET list, so an update
    ''' leaves them as stored. On an exception the logging statement is returned instead.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_Consignment(ByVal typTMS_Consignment As cls_TMS_ConsignmentTemplate, _
                                              ByVal typConnection As clsConnectionVars) As String


        Dim sSQL As String = ""

        Try

            With typTMS_Consignment

                sSQL = " UPDATE [TMS_ConsignmentTemplate] "
                sSQL += " SET "

                sSQL += " [Consignment_Reference] = " & typConnection.dbcConnector.Str2SQL(.Consignment_Reference)

                sSQL += ", [Consignment_Date] = " & typConnection.dbcConnector.Date2SQL(.Consignment_Date)
                ' DebtorID is written from the Customer object's ID, not from the DebtorID
                ' property that Populate_TMS_Consignment fills. Customer must be set before
                ' calling; when it is Nothing, this line throws and the method returns the logging
                ' statement.
                sSQL += ", [DebtorID] = " & .Customer.ID
                sSQL += ", [CustomerReference] = " & typConnection.dbcConnector.Str2SQL(.CustomerReference)

                sSQL += ", [SenderID] = " & .SenderID
                sSQL += ", [SenderAddressID] = " & .SenderAddressID
                sSQL += ", [SenderManAddress] = " & .SenderManAddress
                sSQL += ", [SenderName] = " & typConnection.dbcConnector.Str2SQL(.SenderName)
                sSQL += ", [SenderContactName] = " & typConnection.dbcConnector.Str2SQL(.SenderContactName)
                sSQL += ", [SenderTelephoneNo] = " & typConnection.dbcConnector.Str2SQL(.SenderTelephoneNo)
                sSQL += ", [SenderAreaID] = " & .SenderAreaID
                sSQL += ", [PickupFlag] = " & .PickupFlag
                sSQL += ", [PickupDate] = " & typConnection.dbcConnector.Date2SQL(.PickupDate)
                sSQL += ", [PickupTimeFrom] = " & typConnection.dbcConnector.Date2SQL(.PickupTimeFrom)
                sSQL += ", [PickupTimeTo] = " & typConnection.dbcConnector.Date2SQL(.PickupTimeTo)

                sSQL += ", [ReceiverID] = " & .ReceiverID
                sSQL += ", [ReceiverAddressID] = " & .ReceiverAddressID
                sSQL += ", [ReceiverManAddress] = " & .ReceiverManAddress
                sSQL += ", [ReceiverName] = " & typConnection.dbcConnector.Str2SQL(.ReceiverName)
                sSQL += ", [ReceiverContactName] = " & typConnection.dbcConnector.Str2SQL(.ReceiverContactName)
                sSQL += ", [ReceiverTelephoneNo] = " & typConnection.dbcConnector.Str2SQL(.ReceiverTelephoneNo)
                sSQL += ", [ReceiverAreaID] = " & .ReceiverAreaID
                sSQL += ", [DeliveryFlag] = " & .DeliveryFlag
                sSQL += ", [DeliveryDate] = " & typConnection.dbcConnector.Date2SQL(.DeliveryDate)
                sSQL += ", [DeliveryTimeFrom] = " & typConnection.dbcConnector.Date2SQL(.DeliveryTimeFrom)
                sSQL += ", [DeliveryTimeTo] = " & typConnection.dbcConnector.Date2SQL(.DeliveryTimeTo)
                sSQL += ", [ActualDeliveryDate] = " & typConnection.dbcConnector.Date2SQL(.ActualDeliveryDate)
                sSQL += ", [ActualDeliveryTime] = " & typConnection.dbcConnector.Date2SQL(.ActualDeliveryTime)

                sSQL += ", [FinancialStatusID] = " & .FinancialStatusID
                sSQL += ", [PhysicalStatusID] = " & .PhysicalStatusID
                sSQL += ", [Instructions] = " & typConnection.dbcConnector.Str2SQL(.Instructions)

                sSQL += ", [FreightTypeID] = " & .FreightTypeID
                sSQL += ", [SalesmanID] = " & .SalesmanID
                sSQL += ", [PrintedFlag] = " & .PrintedFlag
                sSQL += ", [PODRequiredFlag] = " & .PODRequiredFlag

                sSQL += ", [TransportModeID] = " & .TransportModeID
                sSQL += ", [ChargeZoneID] = " & .ChargeZoneID

                sSQL += ", [DGClassID] = " & .DGClassID
                sSQL += ", [DGSubClassID] = " & .DGSubClassID
                sSQL += ", [DGUNIDNumber] = " & typConnection.dbcConnector.Str2SQL(.DGUNIDNumber)
                sSQL += ", [DGShippingDesc] = " & typConnection.dbcConnector.Str2SQL(.DGShippingDesc)
                sSQL += ", [DGPAckGroupID] = " & .DGPackGroupID

                sSQL += ", [EnteredByID] = " & .EnteredByID
                sSQL += ", [SubTotal] = " & .SubTotal
                sSQL += ", [OrgSubTotal] = " & .OrgSubTotal
                sSQL += ", [OverrideSubTotal] = " & .OverrideSubTotal
                sSQL += ", [ExtraCharges] = " & .ExtraCharges
                sSQL += ", [Tax] = " & .Tax
                sSQL += ", [Total] = " & .Total
                sSQL += ", [Note] = " & typConnection.dbcConnector.Str2SQL(.Note)
                sSQL += ", [Forwarding_PreforwarderID] = " & .Forwarding_PreforwarderID
                sSQL += ", [Forwarding_OnforwarderID] = " & .Forwarding_OnforwarderID
                sSQL += ", [Forwarding_PreforwardingReference] = " & typConnection.dbcConnector.Str2SQL(.Forwarding_PreforwardingReference)
                sSQL += ", [Forwarding_OnforwardingReference] = " & typConnection.dbcConnector.Str2SQL(.Forwarding_OnforwardingReference)

                sSQL += ", [InsurerOfGoods] = " & typConnection.dbcConnector.Str2SQL(.InsurerOfGoods)
                sSQL += ", [InsuredValue] = " & .InsuredValue
                ' LastUpdated is set from the server clock on every update, whatever the object
                ' holds.
                sSQL += ", [LastUpdated] = GetDate() "
                sSQL += ", [LastUserID] = " & .LastUserID
                sSQL += ", [AutoPickup] = " & .AutoPickup
                sSQL += ", [AutoDelivery] = " & .AutoDelivery
                sSQL += ", [CubicWeight] = " & .CubicWeight
                sSQL += ", [ChargeWeight] = " & .ChargeWeight
                sSQL += ", [CubicOnForwardWeight] = " & .CubicOnForwardWeight
                sSQL += ", [ChargeOnForwardWeight] = " & .ChargeOnForwardWeight
                sSQL += ", [CustomerManAddress] = " & .CustomerManAddress
                sSQL += ", [CustomerAddress] = " & typConnection.dbcConnector.Str2SQL(.CustomerAddress)
                sSQL += ", [CustomerContactName] = " & typConnection.dbcConnector.Str2SQL(.CustomerContactName)
                sSQL += ", [CustomerName] = " & typConnection.dbcConnector.Str2SQL(.CustomerName)
                sSQL += ", [CNQuoteID] = " & .CNQuoteID
                sSQL += ", [CustomerOrderID] = " & .CustomerOrderID
                sSQL += ", [ConsignImported] = " & .ConsignImported
                sSQL += ", [WebUserID] = " & .WebUserID

                sSQL += ", [Pickup_Monday] = " & .Pickup_Monday
                sSQL += ", [Pickup_Tuesday] = " & .Pickup_Tuesday
                sSQL += ", [Pickup_Wednesday] = " & .Pickup_Wednesday
                sSQL += ", [Pickup_Thursday] = " & .Pickup_Thursday
                sSQL += ", [Pickup_Friday] = " & .Pickup_Friday
                sSQL += ", [Pickup_Saturday] = " & .Pickup_Saturday
                sSQL += ", [Pickup_Sunday] = " & .Pickup_Sunday

                sSQL += ", [AutoCreate] = " & .AutoCreate
                sSQL += ", [AutoCreate_StartDate] = " & typConnection.dbcConnector.Date2SQL(.AutoCreate_StartDate)
                sSQL += ", [AutoCreate_EndDate] = " & typConnection.dbcConnector.Date2SQL(.AutoCreate_EndDate)
                sSQL += ", [AutoCreate_DaysPriorToPickup] = " & .AutoCreate_DaysPriorToPickup

                sSQL += ", [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL += ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)

                sSQL += ", [PickupDepotID] = " & .PickupDepotID
                sSQL += ", [DeliveryDepotID] = " & .DeliveryDepotID

                ' The ID is the only key in the WHERE clause, so an object whose ID is 0 updates
                ' only a row whose ID is 0.
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL += CStr(.ID)
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Saves a new template: both addresses, then the header row, then its lines and extra charges.
    ''' When bUseTransaction is False, this method begins the connector transaction itself and
    ''' commits or rolls it back before returning. When True, it leaves commit and rollback to the
    ''' caller. On success the object's ID and Consignment_Number hold the stored values.
    ''' </summary>
    Public Shadows Shared Function InsertConsignment(ByVal typConsignment As cls_TMS_ConsignmentTemplate, _
                               ByVal typConnection As clsConnectionVars, _
                               Optional ByVal bUseTransaction As Boolean = False) As Boolean


        Dim sSQL As String
        Dim sSQLConsignmentLineLastSerialNo As String = ""
        ' bOK starts False and each step sets it only on success, so a step skipped because an
        ' earlier one failed leaves it False.
        Dim bOK As Boolean = False

        Try
            sSQL = ""
            sSQLConsignmentLineLastSerialNo = ""
            With typConsignment

                If bUseTransaction = False Then
                    typConnection.dbcConnector.BeginTransaction()
                End If

                ' SaveAddress returns the address row ID; values above -1 count as success. The
                ' receiver address is saved only if the sender address was.
                .SenderAddressID = clsAddress.SaveAddress(typConsignment.SenderAddress, typConnection)
                If (.SenderAddressID > -1) Then
                    bOK = True
                End If
                If bOK = True Then
                    .ReceiverAddressID = clsAddress.SaveAddress(.ReceiverAddress, typConnection)
                    bOK = False
                    If (.ReceiverAddressID > -1) Then
                        bOK = True
                    End If
                End If


                If bOK = True Then
                    ' The template number is produced in SQL by the CONSIGNMENT_TEMPLATE numbering
                    ' and kept in @ConsignmentNo. The INSERT then uses that variable unquoted as
                    ' its Consignment_Number value, so generation and insert run in one batch.
                    sSQL = "DECLARE @ConsignmentNo AS Varchar(50) " & vbNewLine
                    sSQL = sSQL & " SET @ConsignmentNo = (" & clsCommonFunctions.GenerateNumber(typConnection, "CONSIGNMENT_TEMPLATE", "", "", False, "", 0, False) & ")"
                    sSQL = sSQL & clsConsignmentTemplate.GetSQL_Insert_TMS_Consignment(typConsignment, typConnection, "@ConsignmentNo")
                    ' The header is executed on its own first, because the new identity is needed
                    ' before the line SQL can be built.
                    bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
                End If

                If bOK = True Then
                    ' Identity is read right after the header insert. The stored number is then
                    ' read back, because it was generated inside SQL and the object still holds
                    ' its previous number.
                    .ID = typConnection.dbcConnector.Identity

                    .Consignment_Number = GetConsignmentNo(.ID, typConnection)

                    ' A non-positive identity is treated as a failed insert, and the lines are not
                    ' saved.
                    bOK = .ID > 0
                    If (bOK = True) Then
                        'save consignment lines and also the serial number of the last consignment line
                        sSQL = "DECLARE @ConsignmentID AS  Bigint " & vbNewLine
                        ' @ConsignmentID is declared with the new header ID at the start of the
                        ' batch that the line and extra-charge SQL are appended to.
                        sSQL = sSQL & " SET @ConsignmentID = " & typConsignment.ID & vbCrLf
                        sSQLConsignmentLineLastSerialNo = clsConsignmentTemplateLine.SaveConsignmentLines(typConsignment, typConnection)
                        ' SaveConsignmentLines returns SQL text, and an empty string is treated as
                        ' failure.
                        bOK = (sSQLConsignmentLineLastSerialNo <> "")
                        sSQL = sSQL & sSQLConsignmentLineLastSerialNo

                    End If
                End If

                If (bOK = True) Then
                    sSQL = sSQL & clsConsignmentTemplateExtraCharge.SaveConsignmentExtraChargeLines(typConsignment, typConnection)
                    ' Lines and extra charges go to the database in a second ExecTransaction call;
                    ' the extra-charge SQL is appended without an emptiness check.
                    bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
                End If

                ' A transaction is committed or rolled back here only if this method began it. A
                ' failure under a caller's transaction just returns False.
                If bUseTransaction = False Then
                    If bOK = True Then
                        bOK = typConnection.dbcConnector.CommitTransaction
                    End If
                    ' A failed commit also lands here, since it sets bOK to False.
                    If bOK = False Then
                        typConnection.dbcConnector.RollbackTransaction()
                        typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        Return False
                    End If
                End If
            End With


        Catch Ex As Exception
            ' On an exception, the rollback again applies only when this method began the
            ' transaction.
            If bUseTransaction = False Then
                typConnection.dbcConnector.RollbackTransaction()
            End If
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
            Return False


        End Try

        Return bOK

    End Function

    ''' <summary>
    ''' Rewrites an existing template, its lines and its extra charges in one transaction that this
    ''' method always begins itself. Returns True only when the batch ran and the commit succeeded.
    ''' </summary>
    Public Shadows Shared Function UpdateConsignment(ByVal typConsignment As cls_TMS_ConsignmentTemplate, _
                               ByVal typConnection As clsConnectionVars) As Boolean
        Dim bUpdateConsignment As Boolean = False
        Dim bTransactionStarted As Boolean = False

        Try

            Dim bTransactionOK As Boolean
            Dim sSQL, sSQLConsignmentLines As String
            sSQL = ""
            sSQLConsignmentLines = ""

            ' If the transaction cannot start, Exit Try skips everything and no error is reported,
            ' so the method returns False.
            bTransactionStarted = typConnection.dbcConnector.BeginTransaction
            If bTransactionStarted = False Then
                Exit Try
            End If
            'Update the Address to the Debtor, this should have happened when the debtor was changed, but just in case.
            typConsignment.SenderAddressID = clsAddress.SaveAddress(typConsignment.SenderAddress, typConnection)
            ' Addresses are saved first so the UPDATE carries their current IDs. An ID of -1 or
            ' less stops the update before any SQL batch is built.
            bTransactionOK = typConsignment.SenderAddressID > -1
            If bTransactionOK = True Then
                typConsignment.ReceiverAddressID = clsAddress.SaveAddress(typConsignment.ReceiverAddress, typConnection)
                bTransactionOK = typConsignment.ReceiverAddressID > -1
            End If

            If (bTransactionOK = True) Then
                ' The header UPDATE, the line SQL and the extra-charge SQL are joined into one
                ' batch, prefixed with @ConsignmentID set to the template's ID, and executed with
                ' a single ExecTransaction call.
                sSQL = "DECLARE @ConsignmentID AS Bigint " & vbNewLine
                sSQL = sSQL & "SET @ConsignmentID = " & typConsignment.ID & "" & vbCrLf
                sSQL = sSQL & GetSQL_Update_TMS_Consignment(typConsignment, typConnection) & vbCrLf
                sSQLConsignmentLines = clsConsignmentTemplateLine.SaveConsignmentLines(typConsignment, typConnection)
                ' An empty line-SQL string means the line save failed, and the batch is never
                ' executed.
                bTransactionOK = (sSQLConsignmentLines <> "")
                sSQL = sSQL & sSQLConsignmentLines
            End If

            If (bTransactionOK = True) Then
                sSQL = sSQL & clsConsignmentTemplateExtraCharge.SaveConsignmentExtraChargeLines(typConsignment, typConnection) & vbCrLf
                bTransactionOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If
            If bTransactionOK = True Then
                bTransactionOK = typConnection.dbcConnector.CommitTransaction()

            End If

            ' Any failed step or commit rolls back. The handler is called only if the connector
            ' has an exception recorded, so a failure without one returns False silently.
            If bTransactionOK = False Then
                typConnection.dbcConnector.RollbackTransaction()
                Dim exError As Exception = typConnection.dbcConnector.GetErrorException
                If exError Is Nothing = False Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
                End If
            End If

            bUpdateConsignment = bTransactionOK

        Catch ex As Exception
            ' bTransactionStarted ensures a rollback is attempted only for a transaction this call
            ' actually opened.
            If bTransactionStarted = True Then
                typConnection.dbcConnector.RollbackTransaction()
            End If
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return bUpdateConsignment

    End Function


    ''' <summary>
    ''' Reads back the Consignment_Number stored for a template ID. Returns an empty string when no
    ''' row matches or the query fails; a failure is also reported through the handler.
    ''' </summary>
    Private Shared Function GetConsignmentNo(ByVal lConsignmentID As Long, _
                              ByVal typConnection As clsConnectionVars) As String


        Dim sSQL As String = ""
        Dim sConsignmentNumber As String = ""
        Try

            Dim dstDataset As DataSet

            sSQL = ""
            sSQL = "SELECT [Consignment_Number] FROM TMS_ConsignmentTemplate WHERE [ID] = " & lConsignmentID
            dstDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.True
                Case DBConnector.TrueFalseErrorType.False
                    ' Only the first row is read, and ToString turns a NULL number into an empty
                    ' string.
                    sConsignmentNumber = dstDataset.Tables(0).Rows(0).Item("Consignment_Number").ToString
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return sConsignmentNumber

    End Function


    ''' <summary>
    ''' Loads a template by ID by building the WHERE clause and delegating to the search-clause
    ''' overload. An unknown ID yields a new, unpopulated object rather than Nothing.
    ''' </summary>
    Public Shared Function GetConsignment(ByVal lConsignmentID As Long, ByVal typConnection As clsConnectionVars) As cls_TMS_ConsignmentTemplate
        Dim typConsignment As New cls_TMS_ConsignmentTemplate

        Try

            typConsignment = GetConsignment(" WHERE [ID] = " & lConsignmentID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typConsignment
    End Function


    ''' <summary>
    ''' Loads a template by an arbitrary search clause, which is passed verbatim to
    ''' GetSQL_TMS_Consignment. If several rows match, only the first is used; if none match, the
    ''' fresh object is returned as is.
    ''' </summary>
    Public Shared Function GetConsignment(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_TMS_ConsignmentTemplate
        Dim typConsignment As New cls_TMS_ConsignmentTemplate
        Dim sSQL As String
        Dim Rds As DataSet

        Try

            sSQL = GetSQL_TMS_Consignment(sSearchClause, typConnection)

            Rds = typConnection.dbcConnector.GetDataSet(sSQL)


            Select Case typConnection.dbcConnector.DatasetIsEmpty(Rds)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.True
                    Exit Try
                Case DBConnector.TrueFalseErrorType.False
                    ' Populate_TMS_Consignment must run first, because the following calls read
                    ' what it sets: the two address IDs, and the template ID used to fetch lines
                    ' and extra charges. The area and debtor helpers also take the populated
                    ' object.
                    Populate_TMS_Consignment(Rds, typConsignment, typConnection)

                    clsAddress.GetAddress(typConnection, typConsignment.SenderAddressID, typConsignment.SenderAddress)
                    clsAddress.GetAddress(typConnection, typConsignment.ReceiverAddressID, typConsignment.ReceiverAddress)

                    clsConsignment.PopulateSenderArea(typConsignment, typConnection)
                    clsConsignment.PopulateReceiverArea(typConsignment, typConnection)
                    clsConsignment.PopulateDebtor(typConsignment, typConnection)
                    ' Lines and extra charges are read from the template tables through the
                    ' general consignment readers, selected by the ConsignmentTemplateLine and
                    ' ConsignmentTemplateExtraCharges enum values. Lines are assigned from the
                    ' return value; extra charges are not assigned here, because the call receives
                    ' the object itself.
                    typConsignment.ConsignmentLines = clsConsignmentLine.GetConsignmentLines(typConsignment.ID, typConnection, clsConsignmentLine.EnumConsignmentLineTable.ConsignmentTemplateLine, False)
                    clsConsignmentExtraCharge.GetConsignmentExtraCharges(typConsignment, typConnection, clsConsignmentExtraCharge.EnumConsignmentExtraChargesTable.ConsignmentTemplateExtraCharges, False)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        ' The object is returned even after an error or an empty result, so callers always receive
        ' an object rather than Nothing.
        Return typConsignment
    End Function


End Class
