' Builds the SQL text that saves a cls_SalesOrder to the SalesOrder table: an INSERT for a new row
' and an UPDATE for an existing row chosen by ID. Both methods read every value from the order
' object and turn strings and dates into SQL literals with the connection's dbcConnector. They
' join everything into one string and return it without running it. Both take the same optional
' bDespatch switch, which adds ActualDespatchDate using one shared date rule. On any exception,
' both swap the text for an EXEC LogCriticalError call and report the exception through the
' connection's chlHandler.
Imports System.Reflection
Imports AdvancedTextBox

Partial Public Class clsSalesOrder
    Implements iGetDetails

    ''' <summary>
    ''' Builds the INSERT text for one new SalesOrder row. The column list and the VALUES list are
    ''' written separately, so both must keep the same columns in the same order. Adding, removing
    ''' or moving a column in one list needs the same change at the same position in the other.
    ''' </summary>
    Public Shared Function GetSQL_Insert_SalesOrder(ByVal typSalesOrder As cls_SalesOrder,
                                                      ByVal typConnection As clsConnectionVars, Optional bDespatch As Boolean = False) As String
        ' Starting with an empty string means the Return at the end always has a value. On success
        ' it holds the whole statement, and on failure the Catch block replaces it.
        Dim sCommand As String = ""
        ' Any exception while a member is read or formatted ends the build here. Control then goes
        ' to the Catch block, so a half-built statement is never returned.
        Try
            ' Inside the With block, each .Member is read from typSalesOrder. If typSalesOrder is
            ' Nothing, nothing fails while the column names are written. The first member read in
            ' the VALUES list then throws, and the Catch block runs.
            With typSalesOrder
                ' Each fragment carries its own leading and trailing spaces, so the joined tokens
                ' stay apart. For example, "[SalesOrder] " followed by " ( " never runs together
                ' into one word.
                sCommand = " INSERT INTO [SalesOrder] "
                sCommand &= " ( "
                ' There are 86 fixed columns from OrderNo to AllowReceiptByCarton, plus
                ' StockReOrderID, which makes 87. When bDespatch is set, ActualDespatchDate makes
                ' 88. The VALUES list must end up with the same count.
                sCommand &= "  [OrderNo] "
                sCommand &= ", [BackOrderNo] "
                sCommand &= ", [OrderDate] "
                sCommand &= ", [CustomerID] "
                sCommand &= ", [EmployeeID] "
                sCommand &= ", [CustomerReference] "
                sCommand &= ", [Reference] "
                sCommand &= ", [CustomerPickupFlag] "
                sCommand &= ", [DestinationID] "
                sCommand &= ", [DestinationManAddress] "
                sCommand &= ", [DestinationName] "
                sCommand &= ", [DestinationAddressID] "
                sCommand &= ", [DestinationContactName] "
                sCommand &= ", [DestinationTelephoneNo] "
                sCommand &= ", [DestinationAreaID] "
                sCommand &= ", [DeliveryFlag] "
                sCommand &= ", [DeliveryDate] "
                sCommand &= ", [DeliveryTimeFrom] "
                sCommand &= ", [DeliveryTimeTo] "
                sCommand &= ", [WarehouseID] "
                sCommand &= ", [DispatchBinID] "
                sCommand &= ", [OperationalStatusID] "
                sCommand &= ", [FinancialStatusID] "
                sCommand &= ", [Instructions] "
                sCommand &= ", [OrderPrinted] "
                sCommand &= ", [DespatchDockedPrinted] "
                sCommand &= ", [AllowPartialBackorders] "
                sCommand &= ", [Operator] "
                sCommand &= ", [SubTotal] "
                sCommand &= ", [LocalSubTotal] "
                sCommand &= ", [TotalExtraCharges] "
                sCommand &= ", [LocalTotalExtraCharges] "
                sCommand &= ", [Tax] "
                sCommand &= ", [LocalTax] "
                sCommand &= ", [TotalAmount] "
                sCommand &= ", [LocalTotalAmount] "
                sCommand &= ", [ExciseDutyAmount] "
                sCommand &= ", [IsExciseExempt] "
                sCommand &= ", [Notes] "
                sCommand &= ", [LastUpdated] "
                sCommand &= ", [LastUserID] "
                sCommand &= ", [ChargeZoneID] "
                sCommand &= ", [DeliveryRunID] "
                sCommand &= ", [ConsignmentReference] "
                sCommand &= ", [DateEntered] "
                sCommand &= ", [EnteredByID] "
                sCommand &= ", [SalesmanID] "
                sCommand &= ", [SalesAreaID] "
                sCommand &= ", [TaxExemptFlag]"
                sCommand &= ", [TaxExempt]"
                sCommand &= ", [CarrierID] "
                sCommand &= ", [IsDirectInvoice] "
                sCommand &= ", [IsCreditNote] "
                sCommand &= ", [QuoteID] "
                sCommand &= ", [CreditStock] "
                sCommand &= ", [CreditInvoiceID] "
                sCommand &= ", [CreditReasonID] "
                sCommand &= ", [DespatchDate] "
                sCommand &= ", [InvoiceDate] "
                sCommand &= ", [TaxTypeID] "
                sCommand &= ", [DeliveryRequired] "
                sCommand &= ", [DespatchedByID] "
                sCommand &= ", [NumField1] "
                sCommand &= ", [NumField2] "
                sCommand &= ", [TextField1] "
                sCommand &= ", [TextField2] "
                sCommand &= ", [TextField3] "
                sCommand &= ", [FlagField1] "
                sCommand &= ", [FlagField2] "
                sCommand &= ", [BulkPickSlipID] "
                sCommand &= ", [SubcontractorID] "
                sCommand &= ", [TransportModeID] "
                sCommand &= ", [TotalCartons] "
                sCommand &= ", [IsImported] "
                sCommand &= ", [OrderTypeID] "
                sCommand &= ", [MFGWarehouseID] "
                sCommand &= ", [ProFormaInvoiceID] "
                sCommand &= ", [ExportedDate] "
                sCommand &= ", [OrderChangedDate] "
                sCommand &= ", [OrderSourceID] "
                sCommand &= ", [IncotermID] "
                sCommand &= ", [ReceiverPort] "
                sCommand &= ", [WeighbridgeDocket] "
                sCommand &= ", [CurrencyID] "
                sCommand &= ", [ExchangeRate] "
                sCommand &= ", [AllowReceiptByCarton] "
                ' This check must match the one before the VALUES entries. If only one of them
                ' added ActualDespatchDate, the lists would differ by one and the INSERT would be
                ' rejected.
                If bDespatch = True Then
                    sCommand &= ", [ActualDespatchDate] "
                End If
                ' StockReOrderID comes after the optional column in both lists. The optional item
                ' can then sit in the same spot in each list and push only this last entry along.
                sCommand &= ", [StockReOrderID] "
                ' vbNewLine only breaks the text onto separate lines for easier reading. SQL
                ' treats it as whitespace.
                sCommand &= " ) " & vbNewLine
                sCommand &= " VALUES " & vbNewLine
                sCommand &= " ( "
                ' OrderNo is the only value sent as a named parameter, not as text. Whoever runs
                ' this command must bind @OrderNo, or the statement fails.
                sCommand &= "  @OrderNo "
                ' String columns go through Str2SQL and date columns through Date2SQL. IDs, flags
                ' and amounts are added as their plain text form, so that text must already be
                ' valid in SQL.
                sCommand &= ", " & typConnection.dbcConnector.Str2SQL(.BackOrderNo)
                ' OrderDate is read from the object. It is not the server's clock, unlike
                ' LastUpdated and DateEntered further down.
                sCommand &= ", " & typConnection.dbcConnector.Date2SQL(.OrderDate)
                ' CustomerID and the other IDs are written with no quotes. Whatever text the
                ' member gives becomes a SQL token directly.
                sCommand &= ", " & .CustomerID
                sCommand &= ", " & .EmployeeID
                sCommand &= ", " & typConnection.dbcConnector.Str2SQL(.CustomerReference)
                sCommand &= ", " & typConnection.dbcConnector.Str2SQL(.Reference)
                sCommand &= ", " & .CustomerPickupFlag
                sCommand &= ", " & .DestinationID
                sCommand &= ", " & .DestinationManAddress
                sCommand &= ", " & typConnection.dbcConnector.Str2SQL(.DestinationName)
                sCommand &= ", " & .DestinationAddressID
                sCommand &= ", " & typConnection.dbcConnector.Str2SQL(.DestinationContactName)
                sCommand &= ", " & typConnection.dbcConnector.Str2SQL(.DestinationTelephoneNo)
                sCommand &= ", " & .DestinationAreaID
                sCommand &= ", " & .DeliveryFlag
                sCommand &= ", " & typConnection.dbcConnector.Date2SQL(.DeliveryDate)
                sCommand &= ", " & typConnection.dbcConnector.Date2SQL(.DeliveryTimeFrom)
                sCommand &= ", " & typConnection.dbcConnector.Date2SQL(.DeliveryTimeTo)
                sCommand &= ", " & .WarehouseID
                sCommand &= ", " & .DispatchBinID
                sCommand &= ", " & .OperationalStatusID
                sCommand &= ", " & .FinancialStatusID
                sCommand &= ", " & typConnection.dbcConnector.Str2SQL(.Instructions)
                sCommand &= ", " & .OrderPrinted
                sCommand &= ", " & .DespatchDockedPrinted
                sCommand &= ", " & .AllowPartialBackorders
                sCommand &= ", " & typConnection.dbcConnector.Str2SQL(.Operator)
                ' The amounts in the order's own currency and the Local amounts are stored exactly
                ' as the object holds them. This method does not work out any Local value from
                ' ExchangeRate, so the caller must fill in both sets.
                sCommand &= ", " & .SubTotal
                sCommand &= ", " & .LocalSubTotal
                sCommand &= ", " & .TotalExtraCharges
                sCommand &= ", " & .LocalTotalExtraCharges
                sCommand &= ", " & .Tax
                sCommand &= ", " & .LocalTax
                sCommand &= ", " & .TotalAmount
                sCommand &= ", " & .LocalTotalAmount
                sCommand &= ", " & .ExciseDutyAmount
                sCommand &= ", " & .IsExciseExempt
                sCommand &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                ' LastUpdated is the server time when the row is inserted. It comes from getdate()
                ' in the SQL, not from any member of the order.
                sCommand &= ", " & "getdate() "
                sCommand &= ", " & .LastUserID
                sCommand &= ", " & .ChargeZoneID
                sCommand &= ", " & .DeliveryRunID
                sCommand &= ", " & typConnection.dbcConnector.Str2SQL(.ConsignmentReference)
                ' DateEntered is set from the server clock at insert only. The UPDATE leaves it
                ' out, so it stays the first-save time.
                sCommand &= ", " & "GetDate() "
                ' EnteredByID is written only here. It must be correct on the first save, because
                ' later updates never change it.
                sCommand &= ", " & .EnteredByID
                sCommand &= ", " & .SalesmanID
                sCommand &= ", " & .SalesAreaID
                sCommand &= ", " & .TaxExemptFlag
                sCommand &= ", " & typConnection.dbcConnector.Str2SQL(.TaxExempt)
                sCommand &= ", " & .CarrierID
                sCommand &= ", " & .IsDirectInvoice
                sCommand &= ", " & .IsCreditNote
                sCommand &= ", " & .QuoteID
                sCommand &= ", " & .CreditStock
                sCommand &= ", " & .CreditInvoiceID
                sCommand &= ", " & .CreditReasonID
                sCommand &= ", " & typConnection.dbcConnector.Date2SQL(.DespatchDate)
                sCommand &= ", " & typConnection.dbcConnector.Date2SQL(.InvoiceDate)
                sCommand &= ", " & .TaxTypeID
                sCommand &= ", " & .DeliveryRequired
                sCommand &= ", " & .DespatchedByID
                sCommand &= ", " & .NumField1
                sCommand &= ", " & .NumField2
                sCommand &= ", " & typConnection.dbcConnector.Str2SQL(.TextField1)
                sCommand &= ", " & typConnection.dbcConnector.Str2SQL(.TextField2)
                sCommand &= ", " & typConnection.dbcConnector.Str2SQL(.TextField3)
                sCommand &= ", " & .FlagField1
                sCommand &= ", " & .FlagField2
                sCommand &= ", " & .BulkPickSlipID
                sCommand &= ", " & .SubcontractorID
                sCommand &= ", " & .TransportModeID
                sCommand &= ", " & .TotalCartons
                sCommand &= ", " & .IsImported
                sCommand &= ", " & .OrderTypeID
                sCommand &= ", " & .MFGWarehouseID
                ' ProFormaInvoiceID is written only at insert. The UPDATE has no SET item for it.
                sCommand &= ", " & .ProFormaInvoiceID
                ' ExportedDate is written only at insert, like ProFormaInvoiceID. An update keeps
                ' whatever is stored.
                sCommand &= ", " & typConnection.dbcConnector.Date2SQL(.ExportedDate)
                ' OrderChangedDate gets the server time when the row is inserted. The UPDATE does
                ' not touch it, so no update refreshes it.
                sCommand &= ", " & "getdate() "
                sCommand &= ", " & .OrderSourceID
                sCommand &= ", " & .IncotermID
                sCommand &= ", " & typConnection.dbcConnector.Str2SQL(.ReceiverPort)
                sCommand &= ", " & typConnection.dbcConnector.Str2SQL(.WeighbridgeDocket)
                sCommand &= ", " & .CurrencyID
                sCommand &= ", " & .ExchangeRate
                sCommand &= ", " & .AllowReceiptByCarton
                ' This must use the same condition as the column-list check above, or the two
                ' lists have different lengths.
                If bDespatch = True Then
                    ' A despatch dated today gets the server's current time. Any other date gets
                    ' the end of that day from DateEndofDay. For example, an order dated three
                    ' days ago is recorded at the end of that day, not at the moment it is saved.
                    ' Today is the local machine's date, while GetDate() is the database server's
                    ' clock.
                    If .DespatchDate.Date = Today Then
                        ' The GetDate() text is put into the SQL, so the server works out the time
                        ' when the statement runs, not when it was built.
                        sCommand &= ", " & "GetDate() "
                    Else
                        ' The date from DateEndofDay goes through Date2SQL like every other date
                        ' column. DateEndofDay also receives the connection.
                        sCommand &= ", " & typConnection.dbcConnector.Date2SQL(clsCommonFunctions.DateEndofDay(.DespatchDate, typConnection))
                    End If
                End If
                ' The value list ends with StockReOrderID, which matches the last entry in the
                ' column list whichever bDespatch branch ran.
                sCommand &= ", " & .StockReOrderID
                ' With the closing bracket added, the string is one complete INSERT. It still
                ' holds the @OrderNo placeholder, which must be bound before the statement runs.
                sCommand &= " ) "
            End With
        Catch ex As Exception
            ' Whatever was built so far is thrown away and replaced by an EXEC LogCriticalError
            ' statement carrying this method's name. The return type does not show the failure, so
            ' the caller gets a different statement back, not an empty one.
            sCommand = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
            ' The exception goes to the connection's Err_Handler with the method name and the
            ' Critical style. That handler runs before the string is returned.
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' The string is returned as it stands. Nothing in this method runs it against the
        ' database.
        Return sCommand
    End Function

    ''' <summary>
    ''' Builds the UPDATE text for the existing row whose ID is typSalesOrder.ID. This does not
    ''' replace every column the INSERT writes: DateEntered, EnteredByID, ProFormaInvoiceID,
    ''' ExportedDate and OrderChangedDate are not in the SET list, so they keep their stored values.
    ''' </summary>
    Public Shared Function GetSQL_Update_SalesOrder(ByVal typSalesOrder As cls_SalesOrder,
                                                     ByVal typConnection As clsConnectionVars, Optional bDespatch As Boolean = False) As String
        ' As in the INSERT, this starts empty so there is always a value to return.
        Dim sCommand As String = ""
        ' A failure anywhere in the SET list or the WHERE clause sends control to the Catch block.
        Try
            With typSalesOrder
                ' Each SET item below starts with its own comma, except the first. Reordering
                ' items is safe, but the first item must never get a leading comma.
                sCommand = " UPDATE [SalesOrder] "
                sCommand &= " SET "
                ' Unlike the INSERT, OrderNo here is added as a Str2SQL literal, so no @OrderNo
                ' parameter is needed.
                sCommand &= "  [OrderNo] = " & typConnection.dbcConnector.Str2SQL(.OrderNo)
                ' BackOrderNo and the other text columns are quoted through Str2SQL exactly as in
                ' the INSERT.
                sCommand &= ", [BackOrderNo] = " & typConnection.dbcConnector.Str2SQL(.BackOrderNo)
                sCommand &= ", [OrderDate] = " & typConnection.dbcConnector.Date2SQL(.OrderDate)
                ' Numeric and flag members are added as plain text, with no quotes, the same way
                ' as in the INSERT.
                sCommand &= ", [CustomerID] = " & .CustomerID
                sCommand &= ", [EmployeeID] = " & .EmployeeID
                sCommand &= ", [CustomerReference] = " & typConnection.dbcConnector.Str2SQL(.CustomerReference)
                sCommand &= ", [Reference] = " & typConnection.dbcConnector.Str2SQL(.Reference)
                sCommand &= ", [CustomerPickupFlag] = " & .CustomerPickupFlag
                sCommand &= ", [DestinationID] = " & .DestinationID
                sCommand &= ", [DestinationManAddress] = " & .DestinationManAddress
                sCommand &= ", [DestinationName] = " & typConnection.dbcConnector.Str2SQL(.DestinationName)
                sCommand &= ", [DestinationAddressID] = " & .DestinationAddressID
                sCommand &= ", [DestinationContactName] = " & typConnection.dbcConnector.Str2SQL(.DestinationContactName)
                sCommand &= ", [DestinationTelephoneNo] = " & typConnection.dbcConnector.Str2SQL(.DestinationTelephoneNo)
                sCommand &= ", [DestinationAreaID] = " & .DestinationAreaID
                sCommand &= ", [DeliveryFlag] = " & .DeliveryFlag
                sCommand &= ", [DeliveryDate] = " & typConnection.dbcConnector.Date2SQL(.DeliveryDate)
                sCommand &= ", [DeliveryTimeFrom] = " & typConnection.dbcConnector.Date2SQL(.DeliveryTimeFrom)
                sCommand &= ", [DeliveryTimeTo] = " & typConnection.dbcConnector.Date2SQL(.DeliveryTimeTo)
                sCommand &= ", [WarehouseID] = " & .WarehouseID
                sCommand &= ", [DispatchBinID] = " & .DispatchBinID
                sCommand &= ", [OperationalStatusID] = " & .OperationalStatusID
                sCommand &= ", [FinancialStatusID] = " & .FinancialStatusID
                sCommand &= ", [Instructions] = " & typConnection.dbcConnector.Str2SQL(.Instructions)
                sCommand &= ", [OrderPrinted] = " & .OrderPrinted
                sCommand &= ", [DespatchDockedPrinted] = " & .DespatchDockedPrinted
                sCommand &= ", [AllowPartialBackorders] = " & .AllowPartialBackorders
                sCommand &= ", [Operator] = " & typConnection.dbcConnector.Str2SQL(.Operator)
                sCommand &= ", [SubTotal] = " & .SubTotal
                sCommand &= ", [LocalSubTotal] = " & .LocalSubTotal
                sCommand &= ", [TotalExtraCharges] = " & .TotalExtraCharges
                sCommand &= ", [LocalTotalExtraCharges] = " & .LocalTotalExtraCharges
                sCommand &= ", [Tax] = " & .Tax
                sCommand &= ", [LocalTax] = " & .LocalTax
                sCommand &= ", [TotalAmount] = " & .TotalAmount
                sCommand &= ", [LocalTotalAmount] = " & .LocalTotalAmount
                sCommand &= ", [ExciseDutyAmount] = " & .ExciseDutyAmount
                sCommand &= ", [IsExciseExempt] = " & .IsExciseExempt
                sCommand &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                ' LastUpdated always gets the server time on each update, whatever the object
                ' holds.
                sCommand &= ", " & "[LastUpdated] = getdate() "
                ' LastUserID is taken from the object, unlike LastUpdated. The caller must set it
                ' to the user making the change before building the statement.
                sCommand &= ", [LastUserID] = " & .LastUserID
                sCommand &= ", [ChargeZoneID] = " & .ChargeZoneID
                sCommand &= ", [DeliveryRunID] = " & .DeliveryRunID
                sCommand &= ", [ConsignmentReference] = " & typConnection.dbcConnector.Str2SQL(.ConsignmentReference)
                ' EnteredByID and DateEntered are left out here, so the values set when the row
                ' was first inserted are kept.
                sCommand &= ", [SalesmanID] = " & .SalesmanID
                sCommand &= ", [SalesAreaID] = " & .SalesAreaID
                ' The extra space before the equals sign makes no difference to the SQL.
                sCommand &= ", [TaxExemptFlag]  = " & .TaxExemptFlag
                sCommand &= ", [TaxExempt] = " & typConnection.dbcConnector.Str2SQL(.TaxExempt)
                sCommand &= ", [CarrierID] = " & .CarrierID
                sCommand &= ", [IsDirectInvoice] = " & .IsDirectInvoice
                sCommand &= ", [IsCreditNote] = " & .IsCreditNote
                sCommand &= ", [QuoteID] = " & .QuoteID
                sCommand &= ", [CreditStock] = " & .CreditStock
                sCommand &= ", [CreditInvoiceID] = " & .CreditInvoiceID
                sCommand &= ", [CreditReasonID] = " & .CreditReasonID
                ' DespatchDate is always overwritten from the object. ActualDespatchDate, below,
                ' is written only when bDespatch is set.
                sCommand &= ", [DespatchDate] = " & typConnection.dbcConnector.Date2SQL(.DespatchDate)
                ' InvoiceDate, like every date here, is replaced with whatever the object holds.
                ' No date is left as stored on purpose, apart from the ones left out of the list.
                sCommand &= ", [InvoiceDate] = " & typConnection.dbcConnector.Date2SQL(.InvoiceDate)
                sCommand &= ", [TaxTypeID] = " & .TaxTypeID
                sCommand &= ", [DeliveryRequired] = " & .DeliveryRequired
                sCommand &= ", [DespatchedByID] = " & .DespatchedByID
                sCommand &= ", [NumField1] = " & .NumField1
                sCommand &= ", [NumField2] = " & .NumField2
                sCommand &= ", [TextField1] = " & typConnection.dbcConnector.Str2SQL(.TextField1)
                sCommand &= ", [TextField2] = " & typConnection.dbcConnector.Str2SQL(.TextField2)
                sCommand &= ", [TextField3] = " & typConnection.dbcConnector.Str2SQL(.TextField3)
                sCommand &= ", [FlagField1] = " & .FlagField1
                sCommand &= ", [FlagField2] = " & .FlagField2
                sCommand &= ", [BulkPickSlipID] = " & .BulkPickSlipID
                sCommand &= ", [SubcontractorID] = " & .SubcontractorID
                sCommand &= ", [TransportModeID] = " & .TransportModeID
                sCommand &= ", [TotalCartons] = " & .TotalCartons
                sCommand &= ", [IsImported] = " & .IsImported
                sCommand &= ", [OrderTypeID] = " & .OrderTypeID
                ' MFGWarehouseID is the last column before the items the UPDATE skips. The next
                ' SET item is OrderSourceID.
                sCommand &= ", [MFGWarehouseID] = " & .MFGWarehouseID
                ' ProFormaInvoiceID, ExportedDate and OrderChangedDate are left out between
                ' MFGWarehouseID and OrderSourceID, so an update never changes them.
                sCommand &= ", [OrderSourceID] = " & .OrderSourceID
                sCommand &= ", [IncotermID] = " & .IncotermID
                sCommand &= ", [ReceiverPort] = " & typConnection.dbcConnector.Str2SQL(.ReceiverPort)
                sCommand &= ", [WeighbridgeDocket] = " & typConnection.dbcConnector.Str2SQL(.WeighbridgeDocket)
                sCommand &= ", [CurrencyID] = " & .CurrencyID
                sCommand &= ", [ExchangeRate] = " & .ExchangeRate
                ' Every column from OrderNo down to this one is always overwritten, so each member
                ' must hold its current value, not only the fields that changed.
                sCommand &= ", [AllowReceiptByCarton] = " & .AllowReceiptByCarton
                ' Without bDespatch, ActualDespatchDate is left as stored. With it, the value is
                ' overwritten on every call, using the same rule as the INSERT: server time for a
                ' despatch dated today, otherwise the end of the DespatchDate day.
                If bDespatch = True Then
                    ' The check uses the local machine's date, while GetDate() uses the database
                    ' server's clock, the same as in the INSERT.
                    If .DespatchDate.Date = Today Then
                        sCommand &= ", [ActualDespatchDate] = " & "GetDate() "
                    Else
                        ' A despatch on an earlier or later day is recorded at the end of that
                        ' day, as worked out by DateEndofDay.
                        sCommand &= ", [ActualDespatchDate] = " & typConnection.dbcConnector.Date2SQL(clsCommonFunctions.DateEndofDay(.DespatchDate, typConnection))
                    End If
                End If
                ' Comes after the optional ActualDespatchDate so each SET item starts with its own
                ' comma, whichever branch runs.
                sCommand &= ", [StockReOrderID] " & " = " & .StockReOrderID
                ' Only the row with this ID is changed. If no row has that ID, nothing is updated
                ' and no error comes from this method.
                sCommand &= " WHERE "
                ' The spaces around [ID] and the equals sign keep the tokens apart. For example,
                ' an order with ID 42 ends in " WHERE  [ID]  = 42".
                sCommand &= " [ID] "
                sCommand &= " = "
                ' The ID is added as plain text, with no quotes. The UPDATE changes only the row
                ' whose ID equals this value.
                sCommand &= .ID
            End With
        Catch ex As Exception
            ' As in the INSERT, a failure part-way returns a call that fails when run, rather than
            ' a partial SET list.
            sCommand = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
            ' This is the same handler call as in the INSERT, with this method's name, so the log
            ' shows which builder failed.
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' The caller gets back either the full UPDATE or the logging call. This method does not
        ' run either one.
        Return sCommand
    End Function

End Class
