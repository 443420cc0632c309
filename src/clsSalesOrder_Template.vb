''' <summary>
''' Moves sales order templates between the SalesOrder_Template table and cls_SalesOrder objects
''' through shared methods, plus one instance lookup method for a text box. Reads build a SELECT
''' with GetSQL_SalesOrder and map row 0 through Populate_SalesOrder. GetSalesOrder can then add the
''' destination address, debtor, warehouse flags and fleet, and GetSalesOrderDetail also adds lines
''' and extra charges. Inserts and updates write the address, fleet or odometer reading, header,
''' lines and extra charges in that order, with most steps gated on the success flag of the step
''' before. The bWithinTxn argument decides whether the method or its caller begins, commits and
''' rolls back the transaction. Shared fields cache status IDs and default values once they are
''' first loaded.
''' </summary>
Public Class clsSalesOrder_Template
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' Update Financial Status ID
    ''' </summary>
    ''' <param name="lFinancialStatusID"></param>
    ''' <param name="lSalesTemplateID"></param>
    ''' <param name="bWithinTxn"></param>
    ''' <param name="lSalesOrderID"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function UpdateFinancialStatusID(ByVal lFinancialStatusID As Long, ByVal lSalesTemplateID As Long, ByVal bWithinTxn As Boolean, ByVal lSalesOrderID As Long, typConnection As clsConnectionVars) As Boolean
        ' Starts as False, so an exception caught below leaves the result False. Otherwise the
        ' result is whatever ExecTransaction returns, passed back unchanged when the caller owns
        ' the transaction.
        UpdateFinancialStatusID = False

        Try
            Dim SQL As String = ""
            Dim dbDatabaseObject As DBConnector.iDatabaseInterface

            ' Both IDs are concatenated as plain numbers. For example, lFinancialStatusID 5 and
            ' lSalesTemplateID 42 give UPDATE [SalesOrder_Template] SET FinancialStatusID = 5
            ' WHERE [ID] = 42, which touches only that one column on rows with that ID.
            SQL = "UPDATE [SalesOrder_Template] SET FinancialStatusID = " & lFinancialStatusID
            SQL &= " WHERE [ID] = " & lSalesTemplateID

            dbDatabaseObject = typConnection.dbcConnector
            ' When bWithinTxn is False this method owns the transaction: it begins one here and
            ' commits or rolls it back below. When True, the caller has already begun one and
            ' remains responsible for finishing it.
            If bWithinTxn = False Then dbDatabaseObject.BeginTransaction()
            UpdateFinancialStatusID = dbDatabaseObject.ExecTransaction(SQL)
            ' Commit or rollback happens only for a transaction begun here; inside a caller's
            ' transaction the Boolean result is returned and the caller decides.
            If bWithinTxn = False Then
                If UpdateFinancialStatusID = True Then
                    Call dbDatabaseObject.CommitTransaction()
                Else
                    Call dbDatabaseObject.RollbackTransaction()
                End If
            End If
            dbDatabaseObject = Nothing

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Shared function which retrieves a sales order object from the database
    ''' </summary>
    ''' <param name="lSalesOrderID"></param>
    ''' <param name="typConnection">Database Connection object</param>
    ''' <param name="bHeaderOnly">boolean indicating whether only the header should be populated (without address, customer, warehouse and fleet details).</param>
    ''' <returns></returns>
    Public Shared Function GetSalesOrder(ByVal lSalesOrderID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bHeaderOnly As Boolean = False) As cls_SalesOrder
        ' The blank object assigned first is what the caller receives if building the clause
        ' throws. Otherwise the numeric ID becomes a clause, e.g. 42 gives " WHERE [ID] = 42", and
        ' the work, including the header-only choice, is delegated to the search-clause overload.
        GetSalesOrder = New cls_SalesOrder
        Try
            GetSalesOrder = GetSalesOrder(" WHERE [ID] = " & lSalesOrderID, typConnection, bHeaderOnly)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Get Sales Order object for passed search clause
    ''' </summary>
    ''' <param name="sSearchClause"></param>
    ''' <param name="typConnection"></param>
    ''' <param name="bHeaderOnly"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetSalesOrder(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars, Optional ByVal bHeaderOnly As Boolean = False) As cls_SalesOrder
        ' Returns a blank cls_SalesOrder when the query fails or matches nothing, because
        ' Populate_SalesOrder then hands back a new, unfilled object. Only row 0 is used, so a
        ' clause matching several templates yields the first row the database returns.
        GetSalesOrder = New cls_SalesOrder
        Try
            Dim SQL As String = ""

            ' Retrieve Sales Order details
            SQL = GetSQL_SalesOrder(typConnection, sSearchClause)
            ' Population must finish before the lookups below, since they read
            ' DestinationAddressID, CustomerID, WarehouseID and NumField1 from the object built
            ' here.
            GetSalesOrder = Populate_SalesOrder(typConnection.dbcConnector.GetDataSet(SQL), typConnection, 0)

            ' With bHeaderOnly True the object carries only table columns, and the destination
            ' address, Customer, warehouse flags and Fleet keep the values a new cls_SalesOrder
            ' starts with. With False the lookups run even on a blank object when no row matched,
            ' using its default IDs.
            If bHeaderOnly = False Then
                ' GetAddress is given the order's DestinationAddress object and fills it from the
                ' address row whose ID is DestinationAddressID.
                Call clsAddress.GetAddress(typConnection, GetSalesOrder.DestinationAddressID, GetSalesOrder.DestinationAddress)
                ' The debtor comes from clsDebtor.GetDebtor with both trailing flags False;
                ' PopulateCustomer is a separate route that also fills the debtor's postal
                ' address.
                GetSalesOrder.Customer = clsDebtor.GetDebtor(GetSalesOrder.CustomerID, typConnection, False, False)

                ' Populate warehouse for sales order
                PopulateWarehouse(GetSalesOrder, typConnection)

                ' Populate Fleet for sales order
                PopulateFleet(GetSalesOrder, typConnection)

            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Shared function which handles updating and saving of a Sales Order
    ''' </summary>
    ''' <param name="typSalesOrder"></param>
    ''' <param name="bFinancialOnly"></param>
    ''' <param name="typConnection"></param>
    ''' <param name="bDeleteLines"></param>
    ''' <param name="bWithinTxn"></param>
    ''' <returns></returns>
    Public Shared Function UpdateSalesOrder(ByVal typSalesOrder As cls_SalesOrder,
                                            ByVal bFinancialOnly As Boolean,
                                            ByVal typConnection As clsConnectionVars,
                                            Optional ByVal bDeleteLines As Boolean = False,
                                            Optional ByVal bWithinTxn As Boolean = False) As Boolean
        ' Result starts False. Steps run in a fixed order: destination address, fleet or odometer,
        ' header, lines, extra charges, then commit. Each later step reads bSuccess, so in a full
        ' save one failure skips the rest and leads to a rollback when this method owns the
        ' transaction.
        UpdateSalesOrder = False
        Try
            Dim SQL As String = ""
            Dim bSuccess As Boolean = False

            ' Load default values
            If _typDefault Is Nothing Then _typDefault = New clsDefaultValueVar(typConnection, "SALES_ORDER")

            ' With bWithinTxn False, every write below, from address to extra charges, joins one
            ' transaction begun here, so a failure at any step can be undone as a whole. With
            ' True, the caller's open transaction is used and nothing here begins, commits or
            ' rolls it back.
            If bWithinTxn = False Then typConnection.dbcConnector.BeginTransaction()

            ' Financial-only saves leave the destination address untouched and start with bSuccess
            ' False; the checks below accept bFinancialOnly in place of success so the fleet and
            ' header steps still run.
            If bFinancialOnly = False Then
                ' Update Sales Order Addresses
                typSalesOrder.DestinationAddressID = clsAddress.SaveAddress(typSalesOrder.DestinationAddress, typConnection)

                ' Any address ID below 0 counts as failure. Example: a return of 17 stores 17 and
                ' sets bSuccess True; a return of -1 stores -1 on the object, leaves bSuccess
                ' False, and in a full save every later step is skipped and the transaction rolled
                ' back.
                If typSalesOrder.DestinationAddressID > -1 Then
                    bSuccess = True
                End If

            End If

            ' Fleet work happens only for orders with _HasFleetDetails set, and only after a
            ' successful address save or in financial-only mode. NumField1 holds the fleet
            ' record's ID, with 0 meaning no fleet row exists yet.
            If typSalesOrder._HasFleetDetails = True AndAlso (bSuccess = True Or bFinancialOnly = True) Then
                If typSalesOrder.NumField1 = 0 Then

                    ' Fleet does not yet exist
                    ' Create and save it
                    bSuccess = clsFleet.InsertFleet(typSalesOrder.Fleet, typConnection, True)
                    ' The new fleet's ID is copied into NumField1 before the header statement is
                    ' built, so the saved header links to the fleet just inserted.
                    typSalesOrder.NumField1 = typSalesOrder.Fleet.ID

                Else

                    ' Update - fleet exists
                    ' if new odo reading has been entered, add to odometer readings and update
                    If typSalesOrder.Fleet.OdometerIndicated > 0 Then

                        ' New odo entered, save to readings and update fleet with new odo
                        Dim typOdoReading As cls_TMS_OdometerReading = clsFleet.PopulateOdometerReading(typSalesOrder.Fleet, typConnection)
                        ' The reading is tied to the existing fleet's ID here, whatever
                        ' PopulateOdometerReading put in FleetID.
                        typOdoReading.FleetID = typSalesOrder.Fleet.ID

                        ' Add reading line
                        SQL = clsOdometerReading.GetSQL_Insert_TMS_OdometerReading(typOdoReading, typConnection)
                        ' The reading row is inserted before the fleet is updated from it; if the
                        ' insert fails, the fleet update is skipped and bSuccess stays False. An
                        ' OdometerIndicated of 0 or less skips both statements and keeps the
                        ' earlier bSuccess.
                        bSuccess = typConnection.dbcConnector.ExecTransaction(SQL)

                        ' Update fleet with reading
                        If bSuccess = True Then
                            SQL = clsFleet.GetSQL_UpdateFleetOdo(typOdoReading, typConnection)
                            bSuccess = typConnection.dbcConnector.ExecTransaction(SQL)
                        End If

                    End If

                End If

            End If

            ' update sales order
            If (bSuccess = True) Or (bFinancialOnly = True) Then
                ' The header is written when the earlier steps succeeded, or in any case in
                ' financial-only mode, where the result of this statement replaces the earlier
                ' bSuccess. Every stored column is rewritten from the object, not only the
                ' financial ones.
                SQL = GetSQL_Update_SalesOrder(typSalesOrder, typConnection)
                bSuccess = typConnection.dbcConnector.ExecTransaction(SQL)
            End If

            ' update lines
            If bSuccess = True Then
                ' Lines are saved after the header and inside the same transaction, with the whole
                ' order passed in.
                bSuccess = clsSalesOrderLine_Template.SaveSalesOrderLines(typSalesOrder, typConnection)

            End If

            ' update extra charges
            If bSuccess = True Then
                bSuccess = clsSalesOrderExtraCharge_Template.SaveSalesOrderExtraCharges(typSalesOrder, typConnection)
            End If

            ' Commit and rollback happen only when this method began the transaction. Inside a
            ' caller's transaction a False result is returned with no rollback, leaving the caller
            ' to undo the work.
            If bWithinTxn = False Then

                ' if transaction, commit
                If bSuccess Then bSuccess = typConnection.dbcConnector.CommitTransaction()

                ' with any failures, rollback transaction
                If bSuccess = False Then
                    typConnection.dbcConnector.RollbackTransaction()

                    ' if we have a system error
                    If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    End If

                End If

            End If

            Return bSuccess

        Catch ex As Exception
            ' An unexpected exception rolls back only a transaction begun here; inside a caller's
            ' transaction the caller receives False and handles the rollback.
            If bWithinTxn = False Then
                typConnection.dbcConnector.RollbackTransaction()
            End If
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Shared function which handles inserting and saving of a Sales Order
    ''' </summary>
    ''' <param name="typSalesOrder"></param>
    ''' <param name="typConnection"></param>
    ''' <param name="bWithinTxn"></param>
    ''' <returns></returns>
    Public Shared Function InsertSalesOrder(ByVal typSalesOrder As cls_SalesOrder, ByVal typConnection As clsConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As String
        ' Returns the generated order number on success and an empty string on any failure,
        ' exceptions included, so callers test for an empty result rather than a Boolean.
        InsertSalesOrder = ""

        Try
            Dim bSuccess As Boolean = False
            Dim SQL As String = ""
            Dim dtsDataset As DataSet

            ' assign a Backorder number
            typSalesOrder.BackOrderNo = "00"

            ' Every new template gets BackOrderNo "00", set just above before anything is written.
            ' As in UpdateSalesOrder, bWithinTxn False means this method begins the transaction
            ' and must commit or roll it back.
            If bWithinTxn = False Then typConnection.dbcConnector.BeginTransaction()

            ' Update Sales Order Addresses
            typSalesOrder.DestinationAddressID = clsAddress.SaveAddress(typSalesOrder.DestinationAddress, typConnection)
            ' A negative address ID leaves bSuccess False, which skips the fleet step and the
            ' number generation below.
            If typSalesOrder.DestinationAddressID > -1 Then
                bSuccess = True
            End If

            ' There is no financial-only mode here, so fleet work always requires a successful
            ' address save.
            If typSalesOrder._HasFleetDetails = True AndAlso bSuccess = True Then

                If typSalesOrder.NumField1 = 0 Then

                    ' Fleet does not yet exist
                    ' Create and save it
                    bSuccess = clsFleet.InsertFleet(typSalesOrder.Fleet, typConnection, True)
                    ' NumField1 receives the new fleet ID before GetSQL_Insert_SalesOrder builds
                    ' the header, so the template row stores the fleet link.
                    typSalesOrder.NumField1 = typSalesOrder.Fleet.ID

                Else

                    ' Update - fleet exists
                    ' if new odo reading has been entered, add to odometer readings and update
                    If typSalesOrder.Fleet.OdometerIndicated > 0 Then

                        ' New odo entered, save to readings and update fleet with new odo
                        Dim typOdoReading As cls_TMS_OdometerReading = clsFleet.PopulateOdometerReading(typSalesOrder.Fleet, typConnection)
                        ' Same two-step odometer handling as UpdateSalesOrder: insert the reading,
                        ' then update the fleet only if that insert succeeded.
                        typOdoReading.FleetID = typSalesOrder.Fleet.ID

                        ' Add reading line
                        SQL = clsOdometerReading.GetSQL_Insert_TMS_OdometerReading(typOdoReading, typConnection)
                        bSuccess = typConnection.dbcConnector.ExecTransaction(SQL)

                        ' Update fleet with reading
                        If bSuccess = True Then
                            SQL = clsFleet.GetSQL_UpdateFleetOdo(typOdoReading, typConnection)
                            bSuccess = typConnection.dbcConnector.ExecTransaction(SQL)
                        End If

                    End If

                End If

            End If

            ' insert header
            If bSuccess = True Then
                ' The order number is produced on the server within the same batch: GenerateNumber
                ' returns SQL text that is wrapped in SET @OrderNo = (...), and
                ' GetSQL_Insert_SalesOrder writes @OrderNo into the OrderNo column. The DECLARE
                ' and SET must therefore come before the INSERT in a single ExecTransaction call.
                SQL &= "DECLARE @OrderNo as nvarchar(20)" & vbNewLine
                SQL &= "SET @OrderNo = (" & clsCommonFunctions.GenerateNumber(typConnection, "SALES_ORDER_TEMPLATE", "", "", False, "", 0, False) & ")" & vbNewLine
            End If
            SQL &= GetSQL_Insert_SalesOrder(typSalesOrder, typConnection)

            bSuccess = typConnection.dbcConnector.ExecTransaction(SQL)
            ' Identity is read straight after the insert so it refers to the row just added; the
            ' ID is needed both for the order number read-back and for saving lines and charges.
            typSalesOrder.ID = typConnection.dbcConnector.Identity

            ' The generated number exists only in the database at this point, so it is read back
            ' by the new ID. Example: if the insert produced ID 42, SELECT OrderNo FROM
            ' SalesOrder_Template WHERE ID = 42 returns the number, which is then copied onto the
            ' object.
            SQL = "SELECT OrderNo FROM SalesOrder_Template WHERE ID = " & typSalesOrder.ID
            dtsDataset = typConnection.dbcConnector.GetDataSet(SQL)
            ' DatasetIsEmpty returning False means at least one row came back; an empty or failed
            ' read leaves the object's OrderNo as it was.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = DBConnector.TrueFalseErrorType.False Then
                typSalesOrder.OrderNo = dtsDataset.Tables(0).Rows(0).Item("OrderNo").ToString
            End If

            ' insert lines
            If bSuccess = True Then
                ' Lines and then extra charges are saved only if the header insert succeeded,
                ' reusing the ID just assigned.
                bSuccess = clsSalesOrderLine_Template.SaveSalesOrderLines(typSalesOrder, typConnection)
            End If

            ' update extra charges
            If bSuccess = True Then
                bSuccess = clsSalesOrderExtraCharge_Template.SaveSalesOrderExtraCharges(typSalesOrder, typConnection)
            End If

            ' Same commit or rollback handling as UpdateSalesOrder, applied only when this method
            ' began the transaction; a failed commit also rolls back.
            If bWithinTxn = False Then

                ' if transaction, commit
                If bSuccess Then bSuccess = typConnection.dbcConnector.CommitTransaction()

                ' with any failures, rollback transaction
                If bSuccess = False Then
                    typConnection.dbcConnector.RollbackTransaction()

                    ' if we have a system error
                    If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    End If

                End If

            End If

            ' On success the caller receives the OrderNo read back above; a failed step or commit
            ' yields an empty string, even though the object may already hold the new ID and
            ' number.
            If bSuccess Then
                InsertSalesOrder = typSalesOrder.OrderNo

            Else
                InsertSalesOrder = ""
            End If


        Catch ex As Exception
            ' After an exception the result stays the empty string assigned at the start.
            If bWithinTxn = False Then
                typConnection.dbcConnector.RollbackTransaction()
            End If
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Looks up Debtor information for the Sales Order
    ''' </summary>
    ''' <param name="typSalesOrder"></param>
    ''' <param name="typConnection"></param>
    ''' <remarks></remarks>
    Public Shared Sub PopulateCustomer(ByVal typSalesOrder As cls_SalesOrder, ByVal typConnection As clsConnectionVars)
        ' Builds the debtor from GetSQL_Debtor and Populate_Debtor rather than
        ' clsDebtor.GetDebtor, then fills the debtor's postal address. Any Customer already on the
        ' order is replaced.
        Try
            Dim SQL As String = ""
            Dim dtsDataSet As DataSet

            '####################################################
            ' Look up Debtor information for the Sales Order  ###
            '===================================================
            Dim lDebtorID As Long = typSalesOrder.CustomerID
            ' CustomerID must already be set on the order; the debtor query filters on that ID,
            ' and only row 0 of the result is used.
            SQL = clsDebtor.GetSQL_Debtor(" WHERE ID = " & lDebtorID, typConnection, False)
            dtsDataSet = typConnection.dbcConnector.GetDataSet(SQL)
            typSalesOrder.Customer = clsDebtor.Populate_Debtor(dtsDataSet, typConnection, 0, False)
            With typSalesOrder.Customer
                ' The postal address is filled on the Customer object just assigned, from its own
                ' PostalAddressID, so this call has to follow Populate_Debtor.
                Call clsAddress.GetAddress(typConnection, .PostalAddressID, .PostalAddress)
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up warehouse flags for the Sales Order
    ''' </summary>
    ''' <param name="typSalesOrder"></param>
    ''' <param name="typConnection"></param>
    ''' <remarks></remarks>
    Public Shared Sub PopulateWarehouse(ByVal typSalesOrder As cls_SalesOrder, ByVal typConnection As clsConnectionVars)
        Try
            Dim SQL As String = ""
            Dim dtsDataSet As DataSet

            ' Both flags are cleared first so a query error, a missing warehouse row or an
            ' exception leaves them False rather than keeping values from an earlier load.
            typSalesOrder._WarehouseInStocktake = False
            typSalesOrder._WarehouseSingleBin = False

            '############################################
            ' Look up Warehouse for the Sales Order  ###
            '###########################################
            SQL = "SELECT SingleBinProduct,InStocktake FROM WMS_Warehouse WHERE ID = " & typSalesOrder.WarehouseID
            dtsDataSet = typConnection.dbcConnector.GetDataSet(SQL)
            ' Three outcomes: a query error is reported and the method exits with the flags False;
            ' no row for WarehouseID leaves them False; a found row sets each flag separately.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataSet)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Sub
                Case DBConnector.TrueFalseErrorType.True
                Case DBConnector.TrueFalseErrorType.False
                    ' Each column is compared with the Yes member of DBConnector.YesNoType; any
                    ' other value leaves that flag False. Only row 0 is read.
                    If dtsDataSet.Tables(0).Rows(0).Item("SingleBinProduct") = DBConnector.YesNoType.Yes Then
                        typSalesOrder._WarehouseSingleBin = True
                    End If
                    If dtsDataSet.Tables(0).Rows(0).Item("InStocktake") = DBConnector.YesNoType.Yes Then
                        typSalesOrder._WarehouseInStocktake = True
                    End If
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up fleet information for the Sales Order
    ''' </summary>
    ''' <param name="typSalesOrder"></param>
    ''' <param name="typConnection"></param>
    ''' <remarks></remarks>
    Public Shared Sub PopulateFleet(ByVal typSalesOrder As cls_SalesOrder, ByVal typConnection As clsConnectionVars)
        Try
            Dim SQL As String = ""
            Dim dtsDataSet As DataSet

            ' Shares the lazily created _typDefault with UpdateSalesOrder, so whichever runs first
            ' creates it.
            If _typDefault Is Nothing Then _typDefault = New clsDefaultValueVar(typConnection, "SALES_ORDER")
            ' The fleet is loaded only when the SO_VEHICLE default, turned into a number by Val,
            ' equals the ID clsYesNoVar returns for Yes. Val reads leading digits, so "12" gives
            ' 12 and a non-numeric text gives 0; with no match the order's Fleet is left as it
            ' was.
            If Not Val(_typDefault.GetValue("SO_VEHICLE", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ManageParameters.ReturnTypes.ID) Then Exit Sub


            '#############################################
            ' Look up Fleet information for the Order  ###
            '============--==============================
            SQL = clsFleet.GetSQL_Fleet(" WHERE ID = " & typSalesOrder.NumField1, typConnection)
            ' The fleet is looked up by NumField1, which holds the fleet ID on template rows, and
            ' only row 0 of the result is mapped.
            dtsDataSet = typConnection.dbcConnector.GetDataSet(SQL)
            typSalesOrder.Fleet = clsFleet.Populate_Fleet(dtsDataSet, typConnection, 0)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Populate instance of cls_SalesOrder from passed in data set
    ''' </summary>
    ''' <param name="dtsDataset">Dataset to populate with</param>
    ''' <param name="typConnection"></param>
    ''' <param name="lRow">dataset row to extract</param>
    ''' <returns></returns>
    Public Shared Function Populate_SalesOrder(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_SalesOrder
        ' A new object is returned in every case: blank when the dataset is empty or in error,
        ' filled from row lRow otherwise, and partly filled if a conversion throws part-way
        ' through the row.
        Populate_SalesOrder = New cls_SalesOrder

        Try
            ' An Error result is reported through the handler, while a True (empty) result needs
            ' no action and falls through to the blank object.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    ' lRow is converted with CInt because row indexing takes an Integer; an index
                    ' past the last row throws and is caught below.
                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        Populate_SalesOrder.ID = CLng(.Item("ID"))
                        ' String columns go through ToString, which turns DBNull into an empty
                        ' string, so nulls there are tolerated. Numeric columns are converted
                        ' directly and need non-null values.
                        Populate_SalesOrder.OrderNo = CStr(.Item("OrderNo").ToString)
                        Populate_SalesOrder.BackOrderNo = CStr(.Item("BackOrderNo").ToString)
                        ' Date columns are assigned only when not null, so a null OrderDate leaves
                        ' the property at the value a new cls_SalesOrder starts with.
                        If IsDBNull(.Item("OrderDate")) = False Then Populate_SalesOrder.OrderDate = CDate(.Item("OrderDate"))
                        Populate_SalesOrder.CustomerID = CLng(.Item("CustomerID"))
                        ' ProspectID is not read from the template table; it is always 0 on loaded
                        ' templates.
                        Populate_SalesOrder.ProspectID = 0
                        Populate_SalesOrder.EmployeeID = CLng(.Item("EmployeeID"))
                        Populate_SalesOrder.CustomerReference = CStr(.Item("CustomerReference").ToString)
                        Populate_SalesOrder.Reference = CStr(.Item("Reference").ToString)
                        Populate_SalesOrder.CustomerPickupFlag = CInt(.Item("CustomerPickupFlag"))
                        Populate_SalesOrder.DestinationID = CLng(.Item("DestinationID"))
                        Populate_SalesOrder.DestinationManAddress = CInt(.Item("DestinationManAddress"))
                        Populate_SalesOrder.DestinationName = CStr(.Item("DestinationName").ToString)
                        Populate_SalesOrder.DestinationAddressID = CLng(.Item("DestinationAddressID"))
                        Populate_SalesOrder.DestinationContactName = CStr(.Item("DestinationContactName").ToString)
                        Populate_SalesOrder.DestinationTelephoneNo = CStr(.Item("DestinationTelephoneNo").ToString)
                        Populate_SalesOrder.DestinationAreaID = CLng(.Item("DestinationAreaID"))
                        Populate_SalesOrder.DeliveryFlag = CInt(.Item("DeliveryFlag"))
                        If IsDBNull(.Item("DeliveryDate")) = False Then Populate_SalesOrder.DeliveryDate = CDate(.Item("DeliveryDate"))
                        Populate_SalesOrder.WarehouseID = CLng(.Item("WarehouseID"))
                        Populate_SalesOrder.DispatchBinID = CLng(.Item("DispatchBinID"))
                        Populate_SalesOrder.OperationalStatusID = CLng(.Item("OperationalStatusID"))
                        Populate_SalesOrder.FinancialStatusID = CLng(.Item("FinancialStatusID"))
                        Populate_SalesOrder.Instructions = CStr(.Item("Instructions").ToString)
                        Populate_SalesOrder.OrderPrinted = CInt(.Item("OrderPrinted"))
                        Populate_SalesOrder.DespatchDockedPrinted = CInt(.Item("DespatchDockedPrinted"))
                        Populate_SalesOrder.AllowPartialBackorders = CInt(.Item("AllowPartialBackorders"))
                        Populate_SalesOrder.Operator = CStr(.Item("Operator").ToString)
                        Populate_SalesOrder.SubTotal = CDbl(.Item("SubTotal"))
                        Populate_SalesOrder.TotalExtraCharges = CDbl(.Item("TotalExtraCharges"))
                        Populate_SalesOrder.Tax = CDbl(.Item("Tax"))
                        Populate_SalesOrder.ExciseDutyAmount = CDec(.Item("ExciseDutyAmount"))
                        Populate_SalesOrder.TotalAmount = CDbl(.Item("TotalAmount"))
                        Populate_SalesOrder.Notes = CStr(.Item("Notes").ToString)
                        If IsDBNull(.Item("LastUpdated")) = False Then Populate_SalesOrder.LastUpdated = CDate(.Item("LastUpdated"))
                        Populate_SalesOrder.LastUserID = CLng(.Item("LastUserID"))
                        Populate_SalesOrder.ChargeZoneID = CLng(.Item("ChargeZoneID"))
                        Populate_SalesOrder.DeliveryRunID = CLng(.Item("DeliveryRunID"))
                        Populate_SalesOrder.ConsignmentReference = CStr(.Item("ConsignmentReference").ToString)
                        If IsDBNull(.Item("DateEntered")) = False Then Populate_SalesOrder.DateEntered = CDate(.Item("DateEntered"))
                        Populate_SalesOrder.EnteredByID = CLng(.Item("EnteredByID"))
                        Populate_SalesOrder.SalesmanID = CLng(.Item("SalesmanID"))
                        Populate_SalesOrder.SalesAreaID = CLng(.Item("SalesAreaID"))
                        Populate_SalesOrder.TaxExemptFlag = CInt(.Item("TaxExemptFlag"))
                        Populate_SalesOrder.TaxExempt = CStr(.Item("TaxExempt").ToString)
                        Populate_SalesOrder.InvoiceID = CLng(.Item("InvoiceID"))
                        Populate_SalesOrder.CarrierID = CLng(.Item("CarrierID"))
                        Populate_SalesOrder.IsDirectInvoice = CInt(.Item("IsDirectInvoice"))
                        Populate_SalesOrder.IsCreditNote = CInt(.Item("IsCreditNote"))
                        Populate_SalesOrder.CreditStock = CInt(.Item("CreditStock"))
                        Populate_SalesOrder.CreditInvoiceID = CLng(.Item("CreditInvoiceID"))
                        Populate_SalesOrder.CreditReasonID = CLng(.Item("CreditReasonID"))
                        If IsDBNull(.Item("DespatchDate")) = False Then Populate_SalesOrder.DespatchDate = CDate(.Item("DespatchDate"))
                        If IsDBNull(.Item("InvoiceDate")) = False Then Populate_SalesOrder.InvoiceDate = CDate(.Item("InvoiceDate"))
                        Populate_SalesOrder.TaxTypeID = CLng(.Item("TaxTypeID"))
                        Populate_SalesOrder.DeliveryRequired = CInt(.Item("DeliveryRequired"))
                        Populate_SalesOrder.NumField1 = CLng(.Item("NumField1"))
                        Populate_SalesOrder.NumField2 = CLng(.Item("NumField2"))
                        ' TextField1 to TextField3 use CStr without ToString, so unlike the other
                        ' string columns they need non-null values.
                        Populate_SalesOrder.TextField1 = CStr(.Item("TextField1"))
                        Populate_SalesOrder.TextField2 = CStr(.Item("TextField2"))
                        Populate_SalesOrder.TextField3 = CStr(.Item("TextField3"))
                        Populate_SalesOrder.FlagField1 = CInt(.Item("FlagField1"))
                        Populate_SalesOrder.FlagField2 = CInt(.Item("FlagField2"))
                        Populate_SalesOrder.SubcontractorID = CLng(.Item("SubcontractorID"))
                        Populate_SalesOrder.TransportModeID = CLng(.Item("TransportModeID"))
                        ' _OrigOperationalStatusID keeps the status as loaded, separate from
                        ' OperationalStatusID, which callers may later change.
                        Populate_SalesOrder._OrigOperationalStatusID = CLng(.Item("OperationalStatusID"))
                    End With
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' SQL to insert Sales Order
    ''' </summary>
    ''' <param name="typSalesOrder"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    Public Shared Function GetSQL_Insert_SalesOrder(ByVal typSalesOrder As cls_SalesOrder, ByVal typConnection As clsConnectionVars) As String
        ' Builds one INSERT as text. Column names and values appear in two parallel runs, so
        ' adding or moving a column means changing both runs at the same position. Strings pass
        ' through Str2SQL and dates through Date2SQL, while numbers are concatenated as they are.
        GetSQL_Insert_SalesOrder = ""
        Try
            With typSalesOrder
                GetSQL_Insert_SalesOrder = " INSERT INTO [SalesOrder_Template] "
                GetSQL_Insert_SalesOrder &= " ( "
                GetSQL_Insert_SalesOrder &= "  [OrderNo] "
                GetSQL_Insert_SalesOrder &= ", [BackOrderNo] "
                GetSQL_Insert_SalesOrder &= ", [OrderDate] "
                GetSQL_Insert_SalesOrder &= ", [CustomerID] "
                GetSQL_Insert_SalesOrder &= ", [EmployeeID] "
                GetSQL_Insert_SalesOrder &= ", [CustomerReference] "
                GetSQL_Insert_SalesOrder &= ", [Reference] "
                GetSQL_Insert_SalesOrder &= ", [CustomerPickupFlag] "
                GetSQL_Insert_SalesOrder &= ", [DestinationID] "
                GetSQL_Insert_SalesOrder &= ", [DestinationManAddress] "
                GetSQL_Insert_SalesOrder &= ", [DestinationName] "
                GetSQL_Insert_SalesOrder &= ", [DestinationAddressID] "
                GetSQL_Insert_SalesOrder &= ", [DestinationContactName] "
                GetSQL_Insert_SalesOrder &= ", [DestinationTelephoneNo] "
                GetSQL_Insert_SalesOrder &= ", [DestinationAreaID] "
                GetSQL_Insert_SalesOrder &= ", [DeliveryFlag] "
                GetSQL_Insert_SalesOrder &= ", [DeliveryDate] "
                GetSQL_Insert_SalesOrder &= ", [WarehouseID] "
                GetSQL_Insert_SalesOrder &= ", [DispatchBinID] "
                GetSQL_Insert_SalesOrder &= ", [OperationalStatusID] "
                GetSQL_Insert_SalesOrder &= ", [FinancialStatusID] "
                GetSQL_Insert_SalesOrder &= ", [Instructions] "
                GetSQL_Insert_SalesOrder &= ", [OrderPrinted] "
                GetSQL_Insert_SalesOrder &= ", [DespatchDockedPrinted] "
                GetSQL_Insert_SalesOrder &= ", [AllowPartialBackorders] "
                GetSQL_Insert_SalesOrder &= ", [Operator] "
                GetSQL_Insert_SalesOrder &= ", [SubTotal] "
                GetSQL_Insert_SalesOrder &= ", [TotalExtraCharges] "
                GetSQL_Insert_SalesOrder &= ", [Tax] "
                GetSQL_Insert_SalesOrder &= ", [ExciseDutyAmount] "
                GetSQL_Insert_SalesOrder &= ", [TotalAmount] "
                GetSQL_Insert_SalesOrder &= ", [Notes] "
                GetSQL_Insert_SalesOrder &= ", [LastUpdated] "
                GetSQL_Insert_SalesOrder &= ", [LastUserID] "
                GetSQL_Insert_SalesOrder &= ", [ChargeZoneID] "
                GetSQL_Insert_SalesOrder &= ", [DeliveryRunID] "
                GetSQL_Insert_SalesOrder &= ", [ConsignmentReference] "
                GetSQL_Insert_SalesOrder &= ", [DateEntered] "
                GetSQL_Insert_SalesOrder &= ", [EnteredByID] "
                GetSQL_Insert_SalesOrder &= ", [SalesmanID] "
                GetSQL_Insert_SalesOrder &= ", [SalesAreaID] "
                GetSQL_Insert_SalesOrder &= ", [InvoiceID] "
                GetSQL_Insert_SalesOrder &= ", [TaxExemptFlag]"
                GetSQL_Insert_SalesOrder &= ", [TaxExempt]"
                GetSQL_Insert_SalesOrder &= ", [CarrierID] "
                GetSQL_Insert_SalesOrder &= ", [IsDirectInvoice] "
                GetSQL_Insert_SalesOrder &= ", [IsCreditNote] "
                GetSQL_Insert_SalesOrder &= ", [CreditStock] "
                GetSQL_Insert_SalesOrder &= ", [CreditInvoiceID] "
                GetSQL_Insert_SalesOrder &= ", [CreditReasonID] "
                GetSQL_Insert_SalesOrder &= ", [DespatchDate] "
                GetSQL_Insert_SalesOrder &= ", [InvoiceDate] "
                GetSQL_Insert_SalesOrder &= ", [TaxTypeID] "
                GetSQL_Insert_SalesOrder &= ", [DeliveryRequired] "
                GetSQL_Insert_SalesOrder &= ", [NumField1] "
                GetSQL_Insert_SalesOrder &= ", [NumField2] "
                GetSQL_Insert_SalesOrder &= ", [TextField1] "
                GetSQL_Insert_SalesOrder &= ", [TextField2] "
                GetSQL_Insert_SalesOrder &= ", [TextField3] "
                GetSQL_Insert_SalesOrder &= ", [FlagField1] "
                GetSQL_Insert_SalesOrder &= ", [FlagField2] "
                GetSQL_Insert_SalesOrder &= ", [SubcontractorID] "
                GetSQL_Insert_SalesOrder &= ", [TransportModeID] "
                GetSQL_Insert_SalesOrder &= " ) "
                GetSQL_Insert_SalesOrder &= " VALUES "
                GetSQL_Insert_SalesOrder &= " ( "
                ' OrderNo is not taken from the object: it references the variable @OrderNo, so
                ' this statement works only in a batch that declares and sets @OrderNo first, as
                ' InsertSalesOrder does.
                GetSQL_Insert_SalesOrder &= "  @OrderNo "
                GetSQL_Insert_SalesOrder &= ", " & typConnection.dbcConnector.Str2SQL(.BackOrderNo) & ""
                GetSQL_Insert_SalesOrder &= ", " & typConnection.dbcConnector.Date2SQL(.OrderDate) & ""
                GetSQL_Insert_SalesOrder &= ", " & .CustomerID & ""
                GetSQL_Insert_SalesOrder &= ", " & .EmployeeID & ""
                GetSQL_Insert_SalesOrder &= ", " & typConnection.dbcConnector.Str2SQL(.CustomerReference) & ""
                GetSQL_Insert_SalesOrder &= ", " & typConnection.dbcConnector.Str2SQL(.Reference) & ""
                GetSQL_Insert_SalesOrder &= ", " & .CustomerPickupFlag & ""
                GetSQL_Insert_SalesOrder &= ", " & .DestinationID & ""
                GetSQL_Insert_SalesOrder &= ", " & .DestinationManAddress & ""
                GetSQL_Insert_SalesOrder &= ", " & typConnection.dbcConnector.Str2SQL(.DestinationName) & ""
                GetSQL_Insert_SalesOrder &= ", " & .DestinationAddressID & ""
                GetSQL_Insert_SalesOrder &= ", " & typConnection.dbcConnector.Str2SQL(.DestinationContactName) & ""
                GetSQL_Insert_SalesOrder &= ", " & typConnection.dbcConnector.Str2SQL(.DestinationTelephoneNo) & ""
                GetSQL_Insert_SalesOrder &= ", " & .DestinationAreaID & ""
                GetSQL_Insert_SalesOrder &= ", " & .DeliveryFlag & ""
                GetSQL_Insert_SalesOrder &= ", " & typConnection.dbcConnector.Date2SQL(.DeliveryDate) & ""
                GetSQL_Insert_SalesOrder &= ", " & .WarehouseID & ""
                GetSQL_Insert_SalesOrder &= ", " & .DispatchBinID & ""
                GetSQL_Insert_SalesOrder &= ", " & .OperationalStatusID & ""
                GetSQL_Insert_SalesOrder &= ", " & .FinancialStatusID & ""
                GetSQL_Insert_SalesOrder &= ", " & typConnection.dbcConnector.Str2SQL(.Instructions) & ""
                GetSQL_Insert_SalesOrder &= ", " & .OrderPrinted & ""
                GetSQL_Insert_SalesOrder &= ", " & .DespatchDockedPrinted & ""
                GetSQL_Insert_SalesOrder &= ", " & .AllowPartialBackorders & ""
                GetSQL_Insert_SalesOrder &= ", " & typConnection.dbcConnector.Str2SQL(.Operator) & ""
                GetSQL_Insert_SalesOrder &= ", " & .SubTotal & ""
                GetSQL_Insert_SalesOrder &= ", " & .TotalExtraCharges & ""
                GetSQL_Insert_SalesOrder &= ", " & .Tax & ""
                GetSQL_Insert_SalesOrder &= ", " & .ExciseDutyAmount & ""
                GetSQL_Insert_SalesOrder &= ", " & .TotalAmount & ""
                GetSQL_Insert_SalesOrder &= ", " & typConnection.dbcConnector.Str2SQL(.Notes) & ""
                ' LastUpdated comes from the server clock via getdate(), ignoring the object's
                ' LastUpdated value.
                GetSQL_Insert_SalesOrder &= ", getdate() "
                GetSQL_Insert_SalesOrder &= ", " & .LastUserID & ""
                GetSQL_Insert_SalesOrder &= ", " & .ChargeZoneID & ""
                GetSQL_Insert_SalesOrder &= ", " & .DeliveryRunID & ""
                GetSQL_Insert_SalesOrder &= ", " & typConnection.dbcConnector.Str2SQL(.ConsignmentReference) & ""
                ' DateEntered is likewise the server time at insert, and GetSQL_Update_SalesOrder
                ' has no DateEntered assignment, so it keeps this value.
                GetSQL_Insert_SalesOrder &= ", GetDate() "
                GetSQL_Insert_SalesOrder &= ", " & .EnteredByID & ""
                GetSQL_Insert_SalesOrder &= ", " & .SalesmanID & ""
                GetSQL_Insert_SalesOrder &= ", " & .SalesAreaID & ""
                GetSQL_Insert_SalesOrder &= ", " & .InvoiceID & ""
                GetSQL_Insert_SalesOrder &= ", " & .TaxExemptFlag & ""
                GetSQL_Insert_SalesOrder &= ", " & typConnection.dbcConnector.Str2SQL(.TaxExempt) & ""
                GetSQL_Insert_SalesOrder &= ", " & .CarrierID & ""
                GetSQL_Insert_SalesOrder &= ", " & .IsDirectInvoice & ""
                GetSQL_Insert_SalesOrder &= ", " & .IsCreditNote & ""
                GetSQL_Insert_SalesOrder &= ", " & .CreditStock & ""
                GetSQL_Insert_SalesOrder &= ", " & .CreditInvoiceID & ""
                GetSQL_Insert_SalesOrder &= ", " & .CreditReasonID & ""
                GetSQL_Insert_SalesOrder &= ", " & typConnection.dbcConnector.Date2SQL(.DespatchDate) & ""
                GetSQL_Insert_SalesOrder &= ", " & typConnection.dbcConnector.Date2SQL(.InvoiceDate) & ""
                GetSQL_Insert_SalesOrder &= ", " & .TaxTypeID & ""
                GetSQL_Insert_SalesOrder &= ", " & .DeliveryRequired & ""
                GetSQL_Insert_SalesOrder &= ", " & .NumField1 & ""
                GetSQL_Insert_SalesOrder &= ", " & .NumField2 & ""
                GetSQL_Insert_SalesOrder &= ", " & typConnection.dbcConnector.Str2SQL(.TextField1) & ""
                GetSQL_Insert_SalesOrder &= ", " & typConnection.dbcConnector.Str2SQL(.TextField2) & ""
                GetSQL_Insert_SalesOrder &= ", " & typConnection.dbcConnector.Str2SQL(.TextField3) & ""
                GetSQL_Insert_SalesOrder &= ", " & .FlagField1 & ""
                GetSQL_Insert_SalesOrder &= ", " & .FlagField2 & ""
                GetSQL_Insert_SalesOrder &= ", " & .SubcontractorID & ""
                GetSQL_Insert_SalesOrder &= ", " & .TransportModeID & ""
                GetSQL_Insert_SalesOrder &= " ) "
            End With
        Catch ex As Exception
            ' On failure the result is a statement running the LogCriticalError procedure with
            ' this method's name, in place of a partly built INSERT.
            GetSQL_Insert_SalesOrder = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' SQL to update Sales Order
    ''' </summary>
    ''' <param name="typSalesOrder"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    Public Shared Function GetSQL_Update_SalesOrder(ByVal typSalesOrder As cls_SalesOrder, ByVal typConnection As clsConnectionVars) As String
        ' Rewrites every stored column except ID and DateEntered from the object, so an object
        ' whose other fields were not loaded would overwrite stored values. Example: an order with
        ' ID 42 produces a statement ending in WHERE [ID] = 42.
        GetSQL_Update_SalesOrder = ""

        Try
            With typSalesOrder
                GetSQL_Update_SalesOrder = " UPDATE [SalesOrder_Template] "
                GetSQL_Update_SalesOrder &= " SET "
                ' OrderNo is written from the object's own value here, whereas the insert takes it
                ' from @OrderNo.
                GetSQL_Update_SalesOrder &= "  [OrderNo] = " & typConnection.dbcConnector.Str2SQL(.OrderNo) & ""
                GetSQL_Update_SalesOrder &= ", [BackOrderNo] = " & typConnection.dbcConnector.Str2SQL(.BackOrderNo) & ""
                GetSQL_Update_SalesOrder &= ", [OrderDate] = " & typConnection.dbcConnector.Date2SQL(.OrderDate) & ""
                GetSQL_Update_SalesOrder &= ", [CustomerID] = " & .CustomerID & ""
                GetSQL_Update_SalesOrder &= ", [EmployeeID] = " & .EmployeeID & ""
                GetSQL_Update_SalesOrder &= ", [CustomerReference] = " & typConnection.dbcConnector.Str2SQL(.CustomerReference) & ""
                GetSQL_Update_SalesOrder &= ", [Reference] = " & typConnection.dbcConnector.Str2SQL(.Reference) & ""
                GetSQL_Update_SalesOrder &= ", [CustomerPickupFlag] = " & .CustomerPickupFlag & ""
                GetSQL_Update_SalesOrder &= ", [DestinationID] = " & .DestinationID & ""
                GetSQL_Update_SalesOrder &= ", [DestinationManAddress] = " & .DestinationManAddress & ""
                GetSQL_Update_SalesOrder &= ", [DestinationName] = " & typConnection.dbcConnector.Str2SQL(.DestinationName) & ""
                GetSQL_Update_SalesOrder &= ", [DestinationAddressID] = " & .DestinationAddressID & ""
                GetSQL_Update_SalesOrder &= ", [DestinationContactName] = " & typConnection.dbcConnector.Str2SQL(.DestinationContactName) & ""
                GetSQL_Update_SalesOrder &= ", [DestinationTelephoneNo] = " & typConnection.dbcConnector.Str2SQL(.DestinationTelephoneNo) & ""
                GetSQL_Update_SalesOrder &= ", [DestinationAreaID] = " & .DestinationAreaID & ""
                GetSQL_Update_SalesOrder &= ", [DeliveryFlag] = " & .DeliveryFlag & ""
                GetSQL_Update_SalesOrder &= ", [DeliveryDate] = " & typConnection.dbcConnector.Date2SQL(.DeliveryDate) & ""
                GetSQL_Update_SalesOrder &= ", [WarehouseID] = " & .WarehouseID & ""
                GetSQL_Update_SalesOrder &= ", [DispatchBinID] = " & .DispatchBinID & ""
                GetSQL_Update_SalesOrder &= ", [OperationalStatusID] = " & .OperationalStatusID & ""
                GetSQL_Update_SalesOrder &= ", [FinancialStatusID] = " & .FinancialStatusID & ""
                GetSQL_Update_SalesOrder &= ", [Instructions] = " & typConnection.dbcConnector.Str2SQL(.Instructions) & ""
                GetSQL_Update_SalesOrder &= ", [OrderPrinted] = " & .OrderPrinted & ""
                GetSQL_Update_SalesOrder &= ", [DespatchDockedPrinted] = " & .DespatchDockedPrinted & ""
                GetSQL_Update_SalesOrder &= ", [AllowPartialBackorders] = " & .AllowPartialBackorders & ""
                GetSQL_Update_SalesOrder &= ", [Operator] = " & typConnection.dbcConnector.Str2SQL(.Operator) & ""
                GetSQL_Update_SalesOrder &= ", [SubTotal] = " & .SubTotal & ""
                GetSQL_Update_SalesOrder &= ", [TotalExtraCharges] = " & .TotalExtraCharges & ""
                GetSQL_Update_SalesOrder &= ", [Tax] = " & .Tax & ""
                GetSQL_Update_SalesOrder &= ", [ExciseDutyAmount] = " & .ExciseDutyAmount & ""
                GetSQL_Update_SalesOrder &= ", [TotalAmount] = " & .TotalAmount & ""
                GetSQL_Update_SalesOrder &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes) & ""
                ' LastUpdated is reset to the server time on each update.
                GetSQL_Update_SalesOrder &= ", [LastUpdated] = getdate() "
                GetSQL_Update_SalesOrder &= ", [LastUserID] = " & .LastUserID & ""
                GetSQL_Update_SalesOrder &= ", [ChargeZoneID] = " & .ChargeZoneID & ""
                GetSQL_Update_SalesOrder &= ", [DeliveryRunID] = " & .DeliveryRunID & ""
                GetSQL_Update_SalesOrder &= ", [ConsignmentReference] = " & typConnection.dbcConnector.Str2SQL(.ConsignmentReference) & ""
                GetSQL_Update_SalesOrder &= ", [EnteredByID] = " & .EnteredByID & ""
                GetSQL_Update_SalesOrder &= ", [SalesmanID] = " & .SalesmanID & ""
                GetSQL_Update_SalesOrder &= ", [SalesAreaID] = " & .SalesAreaID & ""
                GetSQL_Update_SalesOrder &= ", [TaxExemptFlag]  = " & .TaxExemptFlag & ""
                GetSQL_Update_SalesOrder &= ", [TaxExempt] = " & typConnection.dbcConnector.Str2SQL(.TaxExempt) & ""
                GetSQL_Update_SalesOrder &= ", [CarrierID] = " & .CarrierID & ""
                GetSQL_Update_SalesOrder &= ", [IsDirectInvoice] = " & .IsDirectInvoice & ""
                GetSQL_Update_SalesOrder &= ", [IsCreditNote] = " & .IsCreditNote & ""
                GetSQL_Update_SalesOrder &= ", [CreditStock] = " & .CreditStock & ""
                GetSQL_Update_SalesOrder &= ", [CreditInvoiceID] = " & .CreditInvoiceID & ""
                GetSQL_Update_SalesOrder &= ", [CreditReasonID] = " & .CreditReasonID & ""
                GetSQL_Update_SalesOrder &= ", [DespatchDate] = " & typConnection.dbcConnector.Date2SQL(.DespatchDate) & ""
                GetSQL_Update_SalesOrder &= ", [InvoiceDate] = " & typConnection.dbcConnector.Date2SQL(.InvoiceDate) & ""
                GetSQL_Update_SalesOrder &= ", [TaxTypeID] = " & .TaxTypeID & ""
                GetSQL_Update_SalesOrder &= ", [DeliveryRequired] = " & .DeliveryRequired & ""
                GetSQL_Update_SalesOrder &= ", [NumField1] = " & .NumField1 & ""
                GetSQL_Update_SalesOrder &= ", [NumField2] = " & .NumField2 & ""
                GetSQL_Update_SalesOrder &= ", [TextField1] = " & typConnection.dbcConnector.Str2SQL(.TextField1) & ""
                GetSQL_Update_SalesOrder &= ", [TextField2] = " & typConnection.dbcConnector.Str2SQL(.TextField2) & ""
                GetSQL_Update_SalesOrder &= ", [TextField3] = " & typConnection.dbcConnector.Str2SQL(.TextField3) & ""
                GetSQL_Update_SalesOrder &= ", [FlagField1] = " & .FlagField1 & ""
                GetSQL_Update_SalesOrder &= ", [FlagField2] = " & .FlagField2 & ""
                GetSQL_Update_SalesOrder &= ", [SubcontractorID] = " & .SubcontractorID & ""
                GetSQL_Update_SalesOrder &= ", [TransportModeID] = " & .TransportModeID & ""
                GetSQL_Update_SalesOrder &= " WHERE "
                GetSQL_Update_SalesOrder &= " [ID] "
                GetSQL_Update_SalesOrder &= " = "
                ' The row is matched on the object's ID alone, with no check on the values
                ' currently stored.
                GetSQL_Update_SalesOrder &= "" & .ID & ""
            End With

        Catch ex As Exception
            GetSQL_Update_SalesOrder = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns SQL to retrieve data from the [SalesOrder_Template] table.
    ''' </summary>
    ''' <param name="typConnection"></param>
    ''' <param name="sCondition">SQL where clause which can be used to filter the data which is retrieved.</param>
    Public Shared Function GetSQL_SalesOrder(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        ' The column list must cover every column Populate_SalesOrder reads by name; a column
        ' missing here makes population throw.
        GetSQL_SalesOrder = ""

        Try
            GetSQL_SalesOrder = " SELECT "
            GetSQL_SalesOrder &= "  [ID] "
            GetSQL_SalesOrder &= ", [OrderNo] "
            GetSQL_SalesOrder &= ", [BackOrderNo] "
            GetSQL_SalesOrder &= ", [OrderDate] "
            GetSQL_SalesOrder &= ", [CustomerID] "
            GetSQL_SalesOrder &= ", [EmployeeID] "
            GetSQL_SalesOrder &= ", [CustomerReference] "
            GetSQL_SalesOrder &= ", [Reference] "
            GetSQL_SalesOrder &= ", [CustomerPickupFlag] "
            GetSQL_SalesOrder &= ", [DestinationID] "
            GetSQL_SalesOrder &= ", [DestinationManAddress] "
            GetSQL_SalesOrder &= ", [DestinationName] "
            GetSQL_SalesOrder &= ", [DestinationAddressID] "
            GetSQL_SalesOrder &= ", [DestinationContactName] "
            GetSQL_SalesOrder &= ", [DestinationTelephoneNo] "
            GetSQL_SalesOrder &= ", [DestinationAreaID] "
            GetSQL_SalesOrder &= ", [DeliveryFlag] "
            GetSQL_SalesOrder &= ", [DeliveryDate] "
            GetSQL_SalesOrder &= ", [WarehouseID] "
            GetSQL_SalesOrder &= ", [DispatchBinID] "
            GetSQL_SalesOrder &= ", [OperationalStatusID] "
            GetSQL_SalesOrder &= ", [FinancialStatusID] "
            GetSQL_SalesOrder &= ", [Instructions] "
            GetSQL_SalesOrder &= ", [OrderPrinted] "
            GetSQL_SalesOrder &= ", [DespatchDockedPrinted] "
            GetSQL_SalesOrder &= ", [AllowPartialBackorders] "
            GetSQL_SalesOrder &= ", [Operator] "
            GetSQL_SalesOrder &= ", [SubTotal] "
            GetSQL_SalesOrder &= ", [TotalExtraCharges] "
            GetSQL_SalesOrder &= ", [Tax] "
            GetSQL_SalesOrder &= ", [ExciseDutyAmount] "
            GetSQL_SalesOrder &= ", [TotalAmount] "
            GetSQL_SalesOrder &= ", [Notes] "
            GetSQL_SalesOrder &= ", [LastUpdated] "
            GetSQL_SalesOrder &= ", [LastUserID] "
            GetSQL_SalesOrder &= ", [ChargeZoneID] "
            GetSQL_SalesOrder &= ", [DeliveryRunID] "
            GetSQL_SalesOrder &= ", [ConsignmentReference] "
            GetSQL_SalesOrder &= ", [DateEntered] "
            GetSQL_SalesOrder &= ", [EnteredByID] "
            GetSQL_SalesOrder &= ", [SalesmanID] "
            GetSQL_SalesOrder &= ", [SalesAreaID] "
            GetSQL_SalesOrder &= ", [TaxExemptFlag] "
            GetSQL_SalesOrder &= ", [TaxExempt] "
            GetSQL_SalesOrder &= ", [InvoiceID] "
            GetSQL_SalesOrder &= ", [CarrierID] "
            GetSQL_SalesOrder &= ", [IsDirectInvoice] "
            GetSQL_SalesOrder &= ", [IsCreditNote] "
            GetSQL_SalesOrder &= ", [CreditStock] "
            GetSQL_SalesOrder &= ", [CreditInvoiceID] "
            GetSQL_SalesOrder &= ", [CreditReasonID] "
            GetSQL_SalesOrder &= ", [DespatchDate] "
            GetSQL_SalesOrder &= ", [InvoiceDate] "
            GetSQL_SalesOrder &= ", [TaxTypeID] "
            GetSQL_SalesOrder &= ", [DeliveryRequired] "
            GetSQL_SalesOrder &= ", [NumField1] "
            GetSQL_SalesOrder &= ", [NumField2] "
            GetSQL_SalesOrder &= ", [TextField1] "
            GetSQL_SalesOrder &= ", [TextField2] "
            GetSQL_SalesOrder &= ", [TextField3] "
            GetSQL_SalesOrder &= ", [FlagField1] "
            GetSQL_SalesOrder &= ", [FlagField2] "
            GetSQL_SalesOrder &= ", [SubcontractorID] "
            GetSQL_SalesOrder &= ", [TransportModeID] "
            GetSQL_SalesOrder &= " FROM [SalesOrder_Template] "
            ' sCondition is appended directly after the table name, so it must carry its own
            ' leading space and keyword, e.g. " WHERE [ID] = 42"; an empty condition returns every
            ' template row.
            GetSQL_SalesOrder &= sCondition

        Catch ex As Exception
            GetSQL_SalesOrder = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' SQL to set Financial Status on Order
    ''' </summary>
    ''' <param name="lSalesOrderID"></param>
    ''' <param name="lStatusID"></param>
    ''' <param name="lExistStatusID"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_Update_SalesOrderFinStatus(ByVal lSalesOrderID As Long, ByVal lStatusID As Long, ByVal lExistStatusID As Long, ByVal typConnection As clsConnectionVars) As String
        ' Builds a conditional status change that applies only if the row's FinancialStatusID
        ' still equals lExistStatusID. Example: arguments 42, 7 and 3 give UPDATE
        ' SalesOrder_Template SET FinancialStatusID = 7 WHERE ID = 42 AND FinancialStatusID = 3,
        ' which changes nothing once the status is no longer 3.
        GetSQL_Update_SalesOrderFinStatus = ""
        Try
            GetSQL_Update_SalesOrderFinStatus = " UPDATE SalesOrder_Template SET FinancialStatusID = " & lStatusID
            GetSQL_Update_SalesOrderFinStatus &= " WHERE ID = " & lSalesOrderID
            GetSQL_Update_SalesOrderFinStatus &= " AND FinancialStatusID = " & lExistStatusID
        Catch ex As Exception
            GetSQL_Update_SalesOrderFinStatus = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Update SalesOrder OrderPrinted
    ''' </summary>
    ''' <param name="lSalesOrderID"></param>
    ''' <param name="ynYesNo"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function UpdateOrderPrintedFlag(ByVal lSalesOrderID As Long, ByVal ynYesNo As DBConnector.YesNoType, ByVal typConnection As clsConnectionVars) As Boolean
        ' Runs through ExecSQL rather than the ExecTransaction calls used elsewhere here, and
        ' begins no transaction itself. The YesNoType value is written as its underlying number;
        ' the result is ExecSQL's return value, or False after an exception.
        Try
            Dim SQL As String = ""

            SQL = "UPDATE SalesOrder_Template SET "
            SQL &= " OrderPrinted = " & ynYesNo
            SQL &= " WHERE ID = " & lSalesOrderID
            Return typConnection.dbcConnector.ExecSQL(SQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Standard function to return details on the selected code.
    ''' </summary>
    ''' <param name="lID">ID field for the selected record.</param>
    ''' <param name="sCode">Code of the selected record.</param>
    ''' <param name="sDescription">Description of the selected record.</param>
    ''' <param name="sSearch1">1st Level of searching data.</param>
    ''' <param name="sSearch2">2nd Level of searching data.</param>
    ''' <param name="eSearch">Type of search (e.g. Equals, Starting With, Containing).</param>
    ''' <param name="chlHandler">Handle object to the CentralHandlerLibrary (Already initialised).</param>
    ''' <returns>Returns TRUE if details were found on the code.</returns>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails

        ' Instance method required by AdvancedTextBox.iGetDetails; it queries through
        ' chlHandler.DatabaseObject instead of a clsConnectionVars. It returns True only when
        ' exactly one record matches, and then overwrites lID and sCode with the stored values and
        ' clears sDescription.
        Try
            Dim SQL As String = ""
            Dim dtsDataset As DataSet

            ' For code searches the inner query is wrapped in SELECT TOP 2, so at most two rows
            ' come back: enough to tell a unique match from an ambiguous one without reading every
            ' match.
            If Not eSearch = AdvancedTextBox.eSearchField.ID Then
                ' Add Select TOP 2 to speed up this load.
                SQL &= " SELECT TOP 2 * FROM ("
            End If

            SQL &= " SELECT "
            SQL &= "  [ID] "
            ' The code shown and searched is the order number and back order number joined by a
            ' hyphen, e.g. OrderNo 1001 with BackOrderNo 00 gives 1001-00, so a code search must
            ' supply that combined form.
            SQL &= ", [OrderNo] + '-' + [BackOrderNo] AS [OrderNo] "
            SQL &= " FROM "
            SQL &= "   [SalesOrder_Template] "

            If eSearch = AdvancedTextBox.eSearchField.ID Then
                ' An ID search filters the table directly on the numeric lID, with no TOP 2
                ' wrapper.
                SQL &= " WHERE [SalesOrder_Template].[ID] = " & lID

            Else
                ' The derived table is given an alias, and the outer WHERE then filters on the
                ' combined [OrderNo] built inside it rather than the stored column.
                SQL &= " ) As [SalesOrder_Template] "
                SQL &= " WHERE "

                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code
                        SQL &= " [OrderNo] = " & chlHandler.DatabaseObject.Str2SQL(sCode)

                End Select
            End If

            dtsDataset = chlHandler.DatabaseObject.GetDataSet(SQL)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.True
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    ' Two rows means the code is ambiguous, so no record is chosen. Example: if
                    ' two templates produce the same combined code, TOP 2 returns both and the
                    ' lookup returns False.
                    If dtsDataset.Tables(0).Rows.Count > 1 Then
                        Return False
                    Else
                        ' A single row copies the combined order number back into sCode and the
                        ' row's ID into lID.
                        sCode = CStr(dtsDataset.Tables(0).Rows(0).Item("OrderNo"))
                        sDescription = ""
                        lID = CLng(dtsDataset.Tables(0).Rows(0).Item("ID"))
                        Return True
                    End If
            End Select

        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Reached only after an exception, returning False.
        Return False

    End Function

    ''' <summary>
    ''' Status IDs cached by CancelSalesOrder on a call that finds _lCancelledOpStatusID at 0, then
    ''' reused by later calls; all three are loaded together.
    ''' </summary>
    Private Shared _lCancelledOpStatusID As Long
    Private Shared _lCancelledFinStatusID As Long
    Private Shared _lPricedFinStatusID As Long

    ''' <summary>
    ''' Function to cancel a sales order.
    ''' </summary>
    ''' <param name="lSalesOrderID">ID of the sales order to be cancelled.</param>
    ''' <param name="typConnection">Connector object.</param>
    ''' <returns>Returns True if the order could be cancelled.</returns>
    ''' <remarks>Function which will get invoked when a user cancels a sales order.
    ''' Only sales orders which are priced and not already cancelled can be cancelled.</remarks>
    Public Shared Function CancelSalesOrder(lSalesOrderID As Long, typConnection As clsConnectionVars) As Boolean
        ' bSuccess starts False, so it is False on return when the update, the commit or anything
        ' after the guards fails.
        Dim bSuccess As Boolean
        Try
            Dim SQL As String = ""

            ' Cancelled Status ID
            If _lCancelledOpStatusID = 0 Then
                ' The three IDs are looked up by parameter code. Only the cancelled operational ID
                ' is tested above, so if its lookup yields 0 all three are read again on the next
                ' call.
                _lCancelledOpStatusID = CLng(typConnection.prmParameters.GetParamID("SALES_ORDER_PHYSICAL_STATUS", ManageParameters.SearchParam_Types.Code, "8", ManageParameters.SearchParam_SortByTypes.SortOrder))
                _lCancelledFinStatusID = CLng(typConnection.prmParameters.GetParamID("SALES_ORDER_FINANCIAL_STATUS", ManageParameters.SearchParam_Types.Code, "6", ManageParameters.SearchParam_SortByTypes.SortOrder))
                _lPricedFinStatusID = CLng(typConnection.prmParameters.GetParamID("SALES_ORDER_FINANCIAL_STATUS", ManageParameters.SearchParam_Types.Code, "2", ManageParameters.SearchParam_SortByTypes.SortOrder))
            End If

            SQL = GetSQL_SalesOrder(typConnection, " WHERE ID = " & lSalesOrderID)
            ' The current row is loaded first so both status checks use stored values; an ID with
            ' no row yields a blank order whose status IDs are those of a new cls_SalesOrder.
            Dim typSalesOrder As cls_SalesOrder = Populate_SalesOrder(typConnection.dbcConnector.GetDataSet(SQL), typConnection, 0)

            ' Two guards, each with its own message: an order already in the cancelled operational
            ' status is rejected first, then any order whose financial status is not the priced
            ' one. Only an order that is priced and not cancelled reaches the update.
            If typSalesOrder.OperationalStatusID = _lCancelledOpStatusID Then
                '####################################################################################################
                ' Attempting to cancel a sales order which has its operational status already set as Cancelled ###
                ' -----------------------------------------------------------------------------------------------###
                typConnection.chlHandler.MLMsg_Handler("CancelSalesOrder_1", MsgBoxStyle.Exclamation)

                Return False
            ElseIf typSalesOrder.FinancialStatusID <> _lPricedFinStatusID Then

                typConnection.chlHandler.MLMsg_Handler("CancelSalesOrder_2", MsgBoxStyle.Exclamation)

                Return False
            End If

            ' This method always begins its own transaction and has no bWithinTxn option; if
            ' BeginTransaction returns False, the method returns False with no message.
            If typConnection.dbcConnector.BeginTransaction() = False Then Return False

            ' Both status columns change in one statement, so the two cancelled values are written
            ' together. Example: ID 42 with cached IDs 9 and 11 gives UPDATE SalesOrder_Template
            ' SET OperationalStatusID = 9, FinancialStatusID = 11 WHERE ID = 42.
            SQL = " UPDATE SalesOrder_Template "
            SQL &= " SET OperationalStatusID = " & _lCancelledOpStatusID
            SQL &= ", FinancialStatusID = " & _lCancelledFinStatusID
            SQL &= " WHERE ID = " & lSalesOrderID

            bSuccess = typConnection.dbcConnector.ExecTransaction(SQL)

            If bSuccess Then
                ' A failed commit also counts as failure and leads to the rollback below.
                bSuccess = typConnection.dbcConnector.CommitTransaction()
            End If

            If bSuccess = False Then
                typConnection.dbcConnector.RollbackTransaction()
                If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' The rollback here is unconditional, since any open transaction at this point was
            ' begun by this method.
            typConnection.dbcConnector.RollbackTransaction()
        End Try

        Return bSuccess
    End Function

    Private Shared _hstTaxRates As Hashtable
    ''' <summary>
    ''' Created on first use by UpdateSalesOrder or PopulateFleet and then kept, so later calls see
    ''' the defaults as they were when first loaded.
    ''' </summary>
    Private Shared _typDefault As clsDefaultValueVar

    ''' <summary>
    ''' Function to return a new cls_SalesOrder for a sales template.
    ''' </summary>
    ''' <param name="typSalesTemplate">The sales template.</param>
    ''' <param name="lPhysicalStatusID_Confirmed">The confirmed physical status ID.</param>
    ''' <param name="typConnection">Database Connection object</param>
    ''' <returns>cls_SalesOrder</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSalesOrderFromSalesTemplate(typSalesTemplate As cls_SalesOrder, lPhysicalStatusID_Confirmed As Long, typConnection As clsConnectionVars) As cls_SalesOrder

        ' If Clone or the loop throws, the caller still gets an object: the blank one created
        ' here, or the clone with whatever changes were made before the exception.
        Dim typNewSalesOrder As New cls_SalesOrder
        Try
            ' Copy the template to a new, unsaved order, as a quote is copied
            typNewSalesOrder = typSalesTemplate.Clone(typConnection)
            With typNewSalesOrder
                ' The new order takes the caller's confirmed status and a printed flag of 0, so it
                ' keeps neither the template's status nor its printed state.
                .OperationalStatusID = lPhysicalStatusID_Confirmed
                .OrderPrinted = 0
                ' The lines are not tied to the template's line rows and take the order's warehouse.
                For l As Integer = 0 To .SalesOrderLines.Length - 1
                    With .SalesOrderLines(l)
                        ' Each line's ID and _OrigProductID are zeroed so no line keeps the
                        ' template row identity it was loaded with. An empty line array skips the
                        ' loop; a Nothing array throws and is caught below.
                        .ID = 0
                        ._OrigProductID = 0
                        .WarehouseID = typNewSalesOrder.WarehouseID
                    End With
                Next
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typNewSalesOrder

    End Function

    ''' <summary>
    ''' Retrieves a cls_SalesOrder object for a given sales order ID.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetSalesOrderDetail(ByVal lSalesOrderID As Long, ByVal typConnection As clsConnectionVars) As cls_SalesOrder
        ' Assembles a complete template in a fixed order: the full header with address, customer,
        ' warehouse flags and fleet, then lines fetched by the header's ID, then extra charges
        ' added to the same object. The header must load first because the later calls need its
        ' ID; if no row matched, lines are requested for the blank header's ID.
        GetSalesOrderDetail = New cls_SalesOrder
        Try
            ' Populate header
            Dim typSalesOrder As cls_SalesOrder = GetSalesOrder(lSalesOrderID, typConnection, False)

            ' Populate Order Lines
            typSalesOrder.SalesOrderLines = clsSalesOrderLine_Template.GetSalesOrderLines(typSalesOrder.ID, typConnection)

            ' Populate Extra Charges
            clsSalesOrderExtraCharge_Template.GetSalesOrderExtraCharges(typSalesOrder, typConnection)

            GetSalesOrderDetail = typSalesOrder

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
